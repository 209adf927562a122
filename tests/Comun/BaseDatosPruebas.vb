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
