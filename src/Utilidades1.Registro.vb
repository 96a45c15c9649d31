' Turns a delimited registration string into one batch of licence-table changes and passes it to
' the local database layer. It splits the string into date and mode fields, reads a key from the
' database, and derives two short tokens from the current minute by encrypting each three times
' with that key. The table name picks the field prefix and the row-filter identifiers, and the
' mode field decides which date and token pieces join the batch. Today's date, disk, processor and
' counter pieces are then appended on every call.
Imports System.Management
Imports System.Security.Cryptography
Imports System.Data.Odbc
Imports System.Text


Imports System.Net.Mail

Imports System.Data.SqlClient


Imports System.Security.AccessControl
Imports System.Drawing.Imaging


Imports Decryption


Partial Public Class Utilidades1

   

    ''' <summary>
    ''' cadenaR must hold enough separator-delimited fields for every index read below, or the array
    ''' lookup after Split throws before any database work starts.
    ''' </summary>
    Public Sub RegOk(ByVal cadenaR As String, ByVal tabla As String, ByVal numlic As String)


        ' These stay empty when tabla matches neither case of the table switch, so the pieces and
        ' the row filter built later carry no prefix or identifiers.
        Dim contratacion As String = ""
        Dim codigo_tabla As String = ""
        Dim codigo_campo As String = ""
        Dim disco_cod As String = ""
        Dim proc As String = ""

        ' hora_act is part of the combined token and also chooses which update pieces are added
        ' further down.
        Dim hora_act As String = Split(cadenaR, StringConstants.GetString(1270))(NumericConstants.ReadInt32(7648))

        ' The year is a fixed string joined to one field before conversion, and month and day come
        ' from two other fields; a non-numeric field or an impossible calendar date throws here.
        Dim f_conv As New Date(CInt(CLng(StringConstants.GetString(9111) & Split(cadenaR, StringConstants.GetString(1270))(NumericConstants.ReadInt32(7660)))), CInt(Split(cadenaR, StringConstants.GetString(1270))(NumericConstants.ReadInt32(7672))), CInt(Split(cadenaR, StringConstants.GetString(1270))(NumericConstants.ReadInt32(7684))))

        Dim fr As Date = f_conv

        ' The current minute gets a fixed prefix only when its text has a set length, giving the
        ' first plain token.
        Dim segundos_in As String = IIf(Date.Now.Minute.ToString.Length = NumericConstants.ReadInt32(7688), StringConstants.GetString(3305) & Date.Now.Minute.ToString, Date.Now.Minute.ToString)
        ' The second plain token is the minute raised to a stored power and padded the same way;
        ' the next line cuts it to a fixed span, so the text must be long enough or Substring
        ' throws.
        Dim milisegundos_in As String = IIf((Date.Now.Minute ^ NumericConstants.ReadDouble(7692)).ToString.Length = NumericConstants.ReadInt32(7700), StringConstants.GetString(3305) & (Date.Now.Minute ^ NumericConstants.ReadDouble(7704)).ToString, (Date.Now.Minute ^ NumericConstants.ReadDouble(7712)).ToString)
        milisegundos_in = milisegundos_in.Substring(NumericConstants.ReadInt32(7720), NumericConstants.ReadInt32(7724))

        Dim keyRec As String = ""
        ' Only the first row's key column is read; with no row, keyRec keeps its initial value.
        Dim drLeer = _connection.ConsultaBD_DataTableReader(StringConstants.GetString(9116))
        If drLeer.Read Then
            keyRec = drLeer(StringConstants.GetString(9171))
        End If
        drLeer.Close()


        ' Each token goes through Crypt three times with the same key and is then trimmed to a
        ' fixed slice, so the stored value depends on key, minute and slice bounds together.
        segundos_in = Crypt(Crypt(Crypt(segundos_in, keyRec), keyRec), keyRec).Substring(NumericConstants.ReadInt32(7728), NumericConstants.ReadInt32(7732))
        milisegundos_in = Crypt(Crypt(Crypt(milisegundos_in, keyRec), keyRec), keyRec).Substring(NumericConstants.ReadInt32(7736), NumericConstants.ReadInt32(7740))

        ' The encoded mode field sits between the two encrypted minute tokens.
        Dim cadena_in As String = segundos_in & DecodeCharCodes(hora_act, tabla) & milisegundos_in


        ' The comparison uses upper case, so the caller's casing of the table name does not
        ' matter.
        Select Case UCase(tabla)
            Case StringConstants.GetString(8241)

                contratacion = StringConstants.GetString(8683)
                codigo_tabla = StringConstants.GetString(9184)
                codigo_campo = StringConstants.GetString(9199)
                disco_cod = DecodeCharCodes(disco_num, tabla)
                proc = DecodeCharCodes(Procedure, tabla)

            Case StringConstants.GetString(8666)

                contratacion = StringConstants.GetString(8694)
                codigo_tabla = StringConstants.GetString(9214)
                codigo_campo = StringConstants.GetString(9237)
                disco_cod = DecodeCharCodes(disco_num, tabla)
                proc = DecodeCharCodes(Procedure, tabla)

        End Select

        Dim consulta As String = ""

        ' Every piece has the same shape: prefix, fragment, value, terminator. The
        ' registration-date piece always comes first.
        consulta = consulta & contratacion & StringConstants.GetString(9260) & DecodeCharCodes(BuildDateKey(fr), tabla) & StringConstants.GetString(5346)

        ' Mode values outside these three cases add nothing here.
        Select Case hora_act

            Case StringConstants.GetString(4257)

                consulta = consulta & contratacion & StringConstants.GetString(9265) & cadena_in & StringConstants.GetString(5346)
                consulta = consulta & contratacion & StringConstants.GetString(9270) & DecodeCharCodes(BuildDateKey(fr), tabla) & StringConstants.GetString(5346)
                consulta = consulta & contratacion & StringConstants.GetString(9275) & DecodeCharCodes(BuildDateKey(Date.Now), tabla) & StringConstants.GetString(5346)

                If tipo_programa.Contains(StringConstants.GetString(100)) Then
                    consulta = consulta & contratacion & StringConstants.GetString(9280) & segundos_in & DecodeCharCodes(StringConstants.GetString(3305), tabla) & milisegundos_in & StringConstants.GetString(5346)
                End If

            ' Same as the first case but without the registration-date piece.
            Case StringConstants.GetString(4260)

                consulta = consulta & contratacion & StringConstants.GetString(9265) & cadena_in & StringConstants.GetString(5346)
                consulta = consulta & contratacion & StringConstants.GetString(9275) & DecodeCharCodes(BuildDateKey(Date.Now), tabla) & StringConstants.GetString(5346)

                If tipo_programa.Contains(StringConstants.GetString(100)) Then
                    consulta = consulta & contratacion & StringConstants.GetString(9280) & segundos_in & DecodeCharCodes(StringConstants.GetString(3305), tabla) & milisegundos_in & StringConstants.GetString(5346)
                End If

            ' Pieces are added here only when the program type contains the marker string, and
            ' cadena_in is rebuilt around a fixed encoded value instead of the mode field.
            Case StringConstants.GetString(4275)

                If tipo_programa.Contains(StringConstants.GetString(100)) Then
                    cadena_in = segundos_in & DecodeCharCodes(StringConstants.GetString(4257), tabla) & milisegundos_in
                    consulta = consulta & contratacion & StringConstants.GetString(9280) & segundos_in & DecodeCharCodes(StringConstants.GetString(4257), tabla) & milisegundos_in & StringConstants.GetString(5346)
                    consulta = consulta & contratacion & StringConstants.GetString(9270) & DecodeCharCodes(BuildDateKey(fr), tabla) & StringConstants.GetString(5346)
                    consulta = consulta & contratacion & StringConstants.GetString(9275) & DecodeCharCodes(BuildDateKey(Date.Now), tabla) & StringConstants.GetString(5346)
                    consulta = consulta & contratacion & StringConstants.GetString(9265) & cadena_in & StringConstants.GetString(5346)
                End If

        End Select


        ' An install date later than the current clock adds an extra piece carrying today's date.
        Dim fecha_i As Date = obtenerF_Instalacion()
        If fecha_i > Date.Now Then
            consulta = consulta & contratacion & StringConstants.GetString(9287) & DecodeCharCodes(BuildDateKey(Date.Now), tabla) & StringConstants.GetString(5346)
        End If

        ' This piece and the disk, processor and counter pieces below are added on every call,
        ' whatever the mode.
        consulta = consulta & contratacion & StringConstants.GetString(9292) & DecodeCharCodes(BuildDateKey(Date.Now), tabla) & StringConstants.GetString(5346)

        consulta = consulta & contratacion & StringConstants.GetString(9297) & DecodeCharCodes(disco_num, tabla) & StringConstants.GetString(5346)

        consulta = consulta & contratacion & StringConstants.GetString(9304) & DecodeCharCodes(Procedure, tabla) & StringConstants.GetString(5346)

        ' The counter is the table's current number plus a stored increment, written as text.
        Dim numero_ac As String = CStr(numeroActual(tabla) + NumericConstants.ReadInt32(8176))
        consulta = consulta & contratacion & StringConstants.GetString(9311) & numero_ac & StringConstants.GetString(5346)

        ' The filter pairs each name chosen for the table with its encoded disk or processor
        ' value, so a table outside both cases gets empty names and values.
        _connection.Update_BD_Local(tabla, consulta, StringConstants.GetString(9318), NumericConstants.ReadInt32(8204) <> 0,
                                    codigo_tabla & StringConstants.GetString(5986) & disco_cod & StringConstants.GetString(8743) & codigo_campo & StringConstants.GetString(5986) & proc & StringConstants.GetString(516),
                                    NumericConstants.ReadInt32(8244) <> 0, "", "", "", NumericConstants.ReadInt32(8248))

    End Sub

  

End Class
