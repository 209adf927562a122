Imports System.Data.Odbc

''' <summary>
''' Standings jobs of PELTEVEX.Generar_Clasificacion on competitions the tests insert.
''' </summary>
Public Class ClasificacionTests

    Private cn As OdbcConnection

    Public Sub New()
        CarpetaTrabajo("peltevex")
        cn = CrearBaseDatos("t_peltevex")
    End Sub

    ''' <summary>
    ''' Draw points are fixed at 1 and the competition has six matchdays in one phase (CodFase 1,
    ''' TFases 3).
    ''' </summary>
    Private Sub Competicion(ByVal idCompe As Integer, ByVal iTipo As Integer, Optional ByVal idCompeUnico As Integer = 0, Optional ByVal pGanar As Integer = 3)
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, idCompeUnico, nbCompe, Temporada, idTipoClasificacion, PuntosGanar, PuntosEmpatar, NJornadas) VALUES (" & idCompe & "," & idCompeUnico & ",'Liga " & idCompe & "',2026," & iTipo & "," & pGanar & ",1,6)")
        EjecutarSql(cn, "INSERT INTO CompeticionesFases (idCompe, CodFase, TFases, NJornadas) VALUES (" & idCompe & ",1,3,6)")
    End Sub

    Private Sub Equipo(ByVal idEquipo As Integer, ByVal sNombre As String, Optional ByVal sGrupo As String = "")
        ' idEquipoElvitra is idEquipo + 500, so teams 1 and 2 match feed teams 501 and 502 in the
        ' NBA test.
        EjecutarSql(cn, "INSERT INTO Equipos (idEquipo, nbEquipo, Grupo, idEquipoElvitra, idDeporte) VALUES (" & idEquipo & ",'" & sNombre & "','" & sGrupo & "'," & idEquipo + 500 & ",3)")
    End Sub

    ''' <summary>
    ''' A per-instance counter gives each inserted match a unique idCal, starting from 1 in each
    ''' test.
    ''' </summary>
    Private iCal As Integer
    ''' <summary>
    ''' Defaults to state 7 and phase 1. The tests count state 7 matches as played and leave out
    ''' states 0 and 3.
    ''' </summary>
    Private Sub Partido(ByVal idCompe As Integer, ByVal iJornada As Integer, ByVal idLoc As Integer, ByVal idVis As Integer, ByVal iResLoc As Integer, ByVal iResVis As Integer, Optional ByVal iEstado As Integer = 7, Optional ByVal iCodFase As Integer = 1, Optional ByVal sGrupo As String = "")
        iCal += 1
        EjecutarSql(cn, "INSERT INTO Calendario (idCompe, idCal, CodFase, Jornada, idLoc, idVis, ResLoc, ResVis, idEstado, Grupo) VALUES (" & idCompe & "," & iCal & "," & iCodFase & "," & iJornada & "," & idLoc & "," & idVis & "," & iResLoc & "," & iResVis & "," & iEstado & ",'" & sGrupo & "')")
    End Sub

    Private Function Generar(ByVal sParam As String, Optional ByRef sMensaje As String = "") As Integer
        ' The return code is 0 on success; the error tests show -2000, 2001 and 10000. sMensaje
        ' carries the text back.
        Return New Global.PELTEVEX.PELTEVEX().Generar_Clasificacion(cn, "c:", "", "", "c:", "\Drasara\OnLine\", sParam, sMensaje)
    End Function

    ' idEquipo of each place, in order, for a competition and table.
    Private Function Orden(ByVal idCompe As Integer, Optional ByVal sTabla As String = "Clasificacion", Optional ByVal sCondicion As String = "") As String
        Dim dt As New DataTable
        Using da As New OdbcDataAdapter("SELECT idEquipo FROM " & sTabla & " WHERE idCompe = " & idCompe & sCondicion & " ORDER BY Puesto, idEquipo", cn)
            da.Fill(dt)
        End Using
        Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
    End Function

    Private Sub LigaDeCuatro(ByVal idCompe As Integer, ByVal iTipo As Integer)
        Competicion(idCompe, iTipo)
        Equipo(1, "Alfa") : Equipo(2, "Beta") : Equipo(3, "Gamma") : Equipo(4, "Delta")
        ' 1: 2 wins; 2: win and draw; 3: draw and loss; 4: two losses.
        Partido(idCompe, 1, 1, 4, 2, 0)
        Partido(idCompe, 1, 2, 3, 1, 0)
        Partido(idCompe, 2, 1, 3, 3, 1)
        Partido(idCompe, 2, 4, 2, 1, 1, 7)
        ' This matchday-3 match has state 0 and is not counted. In the type-1 test, team 3 ends on
        ' only 1 point from its 2-2 draw.
        Partido(idCompe, 3, 4, 3, 0, 0, 0)
    End Sub

    <Fact>
    Public Sub Tipo1_CalculaYGuardaLaClasificacionPorPuntos()
        LigaDeCuatro(100, 1)
        ' 5, 4 and 3 end on 1 point; goal difference (0, -2, -3) orders them, not goals scored.
        Equipo(5, "Epsilon")
        Partido(100, 2, 5, 3, 2, 2)
        Assert.Equal(0, Generar("COM=100&FAS=0&JORINI=0&JORFIN=0&XML=0&CLFFIN=0"))
        Assert.Equal("1,2,5,4,3", Orden(100))
        Dim dr As DataRow = Fila(cn, "SELECT * FROM Clasificacion WHERE idCompe = 100 AND idEquipo = 1")
        ' 6 points come from two counted wins at 3 each. Goals 5-1 come from 2-0 and 3-1.
        Assert.Equal(6, CInt(dr("NPuntos")))
        Assert.Equal(2, CInt(dr("NPartidosJugados")))
        Assert.Equal(5, CInt(dr("NGolesAFavor")))
        Assert.Equal(1, CInt(dr("NGolesEnContra")))
        ' Jornada is 2, the last matchday with a counted match, because the matchday-3 match is in
        ' state 0.
        Assert.Equal(2, CInt(dr("Jornada")))
        ' A type-2 competition asked for phase 0 counts the phase its teams come from, the highest.
        Competicion(112, 1)
        EjecutarSql(cn, "UPDATE Competiciones SET idTipoCompe = 2 WHERE idCompe = 112")
        ' The first match is in phase 0 and the second in phase 2. Team 3's 1-0 win gives 3
        ' points, so phase 2 is the one counted.
        Partido(112, 1, 1, 2, 2, 0, 7, 0) : Partido(112, 1, 3, 4, 1, 0, 7, 2)
        Assert.Equal(0, Generar("COM=112&FAS=0&JORINI=0&JORFIN=0&XML=0&CLFFIN=0"))
        Assert.Equal(3, CInt(Escalar(cn, "SELECT NPuntos FROM Clasificacion WHERE idCompe = 112 AND idEquipo = 3")))
    End Sub

    <Fact>
    Public Sub Xml1_ExportaLaClasificacionConElGeneradorCSF()
        LigaDeCuatro(112, 1)
        Dim sMensaje As String = ""
        ' XML=1 with the Flash root and folder makes the routine write files. The message is shown
        ' if the code is not 0.
        Dim iRes As Integer = New Global.PELTEVEX.PELTEVEX().Generar_Clasificacion(cn, "c:", "c:", "\Drasara\Flash\", "c:", "\Drasara\OnLine\", "COM=112&FAS=0&JORINI=0&JORFIN=0&XMLCODUNICO=0&XML=1&CLFFIN=0", sMensaje)
        Assert.True(iRes = 0, iRes & " " & sMensaje)
        ' The CSF file goes to the competition's zero-padded folder (112 becomes 00112), and only
        ' its prefix is fixed.
        Dim sFichero As String = IO.Directory.GetFiles(OE_Dll_Clasificaciones.RutaLocal("c:\Drasara\Flash\00112")).First(Function(f) IO.Path.GetFileName(f).StartsWith("CSF_00112"))
        Assert.Contains("Gamma", IO.File.ReadAllText(sFichero))
    End Sub

    <Fact>
    Public Sub JorIni_LimitaLasJornadasQueCuentan()
        LigaDeCuatro(101, 1)
        ' JORINI=2 drops matchday 1, so team 1 keeps only its 3-1 win: one match, 3 points.
        Assert.Equal(0, Generar("COM=101&FAS=0&JORINI=2&JORFIN=0&XML=0&CLFFIN=0"))
        Dim dr As DataRow = Fila(cn, "SELECT * FROM Clasificacion WHERE idCompe = 101 AND idEquipo = 1")
        Assert.Equal(1, CInt(dr("NPartidosJugados")))
        Assert.Equal(3, CInt(dr("NPuntos")))
    End Sub

    <Fact>
    Public Sub ClfFin_SoloPartidosTerminadosEnClasificacionFin()
        LigaDeCuatro(102, 1)
        ' An extra match in state 3, which team 2 wins 5-0 away, is added.
        Partido(102, 3, 1, 2, 0, 5, 3)
        Assert.Equal(0, Generar("COM=102&FAS=0&JORINI=0&JORFIN=0&XML=0&CLFFIN=1"))
        ' The order and team 1's two matches show that the state-3 match is left out. With
        ' CLFFIN=1, Clasificacion gets no rows.
        Assert.Equal("1,2,4,3", Orden(102, "ClasificacionFin"))
        Assert.Equal(0, CInt(Escalar(cn, "SELECT COUNT(*) FROM Clasificacion WHERE idCompe = 102")))
        Assert.Equal(2, CInt(Escalar(cn, "SELECT NPartidosJugados FROM ClasificacionFin WHERE idCompe = 102 AND idEquipo = 1")))
    End Sub

    <Fact>
    Public Sub Tipo7_ClasificaCadaGrupo()
        Competicion(104, 7)
        Equipo(1, "Alfa", "A") : Equipo(2, "Beta", "A") : Equipo(3, "Gamma", "B") : Equipo(4, "Delta", "B")
        Partido(104, 1, 1, 2, 0, 1, , , "A")
        Partido(104, 1, 3, 4, 2, 0, , , "B")
        Assert.Equal(0, Generar("COM=104&FAS=0&JORINI=0&JORFIN=0&XML=0&CLFFIN=0"))
        ' Each group is ranked on its own: in A, team 2 beat team 1 0-1.
        Assert.Equal("2,1", Orden(104, , " AND Grupo = 'A'"))
        Assert.Equal("3,4", Orden(104, , " AND Grupo = 'B'"))
    End Sub

    <Fact>
    Public Sub Tipo2_SegundaVueltaDeshaceElEmpateAPuntosConElEnfrentamientoDirecto()
        Competicion(105, 2)
        ' The phase is cut to 2 matchdays, so matchday 2 is its last.
        EjecutarSql(cn, "UPDATE CompeticionesFases SET NJornadas = 2 WHERE idCompe = 105")
        Equipo(1, "Alfa") : Equipo(2, "Beta") : Equipo(3, "Gamma") : Equipo(4, "Delta")
        ' 1 and 2 end on 3 points, 2 with the better goal difference; 1 won their match.
        Partido(105, 1, 1, 2, 1, 0)
        Partido(105, 1, 3, 4, 0, 0)
        Partido(105, 2, 2, 4, 5, 0)
        Partido(105, 2, 1, 3, 0, 1)
        Assert.Equal(0, Generar("COM=105&FAS=0&JORINI=0&JORFIN=0&XML=0&CLFFIN=0"))
        ' Team 3 leads with 4 points. Teams 1 and 2 have 3 each, and team 1 is placed above team 2
        ' despite a goal difference of 0 against +4.
        Assert.Equal("3,1,2,4", Orden(105))
    End Sub

    <Fact>
    Public Sub Tipo37_SumaLosPuntosDeLaFaseAnteriorContraLosRivalesJugados()
        Competicion(110, 37)
        EjecutarSql(cn, "INSERT INTO CompeticionesFases (idCompe, CodFase, TFases, NJornadas) VALUES (110,2,3,6)")
        Equipo(1, "Alfa") : Equipo(2, "Beta")
        ' Previous phase (CodFase 2): 2 wins. This phase: a draw, so only the carried points split
        ' them.
        Partido(110, 1, 2, 1, 3, 0, , 2)
        Partido(110, 1, 1, 2, 0, 0)
        Assert.Equal(0, Generar("COM=110&FAS=0&JORINI=0&JORFIN=0&XML=0&CLFFIN=0"))
        Assert.Equal("2,1", Orden(110))
        Assert.Equal(4, CInt(Escalar(cn, "SELECT NPuntos FROM Clasificacion WHERE idCompe = 110 AND idEquipo = 2")))
    End Sub

    <Fact>
    Public Sub Nba_CargaLosPuestosDeConferenciaDelFeedDeStats()
        PonerConfiguracion()
        ' The feed gives team 501 conference rank 2 and team 502 rank 1.
        PonerFeed("v1/stats/basketball/nba/standings/index", "<apiResults><divisions><division><divisionId>1</divisionId><teams>" &
                  "<team><teamId>501</teamId><conference><rank>2</rank></conference><division><rank>2</rank></division></team>" &
                  "<team><teamId>502</teamId><conference><rank>1</rank></conference><division><rank>1</rank></division></team>" &
                  "</teams></division></divisions></apiResults>")
        Competicion(111, 1, 6202)
        Equipo(1, "Alfa") : Equipo(2, "Beta")
        Partido(111, 1, 1, 2, 100, 90)
        ' Team 1 wins 100-90, yet its PuestoC is 2, so conference places come from the feed, not
        ' from results.
        Assert.Equal(0, Generar("COM=111&FAS=0&JORINI=0&JORFIN=0&XML=0&CLFFIN=0"))
        Assert.Equal(2, CInt(Escalar(cn, "SELECT PuestoC FROM Clasificacion WHERE idCompe = 111 AND idEquipo = 1")))
        Assert.Equal(1, CInt(Escalar(cn, "SELECT PuestoC FROM Clasificacion WHERE idCompe = 111 AND idEquipo = 2")))
    End Sub

    <Fact>
    Public Sub Tipo4_ConferenciasDivisionesYPartidosPorDetras()
        ' A win is worth 1 and a draw 0. The first digit of Grupo is the conference, so "11" and
        ' "12" share conference 1.
        Competicion(106, 4, , 1)
        EjecutarSql(cn, "UPDATE Competiciones SET PuntosEmpatar = 0, idTipoCompe = 4, idDeporte = 3 WHERE idCompe = 106")
        Equipo(1, "Este1", "11") : Equipo(2, "Este2", "11") : Equipo(3, "Este3", "12") : Equipo(4, "Oeste1", "21")
        Partido(106, 1, 1, 2, 100, 90)
        Partido(106, 1, 3, 4, 80, 70)
        Partido(106, 2, 2, 3, 100, 90)
        Partido(106, 2, 1, 4, 99, 98)
        ' Conference 3: 5 and 6 level but for the point difference (6 +50, 5 +10; 5 scored more).
        Equipo(5, "Sur1", "31") : Equipo(6, "Sur2", "32")
        Partido(106, 3, 5, 4, 110, 100)
        Partido(106, 3, 6, 4, 90, 40)
        Assert.Equal(0, Generar("COM=106&FAS=0&JORINI=0&JORFIN=0&XML=0&CLFFIN=0"))
        Assert.Equal(1, CInt(Escalar(cn, "SELECT PuestoC FROM Clasificacion WHERE idCompe = 106 AND idEquipo = 6")))
        Assert.Equal(2, CInt(Escalar(cn, "SELECT PuestoC FROM Clasificacion WHERE idCompe = 106 AND idEquipo = 5")))
        ' Division 11: 1 (2-0) ahead of 2 (1-1), one game behind.
        Dim dr As DataRow = Fila(cn, "SELECT * FROM Clasificacion WHERE idCompe = 106 AND idEquipo = 2")
        Assert.Equal(2, CInt(dr("Puesto")))
        ' GB is stored in hundredths: 1 (2-0) and 2 (1-1) differ by one game, ((2-1)+(1-0))/2 = 1,
        ' giving 100.
        Assert.Equal(100, CInt(dr("GB")))
        ' Team 2's games against 1 and 3 are both in conference 1, and it won one of them. Team
        ' 1's game against 4 crosses conferences.
        Assert.Equal(2, CInt(dr("ConJ")))
        Assert.Equal(1, CInt(dr("ConG")))
        ' Conference 1: 1 first, then 2 and 3 (1-1 each; 3 is 0-1 in the conference, 2 is 1-1).
        Assert.Equal(1, CInt(Escalar(cn, "SELECT PuestoC FROM Clasificacion WHERE idCompe = 106 AND idEquipo = 1")))
        Assert.Equal(2, CInt(Escalar(cn, "SELECT PuestoC FROM Clasificacion WHERE idCompe = 106 AND idEquipo = 2")))
        Assert.Equal(3, CInt(Escalar(cn, "SELECT PuestoC FROM Clasificacion WHERE idCompe = 106 AND idEquipo = 3")))
    End Sub

    <Fact>
    Public Sub Errores_ParametroQueFaltaYTipoDesconocido()
        Dim sMensaje As String = ""
        ' JORINI is missing and -2000 comes back although competition 100 does not exist either,
        ' so parameters are checked before the competition.
        Assert.Equal(-2000, Generar("COM=100&FAS=0&JORFIN=0"))
        LigaDeCuatro(107, 999)
        ' Unknown type 999 returns 10000 and writes no standings.
        Assert.Equal(10000, Generar("COM=107&FAS=0&JORINI=0&JORFIN=0&XML=0&CLFFIN=0", sMensaje))
        Assert.Equal(0, CInt(Escalar(cn, "SELECT COUNT(*) FROM Clasificacion")))
        ' A competition with no row returns 2001.
        Assert.Equal(2001, Generar("COM=999&FAS=0&JORINI=0&JORFIN=0&XML=0&CLFFIN=0", sMensaje))
    End Sub

    <Fact>
    Public Sub CargadaDeElvitraYTipos5y6_NoCalculanNada()
        ' Type 10000 returns 0 but writes nothing, and type 5 does the same.
        LigaDeCuatro(108, 10000)
        Assert.Equal(0, Generar("COM=108&FAS=0&JORINI=0&JORFIN=0&XML=0&CLFFIN=0"))
        EjecutarSql(cn, "UPDATE Competiciones SET idTipoClasificacion = 5 WHERE idCompe = 108")
        Assert.Equal(0, Generar("COM=108&FAS=0&JORINI=0&JORFIN=0&XML=0&CLFFIN=0"))
        Assert.Equal(0, CInt(Escalar(cn, "SELECT COUNT(*) FROM Clasificacion")))
    End Sub

    <Fact>
    Public Sub LogDelDiaYVolcadosDeDebug()
        LigaDeCuatro(109, 1)
        Assert.Equal(0, Generar("COM=109&FAS=0&JORINI=0&JORFIN=0&XML=0&CLFFIN=0&DEBUG=1"))
        ' On a Unix file system "c:/..." is a relative path, so the log is looked for inside the
        ' current working folder.
        Assert.True(IO.File.Exists("c:/drasara/log/" & Now.ToString("yyyyMMdd") & "/PelteVex.log"))
        ' Either the named debug dump or any file in that folder is accepted.
        Assert.True(IO.File.Exists("c:/infofutbol/clf/ClasificacionTmp_Clf_CalculosGeneralesDS.txt") OrElse IO.Directory.GetFiles("c:/infofutbol/clf").Length > 0)
    End Sub

End Class
