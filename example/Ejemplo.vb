' Opens a form with a TxtConta; the label shows Cuenta and NivelCuenta after each key.
Module Ejemplo

    Private WithEvents Caja As New TxtConta()
    Private Etiqueta As New Label()

    Sub Main()
        Dim f As New Form()
        f.Text = "TxtConta"
        Caja.SetBounds(10, 10, 200, 20)
        Etiqueta.SetBounds(10, 40, 260, 20)
        f.Controls.Add(Caja)
        f.Controls.Add(Etiqueta)
        Application.Run(f)
    End Sub

    Private Sub Caja_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Caja.KeyUp
        Etiqueta.Text = "Cuenta: " & Caja.Cuenta & "  Nivel: " & Caja.NivelCuenta
    End Sub

End Module
