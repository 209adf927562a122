' Downloads XML feeds for competitions from a remote provider and stores them under the local
' disk's elvitra\recibidos folder. The two scheduling routines query the Competiciones and
' Calendario tables over an ODBC connection supplied by the caller. For each competition row they
' call BajarArchivoTipoCompeticion with the provider competition id, the season id and a feed
' type. That routine fills placeholder tokens in a URL built from Mdl_Globales.strOMO and in a
' file name template defined here, loads the XML into the module field XmlFileEv, then saves it to
' disk. Failures are written through WriteLog and either end the routine or set the caller's
' connection flag to False.
Imports System.IO


Module Mdl_OMO


    ' elvitra Competitions
    Public Const ElvitraURLCompeticion As String = "http://omo.akamai.elvitra.net/competition.php?competition=CCC&season_id=SSSS&feed_type=TT&user=OMO_USER&psw=OMO_PASSWORD"

    ' elvitra Feeds F1, F1A, F3, F3A
    Public Const F1_NAME = "srml-CCC-SSSS-results.xml"
    Public Const F1A_NAME = "f1a-srml-CCC-SSSS-results.xml"
    Public Const F3_NAME = "srml-CCC-SSSS-standings.xml"
    Public Const F15_NAME = "srml-CCC-SSSS-rankings.xml"
    Public Const F26_NAME = "football_results-CCC-FFFF-HH.xml"

    ' elvitra Feeds F34, F36, F37, F40, F42
    Public Const F34_NAME_GOALS = "sstz_tp_30_SSSS_CCC_goals_0.xml"
    Public Const F34_NAME_ASSIST = "sstz_tp_30_SSSS_CCC_assist_0.xml"
    Public Const F34_NAME_GOALS_ASSIST = "sstz_tp_30_SSSS_CCC_goal+goal_assist_0.xml"
    Public Const F34_NAME_YELOW_CARD = "sstz_tp_30_SSSS_CCC_yelow_card_0.xml"
    Public Const F34_NAME_RED_CARD = "sstz_tp_30_SSSS_CCC_red_card_0.xml"
    Public Const F36_NAME = "srml-CCC-SSSS-seasonstandings.xml"
    Public Const F40_NAME = "srml-CCC-SSSS-squads.xml"
    Public Const F42_NAME = "f42-CCC-SSSS-results.xml"

    Public Const F37_NAME = "f37-CCC-SSSS-officials.xml"
    Public Const F45_NAME = "f45-CCC-SSSS-venues.xml"

    Public OMO_USER As String = "<ELVITRA_USER>"
    Public OMO_PASSWORD As String = "<ELVITRA_PASSWORD>"

    ' XML related variables
    Dim XmlFileEv As System.Xml.XmlDocument

    ''' <summary>
    ''' Downloads the F1 feed for every competition with opcResultados 4, idEstado 0 and a positive
    ''' idCompeElvitra.
    ''' </summary>
    Public Sub BajarCalendariosElvitra(odbcMySqlTmp As Odbc.OdbcConnection, ByRef bConexionMySqlTmp As Boolean)

        Dim wCalend As Integer
        Dim strSQL As String
        'variables capa datos
        Dim data As DataTable
        Dim dataAdapter As Odbc.OdbcDataAdapter
        Dim err As Exception

        ' MOD 8 Ene 2015
        strSQL = "SELECT idCompe, idCompeElvitra, idSeasonElvitra FROM Competiciones "
        ' The opcResultados value is concatenated as the literal text 4, so this query has no
        ' parameters.
        strSQL = strSQL & " WHERE opcResultados = " & Trim(CStr(4))
        strSQL = strSQL & " AND idEstado = 0"
        strSQL = strSQL & " AND idCompeElvitra > 0"

        data = New DataTable

        Try
            dataAdapter = New Odbc.OdbcDataAdapter(strSQL, odbcMySqlTmp)
            ' If the query fails, the routine logs and exits without changing bConexionMySqlTmp.
            dataAdapter.Fill(data)
            dataAdapter.Dispose()
            dataAdapter = Nothing
        Catch ex As Exception
            err = ex
            WriteLog("BajarCalendariosElvitra: SQL sentence " & strSQL & ". ERR: " & err.ToString)
            Exit Sub
        End Try

        Try
            For wCalend = 0 To (data.Rows.Count - 1)
                ' BajarArchivoTipoCompeticion catches its own load and save errors. An exception
                ' reaching this Catch comes from the loop itself, such as a DBNull id failing
                ' conversion to Integer, and it stops the remaining rows.
                Call BajarArchivoTipoCompeticion(data.Rows(wCalend).Item("idCompeElvitra"), data.Rows(wCalend).Item("idSeasonElvitra"), "F1")
            Next
            data = Nothing
        Catch ex As Exception
            WriteLog("BajarCalendariosElvitra: Error, sentencia SQl = " & strSQL & ". Err:" & ex.ToString)
            bConexionMySqlTmp = False
        End Try
    End Sub

    ''' <summary>
    ''' Runs two passes. The first fetches F26 for carousel competitions that have any fixture
    ''' before the current GMT time with idEstado below 7. The second fetches F1 for the same kind
    ''' of competition, limited to idDeporte 1 or 101, with an idEstado 0 fixture before GMT minus
    ''' 105 minutes.
    ''' </summary>
    Public Sub BajarResultadosElvitra(odbcMySqlTmp As Odbc.OdbcConnection, ByRef bConexionMySqlTmp As Boolean)
        Dim wCalend As Integer
        Dim strSQL As String
        'variables capa datos
        Dim data As DataTable
        Dim dataAdapter As Odbc.OdbcDataAdapter
        Dim err As Exception
        Dim sfechaHoraUTC As String

        ' Zero-padded into yyyy-MM-ddTHH:mm:ss text, so a GMT time of 9:05:07 becomes
        ' "...T09:05:07", and that text is compared with CAL.FechaUTC.
        Dim FechaUltimaActualizacion As Date = My.Computer.Clock.GmtTime

        sfechaHoraUTC = String.Format("{0:0000}", FechaUltimaActualizacion.Year) & "-" & String.Format("{0:00}", FechaUltimaActualizacion.Month) & "-" _
                        & String.Format("{0:00}", FechaUltimaActualizacion.Day)
        sfechaHoraUTC = sfechaHoraUTC & "T" & String.Format("{0:00}", FechaUltimaActualizacion.Hour) & ":" _
                        & String.Format("{0:00}", FechaUltimaActualizacion.Minute) & ":" & String.Format("{0:00}", FechaUltimaActualizacion.Second)

        ' Nothing runs when the flag comes in False. A failure in the first pass's loop sets it
        ' False, but the second pass still runs in the same call.
        If bConexionMySqlTmp Then

            ' MOD 27 Oct 2022 - paso todos los feed a FEED 26 ELVITRA, para foto y calendario 
            ' compe con resu sin carrusel
            strSQL = "SELECT DISTINCT (CAL.idCompe), COM.idSeasonElvitra, COM.idCompeElvitra, COM.opcCarrusel FROM Calendario CAL, Competiciones COM"
            ' ODBC binds "?" placeholders by position, so the name "FechaUTC" given at
            ' AddWithValue does not matter; only the order does.
            strSQL = strSQL & " WHERE CAL.FechaUTC < ?"
            strSQL = strSQL & " AND CAL.idEstado < 7"
            ' MySQL applies DISTINCT to the whole selected row, not only to idCompe. Because the
            ' COM columns come through the join on idCompe, this still yields one row per
            ' competition.
            strSQL = strSQL & " AND CAL.idCompe IN ("
            strSQL = strSQL & " SELECT idCompe FROM Competiciones"
            strSQL = strSQL & " WHERE opcResultados = " & Trim(CStr(4))
            strSQL = strSQL & " AND opcCarrusel = -1"
            strSQL = strSQL & " AND idCompeElvitra > 0"
            strSQL = strSQL & " AND idEstado = 0"
            strSQL = strSQL & ")"
            strSQL = strSQL & " AND CAL.idCompe = COM.idCompe"

            data = New DataTable

            Try
                dataAdapter = New Odbc.OdbcDataAdapter(strSQL, odbcMySqlTmp)
                dataAdapter.SelectCommand.Parameters.AddWithValue("FechaUTC", Trim(sfechaHoraUTC))
                dataAdapter.Fill(data)
                dataAdapter.Dispose()
                dataAdapter = Nothing
            Catch ex As Exception
                err = ex
                WriteLog("BajarCalendariosElvitra: SQL sentence " & strSQL & ". ERR: " & err.ToString)
                Exit Sub
            End Try

            Try
                For wCalend = 0 To (data.Rows.Count - 1)
                    ' Passes "F26", which selects the template that carries the date and time
                    ' tokens.
                    Call BajarArchivoTipoCompeticion(data.Rows(wCalend).Item("idCompeElvitra"), data.Rows(wCalend).Item("idSeasonElvitra"), "F26")
                Next
                data = Nothing
            Catch ex As Exception
                WriteLog("BajarResultadosElvitra: Error, sentencia SQl = " & strSQL & ". Err:" & ex.ToString)
                bConexionMySqlTmp = False
            End Try

            ' The cutoff is recomputed from a fresh GMT reading. For example, 10:30:00 GMT gives
            ' 08:45:00, so fixtures between that time and now are excluded in the second pass.
            FechaUltimaActualizacion = DateAdd(DateInterval.Minute, -105, My.Computer.Clock.GmtTime) ' was 120

            sfechaHoraUTC = String.Format("{0:0000}", FechaUltimaActualizacion.Year) & "-" & String.Format("{0:00}", FechaUltimaActualizacion.Month) & "-" _
                        & String.Format("{0:00}", FechaUltimaActualizacion.Day)
            sfechaHoraUTC = sfechaHoraUTC & "T" & String.Format("{0:00}", FechaUltimaActualizacion.Hour) & ":" _
                            & String.Format("{0:00}", FechaUltimaActualizacion.Minute) & ":" & String.Format("{0:00}", FechaUltimaActualizacion.Second)

            ' MOD 6 Nov 2013
            ' solo deportes no carrusel
            ' feed1
            strSQL = "SELECT DISTINCT(CAL.idCompe), COM.idSeasonElvitra, COM.idCompeElvitra, COM.opcCarrusel FROM Calendario CAL, Competiciones COM"
            strSQL = strSQL & " WHERE CAL.FechaUTC < ?"
            ' Only fixtures with idEstado 0 count here, unlike the "< 7" test in the first pass.
            strSQL = strSQL & " AND CAL.idEstado = 0"
            strSQL = strSQL & " AND CAL.idCompe IN ("
            strSQL = strSQL & " SELECT idCompe FROM Competiciones"
            strSQL = strSQL & " WHERE opcResultados = " & Trim(CStr(4))
            strSQL = strSQL & " AND opcCarrusel = -1"
            strSQL = strSQL & " AND idCompeElvitra > 0"
            strSQL = strSQL & " AND idEstado = 0"
            strSQL = strSQL & " AND (idDeporte = 1 OR idDeporte = 101)" ' MOD 12 jun 2019
            strSQL = strSQL & ")"
            strSQL = strSQL & " AND CAL.idCompe = COM.idCompe"

            data = New DataTable

            Try
                dataAdapter = New Odbc.OdbcDataAdapter(strSQL, odbcMySqlTmp)
                dataAdapter.SelectCommand.Parameters.AddWithValue("FechaUTC", Trim(sfechaHoraUTC))
                dataAdapter.Fill(data)
                dataAdapter.Dispose()
                dataAdapter = Nothing
            Catch ex As Exception
                err = ex
                WriteLog("BajarCalendariosElvitra: SQL sentence " & strSQL & ". ERR: " & err.ToString)
                Exit Sub
            End Try

            Try
                For wCalend = 0 To (data.Rows.Count - 1)
                    ' A competition matched by both passes gets F26 and then F1 in the same call.
                    Call BajarArchivoTipoCompeticion(data.Rows(wCalend).Item("idCompeElvitra"), data.Rows(wCalend).Item("idSeasonElvitra"), "F1")
                Next
                data = Nothing
            Catch ex As Exception
                WriteLog("BajarResultadosElvitra: Error, sentencia SQl = " & strSQL & ". Err:" & ex.ToString)
                bConexionMySqlTmp = False
            End Try

        End If


    End Sub

    ''' <summary>
    ''' Builds the URL and the local file name from the same three inputs, loads the remote XML, and
    ''' saves it. Every failure is logged and ends the call without raising it to the caller.
    ''' </summary>
    Public Sub BajarArchivoTipoCompeticion(lidCElvitra As Integer, idSeason As Integer, sTipo As String)

        Dim sAño As String
        Dim sFecha As String
        Dim sHora As String
        Dim sDirectorioRaiz As String
        Dim LocalFolder1 As String
        Dim strUrlFeedElvitra As String
        Dim sFileSource As String

        Dim err As Exception

        ' PRODUCCION
        ' obtengo el feed
        sAño = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
        sFecha = sAño & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
        sHora = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

        ' directorio
        ' directorio ROOT
        Call CrearDirectoriosNecesarios(DiscoLocal, "\Drasara\elvitra\recibidos\")
        ' Built from the same DiscoLocal value and relative path passed to
        ' CrearDirectoriosNecesarios on the line above.
        sDirectorioRaiz = DiscoLocal & "\Drasara\elvitra\recibidos\"

        ' productivo
        strUrlFeedElvitra = Mdl_Globales.strOMO.OMO_URL & Mdl_Globales.strOMO.OMO_COMPE

        ' Trim turns the integer ids into text. For example, ids 8 and 123 with type F26 give
        ' "competition=8&season_id=123&feed_type=F26".
        strUrlFeedElvitra = Replace(strUrlFeedElvitra, "=CCC", "=" & Trim(lidCElvitra))
        strUrlFeedElvitra = Replace(strUrlFeedElvitra, "=SSSS", "=" & Trim(idSeason))
        strUrlFeedElvitra = Replace(strUrlFeedElvitra, "=TT", "=" & Trim(sTipo))
        ' The credentials are substituted only into the URL; the catch block below masks both
        ' values again before logging.
        strUrlFeedElvitra = Replace(strUrlFeedElvitra, "OMO_USER", Mdl_Globales.strOMO.OMO_User)
        strUrlFeedElvitra = Replace(strUrlFeedElvitra, "OMO_PASSWORD", Mdl_Globales.strOMO.OMO_Password)

        ' Elvitra FileData
        sFileSource = ""

        ' UCase lets "f26" match as well as "F26". F3 and F4 share one template. Any other type
        ' leaves sFileSource empty, so LocalFolder1 is just the root directory.
        Select Case UCase(sTipo)
            Case "F1"               ' calendario
                sFileSource = F1_NAME
            Case "F1A"          ' calendario Alt
                sFileSource = F1A_NAME

            Case "F3"           ' classification by Leagues season
                sFileSource = F3_NAME
            Case "F4"           ' classification by Leagues season
                sFileSource = F3_NAME
            Case "F15"          ' rankings
                sFileSource = F15_NAME

            Case "F26"          ' resultados
                sFileSource = F26_NAME

            Case "F36"          ' resultados
                sFileSource = F36_NAME

            Case "F37"          ' Officiales y arbitros
                sFileSource = F37_NAME
            Case "F40"          ' plantillas
                sFileSource = F40_NAME

            Case "F42"          ' Estadisticas varias
                sFileSource = F42_NAME

            Case "F45"          ' Sedes 
                sFileSource = F45_NAME
            Case Else

        End Select

        ' vuelvo a retocar el nombre de archivo que debo bajar
        sFileSource = Replace(sFileSource, "-CCC", "-" & Trim(lidCElvitra))
        ' With ids 8 and 123, "srml-CCC-SSSS-results.xml" becomes "srml-8-123-results.xml", so
        ' each F1 run reuses one name. F26 instead takes "-FFFF" as yyyyMMdd and "-HH" as HHmmss,
        ' which gives a distinct file for each second.
        sFileSource = Replace(sFileSource, "-SSSS", "-" & Trim(idSeason))
        sFileSource = Replace(sFileSource, "-TT", "-" & Trim(sTipo))
        sFileSource = Replace(sFileSource, "-FFFF", "-" & Trim(sFecha))
        sFileSource = Replace(sFileSource, "-HH", "-" & Trim(sHora))

        ' completo el path con el nombre de archivo
        LocalFolder1 = sDirectorioRaiz & sFileSource


        ' bajo el archivo recuperado en el directorio indicado
        Try
            ' XmlReader.Create with a URL string fetches the document itself. Ignore skips DTD
            ' declarations, where the default setting would throw on them.
            XmlFileEv = New System.Xml.XmlDocument
            Dim settingsXml As New System.Xml.XmlReaderSettings
            settingsXml.DtdProcessing = System.Xml.DtdProcessing.Ignore
            Using readerXml As System.Xml.XmlReader = System.Xml.XmlReader.Create(strUrlFeedElvitra, settingsXml)
                XmlFileEv.Load(readerXml)
            End Using

        Catch ex As Exception
            err = ex
            ' The password is masked first and then the user name, so neither appears in the log
            ' line.
            WriteLog(" BajarArchivoTipoCompeticion: URL: " & Replace(Replace(strUrlFeedElvitra, Mdl_Globales.strOMO.OMO_Password, "****"), Mdl_Globales.strOMO.OMO_User, "****") & ". Error, " & err.ToString)
            Exit Sub
        End Try

        Try
            ' XmlDocument.Save overwrites an existing file at the path returned by RutaLocal,
            ' which is why a repeated F1 download replaces the earlier copy.
            XmlFileEv.Save(RutaLocal(LocalFolder1))
            ' Cleared only after a successful save; on a save error the field keeps the loaded
            ' document until the next call replaces it.
            XmlFileEv = Nothing
        Catch ex As Exception
            err = ex
            WriteLog(" BajarArchivoTipoCompeticion, salvar archivo: " & LocalFolder1 & ". Error, " & err.ToString)
            Exit Sub
        End Try


    End Sub


End Module
