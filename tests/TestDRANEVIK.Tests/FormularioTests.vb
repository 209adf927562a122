Imports System.Data.Odbc

''' <summary>
''' The test form started as a user starts it, on a display of its own (Xvfb), from a working
''' folder; a click on a button through xdotool.
''' </summary>
Public Class FormularioTests

    ''' <summary>
    ''' Shell execution is turned off so that output can be redirected and DISPLAY set. DISPLAY is
    ''' set only when a value is given.
    ''' </summary>
    Private Function Ejecutar(ByVal sPrograma As String, ByVal sArgumentos As String, ByVal sDisplay As String, Optional ByVal bRedirigir As Boolean = False) As Process
        Dim psi As New ProcessStartInfo(sPrograma, sArgumentos)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = bRedirigir
        If sDisplay <> "" Then psi.EnvironmentVariables("DISPLAY") = sDisplay
        Return Process.Start(psi)
    End Function

    <Fact>
    Public Sub Boton_TPAyTVs_GeneraLosFicherosDeLaBaseDeDatos()
        Dim sDir As String = CarpetaTrabajo("formulario")
        Using cn As New OdbcConnection("DSN=optaesp_allsports;")
            cn.Open()
            ' A leftover row from an earlier run is removed before the insert so the key does not
            ' clash.
            EjecutarSql(cn, "DELETE FROM Televisiones WHERE idTV = 9091")
            EjecutarSql(cn, "INSERT INTO Televisiones (idTV, nbTV, abrTV, idClase) VALUES (9091, 'Canal Prueba Formulario', 'CPF', 1)")
            ' -displayfd 1 makes Xvfb write the display number it picked to standard output, so
            ' output is redirected.
            Using xvfb As Process = Ejecutar("Xvfb", "-displayfd 1 -screen 0 1024x768x24", "", True)
                ' Reads the first line Xvfb writes and prefixes ":" to build the DISPLAY value.
                Dim sDisplay As String = ":" & xvfb.StandardOutput.ReadLine().Trim()
                Using p As Process = Ejecutar("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestDRANEVIK.exe") & """", sDisplay)
                    Try
                        ' Button3, "TPA y TV's": a window of its own, found by its text.
                        Ejecutar("xdotool", "search --sync --name ""^TPA y TV"" mousemove --window %1 15 15 click 1", sDisplay).WaitForExit(60000)
                        Dim sTtv As String = IO.Path.Combine(sDir, "c:", "Infofutbol", "Flash", "09999", "TTV_09999.Xml")
                        ' The OnLine copy is waited for as the sign that generation has finished.
                        ' After that, the Flash files are checked.
                        Esperar(Function() IO.File.Exists(IO.Path.Combine(sDir, "c:", "Infofutbol", "OnLine", "TTV_09999.Xml")), 60)
                        Assert.True(IO.File.Exists(IO.Path.Combine(sDir, "c:", "Infofutbol", "Flash", "09999", "TPA_09999.Xml")))
                        Assert.Contains("Canal Prueba Formulario", IO.File.ReadAllText(sTtv))
                    Finally
                        ' Both processes are killed and the test row removed even when an
                        ' assertion fails, leaving the shared database as it was found.
                        p.Kill()
                        xvfb.Kill()
                        EjecutarSql(cn, "DELETE FROM Televisiones WHERE idTV = 9091")
                    End Try
                End Using
            End Using
        End Using
    End Sub

End Class
