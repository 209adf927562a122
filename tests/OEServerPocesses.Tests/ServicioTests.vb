Imports System.Data.Odbc
Imports OE_Dll_Clasificaciones
Imports OE_Server_Pocesses

''' <summary>
''' The process starter's routines on the test's rows, and the service under mono-service.
''' </summary>
Public Class ServicioTests

    ' A worker program for the tests: the system's own sleep, with a marker argument.
    Private Function PonerPrograma(ByVal sCarpeta As String) As String
        ' Copies the system's sleep binary as 'dormir'. Started programs then stay alive for the
        ' seconds passed to them and can be found by name. Overwriting lets a rerun reuse the
        ' folder.
        IO.Directory.CreateDirectory(sCarpeta)
        IO.File.Copy("/bin/sleep", IO.Path.Combine(sCarpeta, "dormir"), True)
        Return sCarpeta
    End Function

    ''' <summary>
    ''' Counts only 'dormir' processes whose command line contains the marker, so each test sees
    ''' only the processes it started.
    ''' </summary>
    Private Function Procesos(ByVal sMarca As String) As Integer
        Return Process.GetProcesses().Count(Function(p)
                                                Try
                                                    ' /proc/<id>/cmdline holds the arguments separated
                                                    ' by NUL bytes, and Contains still finds a marker
                                                    ' inside one argument.
                                                    Return p.ProcessName = "dormir" AndAlso IO.File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains(sMarca)
                                                Catch
                                                    ' A process that ends between listing and reading,
                                                    ' or whose file cannot be read, counts as not
                                                    ' matching.
                                                    Return False
                                                End Try
                                            End Function)
    End Function

    <Fact>
    Public Sub Rutinas_DescargaDelModo1YOrdenDeArranque()
        CarpetaTrabajo("servicio")
        PonerConfiguracion()
        Dim cn As OdbcConnection = CrearBaseDatos("t_servicio")
        Mdl_Globales.odbcMySQL = cn
        Mdl_Globales.FicheroLog = Mdl_Funciones.GetnbFicheroLog()
        ' The body served for the program at URL_DESCARGA plus its name.
        PonerFeed("programas/dormir", "descargado")
        ' '\\' inside a MySQL string literal stores a single backslash, so the destination folder
        ' is read as c:\Drasara\Programas\.
        EjecutarSql(cn, "INSERT INTO ServidorMySql (`host`,`user`,`password`,`option`,`port`) VALUES " &
                    "('GENERIC','MODO_TRABAJO','OE_SERVER_PROCESSES_PARAM','1',NULL),('GENERIC','URL_DESCARGA','OE_SERVER_PROCESSES_PARAM','http://127.0.0.1:8099/programas/',NULL)," &
                    "('GENERIC','DIR_PGM_DESTINO','OE_SERVER_PROCESSES_PARAM','c:\\Drasara\\Programas\\',NULL),('GENERIC','PROCESO','OE_SERVER_PROCESSES_PARAM','dormir','61.5')")
        Assert.True(Mdl_Funciones.LeerConfiguracionBaseDeDatos2())
        ' Mode 1 downloads each program from the configured URL.
        Mdl_Funciones.ActualizarArchivosFromWebServer()
        ' The file holds exactly the served body, so the download came from the configured URL.
        Assert.Equal("descargado", IO.File.ReadAllText(RutaLocal("c:\Drasara\Programas\dormir")))
        ' Replaces the downloaded text with the real binary so the start order runs something.
        PonerPrograma(RutaLocal("c:\Drasara\Programas"))
        ' A start order for this machine is carried out and removed.
        EjecutarSql(cn, "INSERT INTO ServidorMySql (`host`,`user`,`password`,`database`,`option`,`port`) VALUES ('" & My.Computer.Name & "','ARRANCAR_PROGRAMA','PROCESS_STARTER_ORDER_START','dormir','dormir','62.5')")
        Mdl_Funciones.LeerOrdenesBasedatos()
        ' Gives the started process time to appear before counting.
        Threading.Thread.Sleep(500)
        Assert.Equal(1, Procesos("62.5"))
        Assert.Equal(0, CInt(Escalar(cn, "SELECT COUNT(*) FROM ServidorMySql WHERE `password` = 'PROCESS_STARTER_ORDER_START'")))
        ' Ends the started processes so they do not outlive the test.
        Mdl_Funciones.MatarProcesos()
    End Sub

    <Fact>
    Public Sub EnvioDeLogs_ComprimeYSubeElDiaPedido()
        CarpetaTrabajo("servicio_logs")
        PonerConfiguracion()
        Dim cn As OdbcConnection = CrearBaseDatos("t_servicio")
        Mdl_Globales.odbcMySQL = cn
        Mdl_Globales.FicheroLog = Mdl_Funciones.GetnbFicheroLog()
        ' Writes a line so the day's log file exists before it is sent.
        Mdl_Funciones.WriteLog("linea de prueba")
        Mdl_EnviarLogs.Leer_Configuracion_EnvioLogs()
        Dim sSubido As String = IO.Path.Combine(RaizProyecto, "run", "ftp", "logs", "OE_Server_Processes.log.gz")
        ' Removes an earlier upload so the assert only sees this run's file.
        If IO.File.Exists(sSubido) Then IO.File.Delete(sSubido)
        ' The request names this machine in upper case and today's date.
        EjecutarSql(cn, "INSERT INTO Seguridad (FinCopia, InicioCopia) VALUES ('LOG##" & UCase(My.Computer.Name) & "', '" & Now.ToString("yyyy-MM-dd") & "T10:00:00')")
        Mdl_EnviarLogs.ComprobarSiEnvioLogs()
        Assert.True(IO.File.Exists(sSubido))
        ' The request row is removed once handled.
        Assert.Equal(0, CInt(Escalar(cn, "SELECT COUNT(*) FROM Seguridad WHERE FinCopia LIKE 'LOG##%'")))
    End Sub

    <Fact>
    Public Sub Servicio_MonoServiceArrancaLosProgramasYAlPararLosTermina()
        Dim sDir As String = CarpetaTrabajo("servicio_mono")
        PonerConfiguracion()
        PonerPrograma(IO.Path.Combine(sDir, "origen"))
        ' This test uses the shared DSN, not a per-test database, because the service opens its
        ' own connection.
        Using cn As New OdbcConnection("DSN=rallalin_allsports;")
            cn.Open()
            EjecutarSql(cn, "DELETE FROM ServidorMySql WHERE `password` = 'OE_SERVER_PROCESSES_PARAM'")
            ' Rows for this machine's name, mode 2, which copies from DIR_PGM_ORIGEN instead of
            ' downloading.
            EjecutarSql(cn, "INSERT INTO ServidorMySql (`host`,`user`,`password`,`option`,`port`) VALUES " &
                        "('" & My.Computer.Name & "','MODO_TRABAJO','OE_SERVER_PROCESSES_PARAM','2',NULL),('" & My.Computer.Name & "','DIR_PGM_ORIGEN','OE_SERVER_PROCESSES_PARAM','" & sDir & "/origen/',NULL)," &
                        "('" & My.Computer.Name & "','DIR_PGM_DESTINO','OE_SERVER_PROCESSES_PARAM','c:\\Drasara\\Programas\\',NULL),('" & My.Computer.Name & "','PROCESO','OE_SERVER_PROCESSES_PARAM','dormir','63.5')")
            Dim sBloqueo As String = IO.Path.Combine(sDir, "servicio.lock")
            ' --no-daemon keeps the service in this process, so p can be waited on. -l names the
            ' file the pid is read from to stop it.
            Dim psi As New ProcessStartInfo("mono-service", "--no-daemon -l:" & sBloqueo & " """ & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OEServerPocesses.exe") & """")
            psi.UseShellExecute = False
            psi.WorkingDirectory = sDir
            Using p As Process = Process.Start(psi)
                Try
                    Esperar(Function() Procesos("63.5") = 1, 60)
                    Assert.Equal(1, Procesos("63.5"))
                    Assert.Equal(1, CInt(Escalar(cn, "SELECT COUNT(*) FROM Seguridad WHERE FinCopia = 'PRS-VERSION-" & UCase(My.Computer.Name) & "'")))
                    ' kill with no signal sends SIGTERM to the pid in the lock file, which is the
                    ' stop path under test.
                    Process.Start("kill", IO.File.ReadAllText(sBloqueo).Trim()).WaitForExit()
                    Assert.True(p.WaitForExit(30000), "el servicio no ha parado")
                    ' No worker process is left after the stop.
                    Assert.Equal(0, Procesos("63.5"))
                Finally
                    ' Runs even when an assert fails, so neither the service nor its rows outlive
                    ' the test.
                    If Not p.HasExited Then p.Kill()
                    EjecutarSql(cn, "DELETE FROM ServidorMySql WHERE `password` = 'OE_SERVER_PROCESSES_PARAM'")
                End Try
            End Using
        End Using
    End Sub

End Class
