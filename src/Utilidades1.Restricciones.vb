' Decides whether a licence may keep running by reading usage figures from the database through
' _connection and comparing them with limits chosen by the product edition name. The checks run in
' a fixed order, each only while no earlier one has failed, and every breach is passed to
' GuardarMotivo with a Spanish reason text. The request count from the first query is kept and
' reused by the final check, which applies tighter limits while the installation is still inside
' its demo period.
Partial Public Class Utilidades1

    ''' <summary>
    ''' Returns True only when every applicable limit holds; the first breach sets continuar to
    ''' False, which skips the later query blocks.
    ''' </summary>
    Private Function CheckRestrictions() As Boolean
        Dim continuar As Boolean = True
        Dim resultado As System.Data.DataTableReader
        Dim num_equipo, num_equipo_mes As Int32
        ' All limits start at zero and are only filled by the edition match below.
        Dim max_num_equipos_mes, max_num_equipos_mes1, horas_uso_sit_admin, max_num_equipos_mes_LIN, max_dias_uso_demo, max_num_equipos_mes_demo, max_num_equipos_mes_LIN_demo As Long
        ' The edition name is compared upper-cased. Editions fall into two tiers: 3 requests this
        ' month, 5 last month and 1200 hours, or 5, 10 and 25000. There is no Case Else, so an
        ' unlisted name leaves every limit at zero and any positive count fails the first check.
        Select Case UCase(tipo_programa)
            Case "GESTIONA"
                max_num_equipos_mes = 3
                max_num_equipos_mes1 = 5
                horas_uso_sit_admin = 1200
                max_num_equipos_mes_LIN = 1
                max_dias_uso_demo = 3
                ' Demo limits copy the regular ones; the final check subtracts two from them.
                max_num_equipos_mes_demo = max_num_equipos_mes
                max_num_equipos_mes_LIN_demo = max_num_equipos_mes_LIN
            Case "GESTIONA ADMINISTRACION PLUS"
                max_num_equipos_mes = 5
                max_num_equipos_mes1 = 10
                horas_uso_sit_admin = 25000
                max_num_equipos_mes_LIN = 1
                max_dias_uso_demo = 3
                max_num_equipos_mes_demo = max_num_equipos_mes
                max_num_equipos_mes_LIN_demo = max_num_equipos_mes_LIN
            Case "GESTIONA CORPORATE"
                max_num_equipos_mes = 3
                max_num_equipos_mes1 = 5
                horas_uso_sit_admin = 1200
                max_num_equipos_mes_LIN = 1
                max_dias_uso_demo = 3
                max_num_equipos_mes_demo = max_num_equipos_mes
                max_num_equipos_mes_LIN_demo = max_num_equipos_mes_LIN
            Case "GESTIONA CORPORATE PLUS"
                max_num_equipos_mes = 5
                max_num_equipos_mes1 = 10
                horas_uso_sit_admin = 25000
                max_num_equipos_mes_LIN = 1
                max_dias_uso_demo = 3
                max_num_equipos_mes_demo = max_num_equipos_mes
                max_num_equipos_mes_LIN_demo = max_num_equipos_mes_LIN
            Case "GESTIONA CORPORATE PLUS RENTAL"
                max_num_equipos_mes = 5
                max_num_equipos_mes1 = 10
                horas_uso_sit_admin = 25000
                max_num_equipos_mes_LIN = 1
                max_dias_uso_demo = 3
                max_num_equipos_mes_demo = max_num_equipos_mes
                max_num_equipos_mes_LIN_demo = max_num_equipos_mes_LIN
            Case "GESTIONA CORPORATE RENTAL"
                max_num_equipos_mes = 3
                max_num_equipos_mes1 = 5
                horas_uso_sit_admin = 1200
                max_num_equipos_mes_LIN = 1
                max_dias_uso_demo = 3
                max_num_equipos_mes_demo = max_num_equipos_mes
                max_num_equipos_mes_LIN_demo = max_num_equipos_mes_LIN
            Case "GESTIONA KIT PLUS"
                max_num_equipos_mes = 5
                max_num_equipos_mes1 = 10
                horas_uso_sit_admin = 25000
                max_num_equipos_mes_LIN = 1
                max_dias_uso_demo = 3
                max_num_equipos_mes_demo = max_num_equipos_mes
                max_num_equipos_mes_LIN_demo = max_num_equipos_mes_LIN
            Case "GESTIONA KIT PLUS COMERCIAL"
                max_num_equipos_mes = 5
                max_num_equipos_mes1 = 10
                horas_uso_sit_admin = 25000
                max_num_equipos_mes_LIN = 1
                max_dias_uso_demo = 3
                max_num_equipos_mes_demo = max_num_equipos_mes
                max_num_equipos_mes_LIN_demo = max_num_equipos_mes_LIN
            Case "GESTIONA KIT PLUS RENTAL"
                max_num_equipos_mes = 5
                max_num_equipos_mes1 = 10
                horas_uso_sit_admin = 25000
                max_num_equipos_mes_LIN = 1
                max_dias_uso_demo = 3
                max_num_equipos_mes_demo = max_num_equipos_mes
                max_num_equipos_mes_LIN_demo = max_num_equipos_mes_LIN
            Case "GESTIONA LECTURA"
                max_num_equipos_mes = 3
                max_num_equipos_mes1 = 5
                horas_uso_sit_admin = 1200
                max_num_equipos_mes_LIN = 1
                max_dias_uso_demo = 3
                max_num_equipos_mes_demo = max_num_equipos_mes
                max_num_equipos_mes_LIN_demo = max_num_equipos_mes_LIN
            Case "GESTIONA MANTENIMIENTOS"
                max_num_equipos_mes = 3
                max_num_equipos_mes1 = 5
                horas_uso_sit_admin = 1200
                max_num_equipos_mes_LIN = 1
                max_dias_uso_demo = 3
                max_num_equipos_mes_demo = max_num_equipos_mes
                max_num_equipos_mes_LIN_demo = max_num_equipos_mes_LIN
            Case "GESTIONA RENTAL"
                max_num_equipos_mes = 3
                max_num_equipos_mes1 = 5
                horas_uso_sit_admin = 1200
                max_num_equipos_mes_LIN = 1
                max_dias_uso_demo = 3
                max_num_equipos_mes_demo = max_num_equipos_mes
                max_num_equipos_mes_LIN_demo = max_num_equipos_mes_LIN
        End Select
        ' The largest id in uso_programas is used as the request count, with no date filter. It is
        ' kept in num_equipo_mes for the demo check. With a limit of 3, a highest id of 4 fails.
        resultado = _connection.ConsultaBD_DataTableReader("select max(id) as 'id' from uso_programas")
        If resultado.Read Then
            num_equipo_mes = resultado("id")
            If num_equipo_mes > max_num_equipos_mes Then
                continuar = False
                GuardarMotivo("Excedido el número de peticiones de licencia en el mes en curso.")
            End If
        End If
        ' Each reader is closed before resultado is reused for the next query.
        resultado.Close()
        If continuar Then
            ' Matches rows whose calendar month number is one less than the current one; the year
            ' is not compared.
            resultado = _connection.ConsultaBD_DataTableReader("select max(id) as 'id' from uso_programas where (month(now())-1)=month(fecha)")
            If resultado.Read Then
                If resultado("id") > max_num_equipos_mes1 Then
                    continuar = False
                    GuardarMotivo("Excedido el número de peticiones de licencia en el mes anterior.")
                End If
            End If
            resultado.Close()
        End If

        If continuar Then
            ' Sums numeroHoras as a time value, converts it to seconds and divides by 3600 to get
            ' hours, so 7200 seconds gives 2. The condition "where 1" keeps every row.
            resultado = _connection.ConsultaBD_DataTableReader("select TIME_TO_SEC(sum(numeroHoras))/3600 as 'horas' from uso_programas where 1")
            If resultado.Read Then
                If resultado("id") > horas_uso_sit_admin Then
                    continuar = False
                    GuardarMotivo("Excedido el número de horas de uso de la licencia.")
                End If
            End If
            resultado.Close()
        End If

        If continuar Then
            ' Looks for earlier installations marked 'baja' or 'demo' whose num_serie equals
            ' either disco_num or the value DecodeCharCodes returns for Procedure. It takes the
            ' highest matching id across both. In each value, backslashes and single quotes are
            ' doubled before it is joined into the SQL text.
            Dim comando As String = "select max(reg) as reg from (select i.id as 'reg' from instalaciones_programas i, programas p where i.num_serie='" & Replace(Replace(disco_num, "\", "\\"), "'", "''") & "' and p.id=i.programa and (i.status='baja' or i.status='demo') union select i.id as 'reg' from instalaciones_programas i, programas p where i.num_serie ='" & Replace(Replace(DecodeCharCodes(Procedure, ""), "\", "\\"), "'", "''") & "' and p.id=i.programa and (i.status='baja' or i.status='demo')) as t"
            resultado = _connection.ConsultaBD_DataTableReader(comando)
            If resultado.Read Then
                ' Val turns the returned value into a number. num_equipo keeps it for the demo
                ' check and stays 0 if no row was read.
                num_equipo = Val(resultado("reg"))
                If num_equipo > max_num_equipos_mes_LIN Then
                    continuar = False
                    GuardarMotivo("Excedido el número de principiantes con una linea de negocio.")
                End If
            End If
            resultado.Close()
        End If


        If continuar Then
            ' True while the installation is younger than max_dias_uso_demo days. For example, if
            ' it was installed one day ago with a 3-day window, the installation date plus 3 days
            ' is still after now.
            If obtenerF_Instalacion().AddDays(max_dias_uso_demo) > DateTime.Now Then
                ' Inside the demo window the thresholds are two below the demo limits. A limit of
                ' 3 becomes 1, so a request count of 2 fails. Both checks here can fail, and then
                ' both reasons are recorded.
                If num_equipo_mes > (max_num_equipos_mes_demo - 2) Then
                    continuar = False
                    GuardarMotivo("Excedido el número de peticiones de licencia en el mes en curso.")
                End If
                If num_equipo > (max_num_equipos_mes_LIN_demo - 2) Then
                    continuar = False
                    GuardarMotivo("Excedido el número de peticiones de licencia en el mes anterior.")
                End If
            End If
        End If

        Return continuar
    End Function

End Class
