Imports System.Data.Odbc
Imports OE_Dll_Clasificaciones

Public Class ComunTests

    <Fact>
    Public Sub OpenDatabase_LosDosOrigenesLleganALasMismasFilasYUpdateCuentaLasCasadas()
        ' The two data sources are opened in modes "W" and "R". The test shows that a row written
        ' through one is read through the other.
        Dim cnA As OdbcConnection = New OdbcConnection().OpenDatabase("", "", "optaesp_allsports", 4, "W", True)
        Dim cnB As OdbcConnection = New OdbcConnection().OpenDatabase("", "", "rallalin_allsports", 4, "R")
        Try
            Assert.Equal(ConnectionState.Open, cnA.State)
            ' A GUID key keeps runs from colliding on the shared Seguridad table.
            Dim sClave As String = "PRUEBA-" & Guid.NewGuid().ToString("N")
            EjecutarSql(cnA, "INSERT INTO Seguridad (FinCopia, InicioCopia) VALUES ('" & sClave & "', 'x')")
            Assert.Equal(1, CInt(Escalar(cnB, "SELECT COUNT(*) FROM Seguridad WHERE FinCopia = '" & sClave & "'")))
            Using cmd As New OdbcCommand("UPDATE Seguridad SET InicioCopia = 'x' WHERE FinCopia = '" & sClave & "'", cnB)
                ' The value does not change, yet 1 row is reported, so the count is of matched
                ' rows, not changed ones.
                Assert.Equal(1, cmd.ExecuteNonQuery())
            End Using
            ' Cleanup runs only when the asserts pass; the Finally only closes the connections.
            EjecutarSql(cnA, "DELETE FROM Seguridad WHERE FinCopia = '" & sClave & "'")
        Finally
            cnA.Close()
            cnB.Close()
        End Try
    End Sub

    <Fact>
    Public Sub Leer_ModoTrabajo_XML_LeeElFicheroDeEjemplo_YSinFicheroEsLocal()
        Dim sDir As String = CarpetaTrabajo("modotrabajo")
        ' With no configuration file in the working folder the result is 1.
        Assert.Equal(1S, Leer_ModoTrabajo_XML())
        IO.Directory.CreateDirectory(IO.Path.Combine(sDir, "c:", "Drasara", "Config"))
        ' The project's sample configuration, copied to c:/Drasara/Config under the working
        ' folder, makes the result 2.
        IO.File.Copy(IO.Path.Combine(RaizProyecto, "config", "CFG_MYSQL_CONNECTION.Xml"), IO.Path.Combine(sDir, "c:", "Drasara", "Config", "CFG_MYSQL_CONNECTION.Xml"))
        Assert.Equal(2S, Leer_ModoTrabajo_XML())
    End Sub

    <Fact>
    Public Sub GenerateSHA256String_VectorConocido()
        ' The expected value is the known SHA-256 digest of "abc" in lowercase hex.
        Assert.Equal("ba7816bf8f01cfea414140de5dae2223b00361a396177a9cb410ff61f20015ad", SHA.GenerateSHA256String("abc"))
    End Sub

End Class
