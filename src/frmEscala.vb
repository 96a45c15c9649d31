' Supplies the click behaviour for the form's Salir button, which closes the window.
Public Class frmEscala

    Private Sub cmd_Salir_Click(sender As Object, e As EventArgs) Handles cmd_Salir.Click
        Me.Close()
    End Sub
End Class
