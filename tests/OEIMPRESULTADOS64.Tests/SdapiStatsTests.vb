Imports System.Data.Odbc
Imports OE_IMP_RESULTADOS_64

''' <summary>
''' SDAPI and STATS calendars, results and standings through the importer's routines, from feed
''' files the tests put on the stand-in server.
''' </summary>
Public Class SdapiStatsTests

    ''' <summary>
    ''' Connection to the database built in the constructor. It is also placed in Mdl_Globales, so
    ''' the routines under test write to the same database the asserts read.
    ''' </summary>
    Private cn As OdbcConnection
    ''' <summary>
    ''' Each test appends the stage, page, sort order and date window to this base, and registers
    ''' one page for that full URL. The tmcl value 'tm1' is the idCompeSDAPI given to competition
    ''' 100.
    ''' </summary>
    Private ReadOnly sUrlPartidos As String = "http://127.0.0.1:8099/soccerdata/match/outletkey/?tmcl=tm1&_rt=b&_fmt=xml&live=yes"

    ''' <summary>
    ''' xUnit builds a new instance for every test method, so this runs before each test and every
    ''' test starts from these seed rows.
    ''' </summary>
    Public Sub New()
        CarpetaTrabajo("sdapi")
        PonerConfiguracion()
        cn = CrearBaseDatos("t_sdapi")
        ' Mdl_Globales is module state shared by the whole process. Each constructor run replaces
        ' the connection, flag and log file that the routines under test use.
        Mdl_Globales.odbcMySQL = cn
        Mdl_Globales.bConexionMySql = True
        Mdl_Globales.FicheroLog = Mdl_Funciones_Comunes.GetnbFicheroLog()
        Mdl_Funciones.OMO_Sacar_Configuracion()
        ' The folder Main creates at start.
        Mdl_Funciones_Comunes.CrearDirectoriosNecesarios("c:", "\Drasara\Importar\SDAPI")
        ' Competition 100 is tied to feed competition 'tm1', the tmcl value in sUrlPartidos. This
        ' link is how the tested routines reach the pages registered below.
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, nbCompe, Temporada, idDeporte, idTipoCompe, idEstado, opcResultados, idCompeSDAPI, idTipoClasificacion) VALUES (100, 'Liga', 2026, 1, 2, 0, 5, 'tm1', 10000)")
        ' Phase 1 of competition 100. The calendar test expects CodFase 1 on the match it creates.
        EjecutarSql(cn, "INSERT INTO CompeticionesFases (idCompe, CodFase, TFases, NJornadas) VALUES (100, 1, 3, 10)")
        ' Every sport used in these tests has a concept row with the sport's id. Its name is the
        ' path segment of the URL the test registers: soccerdata here, basketballdata for sport 3,
        ' and soccer under idTipo 50 for the STATS test.
        EjecutarSql(cn, "INSERT INTO Conceptos (idConcepto, idTipo, nbConcepto) VALUES (1, 34, 'soccerdata')")
        ' Phase 1 maps to stage 'stg1', the stg parameter in the registered URLs. The round name
        ' is the same text as the stage name Partido writes.
        EjecutarSql(cn, "INSERT INTO Geca_Gsm (idCompe, CodFase, idCompeGsm, idCompeSDAPI, stageSDAPI, nbRoundGsm) VALUES (100, 1, 99999, 'tm1', 'stg1', 'Regular Season')")
        ' Teams 1 and 2 carry the contestant ids tA and tB that Partido puts as home and away.
        ' This is why the created match expects idLoc 1 and idVis 2.
        EjecutarSql(cn, "INSERT INTO Equipos (idEquipo, nbEquipo, idEquipoSDAPI, idDeporte, Pais) VALUES (1,'Alfa','tA',1,'ESP'),(2,'Beta','tB',1,'ESP')")
    End Sub

    Private Function Partido(ByVal sId As String, ByVal dFecha As Date, ByVal sEstado As String, Optional ByVal sMarcador As String = "") As String
        Return "<match><matchInfo id=""" & sId & """ date=""" & dFecha.ToString("yyyy-MM-dd") & "Z"" time=""" & dFecha.ToString("HH:mm:ss") & "Z"" week=""3"">" &
            "<competition name=""Liga"" area=""SPAIN""/><stage id=""stg1"" name=""Regular Season""/>" &
            "<contestants><contestant position=""home"" id=""tA"" name=""Alfa""/><contestant position=""away"" id=""tB"" name=""Beta""/></contestants></matchInfo>" &
            "<liveData><matchDetails matchStatus=""" & sEstado & """>" & sMarcador & "</matchDetails></liveData></match>"
    End Function

    ''' <summary>
    ''' A fixture five days ahead at 18:00 UTC, inside a window from ten days back to thirty days
    ''' ahead of today's UTC date.
    ''' </summary>
    <Fact>
    Public Sub SDAPI_CalendarioCreaElPartidoYPideCALyCSF()
        ' Midnight UTC, because the window bounds in the URL are whole days written as T00:00:00Z.
        Dim dGmt As Date = Date.UtcNow.Date
        Dim dPartido As Date = dGmt.AddDays(5).AddHours(18)
        PonerFeedUrl(sUrlPartidos & "&stg=stg1&_pgNm=1&_ordSrt=asc&mt.mDt=[" & dGmt.AddDays(-10).ToString("yyyy-MM-dd") & "T00:00:00Z TO " & dGmt.AddDays(30).ToString("yyyy-MM-dd") & "T00:00:00Z]",
                     "<matches>" & Partido("m1", dPartido, "Fixture") & "</matches>")
        ' 10 and 30 match the day offsets written into the registered URL.
        Mdl_SDAPI.CargarCalendariosCompeticionesSDAPI3(10, 30)
        Dim dt As New DataTable
        Using da As New OdbcDataAdapter("SELECT * FROM Calendario WHERE idCompe = 100", cn)
            da.Fill(dt)
        End Using
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("m1", CStr(dt.Rows(0)("idCalSDAPI")))
        Assert.Equal(1, CInt(dt.Rows(0)("idLoc")))
        Assert.Equal(2, CInt(dt.Rows(0)("idVis")))
        Assert.Equal(1, CInt(dt.Rows(0)("CodFase")))
        ' FechaUTC is compared as text in the form yyyy-MM-ddTHH:mm:ss. The 18:00 kickoff must
        ' come back as ...T18:00:00, the feed's date and time joined without the Z.
        Assert.Equal(dPartido.ToString("yyyy-MM-ddTHH:mm:ss"), CStr(dt.Rows(0)("FechaUTC")))
        ' Checked with at least one rather than an exact count.
        Assert.True(CInt(Escalar(cn, "SELECT COUNT(*) FROM EnviosPendientes WHERE idCompe = 100 AND Siglas = 'CAL'")) >= 1)
    End Sub

    <Fact>
    Public Sub SDAPI_ResultadosActualizanMarcadorYEstado()
        ' Full time, not midnight, because this window's end carries hours and minutes.
        Dim dGmt As Date = Date.UtcNow
        ' Three hours ago, so both m1 and m2 fall before the window's end.
        Dim dPartido As Date = dGmt.AddHours(-3)
        ' Noon three days ago, on the first day of the window, which starts at midnight of that
        ' day.
        Dim dPrimerDia As Date = dGmt.Date.AddDays(-3).AddHours(12)
        ' m1 ended after extra time and penalties; m2 is in its second half, and the competition
        ' takes live results. m3 was played on the first day of the window.
        EjecutarSql(cn, "UPDATE Competiciones SET opcCarrusel = -1 WHERE idCompe = 100")
        ' All three matches start with idEstado 0 and no scores, so every score asserted below
        ' comes from the feed page.
        EjecutarSql(cn, "INSERT INTO Calendario (idCompe, idCal, idCalSDAPI, CodFase, Jornada, idLoc, idVis, FechaUTC, idEstado) VALUES (100, 1, 'm1', 1, 3, 1, 2, '" & dPartido.ToString("yyyy-MM-ddTHH:mm:ss") & "', 0),(100, 2, 'm2', 1, 3, 1, 2, '" & dPartido.ToString("yyyy-MM-ddTHH:mm:ss") & "', 0),(100, 3, 'm3', 1, 3, 1, 2, '" & dPrimerDia.ToString("yyyy-MM-ddTHH:mm:ss") & "', 0)")
        ' m1 has a total of 2-1, extra time 1-0, penalties 4-3 and two periods of 1-0 and 1-1.
        Dim sPagina As String = "<matches>" & Partido("m1", dPartido, "Played", "<scores><total home=""2"" away=""1""/><et home=""1"" away=""0""/><pen home=""4"" away=""3""/></scores><periods><period home=""1"" away=""0""/><period home=""1"" away=""1""/></periods>") &
            Partido("m2", dPartido, "Playing"" period=""SecondHalf", "<scores><total home=""3"" away=""0""/></scores>") &
            Partido("m3", dPrimerDia, "Played", "<scores><total home=""1"" away=""0""/></scores>") & "</matches>"
        ' Competition 10 is read after 100, whose id holds its digits, and its standings and files are still renewed.
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, nbCompe, Temporada, idDeporte, idTipoCompe, idEstado, opcResultados, idCompeSDAPI, opcCarrusel) VALUES (10, 'Copa', 2026, 101, 2, 0, 5, 'tm10', -1)")
        EjecutarSql(cn, "INSERT INTO Conceptos (idConcepto, idTipo, nbConcepto) VALUES (101, 34, 'soccerdata')")
        EjecutarSql(cn, "INSERT INTO Geca_Gsm (idCompe, CodFase, idCompeGsm, idCompeSDAPI, stageSDAPI, nbRoundGsm) VALUES (10, 1, 99999, 'tm10', 'stg1', 'Regular Season')")
        ' One unplayed row for competition 10, so its result can only come from its own page.
        EjecutarSql(cn, "INSERT INTO Calendario (idCompe, idCal, idCalSDAPI, CodFase, Jornada, idLoc, idVis, FechaUTC, idEstado) VALUES (10, 1, 'm9', 1, 3, 1, 2, '" & dPartido.ToString("yyyy-MM-ddTHH:mm:ss") & "', 0)")
        ' The window end is the current minute, and the routine reads its own clock later. Pages
        ' are registered for this minute and the next two. Starting at 10:59:40, for example, the
        ' ends are 10:59, 11:00 and 11:01, so a minute rollover before the call still finds a
        ' page.
        For iMinuto As Integer = 0 To 2
            Dim dHasta As Date = dGmt.AddMinutes(iMinuto)
            PonerFeedUrl(sUrlPartidos & "&stg=stg1&_pgNm=1&_ordSrt=asc&mt.mDt=[" & dGmt.Date.AddDays(-3).ToString("yyyy-MM-dd") & "T00:00:00Z TO " & dHasta.ToString("yyyy-MM-ddTHH:mm") & ":00Z]", sPagina)
            ' Changes only the tmcl value to get competition 10's URL.
            PonerFeedUrl(Replace(sUrlPartidos, "tm1&", "tm10&") & "&stg=stg1&_pgNm=1&_ordSrt=asc&mt.mDt=[" & dGmt.Date.AddDays(-3).ToString("yyyy-MM-dd") & "T00:00:00Z TO " & dHasta.ToString("yyyy-MM-ddTHH:mm") & ":00Z]",
                         "<matches>" & Partido("m9", dPartido, "Played", "<scores><total home=""1"" away=""1""/></scores>") & "</matches>")
        Next
        ' Basketball 200 and 201 share one feed competition, and both have a carousel.
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, nbCompe, Temporada, idDeporte, idTipoCompe, idEstado, opcResultados, idCompeSDAPI, opcCarrusel) VALUES (200, 'Liga A', 2026, 2, 2, 0, 5, 'tmB', -1),(201, 'Liga B', 2026, 2, 2, 0, 5, 'tmB', -1)")
        EjecutarSql(cn, "INSERT INTO Conceptos (idConcepto, idTipo, nbConcepto) VALUES (2, 34, 'basketball')")
        ' Both basketball competitions map to 'tmB' with no stage, and no page is registered for
        ' 'tmB'.
        EjecutarSql(cn, "INSERT INTO Geca_Gsm (idCompe, CodFase, idCompeGsm, idCompeSDAPI) VALUES (200, 1, 99999, 'tmB'),(201, 1, 99999, 'tmB')")
        EjecutarSql(cn, "INSERT INTO Calendario (idCompe, idCal, CodFase, Jornada, idLoc, idVis, FechaUTC, idEstado) VALUES (200, 1, 1, 1, 1, 2, '" & dPartido.ToString("yyyy-MM-ddTHH:mm:ss") & "', 0),(201, 1, 1, 1, 1, 2, '" & dPartido.ToString("yyyy-MM-ddTHH:mm:ss") & "', 0)")
        ' Client 1 has the CRF product for both 200 and 201.
        EjecutarSql(cn, "INSERT INTO Servicios (idCliente, SiglasProducto, idCompe) VALUES (1, 'CRF', 200),(1, 'CRF', 201)")
        Mdl_Globales.Proveedor = 101
        ' The 3 matches the three days back in the registered window.
        Mdl_SDAPI.CargarResultadosSDAPI(3, 1)
        ' Exactly one CRF pending send for 201, although 201 shares its feed competition with 200.
        Assert.Equal(1, CInt(Escalar(cn, "SELECT COUNT(*) FROM EnviosPendientes WHERE idCompe = 201 AND Siglas = 'CRF'")))
        Dim dr As DataRow = Fila(cn, "SELECT * FROM Calendario WHERE idCompe = 100 AND idCal = 1")
        ' 7 is the status this test expects for a match reported as Played. PenVis 3 is m1's away
        ' penalty count.
        Assert.Equal(7, CInt(dr("idEstado")))
        Assert.Equal(2, CInt(dr("ResLoc")))
        Assert.Equal(1, CInt(dr("ResVis")))
        Assert.Equal(1, CInt(dr("ResV2")))
        Assert.Equal(1, CInt(dr("ResL5")))
        Assert.Equal(3, CInt(dr("PenVis")))
        dr = Fila(cn, "SELECT * FROM Calendario WHERE idCompe = 100 AND idCal = 2")
        ' m2 is still Playing, yet it gets status 3 and its score of 3. This score is written
        ' before the match ends.
        Assert.Equal(3, CInt(dr("idEstado")))
        Assert.Equal(3, CInt(dr("ResLoc")))
        ' m3 kicked off on the window's first day and still gets its result.
        Assert.Equal(1, CInt(Escalar(cn, "SELECT ResLoc FROM Calendario WHERE idCompe = 100 AND idCal = 3")))
        ' Competition 10 gets its result and a CAL request.
        Assert.Equal(1, CInt(Escalar(cn, "SELECT ResLoc FROM Calendario WHERE idCompe = 10 AND idCal = 1")))
        Assert.True(CInt(Escalar(cn, "SELECT COUNT(*) FROM EnviosPendientes WHERE idCompe = 10 AND Siglas = 'CAL'")) >= 1)
    End Sub

    <Fact>
    Public Sub SDAPI_ClasificacionSeImportaUnaVezPorJornada()
        ' A finished match of jornada 3. The feed's standings carry no round, so Jornada 3 in the
        ' asserts can only come from this row.
        EjecutarSql(cn, "INSERT INTO Calendario (idCompe, idCal, idCalSDAPI, CodFase, Jornada, idLoc, idVis, idEstado, ResLoc, ResVis) VALUES (100, 1, 'm1', 1, 3, 1, 2, 7, 2, 1)")
        ' The standings URL uses type=total and the stage, with no date window.
        PonerFeedUrl("http://127.0.0.1:8099/soccerdata/standings/outletkey/?tmcl=tm1&_rt=b&_fmt=xml&stg=stg1&type=total",
                     "<teamStandings><stages><stage id=""stg1""><divisions><division title=""Liga"" type=""total"">" &
                     "<ranking contestantId=""tA"" rank=""1"" points=""3"" matchesPlayed=""1"" matchesWon=""1"" matchesLost=""0"" matchesDrawn=""0"" goalsFor=""2"" goalsAgainst=""1""/>" &
                     "<ranking contestantId=""tB"" rank=""2"" points=""0"" matchesPlayed=""1"" matchesWon=""0"" matchesLost=""1"" matchesDrawn=""0"" goalsFor=""1"" goalsAgainst=""2""/>" &
                     "</division></divisions></stage></stages></teamStandings>")
        ' The argument is a comma-terminated list of competition ids.
        Mdl_SDAPI3.ImportClfCompeticionesCambiadas("100,")
        ' The second call with the same jornada must not add rows.
        Mdl_SDAPI3.ImportClfCompeticionesCambiadas("100,")
        ' Two rows, one per team, after two calls.
        Assert.Equal(2, CInt(Escalar(cn, "SELECT COUNT(*) FROM Clasificacion WHERE idCompe = 100")))
        Assert.Equal(1, CInt(Escalar(cn, "SELECT Puesto FROM Clasificacion WHERE idCompe = 100 AND idEquipo = 1 AND Jornada = 3")))
        Assert.Equal(3, CInt(Escalar(cn, "SELECT NPuntos FROM Clasificacion WHERE idCompe = 100 AND idEquipo = 1")))
    End Sub

    <Fact>
    Public Sub SDAPI_ClasificacionNBAConIdsDeEquipoYPuestosDeConferencia()
        ' Competition 100 is changed to type 4 and sport 3. The standings URL registered below
        ' uses basketballdata, type=all and no stage.
        EjecutarSql(cn, "UPDATE Competiciones SET idTipoCompe = 4, idDeporte = 3 WHERE idCompe = 100")
        EjecutarSql(cn, "INSERT INTO Conceptos (idConcepto, idTipo, nbConcepto) VALUES (3, 34, 'basketballdata')")
        ' The teams are moved to sport 3 as well, matching the competition.
        EjecutarSql(cn, "UPDATE Equipos SET idDeporte = 3")
        EjecutarSql(cn, "INSERT INTO Calendario (idCompe, idCal, idCalSDAPI, CodFase, Jornada, idLoc, idVis, idEstado, ResLoc, ResVis) VALUES (100, 1, 'm1', 1, 3, 1, 2, 7, 100, 90)")
        ' Attributes shared by both rankings. Only gamesBack is changed for tA.
        Dim sRanking As String = "homeWon=""1"" homeLost=""0"" awayWon=""0"" awayLost=""0"" pointsScored=""100"" pointsConceded=""90"" homePointsScored=""100"" homePointsConceded=""90"" awayPointsScored=""0"" awayPointsConceded=""0"" conferenceWon=""1"" conferenceLost=""0"" gamesBack=""0"""
        PonerFeedUrl("http://127.0.0.1:8099/basketballdata/standings/outletkey/?tmcl=tm1&_rt=b&_fmt=xml&type=all",
                     "<teamStandings><stages><stage id=""stg1""><league/>" &
                     "<divisions><division title=""Atlantic"" type=""total"">" &
                     "<ranking contestantId=""tB"" rank=""1"" winPercentage=""1"" matchesPlayed=""1"" matchesWon=""1"" matchesLost=""0"" " & sRanking & "/>" &
                     "<ranking contestantId=""tA"" rank=""2"" winPercentage=""0"" matchesPlayed=""1"" matchesWon=""0"" matchesLost=""1"" " & Replace(sRanking, "gamesBack=""0""", "gamesBack=""" & (0.5).ToString() & """") & "/>" &
                     "</division></divisions>" &
                     "<conferences><conference><ranking contestantId=""tA"" rank=""7""/><ranking contestantId=""tB"" rank=""4""/></conference></conferences>" &
                     "</stage></stages></teamStandings>")
        Mdl_SDAPI3.ImportClfCompeticionesCambiadas("100,")
        ' Both rows are matched to local teams 1 and 2 through contestant ids tA and tB.
        Assert.Equal(2, CInt(Escalar(cn, "SELECT COUNT(*) FROM Clasificacion WHERE idCompe = 100 AND idEquipo IN (1,2)")))
        Assert.Equal(7, CInt(Escalar(cn, "SELECT PuestoC FROM Clasificacion WHERE idCompe = 100 AND idEquipo = 1")))
        Assert.Equal(4, CInt(Escalar(cn, "SELECT PuestoC FROM Clasificacion WHERE idCompe = 100 AND idEquipo = 2")))
        ' Half a game back, written as the current culture writes it (as winPercentage is read).
        Assert.Equal(50, CInt(Escalar(cn, "SELECT GB FROM Clasificacion WHERE idCompe = 100 AND idEquipo = 1")))
    End Sub

    ''' <summary>
    ''' One event, 777, of round 1 with status id 4 in period 2. The home team is 901, whose score
    ''' is the argument, and the away team is 902 with 0.
    ''' </summary>
    Private Function EventoStats(ByVal dPartido As Date, ByVal iGolesLocal As Integer) As String
        Return "<apiResults><league><season><eventType><events><event><eventId>777</eventId>" &
               "<eventRound><name>Regular</name><eventRoundId>1</eventRoundId></eventRound>" &
               "<startDate><date><dateType>UTC</dateType><full>" & dPartido.ToString("yyyy-MM-ddTHH:mm:ss") & "</full></date></startDate>" &
               "<eventStatus><eventStatusId>4</eventStatusId><period>2</period></eventStatus>" &
               "<teams><team><teamLocationType><teamLocationTypeId>1</teamLocationTypeId></teamLocationType><teamId>901</teamId><nickname>Alfa</nickname><score>" & iGolesLocal & "</score></team>" &
               "<team><teamLocationType><teamLocationTypeId>2</teamLocationTypeId></teamLocationType><teamId>902</teamId><nickname>Beta</nickname><score>0</score></team></teams>" &
               "<week>1</week></event></events></eventType></season></league></apiResults>"
    End Function

    <Fact>
    Public Sub STATS_CalendarioCreaElPartidoYLosResultadosLoActualizan()
        ' Competition 200 uses 'epl', the segment in the box/index path registered below.
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, nbCompe, Temporada, idDeporte, idTipoCompe, idEstado, opcResultados, idCompeSDAPI, idSeasonElvitra) VALUES (200, 'Premier', 2026, 1, 1, 0, 6, 'epl', 2026)")
        EjecutarSql(cn, "INSERT INTO Conceptos (idConcepto, idTipo, nbConcepto) VALUES (1, 50, 'soccer')")
        EjecutarSql(cn, "INSERT INTO Geca_Gsm (idCompe, CodFase, idCompeGsm, nbRoundGsm, idRoundGsm, nbSeasonGsm, idSeasonGsm) VALUES (200, 0, 99999, 'Regular Season', 1, 'Regular', 1)")
        ' 1 becomes 901 and 2 becomes 902, the teamIds in EventoStats.
        EjecutarSql(cn, "UPDATE Equipos SET idEquipoElvitra = idEquipo + 900")
        Dim dPartido As Date = Date.UtcNow.AddHours(-3)
        PonerFeed("v1/stats/soccer/epl/box/index", EventoStats(dPartido, 3))
        Mdl_Globales.Proveedor = 100
        ' The first call creates the match from event 777 with the home and away teams resolved.
        Mdl_Stats.CargarCompeticionesStats(1, 10, 30)
        Assert.Equal(1, CInt(Escalar(cn, "SELECT COUNT(*) FROM Calendario WHERE idCompe = 200 AND idCalSDAPI = '777' AND idLoc = 1 AND idVis = 2")))
        ' Status and score are reset so the next call has to write them again.
        EjecutarSql(cn, "UPDATE Calendario SET idEstado = 0, ResLoc = 0 WHERE idCompe = 200")
        PonerFeed("v1/stats/soccer/epl/box/index", EventoStats(dPartido, 4))
        Mdl_Stats.CargarCompeticionesStats(2, 3, 0)
        Assert.Equal(7, CInt(Escalar(cn, "SELECT idEstado FROM Calendario WHERE idCompe = 200")))
        ' The new page's home score of 4 replaces the reset 0.
        Assert.Equal(4, CInt(Escalar(cn, "SELECT ResLoc FROM Calendario WHERE idCompe = 200")))
        ' With no days before, the one download also asks for the competition's CAL and CSF.
        EjecutarSql(cn, "DELETE FROM EnviosPendientes")
        EjecutarSql(cn, "UPDATE Calendario SET idEstado = 0, ResLoc = 0 WHERE idCompe = 200")
        PonerFeed("v1/stats/soccer/epl/box/index", EventoStats(dPartido, 5))
        Mdl_Stats.CargarCompeticionesStats(2, 0, 0)
        Assert.Equal(5, CInt(Escalar(cn, "SELECT ResLoc FROM Calendario WHERE idCompe = 200")))
        ' Two rows between CAL and CSF.
        Assert.Equal(2, CInt(Escalar(cn, "SELECT COUNT(*) FROM EnviosPendientes WHERE idCompe = 200 AND Siglas IN ('CAL','CSF')")))
    End Sub

End Class
