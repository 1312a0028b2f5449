' A masked text box for numeric account codes: the template in Mask marks digit slots with "#" and
' separator slots with "&", shown as "x" and "." until filled. SetMask builds two parallel arrays
' from the template, one holding the raw template and one the characters on screen. Every key
' handler edits the on-screen array and rebuilds Text from it. After each key press the text is
' split at the separators into digit groups, each group is left-padded with zeros to its width,
' and the joined digits go to Cuenta and the count of filled groups to NivelCuenta.
Option Explicit On

Imports System.ComponentModel
Public Class TxtConta

    Private WithEvents miForm As TxtConta

    ''' <summary>
    ''' Raw template characters, one per position of Mask; the handlers read it to tell digit slots
    ''' ("#") from separator slots ("&amp;").
    ''' </summary>
    Private aMskMask() As Char
    ''' <summary>
    ''' Characters currently displayed, the same length as aMskMask; each edit changes slots here
    ''' and Text is rebuilt by joining all of them.
    ''' </summary>
    Private aMask() As Char
    Private tmpMask As String
    ''' <summary>
    ''' Every loop in the class uses this one counter, so a method must not call another that loops
    ''' over it while its own loop runs; in SetText the Reset call comes before its loop starts.
    ''' </summary>
    Private a As Long 'For Temporarily Variable Values
    ''' <summary>
    ''' Receives CLng of each string assigned to Cuenta.
    ''' </summary>
    Private ValorCuenta As Long = 0
    Private NumNivel As Long = 0

    Public Sub New()
        MyBase.New()

        BorderStyle = BorderStyle.FixedSingle
        'Set up the default mask
        If Mask = "" Then
            ' Default layout is five digit groups of 2, 2, 2, 2 and 3, separated by four "&" and
            ' shown as "xx.xx.xx.xx.xxx"; assigning Mask already runs SetMask, so the next call
            ' rebuilds the same state.
            Mask = "##&##&##&##&###"
            Call SetMask()
        End If

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub

    <Category("Appearance"), _
     Localizable(True), _
     Browsable(True), _
     DefaultValue(0), _
     Description("Resetea la mascara del objeto, como por ejemplo para borrarlo")> _
    Public Property Reset() As Boolean
        Get
            ' Reading always gives False; only assigning True does anything, restoring the blank
            ' template through SetMask.
            Return False 'Basta con decir que reseteamos el control para reprogramar su estado
        End Get
        Set(ByVal Value As Boolean)
            If Value = True Then
                Call SetMask()
            End If
        End Set
    End Property

    Public Property Mask() As String
        Get
            Return tmpMask
        End Get
        Set(ByVal Value As String)
            ' Any change of template discards what was typed, since SetMask rewrites Text and both
            ' arrays.
            tmpMask = Value
            Call SetMask()
        End Set
    End Property

    Private Sub SetMask()
        On Error Resume Next

        ' Text starts as the raw template, then digit slots become "x" and separators "."; other
        ' template characters are left as they are.
        Text = tmpMask

        Text = Text.Replace("#", "x")
        Text = Text.Replace("&", ".")

        ReDim aMask(Text.Length - 1)
        ReDim aMskMask(Text.Length - 1)

        'The following is responsible for getting the Mask template for the control
        For a = 0 To tmpMask.Length - 1
            If tmpMask.Substring(a, 1) = "#" Then
                aMask.SetValue("x"c, a)
            End If
            If tmpMask.Substring(a, 1) = "&" Then
                aMask.SetValue("."c, a)
            End If
        Next
        For a = 0 To tmpMask.Length - 1
            aMskMask.SetValue(CChar(tmpMask.Substring(a, 1)), a)
        Next

    End Sub

    'The following procedure will basically apply some numbers as keys are entered
    Private Sub TxtConta1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim boutcome As Boolean
        Dim cn As Long
        Dim intlstr As Object

        intlstr = SelectionStart
        On Error Resume Next

        ' Down is swallowed, and Up is left to the base box.
        Select Case e.KeyCode
            Case Keys.Down
                e.Handled = True
            Case Keys.Up

            Case Keys.Right
                ' Looks from the caret forward for the next separator and puts the caret on it;
                ' e.Handled stays False, so the box's own Right movement then moves one further,
                ' to the first slot of the next group. With no separator ahead the caret is not
                ' moved here.
                For a = intlstr To aMask.Length - 1
                    Select Case aMskMask.GetValue(a)
                        Case "&"
                            intlstr = a
                            Exit For
                    End Select
                Next
                SelectionStart = intlstr
            Case Keys.Left
                ' Jumps back a whole group: it finds the nearest separator at or before the caret,
                ' then the one before that, and puts the caret two past it, so the base Left
                ' movement lands on the first slot of that group. With the default mask and caret
                ' 7, separators are found at 5 and then 2, the caret is set to 4 and Left leaves
                ' it at 3. With fewer than two separators behind, the caret goes to 0.
                boutcome = False
                cn = intlstr
                Do While cn >= 0
                    Select Case aMskMask.GetValue(cn)
                        Case "&"
                            cn -= 1
                            Do While cn >= 0
                                Select Case aMskMask.GetValue(cn)
                                    Case "&"
                                        boutcome = True
                                        intlstr = cn + 2
                                        SelectionStart = intlstr
                                        ' Setting cn to 0 together with the outer decrement ends
                                        ' both loops.
                                        cn = 0
                                        Exit Do
                                End Select
                                cn -= 1
                            Loop
                    End Select
                    cn -= 1
                Loop
                If boutcome = False Then
                    intlstr = 0
                    SelectionStart = intlstr
                End If
            Case Keys.Delete
                ' Delete blanks every slot from the caret to the end, not just one character:
                ' separators go back to "." and all other slots to "x", and the caret ends one
                ' past where it was.
                For a = intlstr To aMask.Length - 1
                    Select Case aMskMask.GetValue(a)
                        Case "&"
                            aMask.SetValue("."c, a)
                        Case Else
                            aMask.SetValue("x"c, a)
                    End Select
                Next
                e.Handled = True
                Dim lstr As String
                lstr = ""
                For a = 0 To aMask.Length - 1
                    lstr = lstr + aMask.GetValue(a)
                Next
                Text = lstr
                SelectionStart = intlstr + 1
        End Select
    End Sub

    Private Sub TxtConta1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress

        Dim cn As Long
        Dim interval As Long
        Dim nivel As Long
        Dim lstr As String
        Dim strBack As String
        Dim strTyped As String
        Dim intlstr As Object
        Dim strTemp As String
        Dim strfixre As String
        Dim strfixtemp As String

        intlstr = SelectionStart
        On Error Resume Next

        If System.Char.IsControl(e.KeyChar) Then

            ' Backspace restores the slot before the caret ("." for a separator, "x" otherwise)
            ' and leaves the caret on it; with caret 3 on the default mask, position 2 becomes "."
            ' and the caret goes to 2. At position 0 nothing changes, and other control keys are
            ' not handled here.
            If e.KeyChar = ControlChars.Back Then
                If intlstr <> 0 Then
                    Select Case aMskMask.GetValue(intlstr - 1)
                        Case "&"
                            intlstr = intlstr - 1
                            aMask.SetValue("."c, intlstr)
                            intlstr = intlstr - 1
                        Case Else
                            intlstr = intlstr - 1
                            aMask.SetValue("x"c, intlstr)
                            intlstr = intlstr - 1
                    End Select
                Else
                    intlstr = -1
                End If
                e.Handled = True
                strBack = ""
                For a = 0 To aMask.Length - 1
                    strBack = strBack + aMask.GetValue(a)
                Next
                Text = strBack
                SelectionStart = intlstr + 1

            End If

        Else
            ' A typed character overwrites the slot under the caret instead of inserting. On a
            ' separator it goes one position further, into the next slot. Digits are accepted in
            ' both digit and separator slots; a non-digit on a digit slot is dropped and intlstr
            ' is stepped back so the caret stays put, while on a separator slot it is dropped and
            ' the caret still advances. With caret 2 on the default mask, typing 5 stores it at 3
            ' and leaves the caret at 4.
            Select Case aMskMask.GetValue(intlstr)
                Case "&"
                    intlstr = intlstr + 1
                    Select Case aMskMask.GetValue(intlstr)
                        Case "#"
                            If System.Char.IsDigit(e.KeyChar) Then
                                aMask.SetValue(e.KeyChar, intlstr)
                            Else
                                intlstr = intlstr - 1
                            End If
                        Case "&"

                            If System.Char.IsDigit(e.KeyChar) Then
                                aMask.SetValue(e.KeyChar, intlstr)
                            End If
                    End Select
                Case Else
                    Select Case aMskMask.GetValue(intlstr)
                        Case "#"
                            If System.Char.IsDigit(e.KeyChar) Then
                                aMask.SetValue(e.KeyChar, intlstr)
                            Else
                                intlstr = intlstr - 1
                            End If
                        Case "&"

                            If System.Char.IsDigit(e.KeyChar) Then
                                aMask.SetValue(e.KeyChar, intlstr)
                            End If
                    End Select
            End Select

            ' Handled keeps the base box from inserting the key itself, as Text is rebuilt from
            ' aMask.
            e.Handled = True
            strTyped = ""
            For a = 0 To aMask.Length - 1
                strTyped = strTyped + aMask.GetValue(a)
            Next

            Text = strTyped
            SelectionStart = intlstr + 1
        End If


        interval = 0
        cn = 0
        nivel = 0
        lstr = ""


        'the string removes non numeric characters
        strfixtemp = Text
        ' strTemp holds every digit in the text; the group split below runs only when they are not
        ' all zero.
        strTemp = FilterString(strfixtemp, "0123456789")
        Text = strfixtemp

        If CDbl(strTemp) <> 0 Then
            ' Each separator closes a group running from interval up to it: the group's digits are
            ' left-padded with zeros to its width, appended to lstr, and counted in nivel. A group
            ' with no digits is skipped and interval is not advanced, so the next span starts
            ' where the empty one did.
            Do While cn <= aMask.Length - 1
                Select Case aMskMask.GetValue(cn)
                    Case "&"
                        strfixre = ""
                        strfixre = Text.Substring(interval, cn - interval)
                        strTemp = FilterString(strfixre, "0123456789")
                        If strTemp <> vbNullString Then
                            strfixre = strTemp
                            Do While strfixre.Length < cn - interval
                                strfixre = "0" & strfixre
                            Loop
                            nivel = nivel + 1
                            lstr = lstr & strfixre
                            interval = cn + 1
                        End If
                End Select
                ' The last position closes the final group, including its last character. With the
                ' default mask, "12.34.xx.xx.xxx" gives lstr "1234" and nivel 2, and
                ' "x5.34.xx.xx.xxx" gives "0534".
                Select Case cn
                    Case Text.Length - 1

                        strfixre = ""
                        strfixre = Text.Substring(interval, cn + 1 - interval)
                        strTemp = FilterString(strfixre, "0123456789")
                        If strTemp <> vbNullString Then
                            strfixre = strTemp
                            Do While strfixre.Length < cn + 1 - interval
                                strfixre = "0" & strfixre
                            Loop
                            nivel = nivel + 1
                            lstr = lstr & strfixre
                        End If
                End Select
                cn = cn + 1
            Loop
        End If
        ' The setter only stores CLng of this string in ValorCuenta, so leading zeros are lost
        ' there.
        Cuenta = lstr
        NivelCuenta = nivel
    End Sub

    ''' <summary>
    ''' Takes cuantos characters from the 1-based position inicio, so Extrae("12345", 2, 3) returns
    ''' "234".
    ''' </summary>
    Public Shared Function Extrae(ByVal MiCadena As String, ByVal inicio As Long, ByVal cuantos As Long) As String

        Return MiCadena.Substring(inicio - 1, cuantos)
    End Function

    Public Sub SetText(ByVal txt As String)
        On Error Resume Next

        Dim di As Integer
        Dim nval As String
        ' An empty txt writes "x" into every "#" and "&" slot, separators included, and copies
        ' other template characters.
        If txt = "" Then
            For a = 0 To tmpMask.Length - 1
                If tmpMask.Substring(a, 1) = "#" Or tmpMask.Substring(a, 1) = "&" Then
                    aMask.SetValue("x"c, a)
                Else
                    aMask.SetValue(CChar(tmpMask.Substring(a, 1)), a)
                End If
            Next
        Else
            Reset = True
            di = 0
            For a = 0 To txt.Length - 1
                If tmpMask.Substring(di, 1) = "#" Then
                    aMask.SetValue(CChar(txt.Substring(a, 1)), di)
                Else
                    aMask.SetValue("."c, di)
                    a = a - 1
                End If
                di = di + 1
            Next
        End If

        nval = ""
        For a = 0 To aMask.Length - 1
            nval = nval + aMask.GetValue(a)
        Next
        Text = nval
    End Sub

    <DefaultValue(0), _
     Category("Appearance"), _
     Browsable(True), _
     Localizable(True), _
     Description("Indica el nivel de la cuenta contable que contiene el objeto")> _
     Public Property NivelCuenta() As Long
        Get
            NivelCuenta = NumNivel
            Exit Property
        End Get
        Set(ByVal value As Long)
            NumNivel = value
        End Set
    End Property

    <Browsable(True), _
     Localizable(True), _
     Category("Appearance"), _
     DefaultValue(0), _
    Description("Contiene la cuenta contable rellenada con 0 en caso que no se haya rellenado")> _
    Public Property Cuenta() As String
        Get
            Dim strTemp As String

            Dim strfixre As String
            Dim cn As Long
            Dim interval As Long
            Dim nivel As Long
            Dim lstr As String
            Dim strDigits As String


            ' Reading repeats the group split done in KeyPress, bounded by both the text and the
            ' template length. Inside Get, assigning Cuenta sets the return value instead of
            ' calling the setter, so ValorCuenta is not changed. When no group holds digits
            ' nothing is assigned and the String default Nothing is returned.
            interval = 0
            cn = 0
            nivel = 0
            lstr = ""
            Dim strfix As String = Text
            strTemp = FilterString(strfix, "0123456789")
            Text = strfix

            If CDbl(strTemp) <> 0 Then
                Do While cn <= Text.Length() - 1 And cn <= aMask.Length - 1
                    Select Case aMskMask.GetValue(cn)
                        Case "&"
                            strfixre = ""
                            strfixre = Text.Substring(interval, cn - interval)
                            strDigits = FilterString(strfixre, "0123456789")
                            If Not strDigits = vbNullString Then
                                strfixre = strDigits
                                Do While strfixre.Length < cn - interval
                                    strfixre = "0" & strfixre
                                Loop
                                nivel = nivel + 1
                                lstr = lstr & strfixre
                                interval = cn + 1
                            End If
                    End Select
                    Select Case cn
                        Case Text.Length - 1

                            strfixre = ""
                            strfixre = Text.Substring(interval, cn + 1 - interval)
                            strDigits = FilterString(strfixre, "0123456789")

                            If Not strDigits = vbNullString Then
                                strfixre = strDigits
                                Do While strfixre.Length < cn + 1 - interval
                                    strfixre = "0" & strfixre
                                Loop
                                nivel = nivel + 1
                                lstr = lstr & strfixre
                            End If
                    End Select
                    cn = cn + 1
                Loop
            End If

            If Not lstr = "" Then
                Cuenta = lstr
            End If

            NivelCuenta = nivel


            Exit Property
        End Get
        Set(ByVal Value As String)
            ' The assigned string must convert to Long and is kept only in ValorCuenta.
            ValorCuenta = CLng(Value)
        End Set
    End Property

    'The following is a function that will remove unwanted characters from an alphanumerical
    'value and leaving only valid characters present in ValidChars to remain in text
    Public Shared Function FilterString(ByRef text As String, _
                                        ByRef ValidChars As String) As String
        ' Walks text with 1-based Mid and appends each character found anywhere in ValidChars, so
        ' "12.x3" with the digits gives "123". When nothing qualifies the result is never assigned
        ' and stays Nothing, which VB compares equal to "" and vbNullString.
        Dim i As Long
        For i = 1 To Len(text)
            If InStr(ValidChars, Mid(text, CInt(i), 1)) Then
                FilterString = FilterString & Mid(text, CInt(i), 1)
            End If
        Next
    End Function

    Protected Overrides Sub OnTextChanged(ByVal e As System.EventArgs)
        ' Clearing the box, or leaving only spaces, brings the blank template back through Reset;
        ' the Text assignment in SetMask raises this override again, and with a non-blank template
        ' that second pass does not reset.
        If Text.Trim = "" Then
            Me.Reset = True
        End If
        MyBase.OnTextChanged(e)
    End Sub

End Class
