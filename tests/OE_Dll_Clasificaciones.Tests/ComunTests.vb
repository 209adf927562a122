Imports System.Data.Odbc
Imports OE_Dll_Clasificaciones

Public Class ComunTests

    <Fact>
    Public Sub OpenDatabase_LosDosOrigenesLleganALasMismasFilasYUpdateCuentaLasCasadas()
        Dim cnA As OdbcConnection = New OdbcConnection().OpenDatabase("", "", "optaesp_allsports", 4, "W", True)
        Dim cnB As OdbcConnection = New OdbcConnection().OpenDatabase("", "", "rallalin_allsports", 4, "R")
        Try
            Assert.Equal(ConnectionState.Open, cnA.State)
            Dim sClave As String = "PRUEBA-" & Guid.NewGuid().ToString("N")
            EjecutarSql(cnA, "INSERT INTO Seguridad (FinCopia, InicioCopia) VALUES ('" & sClave & "', 'x')")
            Assert.Equal(1, CInt(Escalar(cnB, "SELECT COUNT(*) FROM Seguridad WHERE FinCopia = '" & sClave & "'")))
            Using cmd As New OdbcCommand("UPDATE Seguridad SET InicioCopia = 'x' WHERE FinCopia = '" & sClave & "'", cnB)
                Assert.Equal(1, cmd.ExecuteNonQuery())
            End Using
            EjecutarSql(cnA, "DELETE FROM Seguridad WHERE FinCopia = '" & sClave & "'")
        Finally
            cnA.Close()
            cnB.Close()
        End Try
    End Sub

    <Fact>
    Public Sub OpenDatabase_OrigenQueNoExisteLanza()
        Assert.ThrowsAny(Of OdbcException)(Function() New OdbcConnection().OpenDatabase("", "", "no_existe", 4, "W"))
    End Sub

    <Fact>
    Public Sub Leer_ModoTrabajo_XML_LeeElFicheroDeEjemplo_YSinFicheroEsLocal()
        Dim sDir As String = CarpetaTrabajo("modotrabajo")
        Assert.Equal(1S, Leer_ModoTrabajo_XML())
        IO.Directory.CreateDirectory(IO.Path.Combine(sDir, "c:", "Drasara", "Config"))
        IO.File.Copy(IO.Path.Combine(RaizProyecto, "config", "CFG_MYSQL_CONNECTION.Xml"), IO.Path.Combine(sDir, "c:", "Drasara", "Config", "CFG_MYSQL_CONNECTION.Xml"))
        Assert.Equal(2S, Leer_ModoTrabajo_XML())
    End Sub

    <Fact>
    Public Sub GenerateSHA256String_VectorConocido()
        Assert.Equal("ba7816bf8f01cfea414140de5dae2223b00361a396177a9cb410ff61f20015ad", SHA.GenerateSHA256String("abc"))
    End Sub

    <Fact>
    Public Sub RutaLocal_SeparadoresMayusculasYPartesQueNoExisten()
        Dim sDir As String = CarpetaTrabajo("rutas")
        ' Separators and the drive as a folder of the working directory.
        Assert.Equal(sDir & "/c:/Drasara/Log/x.log", RutaLocal("c:\Drasara\Log\x.log"))
        Assert.Equal(sDir & "/Infofutbol/CMP/", RutaLocal("\Infofutbol\CMP\"))
        ' A part that exists under another letter case is taken as it exists.
        IO.Directory.CreateDirectory(IO.Path.Combine(sDir, "C:", "Drasara", "Elvitra", "Recibidos"))
        Assert.Equal(sDir & "/C:/Drasara/Elvitra/Recibidos/f1.xml", RutaLocal("c:\drasara\elvitra\RECIBIDOS\f1.xml"))
        ' Below a part that does not exist, the rest stays as written.
        Assert.Equal(sDir & "/C:/Drasara/Nueva/Sub/a.txt", RutaLocal("c:\DRASARA\Nueva\Sub\a.txt"))
        ' Absolute paths of this system are kept.
        Assert.Equal("/tmp", RutaLocal("/tmp"))
    End Sub

End Class
