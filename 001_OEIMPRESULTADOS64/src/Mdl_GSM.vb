' Imports GSM fixtures and results into the database for every competition that has a GSM feed
' configured, then regenerates the "CAL" and "CSF" output files for competitions whose calendar
' changed. The three public entry points each query the competitions to handle and copy each row
' into the shared strCompeSDAPI record. They then call a downloader, which fills the feed URL
' template, loads the XML and saves a copy on disk. A parser reads the competition, season and
' round nodes, and GSM_CargarCalendario walks each round's matches, reading scores with
' GSM_GetResultado, resolving team ids with GSM_GetCodigosGsEquipos and handing each match to
' CasarCalendario_SDAPI_Gs. State passes between these steps through module fields and shared
' globals (strCompeSDAPI, strParSDAPI, szMensaje, SDAPI_CompeticionesCambiadas) instead of
' parameters, so the calls must run one at a time in this order.
Imports System.Data.Odbc
Imports System.Xml
Module Mdl_GSM
    ''' <summary>
    ''' Every download and parse routine replaces this document with a new one, so these routines
    ''' must not run at the same time.
    ''' </summary>
    Dim XmlFileEv As XmlDocument
    ''' <summary>
    ''' Reused in turn for the competition, season and round node lists. GSM_CargarCalendario keeps
    ''' its matches in xmlPar instead, so the round loop that calls it keeps its list intact.
    ''' </summary>
    Dim XmlEvents As XmlNodeList
    Dim xmlPar As XmlNodeList
    Dim xmlItem As XmlNodeList


    '*** Carga Gsm calendario para resultados 
    Public Sub GSM_ActualizarCalendario(ByVal DiasAntes As Integer, ByVal DiasDespues As Integer)
        ' Calendar entry point. It selects the GSM-enabled active competitions, downloads and
        ' loads one feed per selected row through GSM_ActualizarCalendarioDesdeGsm, then
        ' regenerates files for every competition that the load marked as changed.
        Dim StrSql As String
        Dim DtCalend As DataTable
        Dim RowX As Integer
        Dim myDataAdapter As OdbcDataAdapter
        Dim Result() As String
        Dim OriginalFile As String
        Dim i As Short
        Dim F As String
        Dim Msg As String
        Dim szFechaini As String
        Dim szFechaFin As String
        Dim FechaTemp As Date
        Dim strSubject As String

        ' Cleared first so the file generation at the end covers only competitions changed during
        ' this run.
        Mdl_Globales.SDAPI_CompeticionesCambiadas = ""

        ' A zero window on either side defaults to 50 days. Negative values are kept as given.
        If DiasAntes = 0 Then DiasAntes = 50
        If DiasDespues = 0 Then DiasDespues = 50

        ' DateSerial rolls out-of-range days over, so day 10 minus 50 is day -40, which lands
        ' exactly 50 days before today. The string built below has the form yyyy-MM-ddT00:00:00.
        FechaTemp = DateSerial(Year(Today), Month(Today), (Microsoft.VisualBasic.DateAndTime.Day(Today) - DiasAntes))
        szFechaini = String.Format("{0:0000}", FechaTemp.Year) & "-" & String.Format("{0:00}", FechaTemp.Month) & "-" & String.Format("{0:00}", FechaTemp.Day) & "T00:00:00"
        FechaTemp = DateSerial(Year(Today), Month(Today), (Microsoft.VisualBasic.DateAndTime.Day(Today) + DiasDespues))
        szFechaFin = String.Format("{0:0000}", FechaTemp.Year) & "-" & String.Format("{0:00}", FechaTemp.Month) & "-" & String.Format("{0:00}", FechaTemp.Day) & "T00:00:00"

        ' DISTINCT can still return several rows for one competition, one for each CodFase and GSM
        ' round in Geca_Gsm. Each such row triggers its own download.
        StrSql = "SELECT DISTINCT COM.idCompe, COM.idTipoCompe, COM.idDeporte, COM.nbCompe, COM.idCompeGsmUnico, COM.idSeasonGsm, CON.nbConceptoGsm as sportGSM, GEG.CodFase, GEG.idRoundGsm, GEG.nbRoundGsm, GEG.nbSeasonGsm as Grupo, GEG.nbCompeGsm as PuestoEnJuego"
        StrSql = StrSql & " FROM Competiciones COM, Conceptos CON, Geca_Gsm GEG"
        StrSql = StrSql & " WHERE COM.idCompeGsmUnico <> 0"
        ' Trim turns the enum member into its numeric text for the SQL literal.
        StrSql = StrSql & " AND COM.opcResultados = " & Trim(Mdl_Gsm_Elvitra.enumTipo_Opcion_Web.GSM)
        StrSql = StrSql & " AND COM.idEstado = 0"
        StrSql = StrSql & " AND CON.idTipo = 4"
        StrSql = StrSql & " AND CON.idConcepto = COM.idDeporte"
        StrSql = StrSql & " AND GEG.idCompeGsm = 99999"
        StrSql = StrSql & " AND COM.idCompe = GEG.idCompe"
        StrSql = StrSql & " ORDER BY COM.idCompe, COM.idDeporte ,COM.idCompe"

        DtCalend = New DataTable
        Try
            ' If the query fails, the error is logged and the routine returns. Nothing is
            ' downloaded and no files are generated.
            myDataAdapter = New OdbcDataAdapter(StrSql, odbcMySQL)
            myDataAdapter.Fill(DtCalend)
            myDataAdapter.Dispose()
        Catch ex As Exception
            Call WriteLog("GSM_ActualizarCalendario: SQL sentence " & StrSql & ". ERR: " & ex.ToString)
            Return
        End Try
        myDataAdapter = Nothing

        Try
            For RowX = 0 To (DtCalend.Rows.Count - 1)
                '====== Tratar cada Competición
                Try
                    ' Each row overwrites the shared competition record that the download and
                    ' parse routines read. The CodFase, idRoundGsm and numeric conversions throw
                    ' on text that cannot be converted, which is caught per row.
                    strCompeSDAPI.idCompe = CType(Trim(DtCalend.Rows(RowX).Item("idCompe")), String)
                    strCompeSDAPI.CodFase = CType(Trim(DtCalend.Rows(RowX).Item("CodFase")), Short)
                    strCompeSDAPI.round_id = CType(Trim(DtCalend.Rows(RowX).Item("idRoundGsm")), Integer)
                    strCompeSDAPI.round = CType(Trim(DtCalend.Rows(RowX).Item("nbRoundGsm")), String)
                    strCompeSDAPI.idTipoCompe = CType(Trim(DtCalend.Rows(RowX).Item("idTipoCompe")), String)
                    strCompeSDAPI.compeOE = CType(Trim(DtCalend.Rows(RowX).Item("nbCompe")), String)
                    strCompeSDAPI.idDeporte = CType(Trim(DtCalend.Rows(RowX).Item("idDeporte")), String)
                    strCompeSDAPI.nbDeporte = CType(Trim(DtCalend.Rows(RowX).Item("sportGSM")), String)
                    strCompeSDAPI.idCompeSDAPI = CType(Trim(DtCalend.Rows(RowX).Item("idCompeGsmUnico")), String)
                    strCompeSDAPI.idSeasonSDAPI = CType(Trim(DtCalend.Rows(RowX).Item("idSeasonGsm")), String)
                    ' The feed names are blanked so a previous row's values cannot remain.
                    ' GSM_CargarCalendarioDesdeGsm fills them from the downloaded XML.
                    strCompeSDAPI.seasonSDAPI = ""
                    strCompeSDAPI.compeSDAPI = ""
                    ' The window values are passed on already defaulted, so the downloader
                    ' rebuilds the same date strings.
                    GSM_ActualizarCalendarioDesdeGsm(DiasAntes, DiasDespues)

                Catch ex As Exception
                    ' Logging per row lets the remaining competitions still be processed after one
                    ' fails.
                    Call WriteLog("GSM_ActualizarCalendario, Error: " & ex.ToString)
                End Try

            Next

            '**************************************************
            'Generar calendario para las competiciones cambiadas
            '**************************************************
            If SDAPI_CompeticionesCambiadas <> "" Then
                ' For each numeric id, the "CAL" file is generated first and then the "CSF" file,
                ' both tagged "COM=<id>". If "CAL" throws, "CSF" is skipped for that id, and the
                ' loop goes on with the next id.
                Result = Split(SDAPI_CompeticionesCambiadas, ",", , vbBinaryCompare)
                For i = 0 To UBound(Result)
                    If IsNumeric(Result(i)) Then
                        OriginalFile = "COM=" & Trim(Result(i))
                        F = ""
                        Try
                            Call Generar_Fichero_Para_Envio_Automatico(odbcMySQL, Trim(Result(i)), "CAL", OriginalFile)
                            Call Generar_Fichero_Para_Envio_Automatico(odbcMySQL, Trim(Result(i)), "CSF", OriginalFile)
                        Catch ex As Exception
                            Call WriteLog("GSM_ActualizarCalendario, Error: " & ex.ToString)
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
            Call WriteLog("GSM_ActualizarCalendario, Sql = " & StrSql & ". Error: " & ex.ToString)
        End Try
    End Sub
    '*** Descargar xml calendario desde GSM
    Public Sub GSM_ActualizarCalendarioDesdeGsm(ByVal DiasAntes As Int32, ByVal DiasDespues As Integer)
        ' Downloads the GSM feed for the round held in strCompeSDAPI, keeps a timestamped copy
        ' under a per-day, per-sport, per-competition folder, and parses that copy. If it is
        ' called directly with zero days, the window becomes today only, because the 50-day
        ' default is applied only by the callers.
        Dim urlPar As String
        Dim OutputFilename As String
        Dim OutputPath As String
        Dim strFile As String
        Dim FechaFin As Date
        Dim FechaIni As Date
        Dim szFechaini As String
        Dim szFechaFin As String
        Dim Fecha As String
        Dim FechaDescarga As String
        Dim FechaTemp As Date

        FechaTemp = DateSerial(Year(Today), Month(Today), (Microsoft.VisualBasic.DateAndTime.Day(Today) - DiasAntes))
        szFechaini = String.Format("{0:0000}", FechaTemp.Year) & "-" & String.Format("{0:00}", FechaTemp.Month) & "-" & String.Format("{0:00}", FechaTemp.Day) & "T00:00:00"
        FechaTemp = DateSerial(Year(Today), Month(Today), (Microsoft.VisualBasic.DateAndTime.Day(Today) + DiasDespues))
        szFechaFin = String.Format("{0:0000}", FechaTemp.Year) & "-" & String.Format("{0:00}", FechaTemp.Month) & "-" & String.Format("{0:00}", FechaTemp.Day) & "T00:00:00"

        ' Fecha is yyyyMMdd from local time. FechaDescarga adds -HHmmss, which makes each saved
        ' file name unique to the second.
        Fecha = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & _
        String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & _
        String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)

        FechaDescarga = Fecha + "-" + String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & _
                     String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & _
                     String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

        ' Example layout:
        ' DiscoLocal\Drasara\perform\Gsm\20240310\soccer\123\file_123_20240310-142501.xml. The
        ' first 8 characters of FechaDescarga give the day folder.
        OutputPath = DiscoLocal & "\Drasara\perform\Gsm\" & Mid(FechaDescarga, 1, 8) & "\" & strCompeSDAPI.nbDeporte & "\" & Trim(strCompeSDAPI.idCompe)
        ' CreateDirectory also creates any missing parent folders, so the first download of the
        ' day sets up the whole path.
        If My.Computer.FileSystem.DirectoryExists(RutaLocal(OutputPath)) = False Then
            My.Computer.FileSystem.CreateDirectory(RutaLocal(OutputPath))
        End If

        OutputFilename = OutputPath & "\file_" & Trim(strCompeSDAPI.idCompe) & "_" & FechaDescarga & ".xml"

        '*** Paratido
        urlPar = GsmAccess.urlPar
        ' Placeholders in the configured URL are replaced with case-sensitive matching, so a
        ' template must spell GSM_USER, GSM_PASSWORD, DEPORTE_GSM and ROUND_GSM exactly this way.
        ' The round id comes from the Geca_Gsm row.
        urlPar = Replace(urlPar, "GSM_USER", GsmAccess.user,,, vbBinaryCompare)
        urlPar = Replace(urlPar, "GSM_PASSWORD", GsmAccess.key,,, vbBinaryCompare)
        urlPar = Replace(urlPar, "DEPORTE_GSM", strCompeSDAPI.nbDeporte,,, vbBinaryCompare)
        urlPar = Replace(urlPar, "ROUND_GSM", Trim(strCompeSDAPI.round_id),,, vbBinaryCompare)

        Try
            XmlFileEv = New XmlDocument
            ' With no resolver, external DTDs and entities referenced by the feed are not fetched
            ' while loading.
            XmlFileEv.XmlResolver = Nothing
            ' The feed is written to disk before parsing, and the parser reloads the saved file. A
            ' failure to load, to save, or an uncaught parse error is logged, and the next
            ' competition row is processed.
            XmlFileEv.Load(RutaLocal(urlPar))
            XmlFileEv.Save(RutaLocal(OutputFilename))
            GSM_CargarCalendarioDesdeGsm(OutputFilename, szFechaini, szFechaFin)
        Catch ex As Exception
            Call WriteLog("Error, GSM_ActualizarCalendarioDesdeGsm , Err: " & ex.ToString)
        End Try

    End Sub
    '***                Fichero GSM descargado
    Public Sub GSM_CargarCalendarioDesdeGsm(ByVal szFile As String, ByVal szFechaini As String, ByVal szFechaFin As String)
        ' Parses a saved calendar feed. It reads the first competition and first season into
        ' strCompeSDAPI, then passes each round node, with the date window, to
        ' GSM_CargarCalendario.
        Dim i As Short
        Dim Y As Short
        Dim szFechaUTC As String
        szMensaje = "Deporte: " & strCompeSDAPI.nbDeporte & vbCrLf
        szMensaje = szMensaje & "idSeason Gsm: " & Trim(strCompeSDAPI.idSeasonSDAPI) & vbCrLf

        Try
            XmlFileEv = New XmlDocument
            XmlFileEv.XmlResolver = Nothing
            ' An unreadable or malformed file ends the parse here and leaves strCompeSDAPI as the
            ' caller set it.
            XmlFileEv.Load(RutaLocal(szFile))
        Catch ex As Exception
            Call WriteLog("Error, Gsm_CargarCalendarioDesdeGsm, Err: " & ex.ToString)
            Exit Sub
        End Try
        Try
            XmlEvents = XmlFileEv.SelectNodes("gsmrs/competition")

            '###############################################################
            '####  Xml vacio  ###########################################
            If XmlEvents.Count = 0 Then
                ' A file without a gsmrs/competition node is logged by name and skipped. Only the
                ' first competition node is used.
                Call WriteLog("Gsm_CargarCalendarioDesdeGsm, No hay datos, fichero de descarga: " & szFile)
                Exit Sub
            End If

            strCompeSDAPI.compeSDAPI = Trim(XmlEvents.Item(0).SelectSingleNode("@name").Value)
            szMensaje = szMensaje & "Competición Gsm: " & strCompeSDAPI.compeOE & vbCrLf
            strCompeSDAPI.compeSDAPI = Trim(XmlEvents.Item(0).SelectSingleNode("@name").Value)
            ' The feed's competition id replaces the value that came from the database row.
            strCompeSDAPI.idCompeSDAPI = Trim(XmlEvents.Item(0).SelectSingleNode("@competition_id").Value)
            XmlEvents = Nothing

            XmlEvents = XmlFileEv.SelectNodes("gsmrs/competition/season")
            ' Only the first season is read. A non-numeric season_id throws, and the file is
            ' abandoned.
            strCompeSDAPI.idSeasonSDAPI = CInt(Trim(XmlEvents.Item(0).SelectSingleNode("@season_id").Value))
            strCompeSDAPI.seasonSDAPI = Trim(XmlEvents.Item(0).SelectSingleNode("@name").Value)
            XmlEvents = Nothing
        Catch ex As Exception
            Call WriteLog("Error, Gsm_CargarCalendarioDesdeGsm, Err: " & ex.ToString)
            Exit Sub
        End Try

        Try
            ' Each round gets its own Try, so one bad round is logged and the rest are still
            ' loaded.
            XmlEvents = XmlFileEv.SelectNodes("gsmrs/competition/season/round")
            Y = XmlEvents.Count

            For i = 0 To (XmlEvents.Count - 1)
                Try
                    strCompeSDAPI.round = Trim(XmlEvents.Item(i).SelectSingleNode("@name").Value)
                    ' round and round_id are overwritten with the feed's values for each round.
                    ' Rounds the database did not name are loaded too.
                    strCompeSDAPI.round_id = CInt(Trim(XmlEvents.Item(i).SelectSingleNode("@round_id").Value))
                    szMensaje = szMensaje & "idCompeGarbeto: " & Trim(strCompeSDAPI.idCompe) & vbCrLf
                    szMensaje = szMensaje & "CodFase: " & Trim(strCompeSDAPI.CodFase) & vbCrLf

                    If strCompeSDAPI.idCompe > -1 Then

                        strCompeSDAPI.idCompe = strCompeSDAPI.idCompe

                        ' bPlayoff is set only for idTipoCompe 4 with a positive CodFase. Every
                        ' other case clears it.
                        If strCompeSDAPI.idTipoCompe = 4 And strCompeSDAPI.CodFase > 0 Then
                            strCompeSDAPI.bPlayoff = True
                        Else
                            strCompeSDAPI.bPlayoff = False
                        End If
                        Call GSM_CargarCalendario(XmlEvents.Item(i), szFechaini, szFechaFin)

                    End If

                Catch ex As Exception
                    Call WriteLog("Error, Gsm_CargarCalendarioDesdeGsm, Err: " & ex.ToString)
                End Try
            Next
            ' The document is released after the last round. The round list itself stays in
            ' XmlEvents until the next parse.
            XmlFileEv = Nothing

        Catch ex As Exception
            Call WriteLog("Error, Gsm_CargarCalendarioDesdeGsm, Err: " & ex.ToString)
        End Try

    End Sub
    '***        Calendario
    Public Sub GSM_CargarCalendario(ByVal XmlNd As XmlNode, ByVal szFechaIni As String, ByVal szFechaFin As String)
        ' Loads every match of one round node that falls inside the date window. It builds
        ' strParSDAPI for each match, resolves both teams to local ids, and hands resolved matches
        ' to CasarCalendario_SDAPI_Gs. When any match is accepted, it records the competition as
        ' changed and recalculates its round numbering.
        Dim yNbLoc As String
        Dim yNbVis As String
        Dim yNbComp As String
        Dim yName As String
        Dim yFechaI As String
        Dim yFechaF As String
        Dim szFechaUTC As String
        Dim Dia As Short
        Dim Mes As Short
        Dim Ano As Short
        Dim Dia1 As Short
        Dim Mes1 As Short
        Dim Ano1 As Short
        Dim Hora As Short
        Dim Minuto As Short
        Dim X As Long
        Dim FechaUTC As Date
        Dim FechaIni As Date
        Dim FechaFin As Date
        Dim FechaHora As Date
        Dim HayCalendario As Boolean
        Dim act_date As String
        Dim Y As Integer
        Dim strSubject As String
        Dim CompeCambiadas As String
        Dim blCambio As Boolean
        Dim i As Short


        Dim CodFase As Integer
        Dim intCompeGarbeto As Integer
        Dim CodTipoCompe As Integer

        Try

            ' szMensaje is reset for each round, so the alarm below carries only text added after
            ' this point.
            szMensaje = ""
            blCambio = False
            HayCalendario = False
            '******************************************
            '    recorrer nodos, games
            '******************************************

            xmlPar = XmlNd.SelectNodes("match")
            ' The "match" path is relative and selects only direct match children of this round
            ' node.
            Y = xmlPar.Count

            If Y <> 0 Then
                For i = 0 To (xmlPar.Count - 1)

                    Try


                        ' Resetting first gives each match a clean shared record before any field
                        ' is read.
                        Call ResetStrParSDAPI()
                        ' A missing or non-numeric match_id throws, which skips the match through
                        ' the catch at the end of the loop.
                        strParSDAPI.game_id = CInt(Trim(xmlPar.Item(i).SelectSingleNode("@match_id").Value))

                        ' An empty or text team id becomes -1. A missing attribute makes .Value
                        ' throw on Nothing, which skips the match.
                        If IsNumeric(Trim(xmlPar.Item(i).SelectSingleNode("@team_A_id").Value)) Then
                            strParSDAPI.home_team_id = CInt(Trim(xmlPar.Item(i).SelectSingleNode("@team_A_id").Value))
                        Else
                            strParSDAPI.home_team_id = -1
                        End If
                        If IsNumeric(Trim(xmlPar.Item(i).SelectSingleNode("@team_B_id").Value)) Then
                            strParSDAPI.away_team_id = CInt(Trim(xmlPar.Item(i).SelectSingleNode("@team_B_id").Value))
                        Else
                            strParSDAPI.away_team_id = -1
                        End If


                        ' Matches without two positive feed team ids are skipped silently, with no
                        ' database work and no mail.
                        If strParSDAPI.home_team_id > 0 And strParSDAPI.away_team_id > 0 Then
                            strParSDAPI.home_team = Trim(xmlPar.Item(i).SelectSingleNode("@team_A_name").Value)
                            strParSDAPI.away_team = Trim(xmlPar.Item(i).SelectSingleNode("@team_B_name").Value)

                            Try
                                ' A missing gameweek attribute throws on .Value and a non-numeric
                                ' one fails IsNumeric. Both leave Jornada at 0.
                                If IsNumeric(Trim(xmlPar.Item(i).SelectSingleNode("@gameweek").Value)) Then
                                    strParSDAPI.Jornada = CShort(Trim(xmlPar.Item(i).SelectSingleNode("@gameweek").Value))
                                Else
                                    strParSDAPI.Jornada = 0
                                End If
                            Catch ex As Exception
                                strParSDAPI.Jornada = 0
                            End Try

                            ' The bounds are compared as text, so this works only because both
                            ' sides start yyyy-MM-dd. A bare date equal to the first day sorts
                            ' before the start string, which has a T suffix, and is left out,
                            ' while a bare date on the last day sorts before the end string and is
                            ' kept.
                            If Trim(xmlPar.Item(i).SelectSingleNode("@date_utc").Value) >= szFechaIni And Trim(xmlPar.Item(i).SelectSingleNode("@date_utc").Value) <= szFechaFin Then

                                If Trim(xmlPar.Item(i).SelectSingleNode("@time_utc").Value) = "" Then
                                    ' A missing time gives midnight. Otherwise time_utc is
                                    ' appended after "T", so "18:30:00" gives "<date>T18:30:00".
                                    strParSDAPI.dateUTC = Trim(xmlPar.Item(i).SelectSingleNode("@date_utc").Value) & "T00:00:00"
                                Else
                                    strParSDAPI.dateUTC = Trim(xmlPar.Item(i).SelectSingleNode("@date_utc").Value) & "T" & Trim(xmlPar.Item(i).SelectSingleNode("@time_utc").Value)
                                End If

                                '*** Código Gsm Equipos y estadio
                                Call GSM_GetResultado(xmlPar.Item(i))
                                ' Scores and status are read before the teams are resolved, so the
                                ' record is complete when CasarCalendario_SDAPI_Gs receives it.
                                Call GSM_GetCodigosGsEquipos()

                                ' A match is handed on only when both teams resolved to positive
                                ' local ids. HayCalendario becomes true if any match of the round
                                ' is accepted.
                                If strParSDAPI.idLoc > 0 And strParSDAPI.idVis > 0 Then
                                    blCambio = False
                                    If CasarCalendario_SDAPI_Gs(blCambio) Then
                                        HayCalendario = True
                                    End If

                                Else
                                    ' One mail is sent for each side with a negative local id. A
                                    ' value of exactly 0 passes neither test, so such a match is
                                    ' dropped without a mail.
                                    If strParSDAPI.idLoc < 0 Then
                                        Call Enviarcorreo(odbcMySQL, "", "Importador de Resultados : Elvitra Core: Equipo sin casar.", "idLocGsm =" & Trim(strParSDAPI.home_team_id) & ",  nbLocGsm = " & strParSDAPI.home_team & ",  nbVisGsm = " & strParSDAPI.away_team, Constantes.enumTipoMsg.ElvitraCore)
                                    End If
                                    If strParSDAPI.idVis < 0 Then
                                        Call Enviarcorreo(odbcMySQL, "", "Importador de Resultados : Elvitra Core: Equipo sin casar.", "idVisGsm =" & Trim(strParSDAPI.away_team_id) & ",  nbVisGsm = " & strParSDAPI.away_team, Constantes.enumTipoMsg.ElvitraCore)
                                    End If
                                End If
                            End If

                        End If

                    Catch ex As Exception
                        Call WriteLog("CargarCalendario, GSM, err: " & ex.ToString)
                    End Try

                Next
            End If

            '############################################
            '######## ENVIAR ALARMA ######################

            If szMensaje <> "" Then
                ' The subject uses compeOE. The calendar path keeps the database name there, while
                ' the results path replaces it with the feed name.
                Call Enviarcorreo(odbcMySQL, "", "Importador de Resultados " & strCompeSDAPI.compeOE & ": Partidos que no se han podido casar.", szMensaje, Constantes.enumTipoMsg.ElvitraCore)
            End If

            '###############################################################
            '####  Recolocar ROUND ###########################################
            '############################################################
            If HayCalendario Then

                ' Each changed competition is appended with a trailing comma, for example
                ' "12,45,". An id is skipped when it already appears in the list as a whole entry. The
                ' callers split on commas and drop the empty last element with IsNumeric.
                If InStr("," & SDAPI_CompeticionesCambiadas, "," & Trim(strCompeSDAPI.idCompe) & ",") = 0 Then SDAPI_CompeticionesCambiadas = SDAPI_CompeticionesCambiadas & Trim(strCompeSDAPI.idCompe) & ","

                ' A positive CodFase uses the elimination-league numbering. Without one,
                ' idTipoCompe 4 uses PonerJornadaNBA and every other type falls back to the
                ' elimination-league call with the zero or negative CodFase.
                If strCompeSDAPI.CodFase > 0 Then
                    Call Mdl_FuncionesResultados.PonerJornadaLigaEliminatoria(strCompeSDAPI.idCompe, strCompeSDAPI.CodFase)
                Else
                    If strCompeSDAPI.idTipoCompe = 4 Then
                        Call Mdl_FuncionesResultados.PonerJornadaNBA(strCompeSDAPI.idCompe)
                    Else
                        ' practamente no deberia entrar por aqui.
                        Call Mdl_FuncionesResultados.PonerJornadaLigaEliminatoria(strCompeSDAPI.idCompe, strCompeSDAPI.CodFase)
                    End If
                End If
            End If

        Catch ex As Exception
            Call WriteLog("CargarCalendario, GSM, err: " & ex.ToString)
        End Try
    End Sub
    '********************************************************************
    '*** Obtener codigos GSM de los equipos para tabla Equipos
    '********************************************************************
    Public Sub GSM_GetCodigosGsEquipos()

        ' Looks up the local teams of the current sport whose idEquipoGsm equals either feed team
        ' id and copies id, name, country and stadium into the local or visitor side of
        ' strParSDAPI. A side with no matching row keeps the value ResetStrParSDAPI gave it.
        Dim StrSql As String
        Dim DtEquipo As DataTable
        Dim RowX As Integer
        Dim myDataAdapter As OdbcDataAdapter

        StrSql = "SELECT idEquipo, nbEquipo, Pais, Grupo, idEquipoSDAPI, idEquipoGsm, idEstadio " & _
                 "FROM Equipos " & _
                 "WHERE idDeporte = " & Trim(strCompeSDAPI.idDeporte)
        ' With home 101 and away 202, the filter becomes (idEquipoGsm= 101 OR idEquipoGsm = 202).
        ' The date check in GSM_CargarCalendario runs only after both ids are known to be
        ' positive.
        StrSql = StrSql & " AND " & _
                 " (idEquipoGsm= " & Trim(strParSDAPI.home_team_id) & _
                 "  OR idEquipoGsm = " & Trim(strParSDAPI.away_team_id) & ")"

        DtEquipo = New DataTable
        Try
            myDataAdapter = New OdbcDataAdapter(StrSql, odbcMySQL)
            myDataAdapter.Fill(DtEquipo)
            myDataAdapter.Dispose()
        Catch ex As Exception
            ' A failed query is logged and both sides are left unresolved, so the caller then goes
            ' to the unmatched-team mail branch.
            Call WriteLog("GSM_GetCodigosGsEquipos: SQL sentence " & StrSql & ". ERR: " & ex.ToString)
            Return
        End Try

        myDataAdapter = Nothing

        Try
            ' Rows are split by a single test. A row whose idEquipoGsm equals the home id fills
            ' the local side, and every other row fills the visitor side, so with several non-home
            ' rows the last one wins.
            For RowX = 0 To (DtEquipo.Rows.Count - 1)

                ' A DBNull in idEquipoGsm makes this comparison throw. The catch then skips the
                ' remaining rows for this match.
                If DtEquipo.Rows(RowX).Item("idEquipoGsm") = strParSDAPI.home_team_id Then
                    strParSDAPI.idLoc = DtEquipo.Rows(RowX).Item("idEquipo")
                    strParSDAPI.nbLoc = DtEquipo.Rows(RowX).Item("nbEquipo")
                    strParSDAPI.paisL = DtEquipo.Rows(RowX).Item("Pais")
                    strParSDAPI.idEstadioLoc = DtEquipo.Rows(RowX).Item("idEstadio")
                Else
                    strParSDAPI.idVis = DtEquipo.Rows(RowX).Item("idEquipo")
                    strParSDAPI.nbVis = DtEquipo.Rows(RowX).Item("nbEquipo")
                    strParSDAPI.paisV = DtEquipo.Rows(RowX).Item("Pais")
                    strParSDAPI.idEstadioVis = DtEquipo.Rows(RowX).Item("idEstadio")
                End If

            Next
            ' Reached only when every row was read. An exception leaves the sides filled up to the
            ' failing row.
            DtEquipo = Nothing
        Catch ex As Exception
            Call WriteLog("GSM_GetCodigosGsEquiposs: SQL sentence. ERR: " & ex.ToString)
        End Try

    End Sub
    '###################################################
    '     Resultados de los eventos Gsm
    '####################################################
    Public Function GSM_GetResultado(ByVal XmlNd As XmlNode) As Boolean


        ' Copies the score attributes and the status of one match node into strParSDAPI. Each
        ' attribute is read in its own Try, so a missing one becomes an empty string without
        ' affecting the others. The function always returns True.
        Dim xWk As String
        Dim xMeta As String
        Dim yBaliz As String
        Dim HoraE As Integer
        Dim getGroup As String
        Dim strNb1 As String
        Dim strNb2 As String
        Dim strNb3 As String
        Dim strNb4 As String
        Dim strNb5 As String
        Dim i As Integer
        Dim Buscar As Integer
        Dim Chars() As Char
        Dim Cambio As Boolean
        Dim Borrar As Boolean = False


        GSM_GetResultado = True

        '########## Resultado
        Try
            ' SelectSingleNode returns Nothing for an absent attribute, and .Value then throws,
            ' which is what sends control to the empty-string fallback.
            strParSDAPI.p1s_A = Trim(XmlNd.SelectSingleNode("@p1s_A").Value)
        Catch ex As Exception
            strParSDAPI.p1s_A = ""
        End Try
        Try
            strParSDAPI.p2s_A = Trim(XmlNd.SelectSingleNode("@p2s_A").Value)
        Catch ex As Exception
            strParSDAPI.p2s_A = ""
        End Try
        Try
            strParSDAPI.p3s_A = Trim(XmlNd.SelectSingleNode("@p3s_A").Value)
        Catch ex As Exception
            strParSDAPI.p3s_A = ""
        End Try
        Try
            strParSDAPI.p4s_A = Trim(XmlNd.SelectSingleNode("@p4s_A").Value)
        Catch ex As Exception
            strParSDAPI.p4s_A = ""
        End Try
        Try
            strParSDAPI.ps_A = Trim(XmlNd.SelectSingleNode("@ps_A").Value)
        Catch ex As Exception
            strParSDAPI.ps_A = ""
        End Try
        Try
            strParSDAPI.eps_A = Trim(XmlNd.SelectSingleNode("@eps_A").Value)
        Catch ex As Exception
            strParSDAPI.eps_A = ""
        End Try


        Try
            strParSDAPI.p1s_B = Trim(XmlNd.SelectSingleNode("@p1s_B").Value)
        Catch ex As Exception
            strParSDAPI.p1s_B = ""
        End Try
        Try
            strParSDAPI.p2s_B = Trim(XmlNd.SelectSingleNode("@p2s_B").Value)
        Catch ex As Exception
            strParSDAPI.p2s_B = ""
        End Try
        Try
            strParSDAPI.p3s_B = Trim(XmlNd.SelectSingleNode("@p3s_B").Value)
        Catch ex As Exception
            strParSDAPI.p3s_B = ""
        End Try
        Try
            strParSDAPI.p4s_B = Trim(XmlNd.SelectSingleNode("@p4s_B").Value)
        Catch ex As Exception
            strParSDAPI.p4s_B = ""
        End Try
        Try
            strParSDAPI.ps_B = Trim(XmlNd.SelectSingleNode("@ps_B").Value)
        Catch ex As Exception
            strParSDAPI.ps_B = ""
        End Try
        Try
            strParSDAPI.eps_B = Trim(XmlNd.SelectSingleNode("@eps_B").Value)
        Catch ex As Exception
            strParSDAPI.eps_B = ""
        End Try

        Try
            strParSDAPI.fs_A = Trim(XmlNd.SelectSingleNode("@fs_A").Value)
        Catch ex As Exception
            strParSDAPI.fs_A = ""
        End Try
        Try
            strParSDAPI.fs_B = Trim(XmlNd.SelectSingleNode("@fs_B").Value)
        Catch ex As Exception
            strParSDAPI.fs_B = ""
        End Try


        Try
            ' The status match ignores case. Only PLAYED maps to idEstado 7, and FIXTURE, any
            ' other text or a missing attribute all give 0. The results queries select calendar
            ' rows with idEstado below 7.
            strParSDAPI.status = Trim(XmlNd.SelectSingleNode("@status").Value)
            Select Case UCase(strParSDAPI.status)
                Case "PLAYED" : strParSDAPI.idEstado = 7
                Case "FIXTURE" : strParSDAPI.idEstado = 0

                Case Else
                    strParSDAPI.idEstado = 0

            End Select
        Catch ex As Exception
            strParSDAPI.status = ""
            strParSDAPI.idEstado = 0
        End Try

    End Function

    '*** carga con los resultados de Gsm
    Public Sub GSM_CargarResultados(ByVal DiasAntes As Integer, ByVal DiasDespues As Integer)
        ' Results entry point. It selects competition phases that still have calendar rows below
        ' state 7 inside the date window, downloads each one's round feed through
        ' GSM_ActualizarResultadoRonda, then regenerates files for the competitions that changed.
        Dim StrSql As String
        Dim DtCalend As DataTable
        Dim RowX As Integer
        Dim myDataAdapter As OdbcDataAdapter
        Dim Result() As String
        Dim OriginalFile As String
        Dim i As Short
        Dim F As String
        Dim Msg As String
        Dim szFechaini As String
        Dim szFechaFin As String
        Dim FechaTemp As Date
        Dim strSubject As String
        Dim bBBDD As Boolean = False
        Dim bCorreo As Boolean = False
        Dim FechaIni As String
        Dim FechaFin As String

        ' Cleared so that only competitions changed by this run get their files regenerated.
        Mdl_Globales.SDAPI_CompeticionesCambiadas = ""

        If DiasAntes = 0 Then DiasAntes = 50
        If DiasDespues = 0 Then DiasDespues = 50

        FechaTemp = DateSerial(Year(Today), Month(Today), (Microsoft.VisualBasic.DateAndTime.Day(Today) - DiasAntes))
        szFechaini = String.Format("{0:0000}", FechaTemp.Year) & "-" & String.Format("{0:00}", FechaTemp.Month) & "-" & String.Format("{0:00}", FechaTemp.Day) & "T00:00:00"
        FechaTemp = DateSerial(Year(Today), Month(Today), (Microsoft.VisualBasic.DateAndTime.Day(Today) + DiasDespues))
        szFechaFin = String.Format("{0:0000}", FechaTemp.Year) & "-" & String.Format("{0:00}", FechaTemp.Month) & "-" & String.Format("{0:00}", FechaTemp.Day) & "T00:00:00"


        ' Joining Calendario on idCompe and CodFase means only phases with pending matches in the
        ' window are downloaded. DISTINCT collapses the many calendar rows of a phase into one.
        StrSql = "SELECT DISTINCT CAL.idCompe, CAL.CodFase, COM.idTipoCompe, COM.idDeporte, COM.nbCompe, COM.idCompeGsmUnico, COM.idSeasonGsm, CON.nbConceptoGsm as sportGSM, GEG.idRoundGsm, GEG.nbRoundGsm, GEG.nbSeasonGsm as Grupo, GEG.nbCompeGsm as PuestoEnJuego"
        StrSql = StrSql & " FROM Competiciones COM, Conceptos CON, Geca_Gsm GEG , Calendario CAL "
        StrSql = StrSql & " WHERE COM.idCompeGsmUnico <> ''"
        StrSql = StrSql & " AND COM.opcResultados = " & Trim(Mdl_Gsm_Elvitra.enumTipo_Opcion_Web.GSM)
        StrSql = StrSql & " AND CAL.idCompe = COM.idCompe"
        StrSql = StrSql & " AND COM.idEstado = 0"
        StrSql = StrSql & " AND CAL.idEstado < 7"
        ' The window bounds are quoted as yyyy-MM-ddT00:00:00 text against FechaUTC, using the
        ' same start and end days computed above.
        StrSql = StrSql & " AND CAL.FechaUTC >= '" & szFechaini & "'"
        StrSql = StrSql & " AND CAL.FechaUTC <= '" & szFechaFin & "'"
        StrSql = StrSql & " AND CON.idTipo = 4"
        StrSql = StrSql & " AND CON.idConcepto = COM.idDeporte"
        StrSql = StrSql & " AND GEG.idCompeGsm = 99999"
        StrSql = StrSql & " AND COM.idCompe = GEG.idCompe"
        StrSql = StrSql & " AND CAL.CodFase = GEG.CodFase"
        StrSql = StrSql & " ORDER BY COM.idCompeSDAPI, COM.idDeporte ,COM.idCompe"


        DtCalend = New DataTable
        Try
            myDataAdapter = New OdbcDataAdapter(StrSql, odbcMySQL)
            myDataAdapter.Fill(DtCalend)
            myDataAdapter.Dispose()
        Catch ex As Exception
            Call WriteLog("GSM_ActualizarCalendario: SQL sentence " & StrSql & ". ERR: " & ex.ToString)
            Return
        End Try
        myDataAdapter = Nothing
        Try
            For RowX = 0 To (DtCalend.Rows.Count - 1)
                Try
                    ' The same field mapping as the calendar entry point. Here CodFase comes from
                    ' the calendar row instead of from Geca_Gsm.
                    strCompeSDAPI.idCompe = CType(Trim(DtCalend.Rows(RowX).Item("idCompe")), String)
                    strCompeSDAPI.CodFase = CType(Trim(DtCalend.Rows(RowX).Item("CodFase")), Short)
                    strCompeSDAPI.round_id = CType(Trim(DtCalend.Rows(RowX).Item("idRoundGsm")), Integer)
                    strCompeSDAPI.round = CType(Trim(DtCalend.Rows(RowX).Item("nbRoundGsm")), String)
                    strCompeSDAPI.idTipoCompe = CType(Trim(DtCalend.Rows(RowX).Item("idTipoCompe")), String)
                    strCompeSDAPI.compeOE = CType(Trim(DtCalend.Rows(RowX).Item("nbCompe")), String)
                    strCompeSDAPI.idDeporte = CType(Trim(DtCalend.Rows(RowX).Item("idDeporte")), String)
                    strCompeSDAPI.nbDeporte = CType(Trim(DtCalend.Rows(RowX).Item("sportGSM")), String)
                    strCompeSDAPI.idCompeSDAPI = CType(Trim(DtCalend.Rows(RowX).Item("idCompeGsmUnico")), String)
                    strCompeSDAPI.idSeasonSDAPI = CType(Trim(DtCalend.Rows(RowX).Item("idSeasonGsm")), String)
                    strCompeSDAPI.seasonSDAPI = ""
                    strCompeSDAPI.compeSDAPI = ""
                    ' A failure in one row is logged here, and the next phase is still processed.
                    GSM_ActualizarResultadoRonda(DiasAntes, DiasDespues)

                Catch ex As Exception
                    Call WriteLog("GSM_CargarResultados, Error: " & ex.ToString)

                End Try

            Next

            '**************************************************
            'Generar calendario para las competiciones cambiadas

            If SDAPI_CompeticionesCambiadas <> "" Then
                ' The same CAL-then-CSF generation as the calendar entry point. Each id's failure
                ' is logged separately.
                Result = Split(SDAPI_CompeticionesCambiadas, ",", , vbBinaryCompare)
                For i = 0 To UBound(Result)
                    If IsNumeric(Result(i)) Then
                        OriginalFile = "COM=" & Trim(Result(i))
                        F = ""
                        Try
                            Call Generar_Fichero_Para_Envio_Automatico(odbcMySQL, Trim(Result(i)), "CAL", OriginalFile)
                            Call Generar_Fichero_Para_Envio_Automatico(odbcMySQL, Trim(Result(i)), "CSF", OriginalFile)
                        Catch ex As Exception
                            Call WriteLog("GSM_CargarResultados, Error: " & ex.ToString)
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
            Call WriteLog("GSM_CargarResultados, Sql = " & StrSql & ". Error: " & ex.ToString)
        End Try
    End Sub
    '*** Descargar xml RESULTADOS desde GSM
    Public Sub GSM_ActualizarResultadoRonda(ByVal DiasAntes As Int32, ByVal DiasDespues As Integer)
        ' Downloads the round feed for results. It uses the same folder layout, the same file
        ' naming and the same URL template as the calendar download, so both kinds of download for
        ' a competition go to the same day folder.
        Dim urlPar As String
        Dim OutputFilename As String
        Dim OutputPath As String
        Dim strFile As String
        Dim FechaFin As Date
        Dim FechaIni As Date
        Dim szFechaini As String
        Dim szFechaFin As String
        Dim Fecha As String
        Dim FechaDescarga As String
        Dim FechaTemp As Date

        FechaTemp = DateSerial(Year(Today), Month(Today), (Microsoft.VisualBasic.DateAndTime.Day(Today) - DiasAntes))
        ' The window is rebuilt from the values the caller passes in, which the entry points have
        ' already defaulted from zero to 50.
        szFechaini = String.Format("{0:0000}", FechaTemp.Year) & "-" & String.Format("{0:00}", FechaTemp.Month) & "-" & String.Format("{0:00}", FechaTemp.Day) & "T00:00:00"
        FechaTemp = DateSerial(Year(Today), Month(Today), (Microsoft.VisualBasic.DateAndTime.Day(Today) + DiasDespues))
        szFechaFin = String.Format("{0:0000}", FechaTemp.Year) & "-" & String.Format("{0:00}", FechaTemp.Month) & "-" & String.Format("{0:00}", FechaTemp.Day) & "T00:00:00"


        Fecha = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & _
        String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & _
        String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)

        FechaDescarga = Fecha + "-" + String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & _
                     String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & _
                     String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

        OutputPath = DiscoLocal & "\Drasara\perform\Gsm\" & Mid(FechaDescarga, 1, 8) & "\" & strCompeSDAPI.nbDeporte & "\" & Trim(strCompeSDAPI.idCompe)
        If My.Computer.FileSystem.DirectoryExists(RutaLocal(OutputPath)) = False Then
            My.Computer.FileSystem.CreateDirectory(RutaLocal(OutputPath))
        End If

        OutputFilename = OutputPath & "\file_" & Trim(strCompeSDAPI.idCompe) & "_" & FechaDescarga & ".xml"

        '*** Resultado
        urlPar = GsmAccess.urlPar
        ' The same case-sensitive placeholder substitution as the calendar download. The round
        ' comes from the shared record set by the caller.
        urlPar = Replace(urlPar, "GSM_USER", GsmAccess.user,,, vbBinaryCompare)
        urlPar = Replace(urlPar, "GSM_PASSWORD", GsmAccess.key,,, vbBinaryCompare)
        urlPar = Replace(urlPar, "DEPORTE_GSM", strCompeSDAPI.nbDeporte,,, vbBinaryCompare)
        urlPar = Replace(urlPar, "ROUND_GSM", Trim(strCompeSDAPI.round_id),,, vbBinaryCompare)

        Try
            XmlFileEv = New XmlDocument
            ' Resolution of external DTDs and entities is turned off before loading the remote
            ' feed.
            XmlFileEv.XmlResolver = Nothing
            XmlFileEv.Load(RutaLocal(urlPar))
            XmlFileEv.Save(RutaLocal(OutputFilename))
            ' The saved copy, not the live response, is what Gsm_ActualizarResultados parses.
            Gsm_ActualizarResultados(OutputFilename, szFechaini, szFechaFin)
        Catch ex As Exception
            Call WriteLog("Error, GSM_ActualizarResultadoRonda , Err: " & ex.ToString)
        End Try

    End Sub
    '***             Fichero  GSM descargado
    Public Sub Gsm_ActualizarResultados(ByVal szFile As String, ByVal FechaIni As String, ByVal FechaFin As String)
        ' Parses a saved results feed the same way as GSM_CargarCalendarioDesdeGsm and sends every
        ' round through GSM_CargarCalendario. It has no separate empty-file check: a missing
        ' competition node fails at Item(0) and ends the file through the catch.
        Dim i As Short
        Dim Y As Short
        szMensaje = "Deporte: " & strCompeSDAPI.nbDeporte & vbCrLf
        szMensaje = szMensaje & "idSeason Gsm: " & Trim(strCompeSDAPI.idSeasonSDAPI) & vbCrLf

        Try
            XmlFileEv = New XmlDocument
            XmlFileEv.XmlResolver = Nothing
            XmlFileEv.Load(RutaLocal(szFile))
        Catch ex As Exception
            Call WriteLog("Error, Gsm_ActualizarResultados, Err: " & ex.ToString)
            Exit Sub
        End Try
        Try
            XmlEvents = XmlFileEv.SelectNodes("gsmrs/competition")

            ' compeOE is replaced by the feed's competition name here, whereas the calendar path
            ' keeps the database name.
            strCompeSDAPI.compeOE = Trim(XmlEvents.Item(0).SelectSingleNode("@name").Value)
            szMensaje = szMensaje & "Competición Gsm: " & Trim(strCompeSDAPI.compeSDAPI) & vbCrLf
            strCompeSDAPI.compeSDAPI = Trim(XmlEvents.Item(0).SelectSingleNode("@name").Value)
            ' A non-numeric competition_id throws, which abandons this file.
            strCompeSDAPI.idCompeSDAPI = CInt(Trim(XmlEvents.Item(0).SelectSingleNode("@competition_id").Value))
            XmlEvents = Nothing

            XmlEvents = XmlFileEv.SelectNodes("gsmrs/competition/season")
            ' Only the first season is used, and its id must be numeric.
            strCompeSDAPI.idSeasonSDAPI = CInt(Trim(XmlEvents.Item(0).SelectSingleNode("@season_id").Value))
            strCompeSDAPI.seasonSDAPI = Trim(XmlEvents.Item(0).SelectSingleNode("@name").Value)
            XmlEvents = Nothing
        Catch ex As Exception
            ' A missing competition or season is logged and ends this file.
            Call WriteLog("Error, Gsm_ActualizarResultados,  Fichero: " & szFile & ", Err: " & ex.ToString)
            Exit Sub
        End Try

        Try
            XmlEvents = XmlFileEv.SelectNodes("gsmrs/competition/season/round")
            Y = XmlEvents.Count

            ' Rounds are processed one by one. A failure is logged with the round index and file
            ' name, and the remaining rounds are still processed.
            For i = 0 To (XmlEvents.Count - 1)
                Try
                    strCompeSDAPI.round = Trim(XmlEvents.Item(i).SelectSingleNode("@name").Value)
                    strCompeSDAPI.round_id = CInt(Trim(XmlEvents.Item(i).SelectSingleNode("@round_id").Value))
                    szMensaje = szMensaje & "idCompeGarbeto: " & Trim(strCompeSDAPI.idCompe) & vbCrLf
                    szMensaje = szMensaje & "CodFase: " & Trim(strCompeSDAPI.CodFase) & vbCrLf

                    If strCompeSDAPI.idCompe > -1 Then

                        strCompeSDAPI.idCompe = strCompeSDAPI.idCompe

                        ' The same playoff rule as the calendar parse: bPlayoff is true only for
                        ' idTipoCompe 4 with a positive CodFase.
                        If strCompeSDAPI.idTipoCompe = 4 And strCompeSDAPI.CodFase > 0 Then
                            strCompeSDAPI.bPlayoff = True
                        Else
                            strCompeSDAPI.bPlayoff = False
                        End If
                        Call GSM_CargarCalendario(XmlEvents.Item(i), FechaIni, FechaFin)
                    End If

                Catch ex As Exception
                    Call WriteLog("Error, GSM_ActualizarResultados, Procesando una ronda, nº ronda: " & Trim(i) & " Fichero: " & szFile & ", Err: " & ex.ToString)
                End Try
            Next
            ' The document is released once every round has been handed on.
            XmlFileEv = Nothing

        Catch ex As Exception
            Call WriteLog("Error, GSM_ActualizarResultados,  Fichero: " & szFile & ", Err: " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' A results entry point that runs the same query as GSM_CargarResultados without the
    ''' PuestoEnJuego column. The rows are not wrapped in a Try of their own, so an exception while
    ''' filling one row jumps to the outer catch. That ends the loop and also skips file generation
    ''' for competitions already marked as changed.
    ''' </summary>
    Public Sub CargarResultadosGSM(ByVal DiasAntes As Integer, ByVal DiasDespues As Integer)
        Dim StrSql As String
        Dim DtCalend As DataTable
        Dim RowX As Integer
        Dim myDataAdapter As OdbcDataAdapter
        Dim Result() As String
        Dim OriginalFile As String
        Dim i As Short
        Dim F As String
        Dim Msg As String
        Dim szFechaini As String
        Dim szFechaFin As String
        Dim FechaTemp As Date
        Dim strSubject As String
        Dim bBBDD As Boolean = False
        Dim bCorreo As Boolean = False
        Dim FechaIni As String
        Dim FechaFin As String

        ' Cleared so that the file generation below covers only this run.
        Mdl_Globales.SDAPI_CompeticionesCambiadas = ""

        ' Zero again means 50 days on that side, and the date strings are built as in the other
        ' entry points.
        If DiasAntes = 0 Then DiasAntes = 50
        If DiasDespues = 0 Then DiasDespues = 50

        FechaTemp = DateSerial(Year(Today), Month(Today), (Microsoft.VisualBasic.DateAndTime.Day(Today) - DiasAntes))
        szFechaini = String.Format("{0:0000}", FechaTemp.Year) & "-" & String.Format("{0:00}", FechaTemp.Month) & "-" & String.Format("{0:00}", FechaTemp.Day) & "T00:00:00"
        FechaTemp = DateSerial(Year(Today), Month(Today), (Microsoft.VisualBasic.DateAndTime.Day(Today) + DiasDespues))
        szFechaFin = String.Format("{0:0000}", FechaTemp.Year) & "-" & String.Format("{0:00}", FechaTemp.Month) & "-" & String.Format("{0:00}", FechaTemp.Day) & "T00:00:00"

        StrSql = "SELECT DISTINCT CAL.idCompe, CAL.CodFase, COM.idTipoCompe, COM.idDeporte, COM.nbCompe, COM.idCompeGsmUnico, COM.idSeasonGsm, CON.nbConceptoGsm as sportGSM, GEG.idRoundGsm, GEG.nbRoundGsm, GEG.nbSeasonGsm as Grupo"
        StrSql = StrSql & " FROM Competiciones COM, Conceptos CON, Geca_Gsm GEG , Calendario CAL "
        StrSql = StrSql & " WHERE COM.idCompeGsmUnico <> ''"
        StrSql = StrSql & " AND COM.opcResultados = " & Trim(Mdl_Gsm_Elvitra.enumTipo_Opcion_Web.GSM)
        StrSql = StrSql & " AND CAL.idCompe = COM.idCompe"
        StrSql = StrSql & " AND COM.idEstado = 0"
        StrSql = StrSql & " AND CAL.idEstado < 7"
        StrSql = StrSql & " AND CAL.FechaUTC >= '" & szFechaini & "'"
        StrSql = StrSql & " AND CAL.FechaUTC <= '" & szFechaFin & "'"
        StrSql = StrSql & " AND CON.idTipo = 4"
        StrSql = StrSql & " AND CON.idConcepto = COM.idDeporte"
        StrSql = StrSql & " AND GEG.idCompeGsm = 99999"
        StrSql = StrSql & " AND COM.idCompe = GEG.idCompe"
        StrSql = StrSql & " AND CAL.CodFase = GEG.CodFase"
        StrSql = StrSql & " ORDER BY COM.idCompeSDAPI, COM.idDeporte ,COM.idCompe"

        DtCalend = New DataTable
        Try
            myDataAdapter = New OdbcDataAdapter(StrSql, odbcMySQL)
            myDataAdapter.Fill(DtCalend)
            myDataAdapter.Dispose()
        Catch ex As Exception
            Call WriteLog(" CargarResultadosGSM: SQL sentence " & StrSql & ". ERR: " & ex.ToString)
            Return
        End Try
        myDataAdapter = Nothing

        Try

            ' Each row overwrites the shared strCompeSDAPI. Nothing here catches an error per row.
            For RowX = 0 To (DtCalend.Rows.Count - 1)
                strCompeSDAPI.idCompe = CType(Trim(DtCalend.Rows(RowX).Item("idCompe")), String)
                strCompeSDAPI.CodFase = CType(Trim(DtCalend.Rows(RowX).Item("CodFase")), Short)
                strCompeSDAPI.round_id = CType(Trim(DtCalend.Rows(RowX).Item("idRoundGsm")), Integer)
                strCompeSDAPI.round = CType(Trim(DtCalend.Rows(RowX).Item("nbRoundGsm")), String)
                strCompeSDAPI.idTipoCompe = CType(Trim(DtCalend.Rows(RowX).Item("idTipoCompe")), String)
                strCompeSDAPI.compeOE = CType(Trim(DtCalend.Rows(RowX).Item("nbCompe")), String)
                strCompeSDAPI.idDeporte = CType(Trim(DtCalend.Rows(RowX).Item("idDeporte")), String)
                strCompeSDAPI.nbDeporte = CType(Trim(DtCalend.Rows(RowX).Item("sportGSM")), String)
                strCompeSDAPI.idCompeSDAPI = CType(Trim(DtCalend.Rows(RowX).Item("idCompeGsmUnico")), String)
                strCompeSDAPI.idSeasonSDAPI = CType(Trim(DtCalend.Rows(RowX).Item("idSeasonGsm")), String)
                strCompeSDAPI.seasonSDAPI = ""
                strCompeSDAPI.compeSDAPI = ""

                '**************
                'Llamada a la funcion que genera los resultados
                '*************
                GSM_ActualizarResultadoRonda(DiasAntes, DiasDespues)
            Next

            '**************************************************
            'Generar calendario para las competiciones cambiadas
            '**************************************************

            If SDAPI_CompeticionesCambiadas <> "" Then
                ' The same CAL-then-CSF generation, one Try for each id, with the error logged
                ' under this routine's name.
                Result = Split(SDAPI_CompeticionesCambiadas, ",", , vbBinaryCompare)
                For i = 0 To UBound(Result)
                    If IsNumeric(Result(i)) Then
                        OriginalFile = "COM=" & Trim(Result(i))
                        F = ""
                        Try
                            Call Generar_Fichero_Para_Envio_Automatico(odbcMySQL, Trim(Result(i)), "CAL", OriginalFile)
                            Call Generar_Fichero_Para_Envio_Automatico(odbcMySQL, Trim(Result(i)), "CSF", OriginalFile)
                        Catch ex As Exception
                            Call WriteLog("CargarResultadosGSM, Generando calendario (CNC), err:" & ex.ToString)
                        End Try
                    End If
                Next
            End If

        Catch ex As Exception
            Call WriteLog("CargarResultadosGSM, Generando calendario (CNC), err:" & ex.ToString)
        End Try
    End Sub

    '**************************
    'Funcion para ver el formato de fechas que teine que ajustar GSM
    '**********************************************************

    Public Sub PruebaFecha()
        ' Logs the window strings for a window of 20 days back and 10 days ahead on the GMT clock,
        ' unlike the other routines, which use local Today. DateSerial rolls day overflow into the
        ' next or previous month, so a day of 28 plus 10 gives a date early in the following
        ' month.
        Dim strFechaI As String
        Dim strFechaF As String
        Dim FechaIni As Date
        Dim FechaFin As Date
        strFechaF = ""
        ' Each GmtTime read samples the clock again. The end date is built before the start date,
        ' and only the two strings are written to the log.
        FechaFin = DateSerial(My.Computer.Clock.GmtTime.Year, My.Computer.Clock.GmtTime.Month, My.Computer.Clock.GmtTime.Day + 10)
        FechaIni = DateSerial(My.Computer.Clock.GmtTime.Year, My.Computer.Clock.GmtTime.Month, My.Computer.Clock.GmtTime.Day - 20)

        strFechaI = String.Format("{0:0000}", FechaIni.Year) & "-" & String.Format("{0:00}", FechaIni.Month) & "-" & String.Format("{0:00}", FechaIni.Day) & "T00:00:00"
        strFechaF = String.Format("{0:0000}", FechaFin.Year) & "-" & String.Format("{0:00}", FechaFin.Month) & "-" & String.Format("{0:00}", FechaFin.Day) & "T00:00:00"

        Call WriteLog("Fecha Desde:" & strFechaI)
        Call WriteLog("Fecha Hasta:" & strFechaF)

    End Sub
End Module
