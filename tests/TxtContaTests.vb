''' <summary>
''' Exercises TxtConta, a text box that shows an account number through a mask of x placeholders and
''' dots, by feeding it simulated keystrokes and direct property sets. The nested Caja subclass
''' passes characters to OnKeyPress and keys to OnKeyDown, so each test runs without a form or
''' focus. The assertions then read Text, SelectionStart, Cuenta and NivelCuenta to check how
''' typing, deletion, arrow keys and mask changes reshape the account.
''' </summary>
Public Class TxtContaTests

    ' Raises the KeyPress and KeyDown events that TxtConta handles, as typing would.
    Private Class Caja
        Inherits TxtConta

        Public Sub Teclea(ByVal teclas As String)
            For Each c As Char In teclas
                ' Each character goes through OnKeyPress on its own, so "12345" acts as five
                ' keystrokes and ControlChars.Back acts as a backspace.
                OnKeyPress(New KeyPressEventArgs(c))
            Next
        End Sub

        Public Function Pulsa(ByVal tecla As Keys) As Boolean
            Dim e As New KeyEventArgs(tecla)
            OnKeyDown(e)
            ' Returning Handled lets the tests check that the control consumed keys such as Delete
            ' and Down.
            Return e.Handled
        End Function
    End Class

    <Fact>
    Public Sub TecleaDigitosEnLaMascara()
        Dim c As New Caja()
        Assert.Equal("xx.xx.xx.xx.xxx", c.Text)
        c.Teclea("a")
        Assert.Equal("xx.xx.xx.xx.xxx", c.Text)
        Assert.Equal(0, c.SelectionStart)
        c.Teclea("12345")
        Assert.Equal("12.34.5x.xx.xxx", c.Text)
        ' The unfinished third level "5x" is expected to appear as "05".
        Assert.Equal("123405", c.Cuenta)
        Assert.Equal(3L, c.NivelCuenta)
        c.SelectionStart = 8
        ' The caret at 8 sits just before a dot, so the 9 lands at index 9 and the caret moves on
        ' to 10.
        c.Teclea("9")
        Assert.Equal("12.34.5x.9x.xxx", c.Text)
        Assert.Equal(10, c.SelectionStart)
    End Sub

    <Fact>
    Public Sub RetrocesoBorraElDigitoAnterior()
        Dim c As New Caja()
        c.Teclea("12345")
        c.Teclea(ControlChars.Back)
        Assert.Equal("12.34.xx.xx.xxx", c.Text)
        Assert.Equal(6, c.SelectionStart)
        c.SelectionStart = 0
        c.Teclea(ControlChars.Back)
        Assert.Equal("12.34.xx.xx.xxx", c.Text)
        Assert.Equal(0, c.SelectionStart)
    End Sub

    <Fact>
    Public Sub SuprimirBorraDesdeElCursor()
        Dim c As New Caja()
        c.Teclea("12345")
        c.SelectionStart = 3
        ' Delete at caret 3 clears the "34" and the "5" after it, and the caret ends at 4.
        Assert.True(c.Pulsa(Keys.Delete))
        Assert.Equal("12.xx.xx.xx.xxx", c.Text)
        Assert.Equal(4, c.SelectionStart)
    End Sub

    <Fact>
    Public Sub FlechasSaltanPorNiveles()
        Dim c As New Caja()
        c.Pulsa(Keys.Right)
        Assert.Equal(2, c.SelectionStart)
        c.SelectionStart = 7
        c.Pulsa(Keys.Left)
        Assert.Equal(4, c.SelectionStart)
        c.SelectionStart = 3
        c.Pulsa(Keys.Left)
        Assert.Equal(0, c.SelectionStart)
        Assert.True(c.Pulsa(Keys.Down))
    End Sub

    <Fact>
    Public Sub OtraMascara()
        Dim c As New Caja()
        ' Under this mask each # becomes an x and each & becomes a dot.
        c.Mask = "#&##&###"
        Assert.Equal("x.xx.xxx", c.Text)
        c.Teclea("123")
        Assert.Equal("1.23.xxx", c.Text)
        Assert.Equal("123", c.Cuenta)
        Assert.Equal(2L, c.NivelCuenta)
    End Sub

    <Fact>
    Public Sub SetTextCargaLaCuenta()
        Dim c As New Caja()
        c.SetText("12345")
        Assert.Equal("12.34.5x.xx.xxx", c.Text)
        Assert.Equal("123405", c.Cuenta)
        ' SetText with an empty string leaves only placeholders and no dots, unlike the later
        ' assignment Text = "".
        c.SetText("")
        Assert.Equal("xxxxxxxxxxxxxxx", c.Text)
    End Sub

    <Fact>
    Public Sub CuentaRellenaCadaNivel()
        Dim c As New Caja()
        c.Text = "12.3x.xx.xx.xxx"
        Assert.Equal("1203", c.Cuenta)
        Assert.Equal(2L, c.NivelCuenta)
        c.Text = "12.xx.34.xx.xxx"
        Assert.Equal("1200034", c.Cuenta)
        Assert.Equal(2L, c.NivelCuenta)
        c.Text = "00.0x.xx.xx.xxx"
        ' An account made only of zeros gives Nothing and level 0.
        Assert.Null(c.Cuenta)
        Assert.Equal(0L, c.NivelCuenta)
    End Sub

    <Fact>
    Public Sub ResetYTextoEnBlanco()
        Dim c As New Caja()
        Dim avisos As Integer = 0
        AddHandler c.TextChanged, Sub() avisos += 1
        c.Teclea("12345")
        Assert.True(avisos > 0)
        c.Reset = True
        Assert.Equal("xx.xx.xx.xx.xxx", c.Text)
        c.Teclea("12345")
        c.Text = ""
        Assert.Equal("xx.xx.xx.xx.xxx", c.Text)
    End Sub

    <Fact>
    Public Sub FilterStringYExtrae()
        Assert.Equal("12", TxtConta.FilterString("a1b2", "0123456789"))
        ' Extrae counts from 1, so start 2 with length 3 takes "bcd" from "abcdef".
        Assert.Equal("bcd", TxtConta.Extrae("abcdef", 2, 3))
    End Sub

End Class
