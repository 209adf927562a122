Imports System.Data.Odbc
Imports Xunit

' The tests share the programs' module state and the working folder: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helper of the tests: a database of their own, created from db/schema.sql, reached through the
''' project's data sources with the database name overridden.
''' </summary>
Public Module BaseDatosPruebas

    Public ReadOnly RaizProyecto As String = BuscarRaiz()

    Private Function BuscarRaiz() As String
        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until IO.File.Exists(IO.Path.Combine(sDir, "db", "schema.sql"))
            sDir = IO.Path.GetDirectoryName(sDir.TrimEnd("/"c, "\"c))
        Loop
        Return sDir
    End Function

    Public Sub EjecutarSql(ByVal cn As OdbcConnection, ByVal sSql As String)
        Using cmd As New OdbcCommand(sSql, cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Escalar(ByVal cn As OdbcConnection, ByVal sSql As String) As Object
        Using cmd As New OdbcCommand(sSql, cn)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Function Fila(ByVal cn As OdbcConnection, ByVal sSql As String) As DataRow
        Dim dt As New DataTable
        Using da As New OdbcDataAdapter(sSql, cn)
            da.Fill(dt)
        End Using
        Return dt.Rows(0)
    End Function

    ''' <summary>
    ''' Creates database sNombre from db/schema.sql and returns a connection open on it.
    ''' </summary>
    Public Function CrearBaseDatos(ByVal sNombre As String, Optional ByVal sDsn As String = "optaesp_allsports") As OdbcConnection
        Using cn As New OdbcConnection("DSN=" & sDsn & ";")
            cn.Open()
            EjecutarSql(cn, "DROP DATABASE IF EXISTS " & sNombre)
            EjecutarSql(cn, "CREATE DATABASE " & sNombre & " DEFAULT CHARACTER SET utf8mb4")
        End Using
        Dim cnNueva As New OdbcConnection("DSN=" & sDsn & ";DATABASE=" & sNombre & ";")
        cnNueva.Open()
        For Each sSentencia As String In IO.File.ReadAllText(IO.Path.Combine(RaizProyecto, "db", "schema.sql")).Split(";"c)
            Dim sLimpia As String = String.Join(vbLf, sSentencia.Split(CChar(vbLf)).Where(Function(l) Not l.TrimStart().StartsWith("--")))
            If sLimpia.Trim() <> "" Then EjecutarSql(cnNueva, sLimpia)
        Next
        Return cnNueva
    End Function

    ''' <summary>
    ''' A new empty working folder for a test, made the current directory (the programs build
    ''' their paths from it).
    ''' </summary>
    Public Function CarpetaTrabajo(ByVal sNombre As String) As String
        Dim sDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "pruebas_" & sNombre)
        If IO.Directory.Exists(sDir) Then IO.Directory.Delete(sDir, True)
        IO.Directory.CreateDirectory(sDir)
        IO.Directory.SetCurrentDirectory(sDir)
        Return sDir
    End Function

End Module

''' <summary>
''' Files of the stand-in servers started by stubs/start.sh, and the sample configuration.
''' </summary>
Public Module ServidoresPruebas

    ''' <summary>
    ''' Puts a feed file where stubs/FeedServer serves it (see README).
    ''' </summary>
    Public Sub PonerFeed(ByVal sRuta As String, ByVal sContenido As String)
        Dim sFichero As String = IO.Path.Combine(RaizProyecto, "run", "stub", "feeds", sRuta)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sFichero))
        IO.File.WriteAllText(sFichero, sContenido)
    End Sub

    ''' <summary>
    ''' Copies config/CFG_MYSQL_CONNECTION.Xml to c:\Drasara\Config\ of the working folder.
    ''' </summary>
    Public Sub PonerConfiguracion()
        IO.Directory.CreateDirectory(IO.Path.Combine("c:", "Drasara", "Config"))
        IO.File.Copy(IO.Path.Combine(RaizProyecto, "config", "CFG_MYSQL_CONNECTION.Xml"), IO.Path.Combine("c:", "Drasara", "Config", "CFG_MYSQL_CONNECTION.Xml"), True)
    End Sub

End Module

Public Module FeedsPruebas

    ''' <summary>
    ''' Puts a feed file where stubs/FeedServer serves the request sUrl.
    ''' </summary>
    Public Sub PonerFeedUrl(ByVal sUrl As String, ByVal sContenido As String)
        Dim u As New Uri(sUrl)
        Dim sRuta As String = Uri.UnescapeDataString(u.AbsolutePath).TrimStart("/"c)
        If sRuta.EndsWith("/") Then sRuta &= "index"
        Dim sQuery As String = Uri.UnescapeDataString(u.Query.TrimStart("?"c))
        For Each c As Char In "/\:*?""<>|"
            sQuery = sQuery.Replace(c, "_"c)
        Next
        PonerFeed(If(sQuery = "", sRuta, sRuta & "@" & sQuery), sContenido)
    End Sub

End Module

Public Module ProgramasPruebas

    ''' <summary>
    ''' Waits up to iSegundos for fCondicion; returns its last value.
    ''' </summary>
    Public Function Esperar(ByVal fCondicion As Func(Of Boolean), ByVal iSegundos As Integer) As Boolean
        Dim dtLimite As Date = Now.AddSeconds(iSegundos)
        Do Until fCondicion() OrElse Now > dtLimite
            Threading.Thread.Sleep(500)
        Loop
        Return fCondicion()
    End Function

    ''' <summary>
    ''' Starts sPrograma as a user starts it (under xvfb-run, from the new working folder sCarpeta
    ''' with the sample configuration) on the database of sDsn, waits for its heartbeat
    ''' sFuncion-MAQUINA, which comes after the PARADO row of the last stop is removed, then ends
    ''' it with the PARAR order and checks the PARADO row it leaves.
    ''' </summary>
    Public Sub ArrancarYPararPrograma(ByVal sCarpeta As String, ByVal sDsn As String, ByVal sFuncion As String, ByVal sPrograma As String, ByVal sArgumentos As String)
        Dim sDir As String = CarpetaTrabajo(sCarpeta)
        PonerConfiguracion()
        Dim sMaquina As String = My.Computer.Name
        Using cn As New OdbcConnection("DSN=" & sDsn & ";")
            cn.Open()
            EjecutarSql(cn, "DELETE FROM Seguridad WHERE FinCopia LIKE '%" & sFuncion & "-" & sMaquina & "'")
            EjecutarSql(cn, "INSERT INTO Seguridad (FinCopia, InicioCopia) VALUES ('PARADO-" & sFuncion & "-" & sMaquina & "', 'x')")
            Dim psi As New ProcessStartInfo("xvfb-run", "-a mono """ & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sPrograma) & """ """ & sArgumentos & """")
            psi.UseShellExecute = False
            psi.WorkingDirectory = sDir
            Using p As Process = Process.Start(psi)
                Assert.True(Esperar(Function() CInt(Escalar(cn, "SELECT COUNT(*) FROM Seguridad WHERE FinCopia = '" & sFuncion & "-" & UCase(sMaquina) & "'")) = 1, 60), sPrograma & " no ha escrito su latido")
                Assert.Equal(0, CInt(Escalar(cn, "SELECT COUNT(*) FROM Seguridad WHERE FinCopia LIKE 'PARADO-" & sFuncion & "-%'")))
                EjecutarSql(cn, "INSERT INTO Seguridad (FinCopia, InicioCopia) VALUES ('PARAR-" & sFuncion & "-" & sMaquina & "', 'x')")
                Assert.True(p.WaitForExit(60000), sPrograma & " no ha parado")
            End Using
            Assert.Equal(1, CInt(Escalar(cn, "SELECT COUNT(*) FROM Seguridad WHERE FinCopia LIKE 'PARADO-" & sFuncion & "-%'")))
            EjecutarSql(cn, "DELETE FROM Seguridad WHERE FinCopia LIKE '%" & sFuncion & "-" & sMaquina & "'")
        End Using
    End Sub

End Module
