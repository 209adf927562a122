Imports System.Data.Odbc
Imports OE_Dll_Clasificaciones

''' <summary>
''' The other types of Generar_Xml, each on rows the test inserts.
''' </summary>
Public Class GeneradorTiposTests

    ''' <summary>
    ''' Connection opened by the constructor on a newly created t_generadortipos database. Every
    ''' Generar call and every row inserted by the tests go through it.
    ''' </summary>
    Private cn As OdbcConnection

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with an emptied working
    ''' folder and a database recreated from the schema. The seed is one Spanish competition, 100,
    ''' with two teams. Its match 1 has result 2-1 and state 7. Match 2, in round 2, is dated three
    ''' days from now. File names and results expected later are built from these rows.
    ''' </summary>
    Public Sub New()
        CarpetaTrabajo("generadortipos")
        cn = CrearBaseDatos("t_generadortipos")
        EjecutarSql(cn, "INSERT INTO Paises (Pais, nbPais, PaisINT, nbPaisINT, AlfaISO3) VALUES ('ESP','España','ESP','Spain','ESP')")
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, idCompeUnico, nbCompe, nbCompeOficial, Temporada, idDeporte, idTipoCompe, NJornadas) VALUES (100, 77, 'Liga', 'Liga Oficial', 2026, 1, 1, 2)")
        EjecutarSql(cn, "INSERT INTO CompeticionesFases (idCompe, CodFase, TFases, NJornadas, DesFase) VALUES (100, 1, 3, 2, 'Liga regular')")
        EjecutarSql(cn, "INSERT INTO Equipos (idEquipo, nbEquipo, abrEquipo, idEstadio) VALUES (1,'Alfa','ALF',1),(2,'Beta','BET',1)")
        ' Per-season team rows: Alfa gets idSistema 442 and idEquipacion 2, which the POP test
        ' reads back. Beta gets 433 and 1.
        EjecutarSql(cn, "INSERT INTO EquiposTemporadas (idCompe, idEquipo, idSistema, idEquipacion, JorFaseConfirmada) VALUES (100,1,442,2,101),(100,2,433,1,0)")
        EjecutarSql(cn, "INSERT INTO Estadios (idEstadio, nbEstadio) VALUES (1,'Estadio Uno')")
        ' Match 2's date and FechaUTC come from Now, so it always lies in the future whatever day
        ' the tests run. The AGE and PRF tests depend on that.
        EjecutarSql(cn, "INSERT INTO Calendario (idCompe, idCal, CodFase, Jornada, idLoc, idVis, nbLoc, nbVis, PaisLoc, PaisVis, Fecha, Hora, FechaUTC, idEstado, ResLoc, ResVis, idEstadio) VALUES " &
                    "(100,1,1,1,1,2,'Alfa','Beta','ESP','ESP','20261201','2000','2026-12-01T19:00:00',7,2,1,1)," &
                    "(100,2,1,2,2,1,'Beta','Alfa','ESP','ESP','" & Now.AddDays(3).ToString("yyyyMMdd") & "','2000','" & Now.AddDays(3).ToString("yyyy-MM-dd") & "T19:00:00',0,0,0,1)")
    End Sub

    ''' <summary>
    ''' Runs one Generar_Xml type with the same root and subfolder arguments every time. It fails
    ''' the test on any nonzero return, putting the code and the message in the assertion text. It
    ''' hands back the message filled in through the ByRef argument.
    ''' </summary>
    Private Function Generar(ByVal sTipo As String, ByVal sParam As String) As String
        Dim sMensaje As String = ""
        Dim iRes As Integer = New Global.ALVIREN.ALVIREN().Generar_Xml(cn, sTipo, "c:", "c:", "\Drasara\Flash\", "c:", "\Drasara\OnLine\", sParam, sMensaje)
        Assert.True(iRes = 0, sTipo & ": " & iRes & " " & sMensaje)
        Return sMensaje
    End Function

    ' Text of the published file whose name starts with sPrefijo.
    Private Function Publicado(ByVal sPrefijo As String) As String
        ' Takes the first file in the OnLine folder whose name starts with the prefix. Prefixes
        ' are written long enough to tell files apart: "TCM_09999" does not match "TCMF_09999".
        Dim sFichero As String = IO.Directory.GetFiles(RutaLocal("c:\Drasara\OnLine")).FirstOrDefault(Function(f) IO.Path.GetFileName(f).StartsWith(sPrefijo))
        Assert.True(sFichero IsNot Nothing, "no se ha publicado " & sPrefijo)
        Return IO.File.ReadAllText(sFichero)
    End Function

    <Fact>
    Public Sub TPA_PaisesTelevisionesYZonas()
        ' The TV channel and time zone rows let TPA be checked for more than the country seeded by
        ' the constructor.
        EjecutarSql(cn, "INSERT INTO Televisiones (idTV, nbTV, abrTV, idClase) VALUES (5, 'Canal Cinco', 'C5', 1)")
        EjecutarSql(cn, "INSERT INTO TimeZones (idZona, Pais_Zona, idPaisISO) VALUES (1, 'Europa/Madrid', 724)")
        ' COM=9999 is passed to types that are not tied to one competition. The same number shows
        ' up in the expected file names TPA_09999, TCM_09999 and CCO_09999.
        Generar("TPA", "COM=9999")
        Dim s As String = Publicado("TPA_09999")
        Assert.Contains("España", s)
        Assert.Contains("Canal Cinco", s)
    End Sub

    <Fact>
    Public Sub PB3_FicheroDePartido()
        ' One C002 field is mapped twice: protagonist type 2 gets attribute TIR and type 6 gets
        ' GOL. The team and player statistics below fill C002 for match 1.
        EjecutarSql(cn, "INSERT INTO ClasificacionesXmlCampos (idDeporte, idTipoProtagonista, Columna, attrPB3, nbDescri) VALUES (1,2,'C002','TIR','Tiros'),(1,6,'C002','GOL','Goles')")
        EjecutarSql(cn, "INSERT INTO Estadisticas_OD_Equipos_Partidos (idCompe, idCal, idEquipo, C002) VALUES (100,1,1,7),(100,1,2,4)")
        EjecutarSql(cn, "INSERT INTO Jugadores (idJugador, nbJugador, idEquipo) VALUES (10,'Jugador Diez',1)")
        EjecutarSql(cn, "INSERT INTO Estadisticas_OD_Jugadores_Partidos (idCompe, idCal, idEquipo, idJugador, C002) VALUES (100,1,1,10,2)")
        Generar("PB3", "COM=100&IDCAL=1")
        ' The expected name carries the values of match 1, competition 100, zero-padded.
        Dim sFichero As String = Publicado("PB3_00100_01_01_00001_00002")
        Assert.Contains("Estadio Uno", sFichero)
        Assert.Contains("Jugador Diez", sFichero)
        ' Baseball: a scoreless first inning does not hide the second.
        EjecutarSql(cn, "UPDATE Competiciones SET idDeporte = 3 WHERE idCompe = 100")
        ' Only the local second-inning score is set, so the first inning stays empty. The file is
        ' still expected to contain a second-inning RC element carrying MLC 1.
        EjecutarSql(cn, "UPDATE Calendario SET ResL2 = 1 WHERE idCompe = 100 AND idCal = 1")
        Generar("PB3", "COM=100&IDCAL=1")
        Assert.Contains("<RC ID=""2"" MLC=""1""", Publicado("PB3_00100_01_01_00001_00002"))
    End Sub

    <Fact>
    Public Sub POB_DetalleDelPartido_POPParaFutbol()
        EjecutarSql(cn, "INSERT INTO Equipaciones (idEquipo, idEquipacion, idPrenda, codColorHtml) VALUES (1,2,0,'ff0000')")
        Generar("POP", "COM=100&IDCAL=1")
        Dim doc As New Xml.XmlDocument
        ' Strips a leading byte-order mark character, so the string starts with the XML itself
        ' before LoadXml parses it.
        doc.LoadXml(Publicado("POP_00100_01_01_00001_00002").TrimStart(ChrW(&HFEFF)))
        ' SIS comes back as 442, the idSistema seeded for team 1 in EquiposTemporadas.
        Assert.Equal("442", doc.SelectSingleNode("/Partido/EquipoLocal/@SIS").Value)
        Assert.Equal("FF0000", doc.SelectSingleNode("/Partido/EquipoLocal/@COL0").Value)
        Assert.Equal("1", doc.SelectSingleNode("/Partido/EquipoLocal/@CONV").Value)
        Assert.Equal("Beta", doc.SelectSingleNode("/Partido/EquipoVisitante/@Nb").Value)
        ' Other sports keep the POB name; a match that does not exist is -2005.
        EjecutarSql(cn, "UPDATE Competiciones SET idDeporte = 3 WHERE idCompe = 100")
        Generar("POB", "COM=100&IDCAL=1")
        Assert.Contains("Alfa", Publicado("POB_00100_01_01_00001_00002"))
        Dim sMensaje As String = ""
        ' Generar_Xml is called directly here because Generar would fail the test on a nonzero
        ' return. Match 99 has no Calendario row.
        Assert.Equal(-2005, CInt(New Global.ALVIREN.ALVIREN().Generar_Xml(cn, "POB", "c:", "c:", "\Drasara\Flash\", "c:", "\Drasara\OnLine\", "COM=100&IDCAL=99", sMensaje)))
    End Sub

    <Fact>
    Public Sub ALI_AliasDeCompeticionYEquipos()
        ' Sport 1 is configured with alias list '4'. The two Alias rows that follow use idAlias 4:
        ' item type 1 holds the competition's alias and item type 2 holds team 1's alias.
        EjecutarSql(cn, "INSERT INTO AliasConfig (idDeporte, lstAlias) VALUES (1, '4')")
        EjecutarSql(cn, "INSERT INTO Alias (idTipoItem, idItem, idAlias, nbAlias) VALUES (1,100,4,'LaLiga'),(2,1,4,'El Alfa')")
        ' Team 3 of the season has no row in Equipos.
        EjecutarSql(cn, "INSERT INTO EquiposTemporadas (idCompe, idEquipo) VALUES (100,3)")
        Generar("ALI", "COM=100")
        Dim s As String = Publicado("ALI_00100")
        Assert.Contains("LaLiga", s)
        Assert.Contains("El Alfa", s)
        ' The team without an Equipos row is still expected as an Eq element with ID 3.
        Assert.Contains("<Eq ID=""3""", s)
    End Sub

    <Fact>
    Public Sub U01_UrlsDeLosEquipos()
        ' Two URL rows, item type 6 and idAlias 3, the same numbers passed as ITEM=6 and URL=3.
        ' One is for team 1 and one for team 3, which has no Equipos row.
        EjecutarSql(cn, "INSERT INTO Alias (idTipoItem, idItem, idAlias, nbAlias) VALUES (6,1,3,'http://alfa.example/'),(6,3,3,'http://tres.example/')")
        ' Team 3 of the season has no row in Equipos.
        EjecutarSql(cn, "INSERT INTO EquiposTemporadas (idCompe, idEquipo) VALUES (100,3)")
        Generar("U01", "COM=100&URL=3&ITEM=6")
        ' The URL number is part of the expected file name, U01_00100_03. Both teams' URLs must
        ' appear in it.
        Assert.Contains("http://alfa.example/", Publicado("U01_00100_03"))
        Assert.Contains("http://tres.example/", Publicado("U01_00100_03"))
    End Sub

    ''' <summary>
    ''' Sets up pools competition 500, with idTipoCompe 10, and its round 1. The single slot, Orden
    ''' 1, points at match 1 of competition 100, which already has result 2-1 and state 7.
    ''' </summary>
    Private Sub Quiniela()
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, nbCompe, Temporada, idDeporte, idTipoCompe) VALUES (500, 'Quiniela', 2026, 1, 10)")
        EjecutarSql(cn, "INSERT INTO Quiniela_Jornadas (idCompeQuiniela, JornadaQuiniela, Fecha, idEstado) VALUES (500, 1, '20261201', 0)")
        EjecutarSql(cn, "INSERT INTO Quiniela_Equipos (idEquipo, nbEquipo, team_id) VALUES (1,'Alfa',11),(2,'Beta',12)")
        EjecutarSql(cn, "INSERT INTO Quiniela_Calendario (idCompeQuiniela, JornadaQuiniela, Orden, idCompe, idCal, idLoc, idVis, CodFase, Jornada) VALUES (500, 1, 1, 100, 1, 1, 2, 1, 1)")
    End Sub

    <Fact>
    Public Sub ACTUALIZA_QUI_PasaLosResultadosAlaQuiniela_YQUCyQUJ()
        Quiniela()
        ' ACTUALIZA_QUI writes to the tables instead of publishing, so the checks read the
        ' database through Escalar.
        Generar("ACTUALIZA_QUI", "COM=500&JOR=1")
        ' A 2-1 home win is expected to give sign "1" and to copy ResLoc 2 into the slot.
        Assert.Equal("1", CStr(Escalar(cn, "SELECT Signo FROM Quiniela_Calendario WHERE Orden = 1")))
        Assert.Equal(2, CInt(Escalar(cn, "SELECT ResLoc FROM Quiniela_Calendario WHERE Orden = 1")))
        ' The round is expected to take state 7, the state of its only match.
        Assert.Equal(7, CInt(Escalar(cn, "SELECT idEstado FROM Quiniela_Jornadas WHERE JornadaQuiniela = 1")))
        Generar("QUC", "COM=500")
        Assert.Contains("Alfa", Publicado("QUC_00500"))
        Generar("QUJ", "COM=500&JOR=1")
        Assert.Contains("Alfa", Publicado("QUJ_00500_01"))
        ' Generating QUJ is also expected to publish a QU1_00500 file.
        Assert.Contains("Alfa", Publicado("QU1_00500"))
    End Sub

    <Fact>
    Public Sub DCG_Goleadores()
        EjecutarSql(cn, "INSERT INTO Jugadores (idJugador, nbJugador, idEquipo) VALUES (10,'Goleador Diez',1)")
        ' Two Carrusel rows with action 1 for the same player, at minutes 10 and 50, in match 1.
        EjecutarSql(cn, "INSERT INTO Carrusel (idCompe, idCal, idAccion, idEquipo, idJugador, nbJugador, Minuto) VALUES (100,1,1,1,10,'Goleador Diez',10),(100,1,1,1,10,'Goleador Diez',50)")
        Generar("DCG", "COM=100")
        Assert.Contains("Goleador Diez", Publicado("DCG_00100"))
    End Sub

    <Fact>
    Public Sub DCO_RankingDeTenis()
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, nbCompe, Temporada, idDeporte, idTipoCompe) VALUES (7400, 'Ranking', 2026, 12, 3)")
        EjecutarSql(cn, "INSERT INTO Jugadores (idJugador, nbJugador, Pais, idDeporte) VALUES (20,'Veinte','ESP',12)")
        ' ncJugador is set after the insert. The expected text is this value, not the nbJugador
        ' 'Veinte'.
        EjecutarSql(cn, "UPDATE Jugadores SET ncJugador = 'Tenista Veinte' WHERE idJugador = 20")
        EjecutarSql(cn, "INSERT INTO ClasificacionTenis (idCompe, Jornada, Fecha, Puesto, idJugador, Puntos) VALUES (7400, 3, '20261201', 1, 20, 9000)")
        ' JOR=0 is asked while the only ranking row is round 3. The file is still expected to name
        ' the player.
        Generar("DCO", "COM=7400&JOR=0")
        Assert.Contains("Tenista Veinte", Publicado("DCO_07400"))
    End Sub

    <Fact>
    Public Sub TCM_TC1yCCO_ListasDeCompeticiones()
        ' A round-robin competition lists its phases, named in Conceptos (type 22).
        EjecutarSql(cn, "UPDATE Competiciones SET idTipoCompe = 2 WHERE idCompe = 100")
        ' Conceptos rows of types 4, 9 and 22, all for id 1. Type 22 supplies the NFASE text of
        ' phase 1.
        EjecutarSql(cn, "INSERT INTO Conceptos (idConcepto, idTipo, nbConcepto) VALUES (1,4,'Fútbol'),(1,9,'Español'),(1,22,'Fase regular')")
        EjecutarSql(cn, "INSERT INTO CompeticionesUID (idCompeUnico, nbCompe, idDeporte) VALUES (77,'Liga',1)")
        ' A 2025 season of the same unique competition, 77. It is expected in both the TCMF and
        ' the TCMT files.
        EjecutarSql(cn, "INSERT INTO CompeticionesUID_Detalle (idCompeUnico, idCompe, Temporada, nbCompe) VALUES (77,90,2025,'Liga 2025')")
        ' Phase 2 has no name in Conceptos.
        EjecutarSql(cn, "INSERT INTO CompeticionesFases (idCompe, CodFase, TFases, NJornadas) VALUES (100, 2, 3, 2)")
        Generar("TCM", "COM=9999")
        Assert.Contains("NFASE=""Fase regular""", Publicado("TCM_09999"))
        ' An empty NFASE attribute is expected for the unnamed phase 2, not a missing phase.
        Assert.Contains("NFASE=""""", Publicado("TCM_09999"))
        Assert.Contains("Liga 2025", Publicado("TCMF_09999"))
        Assert.Contains("Liga 2025", Publicado("TCMT_09999"))
        ' Client master 3 owns client 30, and client 30 has a CNC service on competition 100. This
        ' is the chain that CLI=3 is expected to follow to reach the competition.
        EjecutarSql(cn, "INSERT INTO ClientesMaster (idClienteMaster, nbClienteMaster) VALUES (3,'Diario')")
        EjecutarSql(cn, "INSERT INTO Clientes (idCliente, idClienteMaster) VALUES (30,3)")
        EjecutarSql(cn, "INSERT INTO Servicios (idCliente, SiglasProducto, idCompe) VALUES (30,'CNC',100)")
        Generar("TC1", "COM=9999&CLI=3")
        Assert.Contains("NFASE=""Fase regular""", Publicado("TC1_09999_00003"))
        ' Competition 101's country has no Paises row.
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, nbCompe, Temporada, Pais) VALUES (101, 'Ligue', 2026, 'FRA')")
        ' List 4 holds competitions 100 and 101. Both must appear in CCO_09999, including 101,
        ' whose country is absent.
        EjecutarSql(cn, "INSERT INTO Listas_Items (idLista, idItem) VALUES (4, 100),(4, 101)")
        Generar("CCO", "COM=9999&LISTA=4&DES=1")
        Assert.Contains("Liga", Publicado("CCO_09999"))
        Assert.Contains("Ligue", Publicado("CCO_09999"))
        ' Exactly one CCO_09999 file is expected, for two list items and DES=1.
        Assert.Equal(1, IO.Directory.GetFiles(RutaLocal("c:\Drasara\OnLine")).Count(Function(f) IO.Path.GetFileName(f).StartsWith("CCO_09999")))
    End Sub

    <Fact>
    Public Sub RKG_RankingDeEquiposDCF()
        ' Two DCF tables on competition 100, both ordering by column C002 (GOL). Table 8 has
        ' idProtagonista 1 and reads team totals. Table 9 has idProtagonista 2 and reads player
        ' totals. Client 30 subscribes to each.
        EjecutarSql(cn, "INSERT INTO ClasificacionesXml (idTabla, nbTabla, siglasProducto, NumeroItems, idProtagonista, idTipoOrden, idDeporte) VALUES (8, 'Goles', 'DCF', 10, 1, 1, 1)")
        EjecutarSql(cn, "INSERT INTO ClasificacionesXmlDetalle (idTabla, idDetalle, Columna, SeccionXml) VALUES (8, 1, 'C002', 'GOL')")
        EjecutarSql(cn, "INSERT INTO Servicios (idCliente, SiglasProducto, idCompe, idTabla) VALUES (30,'DCF',100,8)")
        EjecutarSql(cn, "INSERT INTO Estadisticas_OD_Equipos_Acumuladas (idCompe, idEquipo, C001, C002) VALUES (100,1,2,5),(100,2,2,3)")
        EjecutarSql(cn, "INSERT INTO ClasificacionesXml (idTabla, nbTabla, siglasProducto, NumeroItems, idProtagonista, idTipoOrden, idDeporte) VALUES (9, 'Goleadores', 'DCF', 10, 2, 1, 1)")
        EjecutarSql(cn, "INSERT INTO ClasificacionesXmlDetalle (idTabla, idDetalle, Columna, SeccionXml) VALUES (9, 1, 'C002', 'GOL')")
        EjecutarSql(cn, "INSERT INTO Servicios (idCliente, SiglasProducto, idCompe, idTabla) VALUES (30,'DCF',100,9)")
        EjecutarSql(cn, "INSERT INTO Jugadores (idJugador, nbJugador, idEquipo) VALUES (10,'Jugador Diez',1)")
        EjecutarSql(cn, "INSERT INTO Estadisticas_OD_Jugadores_Acumuladas (idCompe, idEquipo, idJugador, idTipoJugador, MJ, C001, C002) VALUES (100,1,10,1,70,3,40)")
        ' TABLA=0 is expected to produce one file per DCF table: DCF_00100_01 with the teams and
        ' DCF_00100_02 with the player.
        Generar("RKG", "COM=100&TABLA=0")
        Assert.Contains("Alfa", Publicado("DCF_00100_01"))
        Assert.Contains("ME=""1.75""", Publicado("DCF_00100_02"))
    End Sub

    <Fact>
    Public Sub TX1_TextoParaElPeriodicoConLaJornadaPedida()
        ' Standings for round 1 of phase 1: Alfa first with 3 points, Beta second with 0. These
        ' match the FAS=1&JOR=1 request.
        EjecutarSql(cn, "INSERT INTO ClasificacionFin (idCompe, CodFase, Jornada, idEquipo, Puesto, NPuntos, NPartidosJugados) VALUES (100,1,1,1,1,3,1),(100,1,1,2,2,0,1)")
        Generar("TX1", "COM=100&FAS=1&JOR=1")
        ' TX1 is expected to leave its text both in the Flash folder, under the padded competition
        ' number, and as a published file.
        Dim s As String = IO.File.ReadAllText(RutaLocal("c:\Drasara\Flash\00100\TX1_00100.txt"))
        Assert.Contains("[CLASIFICACION]", s)
        Assert.Contains("Alfa - Beta", s)
        Assert.Contains("Alfa - Beta", Publicado("TX1_00100"))
    End Sub

    <Fact>
    Public Sub PRF_PreviaDeMotorYDeCiclismo()
        ' Competition 600 is of sport 11 and has two rounds. Its two Calendario rows use a single
        ' home item, the race name, and no visitor. Round 1 has state 7; round 2 is dated five
        ' days ahead.
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, idCompeUnico, nbCompe, Temporada, idDeporte, idTipoCompe, Division, NJornadas) VALUES (600, 7300, 'Mundial', 2026, 11, 7, 1, 2)")
        ' Driver 31 has no result in this competition and is listed after the others.
        EjecutarSql(cn, "INSERT INTO Jugadores (idJugador, nbJugador, ncJugador, idEquipo, idDeporte, Pais, idDemarcacion) VALUES (30,'Piloto','Piloto Treinta',1,11,'ESP',0),(31,'Reserva','Reserva Treintayuno',1,11,'ESP',100)")
        EjecutarSql(cn, "INSERT INTO JugadoresTemporadas (idCompe, idJugador, idEquipo, Dorsal) VALUES (600,30,1,5)")
        EjecutarSql(cn, "INSERT INTO Calendario (idCompe, idCal, CodFase, Jornada, idLoc, nbLoc, Fecha, Hora, idEstado, idEstadio) VALUES (600,1,0,1,1,'Gran Premio Uno','20261201','1400',7,1),(600,2,0,2,1,'Gran Premio Dos','" & Now.AddDays(5).ToString("yyyyMMdd") & "','1400',0,1)")
        ' Driver 30 has the same result under two idClf values, 1 and 99.
        EjecutarSql(cn, "INSERT INTO ClasificacionPruebas (idCompe, idClf, Jornada, Puesto, idJugador, idEquipo, Puntos) VALUES (600,1,1,1,30,1,250),(600,99,1,1,30,1,250)")
        EjecutarSql(cn, "INSERT INTO EquiposTemporadas (idCompe, idEquipo) VALUES (600,1)")
        EjecutarSql(cn, "INSERT INTO Entrenadores (idEntrenador, nbEntrenador, idTipoEntrenador) VALUES (5,'Jefe Cinco',1)")
        EjecutarSql(cn, "UPDATE Equipos SET idEntrenador = 5 WHERE idEquipo = 1")
        Generar("PRF", "COM=600&JOR=2")
        Assert.Contains("Piloto", Publicado("PRF_00600"))
        Assert.Contains("ENT=""Jefe Cinco""", Publicado("PRF_00600"))
        Assert.Contains("Reserva Treintayuno", Publicado("PRF_00600"))
        ' Competition 700 is of sport 9 and has a single stage with idLoc 0. It is generated with
        ' no JOR parameter.
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, idCompeUnico, nbCompe, Temporada, idDeporte, idTipoCompe, NJornadas) VALUES (700, 7700, 'Vuelta', 2026, 9, 7, 21)")
        EjecutarSql(cn, "INSERT INTO Calendario (idCompe, idCal, CodFase, Jornada, idLoc, nbLoc, Fecha, Hora, idEstado) VALUES (700,1,0,1,0,'Etapa Uno','" & Now.AddDays(5).ToString("yyyyMMdd") & "','1200',0)")
        Generar("PRF", "COM=700")
        Assert.Contains("Vuelta", Publicado("PRF_00700"))
    End Sub

    <Fact>
    Public Sub AGE_AgendaDeLosClientesConLosPartidosDelFeedF1()
        ' Copies the sample configuration into the working folder, which this type needs along
        ' with the stub feeds.
        PonerConfiguracion()
        Dim sFecha As String = Now.AddDays(4).ToString("yyyy-MM-dd")
        ' The F1 feed is keyed by the query the request is expected to send. Its one match, g5001,
        ' is dated four days ahead, and its two teams are not in the database.
        PonerFeed("competition.php@competition=8&season_id=2024&feed_type=F1&user=omo&psw=omo",
                  "<SoccerFeed><SoccerDocument competition_id=""8"" season_id=""2024"" competition_name=""Liga Test"">" &
                  "<MatchData uID=""g5001""><MatchInfo MatchDay=""3"" Period=""PreMatch""><Date>" & sFecha & " 18:00:00</Date><TZ>GMT</TZ></MatchInfo>" &
                  "<Stat Type=""Venue"">Estadio Feed</Stat><TeamData Side=""Home"" TeamRef=""t101"" Score=""""/><TeamData Side=""Away"" TeamRef=""t102"" Score=""""/></MatchData>" &
                  "<Team uID=""t101""><Name>Local Feed</Name></Team><Team uID=""t102""><Name>Visitante Feed</Name></Team>" &
                  "</SoccerDocument></SoccerFeed>")
        PonerFeed("competition.php@competition=8&season_id=2024&feed_type=F45&user=omo&psw=omo", "<SoccerFeed><SoccerDocument/></SoccerFeed>")
        ' Links competition 100 to feed competition 8, season 2024, the same numbers as in the
        ' feed key.
        EjecutarSql(cn, "UPDATE Competiciones SET idCompeElvitra = 8, idSeasonElvitra = 2024 WHERE idCompe = 100")
        EjecutarSql(cn, "UPDATE Estadios SET Pais = 'ESP'")
        EjecutarSql(cn, "INSERT INTO Conceptos (idConcepto, idTipo, nbConcepto) VALUES (1,4,'Fútbol')")
        EjecutarSql(cn, "INSERT INTO Clientes (idCliente, idClienteMaster) VALUES (50,5)")
        ' Client 50 has no master row and belongs to master 5. It has an AGE service on 9999 with
        ' idTabla 5, plus CNO and CNC services on competition 100.
        EjecutarSql(cn, "INSERT INTO Servicios (idCliente, SiglasProducto, idCompe, idTabla, idEquipo) VALUES (50,'AGE',9999,5,0),(50,'CNO',100,0,0),(50,'CNC',100,0,0)")
        Generar("AGE", "COM=100")
        ' All files starting with AGE_09999_00005 are joined, so the check holds however many
        ' agenda files are written.
        Dim sAgenda As String = String.Join("", IO.Directory.GetFiles(RutaLocal("c:\Drasara\OnLine")).Where(Function(f) IO.Path.GetFileName(f).StartsWith("AGE_09999_00005")).Select(Function(f) IO.File.ReadAllText(f)))
        ' Beta is only in the database, not in the feed. Finding it shows the database matches
        ' reach the agenda.
        Assert.Contains("Beta", sAgenda)
        ' The F1 feed is also expected to be saved in elvitra\recibidos under the name the
        ' importer reads.
        Assert.True(IO.Directory.GetFiles(RutaLocal("c:\Drasara\elvitra\recibidos")).Any(Function(f) IO.Path.GetFileName(f) = "srml-8-2024-results.xml"))
    End Sub

End Class
