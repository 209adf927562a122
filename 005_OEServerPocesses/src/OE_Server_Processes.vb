' Runs as a Windows service that, on start, opens the database, reads its configuration, records
' the program version and starts the managed processes, then reports itself running. A one-minute
' timer keeps the service alive. If startup did not finish, each tick retries it. Each tick also
' checks whether the log changed and prunes old log files. Every eleventh tick it opens the
' database to record activity, read pending orders and check log sending. Every database step runs
' only between a successful AbrirBBDD("W", bX64) and CerrarBBDD. The bProcesoInicioHecho and
' ContadorActividad flags, shared between OnStart and the timer, decide which steps run.
Imports System.Timers
Imports System.Security
Imports System.AppDomain
Imports System.Runtime.InteropServices.Marshal
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Data.Common


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class OE_Server_Processes
    Inherits System.ServiceProcess.ServiceBase

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New OE_Server_Processes}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'OE_Server_Processes
        '
        Me.ServiceName = "Service1"

    End Sub

    Dim bBaseAbierta As Boolean
    Private miNb As String 'nombre computer

    Dim Log As System.Diagnostics.EventLog
    Dim tmrTime As Timer

    Structure SERVICE_STATUS
        '/// The type of service
        Public serviceType As Long
        '/// The current state of the service.
        Public currentState As Long
        '// Specifies the commands that the service accepts.
        Public controlsAccepted As Long
        '/// Specifies a Win32 error code that the service uses to report an
        '/// error that occurs when it is either starting or stopping.
        Public win32ExitCode As Long
        '/// Use service-specific error codes.
        Public serviceSpecificExitCode As Long
        Public checkPoint As Long
        Public waitHint As Long
    End Structure

    Public strServiceStatus As SERVICE_STATUS
    Public Declare Function SetServiceStatusWin32 Lib "advapi32.dll" Alias "SetServiceStatus" (ByVal hServiceStatus As IntPtr, ByRef lpServiceStatus As SERVICE_STATUS) As Integer

    ' Outside Windows (mono-service) the host keeps the service status itself.
    Public Function SetServiceStatus(ByVal hServiceStatus As IntPtr, ByRef lpServiceStatus As SERVICE_STATUS) As Integer
        ' A nonzero result means success, so callers see every status change succeed when not on
        ' Windows.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return 1
        Return SetServiceStatusWin32(hServiceStatus, lpServiceStatus)
    End Function

    Protected Overrides Sub OnStart(ByVal args() As String)

        ' Computed once here and passed to every later AbrirBBDD call, in OnStart and in the
        ' timer.
        bX64 = Environment.Is64BitProcess

        ' Stays False until configuration is read and processes are started, which makes the timer
        ' retry startup.
        bProcesoInicioHecho = False

        ' For example, a machine named SRV01 gives "PRS-SRV01", the name passed to
        ' ActualizarActividad on activity ticks.
        miNb = "PRS-" & My.Computer.Name

        strServiceStatus.currentState = ServiceState.SERVICE_START_PENDING
        strServiceStatus.waitHint = 0

        Dim ret As Integer

        ret = SetServiceStatus(ServiceHandle, strServiceStatus)

        FicheroLog = ""

        iModoTrabajo = eModo.INICIO_SERVICIO
        ' The log file name is resolved while the mode is still INICIO_SERVICIO, before the mode
        ' is read from XML below.
        FicheroLog = GetnbFicheroLog()

        Log = New System.Diagnostics.EventLog
        ' Event-source failures are only written to the file log, so startup carries on without
        ' the event log.
        Try
            If Not System.Diagnostics.EventLog.SourceExists("OE_Server_Processes") Then
                System.Diagnostics.EventLog.CreateEventSource("OE_Server_Processes", "Application")
            End If
        Catch ex As Exception
            WriteLog("OnStart, CreateEventSource, ERR: " & ex.ToString())
        End Try

        Try
            Log.Source = "OE_Server_Processes"
        Catch ex As Exception
            WriteLog("OnStart, Log.Source , ERR: " & ex.ToString())
        End Try

        ' Log.Log names the log the source is registered under; any other value is only reported,
        ' not changed.
        If Not Log.Log = "Application" Then WriteLog("El source está siendo usado por otra aplicación." & Trim(Log.Log))

        Try
            Log.WriteEntry("OnStart", EventLogEntryType.Information)
        Catch ex As Exception
            WriteLog("OnStart,  Log.WriteEntry , ERR: " & ex.ToString())
        End Try
        ' This replaces the INICIO_SERVICIO mode set above for everything that follows.
        iModoTrabajo = Leer_ModoTrabajo_XML()

        WriteLog("A leer configuracion")
        ' If the database cannot be opened, nothing here runs and the timer retries the same
        ' sequence each minute.
        If AbrirBBDD("W", bX64) Then
            If LeerConfiguracionBaseDeDatos2() Then
                WriteLog("Leida configuracion")
                GrabarVersionProgrma(odbcMySQL)
                ActualizarConfiguracion()
                Leer_Configuracion_EnvioLogs()
                ActualizarArchivosFromWebServer()
                ArrancarProcesos()
                bProcesoInicioHecho = True
            Else
                WriteLog("Configuracion no leida")
                bProcesoInicioHecho = False
                ' The timer below is still created, so configuration reading is retried every
                ' minute after this report.
                strServiceStatus.currentState = ServiceState.SERVICE_STOPPED
                strServiceStatus.waitHint = 0
                ret = SetServiceStatus(ServiceHandle, strServiceStatus)
            End If
            ' Runs only when AbrirBBDD succeeded, so the connection is closed whether or not
            ' configuration was read.
            CerrarBBDD()
        End If

        WriteLog("Se crea el Timer")

        tmrTime = New Timer()
        ' 60000 ms is one tick per minute; ElapsedTimer measures its activity interval in these
        ' ticks.
        tmrTime.Interval = 60000 '1 minuto

        AddHandler tmrTime.Elapsed, AddressOf ElapsedTimer
        tmrTime.Start()

        strServiceStatus.currentState = ServiceState.SERVICE_RUNNING
        strServiceStatus.waitHint = 0

        ret = SetServiceStatus(ServiceHandle, strServiceStatus)

        WriteLog("Fin de OnStart")

    End Sub

    ''' <summary>
    ''' Reports stop-pending first, then kills the started processes, then stops the timer.
    ''' </summary>
    Protected Overrides Sub OnStop()
        strServiceStatus.currentState = ServiceState.SERVICE_STOP_PENDING
        strServiceStatus.waitHint = 0

        Dim ret As Integer

        ret = SetServiceStatus(ServiceHandle, strServiceStatus)
        Log.WriteEntry("OnStop, Killing processes", EventLogEntryType.Information)
        MatarProcesos()
        tmrTime.Stop()
        tmrTime.Dispose()
        strServiceStatus.currentState = ServiceState.SERVICE_STOPPED
        strServiceStatus.waitHint = 0

        ret = SetServiceStatus(ServiceHandle, strServiceStatus)

    End Sub

    Public Sub ElapsedTimer(ByVal sender As Object, ByVal args As ElapsedEventArgs)
        Try
            tmrTime.Enabled = False

            Try
                strServiceStatus.currentState = ServiceState.SERVICE_RUNNING
                strServiceStatus.waitHint = 0

                Dim ret As Integer

                ret = SetServiceStatus(ServiceHandle, strServiceStatus)
            Catch ex As Exception
                WriteLog("ElapsedTimer, ERR: " & ex.ToString())
            End Try

            ' Repeats the OnStart sequence until it succeeds once, then skips it for good.
            If bProcesoInicioHecho = False Then
                If AbrirBBDD("W", bX64) Then
                    If LeerConfiguracionBaseDeDatos2() Then
                        GrabarVersionProgrma(odbcMySQL)
                        ActualizarConfiguracion()
                        ActualizarArchivosFromWebServer()
                        Leer_Configuracion_EnvioLogs()
                        ArrancarProcesos()
                        bProcesoInicioHecho = True
                    End If
                    CerrarBBDD()
                End If
            End If

            Dim bcambiodelog As Boolean
            bcambiodelog = ComprobarSiCambioDeLog()
            If bcambiodelog Then
                ' Runs only on ticks where a log change was detected; the 20 is passed through
                ' unchanged.
                BorrarRecorriendoDirectorios("c:\drasara\log", 20)
            End If

            ContadorActividad += 1
            ' Starting from 0, the counter reaches 11 on the eleventh tick, so this block runs
            ' about every eleven minutes.
            If ContadorActividad > 10 Then
                If AbrirBBDD("W", bX64) Then
                    ' The counter is reset only after the database opens, so a failed open is
                    ' retried on the next one-minute tick.
                    ContadorActividad = 0
                    ActualizarActividad(miNb)
                    LeerOrdenesBasedatos()
                    ComprobarSiEnvioLogs()
                    CerrarBBDD()
                End If
            End If

        Catch ex As Exception
            WriteLog("ElapsedTimer, ERR: " & ex.ToString())
        End Try
        ' Outside the Try so the timer always restarts, even when a step above threw.
        tmrTime.Enabled = True
    End Sub

End Class
