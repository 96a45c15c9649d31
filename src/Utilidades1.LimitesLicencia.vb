' Enforces licence limits by reading stored limits and live counts from the database through the
' shared _connection. It also answers whether the full licence is present and whether a table may
' take more items. EvaluateLicense loads all limits from one row first, then runs its count checks
' in sequence, and records a reason through GuardarMotivo whenever a count exceeds its limit.
' LicCompleta and ComprobarLimiteItems each run one query and start from a default result that
' only a matching row can change. Each method closes every reader it opens before returning.
Imports Decryption

Partial Public Class Utilidades1
    ''' <summary>
    ''' Counts gathered in the early stages feed the grace-period check at the end, so the order of
    ''' the stages matters.
    ''' </summary>
    Private Function EvaluateLicense() As Boolean
        Dim totalEquipo As Integer
        Dim totalRegistros As Integer
        Dim resultado As Boolean
        ' Integer to Boolean conversion: zero gives False and any other value gives True; this is
        ' the result if no stage changes it.
        resultado = NumericConstants.ReadInt32(9328)
        Dim maxRegistros As Long
        Dim maxSegundaTabla As Long
        Dim maxTerceraTabla As Long
        Dim maxEquipo As Long
        Dim diasGracia As Long
        Dim maxRegistrosGracia As Long
        Dim maxEquipoGracia As Long
        ' Only the first row is read; if the query returns none, every limit stays 0, so any
        ' positive count later exceeds it (for example, 5 records against a limit of 0).
        Dim lector As System.Data.DataTableReader = _connection.ConsultaBD_DataTableReader(StringConstants.GetString(11553))
        If lector.Read Then
            maxRegistros = CType(lector(StringConstants.GetString(11602)), Long)
            maxSegundaTabla = CType(lector(StringConstants.GetString(11619)), Long)
            maxTerceraTabla = CType(lector(StringConstants.GetString(11638)), Long)
            maxEquipo = CType(lector(StringConstants.GetString(11655)), Long)
            diasGracia = CType(lector(StringConstants.GetString(11672)), Long)
            maxRegistrosGracia = CType(lector(StringConstants.GetString(11691)), Long)
            maxEquipoGracia = CType(lector(StringConstants.GetString(11710)), Long)
        End If
        lector.Close()
        lector = _connection.ConsultaBD_DataTableReader(StringConstants.GetString(11219))
        If lector.Read Then
            ' totalRegistros is kept for the grace check and stays 0 when no row comes back.
            ' Example: 1200 records against a maxRegistros of 1000 changes the result and stores
            ' the reason.
            totalRegistros = CType(lector(StringConstants.GetString(11328)), Integer)
            If totalRegistros > maxRegistros Then
                resultado = CBool(NumericConstants.ReadInt32(9332))
                GuardarMotivo(StringConstants.GetString(4299))
            End If
        End If
        lector.Close()
        ' From here on, each stage runs only while resultado is still True, so once a stage clears
        ' it, later counts are not queried and their reasons are not stored.
        If resultado Then
            lector = _connection.ConsultaBD_DataTableReader(StringConstants.GetString(11345))
            If lector.Read Then
                ' The field is compared as an Object against the Long limit, so the comparison is
                ' resolved at run time; only a strictly greater count trips it, and an equal count
                ' passes.
                If lector(StringConstants.GetString(11328)) > maxSegundaTabla Then
                    resultado = CBool(NumericConstants.ReadInt32(9340))
                    GuardarMotivo(StringConstants.GetString(8849))
                End If
            End If
            lector.Close()
        End If
        If resultado Then
            lector = _connection.ConsultaBD_DataTableReader(StringConstants.GetString(11440))
            If lector.Read Then
                If lector(StringConstants.GetString(11328)) > maxTerceraTabla Then
                    resultado = CBool(NumericConstants.ReadInt32(9348))
                    GuardarMotivo(StringConstants.GetString(11533))
                End If
            End If
            lector.Close()
        End If
        If resultado Then
            ' The query text is assembled from fixed pieces plus disco_num and the decoded
            ' Procedure value, so the count is taken for these identifiers.
            lector = _connection.ConsultaBD_DataTableReader(String.Concat(New String() {StringConstants.GetString(11722), StringConstants.GetString(10974), disco_num, StringConstants.GetString(10474), DecodeCharCodes(Procedure, StringConstants.GetString(9536)), StringConstants.GetString(516)}))
            If lector.Read Then
                ' Val reads the leading number in the field's text and gives 0 if there is none,
                ' so a non-numeric value counts as zero.
                totalEquipo = CInt(Val(lector(StringConstants.GetString(11079))))
                If totalEquipo > maxEquipo Then
                    resultado = CBool(NumericConstants.ReadInt32(9376))
                    GuardarMotivo(StringConstants.GetString(11538))
                End If
            End If
            lector.Close()
        End If
        If resultado Then
            ' The grace checks apply only once the installation date plus diasGracia days is now
            ' or past; for example, with diasGracia 30 they start 30 days after installation and
            ' stay on from then.
            If obtenerF_Instalacion().AddDays(diasGracia) <= Date.Now Then
                ' The grace limit is lowered by a constant before comparing, and totalRegistros
                ' comes from the first stage; this check and the machine check below run
                ' independently, so both reasons may be stored.
                If totalRegistros > maxRegistrosGracia - NumericConstants.ReadInt32(9388) Then
                    resultado = CBool(NumericConstants.ReadInt32(9392))
                    GuardarMotivo(StringConstants.GetString(11543))
                End If
                If totalEquipo > maxEquipoGracia - NumericConstants.ReadInt32(9396) Then
                    resultado = CBool(NumericConstants.ReadInt32(9400))
                    GuardarMotivo(StringConstants.GetString(11548))
                End If
            End If
        End If
        EvaluateLicense = resultado
    End Function
    Public Function LicCompleta() As Boolean
        Dim resultado As Boolean = CBool(NumericConstants.ReadInt32(9404))
        ' disco_num and Procedure are decoded with the same key string so that both can be placed
        ' in the query below.
        Dim disco_numL As String = DecodeCharCodes(disco_num, StringConstants.GetString(8193))
        Dim procL As String = DecodeCharCodes(Procedure, StringConstants.GetString(8193))
        Dim lector As System.Data.DataTableReader = _connection.ConsultaBD_DataTableReader(String.Concat(New String() {StringConstants.GetString(11722), StringConstants.GetString(11729), disco_numL, StringConstants.GetString(8450), procL, StringConstants.GetString(516)}))
        If lector.Read Then
            ' The full licence needs the field at one index to be DBNull and a fixed slice of
            ' another field, once encoded with the same key, to equal a stored string; Substring
            ' throws ArgumentOutOfRangeException if that text is shorter than start plus length.
            If IsDBNull(lector(NumericConstants.ReadInt32(9432))) Then
                If EncodeCharIndices(lector(NumericConstants.ReadInt32(9440)).ToString.Substring(NumericConstants.ReadInt32(9444), NumericConstants.ReadInt32(9448)), StringConstants.GetString(8193)) = StringConstants.GetString(4257) Then
                    resultado = CBool(NumericConstants.ReadInt32(9460))
                End If
            End If
        End If
        lector.Close()
        ' With no row or no match, the initial default is returned unchanged.
        LicCompleta = resultado
    End Function
    ''' <summary>
    ''' The cap applies only to certain program types on one licence type; in every other case the
    ''' default set on the next line is returned.
    ''' </summary>
    Public Function ComprobarLimiteItems(tabla As String) As Boolean
        Dim resultado As Boolean = CBool(NumericConstants.ReadInt32(9464))


        ' The outer test uses Contains on tipo_programa, while the inner cases below use exact
        ' equality; CDbl parses the stored string with the current culture, and Or evaluates both
        ' Contains calls.
        If (tipo_programa.Contains(StringConstants.GetString(100)) Or tipo_programa.Contains(StringConstants.GetString(11814))) And ObtenerTipoLic() = CDbl(StringConstants.GetString(4278)) Then
            ' The table name is appended to the query text as given, so the caller must supply the
            ' exact table name.
            Dim lector As System.Data.DataTableReader = _connection.ConsultaBD_DataTableReader(String.Concat(StringConstants.GetString(11825), tabla))
            If lector.Read Then
                ' UCase lets the name match whatever its case, provided the case strings are upper
                ' case; a name matching no case leaves the result at its default.
                Select Case UCase(tabla)
                    Case StringConstants.GetString(11902)
                        ' Because the test is >=, reaching the cap counts: with a cap of 50, the
                        ' 50th item already triggers it.
                        If lector(StringConstants.GetString(11328)) >= CInt(NumericConstants.ReadInt32(9532)) Then
                            resultado = CBool(NumericConstants.ReadInt32(9540))
                        End If
                    Case StringConstants.GetString(11925)
                        ' For this table the cap depends on whether one of two exact program types
                        ' is running; every other type uses the second cap.
                        If tipo_programa = StringConstants.GetString(134) Or tipo_programa = StringConstants.GetString(12033) Then
                            If lector(StringConstants.GetString(11328)) >= CInt(NumericConstants.ReadInt32(9560)) Then
                                resultado = CBool(NumericConstants.ReadInt32(9568))
                            End If
                        Else
                            If lector(StringConstants.GetString(11328)) >= CInt(NumericConstants.ReadInt32(9572)) Then
                                resultado = CBool(NumericConstants.ReadInt32(9580))
                            End If
                        End If
                    Case StringConstants.GetString(11944)
                        If lector(StringConstants.GetString(11328)) >= CInt(NumericConstants.ReadInt32(9584)) Then
                            resultado = CBool(NumericConstants.ReadInt32(9592))
                        End If
                    Case StringConstants.GetString(11959)
                        If lector(StringConstants.GetString(11328)) >= CInt(NumericConstants.ReadInt32(9596)) Then
                            resultado = CBool(NumericConstants.ReadInt32(9604))
                        End If
                    Case StringConstants.GetString(11978)
                        If tipo_programa = StringConstants.GetString(134) Or tipo_programa = StringConstants.GetString(12033) Then
                            If lector(StringConstants.GetString(11328)) >= CInt(NumericConstants.ReadInt32(9624)) Then
                                resultado = CBool(NumericConstants.ReadInt32(9632))
                            End If
                        Else
                            If lector(StringConstants.GetString(11328)) >= CInt(NumericConstants.ReadInt32(9636)) Then
                                resultado = CBool(NumericConstants.ReadInt32(9644))
                            End If
                        End If
                    Case StringConstants.GetString(11997)
                        If tipo_programa = StringConstants.GetString(134) Or tipo_programa = StringConstants.GetString(12033) Then
                            If lector(StringConstants.GetString(11328)) >= CInt(NumericConstants.ReadInt32(9664)) Then
                                resultado = CBool(NumericConstants.ReadInt32(9672))
                            End If
                        Else
                            If lector(StringConstants.GetString(11328)) >= CInt(NumericConstants.ReadInt32(9676)) Then
                                resultado = CBool(NumericConstants.ReadInt32(9684))
                            End If
                        End If
                    Case StringConstants.GetString(12014)
                        If lector(StringConstants.GetString(11328)) >= CInt(NumericConstants.ReadInt32(9688)) Then
                            resultado = CBool(NumericConstants.ReadInt32(9696))
                        End If
                End Select
            End If
            ' The reader is closed only inside the outer If, since no reader is opened otherwise.
            lector.Close()
        End If
        ComprobarLimiteItems = resultado
    End Function
End Class
