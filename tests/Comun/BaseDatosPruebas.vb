Imports System.Data.Odbc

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
