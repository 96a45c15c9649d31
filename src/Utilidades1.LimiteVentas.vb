' Checks whether an installation has reached a record limit for sales after a given date, and
' writes coded stamps into the article tables. Both methods work through the shared _connection
' field, which must be assigned before either is called. ComprobarLimiteItems only reads a count,
' while ModificarCad builds a column assignment list and passes it to Update_BD_Local.
Partial Public Class Utilidades1

    Public Function ComprobarLimiteItems(ByVal tabla As String, ByVal fechaventa As Date) As Boolean
        Dim resultado As Boolean = False
        ' The check only runs when tipo_programa contains either word and ObtenerTipoLic returns
        ' "0"; in every other case the result stays False.
        If (tipo_programa.Contains("Motorista") Or tipo_programa.Contains("Repartidor")) And ObtenerTipoLic() = "0" Then

            ' Only the SERIES table is counted, so any other table name returns False.
            If tabla = "SERIES" Then
                'comprobamos si no hay fecga le pomenos
                If fechaventa = #1/1/2020# Then
                    ' A date of 1 Jan 2020 is treated as no date, so the count starts from the
                    ' current moment instead.
                    fechaventa = Date.Now()
                End If
                ' The date is formatted as MM/dd/yyyy inside # marks, and only sales strictly
                ' after it are counted.
                Dim reader As DataTableReader = _connection.ConsultaBD_DataTableReader("select count(*) as contador from ventas where fv>#" & Format(fechaventa, "MM/dd/yyyy") & "#")
                If reader.Read() Then
                    ' The threshold starts at 1 and becomes 2 or 3 only when tipo_programa exactly
                    ' equals a name in one of the lists below.
                    Dim m1 As Integer = 1
                    If tipo_programa = "Usuarios" Or tipo_programa = "Conteo" Or tipo_programa = "Series" Or tipo_programa = "Trasvases" Or tipo_programa = "Chequeos" _
                        Or tipo_programa = "Disp Fijo" Or tipo_programa = "BasculaVenta" Or tipo_programa = "Lector Codig" Or tipo_programa = "Superarticulo" _
                        Or tipo_programa = "Lotes" Or tipo_programa = "CodBarrFab" Or tipo_programa = "Compras" Or tipo_programa = "Balanza" Or tipo_programa = "Pistolas" Or tipo_programa = "Conecsion" Or tipo_programa = "Regulariz" _
                    Then
                        m1 = 2
                    End If
                    If tipo_programa = "Visita" Or tipo_programa = "A3R Agenda" Or tipo_programa = "Coste" Or tipo_programa = "Estadis" Or tipo_programa = "Pres Cliente" _
                        Or tipo_programa = "EstadiGraf" Or tipo_programa = "Precios" Or tipo_programa = "AbonosVencidos" Then
                        m1 = 3
                    End If
                    ' For example, with a threshold of 2, a count of 2 returns True and a count of
                    ' 1 returns False.
                    If reader("contador") >= m1 Then resultado = True
                End If
                reader.Close()
            End If
        End If
        Return resultado
    End Function
    Public Sub ModificarCad(ByVal tabla As String, ByVal fCad As Date)
        Dim query As String
        Dim crypId As String = ""
        Dim crypIdVal As String = ""
        Dim crypIdIntro As String = ""
        ' The table name is passed as the second argument to each encoding call.
        Dim crypDisc As String = DecodeCharCodes(disco_num, tabla)
        Dim crypProc As String = DecodeCharCodes(Procedure, tabla)
        Dim where As String
        ' Matching is case-insensitive, and any other table leaves the three column names empty.
        Select Case UCase(tabla)
            Case "ARTICULOS"
                crypId = "art_id"
                crypIdVal = "artex_id"
                crypIdIntro = "art_in"
            Case "ARTICU20"
                crypId = "art20_id"
                crypIdVal = "artex20_id"
                crypIdIntro = "art20_in"
        End Select
        where = BuildStamp("V-L", tabla)

        query = ""
        query = query & crypId & " = " & where & ", "
        query = query & crypId & "= " & DecodeCharCodes(BuildDateKey(fCad), tabla) & ", "
        _connection.Update_BD_Local(tabla, query, "", True, crypIdVal & "=" & crypDisc & ", " & crypIdIntro & "=" & crypProc & " ", False, "", "", "", 0)
    End Sub


End Class
