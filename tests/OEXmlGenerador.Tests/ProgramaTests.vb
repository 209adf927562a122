Imports System.Data.Odbc

''' <summary>
''' The request generator started as a user starts it (under xvfb-run, from a working folder with the
''' sample configuration), on the database of the data source.
''' </summary>
Public Class ProgramaTests

    <Fact>
    Public Sub Programa_ArrancaLatidoYTerminaConLaOrdenDeParada()
        Dim sDir As String = CarpetaTrabajo("gex_programa")
        PonerConfiguracion()
        Dim sMaquina As String = My.Computer.Name
        Using cn As New OdbcConnection("DSN=rallalin_allsports;")
            cn.Open()
            EjecutarSql(cn, "DELETE FROM Seguridad WHERE FinCopia LIKE '%GEX-" & sMaquina & "'")
            EjecutarSql(cn, "INSERT INTO Seguridad (FinCopia, InicioCopia) VALUES ('PARADO-GEX-" & sMaquina & "', 'x')")
            Dim psi As New ProcessStartInfo("xvfb-run", "-a mono """ & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OEXmlGenerador.exe") & """ ""MODOTRABAJO=1&DIR_ONLINE=LOCAL&TIEMPO_BUCLE=1""")
            psi.UseShellExecute = False
            psi.WorkingDirectory = sDir
            Using p As Process = Process.Start(psi)
                ' The PARADO row left by the last stop is removed at start; then the heartbeat.
                Dim dtLimite As Date = Now.AddSeconds(60)
                Do Until CInt(Escalar(cn, "SELECT COUNT(*) FROM Seguridad WHERE FinCopia = 'GEX-" & UCase(sMaquina) & "'")) = 1 OrElse Now > dtLimite
                    Threading.Thread.Sleep(500)
                Loop
                Assert.Equal(0, CInt(Escalar(cn, "SELECT COUNT(*) FROM Seguridad WHERE FinCopia LIKE 'PARADO-GEX-%'")))
                EjecutarSql(cn, "INSERT INTO Seguridad (FinCopia, InicioCopia) VALUES ('PARAR-GEX-" & sMaquina & "', 'x')")
                Assert.True(p.WaitForExit(60000), "el generador no ha parado")
            End Using
            Assert.Equal(1, CInt(Escalar(cn, "SELECT COUNT(*) FROM Seguridad WHERE FinCopia LIKE 'PARADO-GEX-%'")))
            EjecutarSql(cn, "DELETE FROM Seguridad WHERE FinCopia LIKE '%GEX-" & sMaquina & "'")
        End Using
        Dim sLog As String = IO.File.ReadAllText(OE_Dll_Clasificaciones.RutaLocal("c:\infofutbol\log\" & Now.ToString("yyyyMMdd") & "\OE_Xml_Generador_32.log"))
        Assert.Contains("Orden de parar ejecutada", sLog)
    End Sub

End Class
