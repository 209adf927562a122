Imports System.Data.Odbc
Imports OE_Dll_Clasificaciones

''' <summary>
''' XML generator jobs through DRANEVIK/ALVIREN.Generar_Xml on rows the tests insert.
''' </summary>
Public Class GeneradorTests

    Private cn As OdbcConnection

    Public Sub New()
        CarpetaTrabajo("generador")
        cn = CrearBaseDatos("t_generador")
        EjecutarSql(cn, "INSERT INTO Paises (Pais, nbPais, PaisINT, nbPaisINT, AlfaISO3) VALUES ('ESP','España','ESP','Spain','ESP')")
    End Sub

    Private Function GenerarDranevik(ByVal sTipo As String, ByVal sParam As String, Optional ByRef sMensaje As String = "", Optional ByVal sDirOnLine As String = "\Drasara\OnLine\") As Integer
        Return New Global.DRANEVIK.DRANEVIK().Generar_Xml(cn, sTipo, "c:", "c:", "\Drasara\Flash\", "c:", sDirOnLine, sParam, sMensaje)
    End Function

    Private Function Leer(ByVal sRuta As String) As Xml.XmlDocument
        Dim doc As New Xml.XmlDocument
        doc.Load(IO.Path.GetFullPath(sRuta))
        Return doc
    End Function

    Private Sub Liga(ByVal idCompe As Integer)
        EjecutarSql(cn, "INSERT INTO Competiciones (idCompe, idCompeUnico, nbCompe, nbCompeOficial, Temporada, idDeporte, idTipoCompe, NJornadas) VALUES (" & idCompe & ", 77, 'Liga', 'Liga Oficial', 2026, 1, 1, 2)")
        EjecutarSql(cn, "INSERT INTO CompeticionesFases (idCompe, CodFase, TFases, NJornadas, DesFase) VALUES (" & idCompe & ", 1, 3, 2, 'Liga regular')")
        EjecutarSql(cn, "INSERT INTO Equipos (idEquipo, nbEquipo, abrEquipo, idEstadio) VALUES (1,'Alfa','ALF',1),(2,'Beta','BET',1)")
        EjecutarSql(cn, "INSERT INTO Estadios (idEstadio, nbEstadio) VALUES (1,'Estadio Uno')")
        EjecutarSql(cn, "INSERT INTO Calendario (idCompe, idCal, CodFase, Jornada, idLoc, idVis, nbLoc, nbVis, PaisLoc, PaisVis, Fecha, Hora, FechaUTC, idEstado, ResLoc, ResVis, idEstadio) VALUES " &
                    "(" & idCompe & ",1,1,1,1,2,'Alfa','Beta','ESP','ESP','20261201','2000','2026-12-01T19:00:00',7,2,1,1)," &
                    "(" & idCompe & ",2,1,2,2,1,'Beta','Alfa','ESP','ESP','" & Now.ToString("yyyyMMdd") & "','2000','" & Now.ToString("yyyy-MM-dd") & "T19:00:00',0,0,0,1)")
    End Sub

    <Fact>
    Public Sub Errores_SinComYTipoDesconocido()
        Dim sMensaje As String = ""
        Assert.Equal(-2000, GenerarDranevik("CAL", "FAS=0", sMensaje))
        Assert.Contains("COM", sMensaje)
        Liga(100)
        Assert.Equal(-2001, GenerarDranevik("XYZ", "COM=100", sMensaje))
    End Sub

    <Fact>
    Public Sub TTV_ListaDeTelevisionesYCopiaLocal()
        EjecutarSql(cn, "INSERT INTO Televisiones (idTV, nbTV, abrTV, idClase) VALUES (5, 'Canal Cinco', 'C5', 1)")
        Dim sMensaje As String = ""
        Assert.Equal(0, GenerarDranevik("TTV", "COM=9999", sMensaje))
        Dim doc As Xml.XmlDocument = Leer(RutaLocal("c:\Drasara\Flash\09999\TTV_09999.Xml"))
        Assert.Contains("Canal Cinco", doc.OuterXml)
        Assert.True(IO.File.Exists(RutaLocal("c:\Drasara\OnLine\TTV_09999.Xml")))
    End Sub

    <Fact>
    Public Sub Remoto_QuedaEnEnviosFicherosYEnviosResultados()
        EjecutarSql(cn, "INSERT INTO Televisiones (idTV, nbTV, abrTV, idClase) VALUES (5, 'Canal Cinco', 'C5', 1)")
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
        Dim iRes As Integer = GenerarDranevik("CAL", "COM=100", sMensaje)
        Assert.True(iRes = 0, sMensaje)
        Dim sFicheros() As String = IO.Directory.GetFiles(RutaLocal("c:\Drasara\Flash\00100"))
        Assert.Contains(sFicheros, Function(f) IO.Path.GetFileName(f).StartsWith("CNC_00100"))
        Assert.Contains(sFicheros, Function(f) IO.Path.GetFileName(f).StartsWith("CNF_00100"))
        Dim doc As Xml.XmlDocument = Leer(sFicheros.First(Function(f) IO.Path.GetFileName(f).StartsWith("CNC_00100")))
        Assert.Contains("Alfa", doc.OuterXml)
        Assert.Equal(1, CInt(Escalar(cn, "SELECT Enviado FROM Calendario WHERE idCompe = 100 AND idCal = 1")))
    End Sub

End Class
