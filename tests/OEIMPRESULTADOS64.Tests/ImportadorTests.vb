Imports System.Data.Odbc
Imports OE_Dll_Clasificaciones
Imports OE_IMP_RESULTADOS_64

''' <summary>
''' Jobs of the results importer through its own routines, on the test's database and files.
''' </summary>
Public Class ImportadorTests

    ''' <summary>
    ''' Connection on t_importador, also put in Mdl_Globales.odbcMySQL, which the importer's
    ''' routines use.
    ''' </summary>
    Private cn As OdbcConnection

    ''' <summary>
    ''' The routines read shared module state, so the connection, its flag and the log file name are
    ''' set before any test runs. OMO_Sacar_Configuracion comes after PonerConfiguracion has copied
    ''' the sample configuration into the working folder.
    ''' </summary>
    Public Sub New()
        CarpetaTrabajo("importador")
        PonerConfiguracion()
        cn = CrearBaseDatos("t_importador")
        Mdl_Globales.odbcMySQL = cn
        Mdl_Globales.bConexionMySql = True
        Mdl_Globales.FicheroLog = Mdl_Funciones_Comunes.GetnbFicheroLog()
        Mdl_Funciones.OMO_Sacar_Configuracion()
        ' Feed ids 8 and 2024 match the F1 constant and the srml-8-2024 file names.
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, nbCompe, Temporada, idDeporte, idTipoCompe, idEstado, opcResultados, idCompeElvitra, idSeasonElvitra, NJornadas) VALUES (100, 'Liga', 2026, 101, 1, 0, 4, 8, 2024, 2)")
        ' Elvitra team ids 101 and 102 match the feed's TeamRef values t101 and t102.
        EjecutarSql(cn, "INSERT INTO Equipos (idEquipo, nbEquipo, idEquipoElvitra, idDeporte) VALUES (1,'Alfa',101,101),(2,'Beta',102,101)")
        ' Match 1 carries Elvitra id 5001. Match 2 has Elvitra id 0, so it can only be matched by
        ' round and teams. Match 3, with id 5003, is dated today with kick-off one hour ago in UTC
        ' and has state 1, for the F26 test.
        EjecutarSql(cn, "INSERT INTO Calendario (idCompe, idCal, idCalElvitra, CodFase, Jornada, idLoc, idVis, nbLoc, nbVis, Fecha, FechaUTC, idEstado) VALUES " &
                    "(100,1,5001,0,1,1,2,'Alfa','Beta','20261214','2026-12-14T18:00:00',0),(100,2,0,0,2,2,1,'Beta','Alfa','20261221','2026-12-21T18:00:00',0),(100,3,5003,0,3,1,2,'Alfa','Beta','" & Now.ToString("yyyyMMdd") & "','" & Now.ToUniversalTime().AddHours(-1).ToString("yyyy-MM-ddTHH:mm:ss") & "',1)")
    End Sub

    ''' <summary>
    ''' g5001 is round 1, FullTime, 2-1. g5002 is round 2, Postponed, with the home and away teams
    ''' reversed and a TBC date.
    ''' </summary>
    Private Const F1 As String = "<?xml version=""1.0"" encoding=""utf-8""?><SoccerFeed><SoccerDocument competition_id=""8"" season_id=""2024"" competition_name=""Liga Test"">" &
        "<MatchData uID=""g5001""><MatchInfo MatchDay=""1"" Period=""FullTime""><Date>2026-12-14 18:00:00</Date><TZ>GMT</TZ></MatchInfo><Stat Type=""Venue"">Estadio</Stat>" &
        "<TeamData Side=""Home"" TeamRef=""t101"" Score=""2""/><TeamData Side=""Away"" TeamRef=""t102"" Score=""1""/></MatchData>" &
        "<MatchData uID=""g5002""><MatchInfo MatchDay=""2"" Period=""Postponed""><Date TBC=""yes"">2026-12-22</Date><TZ>GMT</TZ></MatchInfo>" &
        "<TeamData Side=""Home"" TeamRef=""t102"" Score=""0""/><TeamData Side=""Away"" TeamRef=""t101"" Score=""0""/></MatchData>" &
        "</SoccerDocument></SoccerFeed>"

    ''' <summary>
    ''' Creates the received folder if needed; CreateDirectory does nothing when it already exists.
    ''' </summary>
    Private Function Recibidos() As String
        Dim sDir As String = RutaLocal("c:\Drasara\Elvitra\Recibidos")
        IO.Directory.CreateDirectory(sDir)
        Return sDir
    End Function

    <Fact>
    Public Sub F1_ActualizaElCalendarioPideCALyCSFyArchivaElFichero()
        IO.File.WriteAllText(IO.Path.Combine(Recibidos(), "srml-8-2024-results.xml"), F1)
        IO.File.WriteAllText(IO.Path.Combine(Recibidos(), "srml-8-2024-standings.xml"), "<x/>")
        ' The path is passed in lower case, while Recibidos builds it with capitals.
        Mdl_Elvitra.CargarArchivosF1_F3(1, "c:\drasara\elvitra\recibidos", 30)
        Dim dr As DataRow = Fila(cn, "SELECT * FROM Calendario WHERE idCompe = 100 AND idCal = 1")
        Assert.Equal(7, CInt(dr("idEstado")))
        Assert.Equal(2, CInt(dr("ResLoc")))
        Assert.Equal(1, CInt(dr("ResVis")))
        ' The second match is found by round and teams, gets its Elvitra id and the postponed state.
        dr = Fila(cn, "SELECT * FROM Calendario WHERE idCompe = 100 AND idCal = 2")
        Assert.Equal(5002, CInt(dr("idCalElvitra")))
        Assert.Equal(9, CInt(dr("idEstado")))
        ' Exactly two pending, unsent requests are expected for competition 100: one CAL and one
        ' CSF.
        Assert.Equal(2, CInt(Escalar(cn, "SELECT COUNT(*) FROM EnviosPendientes WHERE idCompe = 100 AND Siglas IN ('CAL','CSF') AND Enviado = 0")))
        Assert.Empty(IO.Directory.GetFiles(Recibidos()))
        Assert.Single(IO.Directory.GetFiles(RutaLocal("c:\Drasara\Elvitra\Procesados\F1\8")))
        ' The standings file is searched in all subfolders of Procesados\F3.
        Assert.Single(IO.Directory.GetFiles(RutaLocal("c:\Drasara\Elvitra\Procesados\F3"), "*", IO.SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub F26_ResultadoEnDirectoYEstadosPorPeriodo()
        ' Game 5003 is in its second half with score 1-0. Game 5001 is at half time with 3-3.
        Dim sF26 As String = "<feed><content.item><content.body><results comp-id=""8"" comp-name=""Liga Test"">" &
            "<result game-id=""5003"" period=""Second Half"" match-status=""LIVE""><home-team><score>1</score><pen_score>0</pen_score></home-team><away-team><score>0</score></away-team></result>" &
            "<result game-id=""5001"" period=""Half Time"" match-status=""HALF-TIME""><home-team><score>3</score></home-team><away-team><score>3</score></away-team></result>" &
            "</results></content.body></content.item></feed>"
        IO.File.WriteAllText(IO.Path.Combine(Recibidos(), "football_results-8-20261215-120000.xml"), sF26)
        Mdl_Elvitra_F26.CargarArchivosF26()
        Dim dr As DataRow = Fila(cn, "SELECT * FROM Calendario WHERE idCompe = 100 AND idCal = 3")
        Assert.Equal(3, CInt(dr("idEstado")))
        Assert.Equal(1, CInt(dr("ResLoc")))
        Assert.Equal(2, CInt(Escalar(cn, "SELECT idEstado FROM Calendario WHERE idCompe = 100 AND idCal = 1")))
        Assert.Single(IO.Directory.GetFiles(RutaLocal("c:\Drasara\Elvitra\Procesados\F26\8")))
        ' A period that is not in the list keeps the fixture's own state, not the one of the result before it.
        IO.File.WriteAllText(IO.Path.Combine(Recibidos(), "football_results-8-20261215-120100.xml"), Replace(Replace(sF26, "HALF-TIME", "LIVE"), "Half Time", "Delayed"))
        Mdl_Elvitra_F26.CargarArchivosF26()
        ' With period Delayed, match 1 keeps the 2 it got from the first file instead of taking
        ' the 3 of game 5003, which comes before it.
        Assert.Equal(2, CInt(Escalar(cn, "SELECT idEstado FROM Calendario WHERE idCompe = 100 AND idCal = 1")))
    End Sub

    <Fact>
    Public Sub DescargaDelCalendarioF1DelServidorOMO()
        PonerFeed("competition.php@competition=8&season_id=2024&feed_type=F1&user=omo&psw=omo", F1)
        Dim bConexion As Boolean = True
        ' bConexion is a local variable, passed by reference.
        Mdl_OMO.BajarCalendariosElvitra(cn, bConexion)
        Assert.True(IO.File.Exists(IO.Path.Combine(Recibidos(), "srml-8-2024-results.xml")))
    End Sub

    <Fact>
    Public Sub Quiniela_ActualizaLaJornadaConLosResultados()
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, nbCompe, Temporada, idDeporte, idTipoCompe, idEstado) VALUES (500, 'Quiniela', 2026, 1, 10, 0)")
        EjecutarSql(cn, "INSERT INTO Quiniela_Jornadas (idCompeQuiniela, JornadaQuiniela, idEstado) VALUES (500, 1, 0)")
        EjecutarSql(cn, "INSERT INTO Quiniela_Calendario (idCompeQuiniela, JornadaQuiniela, Orden, idCompe, idCal) VALUES (500, 1, 1, 100, 1)")
        EjecutarSql(cn, "UPDATE Calendario SET idEstado = 7, ResLoc = 0, ResVis = 2 WHERE idCompe = 100 AND idCal = 1")
        ' The pools competition id is stored in the shared module field before
        ' ACTUALIZA_QUI_Preparar runs.
        Mdl_Globales.idCompeQuiniela = Mdl_Quiniela.QUI_Sacar_id_Competicion(cn, True)
        Assert.Equal(0, CInt(Mdl_Quiniela.ACTUALIZA_QUI_Preparar(cn, "", True)))
        Assert.Equal("2", CStr(Escalar(cn, "SELECT Signo FROM Quiniela_Calendario")))
        Assert.Equal(7, CInt(Escalar(cn, "SELECT idEstado FROM Quiniela_Jornadas")))
    End Sub

    <Fact>
    Public Sub PeticionesDiarias_CALyCSFalasVeintidosYAGEyCMPaMedianoche()
        EjecutarSql(cn, "UPDATE Calendario SET Fecha = '" & Now.AddDays(1).ToString("yyyyMMdd") & "' WHERE idCompe = 100 AND idCal = 2")
        EjecutarSql(cn, "INSERT INTO Servicios (idCliente, SiglasProducto, idCompe) VALUES (1,'CNC',100),(1,'CMP',200)")
        ' Competition 200 is of sport 12 and has a match today. Client 1's CMP service on it is
        ' expected to give one CMP request.
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, nbCompe, idDeporte, idEstado) VALUES (200, 'Open', 12, 0)")
        EjecutarSql(cn, "INSERT INTO Calendario (idCompe, idCal, Fecha) VALUES (200,1,'" & Now.ToString("yyyyMMdd") & "')")
        Mdl_FuncPeriodicas.EnviarCalendarioCompeticionesDelDia(cn)
        Assert.Equal(1, CInt(Escalar(cn, "SELECT COUNT(*) FROM EnviosPendientes WHERE idCompe = 100 AND Siglas = 'CAL'")))
        Mdl_FuncPeriodicas.EnviarAgendaDelDia(cn)
        ' The agenda request is expected under competition 9999.
        Assert.Equal(1, CInt(Escalar(cn, "SELECT COUNT(*) FROM EnviosPendientes WHERE idCompe = 9999 AND Siglas = 'AGE'")))
        Mdl_FuncPeriodicas.EnviarCMPTenis(cn)
        Assert.Equal(1, CInt(Escalar(cn, "SELECT COUNT(*) FROM EnviosPendientes WHERE idCompe = 200 AND Siglas = 'CMP'")))
    End Sub

    <Fact>
    Public Sub Alertas_ElTipoDelImportadorQuedaEnNoticias()
        Mdl_Funciones.Enviarcorreo(cn, "", "Tema", "Texto", NOTICIA_TIPO_CORREO_IMPORTER)
        Mdl_Funciones.Enviarcorreo(cn, "", "Tema", "Texto", 1)
        ' Two calls, one with NOTICIA_TIPO_CORREO_IMPORTER and one with type 1, are expected to
        ' leave a single Noticias row.
        Assert.Equal(1, CInt(Escalar(cn, "SELECT COUNT(*) FROM Noticias")))
    End Sub

    <Fact>
    Public Sub Control_ElLatidoDeOtraMaquinaDejaEstaParada()
        Mdl_Funciones.ActualizarActividad(cn, "IMP-RES")
        ' Renames every Seguridad row so the heartbeat reads as function IMP-RES on another
        ' machine, OTRA. With that, CheckIfEmpiezoACurrar must return False.
        EjecutarSql(cn, "UPDATE Seguridad SET FinCopia = 'IMP-RES-OTRA'")
        Assert.False(Mdl_Funciones.CheckIfEmpiezoACurrar(cn, "IMP-RES"))
    End Sub

End Class
