' Builds and checks a desktop program's licence data in a database. BuildLicenseCode returns a
' machine code made from the day of the month, the disk serial and the start of the program type.
' It also runs checks that only cause side effects: CheckRecordsMatch compares a terminal record
' with its copy, and ComprobarFechas or IsReminderDue run depending on the licence type. On
' failure it calls SaveRecords("") and, for most failures, GuardarMotivo to log the reason.
' RepararDatosTerminal rewrites one table's rows with a fresh stamp from BuildStamp and a future
' date key, and every method reaches the database through _connection.
Imports System.Math
Imports Decryption

Partial Public Class Utilidades1

    ''' <summary>
    ''' Adds the reason to a fixed prefix and writes it together with disk_num and Procedure, both
    ''' encoded with the same fixed key, so the row can be matched to this machine and process.
    ''' </summary>
    Public Sub GuardarMotivo(ByVal motivo As String)
        Dim fecha As String = StringConstants.GetString(9331) + motivo
        _connection.GrabacionBD(StringConstants.GetString(9380) & fecha & StringConstants.GetString(9477) & DecodeCharCodes(disco_num, StringConstants.GetString(9536)) & StringConstants.GetString(9553) & DecodeCharCodes(Procedure, StringConstants.GetString(9536)) & StringConstants.GetString(516))
    End Sub
    ''' <summary>
    ''' Rewrites the terminal rows of the named table; the table name also serves as the encoding
    ''' key for every value and the filter.
    ''' </summary>
    Public Sub RepararDatosTerminal(ByVal tabla As String)
        Dim valores As String = ""
        Dim asteriscos As String = ""

        Dim asteriscos2 As String = ""
        Dim codigo9 As String = DecodeCharCodes(disco_num, tabla)
        Dim codigo10 As String = ""
        Dim codigo10_A As String = DecodeCharCodes(Procedure, tabla)

        ' tabla is upper-cased before matching. A name that matches neither case leaves
        ' asteriscos, asteriscos2 and codigo10 empty, so the values and filter are built without
        ' them.
        Select Case UCase(tabla)
            Case StringConstants.GetString(8241)
                asteriscos = StringConstants.GetString(8683)
                asteriscos2 = StringConstants.GetString(9184)
                codigo10 = StringConstants.GetString(9199)
            Case StringConstants.GetString(8666)
                asteriscos = StringConstants.GetString(8694)
                asteriscos2 = StringConstants.GetString(9214)
                codigo10 = StringConstants.GetString(9237)
        End Select

        Dim instruccion As String = BuildStamp(StringConstants.GetString(4269), tabla)

        valores = valores & asteriscos & StringConstants.GetString(9265) & instruccion & StringConstants.GetString(5346)

        ' The second value is a date key for today moved by a fixed number of days, encoded with
        ' the table name.
        valores = valores & asteriscos & StringConstants.GetString(9260) & DecodeCharCodes(BuildDateKey(System.DateTime.Now.AddDays(NumericConstants.ReadDouble(8336))), tabla) & StringConstants.GetString(5346)

        ' The filter joins asteriscos2 with the disk serial and Procedure, both encoded with the
        ' table name, so only this machine's row is updated.
        _connection.Update_BD_Local(tabla, valores, StringConstants.GetString(9318), NumericConstants.ReadInt32(8348) <> 0, asteriscos2 & StringConstants.GetString(5986) & codigo9 & StringConstants.GetString(8743) & codigo10 & StringConstants.GetString(5986) & codigo10_A & StringConstants.GetString(516), NumericConstants.ReadInt32(8388) <> 0, "", "", "", NumericConstants.ReadInt32(8392))


    End Sub
    ''' <summary>
    ''' Returns a time-based piece, then valor encoded with clave, then a second time-based piece.
    ''' </summary>
    Private Function BuildStamp(ByVal valor As String, ByVal clave As String) As String
        ' Uses the current minute as text; when that text has a set length, a prefix string is
        ' added in front.
        Dim codigo9_1 As String = IIf(System.DateTime.Now.Minute.ToString().Length = NumericConstants.ReadInt32(8396), StringConstants.GetString(3305) + System.DateTime.Now.Minute.ToString(), System.DateTime.Now.Minute.ToString())
        ' Raises the minute to a power and applies the same length and prefix rule, then cuts a
        ' fixed slice in the next line. Substring throws if the text is too short.
        Dim codigo9_2 As String = IIf(Pow(System.DateTime.Now.Minute, NumericConstants.ReadDouble(8400)).ToString().Length = NumericConstants.ReadInt32(8408), StringConstants.GetString(3305) + Pow(System.DateTime.Now.Minute, NumericConstants.ReadDouble(8412)).ToString(), (Pow(System.DateTime.Now.Minute, NumericConstants.ReadDouble(8420)).ToString))
        codigo9_2 = codigo9_2.Substring(NumericConstants.ReadInt32(8428), NumericConstants.ReadInt32(8432))
        Dim numSerieDisco As String = ""

        ' Reads the disk serial from the database. If no row comes back, numSerieDisco stays empty
        ' and Crypt runs with an empty key.
        Dim lectorDR As DataTableReader = _connection.ConsultaBD_DataTableReader(StringConstants.GetString(9116))
        If lectorDR.Read() Then
            numSerieDisco = lectorDR.Item(StringConstants.GetString(9171))
        End If
        lectorDR.Close()

        ' Each piece is encrypted three times with the serial, then cut to a fixed slice.
        codigo9_1 = Crypt(Crypt(Crypt(codigo9_1, numSerieDisco), numSerieDisco), numSerieDisco).Substring(NumericConstants.ReadInt32(8436), NumericConstants.ReadInt32(8440))
        codigo9_2 = Crypt(Crypt(Crypt(codigo9_2, numSerieDisco), numSerieDisco), numSerieDisco).Substring(NumericConstants.ReadInt32(8444), NumericConstants.ReadInt32(8448))

        Dim codigoMaqSinEncriptar As String = codigo9_1 + DecodeCharCodes(valor, clave) + codigo9_2

        Return codigoMaqSinEncriptar

    End Function
    ''' <summary>
    ''' The returned code depends only on the day, disk_num and tipo_programa. The checks below
    ''' never change it and can only reset the records.
    ''' </summary>
    Public Function BuildLicenseCode() As String

        Dim tipoLic As Integer = ObtenerTipoLic()
        Dim codigoMaq As String = Date.Now.Day & disco_num & Left(tipo_programa, NumericConstants.ReadInt32(8452))


        ' The Boolean is mapped to 1 or 0 and compared with a stored number, which decides whether
        ' a match or a mismatch triggers the reset.
        If (If(CheckRecordsMatch(), 1, 0) = NumericConstants.ReadInt32(8456)) Then
            SaveRecords("")
            GuardarMotivo(StringConstants.GetString(4284))
        End If
        ' tipoLic is an Integer compared with a string, so VB converts one side before comparing.
        If (tipoLic = StringConstants.GetString(3305)) Then
            If (If(ComprobarFechas(tipoLic), 1, 0) = NumericConstants.ReadInt32(8460)) Then
                SaveRecords("")
                GuardarMotivo(StringConstants.GetString(9111))
            End If
        Else
            ' Date checks for the second licence type run only when the program type contains a
            ' given text.
            If (If(tipo_programa.Contains(StringConstants.GetString(100)), 1, 0) = NumericConstants.ReadInt32(8464)) Then
                If (tipoLic = StringConstants.GetString(4257)) Then
                    If (If(ComprobarFechas(tipoLic), 1, 0) = NumericConstants.ReadInt32(8468)) Then
                        SaveRecords("")
                        GuardarMotivo(StringConstants.GetString(9111))
                    End If
                End If
            End If

        End If

        ' For this licence type a due reminder resets the records without logging a reason.
        If (tipoLic = StringConstants.GetString(4263)) Then
            If (If(IsReminderDue(), 1, 0) = NumericConstants.ReadInt32(8472)) Then
                SaveRecords("")
            End If
        End If

        Return codigoMaq

    End Function
    ''' <summary>
    ''' Looks up a terminal record and its copy, both keyed by disk_num and Procedure but encoded
    ''' with different keys. It then compares them field by field.
    ''' </summary>
    Private Function CheckRecordsMatch() As Boolean
        Dim diferenciaProc As Boolean = NumericConstants.ReadInt32(8476) <> 0
        Dim instruccion = StringConstants.GetString(9610) & DecodeCharCodes(disco_num, StringConstants.GetString(8193)) & StringConstants.GetString(8206) & DecodeCharCodes(Procedure, StringConstants.GetString(8193)) & StringConstants.GetString(516)
        Dim i As Integer
        Dim instruccion2 = StringConstants.GetString(9966) & DecodeCharCodes(disco_num, StringConstants.GetString(9536)) & StringConstants.GetString(10474) & DecodeCharCodes(Procedure, StringConstants.GetString(9536)) & StringConstants.GetString(516)

        Dim lectorDR = _connection.ConsultaBD_DataTableReader(instruccion)
        Dim lectorDR2 = _connection.ConsultaBD_DataTableReader(instruccion2)

        ' `And` runs both Read calls even when the first one fails. If either record is missing,
        ' the result comes from a stored number.
        If lectorDR.Read And lectorDR2.Read Then
            i = NumericConstants.ReadInt32(8528)
            ' The loop runs over the first reader's fields and stops as soon as diferenciaProc
            ' becomes False, so later fields are not compared. The copy must have at least as many
            ' fields.
            While i < lectorDR.FieldCount And diferenciaProc
                If i = NumericConstants.ReadInt32(8532) Or i = NumericConstants.ReadInt32(8536) Then
                    If lectorDR.Item(i).ToString.Length > NumericConstants.ReadInt32(8540) Then
                        ' Two set fields that are longer than a threshold are compared by a fixed
                        ' slice. Each slice is encoded with its own table's key.
                        If EncodeCharIndices(lectorDR.Item(i).ToString.Substring(NumericConstants.ReadInt32(8544), NumericConstants.ReadInt32(8548)), StringConstants.GetString(8241)) <> EncodeCharIndices(lectorDR2.Item(i).ToString.Substring(NumericConstants.ReadInt32(8552), NumericConstants.ReadInt32(8556)), StringConstants.GetString(8666)) Then
                            diferenciaProc = NumericConstants.ReadInt32(8568) <> 0
                        End If
                    Else
                        If lectorDR.Item(i) <> lectorDR2.Item(i) Then
                            diferenciaProc = NumericConstants.ReadInt32(8576) <> 0
                        End If
                    End If
                ElseIf i = NumericConstants.ReadInt32(8580) Then
                    If lectorDR.Item(i) <> lectorDR2.Item(i) Then
                        diferenciaProc = NumericConstants.ReadInt32(8588) <> 0
                    End If
                Else
                    ' Any other field of the copy is re-encoded from the copy's key to the first
                    ' record's key before it is compared.
                    If lectorDR.Item(i) <> DecodeCharCodes(EncodeCharIndices(lectorDR2.Item(i), StringConstants.GetString(9536)), StringConstants.GetString(8193)) Then
                        diferenciaProc = NumericConstants.ReadInt32(8596) <> 0
                    End If
                End If
                i += NumericConstants.ReadInt32(8600)
            End While
        Else
            diferenciaProc = NumericConstants.ReadInt32(8604) <> 0
        End If
        lectorDR2.Close()
        lectorDR.Close()
        Return diferenciaProc
    End Function

End Class
