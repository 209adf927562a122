' Downloads paged XML match lists from the SDAPI feed and writes them into the local MySQL
' calendar, in two flows that share module-level state. In the calendar flow,
' CargarCalendariosCompeticionesSDAPI3 reads the configured competitions and their phase mappings,
' CargarCalendarioSDAPI pages through the feed until a page is empty or fails, and
' SDAPI_CargarGrupoDePartidos matches each fixture to a calendar row. The results flow runs
' CargarResultadosSDAPI, then CargarResultadosCompeFase, then CargarGrupoDeResultadosSDAPI_2 in
' the same way to update scores and states of unfinished fixtures in a recent window. Both flows
' hand the current competition and match to each other through the globals strCompeSDAPI and
' strParSDAPI, so those must be filled before each call down the chain. Changed competition ids
' collect in comma-terminated text lists such as SDAPI_CompeticionesCambiadas, which the top-level
' routines split afterwards to reload standings and regenerate the CAL, CSF and CRF output files.
Imports System.Net

Module Mdl_SDAPI

    ''' <summary>
    ''' Document for the page currently being processed, shared by both download loops; each loop
    ''' replaces it with a new document before a page and sets it to Nothing after, so it only holds
    ''' meaningful data inside one loop iteration.
    ''' </summary>
    Dim XmlFileEv As Xml.XmlDocument
    ''' <summary>
    ''' Match nodes of the current page, used by the loops only to test whether the page is empty;
    ''' the group loaders select the match nodes again from the document they are given.
    ''' </summary>
    Dim XmlEvents As Xml.XmlNodeList

    ''' <summary>
    ''' Loads fixtures for every competition configured for SDAPI results, one database row per
    ''' competition, choosing for each between one download per phase stage and one download for the
    ''' whole competition. nDiasDesde and nDiasHasta are passed on as the days before and after
    ''' today (GMT) for CargarCalendarioSDAPI's date window. Nothing is done when bConexionMySql is
    ''' False.
    ''' </summary>
    Public Sub CargarCalendariosCompeticionesSDAPI3(ByVal nDiasDesde As Integer, ByVal nDiasHasta As Integer)

        Dim fechaB, fechaD As Date

        Dim dt1, dt As DataTable
        Dim stfechaD, stFechaB As String
        Dim iRow As Integer
        Dim jRow As Integer
        Dim cont As Integer

        Dim sqlda As Odbc.OdbcDataAdapter
        Dim vcompe() As String
        Dim sql As String
        Dim szTema As String
        Dim szFile As String

        Dim Año As Integer = My.Computer.Clock.GmtTime.Year
        Dim Mes As Integer = My.Computer.Clock.GmtTime.Month

        ' DateSerial normalises an out-of-range day, so days past the month end roll into the next
        ' month: on day 28 of a 30-day month with nDiasHasta = 5 the day argument is 33 and the
        ' result is day 3 of the following month; a negative day rolls back into the previous
        ' month the same way.
        fechaB = DateSerial(Año, Mes, My.Computer.Clock.GmtTime.Day + nDiasHasta)
        fechaD = DateSerial(My.Computer.Clock.GmtTime.Year, My.Computer.Clock.GmtTime.Month, My.Computer.Clock.GmtTime.Day - nDiasDesde)

        ' ISO-style text, yyyy-MM-ddT00:00:00, so that text comparison orders the values like
        ' dates; CargarCalendarioSDAPI builds its own bounds from the same day counts.
        stfechaD = Format(fechaD.Year, "0000") & "-" & Format(fechaD.Month, "00") & "-" & Format(fechaD.Day, "00") & "T00:00:00"
        stFechaB = Format(fechaB.Year, "0000") & "-" & Format(fechaB.Month, "00") & "-" & Format(fechaB.Day, "00") & "T00:00:00"

        'Cargamos los calendarios a nivel de fase
        If bConexionMySql = True Then
            Try

                ' One row per competition with an SDAPI id, result option 5 and state 0, joined to
                ' the concept of type 34 whose id equals the sport; that concept's name
                ' (sportSDAPI) is what later replaces the SPORT placeholder in the feed URL.
                sql = "SELECT COM.idCompe, COM.idTipoCompe, COM.idCompeSDAPI, COM.idDeporte, COM.nbCompe, CON.nbConcepto as sportSDAPI"
                sql = sql & " FROM Competiciones COM, Conceptos CON "
                sql = sql & " WHERE COM.idCompeSDAPI <> ''"
                sql = sql & " AND COM.opcResultados = " & Trim(CStr(5))
                sql = sql & " AND COM.idEstado = 0"
                sql = sql & " AND CON.idTipo = 34"
                sql = sql & " AND CON.idConcepto = COM.idDeporte"

                sql = sql & " ORDER  BY COM.idCompe, COM.idDeporte, COM.Division"

                dt1 = New DataTable
                Try
                    ' If this query fails the routine ends here with only a log entry, so no
                    ' competition is loaded in this run.
                    sqlda = New Odbc.OdbcDataAdapter(sql, odbcMySQL)
                    sqlda.Fill(dt1)
                    sqlda.Dispose()
                Catch ex As Exception
                    WriteLog("CargarCalendariosCompeticionesSDAPI3: SQL sentence " & sql & ". ERR: " & ex.ToString)
                    Exit Sub
                End Try
                sqlda = Nothing

                Try
                    For iRow = 0 To dt1.Rows.Count - 1

                        ' Both shared structures are cleared before each competition so phase
                        ' entries and fields from the previous competition cannot leak into this
                        ' one; every assignment below must come after the reset.
                        ResetArrayFasesStages()

                        ResetStrSDAPI()
                        strCompeSDAPI.idCompeSDAPI = Trim(dt1.Rows(iRow).Item("idCompeSDAPI"))
                        strCompeSDAPI.idDeporte = Trim(dt1.Rows(iRow).Item("idDeporte"))
                        strCompeSDAPI.nbDeporte = Trim(dt1.Rows(iRow).Item("sportSDAPI"))
                        strCompeSDAPI.idCompe = dt1.Rows(iRow).Item("idCompe")
                        strCompeSDAPI.CodFase = -1
                        strCompeSDAPI.compeOE = dt1.Rows(iRow).Item("nbCompe")
                        strCompeSDAPI.idTipoCompe = dt1.Rows(iRow).Item("idTipoCompe")
                        strCompeSDAPI.stage = ""
                        strCompeSDAPI.Grupo = ""
                        ' This count decides the download mode further down: zero means one
                        ' request per phase with that phase's stage, above zero means a single
                        ' request with no stage after the phase loop, and a negative value means
                        ' no request at all for this competition.
                        strCompeSDAPI.NumberOdStagesSinID = GetNumberOfFasesSinStageId(dt1.Rows(iRow).Item("idCompe"))

                        ' Reads this competition's phase mapping rows from Geca_Gsm (those with
                        ' idCompeGsm = 99999), highest CodFase first, renaming columns to the
                        ' meanings the SDAPI code uses, for example idRoundGsm as PuestoEnJuego
                        ' and idSeasonGsm as WeekValida.
                        sql = "SELECT CodFase, nbRoundGsm as nbStage, stageSDAPI as Stage, nbSeasonGsm as Grupo, nbCompeGsm as nbCompeSADAPI, nbCompeGsm as GrupoSDAPI, idRoundGsm as PuestoEnJuego,  idSeasonGsm as WeekValida"
                        sql = sql & " FROM Geca_Gsm "
                        sql = sql & " WHERE idCompeSDAPI = ?"
                        sql = sql & " AND idCompe = ?"
                        sql = sql & " AND idCompeGsm = 99999"

                        sql = sql & " ORDER  BY CodFase DESC"

                        dt = New DataTable
                        Try
                            sqlda = New Odbc.OdbcDataAdapter(sql, odbcMySQL)
                            ' ODBC parameters are positional: the names given here are ignored and
                            ' the values bind to the ? marks in the order they are added, so
                            ' idCompeSDAPI must be added before idCompe to match the WHERE clause.
                            sqlda.SelectCommand.Parameters.AddWithValue("idCompeSDAPI", Trim(dt1.Rows(iRow).Item("idCompeSDAPI")))
                            sqlda.SelectCommand.Parameters.AddWithValue("idCompe", Trim(dt1.Rows(iRow).Item("idCompe")))
                            sqlda.Fill(dt)
                            sqlda.Dispose()
                        Catch ex As Exception
                            WriteLog("CargarCalendariosCompeticionesSDAPI3: SQL sentence " & sql & ". ERR: " & ex.ToString)
                            Exit Sub
                        End Try
                        sqlda = Nothing

                        cont = 0

                        ' cont indexes arrFasesStages from 0 in row order, so arrFasesStages(cont)
                        ' is always the phase of the current row; strCompeSDAPI.compeSDAPI ends up
                        ' holding the name from the last row read.
                        For jRow = 0 To dt.Rows.Count - 1

                            strCompeSDAPI.compeSDAPI = dt.Rows(jRow).Item("nbCompeSADAPI")
                            arrFasesStages(cont).idFaseGeca = dt.Rows(jRow).Item("CodFase")
                            arrFasesStages(cont).nbStage = dt.Rows(jRow).Item("nbStage")
                            arrFasesStages(cont).stage = dt.Rows(jRow).Item("Stage")
                            arrFasesStages(cont).Grupo = dt.Rows(jRow).Item("Grupo")
                            arrFasesStages(cont).GrupoSDAPI = Trim(dt.Rows(jRow).Item("GrupoSDAPI"))
                            arrFasesStages(cont).PuestoEnJuego = dt.Rows(jRow).Item("PuestoEnJuego")
                            arrFasesStages(cont).WeekValida = dt.Rows(jRow).Item("WeekValida")

                            ' Per-phase mode: each phase's stage is fetched right after its entry
                            ' in arrFasesStages is filled, before the next phase row is copied.
                            If strCompeSDAPI.NumberOdStagesSinID = 0 Then
                                CargarCalendarioSDAPI(dt1.Rows(iRow).Item("idDeporte"), dt1.Rows(iRow).Item("sportSDAPI"), dt1.Rows(iRow).Item("idCompeSDAPI"), nDiasDesde, nDiasHasta, arrFasesStages(cont).stage, True)
                            End If

                            cont = cont + 1

                        Next

                        dt = Nothing

                        ' Whole-competition mode: with an empty stage CargarCalendarioSDAPI
                        ' requests every page of the competition without a stage filter.
                        If strCompeSDAPI.NumberOdStagesSinID > 0 Then
                            CargarCalendarioSDAPI(dt1.Rows(iRow).Item("idDeporte"), dt1.Rows(iRow).Item("sportSDAPI"), dt1.Rows(iRow).Item("idCompeSDAPI"), nDiasDesde, nDiasHasta, "", True)
                        End If

                    Next
                    dt1 = Nothing
                Catch ex As Exception
                    ' Because the Try wraps the whole For, a failure in one competition also skips
                    ' all remaining competitions; the log records the row index and competition
                    ' name to locate it.
                    WriteLog("CargarCalendariosCompeticionesSDAPI3. iRow = " & Trim(iRow) & ", dt1.Rows.Count - 1= " & Trim(dt1.Rows.Count - 1) & " nbcompe = " & strCompeSDAPI.compeOE & " ERR: " & ex.ToString)
                End Try

                ' SDAPI_CompeticionesCambiadas is appended to by SDAPI_CargarGrupoDePartidos
                ' during the downloads above and is not cleared in this routine, so any ids it
                ' already held before this call are processed here too.
                If SDAPI_CompeticionesCambiadas <> "" Then
                    ' The list ends with a comma, so Split returns a final empty element that
                    ' IsNumeric rejects below; for "12,40," the elements are 12, 40 and an empty
                    ' string.
                    vcompe = Split(SDAPI_CompeticionesCambiadas, ",")

                    ' Standings are reloaded for the whole list in one call before the
                    ' per-competition output files are regenerated.
                    ImportClfCompeticionesCambiadas(SDAPI_CompeticionesCambiadas)

                    For cont = 0 To UBound(vcompe)

                        If IsNumeric(vcompe(cont)) Then
                            'Regenerando el fichero de calendarios de la competición
                            szTema = "COM=" & Trim(vcompe(cont))
                            szFile = ""

                            Try
                                ' CAL is regenerated before CSF for each id; an error from either
                                ' is discarded, so one competition's failure does not stop the
                                ' rest of the list.
                                Generar_Fichero_Para_Envio_Automatico(odbcMySQL, Trim(vcompe(cont)), "CAL", szTema)
                                Generar_Fichero_Para_Envio_Automatico(odbcMySQL, Trim(vcompe(cont)), "CSF", szTema)
                            Catch ex As Exception
                            End Try

                        End If

                    Next

                End If
            Catch ex As Exception
                ' Catches anything the inner blocks do not handle, including failures while
                ' reloading standings, and only logs it.
                WriteLog("CargarCalendariosCompeticionesSDAPI3. ERR: " & ex.ToString)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Fetches every page of one SDAPI competition's fixture list, optionally narrowed to one stage
    ''' and to a date window, saves each page to disk and hands its matches to
    ''' SDAPI_CargarGrupoDePartidos. It relies on strCompeSDAPI already holding the competition set
    ''' by the caller and stores the date bounds there for the loader. After the last page it mails
    ''' the unmatched fixtures and renumbers rounds for competitions that gained fixtures.
    ''' </summary>
    Public Sub CargarCalendarioSDAPI(ByVal idDeporte As Short, ByVal sport As String, ByVal idCompeSDAPI As String, ByVal nDiasAntes As Short, ByVal NDiasDespues As Short, ByVal stage As String, ByVal bGenerarXml As Boolean)

        Dim bCargado As Boolean
        Dim fechaini As Date
        Dim fechafin As Date
        Dim stfechaD As String
        Dim stFechaB As String
        Dim cbody As String
        Dim HttpWRes As HttpWebResponse = Nothing
        Dim i As Short
        Dim ifile As Short
        Dim path As String
        Dim vcompe() As String
        Dim sql As String = ""
        Dim cFaseTipo As String = "Calendario"
        Dim szFile, szUrl As String
        Dim bFinCarga As Boolean
        Dim err As WebException
        Dim stPages As String

        Dim bComprobarFecha As Boolean
        Dim bComprobarStage As Boolean

        ' Sports in the first group get both the stage and the date filter in the URL, the second
        ' group only the stage, the third neither. An unknown sport leaves bComprobarStage at its
        ' default False, so it is handled like the third group.
        Select Case sport

            Case "soccerdata", "basketballdata", "baseballdata"
                bComprobarFecha = True
                bComprobarStage = True
            Case "footballdata", "volleyballdata", "handballdata"
                bComprobarFecha = False
                bComprobarStage = True
            Case "futsaldata", "icehockeydata", "rugbyuniondata"
                bComprobarFecha = False
                bComprobarStage = False
            Case Else
                bComprobarFecha = False
        End Select

        ' Local-time stamp yyyyMMdd-HHmmss (8 digits, a dash and 6 digits) that keeps the file
        ' names of different runs apart.
        cbody = Format(My.Computer.Clock.LocalTime.Year, "0000") & Format(My.Computer.Clock.LocalTime.Month, "00") & Format(My.Computer.Clock.LocalTime.Day, "00")

        Dim varhora(4) As String

        varhora(0) = cbody
        varhora(1) = "-"
        varhora(2) = Format(My.Computer.Clock.LocalTime.Hour, "00")
        varhora(3) = Format(My.Computer.Clock.LocalTime.Minute, "00")
        varhora(4) = Format(My.Computer.Clock.LocalTime.Second, "00")

        cbody = varhora(0) & varhora(1) & varhora(2) & varhora(3) & varhora(4)

        path = "c:\Drasara\Importar\SDAPI"

        ' Replaces the placeholders USUARIO, SDAPI_IDCOMPETICION and SPORT in the URL template, in
        ' that order, with the user, the competition id and the sport segment; page, stage and
        ' date parameters are appended per request inside the loop.
        szUrl = strSDAPI.SDAPI_URL_FIX
        szUrl = Replace(szUrl, "USUARIO", strSDAPI.SDAPI_User)
        szUrl = Replace(szUrl, "SDAPI_IDCOMPETICION", idCompeSDAPI)
        szUrl = Replace(szUrl, "SPORT", sport)

        stFechaB = ""

        ' The window runs from today (GMT) minus nDiasAntes to today plus NDiasDespues, both at
        ' midnight; DateSerial rolls days across month and year ends.
        fechafin = DateSerial(My.Computer.Clock.GmtTime.Year, My.Computer.Clock.GmtTime.Month, My.Computer.Clock.GmtTime.Day + NDiasDespues)
        fechaini = DateSerial(My.Computer.Clock.GmtTime.Year, My.Computer.Clock.GmtTime.Month, My.Computer.Clock.GmtTime.Day - nDiasAntes)

        stfechaD = Format(fechaini.Year, "0000") & "-" & Format(fechaini.Month, "00") & "-" & Format(fechaini.Day, "00") & "T00:00:00"
        stFechaB = Format(fechafin.Year, "0000") & "-" & Format(fechafin.Month, "00") & "-" & Format(fechafin.Day, "00") & "T00:00:00"

        ' A zero day count means no bound on that side: the loader compares dates as text, and
        ' "999999" sorts above and "000000" below any yyyy-MM-dd value whose year starts with a
        ' digit from 1 to 8.
        If NDiasDespues = 0 Then
            strCompeSDAPI.FechaHasta = "999999"
        Else
            ' With a non-zero count the bound is midnight of the last day, so on that day only
            ' fixtures without a time pass: "yyyy-MM-ddT" sorts below "yyyy-MM-ddT00:00:00", while
            ' "yyyy-MM-ddT15:00:00" sorts above it.
            strCompeSDAPI.FechaHasta = stFechaB
        End If

        If nDiasAntes = 0 Then
            strCompeSDAPI.FechaDesde = "000000"
        Else
            strCompeSDAPI.FechaDesde = stfechaD
        End If

        bFinCarga = False

        ifile = 1

        ' One request per page starting at page 1. The loop ends when a page is empty, when the
        ' download fails or when the outer Catch runs; a failed save or parse is only logged and
        ' the next page is still requested.
        Do While bFinCarga = False

            stPages = szUrl & "&_pgNm=" & Trim(ifile)

            'Específico para las fases, para ir una a una.
            If stage = "" Then
                ' Every request asks for ascending order. A given stage becomes an stg filter only
                ' for sports that support it; otherwise the stage is ignored and the whole
                ' competition is paged. For stage X, page 2 and soccerdata the URL is the template
                ' followed by &stg=X&_pgNm=2&_ordSrt=asc.
                stPages = szUrl & "&_pgNm=" & Trim(ifile) & "&_ordSrt=asc"
            Else
                If bComprobarStage = True Then
                    stPages = szUrl & "&stg=" & stage & "&_pgNm=" & Trim(ifile) & "&_ordSrt=asc"
                Else
                    stPages = szUrl & "&_pgNm=" & Trim(ifile) & "&_ordSrt=asc"
                End If
            End If

            'si queremos una temporada concreta tenemos que aplicar en el calendario
            If bComprobarFecha = True And nDiasAntes <> 0 Then
                stPages = stPages & "&mt.mDt=[" & stfechaD & "Z TO " & stFechaB & "Z]"
            End If

            ' Cleared at the start of every page, so the unmatched list mailed after the loop
            ' holds only entries added after the last page's request began.
            SDAPI_PartidosNoCasados = ""
            WriteLog("Carga:  Deporte: " & Trim(strCompeSDAPI.nbDeporte) & ", Competición: " & Trim(strCompeSDAPI.compeOE) & ", idCompe = " & Trim(strCompeSDAPI.idCompe) & ", Pagina = " & Trim(ifile))

            Try

                ' The competition name becomes part of the file name, with spaces, dots and
                ' ampersands turned into underscores: "A.B & C" becomes "A_B___C".
                sql = Replace(Trim(strCompeSDAPI.compeOE), " ", "_")
                sql = Replace(sql, ".", "_")
                sql = Replace(sql, "&", "_")

                szFile = path & "\file_" & cFaseTipo & "_" & sql & "_pgNm=" & Trim(ifile) & "_" & cbody & ".xml"
                ' A fresh document for each page; the same module field is set to Nothing at the
                ' end of the iteration.
                XmlFileEv = New Xml.XmlDocument

                Try
                    ' The reader downloads the URL itself; DTD declarations in the response are
                    ' ignored rather than processed.
                    Using rdXml As Xml.XmlReader = Xml.XmlReader.Create(stPages, New Xml.XmlReaderSettings With {.DtdProcessing = Xml.DtdProcessing.Ignore})
                        XmlFileEv.Load(rdXml)
                    End Using
                Catch err
                    ' Catch err reuses the local declared As WebException, so only web errors land
                    ' here and any other exception goes to the next Catch; both end the paging
                    ' after logging, with a 404 logged apart from other web errors.
                    bFinCarga = True
                    HttpWRes = err.Response
                    If HttpWRes.StatusCode = HttpStatusCode.NotFound Then
                        WriteLog("Error, CargarResultadosCompeFase, url: " & stPages & ". Error 404, not found.")
                    Else
                        WriteLog("Error, CargarResultadosCompeFase, url: " & stPages & "Err: " & err.ToString)
                    End If
                Catch ex As Exception
                    bFinCarga = True
                    WriteLog("Error, CargarCalendarioSDAPI, url: " & stPages & ", err = " & ex.ToString)
                End Try

                ' Logged for every page, successful or not, so the URL log shows each exact
                ' request and whether it ended the loop.
                WriteLogUrls("bfin = " & Trim(bFinCarga) & ", url = " & stPages)
                If bFinCarga = False Then
                    'Guardando el fichero Xml
                    Try
                        ' The page is saved before parsing so the raw response is kept on disk; if
                        ' the save itself throws, this page's matches are not processed but the
                        ' loop goes on to the next page.
                        XmlFileEv.Save(RutaLocal(szFile))
                        Try
                            XmlEvents = XmlFileEv.SelectNodes("matches/match")

                            '----------Tratando el tema del evento a nivel de fase--------------------------
                            If XmlEvents.Count <> 0 Then

                                ' SDAPI_CargarGrupoDePartidos reads the matches from the whole
                                ' document, not from XmlEvents, and fills the shared competition
                                ' lists that are acted on after the loop.
                                If SDAPI_CargarGrupoDePartidos(idDeporte, XmlFileEv) = True Then
                                    bCargado = True
                                End If
                            Else
                                ' An empty first page means the competition or stage returned
                                ' nothing and is logged; an empty later page is the normal end of
                                ' paging.
                                If ifile = 1 Then
                                    WriteLog("Cargar CalendarioSDAPI, " & strCompeSDAPI.compeOE & ", idCompe = " & Trim(strCompeSDAPI.idCompe) & ". " & strCompeSDAPI.compeSDAPI & "Stage:  " & stage & ". No hay datos. Pagina 1 Vacia, URL: " & stPages)
                                End If
                                bFinCarga = True
                            End If

                            XmlEvents = Nothing
                        Catch ex As Exception
                            ' A parsing or matching error is logged but does not set bFinCarga, so
                            ' the next page is still fetched.
                            WriteLog("CargarCalendarioSDAPI, parseando xml,  selectnode matches/match, ERROR: " & ex.ToString)
                        End Try

                        ' Moves the saved file to the processed folder for this sport and
                        ' competition name; it runs whether or not parsing succeeded.
                        MoverArchivoDirectorioProcesadosPerform(sport, Trim(strCompeSDAPI.compeSDAPI), cFaseTipo, szFile)
                    Catch ex As Exception
                        WriteLog("CargarCalendarioSDAPI, Salvando archivo, ERROR: " & ex.ToString)
                    End Try
                End If
            Catch ex As Exception
                bFinCarga = True
                ' Any other failure in the iteration ends paging.
                WriteLog("Error, CargarCalendarioSDAPI, url: " & stPages)
            End Try

            ifile = ifile + 1
            XmlFileEv = Nothing
        Loop

        WriteLog("CargarCalendarioSDAPI, fin de carga de calendario")

        ' One summary mail for the unmatched fixtures collected since the last page began.
        If SDAPI_PartidosNoCasados <> "" Then
            enviarcorreo(odbcMySQL, "", "Importador de Resultados , " & strCompeSDAPI.compeSDAPI & ". Partidos no casados u otras indicencias", "El siguiente grupo de partidos no estan casados, casalos usando el Mtno de calendarios." & vbNewLine & SDAPI_PartidosNoCasados, 50002)
        End If

        ' SDAPI_CompeticionesPartidosAnadidos is appended to by SDAPI_CargarGrupoDePartidos and
        ' nothing here clears it, so when the caller runs this once per stage, ids found by
        ' earlier stages have their rounds recomputed again on every later call.
        If SDAPI_CompeticionesPartidosAnadidos <> "" Then

            WriteLog("CargarCalendarioSDAPI, CompeticionesPartidosAnadidos = " & SDAPI_CompeticionesPartidosAnadidos)
            vcompe = Split(SDAPI_CompeticionesPartidosAnadidos, ",")

            For i = 0 To UBound(vcompe)

                If IsNumeric(vcompe(i)) Then
                    ' The competition type from GetIdTipoCompe picks the round-numbering routine;
                    ' type 0 does nothing, and every type other than 0, 1 and 4 goes to
                    ' PonerJornadaLigaEliminatoria with a second argument of 0.
                    Select Case GetIdTipoCompe(vcompe(i))
                        Case 0  'Desconocido
                        Case 4  'NBA
                            PonerJornadaNBA(vcompe(i))
                        Case 1  'Liga
                            PonerJornadaLiga(vcompe(i))
                        Case Else
                            PonerJornadaLigaEliminatoria(vcompe(i), 0)
                    End Select

                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Processes the matches of one downloaded fixture page: for each match inside the FechaDesde
    ''' to FechaHasta window it resolves the phase, the competition mapping and both teams, reads
    ''' the state and score, and calls CasarCalendario_SDAPI_Gs to write it to the calendar. Returns
    ''' True when at least one match was stored. Stored matches add their competition to
    ''' SDAPI_CompeticionesCambiadas, and to SDAPI_CompeticionesPartidosAnadidos when
    ''' bModifClasificacion comes back True.
    ''' </summary>
    Function SDAPI_CargarGrupoDePartidos(ByVal idDeporte As Short, ByVal XmlNd As Xml.XmlDocument) As Boolean

        Dim i, j As Short
        Dim numGroups As Integer
        Dim strTema As String
        Dim cbody As String
        Dim timeUnknown As String
        Dim stFechaHoraMatchStatus As String
        Dim xmlPaises As Xml.XmlNodeList
        Dim xmlTeams As Xml.XmlNodeList
        Dim xmlEvent As Xml.XmlNode
        Dim xmlEventsGroups As Xml.XmlNodeList
        Dim xmlNodos As Xml.XmlNodeList
        ' Local trace switch: off at the start of each call, and once a team fails to match it
        ' stays on for every later match of this call.
        Dim bTrazas As Boolean = False
        Dim CompeticionesPartidosAnadidos As Boolean = False
        Dim bModifClasificacion As Boolean
        Dim bResult As Boolean

        Try

            CompeticionesPartidosAnadidos = False
            bResult = False

            xmlEventsGroups = XmlNd.SelectNodes("matches/match")

            numGroups = xmlEventsGroups.Count
            ' szMensaje is shared and cleared per call; it collects one line per changed fixture
            ' for the summary mail and is also included in the error mail.
            szMensaje = ""

            WriteLog("SDAPI_CargarGrupoDePartidos, empiezo a procesar, Npartidos = " & Trim(xmlEventsGroups.Count))

            '--------------- Cargando Resultado de grupo de Partidos---------------------------
            If numGroups <> 0 Then

                For i = 0 To xmlEventsGroups.Count - 1

                    Try

                        If bTrazas = True Then
                            WriteLog("SDAPI_CargarGrupoDePartidos, Comienza captura partido numero, Npartido = " & Trim(i))
                        End If

                        ' The match structure is reset before every match so team ids, state and
                        ' score of the previous match cannot carry over; the empty-id checks below
                        ' depend on this.
                        ResetStrParSDAPI()

                        ' Attributes are read through SelectSingleNode(...).Value; a missing
                        ' attribute gives Nothing and the .Value access throws, which is what
                        ' sends the optional fields below to their Catch defaults. The id and date
                        ' have no such fallback, so a match without them goes to the per-match
                        ' Catch and is skipped.
                        xmlTeams = xmlEventsGroups(i).SelectNodes("matchInfo")
                        xmlEvent = xmlEventsGroups(i).SelectSingleNode("matchInfo")

                        strParSDAPI.game_id = Trim(xmlTeams(0).SelectSingleNode("@id").Value)
                        strParSDAPI.dateUTC = Trim(xmlTeams(0).SelectSingleNode("@date").Value)

                        ' dateUTC is built as date, T and time, with every Z and any TBC removed,
                        ' so it compares as text against the bounds: date yyyy-MM-ddZ and time
                        ' 18:30:00Z give yyyy-MM-ddT18:30:00, and a missing time gives
                        ' yyyy-MM-ddT.
                        strParSDAPI.dateUTC = Replace(strParSDAPI.dateUTC, "Z", "", , , CompareMethod.Binary)

                        Try
                            stFechaHoraMatchStatus = Replace(Trim(xmlTeams(0).SelectSingleNode("@time").Value), "Z", "", , , CompareMethod.Binary)
                        Catch ex As Exception
                            stFechaHoraMatchStatus = ""
                        End Try

                        If InStr(stFechaHoraMatchStatus, "TBC", CompareMethod.Binary) <> 0 Then
                            stFechaHoraMatchStatus = Replace(stFechaHoraMatchStatus, "TBC", "", , , CompareMethod.Binary)
                        End If

                        If stFechaHoraMatchStatus = "" Then
                            strParSDAPI.dateUTC = strParSDAPI.dateUTC & "T"
                        Else
                            strParSDAPI.dateUTC = strParSDAPI.dateUTC & "T" & stFechaHoraMatchStatus
                        End If

                        Try
                            timeUnknown = Trim(xmlTeams(0).SelectSingleNode("@timeUnknown").Value)
                        Catch ex As Exception
                            timeUnknown = ""
                        End Try

                        ' When the time is flagged as unknown the midnight placeholder is removed,
                        ' leaving yyyy-MM-ddT as for a missing time; that form sorts before any
                        ' timed value of the same day.
                        If timeUnknown = "yes" Then
                            strParSDAPI.dateUTC = Replace(strParSDAPI.dateUTC, "00:00:00", "", , , CompareMethod.Binary)
                        End If

                        Try
                            strParSDAPI.week = Trim(xmlTeams(0).SelectSingleNode("@week").Value)
                        Catch ex As Exception
                            strParSDAPI.week = 0
                        End Try

                        ' The competition name and area overwrite the shared strCompeSDAPI for
                        ' every match, so after the page they reflect the last match read. Area
                        ' comes from the area attribute, else from the first country child's text,
                        ' else is empty.
                        xmlNodos = xmlTeams(0).SelectNodes("competition")
                        strCompeSDAPI.compeSDAPI = xmlNodos(0).SelectSingleNode("@name").Value

                        '---------------------------------------------  Calculando el area del partido   ----------------------------

                        Try
                            strCompeSDAPI.Area = xmlNodos(0).SelectSingleNode("@area").Value
                        Catch ex As Exception
                            Try
                                xmlPaises = xmlNodos(0).SelectNodes("country")
                                strCompeSDAPI.Area = Trim(xmlPaises(0).InnerText)
                            Catch ex1 As Exception
                                strCompeSDAPI.Area = ""
                            End Try
                        End Try

                        '---------------------------------------------  Calculando el número de grupos de la competición   ----------------------------

                        Try
                            strParSDAPI.nGrupos = xmlNodos(0).SelectSingleNode("@groups").Value
                        Catch ex As Exception
                            strParSDAPI.nGrupos = 0
                        End Try

                        xmlPaises = Nothing
                        xmlNodos = Nothing

                        If bTrazas = True Then
                            WriteLog("SDAPI_CargarGrupoDePartidos, Comparacion de fechas, Npartido = " & Trim(i))
                        End If

                        ' Text comparison of ISO-style strings: a match is handled only when
                        ' FechaDesde <= dateUTC <= FechaHasta; matches outside the window are
                        ' skipped without a log.
                        If strCompeSDAPI.FechaDesde <= strParSDAPI.dateUTC And strParSDAPI.dateUTC <= strCompeSDAPI.FechaHasta Then

                            ' stage is cleared so SDAPI_CogerFaseJornadaSegunDeporte fills it from
                            ' this match's matchInfo node, and the next call uses that stage to
                            ' look up the competition mapping, so the two calls must stay in this
                            ' order.
                            strParSDAPI.stage = ""

                            If bTrazas = True Then
                                WriteLog("SDAPI_CargarGrupoDePartidos, SDAPI_CogerFaseJornadaSegunDeporte, Npartido = " & Trim(i))
                            End If

                            SDAPI_CogerFaseJornadaSegunDeporte(idDeporte, xmlEvent)
                            xmlEvent = Nothing

                            If bTrazas = True Then
                                WriteLog("SDAPI_CargarGrupoDePartidos, SDAPI_ObtenerDatosCompeticionGecaUsandoSDAPI, Npartido = " & Trim(i))
                            End If

                            '-------------------Casando la competición Optacore con la Competicion SDAPI
                            If SDAPI_ObtenerDatosCompeticionGecaUsandoSDAPI(strCompeSDAPI.idCompeSDAPI, strParSDAPI.stage) = True Then

                                If bTrazas = True Then
                                    WriteLog("SDAPI_CargarGrupoDePartidos, SDAPI_ObtenerDatosCompeticionGecaUsandoSDAPI correcto empiezo a coger datos equipos, Npartido = " & Trim(i))
                                End If

                                ' Reached only when the competition mapping was found; otherwise
                                ' the match is skipped without a log or mail.
                                xmlNodos = xmlTeams(0).SelectNodes("contestants/contestant")

                                ' equipo local/equipoA
                                For j = 0 To xmlNodos.Count - 1

                                    Try

                                        ' Any contestant whose position is not HOME is taken as
                                        ' the away team, so with more than two contestants the
                                        ' last non-home one wins. A contestant without a position
                                        ' attribute is logged and skipped.
                                        If UCase(Trim(xmlNodos(j).SelectSingleNode("@position").Value)) = "HOME" Then

                                            If bTrazas = True Then
                                                WriteLog("SDAPI_CargarGrupoDePartidos, coger datos equipo Local, Npartido = " & Trim(i))
                                            End If

                                            Try
                                                strParSDAPI.home_team_id = Trim(xmlNodos(j).SelectSingleNode("@id").Value)
                                                strParSDAPI.home_team = Trim(xmlNodos(j).SelectSingleNode("@name").Value)
                                            Catch ex As Exception
                                            End Try
                                        Else

                                            If bTrazas = True Then
                                                WriteLog("SDAPI_CargarGrupoDePartidos, coger datos equipo Visitante, Npartido = " & Trim(i))
                                            End If

                                            Try
                                                strParSDAPI.away_team_id = Trim(xmlNodos(j).SelectSingleNode("@id").Value)
                                                strParSDAPI.away_team = Trim(xmlNodos(j).SelectSingleNode("@name").Value)
                                            Catch ex As Exception
                                            End Try

                                        End If

                                    Catch ex As Exception
                                        WriteLog("SDAPI_CargarGrupoDePartidos, xmlTeams(j).SelectSingleNode(@position).Value, j = " & Trim(j) & ". ERROR = " & ex.ToString)
                                    End Try

                                Next

                                ' Both ids must be present; a match with one side missing is
                                ' skipped without notice.
                                If strParSDAPI.home_team_id <> "" And strParSDAPI.away_team_id <> "" Then

                                    If bTrazas = True Then
                                        WriteLog("SDAPI_CargarGrupoDePartidos, Equipos capturados, Npartido = " & Trim(i))
                                    End If

                                    ' After this lookup, idLoc or idVis equal to -1 is what
                                    ' triggers the unmatched-team mails below.
                                    SDAPI_GetCodigosGsEquipos()
                                    '---- Fin de busqueda de los equipos

                                    If strParSDAPI.idLoc = -1 Then
                                        ' An unmatched team sends one mail per side with code 3
                                        ' and switches tracing on; the match still goes through
                                        ' the status reading but is not written to the calendar,
                                        ' since that needs both codes above -1.
                                        bTrazas = True

                                        If bTrazas = True Then
                                            WriteLog("SDAPI_CargarGrupoDePartidos, Local no casado, Npartido = " & Trim(i))
                                        End If

                                        strTema = strCompeSDAPI.nbDeporte & ", " & strCompeSDAPI.compeSDAPI & ". SDAPI: Equipo no casado."
                                        cbody = strCompeSDAPI.nbDeporte & ", " & strCompeSDAPI.compeSDAPI & ", " & Trim(strCompeSDAPI.idCompe) & ", " & strCompeSDAPI.compeOE & ". Equipo: " & strParSDAPI.home_team & ". SDAPI id = " & strParSDAPI.home_team_id
                                        enviarcorreo(odbcMySQL, "", strTema, cbody, 3)

                                    End If

                                    If strParSDAPI.idVis = -1 Then
                                        bTrazas = True

                                        If bTrazas = True Then
                                            WriteLog("SDAPI_CargarGrupoDePartidos, Visitante no casado, Npartido = " & Trim(i))
                                        End If

                                        strTema = strCompeSDAPI.nbDeporte & ", " & strCompeSDAPI.compeSDAPI & ". SDAPI: Equipo no casado."
                                        cbody = strCompeSDAPI.nbDeporte & ", " & strCompeSDAPI.compeSDAPI & ", " & Trim(strCompeSDAPI.idCompe) & ", " & strCompeSDAPI.compeOE & ". Equipo: " & strParSDAPI.away_team & ". SDAPI id = " & strParSDAPI.away_team_id
                                        enviarcorreo(odbcMySQL, "", strTema, cbody, 3)

                                    End If

                                    'matchStatus="Played">
                                    Try
                                        If bTrazas = True Then
                                            WriteLog("SDAPI_CargarGrupoDePartidos, Capturo estado, Npartido = " & Trim(i))
                                        End If

                                        xmlTeams = xmlEventsGroups(i).SelectNodes("liveData/matchDetails")
                                        ' matchStatus maps to the calendar state: PLAYED and
                                        ' AWARDED become 7 and SUSPENDED 8, the only cases that
                                        ' read a score; FIXTURE gives 0, POSTPONED 9, CANCELLED
                                        ' 100, and anything else, PLAYING included, 0.
                                        stFechaHoraMatchStatus = Trim(xmlTeams(0).SelectSingleNode("@matchStatus").Value)

                                        Select Case UCase(stFechaHoraMatchStatus)
                                            Case "PLAYED", "AWARDED"
                                                strParSDAPI.idEstado = 7

                                                SDAPI_CogerResultadoSegunDeporte(idDeporte, xmlTeams(0))

                                            Case "FIXTURE"
                                                'idEstado 0: No ha comenzado el encuentro.
                                                strParSDAPI.idEstado = 0

                                            Case "CANCELLED"
                                                'IDEST_NU=100	-->Estado "Resultado Oficial – Retirada (aviso por dorso)"
                                                strParSDAPI.idEstado = 100

                                            Case "POSTPONED"
                                                'idEstado 9: Ha sido aplazado y no se ha disputado, quedando pendiente la fecha de disputa.
                                                strParSDAPI.idEstado = 9

                                            Case "SUSPENDED"
                                                strParSDAPI.idEstado = 8

                                                SDAPI_CogerResultadoSegunDeporte(idDeporte, xmlTeams(0))

                                            Case Else
                                                strParSDAPI.idEstado = 0

                                        End Select

                                    Catch ex As Exception
                                        ' A match without liveData/matchDetails is kept as not
                                        ' started, logged and mailed, and still goes on to the
                                        ' calendar write below.
                                        strParSDAPI.idEstado = 0
                                        stFechaHoraMatchStatus = "Calendario SDAPI incorrecto, Partido: " & Trim(strCompeSDAPI.compeOE) & " -- " & Trim(strParSDAPI.home_team) & " - " & _
                                            Trim(strParSDAPI.away_team) & ". No teine seccion 'liveData-matchDetails-matchStatus'. " & _
                                            "Se le asigna estado 'Sin Comenzar' pero hay que corregirlo en la B.D. Optacore."

                                        WriteLog(stFechaHoraMatchStatus)

                                        enviarcorreo(odbcMySQL, "", "Importador de Resultados : Calendario SDAPI incorrecto, Partido: " & Trim(strCompeSDAPI.compeOE) & " -- " & Trim(strParSDAPI.home_team) & " - " & _
                                            Trim(strParSDAPI.away_team), stFechaHoraMatchStatus, 3)

                                    End Try

                                    '----------- Intentando Casar la competicion y hacer el update del Resultado en el Calendario.
                                    If strParSDAPI.idLoc > -1 And strParSDAPI.idVis > -1 Then

                                        If bTrazas = True Then
                                            WriteLog("SDAPI_CargarGrupoDePartidos, Casar en calendario, Npartido = " & Trim(i))
                                        End If

                                        ' bModifClasificacion is handed to
                                        ' CasarCalendario_SDAPI_Gs and read after it returns, so
                                        ' it is reset first; a True result with it still False
                                        ' counts as stored but not as an added fixture.
                                        bModifClasificacion = False
                                        CompeticionesPartidosAnadidos = False

                                        If CasarCalendario_SDAPI_Gs(bModifClasificacion) = True Then

                                            If bModifClasificacion = True Then 'el calendario ha sufrido cambios

                                                CompeticionesPartidosAnadidos = True

                                                ' One line per changed fixture: competition id and
                                                ' name, the two local team names, dateUTC and the
                                                ' fs_A - fs_B score.
                                                szMensaje = szMensaje & "Competicion, id = " & Trim(strCompeSDAPI.idCompe) & ", Nb = " & Trim(strCompeSDAPI.compeOE) & " ---> " & strParSDAPI.nbLoc & " - " & strParSDAPI.nbVis & ". FechaUTC = " & strParSDAPI.dateUTC & ", Resultado: " & strParSDAPI.fs_A & " - " & strParSDAPI.fs_B & vbNewLine

                                            End If

                                            bResult = True

                                            ' SDAPI_CompeticionesCambiadas is a comma-terminated
                                            ' text list of idCompe values. The InStr test skips
                                            ' appending an id that is already in the list.
                                            If InStr("," & SDAPI_CompeticionesCambiadas, "," & CStr(Trim(strCompeSDAPI.idCompe)) & ",") = 0 Then
                                                SDAPI_CompeticionesCambiadas = SDAPI_CompeticionesCambiadas & CStr(Trim(strCompeSDAPI.idCompe)) & ","
                                            End If

                                        End If

                                    End If

                                    If CompeticionesPartidosAnadidos = True Then
                                        ' Same de-duplication for competitions that gained
                                        ' fixtures: with the list "7,12," the test looks for
                                        ' ",12," in ",7,12," and finds it, so 12 is not appended
                                        ' again, and 1 is not confused with 12 because of the
                                        ' surrounding commas.
                                        If InStr("," & SDAPI_CompeticionesPartidosAnadidos, "," & CStr(Trim(strCompeSDAPI.idCompe)) & ",") = 0 Then
                                            SDAPI_CompeticionesPartidosAnadidos = SDAPI_CompeticionesPartidosAnadidos & CStr(Trim(strCompeSDAPI.idCompe)) & ","
                                        End If
                                    End If

                                Else
                                End If
                            Else
                            End If
                            xmlTeams = Nothing
                        End If

                    Catch ex As Exception
                        ' A failure in one match is logged and the loop continues with the next
                        ' match.
                        WriteLog("SDAPI_CargarGrupoDePartidos" & ex.ToString)
                    End Try

                    If bTrazas = True Then
                        WriteLog("SDAPI_CargarGrupoDePartidos, fin de partido, Npartido = " & Trim(i))
                    End If

                Next

            End If

            If CompeticionesPartidosAnadidos = True Then
                ' Mails the collected szMensaje lines together with the list of competitions that
                ' gained fixtures.
                enviarcorreo(odbcMySQL, "", "Importador de Resultados : Se han añadido partidos en competiciones: " & SDAPI_CompeticionesPartidosAnadidos, "Comprueba que todo esta bien." & vbNewLine & szMensaje, 50002)
            End If

            WriteLog("SDAPI_CargarGrupoDePartidos, Fin del proceso de grupo de partidos")

        Catch ex As Exception

            ' Errors outside the per-match handling end the page and are mailed with whatever
            ' szMensaje holds; bResult keeps the value reached so far.
            enviarcorreo(odbcMySQL, "", "Importador de Resultados : Error Cargando calendario de SDAPI", "CargarGrupoDePartidosSDAPI" & vbNewLine & szMensaje &
                         ex.ToString, 50002)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Loads recent results for fixtures below state 7 whose UTC date lies between midnight nDias
    ''' days ago and now, in two passes: sports 1, 101, 3, 103, 16 and 116 with one request per
    ''' phase, then sports 2, 102, 4, 104, 5, 105, 50 and 150 with one request per feed competition.
    ''' TipoResultado = 2 limits both passes to competitions with opcCarrusel = -1. Afterwards it
    ''' reloads standings and regenerates files for changed and carousel competitions.
    ''' </summary>
    Public Sub CargarResultadosSDAPI(ByVal nDias As Integer, ByVal TipoResultado As Integer)

        Dim fechaD As Date
        Dim dt As DataTable
        Dim stfechaD As String
        Dim stFechaB As String
        Dim cont As Integer

        Dim resultado As String
        Dim iRow As Integer

        Dim sqlda As Odbc.OdbcDataAdapter
        Dim vcompe() As String
        Dim sCompeticionesQueCarganResultadoyNoEmiten As String
        Dim stCargar As String
        Dim szFile As String
        Dim szTema As String
        Dim sql As String

        ' Upper bound is the current GMT minute as yyyy-MM-ddTHH:mm; String.Format with a single
        ' already formatted argument just returns that text.
        stFechaB = String.Format("{0:0000}", My.Computer.Clock.GmtTime.Year) & "-" &
                String.Format(Format(My.Computer.Clock.GmtTime.Month, "00")) & "-" &
                String.Format(Format(My.Computer.Clock.GmtTime.Day, "00"))

        stFechaB = stFechaB & "T" & String.Format(Format(My.Computer.Clock.GmtTime.Hour, "00")) & ":" &
                String.Format(Format(My.Computer.Clock.GmtTime.Minute, "00"))

        ' Lower bound is midnight nDias days back; with nDias = 0 it is today's midnight, so only
        ' today's fixtures up to the current minute are selected.
        fechaD = DateSerial(My.Computer.Clock.GmtTime.Year, My.Computer.Clock.GmtTime.Month, My.Computer.Clock.GmtTime.Day - nDias)

        stfechaD = String.Format("{0:0000}", fechaD.Year) & "-" &
                String.Format(Format(fechaD.Month, "00")) & "-" &
                String.Format(Format(fechaD.Day, "00")) & "T00:00:00"

        If bConexionMySql = True Then

            ' Cleared here, filled by the loaders and by the grouping in pass two, and read at the
            ' end to regenerate files.
            SDAPI_CompeticionesCambiadas = ""

            sCompeticionesQueCarganResultadoyNoEmiten = ""

            ' Each row pairs a phase that has unfinished fixtures in the window with its Geca_Gsm
            ' mapping; here PuestoEnJuego comes from nbCompeGsm, not from idRoundGsm as in the
            ' calendar query.
            sql = "SELECT DISTINCT CAL.idCompe, CAL.CodFase, COM.idTipoCompe, COM.idCompeSDAPI, COM.idDeporte, COM.nbCompe, COM.opcCarrusel as Directo, CON.nbConcepto as sportSDAPI, GEG.nbRoundGsm as nbStage, GEG.stageSDAPI as Stage, GEG.nbSeasonGsm as Grupo, GEG.nbCompeGsm as PuestoEnJuego, GEG.idSeasonGsm as WeekValida"
            ' Carrusel is 1 when the competition has a service with product code CRF or CR1, else
            ' 0; combined below with Directo (opcCarrusel) to pick the competitions that need the
            ' carousel file.
            sql = sql & ", IF( EXISTS( SELECT siglasProducto FROM Servicios WHERE idCompe = COM.idCompe AND (siglasProducto = 'CRF' OR siglasProducto = 'CR1') LIMIT 1), 1, 0) AS Carrusel"
            sql = sql & " FROM Competiciones COM, Conceptos CON, Geca_Gsm GEG , Calendario CAL "
            sql = sql & " WHERE COM.idCompeSDAPI <> ''"
            sql = sql & " AND COM.opcResultados = " & Trim(CStr(5))
            sql = sql & " AND CAL.idCompe = COM.idCompe"
            sql = sql & " AND COM.idEstado = 0"

            If TipoResultado = 2 Then
                sql = sql & " AND COM.opcCarrusel = -1"
            End If

            ' Only fixtures below the state 7 the loaders assign to played matches, with FechaUTC
            ' between the two ? bounds.
            sql = sql & " AND CAL.idEstado < 7"

            ' The first ? is the upper bound, so FechaHasta must be added before FechaDesde when
            ' binding.
            sql = sql & " AND CAL.FechaUTC <= ?"

            sql = sql & " AND CAL.FechaUTC >= ?"

            sql = sql & " AND CON.idTipo = 34"
            sql = sql & " AND CON.idConcepto = COM.idDeporte"

            ' Joining Geca_Gsm on competition and CodFase gives one row per phase with fixtures in
            ' the window, carrying that phase's stage; DISTINCT folds the rows of several fixtures
            ' in the same phase into one.
            sql = sql & " AND GEG.idCompeGsm = 99999"
            sql = sql & " AND COM.idCompe = GEG.idCompe"
            sql = sql & " AND CAL.CodFase = GEG.CodFase"

            sql = sql & " AND COM.idDeporte IN (1,101, 3, 103, 16, 116)"

            sql = sql & " ORDER  BY COM.idDeporte, COM.Division, COM.idCompe"

            dt = New DataTable

            Try
                sqlda = New Odbc.OdbcDataAdapter(sql, odbcMySQL)
                sqlda.SelectCommand.Parameters.AddWithValue("FechaHasta", stFechaB)
                sqlda.SelectCommand.Parameters.AddWithValue("FechaDesde", stfechaD)
                sqlda.Fill(dt)
                sqlda.Dispose()
            Catch ex As Exception
                WriteLog("CargarResultadosSDAPI: SQL sentence " & sql & ". ERR: " & ex.ToString)
                Exit Sub
            End Try
            sqlda = Nothing

            ' Pass one: each row is a phase and gets its own request with its stage; strCompeSDAPI
            ' is reset and refilled per row because the loaders read it.
            For iRow = 0 To dt.Rows.Count - 1

                ResetStrSDAPI()

                strCompeSDAPI.idCompeSDAPI = Trim(dt.Rows(iRow).Item("idCompeSDAPI"))
                strCompeSDAPI.idDeporte = Trim(dt.Rows(iRow).Item("idDeporte"))
                strCompeSDAPI.nbDeporte = Trim(dt.Rows(iRow).Item("sportSDAPI"))
                strCompeSDAPI.idCompe = dt.Rows(iRow).Item("idCompe")
                strCompeSDAPI.CodFase = dt.Rows(iRow).Item("CodFase")
                strCompeSDAPI.compeOE = dt.Rows(iRow).Item("nbCompe")
                strCompeSDAPI.idTipoCompe = dt.Rows(iRow).Item("idTipoCompe")

                strCompeSDAPI.stage = dt.Rows(iRow).Item("Stage")
                strCompeSDAPI.Grupo = dt.Rows(iRow).Item("Grupo")
                ' CargarGrupoDeResultadosSDAPI_2 reads both fields: a non-zero WeekValida stops
                ' the week being taken from the feed, and ResultadosDirecto = -1 lets live PLAYING
                ' matches store a state and score.
                strCompeSDAPI.WeekValida = dt.Rows(iRow).Item("WeekValida")
                strCompeSDAPI.ResultadosDirecto = dt.Rows(iRow).Item("Directo")

                '-------------- Sólo cargar la competicion/fase en el carrusar si tiene opcCarrusel = -1 
                If dt.Rows(iRow).Item("Carrusel") = 1 And dt.Rows(iRow).Item("Directo") = -1 Then

                    ' Carousel competitions collect in a comma-separated list without a trailing
                    ' comma for the CRF step at the end; an id with several qualifying phases
                    ' appears once per phase.
                    If sCompeticionesQueCarganResultadoyNoEmiten = "" Then
                        sCompeticionesQueCarganResultadoyNoEmiten = Trim(strCompeSDAPI.idCompe)
                    Else
                        sCompeticionesQueCarganResultadoyNoEmiten = sCompeticionesQueCarganResultadoyNoEmiten & "," & Trim(strCompeSDAPI.idCompe)
                    End If
                End If
                '-------------- Fin de Sólo cargar la competicion/fase en el carrusar si tiene opcCarrusel = -1 
                WriteLog("Competicion = " & Trim(strCompeSDAPI.compeOE) & ", idCompe = " & Trim(strCompeSDAPI.idCompe))

                'Cargando todo el grupo de resultados
                CargarResultadosCompeFase(dt.Rows(iRow).Item("idDeporte"), strCompeSDAPI.nbDeporte, strCompeSDAPI.idCompeSDAPI, 0, nDias, strCompeSDAPI.stage)

            Next

            dt = Nothing

            ' Same filters as pass one, but for the other sport ids and without the PuestoEnJuego
            ' column.
            sql = "SELECT DISTINCT CAL.idCompe, CAL.CodFase, COM.idTipoCompe, COM.idCompeSDAPI, COM.idDeporte, COM.nbCompe,  COM.opcCarrusel as Directo, CON.nbConcepto as sportSDAPI, GEG.nbRoundGsm as nbStage, GEG.stageSDAPI as Stage, GEG.nbSeasonGsm as Grupo, " & _
                " GEG.idSeasonGsm as WeekValida"
            sql = sql & ", IF( EXISTS( SELECT siglasProducto FROM Servicios WHERE idCompe = COM.idCompe AND (siglasProducto = 'CRF' OR siglasProducto = 'CR1') LIMIT 1), 1, 0) AS Carrusel"
            sql = sql & " FROM Competiciones COM, Conceptos CON, Geca_Gsm GEG , Calendario CAL "
            sql = sql & " WHERE COM.idCompeSDAPI <> ''"
            sql = sql & " AND COM.opcResultados = " & Trim(CStr(5))
            sql = sql & " AND CAL.idCompe = COM.idCompe"
            sql = sql & " AND COM.idEstado = 0"

            If TipoResultado = 2 Then
                sql = sql & " AND COM.opcCarrusel = -1"
            End If

            sql = sql & " AND CAL.idEstado < 7"

            sql = sql & " AND CAL.FechaUTC <= ?"

            sql = sql & " AND CAL.FechaUTC >= ?"

            sql = sql & " AND CON.idTipo = 34"
            sql = sql & " AND CON.idConcepto = COM.idDeporte"

            sql = sql & " AND GEG.idCompeGsm = 99999"
            sql = sql & " AND COM.idCompe = GEG.idCompe"
            sql = sql & " AND CAL.CodFase = GEG.CodFase"

            sql = sql & " AND COM.idDeporte IN (2, 102, 4, 104, 5, 105, 50, 150 )"

            sql = sql & " ORDER BY COM.idCompeSDAPI, COM.idDeporte ,COM.idCompe"

            dt = New DataTable

            Try
                sqlda = New Odbc.OdbcDataAdapter(sql, odbcMySQL)
                sqlda.SelectCommand.Parameters.AddWithValue("FechaHasta", stFechaB)
                sqlda.SelectCommand.Parameters.AddWithValue("FechaDesde", stfechaD)
                sqlda.Fill(dt)
                sqlda.Dispose()
            Catch ex As Exception
                WriteLog("CargarResultadosSDAPI: SQL sentence " & sql & ". ERR: " & ex.ToString)
                Exit Sub
            End Try
            sqlda = Nothing

            ' resultado holds the feed id of the current group and starts empty so the first row
            ' always opens a group; stCargar gathers the group's phases for the log.
            resultado = ""
            stCargar = ""

            For iRow = 0 To dt.Rows.Count - 1

                ' Rows are sorted by idCompeSDAPI, so only the first row of each feed competition
                ' triggers a download. Following rows with the same feed id only add their idCompe
                ' to SDAPI_CompeticionesCambiadas, and to the carousel list when they have one, so
                ' their standings and files are still regenerated.
                If resultado <> Trim(dt.Rows(iRow).Item("idCompeSDAPI")) Then
                    'Sólo cargamos ese resultado para esa temporada

                    If stCargar <> "" Then
                        ' The phases gathered for the previous feed id are logged when the next
                        ' one starts.
                        WriteLog("Grupo de Competiciones cargadas con la anterior URL: " & stCargar)
                    End If

                    stCargar = ""

                    resultado = Trim(dt.Rows(iRow).Item("idCompeSDAPI"))

                    ResetStrSDAPI()

                    strCompeSDAPI.idCompeSDAPI = Trim(dt.Rows(iRow).Item("idCompeSDAPI"))
                    strCompeSDAPI.idDeporte = Trim(dt.Rows(iRow).Item("idDeporte"))
                    strCompeSDAPI.nbDeporte = Trim(dt.Rows(iRow).Item("sportSDAPI"))
                    strCompeSDAPI.idCompe = dt.Rows(iRow).Item("idCompe")
                    strCompeSDAPI.CodFase = dt.Rows(iRow).Item("CodFase")
                    strCompeSDAPI.compeOE = dt.Rows(iRow).Item("nbCompe")
                    strCompeSDAPI.idTipoCompe = dt.Rows(iRow).Item("idTipoCompe")

                    ' Stage and group are cleared so the single request for the feed competition
                    ' covers all its phases; CodFase, WeekValida and ResultadosDirecto come from
                    ' the first row of the group.
                    strCompeSDAPI.stage = ""
                    strCompeSDAPI.Grupo = ""

                    strCompeSDAPI.WeekValida = dt.Rows(iRow).Item("WeekValida")
                    strCompeSDAPI.ResultadosDirecto = dt.Rows(iRow).Item("Directo")

                    '-------------- Sólo cargar la competicion/fase en el carrusar si tiene opcCarrusel = -1 
                    If dt.Rows(iRow).Item("Carrusel") = 1 And dt.Rows(iRow).Item("Directo") = -1 Then

                        If sCompeticionesQueCarganResultadoyNoEmiten = "" Then
                            sCompeticionesQueCarganResultadoyNoEmiten = Trim(strCompeSDAPI.idCompe)
                        Else
                            sCompeticionesQueCarganResultadoyNoEmiten = sCompeticionesQueCarganResultadoyNoEmiten & "," & Trim(strCompeSDAPI.idCompe)
                        End If

                    End If
                    '-------------- Fin de Sólo cargar la competicion/fase en el carrusar si tiene opcCarrusel = -1 

                    stCargar = "Competicion = " & Trim(strCompeSDAPI.compeOE) & ", idCompe = " & Trim(strCompeSDAPI.idCompe) & ", stage = " & Trim(strCompeSDAPI.stage)

                    WriteLog(stCargar)

                    CargarResultadosCompeFase(dt.Rows(iRow).Item("idDeporte"), strCompeSDAPI.nbDeporte, strCompeSDAPI.idCompeSDAPI, 0, nDias, strCompeSDAPI.stage)

                    stCargar = "Fin Competicion = " & Trim(strCompeSDAPI.compeOE) & ", idCompe = " & Trim(strCompeSDAPI.idCompe) & ", stage = " & Trim(strCompeSDAPI.stage)

                    WriteLog(stCargar)

                Else
                    '-------------------------- Importando las clasificaciones  ---------
                    SDAPI_CompeticionesCambiadas = SDAPI_CompeticionesCambiadas & Trim(dt.Rows(iRow).Item("idCompe")) & ","
                    ' Unlike the first-row branch this always prefixes a comma, so the list can
                    ' begin with an empty element; Split then yields an empty string that
                    ' IsNumeric skips.
                    If dt.Rows(iRow).Item("Carrusel") = 1 And dt.Rows(iRow).Item("Directo") = -1 Then
                        sCompeticionesQueCarganResultadoyNoEmiten = sCompeticionesQueCarganResultadoyNoEmiten & "," & Trim(dt.Rows(iRow).Item("idCompe"))
                    End If
                    stCargar = stCargar & "Fase = " & Trim(dt.Rows(iRow).Item("CodFase")) & " - " & Trim(dt.Rows(iRow).Item("idCompe")) & "- " & Trim(dt.Rows(iRow).Item("nbCompe")) & ","
                End If

            Next

            dt = Nothing

            If SDAPI_CompeticionesCambiadas <> "" Then
                ' Standings are reloaded for all changed competitions at once, then CAL and CSF
                ' are regenerated per id; a failure is mailed and the loop moves to the next id.
                ImportClfCompeticionesCambiadas(SDAPI_CompeticionesCambiadas)

                vcompe = Split(SDAPI_CompeticionesCambiadas, ",")

                For cont = 0 To UBound(vcompe)

                    If IsNumeric(vcompe(cont)) Then
                        'Regenerando el fichero de calendarios de la competición
                        szTema = "COM=" & Trim(vcompe(cont))
                        szFile = ""

                        Try
                            Generar_Fichero_Para_Envio_Automatico(odbcMySQL, Trim(vcompe(cont)), "CAL", szTema)
                            Generar_Fichero_Para_Envio_Automatico(odbcMySQL, Trim(vcompe(cont)), "CSF", szTema)

                        Catch ex As Exception
                            enviarcorreo(odbcMySQL, "", "Importador de Resultados : Error Generando calendario", "Importando resultados de SDAPI. " & szMensaje & ". err: " & ex.ToString, 50002)
                        End Try

                    End If

                Next

            End If

            'Y forzar la generación del fichero CRF, con esa fecha.
            If sCompeticionesQueCarganResultadoyNoEmiten <> "" Then

                ' Carousel competitions get CAL and CSF regenerated whether or not they changed,
                ' then the CRF file with topic COM=id&JOR=0&FAS=0; each step has its own error
                ' mail, so a calendar failure does not block the carousel file.
                vcompe = Split(sCompeticionesQueCarganResultadoyNoEmiten, ",")

                For cont = 0 To UBound(vcompe)

                    If IsNumeric(vcompe(cont)) Then
                        'Regenerando el fichero de calendarios de la competición
                        szTema = "COM=" & Trim(vcompe(cont))
                        szFile = ""

                        Try
                            Generar_Fichero_Para_Envio_Automatico(odbcMySQL, Trim(vcompe(cont)), "CAL", szTema)
                            Generar_Fichero_Para_Envio_Automatico(odbcMySQL, Trim(vcompe(cont)), "CSF", szTema)
                        Catch ex As Exception
                            enviarcorreo(odbcMySQL, "", "Importador de Resultados : Error Generando calendario", "Importando resultados de SDAPI. " & szMensaje & ". err: " & ex.ToString, 50002)
                        End Try

                        szTema = "COM=" & Trim(vcompe(cont))
                        szTema = szTema & "&JOR=0&FAS=0"
                        szFile = ""
                        Try
                            Generar_Fichero_Para_Envio_Automatico(odbcMySQL, Trim(vcompe(cont)), "CRF", szTema)
                        Catch ex As Exception
                            enviarcorreo(odbcMySQL, "", "Importador de Resultados : Error Generando Carrusel", "Importando resultados de SDAPI. " & szMensaje & ". err: " & ex.ToString, 50002)
                        End Try

                    End If

                Next

            End If

        End If

    End Sub

    ''' <summary>
    ''' Fetches every page of one competition's results, optionally narrowed to a stage and to the
    ''' window from midnight NDiasCalendario days ago to the current GMT minute, saves each page and
    ''' passes it to CargarGrupoDeResultadosSDAPI_2. Like the calendar loader it needs strCompeSDAPI
    ''' set by the caller and stores the window there for the group loader.
    ''' </summary>
    Public Sub CargarResultadosCompeFase(ByVal idDeporte As Short, ByVal sport As String, ByVal idCompeSDAPI As String, ByVal iTipoAct As Short, ByVal NDiasCalendario As Short, ByVal Stage As String)

        Dim bCargado As Boolean
        Dim bFinCarga As Boolean
        Dim nVueltas As Integer
        Dim fechaini As Date
        Dim stfechaD As String
        Dim stFechaB As String
        Dim httpWrsp As HttpWebResponse = Nothing
        Dim ifile As Short
        Dim path As String
        Dim cFaseTipo As String = "Resultados"
        Dim szFile As String
        Dim szUrl As String
        Dim stPages As String
        Dim err As WebException

        Dim bComprobarFecha As Boolean
        Dim bComprobarStage As Boolean

        ' Same sport groups as CargarCalendarioSDAPI, except that the second group gets the date
        ' filter instead of the stage filter, and here the date filter does not depend on the day
        ' count.
        Select Case sport

            Case "soccerdata", "basketballdata", "baseballdata"
                bComprobarFecha = True
                bComprobarStage = True
            Case "footballdata", "volleyballdata", "handballdata"
                bComprobarFecha = True
                bComprobarStage = False
            Case "futsaldata", "icehockeydata", "rugbyuniondata"
                bComprobarFecha = False
                bComprobarStage = False
            Case Else
                bComprobarFecha = False
        End Select

        Dim cbody As String = Format(My.Computer.Clock.LocalTime.Year, "0000") & Format(My.Computer.Clock.LocalTime.Month, "00") & Format(My.Computer.Clock.LocalTime.Day, "00")
        Dim varhora(4) As String

        varhora(0) = cbody
        varhora(1) = "-"
        varhora(2) = Format(My.Computer.Clock.LocalTime.Hour, "00")
        varhora(3) = Format(My.Computer.Clock.LocalTime.Minute, "00")
        varhora(4) = Format(My.Computer.Clock.LocalTime.Second, "00")

        cbody = varhora(0) & varhora(1) & varhora(2) & varhora(3) & varhora(4)

        ' Pages are saved under DiscoLocal\Infofutbol\perform, created when missing; the file name
        ' has the page and the run stamp but not the competition.
        path = DiscoLocal & "\Infofutbol\perform"

        If My.Computer.FileSystem.DirectoryExists(RutaLocal(path)) = False Then
            My.Computer.FileSystem.CreateDirectory(RutaLocal(path))
        End If

        szUrl = strSDAPI.SDAPI_URL_FIX
        szUrl = Replace(szUrl, "USUARIO", strSDAPI.SDAPI_User)
        szUrl = Replace(szUrl, "SDAPI_IDCOMPETICION", idCompeSDAPI)
        szUrl = Replace(szUrl, "SPORT", sport)

        stfechaD = ""
        stFechaB = ""

        bFinCarga = False
        ifile = 1

        fechaini = DateSerial(My.Computer.Clock.GmtTime.Year, My.Computer.Clock.GmtTime.Month, My.Computer.Clock.GmtTime.Day - NDiasCalendario)

        stfechaD = Format(fechaini.Year, "0000") & "-" & Format(fechaini.Month, "00") & "-" & Format(fechaini.Day, "00") & "T00:00:00"

        ' Upper bound is the current GMT minute with the seconds set to 00, for example
        ' yyyy-MM-ddT14:37:00.
        stFechaB = Format(My.Computer.Clock.GmtTime.Year, "0000") & "-" & Format(My.Computer.Clock.GmtTime.Month, "00") & "-" & Format(My.Computer.Clock.GmtTime.Day, "00") & "T"

        stFechaB = stFechaB & Format(My.Computer.Clock.GmtTime.Hour, "00") & ":" & Format(My.Computer.Clock.GmtTime.Minute, "00") & ":00"

        ' With NDiasCalendario = 0 the local window is unbounded, since empty text sorts first and
        ' "999999" last; otherwise Mid(stfechaD, 1, 10) cuts yyyy-MM-ddT00:00:00 down to
        ' yyyy-MM-dd.
        If NDiasCalendario = 0 Then
            strCompeSDAPI.FechaHasta = "999999"
            strCompeSDAPI.FechaDesde = ""
        Else
            strCompeSDAPI.FechaHasta = stFechaB
            strCompeSDAPI.FechaDesde = Mid(stfechaD, 1, 10)
        End If

        SDAPI_PartidosNoCasados = ""

        nVueltas = 0

        ' Paging stops on an empty page, a failed download, a False result from the group loader,
        ' any exception, or after 500 pages.
        Do While bFinCarga = False And nVueltas < 500

            nVueltas = nVueltas + 1

            stPages = szUrl & "&_pgNm=" & Trim(ifile)

            'Específico para las fases, para ir una a una.
            If Stage = "" Then
                stPages = szUrl & "&_pgNm=" & Trim(ifile) & "&_ordSrt=asc"
            Else
                If bComprobarStage = True Then
                    stPages = szUrl & "&stg=" & Stage & "&_pgNm=" & Trim(ifile) & "&_ordSrt=asc"
                Else
                    stPages = szUrl & "&_pgNm=" & Trim(ifile) & "&_ordSrt=asc"
                End If
            End If

            ' For date-filtered sports the URL window is always sent, even with NDiasCalendario =
            ' 0, when it spans today's midnight to now; other sports get every page and rely on
            ' the local check.
            If bComprobarFecha = True Then
                stPages = stPages & "&mt.mDt=[" & stfechaD & "Z TO " & stFechaB & "Z]"
            Else

            End If

            Try

                szFile = path & "\file_" & cFaseTipo & "_pgNm=" & Trim(ifile) & "_" & cbody & ".xml"

                XmlFileEv = New Xml.XmlDocument

                Try
                    Using rdXml As Xml.XmlReader = Xml.XmlReader.Create(stPages, New Xml.XmlReaderSettings With {.DtdProcessing = Xml.DtdProcessing.Ignore})
                        XmlFileEv.Load(rdXml)
                    End Using
                Catch err
                    ' Download errors end paging; the status code separates a 404 from other web
                    ' errors in the log.
                    bFinCarga = True
                    httpWrsp = err.Response
                    If httpWrsp.StatusCode = HttpStatusCode.NotFound Then
                        WriteLog("Error, CargarResultadosCompeFase, url: " & stPages & ". Error 404, not found.")
                    Else
                        WriteLog("Error, CargarResultadosCompeFase, url: " & stPages & "Err: " & err.ToString)
                    End If
                Catch ex As Exception
                    bFinCarga = True
                    WriteLog("Error, CargarResultadosCompeFase, url: " & stPages & "Err: " & ex.ToString)
                End Try

                ' Unlike the calendar loop, saving and parsing have no Try of their own, so a
                ' failure here goes to the outer Catch and ends paging.
                If bFinCarga = False Then
                    'Guardando el fichero Xml
                    XmlFileEv.Save(RutaLocal(szFile))

                    XmlEvents = XmlFileEv.SelectNodes("matches/match")
                    'Tratando el tema del evento a nivel de fase--------------------------
                    If XmlEvents.Count <> 0 Then

                        ' The group loader sets its result to True as soon as the page has
                        ' matches, so this False branch is taken only when it fails before
                        ' reaching its match loop.
                        If CargarGrupoDeResultadosSDAPI_2(idDeporte, XmlFileEv) = True Then
                            bCargado = True
                        Else
                            WriteLog("CargarResultadosCompeFase = false, url: " & stPages)
                            bFinCarga = True
                        End If

                        XmlEvents = Nothing
                    Else
                        bFinCarga = True
                    End If

                    ' The move uses strCompeSDAPI.compeSDAPI as set by the group loader from the
                    ' last match it read.
                    MoverArchivoDirectorioProcesadosPerform(sport, Trim(strCompeSDAPI.compeSDAPI), cFaseTipo, szFile)

                End If
            Catch ex As Exception
                bFinCarga = True
                WriteLog("Error, CargarResultadosCompeFase, url: " & stPages)
            End Try

            ifile = ifile + 1

            XmlFileEv = Nothing

        Loop

    End Sub

    ''' <summary>
    ''' Applies one page of results: for each match in the window it reads both team ids, maps the
    ''' feed status to a calendar state and score, and calls ActualizarResultadoPartido_SDAPI_Gs.
    ''' Each competition it updates is added once to SDAPI_CompeticionesCambiadas. Returns True
    ''' whenever the page has at least one match.
    ''' </summary>
    Function CargarGrupoDeResultadosSDAPI_2(ByVal idDeporte As Short, ByVal XmlNd As Xml.XmlDocument) As Boolean
        Dim bResult As Boolean
        Dim i, j As Short
        Dim numGroups As Integer
        Dim stFechaHoraMatchStatus As String
        Dim xmlTeams As Xml.XmlNodeList
        Dim xmlEvent As Xml.XmlNode
        Dim xmlEventsGroups As Xml.XmlNodeList
        Dim xmlNodos As Xml.XmlNodeList

        Try

            'Iniciamos los valores que usaremos para la recepción de datos
            bResult = False

            xmlEventsGroups = XmlNd.SelectNodes("matches/match")

            numGroups = xmlEventsGroups.Count
            szMensaje = ""

            '--------------- Cargando Resultado de grupo de Partidos---------------------------
            If numGroups <> 0 Then

                bResult = True

                For i = 0 To xmlEventsGroups.Count - 1

                    Try
                        ResetStrParSDAPI()

                        xmlTeams = xmlEventsGroups(i).SelectNodes("matchInfo")
                        xmlEvent = xmlEventsGroups(i).SelectSingleNode("matchInfo")

                        strParSDAPI.game_id = Trim(xmlTeams(0).SelectSingleNode("@id").Value)
                        strParSDAPI.dateUTC = Trim(xmlTeams(0).SelectSingleNode("@date").Value)
                        strParSDAPI.dateUTC = Replace(strParSDAPI.dateUTC, "Z", "", , , CompareMethod.Binary)

                        strParSDAPI.WeekValida = strCompeSDAPI.WeekValida

                        Try
                            stFechaHoraMatchStatus = Replace(Trim(xmlTeams(0).SelectSingleNode("@time").Value), "Z", "", , , CompareMethod.Binary)
                        Catch ex As Exception
                            stFechaHoraMatchStatus = ""
                        End Try

                        ' A non-zero WeekValida from the phase mapping keeps week at 0, so only
                        ' competitions with WeekValida 0 take the round number from the feed's
                        ' week attribute.
                        If strCompeSDAPI.WeekValida = 0 Then
                            'Cargando la jornada por el XML, porque no corresponde a una liga

                            Try
                                strParSDAPI.week = Trim(xmlTeams(0).SelectSingleNode("@week").Value)
                            Catch ex As Exception
                                strParSDAPI.week = 0
                            End Try
                        Else
                            strParSDAPI.week = 0
                        End If

                        xmlNodos = xmlTeams(0).SelectNodes("competition")
                        strCompeSDAPI.compeSDAPI = xmlNodos(0).SelectSingleNode("@name").Value

                        ' Unlike the calendar path, dateUTC here holds only "yyyy-MM-dd"; the time
                        ' read above is not appended. A bare date sorts before any
                        ' "yyyy-MM-ddT..." value of the same day, so today's matches pass the
                        ' upper bound of now's hour and minute, and the lower bound is a bare date
                        ' too, so the first day's matches pass it. With NDiasCalendario = 0 the
                        ' lower bound is an empty string, which every value passes.
                        If strCompeSDAPI.FechaDesde <= strParSDAPI.dateUTC And strParSDAPI.dateUTC <= strCompeSDAPI.FechaHasta Then

                            '---------------------------------------------  Capturo datos de los equipos del evento  ----------------------------

                            xmlNodos = xmlTeams(0).SelectNodes("contestants/contestant")

                            ' equipo local/equipoA
                            For j = 0 To xmlNodos.Count - 1

                                ' Here the position attribute has no Try of its own, so a
                                ' contestant without it raises into the per-match Catch and the
                                ' whole match is skipped without a log.
                                If UCase(Trim(xmlNodos(j).SelectSingleNode("@position").Value)) = "HOME" Then

                                    Try
                                        strParSDAPI.home_team_id = Trim(xmlNodos(j).SelectSingleNode("@id").Value)
                                        strParSDAPI.home_team = Trim(xmlNodos(j).SelectSingleNode("@name").Value)
                                    Catch ex As Exception
                                    End Try
                                Else
                                    Try
                                        strParSDAPI.away_team_id = Trim(xmlNodos(j).SelectSingleNode("@id").Value)
                                        strParSDAPI.away_team = Trim(xmlNodos(j).SelectSingleNode("@name").Value)
                                    Catch ex As Exception
                                    End Try
                                End If

                            Next

                            If strParSDAPI.home_team_id <> "" And strParSDAPI.away_team_id <> "" Then

                                xmlTeams = Nothing

                                'matchStatus="Played">
                                Try
                                    xmlTeams = xmlEventsGroups(i).SelectNodes("liveData/matchDetails")
                                    stFechaHoraMatchStatus = Trim(xmlTeams(0).SelectSingleNode("@matchStatus").Value)

                                    ' Same state mapping as the calendar loader plus PLAYING: for
                                    ' competitions with ResultadosDirecto = -1 the state comes
                                    ' from SDAPI_GetEstadoSegunDeporte and the score is read,
                                    ' otherwise the match stays at 0.
                                    Select Case UCase(stFechaHoraMatchStatus)
                                        Case "PLAYED", "AWARDED"
                                            strParSDAPI.idEstado = 7

                                            SDAPI_CogerResultadoSegunDeporte(idDeporte, xmlTeams(0))

                                        Case "FIXTURE"
                                            'idEstado 0: No ha comenzado el encuentro.
                                            strParSDAPI.idEstado = 0

                                        Case "CANCELLED"
                                            'IDEST_NU=100	-->Estado "Resultado Oficial – Retirada (aviso por dorso)"
                                            strParSDAPI.idEstado = 100

                                        Case "POSTPONED"
                                            'idEstado 9: Ha sido aplazado y no se ha disputado, quedando pendiente la fecha de disputa.
                                            strParSDAPI.idEstado = 9

                                        Case "SUSPENDED"
                                            strParSDAPI.idEstado = 8

                                            SDAPI_CogerResultadoSegunDeporte(idDeporte, xmlTeams(0))

                                        Case "PLAYING"

                                            If strCompeSDAPI.ResultadosDirecto = -1 Then

                                                strParSDAPI.idEstado = SDAPI_GetEstadoSegunDeporte(idDeporte, xmlTeams(0))

                                                SDAPI_CogerResultadoSegunDeporte(idDeporte, xmlTeams(0))

                                            Else
                                                strParSDAPI.idEstado = 0
                                            End If

                                        Case Else
                                            strParSDAPI.idEstado = 0
                                    End Select

                                Catch ex As Exception
                                    ' Without liveData/matchDetails the match is mailed and still
                                    ' updated below, with state 0.
                                    strParSDAPI.idEstado = 0
                                    stFechaHoraMatchStatus = "Calendario SDAPI incorrecto, Partido: " & Trim(strCompeSDAPI.compeOE) & " -- " & Trim(strParSDAPI.home_team) & " - " & _
                                        Trim(strParSDAPI.away_team) & ". No tiene seccion 'liveData-matchDetails-matchStatus'. " & _
                                        "Se le asigna estado 'Sin Comenzar' pero hay que corregirlo en la B.D. Optacore."

                                    enviarcorreo(odbcMySQL, "", "Importador de Resultados : Calendario SDAPI incorrecto, Partido: " & Trim(strCompeSDAPI.compeOE) & " -- " & Trim(strParSDAPI.home_team) & " - " & _
                                        Trim(strParSDAPI.away_team), stFechaHoraMatchStatus, 3)

                                End Try

                                ' Only a successful update marks the competition as changed, with
                                ' the same comma-bounded test as the calendar loader, so each id
                                ' is listed once.
                                If ActualizarResultadoPartido_SDAPI_Gs() = True Then
                                    bResult = True
                                    If InStr("," & SDAPI_CompeticionesCambiadas, "," & CStr(Trim(strCompeSDAPI.idCompe)) & ",") = 0 Then
                                        SDAPI_CompeticionesCambiadas = SDAPI_CompeticionesCambiadas & CStr(Trim(strCompeSDAPI.idCompe)) & ","
                                    End If
                                End If

                            Else
                                ' Missing team ids are logged and mailed with code 3, and the
                                ' match is not updated.
                                stFechaHoraMatchStatus = "CargarGrupoDeResultadosSDAPI_2, Partido: " & Trim(strCompeSDAPI.compeOE) & " -- " & Trim(strParSDAPI.home_team) & " - " & _
                                    Trim(strParSDAPI.away_team) & ". No tiene seccion  id's equipos correctos: strParSDAPI.home_team_id = '" & Trim(strParSDAPI.home_team_id) & "' strParSDAPI.away_team_id ='" & Trim(strParSDAPI.away_team_id) & "'"

                                WriteLog(stFechaHoraMatchStatus)

                                enviarcorreo(odbcMySQL, "", "Importador de Resultados : Calendario SDAPI incorrecto, Partido: " & Trim(strCompeSDAPI.compeOE) & " -- " & Trim(strParSDAPI.home_team) & " - " & _
                                    Trim(strParSDAPI.away_team), stFechaHoraMatchStatus, 3)

                            End If
                        End If
                    Catch ex As Exception

                    End Try
                Next

                xmlTeams = Nothing

            End If

        Catch ex As Exception

            ' Failures outside the per-match Catch are mailed; bResult keeps any True already set.
            enviarcorreo(odbcMySQL, "", "Importador de Resultados : Error Cargando grupo de resultados de SDAPI", "CargarGrupoDeResultadosSDAPI_2" & vbNewLine & szMensaje &
                         ex.ToString, 50002)
        End Try

        Return bResult
    End Function

End Module
