' Wraps one open OLE DB connection to an Access .MDB file and runs every read and write through
' it, rewriting SQL text into Access syntax when the provider is Jet or ACE. Two shared openers
' build the connection from a typed code or a program name, and the constructor records the
' provider kind, the culture's decimal separator and the database name that later calls read.
' Insert_BD_Local, Update_BD_Local and Delete_BD_Local build statements from a "field=value,"
' list, pick each value's SQL form from the target table's column types, run them through
' GrabacionBD and, when that succeeds, can append the statement to a .SQL log file.
' Update_BD_Local can first write an audit row to incidencias_generales, which has to happen
' before the update runs so the old field values can still be read.
Imports System.Data.Common

Partial Public Class ConexionBD

    ''' <summary>
    ''' Decimal separator of the thread culture, captured once in the constructor; the Double
    ''' branches of the value builders use it to normalise numbers, so a later culture change is not
    ''' seen.
    ''' </summary>
    Dim coma As String
    ''' <summary>
    ''' Set in the constructor when the connection string names a Jet or ACE provider; it turns on
    ''' the dialect rewrites, the empty-to-Null handling and the plain (unaliased) UPDATE form.
    ''' </summary>
    Dim esAccess2000 As Boolean = False
    ''' <summary>
    ''' Every query uses this connection, but replacing it does not recompute esAccess2000, coma or
    ''' nombreBD, which stay as worked out for the connection given to the constructor.
    ''' </summary>
    Public Property _conexion As OleDb.OleDbConnection
    Dim nombreBD As String

    ''' <summary>
    ''' Expects a connection that is already open; the openers below open it before calling here.
    ''' </summary>
    Public Sub New(ByVal Conexion As OleDb.OleDbConnection)

        Me._conexion = Conexion

        coma = System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator

        ' The provider test lower-cases the connection string first, so
        ' "Provider=Microsoft.Jet.OLEDB.4.0" and "PROVIDER=MICROSOFT.ACE.OLEDB.12.0" both match.
        If LCase(Conexion.ConnectionString).Contains("provider=microsoft.jet.oledb.") Or LCase(Conexion.ConnectionString).Contains("provider=microsoft.ace.oledb.") Then esAccess2000 = True

        ' Must follow the assignment of _conexion, because obtenerNombreBD reads it.
        nombreBD = obtenerNombreBD()

    End Sub

    ''' <summary>
    ''' Asks the user for a code, maps it to a database file name under StartupPath\DataBase and
    ''' returns a wrapper around the opened connection, or Nothing when the prompt is left empty or
    ''' cancelled or the file cannot be opened.
    ''' </summary>
    Public Shared Function AbrirConexion() As ConexionBD
        Dim NuevoConectar As Boolean = False
        Dim iniperfil As String = ""

        Dim DatoT As String
        DatoT = InputBox("TIPO DE LICENCIA", "Datos ACCESO", "", -1, -1)
        Dim cadenaConexion As String = ""

        ' The code is trimmed before matching; "60" and "61" name the same file, but only "60"
        ' sets NuevoConectar and so opens it with the ACE provider.
        Select Case Trim(DatoT)
            Case "1"
                iniperfil = "ADMIN60"
            Case "2"
                iniperfil = "SUPERV60"
            Case "3"
                iniperfil = "VISTA60"
            Case "4"
                iniperfil = "GESTION60"
            Case "5"
                iniperfil = "AUTORI60"

            Case "60"
                iniperfil = "TELDENIX60"
                NuevoConectar = True
            Case "61"
                iniperfil = "TELDENIX60"
            Case "62"
                iniperfil = "PC60"
            Case "63"
                iniperfil = "MOVIL60"
            Case "64"
                iniperfil = "MOVIL160"
            Case "65"
                iniperfil = "VISTACLI60"
            Case "66"
                iniperfil = "MIDEVIK60"

            Case "50"
                iniperfil = "GERMANS60"
            Case "51"
                iniperfil = "FENROREX60"
            Case "52"
                iniperfil = "ARAN60"

            ' Any other entry is used untrimmed as the file name itself, so typing a name such as
            ' "VISTA60" opens VISTA60.MDB directly.
            Case Else
                iniperfil = DatoT

        End Select
        If iniperfil.Length > 0 Then
            cadenaConexion = "provider=Microsoft.Jet.OLEDB.4.0;data source=" & Application.StartupPath & "\DataBase\" & iniperfil & ".MDB"
            If NuevoConectar Then
                cadenaConexion = "provider=Microsoft.ACE.OLEDB.12.0;data source=" & Application.StartupPath & "\DataBase\" & iniperfil & ".MDB"
            End If

            Dim conectar As New OleDb.OleDbConnection(cadenaConexion)

            ' The exception is swallowed, so a missing file or provider surfaces to the caller
            ' only as a Nothing result.
            Try
                conectar.Open()
                Return New ConexionBD(conectar)
            Catch ex As Exception

            End Try
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Opens &lt;tipoPrograma&gt;.MDB under StartupPath's dataBase folder with the Jet provider; an
    ''' empty name or a failed Open returns Nothing.
    ''' </summary>
    Public Shared Function AbrirConexionXTipoPrograma(ByVal tipoPrograma As String) As ConexionBD
        Dim cadenaConexion As String = ""

        If tipoPrograma.Length > 0 Then
            cadenaConexion = "provider=Microsoft.Jet.OLEDB.4.0;data source= " & Application.StartupPath & "\dataBase\" & tipoPrograma & ".MDB"
            Dim conectar As New OleDb.OleDbConnection(cadenaConexion)

            Try
                conectar.Open()
                Return New ConexionBD(conectar)
            Catch ex As Exception

            End Try

        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an open data reader on the shared connection, or Nothing when the command fails,
    ''' since both exception handlers leave resulsql unset.
    ''' </summary>
    Public Function ConsultaBD(ByVal consulta As String) As OleDb.OleDbDataReader
        Dim resulsql As OleDb.OleDbDataReader = Nothing


        ' Access dialect rewrites, shared by all four query methods: GETDATE() becomes NOW(),
        ' empty string literals become Null, and LEN( is normalised to Len( regardless of case.
        If esAccess2000 Then
            consulta = consulta.Replace("GETDATE()", "NOW()")
            consulta = LiteralesVaciosANull(consulta)
            consulta = Text.RegularExpressions.Regex.Replace(consulta, "\bLEN\(", "Len(", Text.RegularExpressions.RegexOptions.IgnoreCase)
            consulta = Text.RegularExpressions.Regex.Replace(consulta, "\bCHARINDEX\;", "Instr(", Text.RegularExpressions.RegexOptions.IgnoreCase)
        End If

        Dim comando As OleDb.OleDbCommand = New OleDb.OleDbCommand

        Try
            comando = New OleDb.OleDbCommand(consulta, Me._conexion)
            resulsql = comando.ExecuteReader

        Catch ex As OleDb.OleDbException

        Catch ex As Exception

        End Try


        ' The command is disposed while the reader it produced is handed back to the caller, who
        ' is left to read and close that reader.
        If comando IsNot Nothing Then
            comando.Dispose()
        End If

        Return resulsql

    End Function

    ''' <summary>
    ''' Runs the query into an in-memory table and returns a reader over it, so the result stays
    ''' readable after the adapter is gone and does not keep the connection busy.
    ''' </summary>
    Public Function ConsultaBD_DataTableReader(ByVal consulta As String) As DataTableReader
        Dim resulsql As DataTableReader = Nothing

        If esAccess2000 Then
            consulta = consulta.Replace("GETDATE()", "NOW()")
            consulta = LiteralesVaciosANull(consulta)
            consulta = Text.RegularExpressions.Regex.Replace(consulta, "\bLEN\(", "Len(", Text.RegularExpressions.RegexOptions.IgnoreCase)
            consulta = Text.RegularExpressions.Regex.Replace(consulta, "\bCHARINDEX\;", "Instr(", Text.RegularExpressions.RegexOptions.IgnoreCase)
        End If

        Try

            Using adaptador As New OleDb.OleDbDataAdapter(consulta, Me._conexion)
                Using dt As New DataTable()
                    adaptador.Fill(dt)
                    resulsql = dt.CreateDataReader()
                End Using
            End Using

        Catch ex As OleDb.OleDbException
            ' Only on the Access path does a provider error show a message box with the rewritten
            ' query and error code; other failures return Nothing silently.
            If esAccess2000 Then
                MsgBox("consulta_BD " & vbCrLf & "Consulta: " & consulta & vbCrLf & "error al ejecutar la consulta: " & ex.ToString & vbCrLf & "Código del error: " & CStr(ex.ErrorCode), MsgBoxStyle.Critical, "Error")
            End If
        Catch ex As Exception

        End Try

        Return resulsql

    End Function

    ''' <summary>
    ''' The table is created before Fill, so a query that fails inside Fill returns an empty or
    ''' partly filled table rather than Nothing.
    ''' </summary>
    Public Function ConsultaBD_DataTable(ByVal consulta As String) As DataTable
        Dim resulsql As DataTable = Nothing

        If esAccess2000 Then
            consulta = consulta.Replace("GETDATE()", "NOW()")
            consulta = LiteralesVaciosANull(consulta)
            consulta = Text.RegularExpressions.Regex.Replace(consulta, "\bLEN\(", "Len(", Text.RegularExpressions.RegexOptions.IgnoreCase)
            consulta = Text.RegularExpressions.Regex.Replace(consulta, "\bCHARINDEX\;", "Instr(", Text.RegularExpressions.RegexOptions.IgnoreCase)
        End If

        Try

            Dim adaptador As OleDb.OleDbDataAdapter
            adaptador = New OleDb.OleDbDataAdapter(consulta, Me._conexion)
            resulsql = New DataTable
            adaptador.Fill(resulsql)

        Catch ex As OleDb.OleDbException

        Catch ex As Exception

        End Try

        Return resulsql

    End Function


    ''' <summary>
    ''' Access path: turns each empty string literal into Null and leaves every other literal, with
    ''' its doubled quotes, as it is.
    ''' </summary>
    Private Shared Function LiteralesVaciosANull(ByVal consulta As String) As String
        ' For WHERE a='' AND b='it''s' the pattern takes '' and 'it''s' each as one whole literal,
        ' so the result is WHERE a=Null AND b='it''s'.
        Return Text.RegularExpressions.Regex.Replace(consulta, "'(?:[^']|'')*'", Function(literal) If(literal.Value = "''", "Null", literal.Value))
    End Function

    ''' <summary>
    ''' Executes a non-query and returns the affected row count, or -1 when any exception is caught;
    ''' the *_BD_Local methods treat a result of 0 or more as success.
    ''' </summary>
    Public Function GrabacionBD(ByVal consulta As String, ByVal ParamArray valores() As Object) As Integer
        Dim st As Integer = 0

        If esAccess2000 Then
            consulta = consulta.Replace("GETDATE()", "NOW()")
            consulta = LiteralesVaciosANull(consulta)
            consulta = Text.RegularExpressions.Regex.Replace(consulta, "\bLEN\(", "Len(", Text.RegularExpressions.RegexOptions.IgnoreCase)
            consulta = Text.RegularExpressions.Regex.Replace(consulta, "\bCHARINDEX\;", "Instr(", Text.RegularExpressions.RegexOptions.IgnoreCase)
        End If

        Dim comando As OleDb.OleDbCommand = New OleDb.OleDbCommand

        Try
            comando = New OleDb.OleDbCommand(consulta, Me._conexion)
            For Each valor As Object In valores
                ' Values bind to the "?" placeholders by position, in the order given; on Access
                ' an empty string is sent as DBNull, matching the literal rewrite above.
                comando.Parameters.AddWithValue("?", If(esAccess2000 AndAlso "".Equals(valor), DBNull.Value, valor))
            Next
            st = comando.ExecuteNonQuery()

        Catch ex As OleDb.OleDbException
            st = -1
        Catch ex As Exception
            st = -1
        End Try

        If comando IsNot Nothing Then
            comando.Dispose()
        End If

        Return st

    End Function

    ''' <summary>
    ''' Campos_Valores is a list like "a=1,b=x," whose values are typed from the table's columns;
    ''' the piece after the last comma is never read.
    ''' </summary>
    Public Sub Insert_BD_Local(ByVal Tabla As String, ByVal Campos_Valores As String, ByVal tienda As String, ByVal Migracion As Boolean, Optional ByVal condicion As String = "")

        Dim vcamposSql As String = Nothing
        Dim mcampos() As String
        Dim mvalores1() As String
        Dim mvalores2() As String


        'Pasar los campos y valores a una matriz
        Dim i As Integer
        vcamposSql = "("
        mcampos = Split(Campos_Valores, ",")

        ' Rejoins values that held commas: a piece with no "=" is glued onto the piece before it,
        ' which is blanked. For "a=1,5,b=2," the pieces become "", "a=1,5", "b=2", "". The first
        ' piece has to contain "=", since there is no piece before it to join to.
        For i = 0 To (UBound(mcampos) - 1)

            If InStr(mcampos(i), "=") <= 0 Then

                mcampos(i) = mcampos(i - 1) & "," & mcampos(i)
                mcampos(i - 1) = ""

            End If
        Next

        ' Both arrays keep the same indexes as mcampos; blanked slots stay Nothing, and VB
        ' compares a Nothing string as equal to "", which is how the builder functions skip them.
        mvalores1 = New String(UBound(mcampos)) {}
        mvalores2 = New String(UBound(mcampos) + 1) {}

        For i = 0 To (UBound(mcampos) - 1)

            If mcampos(i) = "" Then Continue For
            mvalores1(i) = Split(mcampos(i), "=")(0)
            ' The value is the text between the first and second "="; any comma inside it is
            ' replaced by the marker "#coma#".
            mvalores2(i) = Replace(Split(mcampos(i), "=")(1), ",", "#coma#", 1, -1, CompareMethod.Binary)

            ' Index UBound-1 is the last piece read, so it closes the column list with ")" unless
            ' tienda is given; then it leaves a trailing comma and tienda is added to the values
            ' further down.
            If i < UBound(mcampos) - 1 Then
                vcamposSql = vcamposSql & mvalores1(i) & ","

            Else
                If tienda.Length > 0 Then
                    vcamposSql = vcamposSql & mvalores1(i) & ","
                Else
                    vcamposSql = vcamposSql & mvalores1(i) & ")"
                End If
            End If

        Next

        Dim ValoresB As String
        Dim Valores As String
        ' Builds the parenthesised value list typed by the table's columns; an unknown field name
        ' makes this call throw, and Insert_BD_Local does not catch it.
        ValoresB = corregir_cadena_insert_bd(Tabla, mvalores1, mvalores2)
        If ValoresB.Length > 0 Then

            If tienda.Length > 0 Then
                ' Removes the ")" that the builder put at the end and closes the list after
                ' tienda; for example "(1,'x')" with tienda "7" becomes "(1,'x', 7)".
                ValoresB = Mid(ValoresB, 1, Len(ValoresB) - 1)
                ValoresB = ValoresB & ", " & tienda & ")"
            End If


            Valores = "insert into " & Tabla & " " & vcamposSql & " values " & ValoresB
            ' The statement is logged only when GrabacionBD caught no error and the caller asked
            ' for it; migracion_bd_local receives the rewritten-free text built here.
            If GrabacionBD(Valores) >= 0 And Migracion Then migracion_bd_local(Valores, tienda)
        End If

    End Sub
    ''' <summary>
    ''' Parses Campos_Valores exactly as Insert_BD_Local does, then builds an UPDATE whose SET list
    ''' depends on the provider; vcamposSql is built here but the statement uses the SET list
    ''' instead.
    ''' </summary>
    Public Sub Update_BD_Local(ByVal Tabla As String, ByVal Campos_Valores As String, ByVal tienda As String, ByVal Migracion As Boolean, Optional ByVal condicion As String = "", Optional ByVal GeneraIncidencia As Boolean = False, Optional ByVal CodIncidencia As String = "", Optional ByVal DetalleModificacion As String = "", Optional ByVal textolibreincidencia As String = "", Optional ByVal codEmpleado_autor As Long = -1)

        Dim vcamposSql As String = Nothing
        Dim mcampos() As String
        Dim mvalores1() As String
        Dim mvalores2() As String
        Dim i As Integer

        'Pasar los campos y valores a una matriz
        vcamposSql = "("
        mcampos = Split(Campos_Valores, ",")

        For i = 0 To (UBound(mcampos) - 1)

            If InStr(mcampos(i), "=") <= 0 Then

                mcampos(i) = mcampos(i - 1) & "," & mcampos(i)
                mcampos(i - 1) = ""

            End If
        Next

        mvalores1 = New String(UBound(mcampos)) {}
        mvalores2 = New String(UBound(mcampos) + 1) {}

        For i = 0 To (UBound(mcampos) - 1)

            If mcampos(i) = "" Then Continue For
            mvalores1(i) = Split(mcampos(i), "=")(0)
            mvalores2(i) = Replace(Split(mcampos(i), "=")(1), ",", "#coma#", 1, -1, CompareMethod.Binary)

            If i < UBound(mcampos) - 1 Then
                vcamposSql = vcamposSql & mvalores1(i) & ","

            Else
                vcamposSql = vcamposSql & mvalores1(i) & "="

            End If
        Next

        Dim ValoresB As String
        Dim ConsultaB As String

        ' On Access the SET list is plain "field=value" pairs and condicion, when given, becomes
        ' the WHERE clause; a non-empty tienda is appended after " and " followed by a single
        ' quote.
        If esAccess2000 Then
            ValoresB = corregir_cadena_update_BD_Local(Tabla, mvalores1, mvalores2)
            If tienda.Length > 0 Then
                ValoresB = ValoresB & " and " & tienda & "'"
            End If
            If condicion = "" Then
                ConsultaB = "Update " & Tabla & " SET " & ValoresB
            Else
                ConsultaB = "Update " & Tabla & " SET " & ValoresB & " where " & condicion
            End If
        Else
            ' Other providers get "T1.field=value" pairs against the bracketed table aliased as
            ' T1.
            ValoresB = corregir_cadena_update_BD_Local_con_alias(Tabla, mvalores1, mvalores2)

            If tienda.Length > 0 Then
                ValoresB = ValoresB & " and " & tienda & "'"
            End If
            If condicion = "" Then
                Dim tablaConAlias As String = "[" & Tabla & "] T1"
                ConsultaB = "Update " & tablaConAlias & " SET " & ValoresB
            Else
                Dim tablaConAlias As String = "[" & Tabla & "] T1"
                ConsultaB = "Update " & tablaConAlias & " SET " & ValoresB
                ' The " join " test is case-insensitive but the split uses the lowercase text
                ' only; without a join, condicion is appended after " from ".
                If LCase(condicion).Contains(" join ") Then
                    Dim con As String() = {" join "}
                    Dim splits() As String = condicion.Split(con, StringSplitOptions.None)
                    Dim condiciones As String = ""
                    For i = 0 To splits.Count - 1
                        If i = splits.Count - 1 Then
                            condiciones = condiciones & " join " & splits(i).ToString
                        Else
                            condiciones = condiciones & " join " & splits(i).ToString & " join "
                        End If
                    Next
                    ConsultaB = ConsultaB & " where " & condiciones
                Else
                    ConsultaB = ConsultaB & " from " & condicion
                End If
            End If
        End If

        ' Must run before GrabacionBD below, because GenerarIncidencia reads the row's current
        ' values through ExisteCondicion, and after the update those would already hold the new
        ' values.
        If GeneraIncidencia Then
            GenerarIncidencia(Tabla, condicion, ValoresB, DetalleModificacion, CodIncidencia, codEmpleado_autor, textolibreincidencia)
        End If

        If GrabacionBD(ConsultaB) >= 0 And Migracion Then migracion_bd_local(ConsultaB, tienda)

    End Sub

    ''' <summary>
    ''' With no condicion the DELETE has no WHERE clause and removes every row of the table.
    ''' </summary>
    Public Sub Delete_BD_Local(ByVal Tabla As String, ByVal tienda As String, ByVal Migracion As Boolean, Optional ByVal condicion As String = "")

        Dim Consulta As String = Nothing

        If condicion = "" Then
            Consulta = "Delete from " & Tabla
        Else
            Consulta = "Delete from " & Tabla & " where " & condicion
        End If

        If GrabacionBD(Consulta) >= 0 And Migracion Then migracion_bd_local(Consulta, tienda)

    End Sub

    ''' <summary>
    ''' Turns parallel name and value arrays into "(v1,v2,...)" with each value written in the SQL
    ''' form its column type needs.
    ''' </summary>
    Private Function corregir_cadena_insert_bd(ByVal cadenaNombreTabla As String,
    ByVal ArrayStringCamposBDlocal As String(),
    ByVal ArrayStringValoresCorrespondenteBDLocal As String()) As String
        Dim i As Integer
        Dim strCadenaValores As String = ""

        Dim dataSetResult As New DataSet
        ' The column types come from filling the whole table with SELECT *, so every row is read
        ' as well.
        Dim D_adapter As New OleDb.OleDbDataAdapter("SELECT * FROM " & cadenaNombreTabla, _conexion)
        dataSetResult.Reset()
        D_adapter.Fill(dataSetResult, "Reader")
        For i = 0 To UBound(ArrayStringCamposBDlocal) - 1
            If ArrayStringCamposBDlocal(i) = "" Then Continue For
            If ArrayStringValoresCorrespondenteBDLocal(i) IsNot Nothing Then
                ' Doubles single quotes so a value like it's stays inside its literal; the change
                ' is written back into the caller's array.
                If ArrayStringValoresCorrespondenteBDLocal(i).Contains("'") Then ArrayStringValoresCorrespondenteBDLocal(i) = ArrayStringValoresCorrespondenteBDLocal(i).Replace("'", "''")
            End If

            ' The column is looked up by the untrimmed name; a name that matches no column yields
            ' Nothing and the DataType access throws.
            Select Case dataSetResult.Tables("Reader").Columns(ArrayStringCamposBDlocal(i)).DataType.ToString
                Case "System.Int16", "System.Int32", "System.Int64", "System.Byte"
                    strCadenaValores = strCadenaValores & ArrayStringValoresCorrespondenteBDLocal(i) & ","
                Case "System.Double"
                    Dim valorDecimal As String = ArrayStringValoresCorrespondenteBDLocal(i)
                    ' With a comma decimal separator, "1.234,5" loses its thousands dot and
                    ' becomes "1234.5"; otherwise "1,234.5" loses its comma and becomes "1234.5".
                    If coma = "," Then
                        valorDecimal = valorDecimal.Replace(".", "")
                        valorDecimal = valorDecimal.Replace(",", ".")
                    Else
                        valorDecimal = valorDecimal.Replace(",", "")
                    End If
                    strCadenaValores = strCadenaValores & valorDecimal & ","
                Case "System.Boolean"
                    ' An empty boolean value is written as 0; any other text is written unquoted
                    ' as given.
                    strCadenaValores = strCadenaValores & IIf(ArrayStringValoresCorrespondenteBDLocal(i).Length = 0, 0, ArrayStringValoresCorrespondenteBDLocal(i)) & ","
                Case "System.DateTime", "System.Char", "System.String"
                    strCadenaValores = strCadenaValores & "'" & ArrayStringValoresCorrespondenteBDLocal(i) & "',"
                Case Else
                    strCadenaValores = strCadenaValores & "'" & ArrayStringValoresCorrespondenteBDLocal(i) & "',"
            End Select

        Next
        ' Drops the trailing comma; this needs at least one value to have been written, or Mid
        ' gets a negative length and throws.
        strCadenaValores = Mid(strCadenaValores, 1, Len(strCadenaValores) - 1)
        strCadenaValores = "(" & strCadenaValores & ")"
        Return strCadenaValores
    End Function

    ''' <summary>
    ''' Same typing rules as the insert builder, but it returns "field=value" pairs for a SET
    ''' clause, without parentheses.
    ''' </summary>
    Private Function corregir_cadena_update_BD_Local(ByVal cadenaNombreTabla As String,
    ByVal ArrayStringCamposBDlocal As String(),
    ByVal ArrayStringValoresCorrespondenteBDLocal As String()) As String

        Dim i As Integer
        Dim strCadenaValores As String = ""
        Dim dataSetResult As New DataSet

        Dim D_adapter As New OleDb.OleDbDataAdapter("SELECT * FROM " & cadenaNombreTabla, _conexion)
        dataSetResult.Reset()
        D_adapter.Fill(dataSetResult, "Reader")
        For i = 0 To UBound(ArrayStringCamposBDlocal) - 1
            If ArrayStringCamposBDlocal(i) = "" Then Continue For
            If ArrayStringValoresCorrespondenteBDLocal(i) IsNot Nothing Then
                If ArrayStringValoresCorrespondenteBDLocal(i).Contains("'") Then ArrayStringValoresCorrespondenteBDLocal(i) = ArrayStringValoresCorrespondenteBDLocal(i).Replace("'", "''")
            End If

            Select Case dataSetResult.Tables("Reader").Columns(ArrayStringCamposBDlocal(i)).DataType.ToString
                Case "System.Int16", "System.Int32", "System.Int64", "System.Byte"
                    strCadenaValores = strCadenaValores & ArrayStringCamposBDlocal(i) & "=" & ArrayStringValoresCorrespondenteBDLocal(i) & ","
                Case "System.Double"
                    Dim valorDecimal As String = ArrayStringValoresCorrespondenteBDLocal(i)
                    If coma = "," Then
                        valorDecimal = valorDecimal.Replace(".", "")
                        valorDecimal = valorDecimal.Replace(",", ".")
                    Else
                        valorDecimal = valorDecimal.Replace(",", "")
                    End If
                    strCadenaValores = strCadenaValores & ArrayStringCamposBDlocal(i) & "=" & valorDecimal & ","
                Case "System.Boolean"
                    strCadenaValores = strCadenaValores & ArrayStringCamposBDlocal(i) & "=" & IIf(ArrayStringValoresCorrespondenteBDLocal(i).Length = 0, 0, ArrayStringValoresCorrespondenteBDLocal(i)) & ","
                Case "System.DateTime", "System.Char", "System.String"
                    strCadenaValores = strCadenaValores & ArrayStringCamposBDlocal(i) & "='" & ArrayStringValoresCorrespondenteBDLocal(i) & "',"
                Case Else
                    strCadenaValores = strCadenaValores & ArrayStringCamposBDlocal(i) & "='" & ArrayStringValoresCorrespondenteBDLocal(i) & "',"
            End Select

        Next

        strCadenaValores = Mid(strCadenaValores, 1, Len(strCadenaValores) - 1)

        Return strCadenaValores
    End Function

    ''' <summary>
    ''' Like the plain update builder, but it prefixes each field with "T1." and trims names and
    ''' values; the empty-boolean test still uses the untrimmed length.
    ''' </summary>
    Private Function corregir_cadena_update_BD_Local_con_alias(ByVal cadenaNombreTabla As String,
 ByVal ArrayStringCamposBDlocal As String(),
 ByVal ArrayStringValoresCorrespondenteBDLocal As String()) As String

        Dim aliasTabla As String = "T1"
        Dim i As Integer
        Dim strCadenaValores As String = ""
        Dim dataSetResult As New DataSet

        Dim D_adapter As New OleDb.OleDbDataAdapter("SELECT * FROM " & cadenaNombreTabla, _conexion)
        dataSetResult.Reset()
        D_adapter.Fill(dataSetResult, "Reader")
        For i = 0 To UBound(ArrayStringCamposBDlocal) - 1
            If ArrayStringCamposBDlocal(i) = "" Then Continue For
            If ArrayStringValoresCorrespondenteBDLocal(i) IsNot Nothing Then
                If ArrayStringValoresCorrespondenteBDLocal(i).Contains("'") Then ArrayStringValoresCorrespondenteBDLocal(i) = ArrayStringValoresCorrespondenteBDLocal(i).Replace("'", "''")
            End If

            Select Case dataSetResult.Tables("Reader").Columns(Trim(ArrayStringCamposBDlocal(i))).DataType.ToString
                Case "System.Int16", "System.Int32", "System.Int64", "System.Byte"
                    strCadenaValores = strCadenaValores & aliasTabla & "." & Trim(ArrayStringCamposBDlocal(i)) & "=" & Trim(ArrayStringValoresCorrespondenteBDLocal(i)) & ","
                Case "System.Double"
                    Dim valorDecimal As String = Trim(ArrayStringValoresCorrespondenteBDLocal(i))
                    If coma = "," Then
                        valorDecimal = valorDecimal.Replace(".", "")
                        valorDecimal = valorDecimal.Replace(",", ".")
                    Else
                        valorDecimal = valorDecimal.Replace(",", "")
                    End If
                    strCadenaValores = strCadenaValores & aliasTabla & "." & Trim(ArrayStringCamposBDlocal(i)) & "=" & valorDecimal & ","
                Case "System.Boolean"
                    strCadenaValores = strCadenaValores & aliasTabla & "." & Trim(ArrayStringCamposBDlocal(i)) & "=" & IIf(ArrayStringValoresCorrespondenteBDLocal(i).Length = 0, 0, Trim(ArrayStringValoresCorrespondenteBDLocal(i))) & ","
                Case "System.DateTime", "System.Char", "System.String"
                    strCadenaValores = strCadenaValores & aliasTabla & "." & Trim(ArrayStringCamposBDlocal(i)) & "='" & Trim(ArrayStringValoresCorrespondenteBDLocal(i)) & "',"
                Case Else
                    strCadenaValores = strCadenaValores & aliasTabla & "." & Trim(ArrayStringCamposBDlocal(i)) & "='" & Trim(ArrayStringValoresCorrespondenteBDLocal(i)) & "',"
            End Select


        Next
        strCadenaValores = Mid(strCadenaValores, 1, Len(strCadenaValores) - 1)
        Return strCadenaValores
    End Function

    ''' <summary>
    ''' Writes one audit row to incidencias_generales: a short row when DetalleModificacion is
    ''' empty, otherwise one carrying old and new values for three fields.
    ''' </summary>
    Public Sub GenerarIncidencia(ByVal Tabla As String, ByVal condicion As String, ByVal cadenaValores As String, ByVal DetalleModificacion As String, ByVal codigoIncidencia As String, ByVal codEmpleado_Autor As Long, Optional ByVal textolibreincidencia As String = "")

        Dim consultaInsertarIncidencia As String = ""
        Dim datoant As String = ""
        Dim datonue As String = ""
        Dim datoant1 As String = ""
        Dim datonue1 As String = ""
        Dim datoant2 As String = ""
        Dim datonue2 As String = ""
        Dim campo As String = ""
        Dim campo1 As String = ""
        Dim campo2 As String = ""


        consultaInsertarIncidencia = ""
        ' Date and time go in as quoted strings in the current culture's short formats; the
        ' condition is stored in SiteInfo with its quotes doubled, and the free text is bound as
        ' the single parameter.
        If DetalleModificacion = "" Then
            consultaInsertarIncidencia = "insert into incidencias_generales (FechaIncidencia,HoraIncidencia,CodIncidencia_general,TablaAfectada,SiteInfo,TXTLIBREINCIDENCIA,Cod_Empleado)" & _
            " values ('" & Date.Now.ToShortDateString & "','" & Date.Now.ToShortTimeString & "','" & codigoIncidencia & "','" & Tabla & "','" & _
            Replace(condicion, "'", "''") & "',?," & codEmpleado_Autor & ")"

            GrabacionBD(consultaInsertarIncidencia, textolibreincidencia)
        Else
            ' DetalleModificacion must hold at least three comma-separated field names; fewer
            ' makes the Split index throw.
            campo = Split(DetalleModificacion, ",")(0)
            campo1 = Split(DetalleModificacion, ",")(1)
            campo2 = Split(DetalleModificacion, ",")(2)
            ' Nothing is recorded when the condition selects no row.
            If ExisteCondicion(Tabla, condicion, cadenaValores, campo, datoant, datonue, campo1, datoant1, datonue1, campo2, datoant2, datonue2) Then
                consultaInsertarIncidencia = "insert into incidencias_generales (FechaIncidencia,HoraIncidencia,CodIncidencia_general,TablaAfectada,SiteInfo," & _
                "Campo_BD,Dato_Viejo,Dato_Nuevo,Campo_BD1,Dato_Viejo1,Dato_Nuevo1,Campo_BD2,Dato_Viejo2,Dato_Nuevo2,TXTLIBREINCIDENCIA,Cod_Empleado)" & _
                " values ('" & Date.Now.ToShortDateString & "','" & Date.Now.ToShortTimeString & "','" & codigoIncidencia & "','" & Tabla & "','" & _
                Replace(condicion, "'", "''") & "','" & campo & "',?,?,'" & campo1 & "',?,?,'" & _
                campo2 & "',?,?,?," & codEmpleado_Autor & ")"
                ' The seven values fill the seven "?" placeholders in order: each field's old and
                ' new value, then the free text.
                GrabacionBD(consultaInsertarIncidencia, datoant, datonue, datoant1, datonue1, datoant2, datonue2, textolibreincidencia)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes an audit row whose Campo_BD column gets the next identifier number, with the old
    ''' value, new value and free text bound as parameters.
    ''' </summary>
    Public Sub GuardarIncidenciaModificacionEliminacion(ByVal Tabla As String, ByVal condicion As String, ByVal dato1_anterior As String, ByVal dato1_nuevo As String, ByVal codigoIncidencia As String, ByVal codEmpleado_Autor As Long, Optional ByVal textolibreincidencia As String = "")

        Dim consultaInsertarIncidencia As String = ""

        Dim identificador_incidencia As Long = GetNextIncidenceId(codigoIncidencia, condicion)
        consultaInsertarIncidencia = "insert into incidencias_generales (FechaIncidencia,HoraIncidencia,CodIncidencia_general,TablaAfectada,SiteInfo," & _
            "Campo_BD,Dato_Viejo,Dato_Nuevo,TXTLIBREINCIDENCIA,Cod_Empleado)" & _
            " values ('" & Date.Now.ToShortDateString & "','" & Date.Now.ToShortTimeString & "','" & codigoIncidencia & "','" & Tabla & "','" & _
            Replace(condicion, "'", "''") & "'," & identificador_incidencia & ",?,?,?," & codEmpleado_Autor & ")"

        GrabacionBD(consultaInsertarIncidencia, dato1_anterior, dato1_nuevo, textolibreincidencia)
    End Sub

    ''' <summary>
    ''' Returns the highest cod_interno for this incident code among those linked to condicion in
    ''' incidencias_generales_detalle, plus one, or 0 when none exist.
    ''' </summary>
    Friend Function GetNextIncidenceId(ByVal CodigoIncidencia As String, ByVal condicion As String) As Long
        Dim identificador As Long = 0

        ' MAX over no rows yields NULL, which the IsDBNull test below turns into the result 0.
        Dim consultamaximoincidencia As String = "select max(cod_interno)  as codigoincidencia from incidencias_generales where CodIncidencia_general='" & _
               CodigoIncidencia & "' and cod_interno in(select cod_incidencia from incidencias_generales_detalle where campo='" & _
               Replace(condicion, "'", "''") & "')"

        Dim DTR_incidencia As DataTableReader

        DTR_incidencia = ConsultaBD_DataTableReader(consultamaximoincidencia)
        If DTR_incidencia.Read Then
            If Not IsDBNull(DTR_incidencia("codigoincidencia")) Then
                ' For example, a current maximum of 41 returns 42.
                identificador = DTR_incidencia("codigoincidencia") + 1
            End If
        End If

        Return identificador

    End Function

    ''' <summary>
    ''' Tells whether the row that condicion picks in Tabla exists. When it does, it hands back the
    ''' old value of each named field from that row and its new value from cadenaValores.
    ''' </summary>
    Private Function ExisteCondicion(ByVal Tabla As String, ByVal condicion As String, ByVal cadenaValores As String, ByVal campo As String, ByRef datoant As String, ByRef datonue As String, ByVal campo1 As String, ByRef datoant1 As String, ByRef datonue1 As String, ByVal campo2 As String, ByRef datoant2 As String, ByRef datonue2 As String) As Boolean
        ' An empty condicion reads the whole table, and only the first row is then used.
        Dim consulta As String = "select * from " & Tabla
        If condicion <> "" Then consulta = consulta & " where " & condicion

        Dim lector As DataTableReader = ConsultaBD_DataTableReader(consulta)
        ExisteCondicion = lector.Read
        If ExisteCondicion Then
            ' Old values come straight from the row; a field name the table lacks makes the reader
            ' indexer throw.
            datoant = lector(campo).ToString
            datoant1 = lector(campo1).ToString
            datoant2 = lector(campo2).ToString
            ' New values are looked up by name in the SET text and come back upper-cased with
            ' their surrounding quotes removed.
            datonue = obtener_cadena_valor_campo_bd_replace(cadenaValores, campo)
            datonue1 = obtener_cadena_valor_campo_bd_replace(cadenaValores, campo1)
            datonue2 = obtener_cadena_valor_campo_bd_replace(cadenaValores, campo2)
        End If
        lector.Close()
    End Function

    ''' <summary>
    ''' Finds the first "name=value" pair in a comma-separated list whose name matches cadena,
    ''' ignoring case and the pair's surrounding spaces, and returns the value; returns "" when no
    ''' pair matches.
    ''' </summary>
    Private Function obtener_cadena_valor_campo_bd_replace(ByVal cadena_input As String, ByVal cadena As String) As String
        Dim splitdatosconsulta As String() = Split(cadena_input, ",")
        Dim fila As Integer
        Dim encontrado As Boolean
        encontrado = False
        Dim valor As String = ""
        fila = 0
        If UBound(splitdatosconsulta) > 0 Then
            While (fila <= UBound(splitdatosconsulta)) And (encontrado = False)
                If Trim(UCase(Split(splitdatosconsulta(fila), "=")(0))) = UCase(cadena) Then
                    encontrado = True
                    valor = UCase(Split(splitdatosconsulta(fila), "=")(1))
                    valor = Trim(valor)
                    ' Strips one leading and one trailing quote, so "nombre='Ana'" searched with
                    ' "NOMBRE" gives "ANA".
                    If Left(valor, 1) = "'" Then valor = Mid(valor, 2)
                    If Right(valor, 1) = "'" Then valor = Mid(valor, 1, Len(valor) - 1)
                Else
                    fila = fila + 1
                End If
            End While
        Else
            If Trim(UCase(Split(splitdatosconsulta(fila), "=")(0))) = UCase(cadena) Then
                valor = UCase(Split(splitdatosconsulta(fila), "=")(1))
                valor = Trim(valor)
                If Left(valor, 1) = "'" Then valor = Mid(valor, 2)
                If Right(valor, 1) = "'" Then valor = Mid(valor, 1, Len(valor) - 1)
            End If
        End If

        Return valor
    End Function


    ''' <summary>
    ''' Appends the statement as one line to a .SQL file next to the program's folder, creating the
    ''' file if it does not exist.
    ''' </summary>
    Private Sub migracion_bd_local(ByVal sentencia As String, ByVal tienda As String)

        ' Every ",," pair is removed first, so the logged text can differ from the statement that
        ' was executed.
        sentencia = Replace(sentencia, ",,", "")
        ' For a folder of C:\App, carpeta & ".SQL" is C:\App.SQL, so the log lands in C:\ as
        ' App.SQL.
        Dim carpeta As String = frase_en_fichero_final()
        Dim Fichero As String
        If tienda <> "FENROREX60" Then
            ' Dir returns the existing file's name or ""; the FENROREX60 case differs only in the
            ' attribute filter it passes.
            Fichero = Dir(carpeta & ".SQL", vbSystem)
        Else
            Fichero = Dir(carpeta & ".SQL", vbReadOnly)
        End If
        ' When Dir finds nothing, the same file name is used, and the StreamWriter opened in
        ' append mode creates it.
        If Fichero = "" Then Fichero = System.IO.Path.GetFileName(carpeta & ".SQL")
        Dim writer As New System.IO.StreamWriter(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(carpeta & ".SQL"), Fichero), True)
        writer.WriteLine(sentencia)
        writer.Close()
    End Sub

    ''' <summary>
    ''' Upper-cases the data source's file name up to its first dot; for Jet and ACE connections the
    ''' connection's Database value is used instead.
    ''' </summary>
    Public Function obtenerNombreBD() As String
        Dim valor As String = ""

        valor = Split(System.IO.Path.GetFileName(_conexion.DataSource), ".")(0)

        If LCase(_conexion.ConnectionString).Contains("provider=microsoft.jet.oledb.") Or LCase(_conexion.ConnectionString).Contains("provider=microsoft.ace.oledb.") Then
            valor = _conexion.Database
        End If

        Return UCase(valor)
    End Function

    ''' <summary>
    ''' Returns the folder of the assembly that called this function, with "\dataBase\" appended
    ''' when compontent is True.
    ''' </summary>
    Private Function frase_en_fichero_final(Optional ByVal compontent As Boolean = False) As String

        Dim fic As String = Nothing

        fic = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetCallingAssembly().Location)
        If compontent Then fic = fic & "\dataBase\"
        Return fic

    End Function

End Class
