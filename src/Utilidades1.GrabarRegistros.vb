' Builds identification records from the disco_num and Procedure values, stores them through the
' shared _connection, and answers licence-date and reminder questions. SaveRecords assembles two
' parallel strings and may append one identifier to both. It trims a trailing suffix, issues two
' GrabacionBD writes and then calls RegOkWin. ComprobarFechas returns fixed results for some
' param1 values and otherwise compares today with the licence start and expiry dates.
' IsReminderDue reads a stored count keyed by both identifiers, then tests the installation
' window, the weekday and a threshold.
Imports Decryption

Partial Public Class Utilidades1

    ''' <summary>
    ''' When ultimo_registro is empty, the Select is skipped and only the base stamps are written.
    ''' The match ignores case because of UCase, and a value that matches neither case adds nothing.
    ''' </summary>
    Private Sub SaveRecords(Optional ByVal ultimo_registro As String = "")
        Dim clave, registro_aux As String
        Dim registro As String = BuildStamp(StringConstants.GetString(4266), StringConstants.GetString(8193))
        clave = StringConstants.GetString(10517) & registro & StringConstants.GetString(6516)

        registro = BuildStamp(StringConstants.GetString(4266), StringConstants.GetString(9536))
        registro_aux = StringConstants.GetString(10556) & registro & StringConstants.GetString(6516)

        If ultimo_registro <> "" Then
            Select Case UCase(ultimo_registro)
                Case StringConstants.GetString(10585)
                    ' Each branch appends the same identifier to both strings, decoded once per
                    ' key, so the two records stay aligned.
                    clave = clave & StringConstants.GetString(10617) & DecodeCharCodes(Procedure, StringConstants.GetString(8193)) & StringConstants.GetString(516)
                    registro_aux = registro_aux & StringConstants.GetString(10654) & DecodeCharCodes(Procedure, StringConstants.GetString(9536)) & StringConstants.GetString(516)
                Case StringConstants.GetString(10606)
                    clave = clave & StringConstants.GetString(10699) & DecodeCharCodes(disco_num, StringConstants.GetString(8193)) & StringConstants.GetString(516)
                    registro_aux = registro_aux & StringConstants.GetString(10736) & DecodeCharCodes(disco_num, StringConstants.GetString(9536)) & StringConstants.GetString(516)
            End Select
        End If

        ' The cut happens only when the suffix matches. Mid takes a substring whose start and
        ' length both come from constants.
        If Right(clave, NumericConstants.ReadInt32(8624)) = StringConstants.GetString(5973) Then
            clave = Mid(clave, NumericConstants.ReadInt32(8636), Len(clave) - NumericConstants.ReadInt32(8640))
        End If
        If Right(registro_aux, NumericConstants.ReadInt32(8644)) = StringConstants.GetString(5973) Then
            registro_aux = Mid(registro_aux, NumericConstants.ReadInt32(8656), Len(registro_aux) - NumericConstants.ReadInt32(8660))
        End If

        ' The first write uses the 8193 key and the second the 9536 key. If GrabacionBD throws,
        ' the second write and RegOkWin are skipped.
        _connection.GrabacionBD(StringConstants.GetString(10781) & clave & StringConstants.GetString(10874) & DecodeCharCodes(disco_num, StringConstants.GetString(8193)) & StringConstants.GetString(10925) & DecodeCharCodes(Procedure, StringConstants.GetString(8193)) & StringConstants.GetString(516))
        _connection.GrabacionBD(StringConstants.GetString(9380) & registro_aux & StringConstants.GetString(9477) & DecodeCharCodes(disco_num, StringConstants.GetString(9536)) & StringConstants.GetString(9553) & DecodeCharCodes(Procedure, StringConstants.GetString(9536)) & StringConstants.GetString(516))

        RegOkWin()
    End Sub

    ''' <summary>
    ''' Records that this machine's registration went through: a fresh stamp under the 8193 key,
    ''' written for the disk serial and Procedure in the form of the first write of SaveRecords.
    ''' </summary>
    Private Sub RegOkWin()
        Dim registro As String = BuildStamp(StringConstants.GetString(4266), StringConstants.GetString(8193))
        _connection.GrabacionBD(StringConstants.GetString(10781) & StringConstants.GetString(10517) & registro & StringConstants.GetString(6516) & StringConstants.GetString(10874) & DecodeCharCodes(disco_num, StringConstants.GetString(8193)) & StringConstants.GetString(10925) & DecodeCharCodes(Procedure, StringConstants.GetString(8193)) & StringConstants.GetString(516))
    End Sub

    Public Function ComprobarFechas(param1 As Integer) As Boolean
        ComprobarFechas = NumericConstants.ReadInt32(8728) <> 0

        ' These param1 values return fixed results without reading any dates.
        If (param1 = NumericConstants.ReadInt32(8732) Or param1 = NumericConstants.ReadInt32(8736)) Then
            ComprobarFechas = NumericConstants.ReadInt32(8740) <> 0
        ElseIf param1 = NumericConstants.ReadInt32(8744) Then
            ComprobarFechas = NumericConstants.ReadInt32(8748) <> 0
        Else
            Dim Fecha_Inicio_Licencia As Date = ObtenerFechaInicioLicencia()
            Dim Fecha_Caducidad As Date = ObtenerFechaCaducidad()

            ' And does not short-circuit here, so both DateDiff values are computed. Each
            ' comparison must equal a constant-derived Boolean, and the result changes from its
            ' default only when both tests match.
            If (DateDiff(CType(NumericConstants.ReadInt32(8752), DateInterval), Date.Now, Fecha_Inicio_Licencia, CType(NumericConstants.ReadInt32(8756), FirstDayOfWeek), CType(NumericConstants.ReadInt32(8760), FirstWeekOfYear)) > NumericConstants.ReadInt32(8764)) = (NumericConstants.ReadInt32(8768) <> 0) _
                And (DateDiff(CType(NumericConstants.ReadInt32(8772), DateInterval), Date.Now, Fecha_Caducidad, CType(NumericConstants.ReadInt32(8776), FirstDayOfWeek), CType(NumericConstants.ReadInt32(8780), FirstWeekOfYear)) < NumericConstants.ReadInt32(8784)) = (NumericConstants.ReadInt32(8788) <> 0) Then
                ComprobarFechas = NumericConstants.ReadInt32(8792) <> 0
            End If
        End If
    End Function
    Private Function IsReminderDue() As Boolean
        IsReminderDue = NumericConstants.ReadInt32(8796) <> 0
        ' f_inst keeps this default when the query returns no row.
        Dim f_inst As Long = NumericConstants.ReadInt32(8800)

        ' The two identifiers are joined with no separator. Only the first row is read, and the
        ' reader is closed immediately afterwards.
        Dim lectura_bd As DataTableReader = _connection.ConsultaBD_DataTableReader(StringConstants.GetString(10974) & disco_num & Procedure & StringConstants.GetString(516))
        If lectura_bd.Read Then
            ' Val reads the leading number, so "12abc" gives 12 and "abc" gives 0.
            f_inst = CLng(Val(lectura_bd(StringConstants.GetString(11079))))
        End If: lectura_bd.Close()

        ' The installation window ends a constant number of months after obtenerF_Instalacion. The
        ' reminder is due only inside it, on one of four weekdays, with a count above the
        ' threshold.
        If (obtenerF_Instalacion().AddMonths(NumericConstants.ReadInt32(8804)) > Date.Now) = (NumericConstants.ReadInt32(8812) <> 0) Then
            If Date.Now.DayOfWeek = CType(NumericConstants.ReadInt32(8816), DayOfWeek) _
                Or Date.Now.DayOfWeek = CType(NumericConstants.ReadInt32(8820), DayOfWeek) _
                Or Date.Now.DayOfWeek = CType(NumericConstants.ReadInt32(8824), DayOfWeek) _
                Or Date.Now.DayOfWeek = CType(NumericConstants.ReadInt32(8828), DayOfWeek) Then
                If f_inst > NumericConstants.ReadInt32(8832) Then
                    IsReminderDue = NumericConstants.ReadInt32(8836) <> 0
                End If
            End If
        End If

    End Function

End Class
