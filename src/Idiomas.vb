' Translates interface text by looking up each Spanish string in the traduc table.
' TraducirPrincipalWindows8 must run first because it creates the wrapper that
' ObtenerTextoTraducido queries.
Imports OleDb
Imports System.Windows.Forms


Partial Public Class Idiomas
    Dim _conexionBD As ConexionBD
    Dim _conexionOle As OleDbConnection


    Public Sub TraducirPrincipalWindows8(ByVal Conexion As OleDbConnection, ByRef form As Control)

        _conexionBD = New ConexionBD(Conexion)
        LanzarTraduccion(form)
    End Sub
    ''' <summary>
    ''' Translates the control's text and, through its child controls, every text below it.
    ''' </summary>
    Private Sub LanzarTraduccion(ByVal control As Control)
        control.Text = ObtenerTextoTraducido(control.Text)
        For Each hijo As Control In control.Controls
            LanzarTraduccion(hijo)
        Next
    End Sub
    Private Function ObtenerTextoTraducido(ByVal cadena As String) As String
        Dim resultado As String = cadena
        ' Single quotes are doubled so the text can sit inside the SQL literal, and when no row
        ' matches, the original text is returned.
        Dim reader As DataTableReader = _conexionBD.ConsultaBD_DataTableReader("select * from traduc WHERE castellano = '" & Replace(cadena, "'", "''") & "'")
        If reader.Read() Then
            resultado = reader("textotraducido")
        End If
        reader.Close()
        Return resultado
    End Function

End Class
