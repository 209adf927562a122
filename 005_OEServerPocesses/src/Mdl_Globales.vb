Imports System.Data.Odbc

''' <summary>
''' Estado del servicio que arranca y vigila los programas.
''' </summary>
Module Mdl_Globales

    Public bX64 As Boolean
    Public bProcesoInicioHecho As Boolean
    Public FicheroLog As String = ""
    Public iModoTrabajo As Short
    Public ContadorActividad As Integer
    Public odbcMySQL As OdbcConnection
    Public Version As String = GetType(Mdl_Globales).Assembly.GetName().Version.ToString()

    Public Enum eModo
        INICIO_SERVICIO = 0
    End Enum

    ' Estados de un servicio para SetServiceStatus.
    Public Enum ServiceState
        SERVICE_STOPPED = 1
        SERVICE_START_PENDING = 2
        SERVICE_STOP_PENDING = 3
        SERVICE_RUNNING = 4
    End Enum

    Public Structure FTP_LOG
        Dim ftpAdd As String
        Dim ftpUser As String
        Dim ftpPassword As String
        Dim ftpDirectorioLog As String
    End Structure
    Public strFtpLog As FTP_LOG

    ' Parametros del programa lanzador (ServidorMySql, password OE_SERVER_PROCESSES_PARAM).
    Public Structure Server_Process_Param
        Public dir_config As String
        Public dir_pgm_origen As String
        Public url_descarga As String
        Public modo_trabajo As String '1 - descarga de url_descarga, 2 - copia de dir_pgm_origen
        Public dir_pgm_destino As String
    End Structure
    Public strParam As Server_Process_Param

    ' Programas que arranca el servicio (parametro PROCESO: programa y, en port, sus argumentos).
    Public Structure STR_PROCESO
        Dim Programa As String
        Dim Argumentos As String
    End Structure
    Public lstProgramas As New List(Of STR_PROCESO)
    Public lstProcesosArrancados As New List(Of Process)

End Module
