Imports System.Data.Odbc
Imports OE_Dll_Clasificaciones
Imports OE_Xml_Generador

''' <summary>
''' Jobs of the request generator and tennis importer through its own routines.
''' </summary>
Public Class GeneradorProgramaTests

    ''' <summary>
    ''' Connection to the per-class test database; the constructor also places it in the shared
    ''' global that the module routines use.
    ''' </summary>
    Private cn As OdbcConnection

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this setup runs again before every test.
    ''' </summary>
    Public Sub New()
        CarpetaTrabajo("gex")
        PonerConfiguracion()
        cn = CrearBaseDatos("t_gex")
        ' The module routines read the connection from this global and never receive it as an
        ' argument.
        Mdl_Globales.odbcMySQL = cn
        Mdl_Globales.FicheroLog = Mdl_Funciones_Comunes.GetnbFicheroLog()
        ' Loads the tennis and mail settings before any test starts; the mail reader is passed 3
        ' as it stands.
        Mdl_Funciones_Tenis.OMO_Sacar_Configuracion()
        Mdl_Funciones_Tenis.Correo_Leer_Configuracion(3)
        EjecutarSql(cn, "INSERT INTO Paises (Pais, nbPais, PaisINT) VALUES ('ESP','España','ESP')")
        ' Competition 100 has two matchdays and one phase. The seeded match between teams 1 and 2
        ' is 2-1 in state 7.
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, idCompeUnico, nbCompe, Temporada, idDeporte, idTipoCompe, NJornadas) VALUES (100, 77, 'Liga', 2026, 1, 1, 2)")
        EjecutarSql(cn, "INSERT INTO CompeticionesFases (idCompe, CodFase, TFases, NJornadas) VALUES (100, 1, 3, 2)")
        EjecutarSql(cn, "INSERT INTO Equipos (idEquipo, nbEquipo) VALUES (1,'Alfa'),(2,'Beta')")
        EjecutarSql(cn, "INSERT INTO Calendario (idCompe, idCal, CodFase, Jornada, idLoc, idVis, nbLoc, nbVis, Fecha, Hora, idEstado, ResLoc, ResVis) VALUES (100,1,1,1,1,2,'Alfa','Beta','20261201','2000',7,2,1)")
    End Sub

    <Fact>
    Public Sub PeticionesPendientes_SeGeneranYQuedanEnviadas_ConRemotoEnEnviosFicheros()
        ' The routine reconnects through the data source, so it works on that database.
        Assert.True(Mdl_Funciones_Comunes.AbrirBBDD("W", False))
        ' AbrirBBDD replaces the global connection, so the test reads it back and works on the
        ' data-source database.
        Dim cnDsn As OdbcConnection = Mdl_Globales.odbcMySQL
        ' That database is shared and is not recreated per test, so rows left by earlier runs for
        ' competition 8100 are removed first.
        For Each sTabla As String In {"EnviosPendientes", "Competiciones", "CompeticionesFases", "Calendario", "Clasificacion"}
            EjecutarSql(cnDsn, "DELETE FROM " & sTabla & " WHERE idCompe = 8100")
        Next
        EjecutarSql(cnDsn, "DELETE FROM Equipos WHERE idEquipo IN (8101, 8102)")
        EjecutarSql(cnDsn, "INSERT INTO Competiciones (idCompe, idCompeUnico, nbCompe, Temporada, idDeporte, idTipoCompe, NJornadas) VALUES (8100, 77, 'Liga', 2026, 1, 1, 2)")
        EjecutarSql(cnDsn, "INSERT INTO CompeticionesFases (idCompe, CodFase, TFases, NJornadas) VALUES (8100, 1, 3, 2)")
        EjecutarSql(cnDsn, "INSERT INTO Equipos (idEquipo, nbEquipo) VALUES (8101,'Alfa'),(8102,'Beta')")
        EjecutarSql(cnDsn, "INSERT INTO Calendario (idCompe, idCal, CodFase, Jornada, idLoc, idVis, nbLoc, nbVis, Fecha, Hora, idEstado, ResLoc, ResVis) VALUES (8100,1,1,1,8101,8102,'Alfa','Beta','20261201','2000',7,2,1)")
        ' Envios_Resultados rows for client 1000 are never cleared, so the later assertion checks
        ' the increase over this count.
        Dim iEnviosAntes As Integer = CInt(Escalar(cnDsn, "SELECT COUNT(*) FROM Envios_Resultados WHERE idCliente = 1000"))
        ' Three pending requests go in, one already marked 3. The assertion below expects all
        ' three to end with Enviado = 1.
        EjecutarSql(cnDsn, "INSERT INTO EnviosPendientes (idCompe, Siglas, Enviado) VALUES (8100,'CAL',0),(8100,'CSF',3),(8100,'CRF',0)")
        ' Sets the online drive and directory to the remote values that the test name refers to,
        ' before the pending requests are processed.
        Mdl_Globales.Unidad_Online = "7"
        Mdl_Globales.DirectorioOnline = "REMOTO"
        Mdl_X64_X32.ComprobarEnviosPendientes()
        ' A separate connection by data source reads what the routine wrote, independent of
        ' whatever it left in the global.
        Using cnComprobar As New OdbcConnection("DSN=rallalin_allsports;")
            cnComprobar.Open()
            Assert.Equal(3, CInt(Escalar(cnComprobar, "SELECT COUNT(*) FROM EnviosPendientes WHERE idCompe = 8100 AND Enviado = 1")))
            ' Working the queue also stores a standings row for team 8101.
            Assert.Equal(1, CInt(Escalar(cnComprobar, "SELECT COUNT(*) FROM Clasificacion WHERE idCompe = 8100 AND idEquipo = 8101")))
            ' CNC and its CNF copy, CSF and CGF, CRF: each queued for the transmitter.
            Assert.True(CInt(Escalar(cnComprobar, "SELECT COUNT(*) FROM Envios_Resultados WHERE idCliente = 1000")) - iEnviosAntes >= 5)
        End Using
        ' The competition id is zero-padded to five digits in the folder and file name (8100
        ' becomes 08100). RutaLocal maps the Windows-style path to a local one.
        Assert.True(IO.File.Exists(RutaLocal("c:\Drasara\Flash\08100\CNC_08100.Xml")))
    End Sub

    <Fact>
    Public Sub Vigilancia_OrdenaArrancarElImportadorSinLatido()
        ' A heartbeat keyed to SERVIDOR1, stamped two hours earlier in UTC, so the importer counts
        ' as silent.
        EjecutarSql(cn, "INSERT INTO Seguridad (FinCopia, InicioCopia) VALUES ('IMP-RES-SERVIDOR1', '" & Date.UtcNow.AddHours(-2).ToString("yyyy-MM-ddTHH:mm:ss") & "')")
        ' The watchdog acts from 13:00 to 07:59 local time: the process runs at 02:00 local.
        Dim iDif As Integer = (26 - Date.UtcNow.Hour) Mod 24
        If iDif > 12 Then iDif -= 24
        Dim sTz As String = Environment.GetEnvironmentVariable("TZ")
        ' Etc/GMT zones use inverted signs, so an offset of +2 is written Etc/GMT-2 and -8 is
        ' written Etc/GMT+8.
        Environment.SetEnvironmentVariable("TZ", "Etc/GMT" & If(iDif > 0, "-" & iDif, "+" & -iDif))
        ' Without clearing the cache, the runtime keeps its earlier local zone and ignores the new
        ' TZ value.
        TimeZoneInfo.ClearCachedData()
        Try
            Mdl_Funciones.ComprobarSiImpResultadosCorriendo(cn)
        Finally
            ' Restored in Finally so later tests see the original zone even if the routine throws.
            ' A Nothing value removes the variable again.
            Environment.SetEnvironmentVariable("TZ", sTz)
            TimeZoneInfo.ClearCachedData()
        End Try
        ' The host is taken from the suffix of the heartbeat key, and the start order is written
        ' for it.
        Assert.Equal(1, CInt(Escalar(cn, "SELECT COUNT(*) FROM ServidorMySql WHERE `host` = 'SERVIDOR1' AND `password` = 'PROCESS_STARTER_ORDER_START'")))
    End Sub

    <Fact>
    Public Sub Tenis_CalendariosRegeneradosYAvisos()
        ' The list ends with a comma. It yields one CND request per id, two in total, although
        ' only competition 100 has a row here.
        Mdl_Funciones_Tenis.GenerarCalendarios(cn, "100,200,", "CND")
        Assert.Equal(2, CInt(Escalar(cn, "SELECT COUNT(*) FROM EnviosPendientes WHERE Siglas = 'CND'")))
        Mdl_Funciones_Tenis.GuardarComoCorreoTenis("Tema", "Texto", NOTICIA_TIPO_CORREO_TENIS)
        ' The stored news text joins the configured recipient, the subject and the body with
        ' "####" separators, under section 50001.
        Assert.Contains("operaciones@localhost####Tema####Texto", CStr(Escalar(cn, "SELECT Noticia FROM Noticias WHERE idSeccion = 50001")))
    End Sub

    <Fact>
    Public Sub EnvioDeLogs_SubeElLogPorFTPconLaOrdenBOG()
        Mdl_EnviarLogs.Leer_Configuracion_EnvioLogs()
        Dim sDia As String = Now.ToString("yyyyMMdd")
        ' Writing a line makes sure the day's log file exists before the upload order is checked.
        Mdl_Funciones_Comunes.WriteLog("linea de prueba")
        ' The order key is BOG## followed by this machine's upper-cased name, dated today at
        ' 10:00.
        EjecutarSql(cn, "INSERT INTO Seguridad (FinCopia, InicioCopia) VALUES ('BOG##" & UCase(My.Computer.Name) & "', '" & Now.ToString("yyyy-MM-dd") & "T10:00:00')")
        Mdl_Funciones_Comunes.ComprobarSiEnvioLogs()
        ' The upload leaves the gzip-compressed log in the project's run/ftp/logs folder.
        Assert.True(IO.File.Exists(IO.Path.Combine(RaizProyecto, "run", "ftp", "logs", "OE_Xml_Generador_32.log.gz")))
        ' A handled order is deleted, so no BOG## row is left afterwards.
        Assert.Equal(0, CInt(Escalar(cn, "SELECT COUNT(*) FROM Seguridad WHERE FinCopia LIKE 'BOG##%'")))
    End Sub

    <Fact>
    Public Sub Tenis_ImportaElPartidoDelTorneoDesdeLosFeeds()
        Dim iAnio As Integer = Now.Year
        Dim dHoy As Date = Date.UtcNow.Date
        ' Competition 300 is tied to feed competition 555 through idCompeElvitra, in sport 12.
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, nbCompe, Temporada, idDeporte, idTipoCompe, idCompeElvitra, idEstado) VALUES (300, 'Open', " & iAnio & ", 12, 2, 555, 0)")
        ' Player 11 of the feed is matched by first and last name; player 12 is new.
        EjecutarSql(cn, "INSERT INTO Jugadores (idJugador, nbJugador, ncJugador, Nombre, Apellidos, Pais, idDeporte) VALUES (31,'Uno','J. Uno','Jugador','Uno','ESP',12)")
        ' Match 1 is tied to feed match 9001, which the TAB2 and TAB7 feeds describe.
        EjecutarSql(cn, "INSERT INTO Calendario (idCompe, idCal, idCalElvitra, CodFase, Jornada, idEstado) VALUES (300, 1, 9001, 1, 1, 0)")
        ' The season feed (TAB1) has a tournament that started yesterday and ends in five days,
        ' containing competition 555.
        PonerFeed("competition.php@competition=0&season_id=" & iAnio & "&feed_type=TAB1&user=omo&psw=omo",
                  "<season><tournament start_time=""" & dHoy.AddDays(-1).ToString("yyyy-MM-dd") & """ end_date=""" & dHoy.AddDays(5).ToString("yyyy-MM-dd") & """ name=""Open"" tournament_class=""Wimbledon"" tournament_class_id=""1"">" &
                  "<competition id=""555"" name=""Men Singles""/></tournament></season>")
        PonerFeed("competition.php@competition=555&season_id=" & iAnio & "&feed_type=TAB2&user=omo&psw=omo",
                  "<tournament><competition><round name=""Final""><match id=""9001"" start_time=""" & dHoy.ToString("yyyy-MM-dd") & "T10:00:00""/></round></competition></tournament>")
        ' Match detail: entry 101 wins 6-4 and 7-6, the second set with a 7-3 tie-break.
        PonerFeed("@game_id=9001&feed_type=TAB7&user=omo&psw=omo",
                  "<abelsoninfo_feed><tournament><competition type=""singles""><round number=""1""><match id=""9001"" status=""finished"" start_time=""" & dHoy.ToString("yyyy-MM-dd") & "T10:00:00"">" &
                  "<first_entry id=""101"" draw_position=""1""><player id=""11"" display_name=""Jugador Uno"" first_name=""Jugador"" last_name=""Uno""/></first_entry>" &
                  "<second_entry id=""102"" draw_position=""2""><player id=""12"" display_name=""Jugador Dos"" first_name=""Jugador"" last_name=""Dos""/></second_entry>" &
                  "<score current_server_id="""" result_type=""win"" winning_entry_id=""101"" number_of_sets=""2"">" &
                  "<set number=""1"" winning_entry_id=""101"" first_entry_games=""6"" second_entry_games=""4"" first_entry_tie_break_score="""" second_entry_tie_break_score=""""/>" &
                  "<set number=""2"" winning_entry_id=""101"" first_entry_games=""7"" second_entry_games=""6"" first_entry_tie_break_score=""7"" second_entry_tie_break_score=""3""/>" &
                  "</score></match></round></competition></tournament></abelsoninfo_feed>")
        ' Competition 1300 is already queued; 300 is queued after it all the same.
        Mdl_Globales.sGenerarCalendario = "1300,"
        ' Both queues already hold 1300, so a correct result shows that 300 is appended after it
        ' rather than replacing it.
        Mdl_Globales.sGenerarCalendarioDirecto = "1300,"
        Mdl_OMO_Tenis.DescargarResultadosTenis()
        Assert.Equal("1300,300,", Mdl_Globales.sGenerarCalendario)
        Assert.Equal("1300,300,", Mdl_Globales.sGenerarCalendarioDirecto)
        Dim dr As DataRow = Fila(cn, "SELECT * FROM Calendario WHERE idCompe = 300 AND idCal = 1")
        ' ResLoc 2 is sets won by the home side. ResL1 is the home games in set 1 (6) and ResV2
        ' the away games in set 2 (6). Clf "L" follows winning_entry_id 101, the first entry.
        Assert.Equal(7, CInt(dr("idEstado")))
        Assert.Equal(2, CInt(dr("ResLoc")))
        Assert.Equal(6, CInt(dr("ResL1")))
        Assert.Equal(6, CInt(dr("ResV2")))
        Assert.Equal("L", CStr(dr("Clf")))
        ' Feed player 11 is matched to existing player 31 by first and last name. Feed player 12
        ' has no match and becomes player 32.
        Assert.Equal(31, CInt(dr("idLoc")))
        Assert.Equal(32, CInt(dr("idVis")))
        Assert.Equal(11, CInt(Escalar(cn, "SELECT idJugadorElvitra FROM Jugadores WHERE idJugador = 31")))
        Assert.Equal("Jugador Dos", CStr(Escalar(cn, "SELECT ncJugador FROM Jugadores WHERE idJugador = 32 AND idJugadorElvitra = 12")))
        ' The midnight job dates the tournaments of the season file, the first one included.
        Mdl_OMO_Tenis.ActualizarFechasTorneos(cn, iAnio)
        ' FechaFin takes end_date from the season feed, written as yyyyMMdd.
        Assert.Equal(dHoy.AddDays(5).ToString("yyyyMMdd"), CStr(Escalar(cn, "SELECT FechaFin FROM Competiciones WHERE idCompe = 300")))
    End Sub

End Class
