Module Mdl_Globales
    Public Maquina As String
    Public Unidad_Servidor As String
    Public bdODBC As ODBCconnection
    Public bdODBC_A As ODBCconnection
    Public odbcMySQL As Odbc.OdbcConnection

    'Tipos de trabajo
    ' - En local(los datos se encuentra en el propio PC) 
    ' - En Server(los datos residen en un PC servidos por lo que tengo que explorab redes(windows)  
    Public iModoTrabajo As Short
    ''' <summary>
    ''' Any other value of iModoTrabajo makes the Select Case blocks generate nothing.
    ''' </summary>
    Public Const MODO_TRABAJO_EN_LOCAL As Short = 1
    Public Const MODO_TRABAJO_EN_SERVIDOR As Short = 2
    Public iTipo_BBDD As Integer
    Public Const BBDD_ACCESS_2003 As Integer = 1
    Public Const BBDD_ACCESS_97 As Integer = 2
    Public Const BBDD_SQLSERVER As Integer = 3
    Public Const BBDD_MYSQL As Integer = 4
    Public Const BBDD_ACCESS_2007 As Integer = 5

    ''' <summary>
    ''' Directories carry no drive letter. Callers pass the drive separately, as the Generar_Xml
    ''' calls do.
    ''' </summary>
    Public Const DIR_CONFIG = "\Drasara\Config\"
    Public Const DIR_ONLINE = "\Drasara\OnLine\"
    Public Const DIR_FLASH = "\Drasara\Flash\"
    Public Const DIR_DRASARA = "\Drasara\BasesDatos\"
    Public Const FICHERO_CONFIG = "CFG_MYSQL_CONNECTION.Xml"

    ''' <summary>
    ''' Returns an empty string if the machine name cannot be read.
    ''' </summary>
    Public Function Leer_Nombre_Maquina() As String
        Try
            Leer_Nombre_Maquina = My.Computer.Name
        Catch ex As Exception
            Leer_Nombre_Maquina = ""
        End Try
    End Function

End Module
