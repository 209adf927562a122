''' <summary>
''' Runs the daily sends. Two of the routines work the same way. Each builds today's date as an
''' eight-digit year-month-day value and selects the distinct competitions that have a Calendario
''' row for that date, a Servicios row with a given SiglasProducto and idEstado 0. It then calls
''' Generar_Fichero_Para_Envio_Automatico once per competition with a "COM=" parameter. The calendar
''' routine asks for CAL then CSF output for competitions outside sport IDs 9, 109, 10, 11, 12, 212
''' and 112. The CMP routine covers only IDs 12, 112 and 212, so the two never pick the same sport.
''' The agenda routine makes one call that is not tied to any query. All three use the caller's open
''' ODBC connection and report through WriteLog.
''' </summary>
Module Mdl_FuncPeriodicas

    Public Sub EnviarCalendarioCompeticionesDelDia(ByVal odbcMysqlTmp As Odbc.OdbcConnection)

        WriteLog("EnviarCalendarioCompeticionesDelDia: Inicio")

        Dim sDia, sSQL As String
        Dim dtCompeticiones As DataTable
        Dim dataAdapter As Odbc.OdbcDataAdapter
        Dim i, contador As Integer
        Dim idCompe As String


        ' Each part is zero-padded, so month 3 and day 7 end the value in "0307". The value is
        ' pasted into the SQL without quotes, so Fecha is compared against a bare eight-digit
        ' literal.
        Dim szFecha = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)

        idCompe = ""
        sDia = ""
        ' DISTINCT keeps each idCompe once even when a competition has several calendar rows for
        ' the day, so each one is generated only once per run.
        sSQL = "SELECT DISTINCT(idCompe) FROM Calendario WHERE Fecha = " + Trim(szFecha)

        'solo las competiciones que tengan servicio de calendario 
        sSQL = sSQL & " AND "
        sSQL = sSQL & " idCompe IN (SELECT DISTINCT(idCompe) FROM Servicios WHERE SiglasProducto = 'CNC')"

        ' Controlar que no venga de SDAPI Y TENIS.
        sSQL = sSQL & " AND "
        ' Sport IDs 12, 112 and 212 are excluded here and are exactly the ones EnviarCMPTenis
        ' selects, so no competition goes through both routines.
        sSQL = sSQL & " idCompe IN (SELECT idCompe FROM Competiciones WHERE idEstado = 0 AND idDeporte NOT IN (9,109,10,11,12,212,112))"


        dtCompeticiones = New DataTable
        Try
            dataAdapter = New Odbc.OdbcDataAdapter(sSQL, odbcMysqlTmp)
            dataAdapter.Fill(dtCompeticiones)
            dataAdapter.Dispose()
        Catch ex As Exception
            WriteLog("EnviarCalendarioCompeticionesDelDia: SQL sentence " & sSQL & ". ERR: " & ex.ToString)
            ' A failed query returns before the closing "Fin" log line, so a log with "Inicio" and
            ' no "Fin" points to this branch.
            Exit Sub
        End Try
        dataAdapter = Nothing

        Try

            contador = 0
            For i = 0 To dtCompeticiones.Rows.Count - 1
                ' The counter goes up before the generation calls, so it includes competitions
                ' whose generation then failed. The final count equals the rows read unless the
                ' loop is cut short.
                contador = contador + 1
                idCompe = ""
                ' This line is outside the per-row Try. An exception here is caught by the outer
                ' handler and stops all remaining rows.
                idCompe = "COM=" & Trim(dtCompeticiones.Rows(i).Item("idCompe"))

                Try
                    ' Crear Calendario y enviarlo
                    Generar_Fichero_Para_Envio_Automatico(odbcMysqlTmp, dtCompeticiones.Rows(i).Item("idCompe"), "CAL", idCompe)
                    ' CSF follows CAL in the same Try. If CAL throws, CSF is skipped for that
                    ' competition, but the loop carries on with the next row.
                    Generar_Fichero_Para_Envio_Automatico(odbcMysqlTmp, dtCompeticiones.Rows(i).Item("idCompe"), "CSF", idCompe)
                Catch ex As Exception
                    WriteLog("EnviarCalendarioCompeticionesDelDia, CAL o CSF: " + dtCompeticiones.Rows(i).Item("idCompe") + "Err: " + ex.ToString)
                End Try
            Next

            dtCompeticiones = Nothing

        Catch ex As Exception
            WriteLog("EnviarCalendarioCompeticionesDelDia," & ex.ToString)
        End Try

        WriteLog("EnviarCalendarioCompeticionesDelDia: Fin. Nº de competiciones proesdas: " + Trim(contador))
    End Sub

    Public Sub EnviarAgendaDelDia(ByVal odbcMysqlTmp As Odbc.OdbcConnection)

        WriteLog("EnviarAgendaDelDia: Inicio")

        Try

            Dim sDia As String

            sDia = ""
            ' No query runs first, so this single call is made on every invocation whatever
            ' today's calendar holds. It passes the fixed competition argument 9999 and type AGE
            ' instead of a "COM=" value.
            Generar_Fichero_Para_Envio_Automatico(odbcMysqlTmp, 9999, "AGE", sDia)


        Catch ex As Exception
            WriteLog("EnviarAgendaDelDia," & ex.ToString)
        End Try
    End Sub

    Public Sub EnviarCMPTenis(ByVal odbcMysqlTmp As Odbc.OdbcConnection)

        WriteLog("EnviarCMPTenis: Inicio")

        Dim sDia, sSQL As String
        Dim dtCompeticiones As DataTable
        Dim dataAdapter As Odbc.OdbcDataAdapter
        Dim i, contador As Integer
        Dim idCompe As String


        Dim szFecha = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)

        idCompe = ""
        sDia = ""
        sSQL = "SELECT DISTINCT(idCompe) FROM Calendario WHERE Fecha = " + Trim(szFecha)

        'solo las competiciones que tengan servicio de calendario 
        sSQL = sSQL & " AND "
        sSQL = sSQL & " idCompe IN (SELECT DISTINCT(idCompe) FROM Servicios WHERE SiglasProducto = 'CMP')"

        sSQL = sSQL & " AND "
        ' Only sport IDs 12, 112 and 212 with service code CMP are selected. Otherwise the query
        ' matches the calendar routine's date and idEstado filters.
        sSQL = sSQL & " idCompe IN (SELECT idCompe FROM Competiciones WHERE idEstado = 0 AND idDeporte IN (12,112,212))"


        dtCompeticiones = New DataTable
        Try
            dataAdapter = New Odbc.OdbcDataAdapter(sSQL, odbcMysqlTmp)
            dataAdapter.Fill(dtCompeticiones)
            dataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(" EnviarCMPTenis: SQL sentence " & sSQL & ". ERR: " & ex.ToString)
            Exit Sub
        End Try
        dataAdapter = Nothing

        Try

            contador = 0
            For i = 0 To dtCompeticiones.Rows.Count - 1
                contador = contador + 1
                idCompe = ""
                idCompe = "COM=" & Trim(dtCompeticiones.Rows(i).Item("idCompe"))

                ' Each competition gets one CMP call. A failure is logged and the loop continues,
                ' so one bad competition does not block the others.
                Try
                    ' Crear Calendario y enviarlo
                    Generar_Fichero_Para_Envio_Automatico(odbcMysqlTmp, dtCompeticiones.Rows(i).Item("idCompe"), "CMP", idCompe)
                Catch ex As Exception
                    WriteLog("EnviarCMPTenis, CMP " + Trim(dtCompeticiones.Rows(i).Item("idCompe")) + "Err: " + ex.ToString)
                End Try
            Next

        Catch ex As Exception
            WriteLog("EnviarCMPTenis," & ex.ToString)
        End Try

        WriteLog("EnviarCMPTenis: Fin. Nº de competiciones procesadas: " + Trim(contador))
    End Sub

End Module
