''' <summary>
''' Loads team standings from a sports data XML feed into the Clasificacion table, one row per team
''' per round. CheckIdHayQueCargarClf decides whether a competition needs a load and fills the
''' shared strSDAPIClf record with its sport, season, phase and round. CargarClasificacionSDAPI then
''' deletes that round's rows and sends the work, by competition type and then by sport, to one
''' loader. Each loader fills a URL template, downloads and saves the feed, fills dtEquipos through
''' LoadAllTeamsGarbetoId, and writes the stages or rounds listed in Geca_Gsm, turning feed team ids
''' into local ids with GetGarbetoTeamId. dtEquipos and the XML node lists are module state shared
''' by all these methods, so each step relies on what the step before it left there.
''' </summary>
Module Mdl_Clasificaciones_SDAPI

    '*************************************************************************************************
    Dim XmlFileEv As Xml.XmlDocument
    ''' <summary>
    ''' Only its Count is read. A loader uses it to skip team lookup and row writing when the
    ''' downloaded feed holds no stage or round at all.
    ''' </summary>
    Dim XmlEvents As Xml.XmlNodeList
    ''' <summary>
    ''' Reselected by each CargarNodos method to the stage or round list, and by
    ''' GetTeamConferenceRanking to the conference rankings. Because it is module state, a reselect
    ''' replaces it for every caller; the loops that walk it call only methods that select into
    ''' xmlItem or xmlDiv.
    ''' </summary>
    Dim xmlPar As Xml.XmlNodeList  'parent node
    ''' <summary>
    ''' Holds the ranking elements being written. In the round loaders the ranking writers fill it
    ''' themselves, and the calling method sets it to Nothing once its whole scan ends.
    ''' </summary>
    Dim xmlItem As Xml.XmlNodeList 'child node
    Dim xmlTeams As Xml.XmlNodeList 'child node
    ''' <summary>
    ''' GetAllTeams fills it with every ranking element in the feed. The handball, volleyball and
    ''' rugby round methods reuse it for a round's groups/group elements.
    ''' </summary>
    Dim xmlTeam As Xml.XmlNodeList 'child node
    ''' <summary>
    ''' Holds the divisions of a stage, or the rankingsType blocks of a round or group, and is
    ''' chosen fresh for each stage or round that matches.
    ''' </summary>
    Dim xmlDiv As Xml.XmlNodeList 'child node
    '*************************************************************************************************

    Dim dtEquipos As DataTable

    ''' <summary>
    ''' Makes a value fit inside a single-quoted SQL literal by doubling backslashes and single
    ''' quotes. For example, O'Neil becomes O''Neil and a\b becomes a\\b. Callers add the
    ''' surrounding quotes themselves.
    ''' </summary>
    Private Function TextoSql(ByVal valor As String) As String
        TextoSql = Replace(Replace(valor, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Records the value and returns the ODBC placeholder in its place. ODBC binds ? markers by
    ''' position, so the order of calls while the SQL text is built must equal the order of the
    ''' list. For example, rank 3 and then points 40 give "?,?" with the list ("3","40").
    ''' </summary>
    Private Function ParamSql(ByVal parametros As System.Collections.Generic.List(Of String), ByVal valor As String) As String
        parametros.Add(valor)
        ParamSql = "?"
    End Function

    ''' <summary>
    ''' Binds every collected value as a string parameter in list order. The "?" name passed here
    ''' plays no part in ODBC positional binding, so the list order alone decides which marker gets
    ''' which value. Turning "12" into a number is left to the driver and the server.
    ''' </summary>
    Private Sub AsignarParametros(ByVal cmd As Odbc.OdbcCommand, ByVal parametros As System.Collections.Generic.List(Of String))
        For Each valor As String In parametros
            cmd.Parameters.AddWithValue("?", valor)
        Next
    End Sub

    '*************************************************************************************************
#Region "ALL_CLF"

    ''' <summary>
    ''' Returns True only when the competition is marked for this load, an open phase exists, that
    ''' phase's TFases is 3 or has no row, and that phase has a round in the same states. Any query
    ''' error or exception logs and leaves through Exit Function, so the result is False. As a side
    ''' effect it fills strSDAPIClf, which CargarClasificacionSDAPI and every loader read
    ''' afterwards.
    ''' </summary>
    Public Function CheckIdHayQueCargarClf(ByVal idCompe As Integer) As Boolean

        Dim codFase As Integer
        Dim Respuesta As Boolean = False
        Dim RespuestaJornada As Boolean = False

        Dim adapter As Odbc.OdbcDataAdapter
        Dim DtRead As DataTable

        Try

            ' idCompe is an Integer, so the text added to the WHERE clause is only its digits.
            Dim sql0 As String = " SELECT idTipoClasificacion, nbCompe, idTipoCompeticion, idCompeSDAPI, idDeporte, Temporada " &
                                    "FROM Competiciones " &
                                    "WHERE"
            sql0 &= " idCompe = " & Trim(idCompe)

            DtRead = New DataTable
            Try
                adapter = New System.Data.Odbc.OdbcDataAdapter(sql0, odbcMySQL)
                adapter.Fill(DtRead)
                adapter.Dispose()
            Catch ex As Exception
                WriteLog("CheckIdHayQueCargarClf, sqltmp = " & sql0 & ". Err: " & ex.ToString)
                Exit Function
            End Try

            ' Only the first row counts. When no competition row exists, Respuesta stays False,
            ' strSDAPIClf is left as an earlier call set it, and the function returns False.
            If DtRead.Rows.Count > 0 Then
                ' Competitions whose idTipoClasificacion is below 10000 stop here. The comparison
                ' works on the raw column value, so a NULL value raises an error, which the outer
                ' handler logs and turns into False.
                If DtRead.Rows(0).Item("idTipoClasificacion") >= 10000 Then
                    Respuesta = True

                    ' These fields are written before the phase and round checks. A competition
                    ' that passes this test but has no open round still leaves its sport, type,
                    ' season and name in strSDAPIClf.
                    Mdl_Globales.strSDAPIClf.idDeporte = DtRead.Rows(0).Item("idDeporte")
                    Mdl_Globales.strSDAPIClf.idCompe = idCompe
                    Mdl_Globales.strSDAPIClf.idTipoCompe = DtRead.Rows(0).Item("idTipoCompeticion")
                    Mdl_Globales.strSDAPIClf.idCompeSDAPI = CStr(DtRead.Rows(0).Item("idCompeSDAPI"))

                    Mdl_Globales.strSDAPIClf.nbCompe = CStr(DtRead.Rows(0).Item("nbCompe"))

                    Mdl_Globales.strSDAPIClf.Temporada = DtRead.Rows(0).Item("Temporada")

                End If
            End If
            DtRead = Nothing

            If Respuesta = True Then
                ' Picks the lowest phase that still has matches with idEstado from 1 to 7. MIN
                ' returns one row even when nothing matches, with NULL in it, which the next step
                ' turns into phase 0.
                sql0 = "SELECT MIN(CodFase) FROM Calendario WHERE idCompe = " & Trim(idCompe) & " AND idEstado < 8 AND idEstado > 0"

                DtRead = New DataTable
                Try
                    adapter = New System.Data.Odbc.OdbcDataAdapter(sql0, odbcMySQL)
                    adapter.Fill(DtRead)
                    adapter.Dispose()
                Catch ex As Exception
                    WriteLog(", sqltmp = " & sql0 & ". Err: " & ex.ToString)
                    Exit Function
                End Try
                If DtRead.Rows.Count > 0 Then
                    If Not IsDBNull(DtRead.Rows(0).Item(0)) Then
                        codFase = CInt(DtRead.Rows(0).Item(0))
                    Else
                        codFase = 0
                    End If
                End If
                DtRead = Nothing

                ' Reads the TFases value of the chosen phase. With phase 0, or any phase missing
                ' from CompeticionesFases, no row comes back and TFases falls back to 3, so the
                ' round query below still runs.
                sql0 = "SELECT TFases FROM CompeticionesFases WHERE idCompe = " & Trim(idCompe) & " AND codFase =" & Trim(codFase)

                DtRead = New DataTable
                Try
                    adapter = New System.Data.Odbc.OdbcDataAdapter(sql0, odbcMySQL)
                    adapter.Fill(DtRead)
                    adapter.Dispose()
                Catch ex As Exception
                    RespuestaJornada = False
                    WriteLog("CheckIdHayQueCargarClf, sqltmp = " & sql0 & ". Err: " & ex.ToString)
                    Exit Function
                End Try

                Dim TFases As Integer
                If DtRead.Rows.Count > 0 Then

                    ' A NULL TFases makes CInt throw. The outer handler logs it and the function
                    ' returns False.
                    TFases = CInt(DtRead.Rows(0).Item("TFases"))

                Else
                    TFases = 3
                End If
                DtRead = Nothing

                ' Only TFases 3 goes on to look for a round. Any other value returns False, and
                ' strSDAPIClf.codFase and Jornada keep their earlier values.
                If TFases = 3 Then
                    ' Takes the highest Jornada in that phase among matches in the same states.
                    ' For example, rounds 10, 11 and 12 in phase 2 give Jornada 12, and then
                    ' codFase 2.
                    sql0 = "SELECT MAX(Jornada) FROM Calendario WHERE idCompe = " & Trim(idCompe) &
                           " AND codFase = " & Trim(codFase) & " AND idEstado < 8 AND idEstado > 0"

                    DtRead = New DataTable
                    Try
                        adapter = New System.Data.Odbc.OdbcDataAdapter(sql0, odbcMySQL)
                        adapter.Fill(DtRead)
                        adapter.Dispose()
                    Catch ex As Exception
                        WriteLog("CheckIdHayQueCargarClf, sqltmp = " & sql0 & ". Err: " & ex.ToString)
                        Exit Function
                    End Try
                    If DtRead.Rows.Count > 0 Then
                        If Not IsDBNull(DtRead.Rows(0).Item(0)) Then
                            ' codFase and Jornada are set together only on success.
                            ' CargarClasificacionSDAPI later uses them as the delete key and the
                            ' row key.
                            Mdl_Globales.strSDAPIClf.Jornada = DtRead.Rows(0).Item(0)
                            Mdl_Globales.strSDAPIClf.codFase = codFase
                            RespuestaJornada = True
                        Else
                            ' No open match in the phase sets Jornada to 0 and returns False.
                            ' codFase is not updated on this path.
                            Mdl_Globales.strSDAPIClf.Jornada = 0
                            RespuestaJornada = False
                        End If
                    End If
                    DtRead = Nothing
                Else
                    RespuestaJornada = False
                End If
            Else
                RespuestaJornada = False
            End If

        Catch ex As Exception
            WriteLog("CheckIdHayQueCargarClf, Err: " & ex.ToString)
            Exit Function
        End Try

        ' RespuestaJornada alone decides the result. A competition that passes the threshold but
        ' has no open round still returns False.
        CheckIdHayQueCargarClf = RespuestaJornada

    End Function

    ''' <summary>
    ''' Expects CheckIdHayQueCargarClf to have run first for the same competition and returned True.
    ''' The delete key and the competition type come from strSDAPIClf, not from the idCompe and
    ''' codFase arguments.
    ''' </summary>
    Public Sub CargarClasificacionSDAPI(ByVal sport As String, ByVal idCompeSDAPI As String, ByVal idCompe As Integer, ByVal codFase As Integer)

        ' The loaders only insert, so the rows of an earlier load of this round go first.
        Try
            ' The three markers are bound in the order the parameters are added: competition,
            ' phase, round. The @ names play no part in ODBC binding.
            Dim cmdBorrar As New Odbc.OdbcCommand("DELETE FROM Clasificacion WHERE idCompe = ? AND codFase = ? AND Jornada = ?", odbcMySQL)
            cmdBorrar.Parameters.AddWithValue("@idCompe", strSDAPIClf.idCompe)
            cmdBorrar.Parameters.AddWithValue("@codFase", strSDAPIClf.codFase)
            cmdBorrar.Parameters.AddWithValue("@Jornada", strSDAPIClf.Jornada)
            ' A failed delete is only logged, and the load below still runs.
            cmdBorrar.ExecuteNonQuery()
        Catch ex As Exception
            WriteLog("CargarClasificacionSDAPI, DELETE, ERR: " & ex.ToString)
        End Try

        ' Competition type 4 goes to the NBA loader whatever the sport code is, and that loader
        ' gets no phase argument, because it reads codFase from strSDAPIClf.
        Select Case Mdl_Globales.strSDAPIClf.idTipoCompe
            Case 4 'Nba
                CargarClasificacionSDAPI_NBA(sport, idCompeSDAPI, idCompe)
            Case Else

                ' Each sport is matched under two codes. The Futsal loader writes its rows through
                ' the football division method.
                Select Case Mdl_Globales.strSDAPIClf.idDeporte
                    Case 3, 103 'basket
                        CargarClasificacionSDAPI_Basket(sport, idCompeSDAPI, idCompe, codFase)

                    Case 2, 102 'futsal
                        CargarClasificacionSDAPI_Futsal(sport, idCompeSDAPI, idCompe, codFase)

                    Case 1, 101, 16, 116 'Football - Soccer
                        CargarClasificacionSDAPI_Football(sport, idCompeSDAPI, idCompe, codFase)


                    Case 5, 105 'Volley
                        CargarClasificacionSDAPI_Volleyball(sport, idCompeSDAPI, idCompe, codFase)

                    Case 4, 104 'Handball
                        CargarClasificacionSDAPI_Handball(sport, idCompeSDAPI, idCompe, codFase)

                    Case 6, 106 'Rugby
                        CargarClasificacionSDAPI_Rugby(sport, idCompeSDAPI, idCompe, codFase)

                    ' Any other sport code loads nothing. By this point the delete above has
                    ' already removed the round's rows.
                    Case Else

                End Select

        End Select

    End Sub


    ''' <summary>
    ''' Downloads the full standings ("type=all") once and writes one row per team from the division
    ''' rankings. NPuntos holds the win percentage, and extra columns hold conference games,
    ''' conference rank and games back. Rows are written only if the feed has at least one league
    ''' node and the team lookup table loads.
    ''' </summary>
    Public Sub CargarClasificacionSDAPI_NBA(ByVal sport As String, ByVal idCompeSDAPI As String, ByVal idCompe As Integer)
        Dim Campos As String
        Dim Valores As String
        Dim Err As Boolean
        Dim sqlstmt As String
        Dim file As String
        Dim dir As String
        Dim tmpStr As String
        Dim strSDAPI_URL_CLF As String

        Err = False

        ' The six clock parts give a stamp of year, month and day, then a hyphen, then hour,
        ' minute and second, each padded with zeros. A run at 09:05:00 ends in "-090500". The
        ' stamp keeps the saved feed files apart.
        Dim anyo As String = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
        Dim mes As String = String.Format("{0:00}", My.Computer.Clock.LocalTime.Month)
        Dim dia As String = String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
        Dim sHora = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour)
        Dim sMinuto = String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute)
        Dim sSegundo = String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

        Dim sEpoch = anyo + mes + dia
        sEpoch = sEpoch + "-" & sHora & sMinuto & sSegundo

        ' The download folder is created on first use. Every loader in this module saves into this
        ' same folder.
        dir = (Mdl_Globales.DiscoLocal & "\Drasara\perform")
        If Not My.Computer.FileSystem.DirectoryExists(RutaLocal(dir)) Then My.Computer.FileSystem.CreateDirectory(RutaLocal(dir))

        ' The configured URL template holds three placeholder words: USUARIO, SDAPI_IDCOMPETICION
        ' and SPORT. Each is replaced in turn by the feed user, the competition's feed id and the
        ' sport passed in.
        strSDAPI_URL_CLF = Mdl_Globales.strSDAPI.SDAPI_URL_CLF
        strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "USUARIO", Mdl_Globales.strSDAPI.SDAPI_User)
        strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "SDAPI_IDCOMPETICION", idCompeSDAPI)
        strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "SPORT", sport)
        strSDAPI_URL_CLF = strSDAPI_URL_CLF & "&type=all"


        Try

            ' The file name carries the competition name and the run stamp, with spaces turned
            ' into underscores so the name has none.
            file = dir & "\file_clf_" & strSDAPIClf.nbCompe & "_" & sEpoch & ".xml"
            file = Replace(file, " ", "_")

            XmlFileEv = New Xml.XmlDocument()
            ' The feed is saved to disk before any node is read, so a later parsing failure still
            ' leaves the raw XML behind. A failed download jumps to the handler, and nothing is
            ' saved or moved.
            XmlFileEv.Load(RutaLocal(strSDAPI_URL_CLF))
            XmlFileEv.Save(RutaLocal(file))


            XmlEvents = XmlFileEv.SelectNodes("teamStandings/stages/stage/league")
            If XmlEvents.Count <> 0 Then

                ' dtEquipos must be filled before the rows are built, because each row's idEquipo
                ' comes from it. If no team ids are found or the Equipos query fails, no rows are
                ' written, but the file is still moved.
                If LoadAllTeamsGarbetoId(XmlFileEv, Mdl_Globales.strSDAPIClf.idDeporte) = True Then

                    CargarNodosDivisionNBA(strSDAPIClf.idCompe, strSDAPIClf.codFase, strSDAPIClf.Jornada, XmlFileEv)
                End If

            End If
            XmlEvents = Nothing

            ' The saved file is moved as soon as processing ends, whether rows were written or
            ' not. An exception earlier in the Try skips the move and leaves the file in the
            ' download folder.
            MoverArchivoDirectorioProcesadosPerform(sport, Trim(Mdl_Globales.strSDAPIClf.compeSDAPI), "Clasificacion", file)

        Catch ex As Exception
            Err = True
            WriteLog("CargarClasificacionSDAPI_NBA, Err: " & ex.ToString)

        End Try

        ' The shared document is released after every run, so no later method can read a stale
        ' feed through XmlFileEv.
        XmlFileEv = Nothing

    End Sub


    ''' <summary>
    ''' Fills the module table dtEquipos with the Equipos rows whose feed id appears in any ranking
    ''' of the document. Returns True only when at least one id was found and the query worked. Feed
    ''' teams missing from Equipos simply have no row, so GetGarbetoTeamId later returns -1 for
    ''' them.
    ''' </summary>
    Public Function LoadAllTeamsGarbetoId(ByVal XmlNodo As Xml.XmlDocument, ByVal idDeporte As Integer) As Boolean

        Dim adapter As Odbc.OdbcDataAdapter

        LoadAllTeamsGarbetoId = False

        Dim AllEquipos As String = GetAllTeams(XmlNodo, idDeporte)

        ' An empty list, from a feed without rankings or from an error in GetAllTeams, returns
        ' False and leaves dtEquipos as an earlier load left it.
        If AllEquipos <> "" Then
            ' Pais is aliased to PC, the column that GetGarbetoTeamId returns and
            ' GetTeamConferenceRanking overwrites. The ids arrive already quoted and escaped, for
            ' example IN ('a1','b2').
            Dim sql0 As String = "SELECT idEquipo, idEquipoSDAPI, nbEquipo, Grupo, Pais as PC FROM Equipos WHERE idEquipoSDAPI IN (" & AllEquipos & ")"

            dtEquipos = New DataTable
            Try
                adapter = New System.Data.Odbc.OdbcDataAdapter(sql0, odbcMySQL)
                adapter.Fill(dtEquipos)
                adapter.Dispose()

            Catch ex As Exception
                WriteLog("LoadAllTeamsGarbetoId, sqltmp = " & sql0 & ". Err: " & ex.ToString)
                ' A failed query returns False. dtEquipos is then the new empty table created
                ' above, not the earlier one.
                Exit Function
            End Try

            adapter = Nothing

            LoadAllTeamsGarbetoId = True

        End If


    End Function


    ''' <summary>
    ''' Finds the row for a feed team id in dtEquipos. It returns its idEquipo and hands back Grupo,
    ''' nbEquipo and PC through the ByRef arguments, by position, whatever names the callers give
    ''' them. When no row matches, the result is -1 and the ByRef arguments keep the defaults the
    ''' caller gave them. If several rows match, the last one wins.
    ''' </summary>
    Public Function GetGarbetoTeamId(ByVal idTeamSdapi As String, ByRef sGrupo As String, ByRef nbEquipo As String, ByRef sPuestoC As String) As Integer

        GetGarbetoTeamId = -1

        Try

            Dim dRows As DataRow()
            ' The id sits inside a DataTable filter expression. An id containing a single quote
            ' makes Select throw, which is logged and returns -1.
            Dim RowFilter As String = "idEquipoSDAPI ='" & idTeamSdapi & "'"
            dRows = dtEquipos.Select(RowFilter)

            Dim i As Integer
            For i = 0 To UBound(dRows)

                ' The values are read in turn. A NULL Grupo, nbEquipo, idEquipo or PC fails the
                ' string conversion, and the catch returns -1 unless an earlier matching row
                ' already set the id.
                sGrupo = Trim(dRows(i).Item("Grupo"))
                nbEquipo = Trim(dRows(i).Item("nbEquipo"))
                ' Trim gives a string, which VB turns back into the Integer result, so an idEquipo
                ' of 42 comes out as 42.
                GetGarbetoTeamId = Trim(dRows(i).Item("idEquipo"))

                sPuestoC = Trim(dRows(i).Item("PC"))
            Next

        Catch ex As Exception
            WriteLog("GetGarbetoTeamId, ERROR =" & ex.ToString)
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Must run after LoadAllTeamsGarbetoId and before the rows are built, because it replaces the
    ''' PC value of the loaded teams with their conference rank as text. It changes only the
    ''' in-memory table, never Equipos.
    ''' </summary>
    Public Sub GetTeamConferenceRanking(ByVal XmlNodo As Xml.XmlDocument)

        Dim i As Integer

        Try

            ' Only conference rankings are read here. The division rankings that
            ' CargarNodosDivisionNBA writes are a separate list in the same feed.
            xmlPar = XmlNodo.SelectNodes("teamStandings/stages/stage/conferences/conference/ranking")

            For i = 0 To xmlPar.Count - 1

                ' A ranking without contestantId or rank makes .Value throw on Nothing. The catch
                ' then ends the whole loop, and the teams after it keep their Equipos PC value.
                Dim idEquipoSDAPI As String = Trim(xmlPar.Item(i).SelectSingleNode("@contestantId").Value)
                Dim PuestoC As String = Trim(xmlPar.Item(i).SelectSingleNode("@rank").Value)

                Dim dRows As DataRow()
                Dim RowFilter As String = "idEquipoSDAPI ='" & idEquipoSDAPI & "'"
                dRows = dtEquipos.Select(RowFilter)

                Dim j As Integer
                For j = 0 To UBound(dRows)
                    ' Every row with this feed id gets the rank text. For example, rank "3" puts
                    ' "3" in PC, and GetGarbetoTeamId then returns it as sPuestoC.
                    dRows(j).Item("PC") = Trim(PuestoC)

                Next

            Next

        Catch ex As Exception
            WriteLog("GetTeamConferenceRanking, ERROR, GetAllTeams, " & ex.ToString)
            Exit Sub

        End Try

    End Sub


    ''' <summary>
    ''' Builds the IN list that LoadAllTeamsGarbetoId sends to Equipos. Every ranking element in the
    ''' document gives one quoted, escaped id, each only once. Sport codes 5 and 105 read the teamId
    ''' attribute and all other codes read contestantId. For example, rankings for x, y and x give
    ''' 'x','y'. The result is empty when there are no rankings or on any error.
    ''' </summary>
    Public Function GetAllTeams(ByVal XmlNodo As Xml.XmlDocument, ByVal idDeporte As Integer) As String

        Dim AllTeams As String = ""
        ' A Short counter limits the loop to 32767 rankings. More than that overflows, and the
        ' catch returns an empty list.
        Dim i As Short
        Dim teamId As String

        ' The listed codes and Case Else both choose contestantId, so only 5 and 105 differ.
        Select Case idDeporte
            Case 1, 101, 16, 116, 3, 103, 4, 104, 2, 102
                AllTeams = "contestantId"
            Case 5, 105
                AllTeams = "teamId"
            Case Else
                AllTeams = "contestantId"

        End Select

        Dim sAllTeamsId As String = ""

        GetAllTeams = ""

        Try

            ' "//ranking" matches at any depth, so division, conference and group rankings all
            ' count. The same team can appear several times, and the duplicate check below handles
            ' that.
            xmlTeam = XmlNodo.SelectNodes("//ranking")
            For i = 0 To xmlTeam.Count - 1

                ' The check looks for the id with its quotes, so an id 12 is not taken as already
                ' present when the list holds '123'. A ranking without the chosen attribute
                ' throws, and the catch returns an empty list.
                If InStr(sAllTeamsId, "'" & TextoSql(Trim(xmlTeam.Item(i).SelectSingleNode("@" & AllTeams).Value)) & "'") > 0 Then
                    'NADA.
                Else
                    If sAllTeamsId = "" Then
                        sAllTeamsId = "'" & TextoSql(Trim(xmlTeam.Item(i).SelectSingleNode("@" & AllTeams).Value)) & "'"

                    Else
                        sAllTeamsId = sAllTeamsId & ",'" & TextoSql(Trim(xmlTeam.Item(i).SelectSingleNode("@" & AllTeams).Value)) & "'"
                    End If

                End If

            Next

            GetAllTeams = sAllTeamsId

        Catch ex As Exception
            WriteLog(" GetAllTeams, ERROR = " & ex.ToString)
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Writes one Clasificacion row per division ranking of the NBA feed, using 29 columns. NPuntos
    ''' stores winPercentage times 1000, ConJ, ConG and ConP store conference games, wins and
    ''' losses, PuestoC the conference rank, and GB games back times 100. It relies on dtEquipos
    ''' having been loaded from the same feed.
    ''' </summary>
    Public Sub CargarNodosDivisionNBA(ByVal idCompe As Integer, ByVal codFase As Integer, ByVal iJornada As Integer, ByVal XmlNd As Xml.XmlDocument)

        Dim sqlstmt As String

        Dim Campos As String
        Dim Valores As String

        ' This must run before the loop, so that each team's PC already holds its conference rank
        ' when GetGarbetoTeamId reads it for the PuestoC column.
        GetTeamConferenceRanking(XmlNd)

        Dim insertcmd As Odbc.OdbcCommand
        Dim insertReg As Integer

        Dim idEquipoSDAPI As String
        Dim idEquipo As Integer

        Dim Grupo As String
        Dim PuestoC As String

        Try

            ' Only division rankings become rows. The conference rankings add only the rank stored
            ' in PC.
            xmlItem = XmlNd.SelectNodes("teamStandings/stages/stage/divisions/division/ranking")
            Dim CuentaRegistros As Integer = xmlItem.Count

            Dim j As Short
            szMensaje = ""

            ' A feed without division rankings writes nothing, and the caller still moves the
            ' file.
            If CuentaRegistros = 0 Then
                Exit Sub
            End If

            For j = 0 To (xmlItem.Count - 1)

                Dim NbHome As String = ""
                Dim GrupoHome = ""
                Dim PuestoCHomeSDAPI = "0"
                Dim PuestoCHome = "0"
                Dim conferencePercentage As String

                ResetStrParSDAPI()
                strParSDAPI.home_team_id = Trim(xmlItem(j).SelectSingleNode("@contestantId").Value)
                ' By position, the team's Grupo comes back into PuestoCHomeSDAPI and its PC, the
                ' conference rank, into PuestoCHome. An unknown team is written with idEquipo -1
                ' and "0" in both.
                idEquipo = GetGarbetoTeamId(strParSDAPI.home_team_id, PuestoCHomeSDAPI, NbHome, PuestoCHome)

                ' The column list must keep the same order and count, 29, as the values built
                ' below. Adding or moving one side alone shifts every later value into the wrong
                ' column.
                Campos = "idDeporte"

                Campos = Campos & ",Temporada"
                Campos = Campos & ",idCompe"
                Campos = Campos & ",idEquipo"
                Campos = Campos & ",codFase"
                Campos = Campos & ",Jornada"
                Campos = Campos & ",Grupo"
                Campos = Campos & ",Puesto"
                Campos = Campos & ",NPuntos"
                Campos = Campos & ",NPartidosJugados"
                Campos = Campos & ",NPartidosJugadosCasa"
                Campos = Campos & ",NPartidosJugadosFuera"
                Campos = Campos & ",NPartidosGanados"
                Campos = Campos & ",NPartidosPerdidos"
                Campos = Campos & ",NPartidosGanadosCasa"
                Campos = Campos & ",NPartidosPerdidosCasa"
                Campos = Campos & ",NPartidosGanadosFuera"
                Campos = Campos & ",NPartidosPerdidosFuera"
                Campos = Campos & ",NGolesAFavor"
                Campos = Campos & ",NGolesEnContra"
                Campos = Campos & ",NGolesAFavorCasa"
                Campos = Campos & ",NGolesEnContraCasa"
                Campos = Campos & ",NGolesAFavorFuera"
                Campos = Campos & ",NGolesEnContraFuera"
                Campos = Campos & ",ConJ"
                Campos = Campos & ",ConG"
                Campos = Campos & ",ConP"
                Campos = Campos & ",PuestoC"
                Campos = Campos & ",GB"

                ' The sport code goes through CDbl and back to text, so a value of 3 is written as
                ' 3.
                Valores = CStr(CDbl(Trim(strSDAPIClf.idDeporte)))
                Valores = Valores & "," & Trim(strSDAPIClf.Temporada)
                Valores = Valores & "," & Trim(strSDAPIClf.idCompe)
                Valores = Valores & "," & Trim(idEquipo)
                Valores = Valores & "," & Trim(strSDAPIClf.codFase)
                Valores = Valores & "," & Trim(strSDAPIClf.Jornada)
                ' The team's Grupo from Equipos goes in as an escaped, quoted literal. The feed
                ' counters that follow are either bound parameters or numbers computed here.
                Valores = Valores & ",'" & TextoSql(PuestoCHomeSDAPI) & "'"
                ' A new list for each team keeps this row's values matched to this row's markers
                ' only.
                Dim Parametros As New System.Collections.Generic.List(Of String)
                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@rank").Value))

                ' The win percentage is stored scaled, so 0.625 becomes 625. The result stays text
                ' and goes into the SQL as a literal, not as a parameter.
                conferencePercentage = Trim(CSng(Trim(xmlItem(j).SelectSingleNode("@winPercentage").Value)) * 1000)
                Valores = Valores & "," & conferencePercentage

                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@matchesPlayed").Value))
                ' Home games are computed here as homeWon plus homeLost, so 20 and 21 give 41. A
                ' missing attribute throws out of the whole loop. The outer catch logs it, and the
                ' teams already inserted remain.
                Valores = Valores & "," & Trim(CInt(Trim(xmlItem(j).SelectSingleNode("@homeWon").Value)) + CInt(Trim(xmlItem(j).SelectSingleNode("@homeLost").Value)))
                Valores = Valores & "," & Trim(CInt(Trim(xmlItem(j).SelectSingleNode("@awayWon").Value)) + CInt(Trim(xmlItem(j).SelectSingleNode("@awayLost").Value)))
                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@matchesWon").Value))
                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@matchesLost").Value))
                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@homeWon").Value))
                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@homeLost").Value))
                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@awayWon").Value))
                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@awayLost").Value))
                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@pointsScored").Value))
                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@pointsConceded").Value))
                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@homePointsScored").Value))
                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@homePointsConceded").Value))
                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@awayPointsScored").Value))
                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@awayPointsConceded").Value))



                ' ConJ, the conference games, is computed the same way. For example, 30 conference
                ' wins and 22 losses give 52.
                Valores = Valores & "," & Trim(CInt(Trim(xmlItem(j).SelectSingleNode("@conferenceWon").Value)) + CInt(Trim(xmlItem(j).SelectSingleNode("@conferenceLost").Value)))
                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@conferenceWon").Value))
                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@conferenceLost").Value))
                ' The conference rank set by GetTeamConferenceRanking. It is the Equipos Pais
                ' value for a team without a conference ranking, and "0" for a team missing from
                ' Equipos.
                Valores = Valores & "," & ParamSql(Parametros, Trim(PuestoCHome))
                ' GB is stored as an integer times 100, so "3" becomes 300 and "0.5" 50. CSng reads
                ' it with the current culture, as winPercentage above.
                Valores = Valores & "," & Trim(CInt(CSng(Trim(xmlItem(j).SelectSingleNode("@gamesBack").Value)) * 100))


                ' The text mixes literals and ? markers. AsignarParametros must bind the 17
                ' collected values in the order their markers appear.
                sqlstmt = "INSERT INTO Clasificacion (" & Campos & ") VALUES (" & Valores & ")"
                insertcmd = New Odbc.OdbcCommand(sqlstmt, odbcMySQL)
                AsignarParametros(insertcmd, Parametros)
                Try
                    ' A failed insert is logged, and the loop goes on with the next team, so one
                    ' bad row does not stop the division.
                    insertReg = insertcmd.ExecuteNonQuery()
                Catch ex As Exception
                    WriteLog("CargarNodosDivisionNBA, command= " & sqlstmt & " Err: " & ex.ToString)
                End Try
                insertcmd = Nothing

            Next


            xmlItem = Nothing

        Catch ex As Exception
            WriteLog("CargarNodosDivisionNBA, Err: " & ex.ToString)
            Exit Sub
        End Try

    End Sub

    '******************************************************************************************************
#End Region
    '*************************************************************************************************

#Region "BASKET"

    ''' <summary>
    ''' Downloads the feed once, then writes each stage listed in Geca_Gsm for this competition
    ''' and phase. A listed stage that is absent from the feed writes nothing. With no Geca_Gsm
    ''' rows the file is still saved and moved.
    ''' </summary>
    Public Sub CargarClasificacionSDAPI_Basket(ByVal sport As String, ByVal idCompeSDAPI As String, ByVal idCompe As Integer, ByVal codFase As Integer)

        Dim Err As Boolean
        Dim RespuestaJornada As Boolean = False

        Dim adapter As Odbc.OdbcDataAdapter
        Dim DtRead As DataTable
        Dim Selectstmt As String

        Dim file As String
        Dim dir As String

        Dim JSonFile As String

        Try

            ' Same timestamp as in the NBA loader, computed once for the single download of this
            ' load.
            Dim anyo As String = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
            Dim mes As String = String.Format("{0:00}", My.Computer.Clock.LocalTime.Month)
            Dim dia As String = String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
            Dim sHora = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour)
            Dim sMinuto = String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute)
            Dim sSegundo = String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

            Dim sEpoch = anyo + mes + dia
            sEpoch = sEpoch + "-" & sHora & sMinuto & sSegundo

            dir = (Mdl_Globales.DiscoLocal & "\Drasara\perform")
            If Not My.Computer.FileSystem.DirectoryExists(RutaLocal(dir)) Then My.Computer.FileSystem.CreateDirectory(RutaLocal(dir))

            ' This name is replaced before the download by the one built inside the inner Try. The
            ' saved and moved file is the inner name, which has no underscore before the stamp.
            file = dir & "\file_clf_" & strSDAPIClf.nbCompe & "_" & sEpoch & ".xml"

            ' Unlike the NBA and football loaders, no type or stage filter is added, so the feed
            ' returns every stage and the stage choice happens in CargarNodosDivisionBasket.
            Dim strSDAPI_URL_CLF As String = Mdl_Globales.strSDAPI.SDAPI_URL_CLF

            strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "USUARIO", Mdl_Globales.strSDAPI.SDAPI_User)
            strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "SDAPI_IDCOMPETICION", idCompeSDAPI)
            strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "SPORT", sport)

            Try

                file = dir & "\file_clf_" & strSDAPIClf.nbCompe & sEpoch & ".xml"
                file = Replace(file, " ", "_")

                XmlFileEv = New Xml.XmlDocument()
                XmlFileEv.Load(RutaLocal(strSDAPI_URL_CLF))
                XmlFileEv.Save(RutaLocal(file))


                ' This only checks that at least one stage exists; the stage ids to load come from
                ' Geca_Gsm below.
                XmlEvents = XmlFileEv.SelectNodes("teamStandings/stages/stage")

                If XmlEvents.Count <> 0 Then
                    ' The team table is filled once from the whole feed and serves every stage
                    ' written below.
                    If LoadAllTeamsGarbetoId(XmlFileEv, Mdl_Globales.strSDAPIClf.idDeporte) = True Then
                        'obtengo el estagesdapi
                        Selectstmt = " SELECT stageSDAPI, nbSeasonGsm as Grupo " &
                                 "FROM Geca_Gsm " &
                                 "WHERE idCompe = " & Trim(idCompe) &
                                 " AND codFase = " & Trim(codFase)

                        DtRead = New DataTable
                        Try
                            adapter = New System.Data.Odbc.OdbcDataAdapter(Selectstmt, odbcMySQL)
                            adapter.Fill(DtRead)
                            adapter.Dispose()
                        Catch ex As Exception
                            WriteLog("CargarClasificacionSDAPI_Basket, sqltmp = " & Selectstmt & ". Err: " & ex.ToString)
                            ' A failed Geca_Gsm query leaves the method at once. The file is
                            ' already saved but is not moved.
                            Exit Sub
                        End Try

                        Dim j As Integer
                        For j = 0 To DtRead.Rows.Count - 1
                            ' Each Geca_Gsm row names one stage id and an optional group label. A
                            ' NULL in either column fails CStr, and the inner catch logs it, so
                            ' the file is not moved.
                            CargarNodosDivisionBasket(strSDAPIClf.idCompe, strSDAPIClf.codFase, strSDAPIClf.Jornada, CStr(DtRead.Rows(j).Item("stageSDAPI")), CStr(DtRead.Rows(j).Item("Grupo")), XmlFileEv)

                        Next

                        DtRead = Nothing

                    End If
                End If
                XmlEvents = Nothing
                ' The file is moved once, after every stage has been written.
                MoverArchivoDirectorioProcesadosPerform(sport, Trim(Mdl_Globales.strSDAPIClf.compeSDAPI), "Clasificacion", file)

            Catch ex As Exception
                Err = True
                WriteLog("CargarClasificacionSDAPI_Basket, Err: " & ex.ToString)

            End Try


            XmlFileEv = Nothing

        Catch ex As Exception
            WriteLog("CargarClasificacionSDAPI_Basket, Err: " & ex.ToString)
            Exit Sub
        End Try


    End Sub

    ''' <summary>
    ''' Writes the basketball rows for the one stage whose id equals the stage argument. Every
    ''' division of that stage is written, so a stage split into groups gives one set of rows per
    ''' division. Each row has 24 columns, including home and away splits. A stage id that no stage
    ''' has writes nothing.
    ''' </summary>
    Public Sub CargarNodosDivisionBasket(ByVal idCompe As Integer, ByVal CodFase As Integer, ByVal Jornada As Integer, ByVal stage As String, ByVal Grupo As String, ByVal XmlNodos As Xml.XmlDocument)

        Dim Campos As String
        Dim Valores As String

        xmlPar = XmlNodos.SelectNodes("teamStandings/stages/stage")

        Dim insertcmd As Odbc.OdbcCommand
        Dim insertReg As Integer

        Dim idEquipoSDAPI As String
        Dim idEquipo As Integer

        Dim Points As String
        Dim GrupoSDAPI As String
        Dim PuestoC As String
        Dim sqlstmt As String

        Dim i, j As Short

        szMensaje = ""

        Try

            For i = 0 To (xmlPar.Count - 1)

                ' A stage without an id attribute throws. The outer catch ends the scan of all
                ' stages.
                GrupoSDAPI = xmlPar(i).SelectSingleNode("@id").Value

                If GrupoSDAPI = stage Then

                    xmlDiv = xmlPar(i).SelectNodes("divisions/division")

                    For j = 0 To (xmlDiv.Count - 1)

                        ' A division without a title makes .Value throw on Nothing. That case is
                        ' caught on purpose and gives an empty label.
                        Try

                            PuestoC = xmlDiv(j).SelectSingleNode("@title").Value

                        Catch ex As Exception
                            PuestoC = ""

                        End Try
                        ' The label is upper-cased and the word GROUP removed, so the title "Group
                        ' b" is stored as "B".
                        PuestoC = UCase(PuestoC)
                        PuestoC = Trim(Replace(PuestoC, "GROUP", ""))


                        ' A non-empty group name from Geca_Gsm overrides the feed title for
                        ' every division of the stage.
                        If Grupo <> "" Then
                            PuestoC = Grupo
                        End If

                        xmlItem = xmlDiv(j).SelectNodes("ranking")

                        ' The column list is the same for every division. Its 24 names must stay
                        ' in step with the 24 values built for each ranking.
                        Campos = GetCamposClfBasket()


                        Dim k As Short
                        For k = 0 To (xmlItem.Count - 1)
                            Dim NbLocal As String = ""
                            Dim GrupoLocal As String = ""
                            Dim PuestoCLocal As String = ""
                            Dim PuestoLocal As String = "0"
                            Dim idLoc As Integer

                            ' Only the returned id is used. Grupo, name and PC land in local
                            ' variables that are not written, and an unknown team gets idEquipo
                            ' -1.
                            idLoc = GetGarbetoTeamId(Trim(xmlItem(k).SelectSingleNode("@contestantId").Value), PuestoCLocal, NbLocal, PuestoLocal)

                            Valores = Trim(strSDAPIClf.idDeporte)
                            Valores = Valores & "," & Trim(strSDAPIClf.Temporada)
                            Valores = Valores & "," & Trim(strSDAPIClf.idCompe)
                            Valores = Valores & "," & Trim(idLoc)
                            Valores = Valores & "," & Trim(strSDAPIClf.codFase)
                            Valores = Valores & "," & Trim(strSDAPIClf.Jornada)
                            Valores = Valores & ",'" & TextoSql(PuestoC) & "'"
                            Dim Parametros As New System.Collections.Generic.List(Of String)
                            ' rank, points and the other counters are bound as parameters in
                            ' exactly the order of GetCamposClfBasket after Grupo.
                            Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@rank").Value))

                            Points = Trim(xmlItem(k).SelectSingleNode("@points").Value)

                            Valores = Valores & "," & ParamSql(Parametros, Points)
                            Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@matchesPlayed").Value))
                            ' Home and away games are computed as won plus lost and inserted as
                            ' literals. For example, 9 home wins and 4 home losses give 13 home
                            ' games.
                            Valores = Valores & "," & Trim(CInt(Trim(xmlItem(k).SelectSingleNode("@homeWon").Value)) + CInt(Trim(xmlItem(k).SelectSingleNode("@homeLost").Value)))
                            Valores = Valores & "," & Trim(CInt(Trim(xmlItem(k).SelectSingleNode("@awayWon").Value)) + CInt(Trim(xmlItem(k).SelectSingleNode("@awayLost").Value)))
                            Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@matchesWon").Value))
                            Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@matchesLost").Value))
                            Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@homeWon").Value))
                            Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@homeLost").Value))
                            Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@awayWon").Value))
                            Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@awayLost").Value))
                            Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@pointsScored").Value))
                            Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@pointsConceded").Value))

                            Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@homePointsScored").Value))
                            Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@homePointsConceded").Value))
                            Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@awayPointsScored").Value))
                            Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@awayPointsConceded").Value))

                            sqlstmt = "INSERT INTO Clasificacion (" & Campos & ") VALUES (" & Valores & ")"
                            insertcmd = New Odbc.OdbcCommand(sqlstmt, odbcMySQL)
                            AsignarParametros(insertcmd, Parametros)
                            Try
                                ' A failed insert is only logged, and the next ranking is still
                                ' written.
                                insertReg = insertcmd.ExecuteNonQuery()
                            Catch ex As Exception
                                WriteLog("CargarNodosDivisionBasket, command= " & sqlstmt & " Err: " & ex.ToString)
                            End Try
                            insertcmd = Nothing
                        Next
                    Next
                Else
                    'nada
                End If

            Next

            xmlItem = Nothing

        Catch ex As Exception
            WriteLog("CargarNodosDivisionBasket,  Err: " & ex.ToString)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' The 24 column names for basketball rows. After the six key columns and Grupo come the rank,
    ''' points, games played, and wins, losses, points for and points against, each in total, home
    ''' and away form. CargarNodosDivisionBasket adds its values in this same order.
    ''' </summary>
    Public Function GetCamposClfBasket() As String
        Dim Campos As String

        Campos = "idDeporte"

        Campos = Campos & ",Temporada"
        Campos = Campos & ",idCompe"
        Campos = Campos & ",idEquipo"
        Campos = Campos & ",codFase"
        Campos = Campos & ",Jornada"
        Campos = Campos & ",Grupo"
        Campos = Campos & ",Puesto"
        Campos = Campos & ",NPuntos"
        Campos = Campos & ",NPartidosJugados"
        Campos = Campos & ",NPartidosJugadosCasa"
        Campos = Campos & ",NPartidosJugadosFuera"
        Campos = Campos & ",NPartidosGanados"
        Campos = Campos & ",NPartidosPerdidos"
        Campos = Campos & ",NPartidosGanadosCasa"
        Campos = Campos & ",NPartidosPerdidosCasa"
        Campos = Campos & ",NPartidosGanadosFuera"
        Campos = Campos & ",NPartidosPerdidosFuera"
        Campos = Campos & ",NGolesAFavor"
        Campos = Campos & ",NGolesEnContra"
        Campos = Campos & ",NGolesAFavorCasa"
        Campos = Campos & ",NGolesEnContraCasa"
        Campos = Campos & ",NGolesAFavorFuera"
        Campos = Campos & ",NGolesEnContraFuera"

        GetCamposClfBasket = Campos

    End Function


#End Region
    '******************************************************************************************************

#Region "FOOTBALL"

    ''' <summary>
    ''' One download per Geca_Gsm row for idCompeGsm 99999, each asking the feed for that stage
    ''' only and for the total table. With no rows, nothing is downloaded or saved.
    ''' </summary>
    Public Sub CargarClasificacionSDAPI_Football(ByVal sport As String, ByVal idCompeSDAPI As String, ByVal idCompe As Integer, ByVal codFase As Integer)

        Dim Err As Boolean
        Dim RespuestaJornada As Boolean = False

        Dim adapter As Odbc.OdbcDataAdapter
        Dim DtRead As DataTable
        Dim Selectstmt As String

        Dim file As String
        Dim dir As String

        Dim JSonFile As String

        Try

            Dim anyo As String = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
            Dim mes As String = String.Format("{0:00}", My.Computer.Clock.LocalTime.Month)
            Dim dia As String = String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
            Dim sHora = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour)
            Dim sMinuto = String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute)
            Dim sSegundo = String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

            Dim sEpoch = anyo + mes + dia
            sEpoch = sEpoch + "-" & sHora & sMinuto & sSegundo

            dir = (Mdl_Globales.DiscoLocal & "\Drasara\perform")
            If Not My.Computer.FileSystem.DirectoryExists(RutaLocal(dir)) Then My.Computer.FileSystem.CreateDirectory(RutaLocal(dir))

            ' The run stamp is fixed here, once. Inside the loop every stage saves under the same
            ' name built there, without the competition name.
            file = dir & "\file_clf_" & strSDAPIClf.nbCompe & "_" & sEpoch & ".xml"
            file = Replace(file, " ", "_")

            'obtengo el estagesdapi
            Selectstmt = " SELECT stageSDAPI, nbSeasonGsm as Grupo " &
                             "FROM Geca_Gsm " &
                             "WHERE idCompegsm= 99999 AND idCompe = " & Trim(idCompe) &
                             " AND codFase = " & Trim(codFase)

            ' Only rows with idCompeGsm 99999 are read for this loader. The Basket loader reads
            ' every Geca_Gsm row of the phase.
            DtRead = New DataTable
            Try
                adapter = New System.Data.Odbc.OdbcDataAdapter(Selectstmt, odbcMySQL)
                adapter.Fill(DtRead)
                adapter.Dispose()
            Catch ex As Exception
                WriteLog(" CargarClasificacionSDAPI_Football, sqltmp = " & Selectstmt & ". Err: " & ex.ToString)
                ' A failed query ends the method before any download.
                Exit Sub
            End Try

            Dim j As Integer
            For j = 0 To DtRead.Rows.Count - 1
                Dim strSDAPI_URL_CLF As String = Mdl_Globales.strSDAPI.SDAPI_URL_CLF

                strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "USUARIO", Mdl_Globales.strSDAPI.SDAPI_User)
                strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "SDAPI_IDCOMPETICION", idCompeSDAPI)
                strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "SPORT", sport)
                ' Each request is narrowed to one stage with "&stg=" plus the trimmed stage id
                ' from the row, and to the total table with "&type=total".
                strSDAPI_URL_CLF = strSDAPI_URL_CLF & "&stg=" & Trim(CStr(DtRead.Rows(j).Item("stageSDAPI")))
                strSDAPI_URL_CLF = strSDAPI_URL_CLF & "&type=total"

                Try

                    file = dir & "\file_clf_" & sEpoch & ".xml"

                    XmlFileEv = New Xml.XmlDocument()
                    XmlFileEv.Load(RutaLocal(strSDAPI_URL_CLF))
                    XmlFileEv.Save(RutaLocal(file))


                    ' Checks that the stage-filtered feed still holds at least one stage before
                    ' the teams are looked up.
                    XmlEvents = XmlFileEv.SelectNodes("teamStandings/stages/stage")

                    If XmlEvents.Count <> 0 Then
                        ' The team table is rebuilt from each stage's feed, so dtEquipos always
                        ' matches the document being written.
                        If LoadAllTeamsGarbetoId(XmlFileEv, Mdl_Globales.strSDAPIClf.idDeporte) = True Then
                            Dim Campos As String = GetCamposClfFootball()
                            CargarNodosDivisionFootball(strSDAPIClf.idCompe, strSDAPIClf.codFase, strSDAPIClf.Jornada, CStr(DtRead.Rows(j).Item("stageSDAPI")), CStr(DtRead.Rows(j).Item("Grupo")), XmlFileEv)
                        End If
                    End If
                    XmlEvents = Nothing
                    ' Each stage's file is moved before the next download. A failure anywhere in
                    ' this Try skips only this stage's move and rows, and the loop goes on.
                    MoverArchivoDirectorioProcesadosPerform(sport, Trim(Mdl_Globales.strSDAPIClf.compeSDAPI), "Clasificacion", file)

                Catch ex As Exception
                    Err = True
                    WriteLog("CargarClasificacionSDAPI_Football, Err: " & ex.ToString)

                End Try

                XmlFileEv = Nothing

            Next

            DtRead = Nothing

        Catch ex As Exception
            WriteLog("CargarClasificacionSDAPI_Football, Err: " & ex.ToString)
            Exit Sub
        End Try


    End Sub

    ''' <summary>
    ''' The 15 column names shared by football and futsal rows: the six key columns, Grupo, rank,
    ''' points, games played, won, lost, drawn, goals for and goals against.
    ''' CargarNodosDivisionFootball adds its values in this order.
    ''' </summary>
    Public Function GetCamposClfFootball() As String
        Dim Campos As String

        Campos = "idDeporte"

        Campos = Campos & ",Temporada"
        Campos = Campos & ",idCompe"
        Campos = Campos & ",idEquipo"
        Campos = Campos & ",codFase"
        Campos = Campos & ",Jornada"
        Campos = Campos & ",Grupo"
        Campos = Campos & ",Puesto"
        Campos = Campos & ",NPuntos"
        Campos = Campos & ",NPartidosJugados"
        Campos = Campos & ",NPartidosGanados"
        Campos = Campos & ",NPartidosPerdidos"
        Campos = Campos & ",NPartidosEmpatados"
        Campos = Campos & ",NGolesAFavor"
        Campos = Campos & ",NGolesEnContra"

        GetCamposClfFootball = Campos

    End Function

    ''' <summary>
    ''' Writes the rows of the matching stage, like the basketball method, but only for divisions
    ''' whose type attribute is exactly "total", with the 15 football columns. The Futsal loader
    ''' uses it too, so both sports follow this rule.
    ''' </summary>
    Public Sub CargarNodosDivisionFootball(ByVal idCompe As Integer, ByVal CodFase As Integer, ByVal Jornada As Integer, ByVal stage As String, ByVal Grupo As String, ByVal XmlNodos As Xml.XmlDocument)
        Dim Campos As String
        Dim Valores As String

        xmlPar = XmlNodos.SelectNodes("teamStandings/stages/stage")

        Dim insertcmd As Odbc.OdbcCommand
        Dim insertReg As Integer

        Dim idEquipoSDAPI As String
        Dim idEquipo As Integer

        Dim Points As String
        Dim GrupoSDAPI As String
        Dim PuestoC As String
        Dim sqlstmt As String
        szMensaje = ""

        Dim tipoFootball As String
        Dim i, j As Short


        Try

            For i = 0 To (xmlPar.Count - 1)

                ' A stage without an id throws, and the outer catch ends the scan of the remaining
                ' stages.
                GrupoSDAPI = xmlPar(i).SelectSingleNode("@id").Value

                If GrupoSDAPI = stage Then
                    xmlDiv = xmlPar(i).SelectNodes("divisions/division")

                    For j = 0 To (xmlDiv.Count - 1)

                        Try

                            ' A missing title gives an empty label through the catch. Then, as in
                            ' basketball, the word GROUP is removed and a non-empty Geca_Gsm group
                            ' wins.
                            PuestoC = xmlDiv(j).SelectSingleNode("@title").Value

                        Catch ex As Exception
                            PuestoC = ""

                        End Try
                        PuestoC = UCase(PuestoC)
                        PuestoC = Trim(Replace(PuestoC, "GROUP", ""))


                        If Grupo <> "" Then
                            PuestoC = Grupo
                        End If

                        Try

                            ' A division without a type attribute falls back to "" and is skipped
                            ' by the test below.
                            tipoFootball = xmlDiv(j).SelectSingleNode("@type").Value

                        Catch ex As Exception
                            tipoFootball = ""

                        End Try

                        ' The test is an exact match on lowercase "total", so other ranking types,
                        ' such as home or away tables, are never written.
                        If tipoFootball = "total" Then
                            xmlItem = xmlDiv(j).SelectNodes("ranking")

                            Campos = GetCamposClfFootball()


                            Dim k As Short
                            For k = 0 To (xmlItem.Count - 1)
                                Dim NbLocal As String = ""
                                Dim GrupoLocal As String = ""
                                Dim PuestoCLocal As String = ""
                                Dim PuestoLocal As String = "0"
                                Dim idLoc As Integer

                                ' An unknown team is still written, with idEquipo -1, because only
                                ' the returned id is used.
                                idLoc = GetGarbetoTeamId(Trim(xmlItem(k).SelectSingleNode("@contestantId").Value), PuestoCLocal, NbLocal, PuestoLocal)

                                Valores = Trim(strSDAPIClf.idDeporte)
                                Valores = Valores & "," & Trim(strSDAPIClf.Temporada)
                                Valores = Valores & "," & Trim(strSDAPIClf.idCompe)
                                Valores = Valores & "," & Trim(idLoc)
                                Valores = Valores & "," & Trim(strSDAPIClf.codFase)
                                Valores = Valores & "," & Trim(strSDAPIClf.Jornada)
                                Valores = Valores & ",'" & TextoSql(PuestoC) & "'"
                                Dim Parametros As New System.Collections.Generic.List(Of String)
                                ' The eight feed values from rank to goalsAgainst are parameters
                                ' added in GetCamposClfFootball order.
                                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@rank").Value))

                                Points = Trim(xmlItem(k).SelectSingleNode("@points").Value)

                                Valores = Valores & "," & ParamSql(Parametros, Points)
                                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@matchesPlayed").Value))

                                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@matchesWon").Value))
                                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@matchesLost").Value))
                                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@matchesDrawn").Value))

                                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@goalsFor").Value))
                                Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(k).SelectSingleNode("@goalsAgainst").Value))

                                sqlstmt = "INSERT INTO Clasificacion (" & Campos & ") VALUES (" & Valores & ")"
                                insertcmd = New Odbc.OdbcCommand(sqlstmt, odbcMySQL)
                                AsignarParametros(insertcmd, Parametros)
                                Try
                                    ' An insert failure is logged and skipped, so the remaining
                                    ' rankings of the division are still written.
                                    insertReg = insertcmd.ExecuteNonQuery()
                                Catch ex As Exception
                                    WriteLog("CargarNodosDivisionFootball, command= " & sqlstmt & " Err: " & ex.ToString)
                                End Try
                                insertcmd = Nothing
                            Next

                        End If


                    Next

                Else
                    'nada
                End If

            Next

            xmlItem = Nothing

        Catch ex As Exception
            WriteLog("CargarNodosDivisionFootball,Err: " & ex.ToString)
            Exit Sub

        End Try

    End Sub

#End Region
    '******************************************************************************************************

#Region "FUTSAL"

    ''' <summary>
    ''' The URL carries no stage or type filter, so each Geca_Gsm row downloads the full feed
    ''' again and picks its own stage out of it.
    ''' </summary>
    Public Sub CargarClasificacionSDAPI_Futsal(ByVal sport As String, ByVal idCompeSDAPI As String, ByVal idCompe As Integer, ByVal codFase As Integer)

        Dim Err As Boolean
        Dim RespuestaJornada As Boolean = False

        Dim adapter As Odbc.OdbcDataAdapter
        Dim DtRead As DataTable
        Dim Selectstmt As String

        Dim file As String
        Dim dir As String

        Dim JSonFile As String

        Try

            Dim anyo As String = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
            Dim mes As String = String.Format("{0:00}", My.Computer.Clock.LocalTime.Month)
            Dim dia As String = String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
            Dim sHora = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour)
            Dim sMinuto = String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute)
            Dim sSegundo = String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

            Dim sEpoch = anyo + mes + dia
            sEpoch = sEpoch + "-" & sHora & sMinuto & sSegundo

            dir = (Mdl_Globales.DiscoLocal & "\Drasara\perform")
            If Not My.Computer.FileSystem.DirectoryExists(RutaLocal(dir)) Then My.Computer.FileSystem.CreateDirectory(RutaLocal(dir))


            'obtengo el estagesdapi
            Selectstmt = " SELECT stageSDAPI, nbSeasonGsm as Grupo " &
                             "FROM Geca_Gsm " &
                             "WHERE idCompegsm= 99999 AND idCompe = " & Trim(idCompe) &
                             " AND codFase = " & Trim(codFase)

            DtRead = New DataTable
            Try
                adapter = New System.Data.Odbc.OdbcDataAdapter(Selectstmt, odbcMySQL)
                adapter.Fill(DtRead)
                adapter.Dispose()
            Catch ex As Exception
                WriteLog("CargarClasificacionSDAPI_Futsal, sqltmp = " & Selectstmt & ". Err: " & ex.ToString)
                Exit Sub
            End Try

            Dim j As Integer
            For j = 0 To DtRead.Rows.Count - 1

                ' This name is replaced inside the Try by the "Futsal_" name, which is the one
                ' saved and moved. With one stamp per run, every Geca_Gsm row saves under the same
                ' name.
                file = dir & "\file_clf_" & strSDAPIClf.nbCompe & "_" & sEpoch & ".xml"
                file = Replace(file, " ", "_")

                Dim strSDAPI_URL_CLF As String = Mdl_Globales.strSDAPI.SDAPI_URL_CLF

                strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "USUARIO", Mdl_Globales.strSDAPI.SDAPI_User)
                strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "SDAPI_IDCOMPETICION", idCompeSDAPI)
                strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "SPORT", sport)

                Try

                    file = dir & "\Futsal_file_clf_" & strSDAPIClf.nbCompe & "_" & sEpoch & ".xml"
                    file = Replace(file, " ", "_")

                    XmlFileEv = New Xml.XmlDocument()
                    ' The same URL is downloaded again for each Geca_Gsm row.
                    XmlFileEv.Load(RutaLocal(strSDAPI_URL_CLF))
                    XmlFileEv.Save(RutaLocal(file))

                    XmlEvents = XmlFileEv.SelectNodes("teamStandings/stages/stage")
                    If XmlEvents.Count <> 0 Then

                        ' GetAllTeams reads contestantId for the futsal codes, the attribute
                        ' CargarNodosDivisionFootball also reads.
                        If LoadAllTeamsGarbetoId(XmlFileEv, Mdl_Globales.strSDAPIClf.idDeporte) = True Then
                            ' Rows go through the football writer, so only "total" divisions are
                            ' written, with the football columns.
                            CargarNodosDivisionFootball(strSDAPIClf.idCompe, strSDAPIClf.codFase, strSDAPIClf.Jornada, CStr(DtRead.Rows(j).Item("stageSDAPI")), CStr(DtRead.Rows(j).Item("Grupo")), XmlFileEv)
                        End If
                    End If
                    XmlEvents = Nothing
                    ' The file is moved after each row's stage has been written.
                    MoverArchivoDirectorioProcesadosPerform(sport, Trim(Mdl_Globales.strSDAPIClf.compeSDAPI), "Clasificacion", file)

                Catch ex As Exception
                    Err = True
                    WriteLog("CargarClasificacionSDAPI_Futsal, Err: " & ex.ToString)

                End Try

                XmlFileEv = Nothing


            Next

            DtRead = Nothing

        Catch ex As Exception
            WriteLog("CargarClasificacionSDAPI_Futsal, Err: " & ex.ToString)
            Exit Sub
        End Try


    End Sub

#End Region
    '******************************************************************************************************

#Region "HANDBALL"


    ''' <summary>
    ''' Handball feeds use standings/rounds/round. The feed is downloaded once and every
    ''' Geca_Gsm row for the phase is written from it.
    ''' </summary>
    Public Sub CargarClasificacionSDAPI_Handball(ByVal sport As String, ByVal idCompeSDAPI As String, ByVal idCompe As Integer, ByVal codFase As Integer)

        Dim Err As Boolean
        Dim RespuestaJornada As Boolean = False

        Dim adapter As Odbc.OdbcDataAdapter
        Dim DtRead As DataTable
        Dim Selectstmt As String

        Dim file As String
        Dim dir As String

        Dim JSonFile As String

        Dim file_clf As String

        Try

            Dim anyo As String = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
            Dim mes As String = String.Format("{0:00}", My.Computer.Clock.LocalTime.Month)
            Dim dia As String = String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
            Dim sHora = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour)
            Dim sMinuto = String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute)
            Dim sSegundo = String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)


            Dim sEpoch = anyo + mes + dia
            sEpoch = sEpoch + "-" & sHora & sMinuto & sSegundo

            dir = (Mdl_Globales.DiscoLocal & "\Drasara\perform")
            If Not My.Computer.FileSystem.DirectoryExists(RutaLocal(dir)) Then My.Computer.FileSystem.CreateDirectory(RutaLocal(dir))

            ' The name gets the handball prefix and the run stamp. Spaces are replaced so the
            ' competition name leaves none in the path.
            file_clf = dir & "\handball_file_clf_" & strSDAPIClf.nbCompe & "_" & sEpoch & ".xml"
            file_clf = Replace(file_clf, " ", "_")

            Dim strSDAPI_URL_CLF As String = Mdl_Globales.strSDAPI.SDAPI_URL_CLF

            strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "USUARIO", Mdl_Globales.strSDAPI.SDAPI_User)
            strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "SDAPI_IDCOMPETICION", idCompeSDAPI)
            strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "SPORT", sport)

            Try

                XmlFileEv = New Xml.XmlDocument()
                XmlFileEv.Load(RutaLocal(strSDAPI_URL_CLF))
                XmlFileEv.Save(RutaLocal(file_clf))

                ' Handball, volleyball and rugby feeds are read under standings/rounds/round, not
                ' teamStandings/stages/stage.
                XmlEvents = XmlFileEv.SelectNodes("standings/rounds/round")
                If XmlEvents.Count <> 0 Then

                    ' The team table is loaded once from the whole feed. The handball codes use
                    ' contestantId, the attribute GetHandballRankingsType looks up.
                    If LoadAllTeamsGarbetoId(XmlFileEv, Mdl_Globales.strSDAPIClf.idDeporte) = True Then

                        'obtengo el estagesdapi
                        Selectstmt = " SELECT stageSDAPI, nbSeasonGsm as Grupo, nbCompeGsm as GrupoSDAPI " &
                                     "FROM Geca_Gsm " &
                                     "WHERE idCompeGsm=99999 AND idCompe = " & Trim(idCompe) &
                                     " AND codFase = " & Trim(codFase)
                        DtRead = New DataTable
                        Try
                            adapter = New System.Data.Odbc.OdbcDataAdapter(Selectstmt, odbcMySQL)
                            adapter.Fill(DtRead)
                            adapter.Dispose()
                        Catch ex As Exception
                            WriteLog("CargarClasificacionSDAPI_Volleyball, sqltmp = " & Selectstmt & ". Err: " & ex.ToString)
                            Exit Sub
                        End Try

                        Dim j As Integer
                        For j = 0 To DtRead.Rows.Count - 1
                            ' Each row passes the round id, an optional label to store, and an
                            ' optional feed group name that selects one group inside the round.
                            CargarNodosRondaHandball(strSDAPIClf.idCompe, strSDAPIClf.codFase, strSDAPIClf.Jornada, CStr(DtRead.Rows(j).Item("stageSDAPI")), CStr(DtRead.Rows(j).Item("Grupo")), CStr(DtRead.Rows(j).Item("GrupoSDAPI")), XmlFileEv)
                        Next


                        DtRead = Nothing

                    End If
                End If
                XmlEvents = Nothing

                ' Moved once, after every Geca_Gsm row has been written. A query failure above
                ' exits before this line.
                MoverArchivoDirectorioProcesadosPerform(sport, Trim(Mdl_Globales.strSDAPIClf.compeSDAPI), "Clasificacion", file_clf)

            Catch ex As Exception
                Err = True
                WriteLog("Error, CargarClasificacionSDAPI_handball, Err: " & ex.ToString)

            End Try

            XmlFileEv = Nothing


        Catch ex As Exception
            WriteLog("Error, CargarClasificacionSDAPI_handball, Err: " & ex.ToString)
            Exit Sub
        End Try


    End Sub

    ''' <summary>
    ''' The same 15 columns as football. Handball's goalsPro and goalsAgainst are stored in
    ''' NGolesAFavor and NGolesEnContra.
    ''' </summary>
    Public Function GetCamposClfHandball() As String
        Dim Campos As String

        Campos = "idDeporte"

        Campos = Campos & ",Temporada"
        Campos = Campos & ",idCompe"
        Campos = Campos & ",idEquipo"
        Campos = Campos & ",codFase"
        Campos = Campos & ",Jornada"
        Campos = Campos & ",Grupo"
        Campos = Campos & ",Puesto"
        Campos = Campos & ",NPuntos"
        Campos = Campos & ",NPartidosJugados"
        Campos = Campos & ",NPartidosGanados"
        Campos = Campos & ",NPartidosPerdidos"
        Campos = Campos & ",NPartidosEmpatados"
        Campos = Campos & ",NGolesAFavor"
        Campos = Campos & ",NGolesEnContra"

        GetCamposClfHandball = Campos

    End Function

    ''' <summary>
    ''' Finds the round whose id equals the round argument, then writes the first rankingsType whose
    ''' type is TOTAL. Without Grupo it takes the round-level block and stores an empty label. With
    ''' Grupo but no GrupoSDAPI it takes the round-level block and stores Grupo. With both, it looks
    ''' for the group whose name matches GrupoSDAPI, ignoring case, and stores Grupo.
    ''' </summary>
    Public Sub CargarNodosRondaHandball(ByVal idCompe As Integer, ByVal CodFase As Integer, ByVal Jornada As Integer, ByVal round As String, ByVal Grupo As String, ByVal GrupoSDAPI As String, ByVal XmlNodos As Xml.XmlDocument)

        xmlPar = XmlNodos.SelectNodes("standings/rounds/round")

        Dim GrupoTmp As String

        Dim idGrupo As String
        Dim idxmlTeam As String

        Dim i, j As Short

        Try

            szMensaje = ""

            For i = 0 To (xmlPar.Count - 1)

                ' A round without an id throws, and the outer catch ends the scan of the remaining
                ' rounds.
                idGrupo = xmlPar(i).SelectSingleNode("@id").Value

                If idGrupo = round Then


                    If Grupo = "" Then

                        xmlDiv = xmlPar(i).SelectNodes("rankingsType")

                        GrupoTmp = ""
                        For j = 0 To (xmlDiv.Count - 1)
                            ' UCase makes "total" and "Total" both match. A rankingsType without a
                            ' type attribute throws and ends the whole scan through the outer
                            ' catch.
                            If UCase(xmlDiv(j).SelectSingleNode("@type").Value) = "TOTAL" Then
                                ' Exit For keeps only the first TOTAL block, so a round with two
                                ' of them writes each team once.
                                GetHandballRankingsType(xmlDiv(j), GrupoTmp)
                                Exit For

                            End If

                        Next

                    Else

                        If GrupoSDAPI = "" Then

                            GrupoTmp = Grupo
                            xmlDiv = xmlPar(i).SelectNodes("rankingsType")

                            For j = 0 To (xmlDiv.Count - 1)
                                If UCase(xmlDiv(j).SelectSingleNode("@type").Value) = "TOTAL" Then
                                    GetHandballRankingsType(xmlDiv(j), GrupoTmp)
                                    Exit For

                                End If

                            Next
                        Else

                            xmlTeam = xmlPar(i).SelectNodes("groups/group")

                            For j = 0 To (xmlTeam.Count - 1)
                                idxmlTeam = xmlTeam(j).SelectSingleNode("@name").Value
                                ' A feed group "Group A" matches a GrupoSDAPI of "group a". The
                                ' stored label is still Grupo, not the feed name.
                                If UCase(idxmlTeam) = UCase(GrupoSDAPI) Then

                                    xmlDiv = xmlTeam(j).SelectNodes("rankingsType")
                                    GrupoTmp = Grupo
                                    Dim k As Short
                                    For k = 0 To (xmlDiv.Count - 1)
                                        If UCase(xmlDiv(k).SelectSingleNode("@type").Value) = "TOTAL" Then
                                            GetHandballRankingsType(xmlDiv(k), GrupoTmp)
                                            Exit For

                                        End If

                                    Next
                                    ' Only the first group with a matching name is written.
                                    Exit For
                                End If

                            Next

                        End If
                    End If

                End If

            Next

            xmlItem = Nothing

        Catch ex As Exception
            WriteLog("CargarNodosRondaHandball, ERR = " & ex.ToString)
            Exit Sub

        End Try


    End Sub

    ''' <summary>
    ''' Inserts one 15-column row per ranking under the given rankingsType node, storing Grupo as
    ''' the row label. Each ranking has its own Try, so a missing attribute or lookup failure skips
    ''' only that team.
    ''' </summary>
    Public Sub GetHandballRankingsType(ByVal XmlNodo As Xml.XmlNode, ByVal Grupo As String)

        Dim Campos As String
        Dim Valores As String
        Dim idEquipoSDAPI As String
        Dim idEquipo As Integer

        Dim insertcmd As Odbc.OdbcCommand
        Dim insertReg As Integer
        Dim sqlstmt As String

        Dim i As Integer

        Try

            xmlItem = XmlNodo.SelectNodes("ranking")
            Campos = GetCamposClfHandball()

            For i = 0 To xmlItem.Count - 1

                Dim NbLocal As String = ""
                Dim GrupoLocal As String = ""
                Dim PuestoCLocal As String = ""

                Try

                    ' The feed id is passed without Trim. An unknown team gives -1, and its row is
                    ' still inserted.
                    idEquipo = GetGarbetoTeamId(xmlItem(i).SelectSingleNode("@contestantId").Value, GrupoLocal, NbLocal, PuestoCLocal)

                    Valores = Trim(strSDAPIClf.idDeporte)
                    Valores = Valores & "," & Trim(strSDAPIClf.Temporada)
                    Valores = Valores & "," & Trim(strSDAPIClf.idCompe)
                    Valores = Valores & "," & Trim(idEquipo)
                    Valores = Valores & "," & Trim(strSDAPIClf.codFase)
                    Valores = Valores & "," & Trim(strSDAPIClf.Jornada)
                    Valores = Valores & ",'" & TextoSql(Grupo) & "'"
                    Dim Parametros As New System.Collections.Generic.List(Of String)
                    ' The eight feed values from rank to goalsAgainst are bound in
                    ' GetCamposClfHandball order.
                    Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(i).SelectSingleNode("@rank").Value))

                    Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(i).SelectSingleNode("@points").Value))
                    Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(i).SelectSingleNode("@matchesPlayed").Value))

                    Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(i).SelectSingleNode("@matchesWon").Value))
                    Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(i).SelectSingleNode("@matchesLost").Value))
                    Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(i).SelectSingleNode("@matchesDrawn").Value))

                    ' The handball feed gives goals for as goalsPro, stored in NGolesAFavor.
                    Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(i).SelectSingleNode("@goalsPro").Value))
                    Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(i).SelectSingleNode("@goalsAgainst").Value))


                    sqlstmt = "INSERT INTO Clasificacion (" & Campos & ") VALUES (" & Valores & ")"
                    insertcmd = New Odbc.OdbcCommand(sqlstmt, odbcMySQL)
                    AsignarParametros(insertcmd, Parametros)
                    Try
                        insertReg = insertcmd.ExecuteNonQuery()
                    Catch ex As Exception
                        WriteLog("GetHandballRankingsType, command= " & sqlstmt & " Err: " & ex.ToString)
                    End Try
                    insertcmd = Nothing

                Catch ex As Exception

                    ' This catch skips only the current team. The next ranking is still tried.
                    WriteLog("GetHandballRankingsType, Err= " & ex.ToString)

                End Try
            Next

        Catch ex As Exception
            WriteLog("GetHandballRankingsType, Err= " & ex.ToString)

        End Try

    End Sub

#End Region
    '******************************************************************************************************

#Region "Volleyball"

    ''' <summary>
    ''' Downloads the total table ("type=total") once, reads it under standings/rounds/round and
    ''' writes every Geca_Gsm row of the phase through CargarNodosRondaVolleyball. Rows use the 14
    ''' volleyball columns, with sets won and lost in the goal columns. With no feed round, no team
    ''' match or no Geca_Gsm row, the file is saved and moved but nothing is written.
    ''' </summary>
    Public Sub CargarClasificacionSDAPI_Volleyball(ByVal sport As String, ByVal idCompeSDAPI As String, ByVal idCompe As Integer, ByVal codFase As Integer)

        Dim Err As Boolean
        Dim RespuestaJornada As Boolean = False

        Dim adapter As Odbc.OdbcDataAdapter
        Dim DtRead As DataTable
        Dim Selectstmt As String

        Dim file As String
        Dim dir As String

        Dim JSonFile As String

        Dim file_clf As String

        Try

            Dim anyo As String = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
            Dim mes As String = String.Format("{0:00}", My.Computer.Clock.LocalTime.Month)
            Dim dia As String = String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
            Dim sHora = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour)
            Dim sMinuto = String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute)
            Dim sSegundo = String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

            Dim sEpoch = anyo + mes + dia
            sEpoch = sEpoch + "-" & sHora & sMinuto & sSegundo

            dir = (Mdl_Globales.DiscoLocal & "\Drasara\perform")
            If Not My.Computer.FileSystem.DirectoryExists(RutaLocal(dir)) Then My.Computer.FileSystem.CreateDirectory(RutaLocal(dir))

            Dim strSDAPI_URL_CLF As String = Mdl_Globales.strSDAPI.SDAPI_URL_CLF

            strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "USUARIO", Mdl_Globales.strSDAPI.SDAPI_User)
            strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "SDAPI_IDCOMPETICION", idCompeSDAPI)
            strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "SPORT", sport)
            strSDAPI_URL_CLF = strSDAPI_URL_CLF & "&type=total"

            Try

                ' Unlike the other loaders, the file name carries the numeric idCompe, not the
                ' competition name.
                file_clf = dir & "\Volley_file_clf_" & strSDAPIClf.idCompe & "_" & sEpoch & ".xml"
                file_clf = Replace(file_clf, " ", "_")


                XmlFileEv = New Xml.XmlDocument()
                XmlFileEv.Load(RutaLocal(strSDAPI_URL_CLF))
                XmlFileEv.Save(RutaLocal(file_clf))

                XmlEvents = XmlFileEv.SelectNodes("standings/rounds/round")

                If XmlEvents.Count <> 0 Then

                    ' For sport codes 5 and 105, GetAllTeams collects teamId, the same attribute
                    ' GetVolleyRankingsType looks up, so the ids in dtEquipos and in the rows
                    ' agree.
                    If LoadAllTeamsGarbetoId(XmlFileEv, Mdl_Globales.strSDAPIClf.idDeporte) = True Then
                        'obtengo el estagesdapi
                        Selectstmt = " SELECT stageSDAPI, nbSeasonGsm as Grupo, nbCompeGsm as GrupoSDAPI " &
                                     "FROM Geca_Gsm " &
                                     "WHERE idCompeGsm=99999 AND idCompe = " & Trim(idCompe) &
                                     " AND codFase = " & Trim(codFase)
                        DtRead = New DataTable
                        Try
                            adapter = New System.Data.Odbc.OdbcDataAdapter(Selectstmt, odbcMySQL)
                            adapter.Fill(DtRead)
                            adapter.Dispose()
                        Catch ex As Exception
                            WriteLog("CargarClasificacionSDAPI_Volleyball, sqltmp = " & Selectstmt & ". Err: " & ex.ToString)
                            Exit Sub
                        End Try

                        Dim j As Integer
                        For j = 0 To DtRead.Rows.Count - 1

                            ' Each row passes its round id, label and optional feed group name. A
                            ' NULL column fails CStr, the outer handler of this Try logs it, and
                            ' the file is not moved.
                            CargarNodosRondaVolleyball(strSDAPIClf.idCompe, strSDAPIClf.codFase, strSDAPIClf.Jornada, CStr(DtRead.Rows(j).Item("stageSDAPI")), CStr(DtRead.Rows(j).Item("Grupo")), CStr(DtRead.Rows(j).Item("GrupoSDAPI")), XmlFileEv)

                        Next

                        DtRead = Nothing

                    End If
                End If
                XmlEvents = Nothing

                MoverArchivoDirectorioProcesadosPerform(sport, Trim(Mdl_Globales.strSDAPIClf.compeSDAPI), "Clasificacion", file_clf)

            Catch ex As Exception
                Err = True
                WriteLog("CargarClasificacionSDAPI_Volleyball, Err: " & ex.ToString)

            End Try


            XmlFileEv = Nothing


        Catch ex As Exception
            WriteLog("CargarClasificacionSDAPI_Volleyball, Err: " & ex.ToString)
            Exit Sub
        End Try


    End Sub

    ''' <summary>
    ''' 14 columns: the football set without NPartidosEmpatados. GetVolleyRankingsType stores
    ''' setsPro and setsAgainst in NGolesAFavor and NGolesEnContra, in this order.
    ''' </summary>
    Public Function GetCamposClfVolleyball() As String
        Dim Campos As String

        Campos = "idDeporte"

        Campos = Campos & ",Temporada"
        Campos = Campos & ",idCompe"
        Campos = Campos & ",idEquipo"
        Campos = Campos & ",codFase"
        Campos = Campos & ",Jornada"
        Campos = Campos & ",Grupo"
        Campos = Campos & ",Puesto"
        Campos = Campos & ",NPuntos"
        Campos = Campos & ",NPartidosJugados"
        Campos = Campos & ",NPartidosGanados"
        Campos = Campos & ",NPartidosPerdidos"
        Campos = Campos & ",NGolesAFavor"
        Campos = Campos & ",NGolesEnContra"

        GetCamposClfVolleyball = Campos

    End Function

    ''' <summary>
    ''' Uses the same three-way choice of round, label and group as the handball method. Unlike
    ''' handball, it does not filter on type: every rankingsType block under the chosen round or
    ''' group is passed on, so each block's rankings are inserted.
    ''' </summary>
    Public Sub CargarNodosRondaVolleyball(ByVal idCompe As Integer, ByVal CodFase As Integer, ByVal Jornada As Integer, ByVal round As String, ByVal Grupo As String, ByVal GrupoSDAPI As String, ByVal XmlNodos As Xml.XmlDocument)
        Try

            xmlPar = XmlNodos.SelectNodes("standings/rounds/round")

            Dim idGrupo As String
            Dim i, j As Short

            szMensaje = ""

            For i = 0 To xmlPar.Count - 1

                idGrupo = xmlPar(i).SelectSingleNode("@id").Value

                ' The round id comparison is a plain string test. A Geca_Gsm stageSDAPI with extra
                ' spaces matches no round.
                If idGrupo = round Then
                    Dim GrupoTmp As String
                    If Grupo = "" Then

                        xmlDiv = xmlPar(i).SelectNodes("rankingsType")
                        GrupoTmp = ""
                        GetVolleyRankingsType(xmlDiv, GrupoTmp)

                    Else

                        If GrupoSDAPI = "" Then

                            GrupoTmp = Grupo

                            xmlDiv = xmlPar(i).SelectNodes("rankingsType")
                            GetVolleyRankingsType(xmlDiv, GrupoTmp)

                        Else

                            xmlTeam = xmlPar(i).SelectNodes("groups/group")
                            Dim xmlTemName As String

                            For j = 0 To (xmlTeam.Count - 1)
                                xmlTemName = xmlTeam(j).SelectSingleNode("@name").Value
                                ' The group name is compared in upper case, and Exit For keeps
                                ' only the first matching group.
                                If UCase(xmlTemName) = UCase(GrupoSDAPI) Then

                                    xmlDiv = xmlTeam(j).SelectNodes("rankingsType")
                                    GrupoTmp = Grupo
                                    GetVolleyRankingsType(xmlDiv, GrupoTmp)
                                    Exit For
                                End If

                            Next
                        End If
                    End If

                End If

            Next

            xmlItem = Nothing


        Catch ex As Exception

            WriteLog("CargarNodosRondaVolleyball" & ex.ToString)

            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Inserts one 14-column row for every ranking under each of the given rankingsType nodes. Each
    ''' ranking has its own Try, so a bad one is logged and skipped. It also stores each team's id
    ''' in the shared strParSDAPI.idLoc, so the last team written is left there.
    ''' </summary>
    Public Sub GetVolleyRankingsType(ByVal XmlNodos As Xml.XmlNodeList, ByVal Grupo As String)
        Dim Campos As String
        Dim Valores As String
        Dim idEquipoSDAPI As String
        Dim idEquipo As Integer

        Dim insertcmd As Odbc.OdbcCommand
        Dim insertReg As Integer
        Dim sqlstmt As String

        Dim i, j As Integer

        Dim NbLocal As String
        Dim GrupoLocal As String
        Dim idLoc As String

        Try

            Campos = GetCamposClfVolleyball()

            For i = 0 To XmlNodos.Count - 1
                xmlItem = XmlNodos(i).SelectNodes("ranking")

                For j = 0 To xmlItem.Count - 1
                    NbLocal = ""
                    GrupoLocal = ""
                    idLoc = ""
                    Try
                        ' The volleyball feed names the team by teamId, not contestantId. An
                        ' unknown team gives -1, and the row is still inserted.
                        idEquipo = GetGarbetoTeamId(Trim(xmlItem(j).SelectSingleNode("@teamId").Value), GrupoLocal, NbLocal, idLoc)
                        strParSDAPI.idLoc = idEquipo

                        Valores = Trim(strSDAPIClf.idDeporte)
                        Valores = Valores & "," & Trim(strSDAPIClf.Temporada)
                        Valores = Valores & "," & Trim(strSDAPIClf.idCompe)
                        Valores = Valores & "," & Trim(idEquipo)
                        Valores = Valores & "," & Trim(strSDAPIClf.codFase)
                        Valores = Valores & "," & Trim(strSDAPIClf.Jornada)
                        Valores = Valores & ",'" & TextoSql(Grupo) & "'"
                        Dim Parametros As New System.Collections.Generic.List(Of String)
                        ' The seven feed values from rank to setsAgainst are bound in
                        ' GetCamposClfVolleyball order.
                        Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@rank").Value))

                        Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@points").Value))
                        Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@matchesPlayed").Value))

                        Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@matchesWon").Value))

                        Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@matchesLost").Value))

                        ' Sets won and lost fill the goal columns, since the volleyball column
                        ' list has no set columns.
                        Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@setsPro").Value))
                        Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(j).SelectSingleNode("@setsAgainst").Value))

                        sqlstmt = "INSERT INTO Clasificacion (" & Campos & ") VALUES (" & Valores & ")"
                        insertcmd = New Odbc.OdbcCommand(sqlstmt, odbcMySQL)
                        AsignarParametros(insertcmd, Parametros)
                        Try
                            insertReg = insertcmd.ExecuteNonQuery()
                        Catch ex As Exception
                            WriteLog("GetVolleyRankingsType, command= " & sqlstmt & " Err: " & ex.ToString)
                        End Try
                        insertcmd = Nothing

                    Catch ex As Exception

                        WriteLog("GetVolleyRankingsType, Err= " & ex.ToString)

                    End Try
                Next
            Next
        Catch ex As Exception

            WriteLog("GetVolleyRankingsType, Err= " & ex.ToString)

        End Try

    End Sub

#End Region
    '******************************************************************************************************

#Region "Rugby"

    ''' <summary>
    ''' Same flow as handball: one download, then one write per Geca_Gsm row.
    ''' </summary>
    Public Sub CargarClasificacionSDAPI_Rugby(ByVal sport As String, ByVal idCompeSDAPI As String, ByVal idCompe As Integer, ByVal codFase As Integer)

        Dim Err As Boolean
        Dim RespuestaJornada As Boolean = False

        Dim adapter As Odbc.OdbcDataAdapter
        Dim DtRead As DataTable
        Dim Selectstmt As String

        Dim file As String
        Dim dir As String

        Dim JSonFile As String

        Dim file_clf As String

        Try

            Dim anyo As String = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
            Dim mes As String = String.Format("{0:00}", My.Computer.Clock.LocalTime.Month)
            Dim dia As String = String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
            Dim sHora = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour)
            Dim sMinuto = String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute)
            Dim sSegundo = String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

            Dim sEpoch = anyo + mes + dia
            sEpoch = sEpoch + "-" & sHora & sMinuto & sSegundo

            dir = (Mdl_Globales.DiscoLocal & "\Drasara\perform")
            If Not My.Computer.FileSystem.DirectoryExists(RutaLocal(dir)) Then My.Computer.FileSystem.CreateDirectory(RutaLocal(dir))

            Dim strSDAPI_URL_CLF As String = Mdl_Globales.strSDAPI.SDAPI_URL_CLF

            strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "USUARIO", Mdl_Globales.strSDAPI.SDAPI_User)
            strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "SDAPI_IDCOMPETICION", idCompeSDAPI)
            strSDAPI_URL_CLF = Replace(strSDAPI_URL_CLF, "SPORT", sport)

            Try

                ' The name gets the rugby prefix and the run stamp. Spaces become underscores.
                file_clf = dir & "\rugby_file_clf_" & strSDAPIClf.nbCompe & "_" & sEpoch & ".xml"
                file_clf = Replace(file_clf, " ", "_")

                XmlFileEv = New Xml.XmlDocument()
                XmlFileEv.Load(RutaLocal(strSDAPI_URL_CLF))
                XmlFileEv.Save(RutaLocal(file_clf))

                XmlEvents = XmlFileEv.SelectNodes("standings/rounds/round")
                If XmlEvents.Count <> 0 Then

                    ' The team table is loaded once from the whole feed. Rugby uses contestantId,
                    ' the attribute GetRugbyRankingsType reads.
                    If LoadAllTeamsGarbetoId(XmlFileEv, Mdl_Globales.strSDAPIClf.idDeporte) = True Then

                        'obtengo el estagesdapi
                        Selectstmt = " SELECT stageSDAPI, nbSeasonGsm as Grupo, nbCompeGsm as GrupoSDAPI " &
                                     "FROM Geca_Gsm " &
                                     "WHERE idCompeGsm=99999 AND idCompe = " & Trim(idCompe) &
                                     " AND codFase = " & Trim(codFase)
                        DtRead = New DataTable
                        Try
                            adapter = New System.Data.Odbc.OdbcDataAdapter(Selectstmt, odbcMySQL)
                            adapter.Fill(DtRead)
                            adapter.Dispose()
                        Catch ex As Exception
                            ' Unlike the other loaders, a failing Geca_Gsm query is reported with
                            ' MsgBox. MsgBox waits for the user to close it before the method
                            ' leaves, and the file is not moved.
                            MsgBox("CargarClasificacionSDAPI_rugby, sqltmp = " & Selectstmt & ". Err: " & ex.ToString)
                            Exit Sub
                        End Try

                        Dim j As Integer
                        For j = 0 To DtRead.Rows.Count - 1
                            ' Each Geca_Gsm row gives the round, its label and an optional feed
                            ' group name, the same three-way choice as handball.
                            CargarNodosRondaRugby(strSDAPIClf.idCompe, strSDAPIClf.codFase, strSDAPIClf.Jornada, CStr(DtRead.Rows(j).Item("stageSDAPI")), CStr(DtRead.Rows(j).Item("Grupo")), CStr(DtRead.Rows(j).Item("GrupoSDAPI")), XmlFileEv)
                        Next


                        DtRead = Nothing

                    End If
                End If
                XmlEvents = Nothing
                ' Moved once, after every row has been written.
                MoverArchivoDirectorioProcesadosPerform(sport, Trim(Mdl_Globales.strSDAPIClf.compeSDAPI), "Clasificacion", file_clf)

            Catch ex As Exception
                Err = True
                WriteLog("Error, CargarClasificacionSDAPI_Rugby, Err: " & ex.ToString)

            End Try


            XmlFileEv = Nothing


        Catch ex As Exception
            ' An outer failure jumps straight to the label at the end, so this loader, unlike the
            ' others, logs nothing at this level.
            GoTo salir_hostia

        End Try

salir_hostia:

    End Sub

    ''' <summary>
    ''' The same 15 columns as football. Rugby's pointsFor and pointsAgainst are stored in
    ''' NGolesAFavor and NGolesEnContra.
    ''' </summary>
    Public Function GetCamposClfRugby() As String
        Dim Campos As String

        Campos = "idDeporte"

        Campos = Campos & ",Temporada"
        Campos = Campos & ",idCompe"
        Campos = Campos & ",idEquipo"
        Campos = Campos & ",codFase"
        Campos = Campos & ",Jornada"
        Campos = Campos & ",Grupo"
        Campos = Campos & ",Puesto"
        Campos = Campos & ",NPuntos"
        Campos = Campos & ",NPartidosJugados"
        Campos = Campos & ",NPartidosGanados"
        Campos = Campos & ",NPartidosPerdidos"
        Campos = Campos & ",NPartidosEmpatados"
        Campos = Campos & ",NGolesAFavor"
        Campos = Campos & ",NGolesEnContra"

        GetCamposClfRugby = Campos

    End Function

    ''' <summary>
    ''' Chooses what to write the same way as the handball method. It writes the first TOTAL
    ''' rankingsType of the matching round, or of the group whose name matches GrupoSDAPI ignoring
    ''' case, and stores Grupo, or an empty label when Grupo is empty.
    ''' </summary>
    Public Sub CargarNodosRondaRugby(ByVal idCompe As Integer, ByVal CodFase As Integer, ByVal Jornada As Integer, ByVal round As String, ByVal Grupo As String, ByVal GrupoSDAPI As String, ByVal XmlNodos As Xml.XmlDocument)
        Dim Campos As String
        Dim Valores As String

        Dim i, j As Short
        Dim idGrupo As String
        Dim idxmlTeam As String

        Dim GrupoTmp As String

        Dim Puestoc_sdapi As String

        Try

            xmlPar = XmlNodos.SelectNodes("standings/rounds/round")

            szMensaje = ""

            For i = 0 To (xmlPar.Count - 1)

                idGrupo = xmlPar(i).SelectSingleNode("@id").Value

                If idGrupo = round Then


                    If Grupo = "" Then

                        xmlDiv = xmlPar(i).SelectNodes("rankingsType")

                        GrupoTmp = ""
                        For j = 0 To (xmlDiv.Count - 1)
                            ' A rankingsType without a type attribute throws and ends the whole
                            ' scan through the outer catch.
                            If UCase(xmlDiv(j).SelectSingleNode("@type").Value) = "TOTAL" Then
                                GetRugbyRankingsType(xmlDiv(j), GrupoTmp)
                                Exit For

                            End If

                        Next

                    Else

                        If GrupoSDAPI = "" Then

                            GrupoTmp = Grupo
                            xmlDiv = xmlPar(i).SelectNodes("rankingsType")

                            For j = 0 To (xmlDiv.Count - 1)
                                If UCase(xmlDiv(j).SelectSingleNode("@type").Value) = "TOTAL" Then
                                    GetRugbyRankingsType(xmlDiv(j), GrupoTmp)
                                    Exit For

                                End If

                            Next
                        Else

                            xmlTeam = xmlPar(i).SelectNodes("groups/group")

                            For j = 0 To (xmlTeam.Count - 1)
                                idxmlTeam = xmlTeam(j).SelectSingleNode("@name").Value
                                ' The first group whose upper-cased name equals GrupoSDAPI is
                                ' used. Its stored label is Grupo.
                                If UCase(idxmlTeam) = UCase(GrupoSDAPI) Then

                                    xmlDiv = xmlTeam(j).SelectNodes("rankingsType")
                                    GrupoTmp = Grupo
                                    Dim k As Short
                                    For k = 0 To (xmlDiv.Count - 1)
                                        If UCase(xmlDiv(k).SelectSingleNode("@type").Value) = "TOTAL" Then
                                            GetRugbyRankingsType(xmlDiv(k), GrupoTmp)
                                            Exit For

                                        End If

                                    Next
                                    Exit For
                                End If

                            Next

                        End If
                    End If

                End If

            Next

            xmlItem = Nothing


        Catch ex As Exception
            WriteLog("CargarNodosRondaRugby, ERR= " & ex.ToString)
            Exit Sub
        End Try

    End Sub


    ''' <summary>
    ''' Inserts one 15-column row per ranking under the given TOTAL node. Each ranking has its own
    ''' Try, so a bad one is logged and skipped. Like the volleyball writer, it leaves the last
    ''' team's id in strParSDAPI.idLoc.
    ''' </summary>
    Public Sub GetRugbyRankingsType(ByVal XmlNodo As Xml.XmlNode, ByVal Grupo As String)

        Dim Campos As String
        Dim Valores As String

        Dim i As Integer

        Dim insertcmd As Odbc.OdbcCommand
        Dim insertReg As Integer

        Dim sqlstmt As String
        Dim idEquipo As Integer

        Try

            Campos = GetCamposClfRugby()
            xmlItem = XmlNodo.SelectNodes("ranking")

            For i = 0 To xmlItem.Count - 1

                Dim NbLocal As String = ""
                Dim GrupoLocal As String = ""
                Dim puesto As String = ""

                Try

                    ' The trimmed contestantId is looked up. An unknown team gives -1, and the row
                    ' is still inserted.
                    idEquipo = GetGarbetoTeamId(Trim(xmlItem(i).SelectSingleNode("@contestantId").Value), GrupoLocal, NbLocal, puesto)
                    strParSDAPI.idLoc = idEquipo

                    Valores = Trim(strSDAPIClf.idDeporte)
                    Valores = Valores & "," & Trim(strSDAPIClf.Temporada)
                    Valores = Valores & "," & Trim(strSDAPIClf.idCompe)
                    Valores = Valores & "," & Trim(idEquipo)
                    Valores = Valores & "," & Trim(strSDAPIClf.codFase)
                    Valores = Valores & "," & Trim(strSDAPIClf.Jornada)
                    Valores = Valores & ",'" & TextoSql(Grupo) & "'"
                    Dim Parametros As New System.Collections.Generic.List(Of String)
                    ' The eight feed values from rank to pointsAgainst are bound in
                    ' GetCamposClfRugby order.
                    Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(i).SelectSingleNode("@rank").Value))

                    Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(i).SelectSingleNode("@points").Value))
                    Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(i).SelectSingleNode("@matchesPlayed").Value))

                    Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(i).SelectSingleNode("@matchesWon").Value))
                    Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(i).SelectSingleNode("@matchesLost").Value))
                    Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(i).SelectSingleNode("@matchesDrawn").Value))

                    ' Rugby points scored and conceded fill the goal columns, since the column
                    ' list has no separate points columns.
                    Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(i).SelectSingleNode("@pointsFor").Value))
                    Valores = Valores & "," & ParamSql(Parametros, Trim(xmlItem(i).SelectSingleNode("@pointsAgainst").Value))


                    sqlstmt = "INSERT INTO Clasificacion (" & Campos & ") VALUES (" & Valores & ")"
                    insertcmd = New Odbc.OdbcCommand(sqlstmt, odbcMySQL)
                    AsignarParametros(insertcmd, Parametros)
                    Try
                        ' A failed insert is logged with its SQL text, and the next ranking is
                        ' still tried.
                        insertReg = insertcmd.ExecuteNonQuery()
                    Catch ex As Exception
                        WriteLog(" command= " & sqlstmt & " Err: " & ex.ToString)
                    End Try
                    insertcmd = Nothing

                Catch ex As Exception

                    WriteLog("GetRugbyRankingsType, Err= " & ex.ToString)

                End Try
            Next

        Catch ex As Exception
            WriteLog("GetRugbyRankingsType, Err= " & ex.ToString)

        End Try

    End Sub

#End Region
    '******************************************************************************************************


End Module
