' Downloads tennis data from a remote XML feed, saves each document under the tennis folder of
' DiscoLocal, and loads match results into MySQL. DescargarResultadosTenis starts the chain:
' BajarCalendarioTemporada saves the season file and sets TenisTipoFeed. ProcesarTorneos then
' picks the tournaments whose dates are near today, and ProcesarCalendarioTorneoStats downloads
' each match of those tournaments with BajarPartidoTenis and passes it to CargarFicheroPartido.
' GuardarNumeroRondas and ActualizarFechasTorneos choose their key column from TenisTipoFeed, so a
' season file must have been downloaded before they run. The XmlDocument and node-list fields are
' shared by every routine, and so is the global strCompe, so the routines are not meant to run
' concurrently.
Imports OE_DLL_CLASIFICACIONES_64
Imports System.Data.Odbc
Imports ALVIREN.ClasesMySql
Imports System.Xml

Module Mdl_OMO_Tenis
    'OMO
    'Feed principal: http://omo.akamai.elvitra.net/competition.php?competition=0&season_id=2018&feed_type=tt&user=OMO_USER&psw=OMO_PASSWORD
    Public Const ElvitraURLCompeticion As String = "http://omo.akamai.elvitra.net/competition.php?competition=CCC&season_id=SSSS&feed_type=TT&user=OMO_USER&psw=OMO_PASSWORD"
    Public Const ElvitraURLPartidoTenis As String = "http://omo.akamai.elvitra.net/?game_id=GGG&user=OMO_USER&psw=OMO_PASSWORD&feed_type=TT"
    ''' <summary>
    ''' File name templates; the download functions replace the _SSSS, _TTT and _GGGG markers to get
    ''' one file per season, tournament or match.
    ''' </summary>
    Public Const TAB1_NAME As String = "torneos_SSSS.xml"
    Public Const TAB2_NAME As String = "calendario_TTT.xml"
    Public Const TAB7_NAME As String = "tenis_partido_GGGG.Xml"
    Public Const DIRECTORIO_TENIS As String = "\Infofutbol\Tenis"
    ''' <summary>
    ''' Module-level documents and node lists are reused by several routines, and each routine
    ''' overwrites them in turn.
    ''' </summary>
    Dim XmlFileEv As XmlDocument
    Dim XmlFileTor As XmlDocument
    Dim XmlFilePar As XmlDocument
    Dim XmlSeason As XmlDocument
    Dim XmlEvents As XmlNodeList
    Dim XmlJug As XmlNodeList
    Dim XmlData As XmlNodeList
    Dim xmlPar As XmlNodeList

    ''' <summary>
    ''' Season is the local calendar year; in December (GMT month) the next year's season is
    ''' processed as well, so tournaments that start in January are reached in time.
    ''' </summary>
    Public Sub DescargarResultadosTenis()
        Dim iTemporada As Integer = My.Computer.Clock.LocalTime.Year
        WriteLogTenis("Tenis: Inicio descarga de archivos, temporada: " & Trim$(iTemporada))
        ' Inicializacion Variables
        ' Bajar Fixture, calendarios, partido de Semis y Finales.

        'Bajar competiciones Temporada en Curso

        Dim Mes As Integer
        Dim sFileTorneos As String = BajarCalendarioTemporada(iTemporada)
        Dim sError As String
        ' An empty path means the season feed could not be loaded, and in that case nothing
        ' further is attempted.
        If sFileTorneos = "" Then
            ' Grabar LOG para no continuar
            sError = "DescargarResultadosTenis, Error grave no puede bajar ni salvar el fichero de torneos de la Temporada " & Trim$(iTemporada)
            WriteLogTenis("Error, DescargarResultadosTenis, Err: " & sError)
        Else
            ProcesarTorneos(sFileTorneos, iTemporada)

            Mes = My.Computer.Clock.GmtTime.Month
            If Mes = 12 Then
                sFileTorneos = BajarCalendarioTemporada(iTemporada + 1)
                If sFileTorneos <> "" Then
                    ProcesarTorneos(sFileTorneos, iTemporada + 1)
                End If
            End If
            WriteLogTenis("Fin proceso ImportarFicherosTenis")
        End If
    End Sub

    ''' <summary>
    ''' Loads a saved season file and, for each tournament whose date window contains today,
    ''' downloads and processes the calendar of each of its competitions that the database knows
    ''' about. A failure on one tournament is logged and the loop goes on; a failure outside the
    ''' loop ends the run.
    ''' </summary>
    Public Sub ProcesarTorneos(ByVal sFileTorneos As String, ByVal idTemporada As Integer)
        Try
            XmlSeason = New XmlDocument()
            XmlSeason.Load(RutaLocal(sFileTorneos))
        Catch ex As Exception
            WriteLogTenis("Error,  ProcesarTorneos, Err: " + ex.ToString)
            Exit Sub
        End Try

        Try
            Dim XmlTorneo As XmlNodeList
            'Recorrer el XML para obtener las diferentes competiciones
            XmlEvents = XmlSeason.SelectNodes("season/tournament")
            Dim ContadorEventos As Integer = XmlEvents.Count


            Dim i As Integer
            Dim idTorneo As Integer
            Dim sFechaFinTorneo As String
            Dim sFechaInicioTorneo As String
            Dim j As Integer
            Dim k As Integer
            Dim a As Integer
            Dim ContadorTorneos As Integer
            Dim dFechaumento As Date

            Dim ultimaFechaCal As String
            Dim fechaActualCal As String
            Dim nTorneo As String

            ' A missing attribute makes SelectSingleNode return Nothing, and .Value then throws;
            ' each read is wrapped so that it falls back to an empty string.
            For j = 0 To XmlEvents.Count - 1
                Try
                    sFechaInicioTorneo = Trim$(XmlEvents.Item(j).SelectSingleNode("@start_time").Value)
                Catch ex As Exception
                    sFechaInicioTorneo = ""
                End Try

                Try
                    sFechaFinTorneo = Trim$(XmlEvents.Item(j).SelectSingleNode("@end_date").Value)
                Catch ex As Exception
                    sFechaFinTorneo = ""
                End Try

                Try
                    strCompe.nbCompeElvitra = Trim$(XmlEvents.Item(j).SelectSingleNode("@name").Value)
                Catch ex As Exception
                    strCompe.nbCompeElvitra = ""
                End Try
                ' Tournaments with no start_time are skipped silently.
                If sFechaInicioTorneo <> "" Then
                    Try
                        ' Dates are read as yyyy-MM-dd by position and converted implicitly to
                        ' Integer; a malformed date throws and goes to the catch that logs it.
                        If sFechaFinTorneo <> "" Then
                            ' Torneo
                            k = Mid(sFechaFinTorneo, 1, 4)
                            a = Mid(sFechaFinTorneo, 6, 2)
                            i = Mid(sFechaFinTorneo, 9, 2)
                            dFechaumento = New Date(k, a, i)
                            ' Window end is end_date plus 2 days, e.g. end 2018-06-10 gives
                            ' 2018-06-12.
                            dFechaumento = DateAdd(DateInterval.Day, 2, dFechaumento)

                            fechaActualCal = String.Format("{0:0000}", dFechaumento.Year) + "-" + String.Format("{0:00}", dFechaumento.Month) + "-" + String.Format("{0:00}", dFechaumento.Day)
                        Else
                            ' Partido Aislado
                            k = Mid(sFechaInicioTorneo, 1, 4)
                            a = Mid(sFechaInicioTorneo, 6, 2)
                            i = Mid(sFechaInicioTorneo, 9, 2)
                            dFechaumento = New Date(k, a, i)
                            ' With no end_date the event is taken as a single match, and the
                            ' window runs to 23 days after its start.
                            dFechaumento = DateAdd(DateInterval.Day, 23, dFechaumento)

                            fechaActualCal = String.Format("{0:0000}", dFechaumento.Year) + "-" + String.Format("{0:00}", dFechaumento.Month) + "-" + String.Format("{0:00}", dFechaumento.Day)
                        End If

                        k = Mid(sFechaInicioTorneo, 1, 4)
                        a = Mid(sFechaInicioTorneo, 6, 2)
                        i = Mid(sFechaInicioTorneo, 9, 2)
                        dFechaumento = New Date(k, a, i)
                        ' Window start is start_time minus 2 days, e.g. 2018-05-27 gives
                        ' 2018-05-25, so today must lie between 2018-05-25 and 2018-06-12
                        ' inclusive.
                        dFechaumento = DateAdd(DateInterval.Day, -2, dFechaumento)

                        ultimaFechaCal = String.Format("{0:0000}", dFechaumento.Year) + "-" + String.Format("{0:00}", dFechaumento.Month) + "-" + String.Format("{0:00}", dFechaumento.Day)

                        ' Today is built in the same zero-padded yyyy-MM-dd form, so plain string
                        ' comparison orders the dates correctly.
                        nTorneo = String.Format("{0:0000}", My.Computer.Clock.GmtTime.Year) + "-" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Month) + "-" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Day)

                        If nTorneo >= ultimaFechaCal And nTorneo <= fechaActualCal Then
                            'SAcar el Id del torneo
                            XmlTorneo = XmlEvents(j).SelectNodes("competition")
                            For ContadorTorneos = 0 To XmlTorneo.Count - 1
                                ' A non-numeric id throws here, and the catch for the whole
                                ' tournament then logs it, so the remaining competitions of that
                                ' tournament are skipped.
                                idTorneo = Trim$(XmlTorneo.Item(ContadorTorneos).SelectSingleNode("@id").Value)
                                strCompe.idCmpElvitra = idTorneo
                                Try
                                    Dim sTorneo As String = Trim$(XmlTorneo.Item(ContadorTorneos).SelectSingleNode("@name").Value)
                                    ' Category 1 when the competition name contains SINGLES (any
                                    ' case), otherwise 2; if the name attribute is missing, iCat
                                    ' keeps its previous value.
                                    If InStr(UCase(sTorneo), "SINGLES") > 0 Then
                                        strCompe.iCat = 1
                                    Else
                                        strCompe.iCat = 2
                                    End If
                                Catch ex As Exception

                                End Try

                                Reset_StrCompe()

                                ' Only competitions for which GetCompeticionGecaMySql returns a
                                ' positive value get their calendar downloaded and processed, and
                                ' then only for matches near today (bTodos False).
                                If GetCompeticionGecaMySql(odbcMySQL, idTorneo) > 0 Then
                                    Dim sFicheroTorneo As String
                                    sFicheroTorneo = BajarCalendarioTorneo(idTemporada, idTorneo)
                                    ProcesarCalendarioTorneoStats(sFicheroTorneo, idTemporada, idTorneo, False)
                                End If
                            Next ContadorTorneos
                        End If
                    Catch ex As Exception
                        WriteLogTenis("Tenis, ProcesarTorneos: no tien efecha de comienzo correcta, fecha torneo = " & sFechaInicioTorneo & ". Err: " & ex.ToString)
                    End Try
                End If
            Next j
        Catch ex As Exception
            WriteLogTenis("Tenis, ProcesarTorneos: El archivo xml: " & Trim$(sFileTorneos) & " No tiene la estructura esperada. ERR: " & ex.ToString)
        End Try

        XmlSeason = Nothing
    End Sub

    ''' <summary>
    ''' Downloads, without loading into the database, every match in a saved tournament calendar, or
    ''' with bTodos False only matches whose start date is within 3 days before to 2 days after
    ''' today.
    ''' </summary>
    Public Sub ProcesarCalendarioTorneo(ByVal sFicheroTorneo As String, ByVal idTemporada As Integer, ByVal idTorneo As Integer, ByVal bTodos As Boolean)
        Try
            XmlFileTor = New XmlDocument()
            XmlFileTor.Load(RutaLocal(sFicheroTorneo))
        Catch ex As Exception
            WriteLogTenis("Tenis Error, ProcesarCalendarioTorneo, Err: " & ex.ToString)
            Exit Sub
        End Try
        Dim idPartido As Integer
        Dim i As Integer
        Try

            Dim a As Integer
            Dim fechaActualCal As String
            Dim ultimaFechaCal As String
            Dim dFechaumento As Date
            Dim nPartido As String

            Dim k As Integer
            Dim sFechaPartido As String
            ' Matches are taken at exactly three levels below the document node, whatever those
            ' elements are called.
            XmlJug = XmlFileTor.SelectNodes("*/*/*/match")
            For i = 0 To XmlJug.Count - 1
                idPartido = Trim$(XmlJug.Item(i).SelectSingleNode("@id").Value)
                'Bajar Todos los partidos
                If Not bTodos Then
                    sFechaPartido = Trim$(XmlJug.Item(i).SelectSingleNode("@start_time").Value)
                    k = Mid(sFechaPartido, 1, 4)
                    a = Mid(sFechaPartido, 6, 2)
                    Dim iDia As Integer = Mid(sFechaPartido, 9, 2)
                    dFechaumento = New Date(k, a, iDia)
                    dFechaumento = DateAdd(DateInterval.Day, 2, dFechaumento)

                    fechaActualCal = String.Format("{0:0000}", dFechaumento.Year) + "-" + String.Format("{0:00}", dFechaumento.Month) + "-" + String.Format("{0:00}", dFechaumento.Day)

                    dFechaumento = New Date(k, a, iDia)
                    dFechaumento = DateAdd(DateInterval.Day, -3, dFechaumento)

                    ultimaFechaCal = String.Format("{0:0000}", dFechaumento.Year) + "-" + String.Format("{0:00}", dFechaumento.Month) + "-" + String.Format("{0:00}", dFechaumento.Day)

                    nPartido = String.Format("{0:0000}", My.Computer.Clock.GmtTime.Year) + "-" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Month) + "-" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Day)

                    If nPartido >= ultimaFechaCal And nPartido <= fechaActualCal Then
                        BajarPartidoTenis(idPartido)
                    End If
                Else
                    BajarPartidoTenis(idPartido)
                End If
            Next i

        Catch ex As Exception
            WriteLogTenis("Tenis Error, ProcesarCalendarioTorneo, Err: " & ex.ToString)
            Exit Sub
        End Try

        Try
            XmlFileTor = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds the competition-feed URL for all competitions of a season (competition 0, feed type
    ''' TAB1), loads it, saves it as torneos-&lt;season&gt;.xml and returns that path. Returns empty
    ''' only when loading fails; if saving fails, the error is logged and the path is still
    ''' returned.
    ''' </summary>
    Public Function BajarCalendarioTemporada(ByVal idSeason As Integer) As String
        BajarCalendarioTemporada = ""


        ' Bajar Calendario Temporada
        Dim sOMO_URL As String
        Dim sDirectorio As String

        Try
            ' Errors while creating the folder are ignored here; a later save to a missing folder
            ' fails in the save step's catch instead.
            If Not My.Computer.FileSystem.DirectoryExists(RutaLocal(DiscoLocal & DIRECTORIO_TENIS)) Then
                My.Computer.FileSystem.CreateDirectory(RutaLocal(DiscoLocal & DIRECTORIO_TENIS))
            End If

        Catch ex As Exception

        End Try

        sDirectorio = DiscoLocal & "\Infofutbol\Tenis\"
        ' Placeholders are replaced in the concatenation of strOMO.OMO_URL and strOMO.OMO_COMPE,
        ' not in the module constants.
        sOMO_URL = strOMO.OMO_URL & strOMO.OMO_COMPE
        sOMO_URL = Replace(sOMO_URL, "=CCC", "=0")
        sOMO_URL = Replace(sOMO_URL, "=SSSS", "=" & Trim$(idSeason))
        sOMO_URL = Replace(sOMO_URL, "=TT", "=TAB1")
        sOMO_URL = Replace(sOMO_URL, "OMO_USER", strOMO.OMO_User)
        sOMO_URL = Replace(sOMO_URL, "OMO_PASSWORD", strOMO.OMO_Password)

        Dim sFileName As String
        sFileName = TAB1_NAME
        ' The underscore marker becomes a hyphen, e.g. season 2018 gives torneos-2018.xml.
        sFileName = Replace(sFileName, "_SSSS", "-" & Trim$(idSeason))

        Dim sFullpath As String = sDirectorio & sFileName

        Try
            XmlFileEv = New XmlDocument()
            XmlFileEv.Load(RutaLocal(sOMO_URL))
        Catch ex As Exception
            WriteLogTenis("Tenis Error, BajarCalendarioTemporada, Err: " & ex.ToString)
            Exit Function
        End Try


        Try
            XmlFileEv.Save(RutaLocal(sFullpath))
            XmlFileEv = Nothing
            ' TenisTipoFeed is set only here, from the saved file, and later chooses the database
            ' key column in GuardarNumeroRondas and ActualizarFechasTorneos.
            TenisTipoFeed = AdivinarTipoFeed(sFullpath)
        Catch ex As Exception
            WriteLogTenis("Tenis Error, BajarCalendarioTemporada, Err: " & ex.ToString)
        End Try

        BajarCalendarioTemporada = sFullpath
    End Function

    ''' <summary>
    ''' Same as BajarCalendarioTemporada but for one tournament (feed type TAB2), saved as
    ''' calendario-&lt;season&gt;-&lt;tournament&gt;.xml, e.g. season 2018 and tournament 42 give
    ''' calendario-2018-42.xml; TenisTipoFeed is not changed.
    ''' </summary>
    Public Function BajarCalendarioTorneo(ByVal idSeason As Integer, ByVal idTorneo As Integer) As String
        BajarCalendarioTorneo = ""

        ' Bajar Calendario Torneo
        Dim sOMO_URL As String
        Dim sDirectorio As String
        ' Unlike the season download, a failure to create the folder is not caught here and
        ' propagates to the caller.
        If Not My.Computer.FileSystem.DirectoryExists(RutaLocal(DiscoLocal & DIRECTORIO_TENIS)) Then
            My.Computer.FileSystem.CreateDirectory(RutaLocal(DiscoLocal & DIRECTORIO_TENIS))
        End If

        sDirectorio = DiscoLocal & "\Infofutbol\Tenis\"
        sOMO_URL = strOMO.OMO_URL & strOMO.OMO_COMPE
        sOMO_URL = Replace(sOMO_URL, "=CCC", "=" & Trim$(idTorneo))
        sOMO_URL = Replace(sOMO_URL, "=SSSS", "=" & Trim$(idSeason))
        sOMO_URL = Replace(sOMO_URL, "=TT", "=TAB2")
        sOMO_URL = Replace(sOMO_URL, "OMO_USER", strOMO.OMO_User)
        sOMO_URL = Replace(sOMO_URL, "OMO_PASSWORD", strOMO.OMO_Password)


        Dim sFileName As String
        sFileName = TAB2_NAME
        sFileName = Replace(sFileName, "_SSSS", "-" & Trim$(idSeason))
        sFileName = Replace(sFileName, "_TTT", "-" & Trim$(idTorneo))

        Dim sFullpath As String = sDirectorio & sFileName

        Try
            XmlFileEv = New XmlDocument()
            XmlFileEv.Load(RutaLocal(sOMO_URL))
        Catch ex As Exception
            WriteLogTenis("Tenis Error, BajarCalendarioTorneo, Err: " & ex.ToString)
            Exit Function
        End Try


        Try
            XmlFileEv.Save(RutaLocal(sFullpath))
            XmlFileEv = Nothing
        Catch ex As Exception
            WriteLogTenis("Tenis Error, BajarCalendarioTorneo, Err: " & ex.ToString)
        End Try

        BajarCalendarioTorneo = sFullpath
    End Function

    ''' <summary>
    ''' Downloads one match (feed type TAB7) and returns the saved path, or empty if either loading
    ''' or saving fails; callers use the empty string to skip loading the match.
    ''' </summary>
    Public Function BajarPartidoTenis(ByVal idPartido As Integer) As String
        BajarPartidoTenis = ""

        ' Bajar Partido
        Dim sOMO_URL As String
        Dim sDirectorio As String

        If Not My.Computer.FileSystem.DirectoryExists(RutaLocal(DiscoLocal & DIRECTORIO_TENIS)) Then
            My.Computer.FileSystem.CreateDirectory(RutaLocal(DiscoLocal & DIRECTORIO_TENIS))
        End If

        sDirectorio = DiscoLocal & "\Infofutbol\Tenis\"
        sOMO_URL = strOMO.OMO_URL & strOMO.OMO_PARTIDO
        sOMO_URL = Replace(sOMO_URL, "=GGG", "=" & Trim$(idPartido))
        sOMO_URL = Replace(sOMO_URL, "=TT", "=TAB7")
        sOMO_URL = Replace(sOMO_URL, "OMO_USER", strOMO.OMO_User)
        sOMO_URL = Replace(sOMO_URL, "OMO_PASSWORD", strOMO.OMO_Password)

        Dim sFileName As String
        sFileName = TAB7_NAME
        ' Here the marker is replaced with an underscore, e.g. match 555 gives
        ' tenis_partido_555.Xml.
        sFileName = Replace(sFileName, "_GGGG", "_" & Trim$(idPartido))

        Dim sFullpath As String = sDirectorio & sFileName

        Try
            XmlFileEv = New XmlDocument()
            XmlFileEv.Load(RutaLocal(sOMO_URL))


        Catch ex As Exception
            WriteLogTenis("Tenis Error, BajarPartidoTenis, Err: " & ex.ToString)
            Exit Function
        End Try


        Try
            XmlFileEv.Save(RutaLocal(sFullpath))
            XmlFileEv = Nothing
            BajarPartidoTenis = sFullpath
        Catch ex As Exception
            WriteLogTenis("Tenis Error, BajarPartidoTenis, Err: " & ex.ToString)
        End Try

    End Function
    ''' <summary>
    ''' Reads the saved season file and writes the start and end dates of each competition in
    ''' tournaments that end after today into the Competiciones table. Nothing is done if the file
    ''' does not exist.
    ''' </summary>
    Public Sub ActualizarFechasTorneos(ByVal odbcMySQLTmp As OdbcConnection, ByVal idTemporada As Integer)
        Dim ObjCmd As OdbcCommand
        Dim sSql As String

        Dim NumReg As Integer

        Dim nTorneoInicio As String
        Dim nTorneoFin As String
        Dim sFecha As String


        Dim j As Integer

        Dim ContadorEventos As Integer
        Dim ContadorTorneos As Integer


        Dim sFileName As String = TAB1_NAME
        sFileName = Replace(sFileName, "_SSSS", "-" & Trim$(idTemporada))
        ' Path is fixed on drive C, with the same file name rule as BajarCalendarioTemporada.
        sFileName = "c:\infofutbol\tenis\" & sFileName

        If My.Computer.FileSystem.FileExists(RutaLocal(sFileName)) Then

            Try
                XmlSeason = New XmlDocument()
                XmlSeason.Load(RutaLocal(sFileName))

            Catch ex As Exception
                WriteLogTenis("Error,  ProcesarTorneos, Err: " + ex.ToString)
                Exit Sub
            End Try

            Try
                'Recorrer el XML para obtener las diferentes competiciones
                XmlEvents = XmlSeason.SelectNodes("season/tournament")

                Dim sTorneoInicio As String
                Dim sTorneoFin As String
                Dim iIdCompeElvitra As Integer

                ContadorEventos = XmlEvents.Count
                For j = 0 To XmlEvents.Count - 1
                    Try
                        sTorneoInicio = Trim$(XmlEvents.Item(j).SelectSingleNode("@start_time").Value)
                        ' Dates become yyyyMMdd strings, e.g. start 2018-05-27T10:00 gives
                        ' 20180527; the end_date is only stripped of hyphens, so it is expected to
                        ' hold a date with no time part.
                        nTorneoInicio = Mid(sTorneoInicio, 1, 10)
                        nTorneoInicio = Replace(nTorneoInicio, "-", "")


                        sTorneoFin = Trim$(XmlEvents.Item(j).SelectSingleNode("@end_date").Value)
                        nTorneoFin = Replace(sTorneoFin, "-", "")


                        sFecha = String.Format("{0:0000}", My.Computer.Clock.GmtTime.Year) + String.Format("{0:00}", My.Computer.Clock.GmtTime.Month) + String.Format("{0:00}", My.Computer.Clock.GmtTime.Day)

                        ' Strictly less, so a tournament whose end date is today is no longer
                        ' updated.
                        If sFecha < nTorneoFin Then
                            'SAcar el Id del torneo
                            xmlPar = XmlEvents.Item(j).SelectNodes("competition")
                            For ContadorTorneos = 0 To xmlPar.Count - 1
                                iIdCompeElvitra = Trim$(xmlPar.Item(ContadorTorneos).SelectSingleNode("@id").Value)

                                sSql = ""
                                ' TenisTipoFeed 1 matches on idCompeElvitra, 2 on idCompeGsmUnico;
                                ' for any other value the statement stays empty.
                                Select Case TenisTipoFeed
                                    Case 1
                                        sSql = "UPDATE Competiciones SET FechaInicio = ?, FechaFin = ? WHERE idDeporte  IN (12, 112, 212) AND idCompeElvitra = " & Trim$(iIdCompeElvitra)
                                    Case 2
                                        sSql = "UPDATE Competiciones SET FechaInicio = ?, FechaFin = ? WHERE idDeporte  IN (12, 112, 212) AND idCompeGsmUnico = " & Trim$(iIdCompeElvitra)

                                End Select
                                ObjCmd = New OdbcCommand(sSql, odbcMySQL)
                                ' ODBC parameters are positional, so the names passed here are not
                                ' used and the order of adding must match the order of the
                                ' question marks.
                                ObjCmd.Parameters.AddWithValue("@FechaInicio", Trim(nTorneoInicio))
                                ObjCmd.Parameters.AddWithValue("@FechaFin", Trim(nTorneoFin))
                                Try
                                    NumReg = ObjCmd.ExecuteNonQuery
                                Catch ex As Exception
                                    WriteLogTenis("Tenis, ActualizarFechasTorneos, Err: " + ex.ToString)
                                End Try

                            Next ContadorTorneos
                        End If
                    Catch ex As Exception
                        WriteLogTenis("Tenis, ActualizarFechasTorneos, ERR: " + ex.ToString)
                    End Try

                Next j
            Catch ex As Exception
                WriteLogTenis("Tenis, ActualizarFechasTorneos, ERR: " + ex.ToString)
            End Try
            XmlSeason = Nothing
        End If
    End Sub
    ''' <summary>
    ''' For one tournament calendar: stores the round count and, with bTodos False, downloads each
    ''' non-qualifying match dated within 3 days before to 2 days after today (GMT), loads it with
    ''' CargarFicheroPartido and deletes the file. With bTodos True, every such match is downloaded,
    ''' loaded and moved to a per-competition archive folder.
    ''' </summary>
    Public Sub ProcesarCalendarioTorneoStats(ByVal sFicheroTorneo As String, ByVal idTemporada As Integer, ByVal idTorneo As Integer, ByVal bTodos As Boolean)
        Try
            XmlFileTor = New XmlDocument()
            XmlFileTor.Load(RutaLocal(sFicheroTorneo))
        Catch ex As Exception
            WriteLogTenis("Tenis Error, ProcesarCalendarioTorneo, Err: " & ex.ToString)
            Exit Sub
        End Try
        Dim idPartido As Integer
        Dim i As Integer
        Dim j As Integer
        Try

            Dim a As Integer
            Dim fechaActualCal As String
            Dim ultimaFechaCal As String
            Dim dFechaumento As Date
            Dim nPartido As String

            Dim k As Integer
            Dim sFechaPartido As String
            ' The root must be tournament; rounds are read in document order.
            XmlJug = XmlFileTor.SelectNodes("tournament/competition/round")
            Dim NumRondas As Integer = XmlJug.Count

            'El ultimo round de cada torneo deberia ser el ROUND 0 (QUALYFING), 1(final), 1(Final),Winner, 0(Qualifying)
            'Odre de las Rondase de 0 a ...
            Dim sNombreRonda As String
            If NumRondas > 0 Then
                ' Matches are processed only when the last round is named FINAL or FINALS (any
                ' case); otherwise the calendar is taken as incomplete and skipped.
                If UCase(Trim$(XmlJug.Item(NumRondas - 1).SelectSingleNode("@name").Value)) = "FINAL" Or UCase(Trim$(XmlJug.Item(NumRondas - 1).SelectSingleNode("@name").Value)) = "FINALS" Then
                    strCompe.nRondasStats = NumRondas
                    ' The round count is stored both in strCompe and in the NTarjetasCiclo column
                    ' of the competition.
                    GuardarNumeroRondas(odbcMySQL, idTorneo, NumRondas)

                    For i = 0 To XmlJug.Count - 1
                        sNombreRonda = Trim$(XmlJug.Item(i).SelectSingleNode("@name").Value)

                        ' Rounds whose name contains QUALIFYING are skipped, so their matches are
                        ' never downloaded.
                        If InStr(UCase(sNombreRonda), "QUALIFYING") = 0 Then
                            'Son los Partidos
                            xmlPar = XmlJug(i).SelectNodes("match")
                            For j = 0 To xmlPar.Count - 1
                                idPartido = Trim$(xmlPar.Item(j).SelectSingleNode("@id").Value)
                                'Bajar Todos los partidos
                                If Not bTodos Then
                                    sFechaPartido = Trim$(xmlPar.Item(j).SelectSingleNode("@start_time").Value)
                                    k = Mid(sFechaPartido, 1, 4)
                                    a = Mid(sFechaPartido, 6, 2)
                                    Dim iDia As Integer = Mid(sFechaPartido, 9, 2)
                                    dFechaumento = New Date(k, a, iDia)
                                    dFechaumento = DateAdd(DateInterval.Day, 2, dFechaumento)

                                    fechaActualCal = String.Format("{0:0000}", dFechaumento.Year) + "-" + String.Format("{0:00}", dFechaumento.Month) + "-" + String.Format("{0:00}", dFechaumento.Day)

                                    dFechaumento = New Date(k, a, iDia)
                                    dFechaumento = DateAdd(DateInterval.Day, -3, dFechaumento)

                                    ultimaFechaCal = String.Format("{0:0000}", dFechaumento.Year) + "-" + String.Format("{0:00}", dFechaumento.Month) + "-" + String.Format("{0:00}", dFechaumento.Day)

                                    nPartido = String.Format("{0:0000}", My.Computer.Clock.GmtTime.Year) + "-" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Month) + "-" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Day)

                                    ' Same window as in ProcesarCalendarioTorneo: a match starting
                                    ' 2018-06-01 is fetched from 2018-05-29 through 2018-06-03.
                                    If nPartido >= ultimaFechaCal And nPartido <= fechaActualCal Then
                                        Dim sFullname As String = BajarPartidoTenis(idPartido)
                                        If sFullname <> "" Then
                                            CargarFicheroPartido(odbcMySQL, sFullname)
                                            Try
                                                ' The match file is removed once it has been loaded;
                                                ' a delete failure is ignored.
                                                My.Computer.FileSystem.DeleteFile(RutaLocal(sFullname))
                                            Catch ex As Exception

                                            End Try

                                        End If

                                    End If
                                Else
                                    Dim sFullname As String = BajarPartidoTenis(idPartido)
                                    If sFullname <> "" Then
                                        CargarFicheroPartido(odbcMySQL, sFullname)
                                        Dim sPath As String
                                        Try
                                            ' Archive folder is Torneos\ plus
                                            ' strCompe.idCmpElvitra padded to five digits, e.g.
                                            ' 123 gives Torneos\00123; the move overwrites an
                                            ' existing file and any error is ignored, leaving the
                                            ' file where it was.
                                            sPath = DiscoLocal & "\Infofutbol\Tenis\" & "Torneos\" & String.Format("{0:00000}", strCompe.idCmpElvitra)
                                            sPath = sPath & "\" & My.Computer.FileSystem.GetName(sFullname)
                                            My.Computer.FileSystem.MoveFile(RutaLocal(sFullname), RutaLocal(sPath), True)
                                        Catch ex As Exception

                                        End Try

                                    End If

                                End If
                            Next j
                        End If
                    Next i
                Else
                    sNombreRonda = ""
                    For i = 0 To NumRondas - 1
                        sNombreRonda = sNombreRonda + Trim$(XmlJug.Item(i).SelectSingleNode("@name").Value) & ", "
                    Next i


                End If
            Else

            End If
        Catch ex As Exception
            WriteLogTenis("Tenis Error, ProcesarCalendarioTorneo, Err: " & ex.ToString)
            Exit Sub
        End Try

        Try
            XmlFileTor = Nothing
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Writes the round count into NTarjetasCiclo of the tennis competition, using the key column
    ''' chosen by TenisTipoFeed; errors go to the general log, not the tennis log.
    ''' </summary>
    Public Sub GuardarNumeroRondas(ByVal odbcMySQLTmp As OdbcConnection, ByVal idTorneo As Integer, ByVal numeroRondas As Integer)
        Dim ObjCmd As OdbcCommand
        Dim sSql As String
        Dim iNum As Integer
        ' The values are joined into the SQL text; both are Integers, so only digits and a
        ' possible minus sign can appear in it.
        sSql = " UPDATE Competiciones SET NTarjetasCiclo = " & Trim$(numeroRondas)
        Select Case TenisTipoFeed
            Case 1
                sSql = sSql & " WHERE idCompeElvitra = " & Trim$(idTorneo) & " AND idDeporte IN (12, 112, 212)"
            Case 2
                sSql = sSql & " WHERE idCompeGsmUnico = " & Trim$(idTorneo) & " AND idDeporte IN (12, 112, 212)"

        End Select
        Try
            ObjCmd = New OdbcCommand(sSql, odbcMySQLTmp)
            iNum = ObjCmd.ExecuteNonQuery
            If iNum = 0 Then
            End If
        Catch ex As Exception
            WriteLog("GuardarNumeroRondas, Err: " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' ContadorTiempo is shared with other callers, so the calendars are regenerated on every
    ''' second call, starting from the shared count.
    ''' </summary>
    Public Sub RealizarEnvios(ByVal odbcMySQLTmp As OdbcConnection)
        ContadorTiempo = ContadorTiempo + 1

        ' The CND calendar is generated only when bGenerarCR3 has been set since the last run;
        ' both flags and pending lists are cleared after use, so each request is sent once.
        If ContadorTiempo = 2 Then
            ContadorTiempo = 0
            If bGenerarCR3 Then
                bGenerarCR3 = False
                GenerarCalendarios(odbcMySQLTmp, sGenerarCalendarioDirecto, "CND")
                sGenerarCalendarioDirecto = ""
            End If
            GenerarCalendarios(odbcMySQLTmp, sGenerarCalendario, "CAL")
            sGenerarCalendario = ""

        End If
    End Sub
    Public Sub ComprobarSiResultadosActualizados(ByVal odbcMySQLTmp As OdbcConnection)
        ContadorResultados = ContadorResultados + 1
        ' Starting from 0, calls 1 to 15 only count, and the 16th makes the counter 16, which runs
        ' the check and resets the counter to 0.
        If ContadorResultados > 15 Then
            ComprobarSiPartidosMuchoTiempoSinActualizarResultadosMySql(odbcMySQLTmp)
            ContadorResultados = 0
        End If
    End Sub

End Module
