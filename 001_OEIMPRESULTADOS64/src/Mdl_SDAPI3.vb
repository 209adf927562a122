''' <summary>
''' Matches games from an external feed, held in the shared strParSDAPI and strCompeSDAPI records,
''' against rows of the Calendario table over the shared odbcMySQL connection, and keeps their
''' dates, teams, scores and audit stamps in step. SDAPI_GetCodigosGsEquipos first copies the home
''' and away team ids, names, countries and stadiums from Equipos into strParSDAPI.
''' CasarCalendario_SDAPI_Gs then refreshes a row already linked by idCalSDAPI, links an existing
''' row found by teams and date, or inserts a new row; the refresh and link paths hand off to
''' ActualizarResultadoFechaSDAPI. ActualizarResultadoPartido_SDAPI_Gs is a score-only refresh for a
''' game already linked, ImportClfCompeticionesCambiadas reloads standings for a comma-separated
''' list of competitions, and SDAPI_DardeAltaStageId stores a stage id in Geca_Gsm. Most errors are
''' caught, logged and often mailed, so callers see Boolean results or changed shared fields rather
''' than exceptions.
''' </summary>
Module Mdl_SDAPI3

    ''' <summary>
    ''' Writes Stageid into stageSDAPI of the Geca_Gsm rows whose idCompeGsm is 99999 and whose
    ''' idCompeSDAPI, idCompe, CodFase and idRoundGsm equal the arguments; iPuestoEnJuego is the
    ''' value compared with idRoundGsm. If no row matches, the UPDATE simply changes nothing and
    ''' nothing is reported. A failing statement is only written to the log, so the caller cannot
    ''' tell success from failure.
    ''' </summary>
    Public Sub SDAPI_DardeAltaStageId(ByVal idCompe As Integer, ByVal idCompeSDAPi As String, _
                                      ByVal CodFase As Integer, ByVal Stageid As String, ByVal iPuestoEnJuego As Integer)

        Dim sSQL As String = "UPDATE Geca_Gsm SET stageSDAPI = ? WHERE idCompeGsm = 99999"

        sSQL = sSQL & " AND idCompeSDAPI = ?"
        ' The integer arguments are concatenated into the text, while the two strings go through ?
        ' placeholders; ODBC binds placeholders by position, so the parameters added below must
        ' follow the order of the ? marks: the stage first, then the competition id.
        sSQL = sSQL & " AND idCompe = " & Trim(CStr(idCompe))
        sSQL = sSQL & " AND CodFase = " & Trim(CStr(CodFase))
        sSQL = sSQL & " AND idRoundGsm = " & Trim(CStr(iPuestoEnJuego))


        Dim odbcCommand As Odbc.OdbcCommand
        ' Uses the module-level odbcMySQL connection; ExecuteNonQuery needs that connection to be
        ' open already, otherwise it throws and the Catch below only logs it.
        odbcCommand = New Odbc.OdbcCommand(sSQL, odbcMySQL)
        ' If() turns a Nothing Stageid into an empty string, so a value is always bound for the
        ' first placeholder.
        odbcCommand.Parameters.AddWithValue("?", If(Stageid, ""))
        odbcCommand.Parameters.AddWithValue("?", Trim(idCompeSDAPi))

        Try
            odbcCommand.ExecuteNonQuery()
        Catch ex As Exception
            Call WriteLog("SDAPI_DardeAltaStageId: SQL sentence " & sSQL & ". ERR: " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Looks up the two teams of the current game by their feed ids (home_team_id and away_team_id
    ''' of strParSDAPI) within the sport of strCompeSDAPI and copies id, name, country and stadium
    ''' into the Loc or Vis fields of strParSDAPI. CasarCalendario_SDAPI_Gs builds its searches and
    ''' its INSERT from idLoc, idVis, nbLoc, nbVis, paisL, paisV and idEstadioLoc, so this must run
    ''' first for the same game. Nothing is returned; a team that isn't found leaves its fields
    ''' holding whatever the previous game left there.
    ''' </summary>
    Public Sub SDAPI_GetCodigosGsEquipos()
        'Obtener codigos GS de los equipos participantes
        'a partir del campo idEquipoSDAPI de la tabla equipos
        ' idEquipoSDAPI     vs    idEquipo(GS)
        Dim sSQL As String
        sSQL = "SELECT idEquipo, nbEquipo, Pais, Grupo, idEquipoSDAPI, idEstadio" & _
                " FROM Equipos WHERE idDeporte = " & Trim(CStr(strCompeSDAPI.idDeporte))
        sSQL = sSQL & " AND  (idEquipoSDAPI= ? " & _
                        " OR idEquipoSDAPI= ?)"
        ' Rows with an empty idEquipoSDAPI are excluded, so an empty feed id can never match the
        ' teams that have no feed id assigned.
        sSQL = sSQL & " AND  idEquipoSDAPI <> ''"
        Dim tbEquipos As New DataTable
        Dim da As Odbc.OdbcDataAdapter
        Try
            da = New Odbc.OdbcDataAdapter(sSQL, odbcMySQL)
            ' The first placeholder gets the home id and the second the away id; because the
            ' condition is an OR the order doesn't change which rows come back, but both must be
            ' bound or the command fails.
            da.SelectCommand.Parameters.AddWithValue("?", Trim(strParSDAPI.home_team_id))
            da.SelectCommand.Parameters.AddWithValue("?", Trim(strParSDAPI.away_team_id))
            ' Fill opens and closes the connection by itself when it is closed, so this lookup
            ' works whether or not odbcMySQL is open.
            da.Fill(tbEquipos)
            da.Dispose()
        Catch ex As Exception
            Call WriteLog("SDAPI_GetCodigosGsEquipos: SQL sentence " & sSQL & ". ERR: " & ex.ToString)
            ' On a failed query the sub returns before touching strParSDAPI, leaving its team
            ' fields as they were.
            Exit Sub
        End Try
        da = Nothing
        Try
            Dim i As Integer
            For i = 0 To tbEquipos.Rows.Count - 1
                ' A row whose feed id equals home_team_id fills the home fields and every other
                ' row fills the away fields. Example: with home id X and away id Y, the row for X
                ' sets idLoc, nbLoc, paisL and idEstadioLoc, and the row for Y sets idVis, nbVis,
                ' paisV and idEstadioVis. If several rows carry the away id, the last one read
                ' wins.
                If tbEquipos.Rows(i)("idEquipoSDAPI") = strParSDAPI.home_team_id Then
                    strParSDAPI.idLoc = CInt(tbEquipos.Rows(i)("idEquipo"))
                    strParSDAPI.nbLoc = CStr(tbEquipos.Rows(i)("nbEquipo"))
                    strParSDAPI.paisL = CStr(tbEquipos.Rows(i)("Pais"))
                    ' CInt on a NULL idEstadio throws; the Catch below then logs the error, and
                    ' the fields already copied for that team stay as they are.
                    strParSDAPI.idEstadioLoc = CInt(tbEquipos.Rows(i)("idEstadio"))
                Else
                    strParSDAPI.idVis = CInt(tbEquipos.Rows(i)("idEquipo"))
                    strParSDAPI.nbVis = CStr(tbEquipos.Rows(i)("nbEquipo"))
                    strParSDAPI.paisV = CStr(tbEquipos.Rows(i)("Pais"))
                    strParSDAPI.idEstadioVis = CInt(tbEquipos.Rows(i)("idEstadio"))
                End If
            Next
            tbEquipos = Nothing
        Catch ex As Exception
            Call WriteLog("SDAPI_GetCodigosGsEquipos: SQL sentence. ERR: " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Links the current feed game (strParSDAPI.game_id) to a Calendario row. A row already
    ''' carrying this idCalSDAPI is refreshed through ActualizarResultadoFechaSDAPI. Otherwise a row
    ''' with the same competition and teams near the same date is linked by writing game_id into its
    ''' idCalSDAPI, but only when that column is empty or -1. Failing both, a new row is inserted.
    ''' The result is True when a refresh or link found changes or a row was inserted. bAnadidos
    ''' becomes True only on the insert path and returns to False if the INSERT fails.
    ''' </summary>
    Public Function CasarCalendario_SDAPI_Gs(ByRef bAnadidos As Boolean) As Boolean


        Dim sSQL As String
        Dim sUsrAlta As String = ""
        Dim sUsrAltaResul As String = ""
        Dim sUsrModif As String
        Dim sUsrModifResul As String
        ' Both outputs start as False, so every early Exit Function (unknown provider, failed
        ' query) reports that nothing was matched or added.
        CasarCalendario_SDAPI_Gs = False
        bAnadidos = False
        Dim bRes = False
        sSQL = ""
        ' Proveedor picks the lookup and the tag appended to the audit stamps. With 101 the game
        ' is searched by idCalSDAPI alone; 100 and 103 also restrict it to the competition id
        ' taken from strSTATS or from strCompeSDAPI respectively. Each stamp is the base user
        ' string, the tag and the current time from GetFechaHoy_yyyy_mm_dd_hh_mm_ss.
        Select Case CInt(Proveedor)
            Case 101
                sSQL = "SELECT * FROM Calendario"
                sSQL = sSQL + " WHERE idCalSDAPI = ?"
                sUsrModif = usrModif & "SDAPI-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrAlta = usrAlta & "SDAPI-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrModifResul = usrModifResult & "SDAPI-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrAltaResul = usrAltaResult & "SDAPI-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
            Case 100
                sSQL = "SELECT * FROM Calendario"
                sSQL = sSQL + " WHERE idCalSDAPI = ?"
                sSQL = sSQL + " AND idCompe = " & Trim(CStr(strSTATS.idCompe))
                sUsrModif = usrModif & "STATS-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrAlta = usrAlta & "STATS-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrModifResul = usrModifResult & "STATS-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrAltaResul = usrAltaResult & "STATS-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
            Case 103
                sSQL = "SELECT * FROM Calendario"
                sSQL = sSQL + " WHERE idCalSDAPI = ?"
                sSQL = sSQL + " AND idCompe = " & Trim(CStr(strCompeSDAPI.idCompe))
                sUsrModif = usrModif & "GSM-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrAlta = usrAlta & "GSM-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrModifResul = usrModifResult & "GSM-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrAltaResul = usrAltaResult & "GSM-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
            ' Any other provider is logged and mailed, and the function returns False without
            ' reading or writing Calendario.
            Case Else
                Call WriteLog("CasarCalendario_SDAPI_Gs, Proveedor desconocido")
                Call Enviarcorreo(odbcMySQL, "", "Importador de Resultados  CasarCalendario_SDAPI_Gs, Proveedor desconocido", _
                        "CasarCalendario_SDAPI_Gs" & vbCrLf & _
                        "Proveedor = " & Trim(CStr(Proveedor)), 50002)
                Exit Function

        End Select
        Dim tbCalendario As New DataTable
        Dim da As Odbc.OdbcDataAdapter
        Try
            da = New Odbc.OdbcDataAdapter(sSQL, odbcMySQL)
            ' game_id is trimmed before binding, so leading or trailing spaces in the feed value
            ' don't stop the match.
            da.SelectCommand.Parameters.AddWithValue("?", Trim(strParSDAPI.game_id))
            da.Fill(tbCalendario)
            da.Dispose()
        Catch ex As Exception
            Call WriteLog("CasarCalendario_SDAPI_Gs: SQL sentence " & sSQL & ". ERR: " & ex.ToString)
            Exit Function
        End Try
        da = Nothing
        Try
            ' A row already linked to this game is not re-matched by teams or date; only its date,
            ' teams and result are refreshed, and the return value is exactly what
            ' ActualizarResultadoFechaSDAPI reports.
            If tbCalendario.Rows.Count > 0 Then
                'Already exists this game. Solo se actualiza el resultado
                If ActualizarResultadoFechaSDAPI(strParSDAPI.game_id) Then bRes = True
                CasarCalendario_SDAPI_Gs = bRes
            Else
                Dim strFecha As String = ""
                Dim localDate As String = FechaLocalSDAPI(strFecha)
                Dim sMensaje As String
                Dim lstParametros As New List(Of String)
                ' Fallback search: the same competition and the same home and away ids that
                ' SDAPI_GetCodigosGsEquipos filled in, narrowed further by date or round according
                ' to idTipoCompe. The values for its ? marks are collected in lstParametros in the
                ' order the marks are appended.
                sSQL = "SELECT * FROM Calendario WHERE "
                sSQL = sSQL + " idCompe = " & Trim(CStr(strCompeSDAPI.idCompe))
                sSQL = sSQL + " AND idLoc = " & Trim(CStr(strParSDAPI.idLoc))
                sSQL = sSQL + " AND idVis = " & Trim(CStr(strParSDAPI.idVis))
                ' idTipoCompe chooses how strict the date match is: 2 matches the same UTC day, 4
                ' and 6 need the exact FechaUTC text, and every other type except 1 accepts the
                ' day before, the same day or the day after. Type 1 ignores the date entirely and
                ' matches by Jornada and codFase when the feed gives a week.
                If strCompeSDAPI.idTipoCompe <> 1 Then
                    Select Case strCompeSDAPI.idTipoCompe
                        Case 2
                            'Because games may be different dates (HORA ESPAÑOLA) 
                            sSQL = sSQL + " AND FechaUTC LIKE ?"
                            ' Mid(...,1,10) keeps only the date part of dateUTC; for example
                            ' 'YYYY-MM-DDThh:mm:ss' becomes 'YYYY-MM-DD%', so a stored game at any
                            ' time on that day matches the LIKE.
                            lstParametros.Add(Mid(Trim(strParSDAPI.dateUTC), 1, 10) & "%")
                        Case 4, 6
                            ' Types 4 and 6 must agree on the full trimmed timestamp, so a
                            ' kick-off moved by even one minute finds no row and falls through to
                            ' the insert path.
                            sSQL = sSQL + " AND FechaUTC = ?"
                            lstParametros.Add(Trim(strParSDAPI.dateUTC))
                        Case Else
                            Dim FechaUTCDiaMenos As String
                            Dim FechaUTCDiaMas As String
                            ' GetFechaUTC_MasDias gives the neighbouring days; each is used as a
                            ' prefix with %, so a stored game up to one day away from the feed
                            ' date still matches.
                            FechaUTCDiaMenos = GetFechaUTC_MasDias(strParSDAPI.dateUTC, -1)
                            FechaUTCDiaMas = GetFechaUTC_MasDias(strParSDAPI.dateUTC, +1)
                            sSQL = sSQL + " AND (FechaUTC LIKE ?"
                            lstParametros.Add(Mid(Trim(strParSDAPI.dateUTC), 1, 10) & "%")
                            sSQL = sSQL + " OR  FechaUTC LIKE ?"
                            lstParametros.Add(FechaUTCDiaMenos & "%")
                            sSQL = sSQL + " OR FechaUTC LIKE ?)"
                            lstParametros.Add(FechaUTCDiaMas & "%")
                    End Select
                Else
                    'TipoCompe = 1
                    'Competicions like LigaBet ESPAÑOLA, chesp3,chesp2,ccopap1(Copa del Rey)..
                    'Se mira si tiene Jornada, buscando uno con la misma Jornada.
                    If strParSDAPI.week <> 0 Then
                        ' Only reached when week is non-zero; with week 0 no filter is added, so
                        ' the search matches any game of the competition between these two teams
                        ' and only the first row returned is used below.
                        sSQL = sSQL + " AND Jornada = " & Trim(CStr(strParSDAPI.week))
                        sSQL = sSQL + " AND codFase = " & Trim(CStr(strParSDAPI.CodFase))
                    End If
                End If
                Dim tbCalendario2 As New DataTable
                Try
                    da = New Odbc.OdbcDataAdapter(sSQL, odbcMySQL)
                    ' AgregarParametros binds the collected values in list order, which is the
                    ' order of the ? marks appended above; for type 1 the list is empty and
                    ' nothing is bound.
                    AgregarParametros(da.SelectCommand, lstParametros)
                    da.Fill(tbCalendario2)
                    da.Dispose()
                Catch ex As Exception
                    Call WriteLog("CasarCalendario_SDAPI_Gs: SQL sentence " & sSQL & ". ERR: " & ex.ToString)
                    Exit Function
                End Try
                da = Nothing
                ' A match means the game is already stored under another feed id or under none.
                ' Only the first returned row is considered, even if several rows match.
                If tbCalendario2.Rows.Count > 0 Then
                    'Error en fecha del partido, debe ser el mismo algún día, que en la tabla calendario.
                    'Existe el partido, se actualiza el idCalSDAPI.
                    'En estos casos NO SE PUEDE MIRAR LA FECHA
                    'TIENE QUE SER SOLO POR EQUIPOS
                    'AUNQUE AQUI LOS EQUIPOS YA ESTAN CASADOS, LO SACO DEL MEDIO, PODRIA SERVIR PARA CANCELACIONES
                    If tbCalendario2.Rows(0).Item("idCalSDAPI") = "" Or Trim(tbCalendario2.Rows(0).Item("idCalSDAPI") = "-1") Then
                        ' Linking only happens when the found row has no feed id yet (empty or
                        ' -1); a row that already points at a different game_id is reported below
                        ' instead of being overwritten.
                        bRes = True
                        ' The row is addressed by idCompe and idCal taken from the found row;
                        ' game_id is the only bound parameter.
                        sSQL = "UPDATE Calendario SET idCalSDAPI = ?"
                        sSQL = sSQL & " WHERE idCompe  = " & Trim(CStr(strCompeSDAPI.idCompe))
                        sSQL = sSQL & " AND idCal = " & Trim(CStr(tbCalendario2.Rows(0).Item("idCal")))

                        Dim odbcCommand As Odbc.OdbcCommand
                        Try
                            odbcCommand = New Odbc.OdbcCommand(sSQL, odbcMySQL)
                            odbcCommand.Parameters.AddWithValue("?", Trim(strParSDAPI.game_id))
                            odbcCommand.ExecuteNonQuery()
                        Catch ex As Exception
                            Call WriteLog("CasarCalendario_SDAPI_Gs: SQL sentence " & sSQL & ". ERR: " & ex.ToString)
                            Call Enviarcorreo(odbcMySQL, "", "Importador de Resultados : Error casando un partido de calendario de SDAPI", _
                                              "CasarCalendario_SDAPI_Gs" & vbCrLf & _
                                              "SQL: " & sSQL & vbCrLf & _
                                               ex.ToString, 50002)
                        End Try
                        ' The link's result is whatever ActualizarResultadoFechaSDAPI reports, so
                        ' a link whose date, teams and score already agree returns False even
                        ' though idCalSDAPI was written. If the link UPDATE failed, that call
                        ' finds no row for this game_id, mails a missing-game notice and returns
                        ' False.
                        bRes = ActualizarResultadoFechaSDAPI(strParSDAPI.game_id)
                    Else
                        ' The found row belongs to another feed game: nothing is written, the
                        ' clash is appended to SDAPI_PartidosNoCasados, logged and mailed, and the
                        ' function returns False because bRes is still False on this path.
                        sMensaje = "-- Competicion: " & strCompeSDAPI.compeOE + "(" & Trim(CStr(strCompeSDAPI.idCompe)) & ")"
                        sMensaje = sMensaje + ". Partido:  " & strParSDAPI.home_team
                        sMensaje = sMensaje + " - " & strParSDAPI.away_team
                        sMensaje = sMensaje + ". idPartido Perform SDAPI/: " & Trim(strParSDAPI.game_id)
                        sMensaje = sMensaje + ". FechaUTC: " & strParSDAPI.dateUTC & vbCrLf
                        sMensaje = sMensaje & " YA EXISTE UN PARTIDO CON ESTOS EQUIPOS Y ESTA FECHA. Su idCalSDAPI = " & Trim(CStr(tbCalendario2.Rows(0).Item("idCalSDAPI"))) + ". El nuevo idCalSDAPI = " + Trim(strParSDAPI.game_id)
                        ' SDAPI_PartidosNoCasados is module-level and accumulates one line per
                        ' clash across calls; it is appended to here and never cleared.
                        SDAPI_PartidosNoCasados = SDAPI_PartidosNoCasados + vbCrLf + sMensaje

                        Call WriteLog("CasarCalendario_SDAPI_Gs: SQL sentence " & sSQL & ". ERR: " & sMensaje)
                        Call Enviarcorreo(odbcMySQL, "", "Importador de Resultados : Error casando un partido de calendario de SDAPI", _
                            "CasarCalendario_SDAPI_Gs" & vbCrLf & _
                            sMensaje + vbCrLf, 50002)
                    End If
                Else
                    'JUEGO NUEVO AL AÑADIRLO EN EL CALENDARIO
                    Dim bCompeTieneCuadro As Boolean = False
                    ' campos and values grow in step: each column name appended to campos gets
                    ' exactly one entry in values, either a literal or a ? mark whose value is
                    ' added to lstParametros in the same position.
                    Dim campos As String = ""
                    Dim values As String = ""


                    ' Only games in a phase (CodFase above 0) check whether the competition
                    ' already has a bracket loaded; when CheckSiCompeTieneCuadroMetido says it
                    ' has, the game is not inserted.
                    If strParSDAPI.CodFase > 0 Then
                        bCompeTieneCuadro = CheckSiCompeTieneCuadroMetido(odbcMySQL, strCompeSDAPI.idCompe)
                    End If

                    ' A negative CodFase, or a competition with a loaded bracket, skips the insert
                    ' entirely; the function then returns False and bAnadidos stays False.
                    If Not bCompeTieneCuadro And strParSDAPI.CodFase >= 0 Then
                        ' From here the result is True for any new game, with or without scores;
                        ' the score checks below only set bRes True again and never clear it.
                        CasarCalendario_SDAPI_Gs = True
                        bRes = True
                        ' bAnadidos and the return value are set before the INSERT runs and are
                        ' reset if it fails. An INSERT error is logged and mailed.
                        bAnadidos = True
                        ' A fresh list replaces the one used by the search, since those values
                        ' belonged to that query's ? marks and would shift every placeholder of
                        ' the INSERT.
                        lstParametros = New List(Of String)
                        'Crear el partido y marcar como codFase el correspondiente a la ronda.
                        campos = campos & " idCompe"
                        campos = campos & ", idCalSDAPI"
                        campos = campos & ", idLoc"
                        campos = campos & ", idVis"
                        campos = campos & ", idCal"
                        campos = campos & ", nbLoc"
                        campos = campos & ", nbVis"
                        ' idCompe, idLoc, idVis and idCal are numbers written as literals; game_id
                        ' is the only text among these first values that goes through a
                        ' placeholder.
                        values = values & Trim(CStr(strCompeSDAPI.idCompe))
                        values = values + ", ?"
                        lstParametros.Add(Trim(strParSDAPI.game_id))
                        values = values + ", " & Trim(CStr(strParSDAPI.idLoc))
                        values = values + ", " & Trim(CStr(strParSDAPI.idVis))
                        ' GetIdCal supplies the idCal for the new row within the competition. The
                        ' two team names pass through FormatMysqlText and are placed between
                        ' single quotes as literals rather than bound as parameters.
                        values = values + ", " & Trim(CStr(GetIdCal(strCompeSDAPI.idCompe)))
                        values = values + ", '" & FormatMysqlText(strParSDAPI.nbLoc) & "'"
                        values = values + ", '" & FormatMysqlText(strParSDAPI.nbVis) & "'"

                        Dim timeLocal = ""
                        Dim NewTimeUTC = ""
                        ' NewTimeUTC is passed in empty and read right after this call, both for
                        ' the '0000' test below and as the value stored in Hora; FechaLocal
                        ' becomes the Fecha column.
                        Dim FechaLocal As String = FechaLocalSDAPI(NewTimeUTC)


                        ' For the Spain and Europe areas a time containing '0000' is taken as
                        ' having no fixed start: dateUTC is cut to its date plus 'T' and Hora is
                        ' stored empty. This rewrites the shared strParSDAPI.dateUTC, so FechaUTC,
                        ' FechaNBA and any later reader in this run see the shortened value. Other
                        ' areas keep the values as returned.
                        Select Case UCase(strCompeSDAPI.Area)
                            Case "SPAIN", "EUROPE"
                                'Para Europa no hay que sumarle nada a la HORA LOCAL = HORA UTC
                                'se pondra una hora y dia especial 00:00:01 cuando no hay una hora especifica del partido
                                'es necesario en NBA por ejemplo para saber el dia en el que empieza una jornada
                                If InStr(NewTimeUTC, "0000") <> 0 Then
                                    ' Mid takes characters 1-4, 6-7 and 9-10 and rejoins them with
                                    ' dashes, so 'YYYY-MM-DDThh:mm:ss' becomes 'YYYY-MM-DDT'.
                                    strParSDAPI.dateUTC = Mid(strParSDAPI.dateUTC, 1, 4) & "-" & Mid(strParSDAPI.dateUTC, 6, 2) & "-" & Mid(strParSDAPI.dateUTC, 9, 2) & "T"
                                    NewTimeUTC = ""
                                End If
                            Case Else
                                'Para USA si se le suma o resta
                        End Select

                        ' The text columns from here on are bound in this order: FechaUTC, Fecha,
                        ' Hora, PaisLoc, PaisVis, FechaNBA, Grupo, then the audit stamps;
                        ' idEstadio and CodFase go in as literals between them.
                        campos = campos & ", FechaUTC"
                        values = values & ", ?"
                        lstParametros.Add(Trim(strParSDAPI.dateUTC))
                        campos = campos & ", Fecha"
                        values = values & ", ?"
                        lstParametros.Add(Trim(FechaLocal))
                        campos = campos & ", Hora"
                        values = values & ", ?"
                        lstParametros.Add(Trim(NewTimeUTC))
                        campos = campos & ", PaisLoc"
                        values = values & ", ?"
                        lstParametros.Add(Trim(strParSDAPI.paisL))
                        campos = campos & ", PaisVis"
                        values = values & ", ?"
                        lstParametros.Add(Trim(strParSDAPI.paisV))
                        campos = campos & ", idEstadio"
                        values = values & ", " & Trim(CStr(strParSDAPI.idEstadioLoc))
                        campos = campos & ", FechaNBA"
                        values = values & ", ?"
                        ' FechaNBA is derived from dateUTC after any shortening above, so a game
                        ' with no fixed start gets its value from the date alone.
                        lstParametros.Add(Trim(FechaNBA(strParSDAPI.dateUTC)))
                        campos = campos & ", CodFase"
                        values = values & ", " & Trim(CStr(strParSDAPI.CodFase))

                        ' Mirar que no este ya suido. 
                        Dim sGroup As String = ""

                        'update grupo
                        If strParSDAPI.Grupo <> "" Then
                            sGroup = strParSDAPI.Grupo
                        End If
                        ' Grupo is always written: the feed group when there is one, otherwise an
                        ' empty string.
                        campos = campos & ", Grupo"
                        values = values & ", ?"
                        lstParametros.Add(Trim(sGroup))

                        ' Jornada rule: a game in a phase uses the feed week only when WeekValida
                        ' is 0 and week is positive, otherwise 0; a game with CodFase 0 stores the
                        ' week as given. Example: CodFase 2, WeekValida 0, week 3 gives Jornada 3;
                        ' the same game with WeekValida 1 gives Jornada 0.
                        If strParSDAPI.CodFase > 0 Then
                            'Partido de una fase final que no tiene cuadro
                            If strParSDAPI.WeekValida = 0 Then
                                If strParSDAPI.week > 0 Then
                                    campos = campos & ", Jornada"
                                    values = values & ", " & Trim(CStr(strParSDAPI.week))
                                Else
                                    campos = campos & ", Jornada"
                                    values = values & ", 0"
                                End If
                            Else
                                campos = campos & ", Jornada"
                                values = values & ", 0"
                            End If
                        Else
                            campos = campos & ", Jornada"
                            values = values & ", " & Trim(CStr(strParSDAPI.week))
                        End If
                        ' A PuestoEnJuego that isn't numeric, including an empty one, stores 0 in
                        ' PuestoFinal.
                        If IsNumeric(strParSDAPI.PuestoEnJuego) Then
                            campos = campos & ", PuestoFinal"
                            values = values & ", " & Trim(CStr(strParSDAPI.PuestoEnJuego))
                        Else
                            campos = campos & ", PuestoFinal"
                            values = values & ", 0 "
                        End If
                        'Resultados
                        campos = campos & ", idEstado"
                        ' idEstado is always written. Each score column below is added only when
                        ' its feed value is numeric, so a missing score is simply left out of the
                        ' INSERT; the values are inlined after Trim, which IsNumeric has already
                        ' vetted.
                        values = values & ", " & Trim(CStr(strParSDAPI.idEstado))
                        If IsNumeric(strParSDAPI.fs_A) Then
                            campos = campos & ", ResLoc"
                            values = values & ", " & Trim(strParSDAPI.fs_A)
                            bRes = True
                        End If
                        If IsNumeric(strParSDAPI.fs_B) Then
                            campos = campos & ", ResVis"
                            values = values & ", " & Trim(strParSDAPI.fs_B)
                            bRes = True
                        End If
                        If IsNumeric(strParSDAPI.p1s_A) Then
                            campos = campos & ", ResL1"
                            values = values & ", " & Trim(strParSDAPI.p1s_A)
                            bRes = True
                        End If
                        If IsNumeric(strParSDAPI.p2s_A) Then
                            campos = campos & ", ResL2"
                            values = values & ", " & Trim(strParSDAPI.p2s_A)
                            bRes = True
                        End If
                        If IsNumeric(strParSDAPI.p3s_A) Then
                            campos = campos & ", ResL3"
                            values = values & ", " & Trim(strParSDAPI.p3s_A)
                            bRes = True
                        End If
                        If IsNumeric(strParSDAPI.p4s_A) Then
                            campos = campos & ", ResL4"
                            values = values & ", " & Trim(strParSDAPI.p4s_A)
                            bRes = True
                        End If
                        ' eps_A and eps_B fill the fifth-period columns ResL5 and ResV5 on insert.
                        If IsNumeric(strParSDAPI.eps_A) Then
                            campos = campos & ", ResL5"
                            values = values & ", " & Trim(strParSDAPI.eps_A)
                            bRes = True
                        End If

                        If IsNumeric(strParSDAPI.p1s_B) Then
                            campos = campos & ", ResV1"
                            values = values & ", " & Trim(strParSDAPI.p1s_B)
                            bRes = True
                        End If
                        If IsNumeric(strParSDAPI.p2s_B) Then
                            campos = campos & ", ResV2"
                            values = values & ", " & Trim(strParSDAPI.p2s_B)
                            bRes = True
                        End If
                        If IsNumeric(strParSDAPI.p3s_B) Then
                            campos = campos & ", ResV3"
                            values = values & ", " & Trim(strParSDAPI.p3s_B)
                            bRes = True
                        End If
                        If IsNumeric(strParSDAPI.p4s_B) Then
                            bRes = True
                            campos = campos & ", ResV4"
                            values = values & ", " & Trim(strParSDAPI.p4s_B)
                        End If
                        If IsNumeric(strParSDAPI.eps_B) Then
                            campos = campos & ", ResV5"
                            values = values & ", " & Trim(strParSDAPI.eps_B)
                            bRes = True
                        End If

                        ' Penalty scores follow the same rule as the period scores: written only
                        ' when numeric.
                        If IsNumeric(strParSDAPI.home_penalty_score) Then
                            campos = campos & ", PenLoc"
                            values = values & ", " & Trim(strParSDAPI.home_penalty_score)
                            bRes = True
                        End If
                        If IsNumeric(strParSDAPI.away_penalty_score) Then
                            campos = campos & ", PenVis"
                            values = values & ", " & Trim(strParSDAPI.away_penalty_score)
                            bRes = True
                        End If

                        ' usrAlta always stamps the new row; usrAltaResul is added only when the
                        ' incoming idEstado is not 0.
                        campos = campos & ", usrAlta"
                        values = values & ", ?"
                        lstParametros.Add(Trim(sUsrAlta))
                        If strParSDAPI.idEstado <> 0 Then
                            campos = campos & ", usrAltaResul"
                            values = values & ", ?"
                            lstParametros.Add(Trim(sUsrAltaResul))

                        End If

                        ' The statement is assembled only after every column has been chosen, so
                        ' campos and values hold the same number of entries and the ? marks line
                        ' up with lstParametros.
                        sSQL = " INSERT INTO Calendario (" & campos & ") VALUES (" & values & ")"
                        Dim odbcCommand As Odbc.OdbcCommand
                        odbcCommand = New Odbc.OdbcCommand(sSQL, odbcMySQL)
                        ' The parameters are bound before ExecuteNonQuery inside the Try;
                        ' ExecuteNonQuery needs odbcMySQL to be open.
                        AgregarParametros(odbcCommand, lstParametros)
                        Try
                            odbcCommand.ExecuteNonQuery()
                        Catch ex As Exception
                            bAnadidos = False
                            bRes = False
                            Call WriteLog("CasarCalendario_SDAPI_Gs: SQL sentence " & sSQL & ". ERR: " & ex.ToString)
                            ' The group value is appended to the mail body to help identify the
                            ' row that failed.
                            Call Enviarcorreo(odbcMySQL, "", "Importador de Resultados : Error insertando un partido en el calendario", _
                                        "CasarCalendario_SDAPI_Gs, " & _
                                        "sQL = " & sSQL & vbCrLf & _
                                        ex.ToString & vbCrLf & _
                                        sGroup, 50002)
                        End Try
                    Else
                    End If
                    If strCompeSDAPI.idCompe > 0 Then
                        sMensaje = "-- Competicion: " & strCompeSDAPI.compeOE + "(" & Trim(CStr(strCompeSDAPI.idCompe)) & ")"
                        sMensaje = sMensaje + ". Partido:  " & strParSDAPI.home_team
                        sMensaje = sMensaje + " - " & strParSDAPI.away_team
                        sMensaje = sMensaje + ". idPartido Perform SDAPI: " & Trim(strParSDAPI.game_id)
                        sMensaje = sMensaje + ". FechaUTC: " & strParSDAPI.dateUTC & vbCrLf
                        SDAPI_PartidosNoCasados = SDAPI_PartidosNoCasados
                    End If
                    tbCalendario2 = Nothing
                End If
            End If
            tbCalendario = Nothing


        Catch ex As Exception
            ' Any error in the matching steps, for example a cast from a NULL column, is mailed,
            ' and the function then returns whatever bRes held when it was raised, which can
            ' already be True on the insert path.
            Call Enviarcorreo(odbcMySQL, "", "Importador de Resultados : Error casando un partido de calendario de SDAPI", _
                             "CasarCalendario_SDAPI_Gs" & vbCrLf & _
                             "SQL: " & sSQL & vbCrLf & _
                              ex.ToString, 50002)
        End Try
        CasarCalendario_SDAPI_Gs = bRes


    End Function
    ''' <summary>
    ''' Refreshes the Calendario row linked to idCalSDAPI from strParSDAPI, comparing field by field
    ''' and writing only what changed: date and time, teams, status, period scores, penalties,
    ''' Jornada and, for sports 50 and 150, RotL and RotV. The lookup uses the argument, but the
    ''' UPDATE sets and filters on strParSDAPI.game_id, so callers pass that same value. It returns
    ''' True whenever a change was found, even if the UPDATE then fails (that is logged and mailed).
    ''' It also sets strParSDAPI.idPartidoGs and may set bGenerarQuiniela.
    ''' </summary>
    Public Function ActualizarResultadoFechaSDAPI(ByVal idCalSDAPI As String) As Boolean

        Dim idEstAnterior As Integer
        Dim myFechaLocal As String
        Dim sPartidoJornada As String
        Dim asunto As String
        Dim sSQLReg As String = ""
        Dim sUsrModif As String = ""
        Dim sUsrAlta As String
        Dim sUsrModifResul As String = ""
        Dim sUsrAltaResul As String = ""
        Dim bCambio As Boolean = False
        Dim bCalEstadoCambiado As Boolean = False
        Dim sqltmp As String = ""
        ' Holds the values for the ? marks in the order they are appended to sSQLReg; the WHERE
        ' value is added last to match the last mark.
        Dim lstParametros As New List(Of String)
        ' Only providers 100, 101 and 103 set the audit strings. For any other value they keep
        ' their initial value.
        Select Case CInt(Proveedor)
            Case 101
                sUsrModif = usrModif & "SDAPI-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrAlta = usrAlta & "SDAPI-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrModifResul = usrModifResult & "SDAPI-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrAltaResul = usrAltaResult & "SDAPI-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
            Case 100
                sUsrModif = usrModif & "STATS-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrAlta = usrAlta & "STATS-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrModifResul = usrModifResult & "STATS-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrAltaResul = usrAltaResult & "STATS-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
            Case 103
                sUsrModif = usrModif & "GSM-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrAlta = usrAlta & "GSM-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrModifResul = usrModifResult & "GSM-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrAltaResul = usrAltaResult & "GSM-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")

        End Select
        ActualizarResultadoFechaSDAPI = False
        Try
            sqltmp = "SELECT * FROM Calendario WHERE idCalSDAPI = ?"
            Dim tbFecha As New DataTable
            Dim da As Odbc.OdbcDataAdapter
            Try
                da = New Odbc.OdbcDataAdapter(sqltmp, odbcMySQL)
                ' The argument is trimmed before binding, so feed ids with stray spaces still find
                ' their row.
                da.SelectCommand.Parameters.AddWithValue("?", Trim(idCalSDAPI))
                da.Fill(tbFecha)
                da.Dispose()
            Catch ex As Exception
                Call WriteLog(" ActualizarResultadoFechaSDAPI: SQL sentence " & sqltmp & ". ERR: " & ex.ToString)
                Exit Function
            End Try
            da = Nothing
            Try
                If tbFecha.Rows.Count > 0 Then
                    ' The SET list always starts by re-setting idCalSDAPI to game_id, so every
                    ' later column can be appended with a leading comma whether or not anything
                    ' before it changed.
                    sSQLReg = "UPDATE Calendario SET idCalSDAPI = ?"
                    lstParametros.Add(Trim(strParSDAPI.game_id))
                    ' idEstAnterior keeps the stored status so a first result (0 to a positive
                    ' status) can be stamped with usrAltaResul further down.
                    idEstAnterior = CInt(tbFecha.Rows(0)("idEstado"))
                    myFechaLocal = ""
                    Dim myLocal As String = FechaLocalSDAPI(myFechaLocal)
                    ' myLocal receives the local date and myFechaLocal the time from
                    ' FechaLocalSDAPI. For Spain and Europe a time containing '0000' is cleared
                    ' and the shared dateUTC is shortened to its date plus 'T', exactly as on the
                    ' insert path, so both paths store the same form.
                    Select Case UCase(strCompeSDAPI.Area)
                        Case "SPAIN", "EUROPE"
                            'Para Europa no hay que sumarle nada a la HORA LOCAL = HORA UTC
                            'se pondra una hora y dia especial 00:00:01 cuando no hay una hora especifica del partido
                            'es necesario en NBA por ejemplo para saber el dia en el que empieza una jornada
                            If InStr(myFechaLocal, "0000") <> 0 Then
                                strParSDAPI.dateUTC = Mid(strParSDAPI.dateUTC, 1, 4) & "-" & Mid(strParSDAPI.dateUTC, 6, 2) & "-" & Mid(strParSDAPI.dateUTC, 9, 2) & "T"
                                myFechaLocal = ""
                            End If
                        Case Else
                            'Para USA si se le suma o resta
                    End Select
                    ' Date test: the stored FechaUTC and Hora are compared with the feed values
                    ' after the adjustment above; any difference rewrites FechaUTC, Fecha, Hora
                    ' and usrModif together.
                    If Trim(tbFecha.Rows(0)("FechaUTC")) <> strParSDAPI.dateUTC Or myFechaLocal <> Trim(tbFecha.Rows(0)("Hora")) Then
                        Dim sOldFechaUTC As String
                        sOldFechaUTC = Trim(tbFecha.Rows(0)("FechaUTC"))
                        sSQLReg = sSQLReg & ", FechaUTC=?"
                        lstParametros.Add(strParSDAPI.dateUTC)
                        sSQLReg = sSQLReg & ", Fecha=?"
                        lstParametros.Add(myLocal)
                        sSQLReg = sSQLReg & ", Hora=?"
                        lstParametros.Add(myFechaLocal)
                        sSQLReg = sSQLReg & ", usrModif=?"
                        lstParametros.Add(sUsrModif)
                        bCambio = True
                        ' Only for idTipoCompe 4 with strCompeSDAPI.CodFase 0 or below: Jornada
                        ' and FechaNBA are recalculated by Sacar_Jornada_NBA_USA from the stored
                        ' Fecha, the new time and the stored Jornada. Jornada is inlined and
                        ' FechaNBA bound; a round different from the stored one is mailed.
                        If strCompeSDAPI.idTipoCompe = 4 And strCompeSDAPI.CodFase <= 0 Then
                            'las competiciones de invierno que no usan el cuadro no tiene jornada de momento dejan el partido que se haya metido a mano
                            'o corresponda por calendario.
                            'el script de calculo de jornada, inteligente no lo da bien
                            'Esta parte puede ser especifica sacar las fechas correctamente
                            'EJEMPGLO: Eurocup/Pokal NBA y Euroleage Basket
                            Dim FechaNBA As String = ""
                            ' The stored round is kept before the recalculation so the mail can
                            ' show the old and new values side by side.
                            Dim jornada As Int16 = CShort(tbFecha.Rows(0)("Jornada"))
                            Dim rondaCalculada As Int16 = Sacar_Jornada_NBA_USA(strCompeSDAPI.idCompe, CStr(tbFecha.Rows(0)("Fecha")), myFechaLocal, CShort(tbFecha.Rows(0)("Jornada")), FechaNBA)
                            sSQLReg = sSQLReg & ", Jornada=" & Trim(CStr(rondaCalculada))
                            sSQLReg = sSQLReg & ", FechaNBA=?"
                            lstParametros.Add(FechaNBA)
                            If rondaCalculada <> tbFecha.Rows(0)("Jornada") Then
                                ' Errors while building or sending this mail are swallowed, so the
                                ' update below still goes ahead.
                                Try
                                    sPartidoJornada = Trim(CStr(tbFecha.Rows(0)("CodFase"))) + " - " + Trim(CStr(tbFecha.Rows(0)("Jornada"))) _
                                                      + " - " + Trim(CStr(tbFecha.Rows(0)("nbLoc"))) + " - " + Trim(CStr(tbFecha.Rows(0)("nbVis")))
                                    sOldFechaUTC = "El partido " + sPartidoJornada + " ha cambiado la jornada y/o fecha: " + _
                                    "Jornada anterior: " + Trim(CStr(jornada)) & _
                                    " jornada nueva = " + Trim(CStr(rondaCalculada)) & ", " + _
                                    "fecha UTC antigua = " & sOldFechaUTC + " fecha UTC nueva = " + Trim(strParSDAPI.dateUTC)
                                    Call Enviarcorreo(odbcMySQL, "", "Importador de Resultados " + strCompeSDAPI.compeOE + ". Cambio de Jornada/Fecha, partido: " + sPartidoJornada, _
                                                      sOldFechaUTC, 50002)
                                Catch ex As Exception
                                End Try

                            End If
                            'El script llama a esta pantalla con la última jornada calculada para llamar en finde semana a la siguiente
                            bCambio = True
                        End If
                    End If
                    ' Team change: the linked row's idLoc or idVis differs from the ids filled by
                    ' SDAPI_GetCodigosGsEquipos. The new ids and names are written and a mail
                    ' reports the change. usrModif is added only if the date branch hasn't added
                    ' it already, so the column appears once in the SET list.
                    If strParSDAPI.idLoc <> tbFecha.Rows(0)("idLoc") Or strParSDAPI.idVis <> tbFecha.Rows(0)("idVis") Then
                        sPartidoJornada = Trim(CStr(tbFecha.Rows(0)("CodFase"))) + " - " + Trim(CStr(tbFecha.Rows(0)("Jornada"))) _
                                          + " - " + Trim(CStr(tbFecha.Rows(0)("nbLoc"))) + " - " + Trim(CStr(tbFecha.Rows(0)("nbVis")))
                        asunto = "El partido " + sPartidoJornada + " ha cambiado de equipos. Antiguo: " + _
                                 sPartidoJornada + ". Nuevo: " + Trim(strParSDAPI.nbLoc) + " - " + Trim(strParSDAPI.nbVis) + _
                                ". Se actualiza el cambio en la Base de Datos (Perform ES)."
                        sSQLReg = sSQLReg & ", idLoc =" & Trim(CStr(strParSDAPI.idLoc))
                        sSQLReg = sSQLReg & ", idVis =" & Trim(CStr(strParSDAPI.idVis))
                        sSQLReg = sSQLReg + ", nbLoc ='" & Trim(FormatMysqlText(strParSDAPI.nbLoc)) & "'"
                        sSQLReg = sSQLReg + ", nbVis ='" & Trim(FormatMysqlText(strParSDAPI.nbVis)) & "'"
                        If bCambio = False Then
                            sSQLReg = sSQLReg + ", usrModif =?"
                            lstParametros.Add(Trim(sUsrModif))
                        End If
                        bCambio = True
                        Call Enviarcorreo(odbcMySQL, "", "Importador de Resultados " + strCompeSDAPI.compeOE + ". Cambio de Rivales en partido: " + sPartidoJornada, _
                                          asunto, 50002)
                    End If
                    ' Rebuilt from the stored row, so the later mails name the game by its phase,
                    ' round and teams as they were before this update.
                    sPartidoJornada = Trim(CStr(tbFecha.Rows(0)("CodFase"))) + " - " + Trim(CStr(tbFecha.Rows(0)("Jornada"))) _
                                      + " - " + Trim(CStr(tbFecha.Rows(0)("nbLoc"))) + " - " + Trim(CStr(tbFecha.Rows(0)("nbVis")))
                    ' Side effect on shared state: strParSDAPI.idPartidoGs receives the idCal of
                    ' the linked row.
                    strParSDAPI.idPartidoGs = CInt(tbFecha.Rows(0).Item("idCal"))
                    ' Rows with idEstado 100 skip status, scores, Jornada and rotation; only the
                    ' date and team changes above can still be written for them.
                    If tbFecha.Rows(0)("idEstado") <> 100 Then
                        If tbFecha.Rows(0)("idEstado") <> strParSDAPI.idEstado Then
                            sSQLReg = sSQLReg & ", idEstado=" & Trim(CStr(strParSDAPI.idEstado))
                            bCalEstadoCambiado = True
                        End If
                        If IsNumeric(strParSDAPI.fs_A) Then
                            ' Each score is written only when numeric in the feed and different
                            ' from the stored value; CInt compares by number, so a feed '2' and a
                            ' stored 2 count as equal and nothing is written.
                            If tbFecha.Rows(0)("ResLoc") <> CInt(strParSDAPI.fs_A) Then
                                sSQLReg = sSQLReg & ", ResLoc=" & Trim(strParSDAPI.fs_A)
                                bCalEstadoCambiado = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.fs_B) Then
                            If tbFecha.Rows(0)("ResVis") <> CInt(strParSDAPI.fs_B) Then
                                sSQLReg = sSQLReg & ", ResVis=" & Trim(strParSDAPI.fs_B)
                                bCalEstadoCambiado = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.p1s_A) Then
                            If tbFecha.Rows(0)("ResL1") <> CInt(strParSDAPI.p1s_A) Then
                                sSQLReg = sSQLReg & ", ResL1=" & Trim(strParSDAPI.p1s_A)
                                bCalEstadoCambiado = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.p2s_A) Then
                            If tbFecha.Rows(0)("ResL2") <> CInt(strParSDAPI.p2s_A) Then
                                sSQLReg = sSQLReg & ", ResL2=" & Trim(strParSDAPI.p2s_A)
                                bCalEstadoCambiado = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.p3s_A) Then
                            If tbFecha.Rows(0)("ResL3") <> CInt(strParSDAPI.p3s_A) Then
                                sSQLReg = sSQLReg & ", ResL3=" & Trim(strParSDAPI.p3s_A)
                                bCalEstadoCambiado = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.p4s_A) Then
                            If tbFecha.Rows(0)("ResL4") <> CInt(strParSDAPI.p4s_A) Then
                                sSQLReg = sSQLReg & ", ResL4=" & Trim(strParSDAPI.p4s_A)
                                bCalEstadoCambiado = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.p5s_A) Then
                            If tbFecha.Rows(0)("ResL5") <> CInt(strParSDAPI.p5s_A) Then
                                sSQLReg = sSQLReg & ", ResL5=" & Trim(strParSDAPI.p5s_A)
                                bCalEstadoCambiado = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.eps_A) Then
                            If tbFecha.Rows(0)("ResL5") <> CInt(strParSDAPI.eps_A) Then
                                sSQLReg = sSQLReg & ", ResL5=" & Trim(strParSDAPI.eps_A)
                                bCalEstadoCambiado = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.p1s_B) Then
                            If tbFecha.Rows(0)("ResV1") <> CInt(strParSDAPI.p1s_B) Then
                                sSQLReg = sSQLReg & ", ResV1=" & Trim(strParSDAPI.p1s_B)
                                bCalEstadoCambiado = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.p2s_B) Then
                            If tbFecha.Rows(0)("ResV2") <> CInt(strParSDAPI.p2s_B) Then
                                sSQLReg = sSQLReg & ", ResV2=" & Trim(strParSDAPI.p2s_B)
                                bCalEstadoCambiado = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.p3s_B) Then
                            If tbFecha.Rows(0)("ResV3") <> CInt(strParSDAPI.p3s_B) Then
                                sSQLReg = sSQLReg & ", ResV3=" & Trim(strParSDAPI.p3s_B)
                                bCalEstadoCambiado = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.p4s_B) Then
                            If tbFecha.Rows(0)("ResV4") <> CInt(strParSDAPI.p4s_B) Then
                                sSQLReg = sSQLReg & ", ResV4=" & Trim(strParSDAPI.p4s_B)
                                bCalEstadoCambiado = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.p5s_B) Then
                            If tbFecha.Rows(0)("ResV5") <> CInt(strParSDAPI.p5s_B) Then
                                sSQLReg = sSQLReg & ", ResV5=" & Trim(strParSDAPI.p5s_B)
                                bCalEstadoCambiado = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.eps_B) Then
                            If tbFecha.Rows(0)("ResV5") <> CInt(strParSDAPI.eps_B) Then
                                sSQLReg = sSQLReg & ", ResV5=" & Trim(strParSDAPI.eps_B)
                                bCalEstadoCambiado = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.home_penalty_score) Then
                            If tbFecha.Rows(0)("PenLoc") <> CInt(strParSDAPI.home_penalty_score) Then
                                sSQLReg = sSQLReg & ", PenLoc=" & Trim(strParSDAPI.home_penalty_score)
                                bCalEstadoCambiado = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.away_penalty_score) Then
                            If tbFecha.Rows(0)("PenVis") <> CInt(strParSDAPI.away_penalty_score) Then
                                sSQLReg = sSQLReg & ", PenVis=" & Trim(strParSDAPI.away_penalty_score)
                                bCalEstadoCambiado = True
                            End If
                        End If
                        ' usrModifResul stamps any status or score change, and such a change alone
                        ' is enough to make bCambio True and run the UPDATE.
                        If bCalEstadoCambiado Then
                            sSQLReg = sSQLReg & ", usrModifResul=?"
                            lstParametros.Add(sUsrModifResul)
                            bCambio = True
                        End If

                        ' A feed week is applied only when WeekValida is 0 and the week is
                        ' positive; a different round is written, stamped with usrModif if nothing
                        ' else added it, and mailed with a request to reload the competition's
                        ' calendar by hand.
                        If strParSDAPI.WeekValida = 0 Then
                            If strParSDAPI.week > 0 And strParSDAPI.WeekValida = 0 Then
                                If tbFecha.Rows(0).Item("Jornada") <> strParSDAPI.week Then
                                    sSQLReg = sSQLReg + ", Jornada=" & Trim(CStr(strParSDAPI.week))
                                    If bCambio = False Then
                                        sSQLReg = sSQLReg + ", usrModif =?"
                                        lstParametros.Add(Trim(sUsrModif))
                                    End If
                                    bCambio = True
                                    asunto = "La jornada del partido " + sPartidoJornada + " ha cambiado, " & _
                                             "probablemente esto implique tambien un cambio en el partido de ida/vuelta. " & _
                                             "CARGA EL CALENDARIO DE LA COMPETICION DE NUEVO MANUALMENTE."
                                    Call Enviarcorreo(odbcMySQL, "", "Importador de Resultados " + strCompeSDAPI.compeOE + ". Cambio de Jornada en partido " + sPartidoJornada, _
                                                      asunto, 50002)

                                End If
                            End If
                        End If
                        ' For sports 50 and 150, when both eps values are numeric, eps_A '1' sets
                        ' RotV 1 and RotL 0, and any other value sets RotL 1 and RotV 0. Each pair
                        ' is written only when the stored flag isn't set yet. Example: eps_A '0'
                        ' with stored RotL 0 appends RotL = 1, RotV = 0.
                        If strCompeSDAPI.idDeporte = 50 Or strCompeSDAPI.idDeporte = 150 Then
                            If IsNumeric(strParSDAPI.eps_A) And IsNumeric(strParSDAPI.eps_B) Then
                                If strParSDAPI.eps_A = "1" Then
                                    If tbFecha.Rows(0)("RotV") <> 1 Then
                                        sSQLReg = sSQLReg + ", RotV = 1"
                                        sSQLReg = sSQLReg + ", RotL = 0"
                                        bCambio = True
                                    End If
                                Else
                                    If tbFecha.Rows(0)("RotL") <> 1 Then
                                        sSQLReg = sSQLReg + ", RotL = 1"
                                        sSQLReg = sSQLReg + ", RotV = 0"
                                        bCambio = True
                                    End If
                                End If
                            End If
                        End If

                    Else
                    End If
                Else
                    ' No row carries this feed id: a mail is sent and the function returns False,
                    ' since bCambio stays False and nothing is written.
                    Call Enviarcorreo(odbcMySQL, "", "Importador de Resultados " + strCompeSDAPI.compeOE + "(" + Trim(CStr(strCompeSDAPI.idCompe)) + ").  ActualizarResultadoFechaSDAPI", _
                                      "Ultima sentencia Sql: " & sqltmp & ", NO existe el partido en la BD: " & Trim(strParSDAPI.game_id), 50002)
                End If

                If bCambio Then
                    ' A game moving from status 0 to a positive status also gets usrAltaResul;
                    ' this only runs when bCambio is True, which in turn needs a row, so reading
                    ' Rows(0) here is guarded.
                    If idEstAnterior = 0 And strParSDAPI.idEstado > 0 Then
                        sSQLReg = sSQLReg + ", usrAltaResul = ?"
                        lstParametros.Add(sUsrAltaResul)
                    Else
                    End If
                    ' Any change to a row with a positive opcQuiniela sets the module-level
                    ' bGenerarQuiniela flag for later processing.
                    If tbFecha.Rows(0)("opcQuiniela") > 0 Then
                        bGenerarQuiniela = True
                    End If
                End If
                If bCambio Then
                    Try

                        ' The WHERE value is appended last, matching the final ? mark of the
                        ' statement.
                        sSQLReg = sSQLReg + " WHERE idCalSDAPI = ?"
                        lstParametros.Add(Trim(strParSDAPI.game_id))
                        Dim odbcCommand As Odbc.OdbcCommand
                        odbcCommand = New Odbc.OdbcCommand(sSQLReg, odbcMySQL)
                        AgregarParametros(odbcCommand, lstParametros)
                        odbcCommand.ExecuteNonQuery()

                    Catch ex As Exception
                        ' sPartidoJornada and sqltmp are reused here to hold the log text and the
                        ' mail subject suffix.
                        sPartidoJornada = "ActualizarResultadoFechaSDAPI, Sentencia SQL = " & sSQLReg & ". ERR = " & ex.ToString
                        sqltmp = "game_id = " & Trim(strParSDAPI.game_id) & ", " & strParSDAPI.nbLoc & " - " & strParSDAPI.nbVis
                        WriteLog(sPartidoJornada)
                        Call Enviarcorreo(odbcMySQL, "", "Importador de Resultados " + strCompeSDAPI.compeOE + ". Error actualizando (UPDATE)" + sqltmp, _
                                           sPartidoJornada, 50002)
                    End Try
                End If
                tbFecha = Nothing
            Catch ex As Exception

                ' An error while comparing the row, for instance a cast from a NULL column, is
                ' mailed, and the function still returns bCambio as it stood when the error was
                ' raised.
                Call Enviarcorreo(odbcMySQL, "", "Importador de Resultados " + strCompeSDAPI.compeOE + "(" + Trim(CStr(strCompeSDAPI.idCompe)) + ").  ActualizarResultadoFechaSDAPI", _
                                  "Ultima sentencia Sql: " & sqltmp & "Error: " & ex.ToString, 50002)

            End Try
            ActualizarResultadoFechaSDAPI = bCambio
        Catch ex1 As Exception
            ' Reached only by errors outside the inner Try; the function then returns False, its
            ' initial value.
            WriteLog(" ActualizarResultadoFechaSDAPI: ERR: " & ex1.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Score-only counterpart of ActualizarResultadoFechaSDAPI for a game already linked by
    ''' game_id: it writes status, scores, penalties, Jornada and RotL/RotV when they differ, but
    ''' never date or teams. Rows with GsDirecto other than 0 are not touched and count as success;
    ''' rows with idEstado 100 are left alone and return False, as does a missing row. Every write
    ''' stamps exactly one of usrAltaResul or usrModifResul.
    ''' </summary>
    Public Function ActualizarResultadoPartido_SDAPI_Gs() As Boolean
        'NO está en pruebas sin producción.
        Dim bRes As Boolean = False

        Dim odbcCommand As Odbc.OdbcCommand
        Dim tbFecha As DataTable
        Dim idEstAnterior As Integer
        Dim da As Odbc.OdbcDataAdapter
        Dim sSQL As String
        sSQL = "SELECT * FROM Calendario"
        sSQL = sSQL + " WHERE idCalSDAPI = ?"
        Dim sUsrModif As String = ""
        Dim sUsrAlta As String = ""
        Dim sUsrModifResul As String = ""
        Dim sUsrAltaResul As String = ""
        Dim sSQLUpdate As String
        Dim lstParametros As New List(Of String)

        Select Case CInt(Proveedor)
            Case 101
                sUsrModif = usrModif & "SDAPI-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrAlta = usrAlta & "SDAPI-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrModifResul = usrModifResult & "SDAPI-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrAltaResul = usrAltaResult & "SDAPI-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
            Case 100
                sUsrModif = usrModif & "STATS-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrAlta = usrAlta & "STATS-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrModifResul = usrModifResult & "STATS-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrAltaResul = usrAltaResult & "STATS-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
            Case 103
                sUsrModif = usrModif & "GSM-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrAlta = usrAlta & "GSM-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrModifResul = usrModifResult & "GSM-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
                sUsrAltaResul = usrAltaResult & "GSM-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")

        End Select
        tbFecha = New DataTable
        Try
            da = New Odbc.OdbcDataAdapter(sSQL, odbcMySQL)
            ' The lookup is by the trimmed game_id only, with no competition filter, so the first
            ' row carrying that feed id is the one refreshed.
            da.SelectCommand.Parameters.AddWithValue("?", Trim(strParSDAPI.game_id))
            da.Fill(tbFecha)
            da.Dispose()
        Catch ex As Exception
            Call WriteLog("ActualizarResultadoPartido_SDAPI_Gs: SQL sentence " & sSQL & ". ERR: " & ex.ToString)
            ActualizarResultadoPartido_SDAPI_Gs = False
            Exit Function
        End Try
        da = Nothing
        Try
            If tbFecha.Rows.Count > 0 Then
                ' Only rows with GsDirecto equal to 0 are compared and updated; any other value
                ' ends with True and no write.
                If tbFecha.Rows(0).Item("GsDirecto") = 0 Then

                    ' idEstAnterior keeps the stored status so the stamp chosen later can tell a
                    ' first result from a correction.
                    idEstAnterior = CInt(tbFecha.Rows(0)("idEstado"))
                    If tbFecha.Rows(0).Item("idEstado") <> 100 Then
                        ' The SET list starts by re-setting idCalSDAPI to its own value so every
                        ' changed column can be appended with a leading comma.
                        sSQLUpdate = "UPDATE Calendario SET idCalSDAPI = ?"
                        lstParametros.Add(Trim(strParSDAPI.game_id))

                        'SI EL IDESTADO SOBREESCRIBE (CAMBIA) EL RESULTADO NO IMPORTA LO PROGRAMAMOS PARA QUE LO ACTUALICE
                        If tbFecha.Rows(0).Item("idEstado") <> strParSDAPI.idEstado Then
                            ' A status change alone is enough to write, whatever the scores say.
                            sSQLUpdate = sSQLUpdate + ", idEstado = " & Trim(CStr(strParSDAPI.idEstado))
                            bRes = True
                        End If
                        If IsNumeric(strParSDAPI.fs_A) Then
                            If tbFecha.Rows(0).Item("ResLoc") <> CInt(strParSDAPI.fs_A) Then
                                sSQLUpdate = sSQLUpdate + ", ResLoc = " & Trim(strParSDAPI.fs_A)
                                bRes = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.fs_B) Then
                            If tbFecha.Rows(0).Item("ResVis") <> CInt(strParSDAPI.fs_B) Then
                                sSQLUpdate = sSQLUpdate + ", ResVis = " & Trim(strParSDAPI.fs_B)
                                bRes = True
                            End If
                        End If
                        'RESULTADOS
                        If IsNumeric(strParSDAPI.p1s_A) Then
                            If tbFecha.Rows(0).Item("ResL1") <> CInt(strParSDAPI.p1s_A) Then
                                sSQLUpdate = sSQLUpdate + ", ResL1 = " & Trim(strParSDAPI.p1s_A)
                                bRes = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.p2s_A) Then
                            If tbFecha.Rows(0).Item("ResL2") <> CInt(strParSDAPI.p2s_A) Then
                                sSQLUpdate = sSQLUpdate + ", ResL2 = " & Trim(strParSDAPI.p2s_A)
                                bRes = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.p3s_A) Then
                            If tbFecha.Rows(0).Item("ResL3") <> CInt(strParSDAPI.p3s_A) Then
                                sSQLUpdate = sSQLUpdate + ", ResL3 = " & Trim(strParSDAPI.p3s_A)
                                bRes = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.p4s_A) Then
                            If tbFecha.Rows(0).Item("ResL4") <> CInt(strParSDAPI.p4s_A) Then
                                sSQLUpdate = sSQLUpdate + ", ResL4 = " & Trim(strParSDAPI.p4s_A)
                                bRes = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.p5s_A) Then
                            If tbFecha.Rows(0).Item("ResL5") <> CInt(strParSDAPI.p5s_A) Then
                                sSQLUpdate = sSQLUpdate + ", ResL5 = " & Trim(strParSDAPI.p5s_A)
                                bRes = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.eps_A) Then
                            If tbFecha.Rows(0).Item("ResL5") <> CInt(strParSDAPI.eps_A) Then
                                sSQLUpdate = sSQLUpdate + ", ResL5 = " & Trim(strParSDAPI.eps_A)
                                bRes = True
                            End If
                        End If

                        If IsNumeric(strParSDAPI.p1s_B) Then
                            If tbFecha.Rows(0).Item("ResV1") <> CInt(strParSDAPI.p1s_B) Then
                                sSQLUpdate = sSQLUpdate + ", ResV1 = " & Trim(strParSDAPI.p1s_B)
                                bRes = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.p2s_B) Then
                            If tbFecha.Rows(0).Item("ResV2") <> CInt(strParSDAPI.p2s_B) Then
                                sSQLUpdate = sSQLUpdate + ", ResV2 = " & Trim(strParSDAPI.p2s_B)
                                bRes = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.p3s_B) Then
                            If tbFecha.Rows(0).Item("ResV3") <> CInt(strParSDAPI.p3s_B) Then
                                sSQLUpdate = sSQLUpdate + ", ResV3 = " & Trim(strParSDAPI.p3s_B)
                                bRes = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.p4s_B) Then
                            If tbFecha.Rows(0).Item("ResV4") <> CInt(strParSDAPI.p4s_B) Then
                                sSQLUpdate = sSQLUpdate + ", ResV4 = " & Trim(strParSDAPI.p4s_B)
                                bRes = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.p5s_B) Then
                            If tbFecha.Rows(0).Item("ResV5") <> CInt(strParSDAPI.p5s_B) Then
                                sSQLUpdate = sSQLUpdate + ", ResV5 = " & Trim(strParSDAPI.p5s_B)
                                bRes = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.eps_B) Then
                            If tbFecha.Rows(0).Item("ResV5") <> CInt(strParSDAPI.eps_B) Then
                                sSQLUpdate = sSQLUpdate + ", ResV5 = " & Trim(strParSDAPI.eps_B)
                                bRes = True
                            End If
                        End If


                        If IsNumeric(strParSDAPI.home_penalty_score) Then
                            If tbFecha.Rows(0).Item("PenLoc") <> CInt(strParSDAPI.home_penalty_score) Then
                                sSQLUpdate = sSQLUpdate + ", PenLoc = " & Trim(strParSDAPI.home_penalty_score)
                                bRes = True
                            End If
                        End If
                        If IsNumeric(strParSDAPI.away_penalty_score) Then
                            If tbFecha.Rows(0).Item("PenVis") <> CInt(strParSDAPI.away_penalty_score) Then
                                sSQLUpdate = sSQLUpdate + ", PenVis = " & Trim(strParSDAPI.away_penalty_score)
                                bRes = True
                            End If
                        End If

                        ' Jornada follows the same rule as in ActualizarResultadoFechaSDAPI
                        ' (WeekValida 0 and a positive week) but is written without any mail.
                        If strParSDAPI.WeekValida = 0 Then
                            If strParSDAPI.week > 0 Then
                                If tbFecha.Rows(0).Item("Jornada") <> strParSDAPI.week Then
                                    'Dejamos ver si hay que meterlo a mano
                                    sSQLUpdate = sSQLUpdate + ", Jornada = " & Trim(CStr(strParSDAPI.week))
                                    bRes = True
                                End If
                            End If
                        End If
                        If strCompeSDAPI.idDeporte = 50 Or strCompeSDAPI.idDeporte = 150 Then
                            If IsNumeric(strParSDAPI.eps_A) And IsNumeric(strParSDAPI.eps_B) Then
                                If strParSDAPI.eps_A = "1" Then
                                    If tbFecha.Rows(0)("RotV") <> 1 Then
                                        sSQLUpdate = sSQLUpdate + ", RotV = 1"
                                        sSQLUpdate = sSQLUpdate + ", RotL = 0"
                                        bRes = True
                                    End If
                                Else
                                    If tbFecha.Rows(0)("RotL") <> 1 Then
                                        sSQLUpdate = sSQLUpdate + ", RotL = 1"
                                        sSQLUpdate = sSQLUpdate + ", RotV = 0"
                                        bRes = True
                                    End If
                                End If
                            End If
                        End If
                        ' A first result (stored status 0, new status positive) is stamped with
                        ' usrAltaResul; any other change is stamped with usrModifResul.
                        If bRes Then
                            If idEstAnterior = 0 And strParSDAPI.idEstado > 0 Then
                                sSQLUpdate = sSQLUpdate + ", usrAltaResul = ?"
                                lstParametros.Add(sUsrAltaResul)

                            Else
                                sSQLUpdate = sSQLUpdate + ", usrModifResul = ?"
                                lstParametros.Add(sUsrModifResul)
                            End If
                            ' A failed UPDATE is only logged, and the function still returns True
                            ' because bRes was already set.
                            Try
                                sSQLUpdate = sSQLUpdate + " WHERE idCalSDAPI = ?"
                                lstParametros.Add(Trim(strParSDAPI.game_id))
                                odbcCommand = New Odbc.OdbcCommand(sSQLUpdate, odbcMySQL)
                                AgregarParametros(odbcCommand, lstParametros)
                                odbcCommand.ExecuteNonQuery()
                            Catch ex As Exception
                                WriteLog("ActualizarResultadoPartido_SDAPI_Gs. " & ex.ToString)
                            End Try
                        End If
                    Else
                        'Estado 100.
                    End If
                Else
                    'El partido es un partido de GsDirecto
                    'Lo consideramos solo jugado, para que no salga como hoy
                    'y no tenga que buscar más el proveedor alternativo
                    bRes = True
                End If


                tbFecha = Nothing
                ActualizarResultadoPartido_SDAPI_Gs = bRes
                Exit Function
            End If

        Catch ex As Exception
            ' Errors while comparing or building the statement are mailed and logged, and the
            ' function returns False.
            Call Enviarcorreo(odbcMySQL, "", "Importador de Resultados . Error actualizando Resultado de un partido", _
                         "ActualizarResultadoPartido_SDAPI_Gs:" & vbCrLf & _
                         "SQL: " & sSQL & vbCrLf & _
                          ex.ToString, 50002)
            Call WriteLog("ActualizarResultadoPartido_SDAPI_Gs:" & vbCrLf & _
                         "SQL: " & sSQL & vbCrLf & _
                          ex.ToString)
            ActualizarResultadoPartido_SDAPI_Gs = False
            Exit Function
        End Try
        ActualizarResultadoPartido_SDAPI_Gs = bRes

    End Function

    ''' <summary>
    ''' Reloads standings for the competitions listed in sListCompeModificadas, a comma-separated
    ''' list of ids. Only numeric entries are kept, and only competitions whose idTipoClasificacion
    ''' is 10000 are read. For each, it takes the lowest CodFase among games with idEstado from 1 to
    ''' 7, reads that phase's TFases, and when TFases is 3 or the phase row is missing it stores the
    ''' highest such Jornada in strSDAPIClf and calls CargarClasificacionSDAPI. Any failing query
    ''' ends the whole run.
    ''' </summary>
    Sub ImportClfCompeticionesCambiadas(ByVal sListCompeModificadas As String)

        'Para recargar las clasificaciones que hayan cambiado en la noche anterior.
        'Se busca el ultimo jornada jugada y se recarga la clasificación.
        Dim NumCompe As String()
        NumCompe = Split(sListCompeModificadas, ",")
        Dim sCompes = ""
        Dim i As Integer
        For i = 0 To UBound(NumCompe)
            ' Non-numeric pieces, including the empty strings left by ',,' or a trailing comma,
            ' are dropped; for example '12,x,,15' becomes '12,15'.
            If IsNumeric(NumCompe(i)) Then
                If sCompes = "" Then
                    sCompes = NumCompe(i)
                Else
                    sCompes = sCompes + "," + NumCompe(i)
                End If
            End If
        Next
        'Solo importaremos las clasificaciones de la liga =10000
        'Liga Espa..la idCompeSDAPI = 10001
        Dim sSQL As String
        Try
            ' With no numeric entry the list is empty, the query fails on IN (), and the error is
            ' logged before the sub returns.
            sSQL = "SELECT COM.idCompe, COM.idTipoClasificacion, COM.nbCompe, COM.idTipoCompe, COM.idCompeSDAPI, COM.idDeporte, COM.Temporada, CON.nbConcepto as sportSDAPI FROM Competiciones COM, Conceptos CON"
            sSQL = sSQL + "  WHERE COM.idCompe IN (" & sCompes & ") AND COM.idTipoClasificacion = " & Trim(CStr(10000))
            ' The join with Conceptos of type 34 on idDeporte supplies the sport name, aliased
            ' sportSDAPI, that is passed to CargarClasificacionSDAPI.
            sSQL = sSQL + " AND CON.idTipo = 34"
            sSQL = sSQL + " AND CON.idConcepto = COM.idDeporte"

            Dim tbCompeClf As New DataTable
            Dim da As Odbc.OdbcDataAdapter
            Try
                da = New Odbc.OdbcDataAdapter(sSQL, odbcMySQL)
                da.Fill(tbCompeClf)
                da.Dispose()
            Catch ex As Exception
                WriteLog("ImportClfCompeticionesCambiadas: SQL sentence " & sSQL & ". ERR: " & ex.ToString)
                Exit Sub
            End Try
            da = Nothing
            sCompes = ""
            Dim maxCodFase As Integer
            Dim tFases As Integer
            For i = 0 To tbCompeClf.Rows.Count - 1
                ' strSDAPIClf is module-level state; it is overwritten for each competition before
                ' CargarClasificacionSDAPI runs for it.
                strSDAPIClf.idDeporte = tbCompeClf.Rows(i)("idDeporte")
                strSDAPIClf.idCompe = tbCompeClf.Rows(i)("idCompe")
                strSDAPIClf.idTipoCompe = tbCompeClf.Rows(i)("idTipoCompe")
                strSDAPIClf.idCompeSDAPI = tbCompeClf.Rows(i)("idCompeSDAPI")
                strSDAPIClf.nbCompe = tbCompeClf.Rows(i)("nbCompe")
                strSDAPIClf.Temporada = tbCompeClf.Rows(i)("Temporada")

                ' The lowest CodFase among games with idEstado from 1 to 7 is taken; an aggregate
                ' always returns one row, and a NULL (no such games) becomes 0.
                sSQL = "SELECT MIN(CodFase) FROM Calendario WHERE idCompe = " & Trim(CStr(tbCompeClf.Rows(i)("idCompe"))) _
                         & " AND idEstado < 8 AND idEstado > 0"
                Dim tbMaxCodFase As New DataTable
                Try
                    da = New Odbc.OdbcDataAdapter(sSQL, odbcMySQL)
                    da.Fill(tbMaxCodFase)
                    da.Dispose()
                Catch ex As Exception
                    WriteLog(" ImportClfCompeticionesCambiadas, sqltmp = " & sSQL & ". Err: " & ex.ToString)
                    ' A failure here stops every remaining competition, not just the current one.
                    Exit Sub
                End Try
                If tbMaxCodFase.Rows.Count > 0 Then
                    If Not IsDBNull(tbMaxCodFase.Rows(0)(0)) Then
                        maxCodFase = tbMaxCodFase.Rows(0)(0)
                    Else
                        maxCodFase = 0
                    End If
                End If
                tbMaxCodFase = Nothing
                sSQL = "SELECT TFases FROM CompeticionesFases WHERE idCompe = " & Trim(CStr(tbCompeClf.Rows(i)("idCompe"))) _
                       & " AND codFase =" & Trim(CStr(maxCodFase))
                Dim tbTFase As New DataTable
                Try
                    da = New Odbc.OdbcDataAdapter(sSQL, odbcMySQL)
                    da.Fill(tbTFase)
                    da.Dispose()
                Catch ex As Exception
                    WriteLog("ImportClfCompeticionesCambiadas, sqltmp = " & sSQL & ". Err: " & ex.ToString)
                    Exit Sub
                End Try
                ' Without a CompeticionesFases row for that phase the competition is treated as a
                ' league (TFases 3); any other TFases value skips the reload for this competition.
                If tbTFase.Rows.Count > 0 Then
                    tFases = tbTFase.Rows(0)("TFases")
                Else
                    'LIGA
                    tFases = 3
                End If
                tbTFase = Nothing

                If tFases = 3 Then
                    'LIGA
                    sSQL = "SELECT MAX(Jornada) FROM Calendario WHERE idCompe = " & Trim(CStr(tbCompeClf.Rows(i)("idCompe"))) _
                        & " AND codFase = " & Trim(CStr(maxCodFase)) & " AND idEstado < 8 AND idEstado > 0"
                    ' The highest Jornada among games of that phase with idEstado from 1 to 7
                    ' becomes strSDAPIClf.Jornada; when there is none, Jornada is set to 0 and
                    ' codFase keeps the previous competition's value.
                    Dim tbFecha As New DataTable
                    Try
                        da = New Odbc.OdbcDataAdapter(sSQL, odbcMySQL)
                        da.Fill(tbFecha)
                        da.Dispose()
                    Catch ex As Exception
                        WriteLog("ImportClfCompeticionesCambiadas, sqltmp = " & sSQL & ". Err: " & ex.ToString)
                        Exit Sub
                    End Try

                    If tbFecha.Rows.Count > 0 Then
                        If Not IsDBNull(tbFecha.Rows(0)(0)) Then
                            strSDAPIClf.Jornada = tbFecha.Rows(0)(0)
                            strSDAPIClf.codFase = maxCodFase
                        Else
                            strSDAPIClf.Jornada = 0
                        End If
                    End If
                    tbFecha = Nothing
                    ' The reload runs even when Jornada is 0; the phase is passed explicitly as
                    ' maxCodFase.
                    Call CargarClasificacionSDAPI(CStr(tbCompeClf.Rows(i)("sportSDAPI")), strSDAPIClf.idCompeSDAPI, strSDAPIClf.idCompe, maxCodFase)
                End If
            Next i
        Catch ex As Exception
            WriteLog("ImportClfCompeticionesCambiadas, " & ex.ToString)
        End Try


    End Sub

    ''' <summary>
    ''' Binds each string to cmd as a positional ? parameter in list order, turning Nothing into an
    ''' empty string. Callers must add values in the same order as the ? marks in their SQL; an
    ''' empty list adds nothing and leaves cmd unchanged.
    ''' </summary>
    Private Sub AgregarParametros(ByVal cmd As Odbc.OdbcCommand, ByVal lstParametros As List(Of String))
        For Each sValor As String In lstParametros
            cmd.Parameters.AddWithValue("?", If(sValor, ""))
        Next
    End Sub


End Module
