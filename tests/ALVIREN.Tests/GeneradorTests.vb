Imports System.Data.Odbc
Imports OE_Dll_Clasificaciones

''' <summary>
''' XML generator jobs through DRANEVIK/ALVIREN.Generar_Xml on rows the tests insert.
''' </summary>
Public Class GeneradorTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own connection and the
    ''' rows its constructor inserts.
    ''' </summary>
    Private cn As OdbcConnection

    Public Sub New()
        CarpetaTrabajo("generador")
        cn = CrearBaseDatos("t_generador")
        ' Every test starts with the ESP country row that the generated files rely on for Spanish
        ' and international country names.
        EjecutarSql(cn, "INSERT INTO Paises (Pais, nbPais, PaisINT, nbPaisINT, AlfaISO3) VALUES ('ESP','España','ESP','Spain','ESP')")
    End Sub

    ''' <summary>
    ''' Returns the generator's code, 0 on success and negative on error, with the reason in
    ''' sMensaje; passing "REMOTO" as sDirOnLine switches output to the database instead of the
    ''' OnLine folder.
    ''' </summary>
    Private Function GenerarDranevik(ByVal sTipo As String, ByVal sParam As String, Optional ByRef sMensaje As String = "", Optional ByVal sDirOnLine As String = "\Drasara\OnLine\") As Integer
        Return New Global.DRANEVIK.DRANEVIK().Generar_Xml(cn, sTipo, "c:", "c:", "\Drasara\Flash\", "c:", sDirOnLine, sParam, sMensaje)
    End Function

    Private Function Leer(ByVal sRuta As String) As Xml.XmlDocument
        Dim doc As New Xml.XmlDocument
        ' GetFullPath resolves the path RutaLocal returns against the current directory before
        ' loading.
        doc.Load(IO.Path.GetFullPath(sRuta))
        Return doc
    End Function

    Private Sub Liga(ByVal idCompe As Integer)
        ' idCompeUnico 77 is the key CompeticionesCLF uses in the standings test, and NJornadas 2
        ' matches the two rounds inserted below.
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, idCompeUnico, nbCompe, nbCompeOficial, Temporada, idDeporte, idTipoCompe, NJornadas) VALUES (" & idCompe & ", 77, 'Liga', 'Liga Oficial', 2026, 1, 1, 2)")
        EjecutarSql(cn, "INSERT INTO CompeticionesFases (idCompe, CodFase, TFases, NJornadas, DesFase) VALUES (" & idCompe & ", 1, 3, 2, 'Liga regular')")
        ' The team and stadium ids are fixed, so each test calls Liga at most once.
        EjecutarSql(cn, "INSERT INTO Equipos (idEquipo, nbEquipo, abrEquipo, idEstadio) VALUES (1,'Alfa','ALF',1),(2,'Beta','BET',1)")
        EjecutarSql(cn, "INSERT INTO Estadios (idEstadio, nbEstadio) VALUES (1,'Estadio Uno')")
        ' Match 1 is played (idEstado 7, 2-1) in round 1; match 2 is today's date, not started, in
        ' round 2, which the tests that pick today's round rely on.
        EjecutarSql(cn, "INSERT INTO Calendario (idCompe, idCal, CodFase, Jornada, idLoc, idVis, nbLoc, nbVis, PaisLoc, PaisVis, Fecha, Hora, FechaUTC, idEstado, ResLoc, ResVis, idEstadio) VALUES " &
                    "(" & idCompe & ",1,1,1,1,2,'Alfa','Beta','ESP','ESP','20261201','2000','2026-12-01T19:00:00',7,2,1,1)," &
                    "(" & idCompe & ",2,1,2,2,1,'Beta','Alfa','ESP','ESP','" & Now.ToString("yyyyMMdd") & "','2000','" & Now.ToString("yyyy-MM-dd") & "T19:00:00',0,0,0,1)")
    End Sub

    <Fact>
    Public Sub Errores_SinComYTipoDesconocido()
        Dim sMensaje As String = ""
        ' A parameter string without COM gives -2000, and the message names the missing key.
        Assert.Equal(-2000, GenerarDranevik("CAL", "FAS=0", sMensaje))
        Assert.Contains("COM", sMensaje)
        Liga(100)
        ' The competition exists, so -2001 comes only from the unknown type "XYZ".
        Assert.Equal(-2001, GenerarDranevik("XYZ", "COM=100", sMensaje))
        ' A file stands where the competition's folder goes, so the folder cannot be created.
        IO.File.WriteAllText(RutaLocal("c:\Drasara\Flash\00200"), "")
        ' -4000 is the code when the competition's output folder cannot be created.
        Assert.Equal(-4000, GenerarDranevik("CAL", "COM=200", sMensaje))
    End Sub

    <Fact>
    Public Sub TTV_ListaDeTelevisionesYCopiaLocal()
        EjecutarSql(cn, "INSERT INTO Televisiones (idTV, nbTV, abrTV, idClase) VALUES (5, 'Canal Cinco', 'C5', 1)")
        Dim sMensaje As String = ""
        ' TTV succeeds for a competition id with no Competiciones row; the id is padded to five
        ' digits in both the folder and the file name.
        Assert.Equal(0, GenerarDranevik("TTV", "COM=9999", sMensaje))
        Dim doc As Xml.XmlDocument = Leer(RutaLocal("c:\Drasara\Flash\09999\TTV_09999.Xml"))
        Assert.Contains("Canal Cinco", doc.OuterXml)
        Assert.True(IO.File.Exists(RutaLocal("c:\Drasara\OnLine\TTV_09999.Xml")))
    End Sub

    <Fact>
    Public Sub Remoto_QuedaEnEnviosFicherosYEnviosResultados()
        EjecutarSql(cn, "INSERT INTO Televisiones (idTV, nbTV, abrTV, idClase) VALUES (5, 'Canal Cinco', 'C5', 1)")
        ' With "REMOTO", the file goes into Envios_Ficheros and a row for client 1000 into
        ' Envios_Resultados, and no OnLine folder is created.
        Assert.Equal(0, GenerarDranevik("TTV", "COM=9999", , "REMOTO"))
        Assert.Equal(1, CInt(Escalar(cn, "SELECT COUNT(*) FROM Envios_Ficheros")))
        Assert.Contains("Canal Cinco", CStr(Escalar(cn, "SELECT FicheroEnviado FROM Envios_Ficheros")))
        Assert.Equal(1000, CInt(Escalar(cn, "SELECT idCliente FROM Envios_Resultados")))
        Assert.False(IO.Directory.Exists(RutaLocal("c:\Drasara\OnLine")))
    End Sub

    <Fact>
    Public Sub CAL_CalendarioDeLiga_CNCyCNF()
        Liga(100)
        Dim sMensaje As String = ""
        ' One CAL request writes both CNF and CNC files and marks the played match with Enviado =
        ' 1.
        Dim iRes As Integer = GenerarDranevik("CAL", "COM=100", sMensaje)
        Assert.True(iRes = 0, sMensaje)
        Assert.NotNull(Fichero("c:\Drasara\Flash\00100", "CNF_00100"))
        Dim doc As Xml.XmlDocument = Leer(Fichero("c:\Drasara\Flash\00100", "CNC_00100"))
        Assert.Contains("Alfa", doc.OuterXml)
        Assert.Equal(1, CInt(Escalar(cn, "SELECT Enviado FROM Calendario WHERE idCompe = 100 AND idCal = 1")))
    End Sub

    Private Function Fichero(ByVal sCarpeta As String, ByVal sPrefijo As String) As String
        ' First throws when no file has the prefix, so a missing file fails the test there; the
        ' prefix allows suffixes such as "_01_02".
        Return IO.Directory.GetFiles(RutaLocal(sCarpeta)).First(Function(f) IO.Path.GetFileName(f).StartsWith(sPrefijo))
    End Function

    <Fact>
    Public Sub CSF_ClasificacionDeLaJornadaConDetallePuestos()
        Liga(100)
        ' Position 1 of phase 1 links to idClasi 3, which is the "Campeón" concept inserted next,
        ' so the detail for that position can be written.
        EjecutarSql(cn, "INSERT INTO CompeticionesCLF (idCompeUnico, CodFase, Grupo, DesdePuesto, HastaPuesto, idClasi) VALUES (77,1,'',1,1,3)")
        EjecutarSql(cn, "INSERT INTO Conceptos (idConcepto, idTipo, nbConcepto) VALUES (3,29,'Campeón')")
        ' The round-1 standings put Alfa first with 3 points and Beta second, matching the 2-1
        ' result of match 1.
        EjecutarSql(cn, "INSERT INTO Clasificacion (idDeporte, Temporada, idCompe, idEquipo, CodFase, Jornada, Puesto, NPuntos, NPartidosJugados, NPartidosGanados, NGolesAFavor, NGolesEnContra) VALUES (1,2026,100,1,1,1,1,3,1,1,2,1),(1,2026,100,2,1,1,2,0,1,0,1,2)")
        Dim sMensaje As String = ""
        ' FAS=0 and JOR=0 leave the phase and round for the generator to pick; the run also writes
        ' a CGF file.
        Dim iRes As Integer = GenerarDranevik("CSF", "COM=100&FAS=0&JOR=0", sMensaje)
        Assert.True(iRes = 0, iRes & " " & sMensaje)
        Dim doc As Xml.XmlDocument = Leer(Fichero("c:\Drasara\Flash\00100", "CSF_00100"))
        Assert.Contains("Alfa", doc.OuterXml)
        Assert.NotNull(Fichero("c:\Drasara\Flash\00100", "CGF_00100"))
    End Sub

    <Fact>
    Public Sub CMP_CompeticionEquiposYJugadores()
        Liga(100)
        ' Both teams and the player's season entry under competition 100 are needed for the CMP
        ' and CMJ output.
        EjecutarSql(cn, "INSERT INTO EquiposTemporadas (idCompe, idEquipo) VALUES (100,1),(100,2)")
        EjecutarSql(cn, "INSERT INTO Jugadores (idJugador, nbJugador, idEquipo) VALUES (10,'Jugador Diez',1)")
        EjecutarSql(cn, "INSERT INTO JugadoresTemporadas (idCompe, idJugador, idEquipo, Dorsal) VALUES (100,10,1,9)")
        Dim sMensaje As String = ""
        Dim iRes As Integer = GenerarDranevik("CMP", "COM=100", sMensaje)
        Assert.True(iRes = 0, iRes & " " & sMensaje)
        Dim doc As Xml.XmlDocument = Leer(Fichero("c:\Drasara\Flash\00100", "CMP_00100"))
        Assert.Contains("Beta", doc.OuterXml)
        Assert.Contains("Jugador Diez", doc.OuterXml)
        ' CMJ runs on the same data right after CMP and writes its own file.
        iRes = GenerarDranevik("CMJ", "COM=100", sMensaje)
        Assert.True(iRes = 0, iRes & " " & sMensaje)
        Assert.NotNull(Fichero("c:\Drasara\Flash\00100", "CMJ_00100"))
    End Sub

    <Fact>
    Public Sub CRF_ResultadosDeLaJornadaConArbitroYCR1()
        Liga(100)
        EjecutarSql(cn, "INSERT INTO Arbitros (idArbitro, nbArbitro) VALUES (7,'Arbitro Siete')")
        ' Referee 7 is assigned to match 1, the round-1 match requested with FAS=1&JOR=1; a CR1
        ' file also lands in the OnLine folder.
        EjecutarSql(cn, "INSERT INTO CalendarioArbitros (idCompe, idCal, idOrden, idArbitro) VALUES (100,1,1,7)")
        Dim sMensaje As String = ""
        Dim iRes As Integer = GenerarDranevik("CRF", "COM=100&FAS=1&JOR=1", sMensaje)
        Assert.True(iRes = 0, iRes & " " & sMensaje)
        Dim doc As Xml.XmlDocument = Leer(Fichero("c:\Drasara\Flash\00100", "CRF_00100"))
        Assert.Contains("Arbitro Siete", doc.OuterXml)
        Assert.NotNull(Fichero("c:\Drasara\OnLine", "CR1_00100"))
    End Sub

    <Fact>
    Public Sub CRF_SinJornadaTomaLaDeHoy()
        Liga(100)
        ' With match 2 in play, FAS=0&JOR=0 selects today's match, and the file name carries its
        ' phase 1 and round 2 as "_01_02".
        EjecutarSql(cn, "UPDATE Calendario SET idEstado = 1 WHERE idCompe = 100 AND idCal = 2")
        Dim sMensaje As String = ""
        Dim iRes As Integer = GenerarDranevik("CRF", "COM=100&FAS=0&JOR=0", sMensaje)
        Assert.True(iRes = 0, iRes & " " & sMensaje)
        Assert.NotNull(Fichero("c:\Drasara\Flash\00100", "CRF_00100_01_02"))
    End Sub

    <Fact>
    Public Sub CR3_ResultadosDelDiaDeLosTorneosDeTenis()
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, nbCompe, Temporada, idDeporte, idTipoCompe, Division) VALUES (200, 'Open', 2026, 12, 2, 1)")
        ' The tennis match's first set is 6-4 in ResL1/ResV1, with final state 7 on the date asked
        ' for below.
        EjecutarSql(cn, "INSERT INTO Calendario (idCompe, idCal, CodFase, Jornada, idLoc, idVis, nbLoc, nbVis, PaisLoc, PaisVis, Fecha, Hora, idEstado, ResLoc, ResVis, ResL1, ResV1) VALUES (200,1,1,1,11,12,'Alfa','Beta','ESP','ESP','20261201','1100',7,1,0,6,4)")
        Dim sMensaje As String = ""
        ' The day comes from FEC, while COM=9999 only names the output folder and file, as the
        ' folder 09999 checked next shows.
        Dim iRes As Integer = GenerarDranevik("CR3", "COM=9999&FEC=20261201", sMensaje)
        Assert.True(iRes = 0, iRes & " " & sMensaje)
        Dim doc As Xml.XmlDocument = Leer(Fichero("c:\Drasara\Flash\09999", "CR3_09999"))
        Assert.Contains("Alfa", doc.OuterXml)
    End Sub

    <Fact>
    Public Sub CAL_CopaDavisDeTenis_CNFCNCCNDyCDV()
        ' idTipoCompe 11 makes CAL also write the CDV file for the rubbers stored in
        ' CalendarioDavis.
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, nbCompe, Temporada, idDeporte, idTipoCompe, NJornadas) VALUES (300, 'Copa', 2026, 12, 11, 1)")
        EjecutarSql(cn, "INSERT INTO CompeticionesFases (idCompe, CodFase, TFases, NJornadas) VALUES (300, 1, 1, 1)")
        EjecutarSql(cn, "INSERT INTO Equipos (idEquipo, nbEquipo) VALUES (21,'España'),(22,'Italia')")
        EjecutarSql(cn, "INSERT INTO Calendario (idCompe, idCal, CodFase, Jornada, idLoc, idVis, nbLoc, nbVis, Fecha, Hora, idEstado) VALUES (300,1,1,1,21,22,'España','Italia','20261201','1100',0)")
        ' The rubber uses its own player ids 31 and 32 and refers to the tie through idCalDavis 1.
        EjecutarSql(cn, "INSERT INTO CalendarioDavis (idCompe, idCal, CodFase, Jornada, idLoc, idVis, nbLoc, nbVis, Fecha, Hora, idEstado, idCalDavis) VALUES (300,1,1,1,31,32,'Uno','Dos','20261201','1100',0,1)")
        Dim sMensaje As String = ""
        Dim iRes As Integer = GenerarDranevik("CAL", "COM=300", sMensaje)
        Assert.True(iRes = 0, iRes & " " & sMensaje)
        For Each sTipo As String In {"CNF", "CNC", "CDV"}
            Assert.NotNull(Fichero("c:\Drasara\Flash\00300", sTipo & "_00300"))
        Next
        Assert.Contains("Italia", Leer(Fichero("c:\Drasara\Flash\00300", "CNC_00300")).OuterXml)
    End Sub

    <Fact>
    Public Sub CND_CalendarioDeTenisIndividual()
        ' idTipoCompe 2 is an individual tennis event; CND is requested directly, not through CAL.
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, nbCompe, Temporada, idDeporte, idTipoCompe, NJornadas) VALUES (301, 'Open', 2026, 12, 2, 1)")
        EjecutarSql(cn, "INSERT INTO CompeticionesFases (idCompe, CodFase, TFases, NJornadas) VALUES (301, 1, 1, 1)")
        EjecutarSql(cn, "INSERT INTO Calendario (idCompe, idCal, CodFase, Jornada, idLoc, idVis, nbLoc, nbVis, Fecha, Hora, idEstado) VALUES (301,1,1,1,41,42,'Jugadora A','Jugadora B','20261201','1100',0)")
        Dim sMensaje As String = ""
        Dim iRes As Integer = GenerarDranevik("CND", "COM=301", sMensaje)
        Assert.True(iRes = 0, iRes & " " & sMensaje)
        Assert.Contains("Jugadora B", Leer(Fichero("c:\Drasara\Flash\00301", "CND_00301")).OuterXml)
    End Sub

End Class
