' Keeps the process configuration and scheduling helpers in one place. Parameters come from
' ServidorMySql rows marked with the password 'OE_XML_GENERADOR_PARAM' and set the working mode
' and loop time. Other helpers delete Seguridad rows by FinCopia and count running processes by
' name. At night the module checks Seguridad for recent result-import activity and, when none is
' found, writes start orders back into ServidorMySql for the importers seen in the last day.
Imports OE_DLL_CLASIFICACIONES_64.Cl_Defines
Module Mdl_Funciones

    Function LeerConfiguracionBaseDeDatos() As Boolean
        Dim dt As DataTable
        Dim bRes As Boolean = False
        Dim nbMachine As String = Leer_Nombre_Maquina()
        Dim da As Odbc.OdbcDataAdapter

        ' If the read connection cannot be opened, the function returns False without touching the
        ' current parameters.
        If Not AbrirBBDD("R", bX64) Then Return False

        Dim sSQL As String
        ' ServidorMySql is reused as a key/value store: host selects the machine, user holds the
        ' parameter name and option its value.
        sSQL = "SELECT `host` as nbMachine, `user` as paramName, `option` as paramValue, IFNULL(`port`, '') as commandLineParam FROM ServidorMySql"
        ' ODBC binds the ? placeholder by position, not by the "@host" name. Rows for GENERIC and
        ' for this machine both come back. CogerParametros applies them in row order, so with
        ' duplicates the last row read wins.
        sSQL &= " WHERE UCASE(`host`) IN ('GENERIC', ?)"
        sSQL &= " AND `password` ='OE_XML_GENERADOR_PARAM'"
        dt = New DataTable
        Try
            da = New Odbc.OdbcDataAdapter(sSQL, odbcMySQL)
            da.SelectCommand.Parameters.AddWithValue("@host", UCase(nbMachine))
            da.Fill(dt)
            da.Dispose()
        Catch ex As Exception
            WriteLog("LeerConfiguracionBaseDeDatos: SQL sentence " & sSQL & ". ERR: " & ex.ToString)
            Return False
        End Try
        da = Nothing
        ' With no rows the defaults stay in place, and the function still reports True.
        If dt.Rows.Count > 0 Then
            CogerParametros(dt)
        End If
        dt = Nothing
        CerrarBBDD()
        bRes = True

        Return bRes
    End Function

    Sub CogerParametros(ByVal dt As DataTable)
        Try
            For i As Int16 = 0 To dt.Rows.Count - 1
                ' Parameter names are upper-cased before matching; unknown names are ignored.
                Select Case UCase(dt.Rows(i)("paramName"))
                    Case "MODO_TRABAJO"
                        ' Only the trimmed value "MODO_LOCAL" selects local mode; any other value,
                        ' including an empty one, selects XML_to_BBDD.
                        If Trim(dt.Rows(i)("paramValue")) = "MODO_LOCAL" Then
                            iModoTrabajo = eModoTrabajo.Local
                        Else
                            iModoTrabajo = eModoTrabajo.XML_to_BBDD
                        End If
                    Case "TIEMPO_BUCLE"
                        If IsNumeric(Trim(dt.Rows(i)("paramValue"))) Then
                            ' The value is stored in seconds and converted to milliseconds, so
                            ' "30" becomes 30000. A non-numeric value leaves the previous
                            ' TiempoBucle unchanged.
                            TiempoBucle = CInt(Trim(dt.Rows(i)("paramValue"))) * 1000
                        End If
                End Select
            Next
        Catch ex As Exception
            WriteLog("CogerParametros, ERR: " & ex.ToString)
        End Try
    End Sub

    Sub BorrarRegistroParado(ByVal odbcMysqlTmp As Odbc.OdbcConnection, ByVal sFunc As String)
        Try
            Dim myCommand As Odbc.OdbcCommand
            Dim varr As Int32
            Dim sInsert As String

            ' Every Seguridad row whose FinCopia equals sFunc is deleted; errors are ignored.
            sInsert = "DELETE FROM Seguridad WHERE FinCopia = ?"
            myCommand = New Odbc.OdbcCommand(sInsert, odbcMysqlTmp)
            myCommand.Parameters.AddWithValue("@FinCopia", sFunc)
            Try
                varr = myCommand.ExecuteNonQuery
            Catch ex As Exception
            End Try
        Catch ex As Exception
        End Try

    End Sub

    Function Comprobar_Proceso_Ejecutandose(ByVal sProceso As String) As Integer
        Dim i As Int16
        Dim oProc As Process

        Try
            Comprobar_Proceso_Ejecutandose = -1
            i = 0
            ' The count goes up for each process whose upper-cased name matches the Case values.
            ' If enumeration throws, the result is 0.
            For Each oProc In Process.GetProcesses
                If Not oProc Is Nothing Then
                    Select Case UCase(oProc.ProcessName)
                        Case UCase(sProceso), UCase(sProceso) & ".exe"
                            i = i + 1
                    End Select
                End If
            Next
            Comprobar_Proceso_Ejecutandose = i
        Catch ex As Exception
            Comprobar_Proceso_Ejecutandose = 0
        End Try

    End Function
    Sub ComprobarSiImpResultadosCorriendo(ByVal odbcMysqlTmp As Odbc.OdbcConnection)
        Try
            Dim HQuery As String
            Dim myCommand As Odbc.OdbcCommand
            Dim varr As Int32
            Dim sInsert As String
            Dim dt As DataTable
            Dim iCont As Integer
            Dim iHora As Integer
            Dim i As Integer
            Dim da As Odbc.OdbcDataAdapter
            Dim dDate As Date
            Dim sDateFecha As String
            Dim sDate As String
            Dim sFecha As String
            Dim sProceso As String

            iHora = My.Computer.Clock.LocalTime.Hour
            ' The check runs only when the local hour is 0–7 or 13–23; at 10:00 it does nothing,
            ' at 14:05 it runs.
            If iHora < 8 Or iHora > 12 Then  'NOCHE?
                iCont = 20 'Contamos 20 minutos hacia atrás para comparar.
                ' The cutoff is GMT now minus 20 minutes, written as yyyy-MM-ddTHH:mm:ss. This
                ' fixed-width form makes string comparison against InicioCopia follow time order.
                ' If GMT is 15:30:00, sDate ends in "T15:10:00".
                dDate = DateAdd(DateInterval.Minute, 0 - iCont, My.Computer.Clock.GmtTime)
                sDateFecha = Format(dDate.Year, "0000") & "-" & Format(dDate.Month, "00") & "-" & Format(dDate.Day, "00")
                sDate = sDateFecha & "T" & Format(dDate.Hour, "00") & ":" & Format(dDate.Minute, "00") & ":" & Format(dDate.Second, "00")

                'Calculamos la de ayer
                dDate = DateAdd(DateInterval.Hour, -24, My.Computer.Clock.GmtTime)
                sDateFecha = Format(dDate.Year, "0000") & "-" & Format(dDate.Month, "00") & "-" & Format(dDate.Day, "00")
                sFecha = sDateFecha & "T" & Format(dDate.Hour, "00") & ":" & Format(dDate.Minute, "00") & ":" & Format(dDate.Second, "00")

                ' In LIKE, "_" matches any single character, so both "IMP_RES" and "IMP-RES"
                ' prefixes are counted, along with their INAC- variants.
                HQuery = "SELECT COUNT(*) FROM Seguridad WHERE InicioCopia > '" & sDate & "' AND (FinCopia LIKE 'IMP_RES%' OR FinCopia LIKE 'INAC-IMP_RES%')"
                dt = New DataTable
                Try
                    da = New Odbc.OdbcDataAdapter(HQuery, odbcMysqlTmp)
                    da.Fill(dt)
                    da.Dispose()
                Catch ex As Exception
                    WriteLog("ComprobarSiImpResultadosCorriendo: SQL sentence " & HQuery & ". ERR: " & ex.ToString)
                    Exit Sub
                End Try
                da = Nothing
                If dt.Rows.Count > 0 Then
                    If Not IsDBNull(dt.Rows(0)(0)) Then
                        iCont = dt.Rows(0)(0)
                    Else
                        iCont = 0
                    End If
                Else
                    ' COUNT(*) returns a row, so -1 marks an unexpected empty result. Only an
                    ' exact 0 lets new start orders be written.
                    iCont = -1
                End If
                dt = Nothing
                If iCont = 0 Then 'No estan en marcha estos procesos
                    WriteLog("ComprobarSiImpResultadosCorriendo, Nº de Imp Resultados Activos = " & Trim(iCont))
                    'Buscamos los procesos IMP_RES del dia de ayer:
                    HQuery = "SELECT * FROM Seguridad WHERE InicioCopia < '" & sDate & "' "
                    HQuery = HQuery & " AND  InicioCopia > '" & sFecha & "' "
                    HQuery = HQuery & " AND FinCopia LIKE 'IMP_RES%'"
                    dt = New DataTable
                    Try
                        da = New Odbc.OdbcDataAdapter(HQuery, odbcMysqlTmp)
                        da.Fill(dt)
                        da.Dispose()
                    Catch ex As Exception
                        WriteLog("ComprobarSiImpResultadosCorriendo: SQL sentence " & HQuery & ". ERR: " & ex.ToString)
                        Exit Sub
                    End Try
                    da = Nothing
                    For i = 0 To dt.Rows.Count - 1
                        sProceso = dt.Rows(i)("FinCopia")
                        ' Stripping "IMP-RES-" leaves the rest of FinCopia as the target host. A
                        ' name without that exact prefix is kept whole.
                        sProceso = Replace(sProceso, "IMP-RES-", "")
                        sInsert = "INSERT INTO ServidorMySql (`host`,"
                        sInsert = sInsert & " `user`, "
                        sInsert = sInsert & " `password` "
                        sInsert = sInsert & ",`database` , `option` "
                        sInsert = sInsert & ") VALUES ("
                        ' One start order is inserted per matching Seguridad row, so a host listed
                        ' several times in the window receives several orders. A failed insert is
                        ' logged, and the loop goes on to the next row.
                        sInsert = sInsert & "?,'ARRANCAR_PROGRAMA','PROCESS_STARTER_ORDER_START', 'OE_IMP_RESULTADOS_64.exe','OE_IMP_RESULTADOS_64.exe'"
                        sInsert = sInsert & ")"

                        Try
                            myCommand = New Odbc.OdbcCommand(sInsert, odbcMysqlTmp)
                            myCommand.Parameters.AddWithValue("@host", sProceso)
                            varr = myCommand.ExecuteNonQuery
                            WriteLog("ComprobarSiImpResultadosCorriendo: Arrancado Importer de resultados, SQL sentence " & sInsert)
                        Catch ex As Exception
                            WriteLog("ComprobarSiImpResultadosCorriendo: SQL sentence " & sInsert & ". ERR: " & ex.ToString)
                        End Try
                    Next
                    dt = Nothing
                End If
            End If
        Catch ex As Exception
            WriteLog("ComprobarSiImpResultadosCorriendo: SQL sentence. ERR: " & ex.ToString)
        End Try


    End Sub

End Module
