' Imports match calendars and results from a remote sports-data XML feed into the MySQL database
' reached over ODBC. CargarCompeticionesStats reads the competitions configured for the feed,
' groups their phase rows by competition and event type into strSTATS and arrFasesStats, and hands
' each group to CargarCalendarioStats_2. That routine downloads the feed once, or once per day of
' a window, keeps a local copy of each response and passes every document that has events to
' CargarGrupoDePartidosSTATS. The parser maps each event onto strParSDAPI and either matches it to
' the local calendar or updates its result. Module-wide SDAPI_ lists of touched competitions are
' reset per group, filled while parsing, and then drive the PonerJornada routines, notification
' mails and generation of outgoing files.
Imports System.Data.Odbc

Module Mdl_Stats

    ''' <summary>
    ''' Shared by the routines below: each download is loaded into XmlFileEv and its event nodes are
    ''' kept in XmlEvents, which is cleared after every attempt.
    ''' </summary>
    Private XmlFileEv As System.Xml.XmlDocument
    Private XmlEvents As System.Xml.XmlNodeList
    ''' <summary>
    ''' xmlPar holds the events of the document being parsed and xmlItem is reused for each
    ''' per-event sub-list (round, dates, status, teams), so their contents only mean something
    ''' during one call of CargarGrupoDePartidosSTATS.
    ''' </summary>
    Private xmlPar As Xml.XmlNodeList
    Private xmlItem As Xml.XmlNodeList
    Private xmlTeams As Xml.XmlNodeList
    ''' <summary>
    ''' CargarGrupoDePartidosSTATS declares a local xmlTeam, so team parsing there does not touch
    ''' this module field.
    ''' </summary>
    Private xmlTeam As Xml.XmlNodeList
    Private xmlcountry As Xml.XmlNodeList

    '=======================================================================
    'Función: CargarCompeticionesStats
    '=======================================================================
    Sub CargarCompeticionesStats(ByVal iTipoAct As Short, ByVal DiasAntes As Integer, ByVal DiasDespues As Integer)

        Dim Dia As DateTime
        Dim Dia2 As DateTime
        Dim DiaAntes As String
        Dim DiaDespues As String
        Dim SQL As String = ""
        Dim Competicion As DataTable
        Dim I As Integer
        Dim idCompe As Integer
        Dim oCmdws As OdbcDataAdapter
        Dim idGame As Integer

        ' Upper bound of the calendar window, in the year-first text form used against FechaUTC:
        ' with DiasDespues = 0 it is the current GMT time to the minute, otherwise midnight of the
        ' day DiasDespues days ahead.
        If DiasDespues = 0 Then
            DiaDespues = String.Format("{0:0000}", My.Computer.Clock.GmtTime.Year) & "-" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Month) & "-" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Day)
            DiaDespues = DiaDespues & "T" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Hour) & ":" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Minute)
        Else
            ' DateSerial rolls an overflowing day into the next month, so the 30th plus 5 days in
            ' a 31-day month gives the 4th of the following month.
            Dia2 = DateSerial(My.Computer.Clock.GmtTime.Year, My.Computer.Clock.GmtTime.Month, My.Computer.Clock.GmtTime.Day + DiasDespues)
            DiaDespues = String.Format("{0:0000}", Dia2.Year) & "-" & String.Format("{0:00}", Dia2.Month) & "-" & String.Format("{0:00}", Dia2.Day) & "T00:00:00"
        End If

        ' With DiasAntes = 0 the lower bound is the text '0000', which sorts before any four-digit
        ' year, so no past limit applies; otherwise it is midnight DiasAntes days back.
        If DiasAntes = 0 Then
            DiaAntes = "0000"
        Else
            ' A day below 1 steps back into the previous month: the 2nd minus 5 days gives the
            ' 28th when the previous month has 31 days.
            Dia = DateSerial(My.Computer.Clock.GmtTime.Year, My.Computer.Clock.GmtTime.Month, My.Computer.Clock.GmtTime.Day - DiasAntes)
            DiaAntes = String.Format("{0:0000}", Dia.Year) & "-" & String.Format("{0:00}", Dia.Month) & "-" & String.Format("{0:00}", Dia.Day) & "T00:00:00"
        End If

        ' Everything is skipped while bConexionMySql is False, and the grouping loop below sets it
        ' False on any failure, so after one error later calls do nothing unless the flag is set
        ' True again.
        If bConexionMySql Then

            ' Mode 2 only takes competitions that have calendar rows inside the date window with
            ' idEstado below 7, and DISTINCT collapses several matches of one phase into a single
            ' row; other modes take every configured competition regardless of its calendar.
            If iTipoAct = 2 Then
                SQL = "SELECT DISTINCT CAL.idCompe, CAL.CodFase, COM.idTipoCompe, COM.idCompeSDAPI, COM.idDeporte, COM.nbCompe, COM.idSeasonElvitra as idSeasonStats, CON.nbConcepto as sportStats, GEG.nbRoundGsm as nbParteStats, GEG.idRoundGsm as idParteStats, GEG.nbSeasonGsm as nbRoundStats, GEG.idSeasonGsm as idRoundStats, GEG.nbCompeGsm as PuestoEnJuego"
                SQL = SQL & " FROM Competiciones COM, Conceptos CON, Geca_Gsm GEG , Calendario CAL "
                SQL = SQL & " WHERE COM.idCompeSDAPI <> ''"
                SQL = SQL & " AND COM.opcResultados = " & Trim(6)
                ' join con calendario
                SQL = SQL & " AND CAL.idCompe = COM.idCompe"
                SQL = SQL & " AND COM.idEstado = 0"
                SQL = SQL & " AND CAL.idEstado < 7"
                SQL = SQL & " AND CAL.FechaUTC <= '" & DiaDespues & "'"
                SQL = SQL & " AND CAL.FechaUTC >= '" & DiaAntes & "'"
                SQL = SQL & " AND CON.idTipo = " & Trim(50)
                SQL = SQL & " AND CON.idConcepto = COM.idDeporte"
                SQL = SQL & " AND GEG.idCompeGsm = 99999"
                SQL = SQL & " AND COM.idCompe = GEG.idCompe"
                ' join con calendario
                SQL = SQL & " AND CAL.CodFase = GEG.CodFase"
                ' Rows of one competition are adjacent because the order includes idCompe, and
                ' within it CodFase runs descending, so arrFasesStats(0) holds the highest CodFase
                ' of its group.
                SQL = SQL & " ORDER  BY COM.idDeporte, COM.Division, COM.idCompe, GEG.CodFase DESC"
            Else
                SQL = "SELECT COM.idCompe, COM.idTipoCompe, COM.idCompeSDAPI, COM.idDeporte, COM.nbCompe, COM.idSeasonElvitra as idSeasonStats, CON.nbConcepto as sportStats,GEG.CodFase, GEG.nbRoundGsm as nbParteStats, GEG.idRoundGsm as idParteStats, GEG.nbSeasonGsm as nbRoundStats, GEG.idSeasonGsm as idRoundStats, GEG.nbCompeGsm as PuestoEnJuego"
                SQL = SQL & " FROM Competiciones COM, Conceptos CON, Geca_Gsm GEG"
                SQL = SQL & " WHERE COM.idCompeSDAPI <> ''"
                SQL = SQL & " AND COM.opcResultados = " & Trim(6)
                SQL = SQL & " AND COM.idEstado = 0"
                SQL = SQL & " AND CON.idTipo = " & Trim(50)
                SQL = SQL & " AND CON.idConcepto = COM.idDeporte"
                SQL = SQL & " AND GEG.idCompeGsm = 99999"
                SQL = SQL & " AND COM.idCompe = GEG.idCompe"
                SQL = SQL & " ORDER  BY COM.idDeporte, COM.Division, COM.idCompe, GEG.CodFase DESC"
            End If

            Competicion = New DataTable
            Try

                oCmdws = New OdbcDataAdapter(SQL, odbcMySQL)
                ' On a query failure the error and the full SQL text are logged and the routine
                ' returns before any group is processed.
                oCmdws.Fill(Competicion)
                oCmdws.Dispose()

            Catch exc As Exception
                WriteLog("CargarCompeticionesStats: SQL sentence " & SQL & ". ERR: " & exc.ToString)
                Exit Sub
            End Try
            oCmdws = Nothing

            Dim jFase As Integer
            ' Starting both keys at -1 means the first row never triggers the flush of a previous
            ' group below.
            idCompe = -1
            idGame = -1

            jFase = 0
            Try
                ' ResetArrayFasesStats runs before the first group and after every flush, in step
                ' with jFase going back to 0.
                ResetArrayFasesStats()
                For I = 0 To Competicion.Rows.Count - 1
                    ' A change of idCompe or idParteStats closes the previous group: strSTATS and
                    ' arrFasesStats still hold that group's values when CargarCalendarioStats_2
                    ' runs, and only afterwards are they overwritten. For rows A/1, A/1, B/1 the
                    ' call made here handles A with two phases, and the call after the loop
                    ' handles B.
                    If idCompe > 0 And (idCompe <> Competicion.Rows(I).Item("idCompe") Or idGame <> Competicion.Rows(I).Item("idParteStats")) Then
                        Call CargarCalendarioStats_2(strSTATS.idDeporte, strSTATS.nbDeporte, strSTATS.idCompeSTATS, iTipoAct, DiasAntes, DiasDespues, True)
                        jFase = 0
                        ResetArrayFasesStats()
                    End If
                    idCompe = Competicion.Rows(I).Item("idCompe")
                    idGame = Competicion.Rows(I).Item("idParteStats")
                    ' strSTATS ends up with the group's last row; the values the download needs
                    ' (feed competition id, season, sport name) come from the competition and
                    ' concept tables, so they are the same on every row of one idCompe.
                    strSTATS.idCompeSTATS = Trim(Competicion.Rows(I).Item("idCompeSDAPI"))
                    strSTATS.idSeasonSTATS = Trim(Competicion.Rows(I).Item("idSeasonStats"))
                    strSTATS.idCompe = Trim(Competicion.Rows(I).Item("idCompe"))
                    strSTATS.idDeporte = Trim(Competicion.Rows(I).Item("idDeporte"))
                    strSTATS.nbDeporte = Trim(Competicion.Rows(I).Item("sportStats"))
                    strSTATS.idTipoCompe = Trim(Competicion.Rows(I).Item("idTipoCompe"))
                    strSTATS.nbParteStats = Trim(Competicion.Rows(I).Item("nbParteStats"))
                    strSTATS.idParteStats = Trim(Competicion.Rows(I).Item("idParteStats"))
                    strSTATS.compeSTATS = Trim(Competicion.Rows(I).Item("nbCompe"))
                    ' One arrFasesStats entry per phase row of the group, indexed by jFase from 0.
                    arrFasesStats(jFase).idFaseGeca = Trim(Competicion.Rows(I).Item("CodFase"))
                    arrFasesStats(jFase).idParteStats = Trim(Competicion.Rows(I).Item("idParteStats"))
                    arrFasesStats(jFase).nbParteStats = Trim(Competicion.Rows(I).Item("nbParteStats"))
                    arrFasesStats(jFase).idRoundStats = Trim(Competicion.Rows(I).Item("idRoundStats"))
                    arrFasesStats(jFase).nbRoundStats = Trim(Competicion.Rows(I).Item("nbRoundStats"))
                    arrFasesStats(jFase).PuestoEnJuego = Trim(Competicion.Rows(I).Item("PuestoEnJuego"))
                    jFase = jFase + 1
                Next

                Competicion = Nothing
                ' Flushes the last group, which no key change follows; an empty result leaves
                ' jFase at 0 and makes no call.
                If jFase > 0 Then
                    CargarCalendarioStats_2(strSTATS.idDeporte, strSTATS.nbDeporte, strSTATS.idCompeSTATS, iTipoAct, DiasAntes, DiasDespues, True)
                End If

            Catch exc As Exception
                ' Any error while grouping or inside the nested import also marks the connection
                ' unusable, so the remaining groups are skipped.
                bConexionMySql = False
                WriteLog("CargarCompeticionesSTATS, Error: " & exc.ToString)
            End Try

        End If


    End Sub
    ''' <summary>
    ''' Downloads the feed for the group held in strSTATS and arrFasesStats, saves each response
    ''' under a dated folder, parses documents that contain events and then acts on the competitions
    ''' the parsing recorded. The folder and URL are built from strSTATS, not from the sport and
    ''' competition parameters; nDiasDespues is a String that the day loop converts back to a
    ''' number.
    ''' </summary>
    Sub CargarCalendarioStats_2(ByVal idDeporte As Short, ByVal sport As String, ByVal idCompeSDAPI As String, ByVal iTipoAct As Short, ByVal nDiasAntes As Integer, ByVal nDiasDespues As String, ByVal bGenerarXml As Boolean)


        Dim Dia As Date
        Dim fecha As String
        Dim iDia As Short
        Dim TipoAct As String
        Dim nameFile As String
        Dim strlink As String
        Dim strFichero As String
        Dim bCompeCambiada As Boolean
        Dim I As Short
        Dim CompeCambiadas() As String
        Dim Compe As String
        Dim bGenerar As Boolean
        Dim bPasa As Boolean
        Dim strFechaUTC As String

        ' Mode 1 stores files under Calendario and any other mode under Resultados; the same value
        ' later selects calendar matching or result updating in the parser.
        If iTipoAct = 1 Then
            TipoAct = "Calendario"
        Else
            TipoAct = "Resultados"
        End If

        ' Folder is DiscoLocal\Drasara\stats\yyyyMMdd\TipoAct\<feed competition id>, built from
        ' local time, not the GMT time used for the database window.
        fecha = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
        Call CrearDirectoriosNecesarios(DiscoLocal, "\Drasara\" & "stats" & "\" & fecha & "\" & TipoAct & "\" & Trim(strSTATS.idCompeSTATS))
        nameFile = DiscoLocal & "\Drasara\" & "stats" & "\" & fecha & "\" & TipoAct & "\" & Trim(strSTATS.idCompeSTATS)


        fecha = fecha & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)


        ' Resetting these accumulators here scopes them to this group, so the mails and file
        ' generation at the end concern only competitions touched by this call.
        SDAPI_CompeticionesCambiadas = ""
        SDAPI_CompeticionesPartidosAnadidos = ""
        bCompeCambiada = False
        iDia = 1
        SDAPI_PartidosNoCasados = ""

        bGenerar = False

        ' With nDiasAntes = 0 a single request without a date is made; the event type comes from
        ' arrFasesStats(0), which stands for the whole group because every row of a group shares
        ' idParteStats.
        If nDiasAntes = 0 Then
            strlink = StatsCrearURLDescarga(strSTATS.nbDeporte, strSTATS.idCompeSTATS, "box", "eventTypeId=" & Trim(arrFasesStats(0).idParteStats) & "&season=" & Trim(strSTATS.idSeasonSTATS))

            ' The saved copy is named with the local time to the second, giving names like
            ' file_Resultados_yyyyMMdd-HHmmss.xml.
            fecha = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
            fecha = fecha & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

            strFichero = nameFile & "\" & "file_" & TipoAct & "_" & fecha & ".xml"

            XmlFileEv = New System.Xml.XmlDocument()
            Try
                ' The response is saved before parsing, so a copy is kept even when it has no
                ' events; any load, save or parse error is swallowed and leaves bGenerar
                ' unchanged.
                XmlFileEv.Load(RutaLocal(strlink))
                XmlFileEv.Save(RutaLocal(strFichero))
                XmlEvents = XmlFileEv.SelectNodes("//event")
                ' Only documents with at least one event node are parsed, and a True result from
                ' any of them is enough to allow file generation at the end.
                If XmlEvents.Count <> 0 Then
                    bPasa = CargarGrupoDePartidosSTATS(idDeporte, XmlFileEv, iTipoAct)
                    If bPasa Then bGenerar = True
                End If
            Catch exc As Exception

            End Try
            XmlEvents = Nothing
        Else
            ' One request per day from nDiasAntes days back to nDiasDespues days ahead of the
            ' local date; with 2 and 1 it fetches offsets -2, -1, 0 and 1, four documents in all.
            For iDia = (0 - nDiasAntes) To nDiasDespues
                Dia = DateSerial(My.Computer.Clock.LocalTime.Year, My.Computer.Clock.LocalTime.Month, My.Computer.Clock.LocalTime.Day + iDia)
                strFechaUTC = String.Format("{0:0000}", Dia.Year) & "-" & String.Format("{0:00}", Dia.Month) & "-" & String.Format("{0:00}", Dia.Day) & "T00:00:00"

                ' Same URL as the single request plus a date parameter set to midnight of that day
                ' in yyyy-MM-ddT00:00:00 form.
                strlink = StatsCrearURLDescarga(strSTATS.nbDeporte, strSTATS.idCompeSTATS, "box", "eventTypeId=" & Trim(arrFasesStats(0).idParteStats) & "&season=" & Trim(strSTATS.idSeasonSTATS)) & "&date=" & strFechaUTC

                fecha = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
                fecha = fecha & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

                strFichero = nameFile & "\" & "file_" & TipoAct & "_" & fecha & ".xml"


                XmlFileEv = New System.Xml.XmlDocument()
                ' An error on one day is swallowed so the loop goes on with the next day.
                Try
                    XmlFileEv.Load(RutaLocal(strlink))
                    XmlFileEv.Save(RutaLocal(strFichero))
                    XmlEvents = XmlFileEv.SelectNodes("//event")
                    If XmlEvents.Count <> 0 Then
                        bPasa = CargarGrupoDePartidosSTATS(idDeporte, XmlFileEv, iTipoAct)
                        If bPasa Then bGenerar = True

                    End If
                Catch exc As Exception

                End Try
                XmlEvents = Nothing
            Next
        End If

        ' One mail lists the unmatched matches of this group, with a subject taken from
        ' strCompeSDAPI as the last parsed document left it.
        If Not SDAPI_PartidosNoCasados = "" Then
            Call Enviarcorreo(odbcMySQL, "", "Importador de Resultados , " & strCompeSDAPI.compeSDAPI & ". Partidos no casados u otras indicencias", "El siguiente grupo de partidos no estan casados, casalos usando el Mtno de calendarios." & vbCrLf & SDAPI_PartidosNoCasados, 50002)
        End If

        If Not SDAPI_CompeticionesPartidosAnadidos = "" Then
            ' The list ends with a comma, so Split yields a trailing empty element that IsNumeric
            ' filters out: '12,40,' gives 12, 40 and an empty entry.
            CompeCambiadas = Split(SDAPI_CompeticionesPartidosAnadidos, ",")
            For I = 0 To UBound(CompeCambiadas)
                If IsNumeric(CompeCambiadas(I)) Then
                    ' The competition type chooses which PonerJornada routine runs on a
                    ' competition with added matches: type 0 gets none, 4 and 1 have their own
                    ' routines and every other type uses the knockout variant with a 0 argument.
                    Select Case GetIdTipoCompe(CInt(CompeCambiadas(I)))
                        Case 0
                        Case 4
                            Call PonerJornadaNBA(CInt(CompeCambiadas(I)))
                        Case 1
                            Call PonerJornadaLiga(CInt(CompeCambiadas(I)))
                        Case Else
                            Call PonerJornadaLigaEliminatoria(CInt(CompeCambiadas(I)), 0)
                    End Select
                End If
            Next
        End If
        ' Vovler a subir el fichero
        If bGenerar And bGenerarXml Then
            ' Runs only when some parse reported a change and the caller asked for XML; each
            ' changed competition gets a CAL and a CSF file, both tagged COM=<id>.
            CompeCambiadas = Split(SDAPI_CompeticionesCambiadas, ",")
            For I = 0 To UBound(CompeCambiadas)
                If IsNumeric(CompeCambiadas(I)) Then
                    Compe = "COM=" & Trim(CompeCambiadas(I))
                    Call Generar_Fichero_Para_Envio_Automatico(odbcMySQL, CInt(Trim(CompeCambiadas(I))), "CAL", Compe)
                    Call Generar_Fichero_Para_Envio_Automatico(odbcMySQL, CInt(Trim(CompeCambiadas(I))), "CSF", Compe)
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Parses each events/event node of one document into strParSDAPI, one match at a time, and
    ''' either matches it against the local calendar (mode 1) or updates its result (other modes).
    ''' Returns True when a competition was recorded as changed or as having added matches; an
    ''' unexpected error stops the remaining events, mails the error and returns what was gathered
    ''' up to then.
    ''' </summary>
    Function CargarGrupoDePartidosSTATS(ByVal idDeporte As Short, ByVal XmlNd As Xml.XmlDocument, ByVal iTipoAct As Short) As Boolean


        Dim i As Short
        Dim strTeams As String
        Dim iAux As Short
        Dim nEventos As Integer
        Dim strAsunto As String
        Dim strCuerpo As String
        Dim strDivision As String
        Dim idSeasonStats As String
        Dim bNoAdd As Boolean
        Dim bPosting As Boolean
        Dim bCambiado As Boolean
        Dim xmlTeam As Xml.XmlNodeList

        Try
            ' strCompeSDAPI is reset and then refilled from strSTATS, so the matching routines see
            ' the competition of the current group.
            Call ResetStrSDAPI()
            bNoAdd = False
            bCambiado = False
            xmlPar = XmlNd.SelectNodes("//events/event")
            nEventos = xmlPar.Count

            ' szMensaje gathers one line per added match for the summary mail at the end.
            szMensaje = ""
            '-------------------------------------------------
            ' Buscar eventos y recorrerlos
            '-------------------------------------------------

            strCompeSDAPI.idCompe = strSTATS.idCompe
            strCompeSDAPI.idDeporte = strSTATS.idDeporte
            strCompeSDAPI.idTipoCompe = strSTATS.idTipoCompe

            If Not nEventos = 0 Then

                For i = 0 To xmlPar.Count - 1
                    ' ======================================================================
                    ' PARTIDOS PARTIDOS PARTIDOS   PARTIDOS   PARTIDOS PARTIDOS PARTIDOS
                    ' ======================================================================
                    Call ResetStrParSDAPI()

                    ' A missing eventId throws to the outer handler, which abandons the rest of
                    ' the document.
                    strParSDAPI.game_id = xmlPar.Item(i).SelectSingleNode("eventId").InnerText

                    Try

                        ' jornada => name
                        xmlItem = xmlPar.Item(i).SelectNodes("eventRound")

                        strParSDAPI.stage = xmlItem(0).SelectSingleNode("name").InnerText

                        ' jornada => idRound
                        strParSDAPI.stage_id = xmlItem(0).SelectSingleNode("eventRoundId").InnerText

                    Catch exc As Exception
                        ' Without an eventRound the match gets stage_id '0', which GetStatsFase
                        ' then resolves like any other round id.
                        strParSDAPI.stage = ""
                        strParSDAPI.stage_id = "0"
                    End Try

                    Call GetStatsFase(strParSDAPI.stage_id)

                    ' GetStatsFase maps the round id onto a local phase in strParSDAPI.CodFase;
                    ' events whose CodFase is -1 afterwards are skipped entirely.
                    If strParSDAPI.CodFase > -1 Then
                        If iTipoAct = 1 Then
                            Call CheckIfTipoFasePlayOff()
                        End If
                        xmlItem = xmlPar.Item(i).SelectNodes("startDate/date")
                        For iAux = 0 To xmlItem.Count - 1
                            ' Only the UTC entry is kept; a 10-character date-only value gets a
                            ' trailing T so it has the date-then-T shape of full timestamps.
                            If xmlItem(iAux).SelectSingleNode("dateType").InnerText = "UTC" Then
                                strParSDAPI.dateUTC = xmlItem(iAux).SelectSingleNode("full").InnerText
                                If Len(strParSDAPI.dateUTC) = 10 Then strParSDAPI.dateUTC = strParSDAPI.dateUTC & "T"
                            End If
                        Next

                        xmlItem = xmlPar.Item(i).SelectNodes("eventStatus")
                        ' A missing eventStatus throws to the outer handler, while a missing
                        ' period below is ignored.
                        strParSDAPI.status = xmlItem(0).SelectSingleNode("eventStatusId").InnerText

                        ' Get Period if the case
                        Try
                            strParSDAPI.Period = xmlItem(0).SelectSingleNode("period").InnerText
                        Catch exc As Exception
                        End Try

                        ' 1 POSTPONED   
                        ' 2 LIVE 
                        ' 6 AWARDED 
                        ' 23 EXTRA_TIME 
                        ' 26 SHOOTOUTS 
                        ' 4 FINISHED 
                        ' 9 SCHEDULED
                        ' 13 Postposed
                        ' 15 Played. Partido jugado.
                        Select Case strParSDAPI.status
                            ' Feed codes map to local idEstado values: 4 gives 7, the only state
                            ' for which scores are read; 6, 23 and 26 give 8; 5 gives 9; 9 gives
                            ' 100; 1, 2 and any unknown code give 0.
                            Case "1"
                                strParSDAPI.idEstado = 0
                            Case "2"
                                strParSDAPI.idEstado = 0
                            Case "4"
                                strParSDAPI.idEstado = 7
                            Case "5"
                                strParSDAPI.idEstado = 9
                            Case "6"
                                strParSDAPI.idEstado = 8
                            Case "9"
                                strParSDAPI.idEstado = 100
                            Case "23"
                                strParSDAPI.idEstado = 8
                            Case "26"
                                strParSDAPI.idEstado = 8
                            Case Else
                                strParSDAPI.idEstado = 0
                        End Select

                        xmlItem = xmlPar.Item(i).SelectNodes("teams/team")
                        For iAux = 0 To xmlItem.Count - 1
                            xmlTeam = xmlItem(iAux).SelectNodes("teamLocationType")

                            ' teamLocationTypeId 1 fills the home side and 2 the away side; the
                            ' text is compared with the numbers by late binding, so other numbers
                            ' are ignored and non-numeric text throws to the outer handler.
                            Select Case xmlTeam(0).SelectSingleNode("teamLocationTypeId").InnerText
                                Case 1
                                    ' A non-numeric team id is stored as -1, which still counts as
                                    ' present below but never triggers an unmatched-team mail.
                                    If IsNumeric(xmlItem(iAux).SelectSingleNode("teamId").InnerText) Then
                                        strParSDAPI.home_team_id = xmlItem(iAux).SelectSingleNode("teamId").InnerText
                                        strParSDAPI.home_team = xmlItem(iAux).SelectSingleNode("nickname").InnerText
                                        If strParSDAPI.idEstado = 7 Then
                                            ' Scores are read only for finished matches (idEstado
                                            ' 7) and copied to fs_A and fs_B for the summary mail.
                                            strParSDAPI.home_score = STATSCogerResultadoSegunDeporte(xmlItem(iAux), 1)
                                            strParSDAPI.fs_A = strParSDAPI.home_score
                                        End If
                                    Else
                                        strParSDAPI.home_team_id = "-1"
                                    End If
                                Case 2
                                    If IsNumeric(xmlItem(iAux).SelectSingleNode("teamId").InnerText) Then
                                        strParSDAPI.away_team_id = xmlItem(iAux).SelectSingleNode("teamId").InnerText
                                        strParSDAPI.away_team = xmlItem(iAux).SelectSingleNode("nickname").InnerText
                                        If strParSDAPI.idEstado = 7 Then
                                            strParSDAPI.away_score = STATSCogerResultadoSegunDeporte(xmlItem(iAux), 2)
                                            strParSDAPI.fs_B = strParSDAPI.away_score
                                        End If
                                    Else
                                        strParSDAPI.away_team_id = "-1"
                                    End If
                            End Select
                        Next iAux

                        ' Matches in a phase with CodFase above 0 keep week 0; CodFase 0 takes the
                        ' feed's week when it parses as a Short.
                        If strParSDAPI.CodFase > 0 Then
                            strParSDAPI.week = 0
                        Else
                            ' Round Number
                            strParSDAPI.week = 0
                            Try
                                strParSDAPI.week = CShort(xmlPar.Item(i).SelectSingleNode("week").InnerText)
                            Catch exc As Exception

                            End Try
                        End If

                        Try
                            ' seriesGameNumber, when present and numeric, overrides either value,
                            ' so game 3 of a series sets week 3 even in a CodFase 0 phase.
                            strParSDAPI.week = CShort(xmlPar.Item(i).SelectSingleNode("seriesGameNumber").InnerText)
                        Catch exc As Exception

                        End Try

                        ' Team codes are looked up only when both sides were seen; afterwards
                        ' idLoc or idVis at -1 with a positive feed id sends a mail asking for
                        ' that team to be matched.
                        If strParSDAPI.home_team_id <> "" And strParSDAPI.away_team_id <> "" Then
                            Call Stats_GetCodigosGsEquipos()
                            If strParSDAPI.idLoc = -1 And CInt(strParSDAPI.home_team_id) > 0 Then
                                strAsunto = strCompeSDAPI.compeSDAPI & ". Stats: Equipo no casado."
                                strCuerpo = "Equipo: " & strParSDAPI.home_team & ". Stats id = " & strParSDAPI.home_team_id & ". Casalo en el campo IdEquipoElvitra."
                                Call Enviarcorreo(odbcMySQL, "", strAsunto, strCuerpo, 50002)
                            End If
                            If strParSDAPI.idVis = -1 And CInt(strParSDAPI.away_team_id) > 0 Then
                                strDivision = "" : idSeasonStats = "" : strTeams = ""
                                strAsunto = strCompeSDAPI.compeSDAPI & ". Stats: Equipo no casado."
                                strCuerpo = "Equipo: " & strParSDAPI.away_team & ". Stats id = " & strParSDAPI.away_team_id & ". Casalo en el campo IdEquipoElvitra."
                                Call Enviarcorreo(odbcMySQL, "", strAsunto, strCuerpo, 50002)
                            End If
                        End If
                        ' A match goes on to the database step only when both local team ids are
                        ' known, that is, not -1.
                        If strParSDAPI.idLoc > -1 And strParSDAPI.idVis > -1 Then
                            If iTipoAct = 1 Then
                                ' In calendar mode a successful match counts as a change; when
                                ' bPosting is True after the call the match is also listed as
                                ' added, which later sends the competition through the
                                ' PonerJornada pass.
                                If CasarCalendario_SDAPI_Gs(bPosting) Then
                                    If bPosting Then
                                        bNoAdd = True
                                        szMensaje = szMensaje & "Competicion, id = " & Trim(strCompeSDAPI.idCompe) & _
                                            ", Nb = " & Trim(strCompeSDAPI.compeOE) & _
                                            " ---> " & strParSDAPI.nbLoc & " - " & strParSDAPI.nbVis & ". FechaUTC = " & strParSDAPI.dateUTC & _
                                            ", Resultado: " & strParSDAPI.fs_A & " - " & strParSDAPI.fs_B & vbCrLf
                                    End If
                                    bCambiado = True
                                    ' The InStr check on the comma list keeps each competition id
                                    ' listed once per group.
                                    If InStr(SDAPI_CompeticionesCambiadas, Trim(strCompeSDAPI.idCompe)) = 0 Then SDAPI_CompeticionesCambiadas = SDAPI_CompeticionesCambiadas & Trim(strCompeSDAPI.idCompe) & ","
                                End If
                            Else
                                ' In results mode bCambiado is set only when the competition is
                                ' first added to the list, so a later document of the same group
                                ' for an already listed competition returns False even after an
                                ' update; bGenerar was already set by the earlier document.
                                If ActualizarResultadoPartido_SDAPI_Gs() Then
                                    If InStr(SDAPI_CompeticionesCambiadas, Trim(strCompeSDAPI.idCompe)) = 0 Then
                                        SDAPI_CompeticionesCambiadas = SDAPI_CompeticionesCambiadas & Trim(strCompeSDAPI.idCompe) & ","
                                        bCambiado = True
                                    End If
                                End If
                            End If
                        End If


                    End If
                Next i

                ' Any added match in this document puts the competition on the added list for the
                ' PonerJornada pass and sends one summary mail built from szMensaje.
                If bNoAdd Then
                    If InStr(SDAPI_CompeticionesPartidosAnadidos, Trim(strCompeSDAPI.idCompe)) = 0 Then
                        SDAPI_CompeticionesPartidosAnadidos = SDAPI_CompeticionesPartidosAnadidos & Trim(strCompeSDAPI.idCompe) & ","
                        bCambiado = True
                    End If
                    Call Enviarcorreo(odbcMySQL, "", "Importador de Resultados : Se han añadido partidos en competiciones: " & SDAPI_CompeticionesPartidosAnadidos, _
                        "Comprueba que todo esta bien." & vbCrLf & szMensaje, 50002)

                End If
            End If
        Catch exc As Exception
            ' The error mail identifies the group from strSTATS; bCambiado keeps whatever was set
            ' before the failure.
            szMensaje = "Deporte: " & strSTATS.nbDeporte & ", idCompe: " & Trim(strSTATS.idCompe) & ", idCompeStats: " & Trim(strSTATS.idCompeSTATS)
            Call Enviarcorreo(odbcMySQL, "", "Importador de Resultados : Error Cargando calendario de Stats", "CargarGrupoDePartidosStats" & vbCrLf & _
                szMensaje & ". Err: " & exc.ToString, 50002)
        End Try
        CargarGrupoDePartidosSTATS = bCambiado

    End Function
End Module
