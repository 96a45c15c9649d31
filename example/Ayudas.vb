' What a caller of the library brings: a database made from the shipped schema, and someone who
' answers the library's dialogs (the licence type that AbrirConexion asks for, and message boxes).
Public Module Ayudas
    ''' <summary>The text typed into the next input box.</summary>
    Public Respuesta As String = ""
    Private WithEvents _reloj As Timer

    ''' <summary>Creates DataBase\perfil.MDB beside the program from Esquema.sql and returns its path.</summary>
    Public Function CrearBase(ByVal perfil As String) As String
        Dim carpeta As String = Path.Combine(Application.StartupPath, "DataBase")
        Dim fichero As String = Path.Combine(carpeta, perfil & ".MDB")
        Directory.CreateDirectory(carpeta)
        File.WriteAllBytes(fichero, New Byte() {})
        Dim conexion As New OleDb.OleDbConnection("provider=Microsoft.Jet.OLEDB.4.0;data source=" & fichero)
        conexion.Open()
        Call New OleDb.OleDbCommand(File.ReadAllText(Path.Combine(Application.StartupPath, "Esquema.sql")), conexion).ExecuteNonQuery()
        conexion.Close()
        Return fichero
    End Function

    ''' <summary>From now on, each dialog that the library opens is answered as a user would.</summary>
    Public Sub ResponderDialogos()
        _reloj = New Timer With {.Interval = 100}
        _reloj.Start()
    End Sub

    Private Sub Responder(sender As Object, e As EventArgs) Handles _reloj.Tick
        For Each dialogo As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList
            Dim textos = dialogo.Controls.Cast(Of Control).Where(Function(c) TypeOf c Is Label).Select(Function(c) c.Text)
            Console.WriteLine("  [dialog " & dialogo.Text & ": " & String.Join(" ", textos) & "]")
            For Each caja In dialogo.Controls.OfType(Of TextBox)
                caja.Text = Respuesta
            Next
            If dialogo.AcceptButton IsNot Nothing Then dialogo.AcceptButton.PerformClick() Else dialogo.Close()
        Next
    End Sub
End Module
