' Runs one worker thread per sending client that works through that client's row of the shared
' arrTransmisiones table and delivers each pending service file by HTTP POST, FTP or SFTP. Start
' creates the thread and DoWork loops every few seconds over all service slots. For each slot it
' picks, Transmitir copies the file into the client's own folder, sends it, updates the slot's
' state and retry count, and records the outcome. Each outcome becomes an SQL INSERT line appended
' to a per-minute results file, which ActualizarResultadosGuardadosEnFichero later replays over
' ODBC. The loop ends on Stopt or after about a minute with nothing to do, and both exits reset
' the client's shared entries.
Imports System.Data.Odbc
Imports System.IO
Imports System.Threading
Imports System.Text
Imports Renci.SshNet
''' <summary>
''' Each instance works for the one arrClientes index fixed at construction. All the shared state it
''' reads and writes lives in the global arrays arrClientes, arrTransmisiones and arrServicios,
''' indexed by that client index and by the service slot.
''' </summary>
Public Class ClassThread
    Private myName As String
    Private myidCliente As Integer
    ''' <summary>
    ''' Stop flag. DoWork reads it after each service slot and at the end of every round. Stopt sets
    ''' it from outside, and DoWork sets it itself on the idle exit.
    ''' </summary>
    Private bParar As Boolean
    ''' <summary>
    ''' Row index into arrClientes and arrTransmisiones, fixed by the constructor. Every
    ''' shared-array access made by this instance uses it.
    ''' </summary>
    Private indiceCliente As Short
    ''' <summary>
    ''' TipoProto value chosen at construction. It selects the branch taken in Transmitir and,
    ''' inside HttpMethodPost, how headers, protocol version and content type are set.
    ''' </summary>
    Private TipoProtocolo As Short
    Private nReintentos As Short
    Private workerThread As Thread
    ''' <summary>
    ''' Per-client daily log path. DoWork rebuilds it at the start of each round, so after midnight
    ''' the writes move to the new day's folder.
    ''' </summary>
    Private FicheroLog As String
    Private FicheroResultados As String
    Private DirectorioTrs As String
    Private DirectorioFicheros As String
    ''' <summary>
    ''' Trace level copied from the client record. WriteLogThread writes a message only when the
    ''' message's level is at most this value.
    ''' </summary>
    Private NivelTrace As Short
    ''' <summary>
    ''' Serves as two limits in seconds: the idle time before DoWork ends the thread, and the wait
    ''' after a failed send before the item is retried. With the 3-second round, both counters pass
    ''' the limit when they reach 63, that is, after 21 rounds.
    ''' </summary>
    Private Const TIEMPO_VIDA_SIN_TRABAJO As Integer = 60
    ''' <summary>
    ''' Idle seconds accumulated by DoWork. Any round that finds a PEND_DE_TRANSMITIR or ERROR slot
    ''' sets it back to 0.
    ''' </summary>
    Private TiempoSinTrabajo As Integer
    ''' <summary>
    ''' Slot currently being handled. CopiarFiheroADirTransmision reads this field instead of taking
    ''' a parameter, so the field must equal the index passed to Transmitir.
    ''' </summary>
    Private indiceElementoEnviar As Short

    Private HoraInicio As String
    Private HoraFin As String
    Private sResultado As String
    Private sFecha As String
    Private iResultado As Integer
    ''' <summary>
    ''' Cleared only in InicailizarRecursos, so the size-mismatch block in subirFichero builds its
    ''' message at most once per run of DoWork.
    ''' </summary>
    Private bEnviadoMensajeTamano0 As Boolean
    ''' <summary>
    ''' Pause between rounds, in milliseconds. DoWork turns it into whole seconds (3000 \ 1000 = 3)
    ''' for every time counter, so a value below 1000 would add 0 and no counter would ever advance.
    ''' </summary>
    Private TimeToSleep As Integer = 3000
    Private DirectorioBusqueda As String
    Private DirectorioTransmision As String
    'http
    Private urlTransmision As String
    Private Usuario As String
    Private Password As String
    'Ftp
    Private DirectorioLog As String
    Private FechaHoy As String
    ''' <summary>
    ''' Slot at which the next round starts. DoWork advances it by one each round, so a different
    ''' slot goes first every time.
    ''' </summary>
    Private indiceTransmitir As Short
    ''' <summary>
    ''' Extra request headers joined with '#'. HttpMethodPost applies them only in its Case Else
    ''' branch.
    ''' </summary>
    Private mi_header As String
    ''' <summary>
    ''' Body text built by EnviarAEvtetia or EnviarAPrisa. It keeps its last value between calls,
    ''' and the EVTETIA_FILE branch logs it without setting it.
    ''' </summary>
    Private szFileString As String
    ''' <summary>
    ''' Used only in the timeout messages of HttpMethodPost. No request in this class is given this
    ''' value as its Timeout.
    ''' </summary>
    Private TiempoEsperaRespuestaHTTP As Integer = 120000  '2 minutos
    ''' <summary>
    ''' Seconds since the last summary error mail, counted up only while below 1800 (30 minutes). It
    ''' starts at 1800, so the first summary can go out at once. The HTTP branches of Transmitir
    ''' require 1800, while the FTP, SFTP and idle-exit checks require only 15.
    ''' </summary>
    Private TiempoDesdeUltimoEnviCorreoError As Integer
    ''' <summary>
    ''' Comma-separated names of services that went past the retry limit and are not yet in a sent
    ''' summary, for example "A.xml,B.xml,". It is emptied whenever a summary is handed to
    ''' GuardarComoCorreo.
    ''' </summary>
    Private ServiciosEnError As String


    ''' <summary>
    ''' Resets the idle counter and the stop flag before launching, so an instance that has stopped
    ''' can be started again. The new thread runs DoWork and Start returns at once. A failure to
    ''' create or start the thread goes to the general log through WriteLog.
    ''' </summary>
    <MTAThread()>
    Public Sub Start()

        Try
            TiempoSinTrabajo = 0
            bParar = False
            ' Create the thread object, passing in the DoWork method
            ' via a ThreadStart delegate. This does not start the thread.
            workerThread = New Thread(AddressOf DoWork)
            ' Start the thread
            workerThread.Start()
        Catch ex As Exception
            WriteLog("Error inicializando Thread, Start,  Err: " & ex.ToString, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Only raises the flag. DoWork notices it after the slot it is handling or at the end of the
    ''' round, so a send in progress finishes first, and the thread may still sleep up to
    ''' TimeToSleep before exiting.
    ''' </summary>
    Public Sub Stopt()

        bParar = True

    End Sub


    ''' <summary>
    ''' Reads name, id and trace level from arrClientes(indiceCliente), so that entry must be filled
    ''' before construction. The paths use sFechaHoy as it stands at construction time; DoWork later
    ''' recomputes the log paths from the clock on every round.
    ''' </summary>
    Public Sub New(ByVal indiceCliente As Short, ByVal TipoProtocolo As Short)

        Try

            myName = arrClientes(indiceCliente).Cliente
            myidCliente = arrClientes(indiceCliente).idCliente
            Me.indiceCliente = indiceCliente
            Me.TipoProtocolo = TipoProtocolo
            Me.NivelTrace = arrClientes(indiceCliente).NivelTrace

            Me.FicheroLog = DiscoBase & "\Drasara\log\" & sFechaHoy & "\CLI_" & myName & ".log"
            ' Every space in the whole path becomes an underscore, including any in the base. For
            ' example, client name "Mi Cliente" gives CLI_Mi_Cliente.log.
            Me.FicheroLog = Replace(FicheroLog, " ", "_")
            Me.FicheroResultados = DiscoBase & "\Drasara\log\" & sFechaHoy & "\RES_CLI_" & myName & ".txt"
            Me.FicheroResultados = Replace(FicheroResultados, " ", "_")
            Me.DirectorioFicheros = DiscoBase & "\Drasara\Transmitir\"
            ' For example, idCliente 42 gives \Drasara\Transmitir\THR00000042\. Each client has
            ' its own directory, so threads never overwrite each other's copies.
            Me.DirectorioTransmision = DiscoBase & "\Drasara\Transmitir\THR" & String.Format("{0:00000000}", arrClientes(indiceCliente).idCliente) & "\"
        Catch ex As Exception
            WriteLog("Error inicializando Thread, New, idCliente: " & Trim(arrClientes(indiceCliente).idCliente) & ", indiceCliente: " & Trim(indiceCliente) & ", Err: " & ex.ToString, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Thread body: prepare resources, log the connection data, then run rounds until bParar is
    ''' set. Each round visits every service slot once and sends those that are pending or whose
    ''' error wait has run out. It then either ends on inactivity or sleeps TimeToSleep. An
    ''' exception that escapes to the outer handler ends the thread after one log line, without the
    ''' array reset done on the normal exits.
    ''' </summary>
    Private Sub DoWork()

        Try
            Me.InicailizarRecursos()
            Dim sDatosEnvio As String = ""
            ' Builds a connection summary for the log at level 0, so it appears at any trace
            ' level. Passwords are written as asterisks. A protocol not listed here leaves the
            ' text empty.
            Select Case TipoProtocolo
                Case TipoProto.FTP_PUSH
                    sDatosEnvio = " Datos envio: " & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " FTP Add: " & arrClientes(indiceCliente).FtpData.FtpAdd & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " User: " & arrClientes(indiceCliente).FtpData.User & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " Passw: " & "********" & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " Port: " & Trim(arrClientes(indiceCliente).FtpData.Port) & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " Directorio: " & arrClientes(indiceCliente).FtpData.Directorio & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " Passive mode: " & Trim(arrClientes(indiceCliente).FtpData.FtpPassive) & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " Ftps explicito: " & Trim(arrClientes(indiceCliente).FtpData.TLS) & vbCrLf
                Case TipoProto.SFTP
                    sDatosEnvio = " Datos envio: " & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " SFTP Add: " & arrClientes(indiceCliente).FtpData.FtpAdd & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " User: " & arrClientes(indiceCliente).FtpData.User & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " Passw: " & "********" & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " Port: " & Trim(arrClientes(indiceCliente).FtpData.Port) & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " Directorio: " & arrClientes(indiceCliente).FtpData.Directorio & vbCrLf
                Case TipoProto.HTTP_COPA_SIMPLE
                    sDatosEnvio = " Datos envio: " & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " URL: " & arrClientes(indiceCliente).HttpData.Url & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " User: " & arrClientes(indiceCliente).HttpData.User & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " Passw: " & "********" & vbCrLf
                Case TipoProto.HTTP_EVTETIA_XML
                    sDatosEnvio = " Datos envio: " & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " URL: " & arrClientes(indiceCliente).HttpData.Url & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " User: " & arrClientes(indiceCliente).HttpData.User & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " Passw: " & "********" & vbCrLf
                Case TipoProto.HTTP_PRISA_XML
                    sDatosEnvio = " Datos envio: " & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " URL: " & arrClientes(indiceCliente).HttpData.Url & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " User: " & arrClientes(indiceCliente).HttpData.User & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " Passw: " & "********" & vbCrLf
                Case TipoProto.HTTP_EVTETIA_FILE
                    sDatosEnvio = " Datos envio: " & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " URL: " & arrClientes(indiceCliente).HttpData.Url & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " User: " & arrClientes(indiceCliente).HttpData.User & vbCrLf
                    sDatosEnvio = sDatosEnvio & vbTab & " Passw: " & "********" & vbCrLf
            End Select

            ' Written to the log path built by the constructor, before the first round recomputes
            ' it from the clock.
            WriteLogThread(Me.FicheroLog, sDatosEnvio, 0, NivelTrace)

            'Al principio de todo si un servicio estaba activo lo ponemos en pendiente de transmitir
            'porque los procesos lanzados las veces anteriores se han dado por finalizadas porque han
            'alcanzado el numero de reintentos maximo

            arrClientes(indiceCliente).Estado = ESTADO_TRS_LIBRE
            Dim bFinPorInactividad As Boolean = False

            Do
                'El fichero de log se crea diariamente por si se pasa a la aplicacion nocturna.
                Dim sFechaHoyLog As String
                ' The date is rebuilt from the clock each round in yyyyMMdd form (month 3, day 7
                ' gives ...0307), so the first round after midnight writes into a new folder.
                sFechaHoyLog = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
                sFechaHoyLog = sFechaHoyLog & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month)
                sFechaHoyLog = sFechaHoyLog & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
                Me.FicheroLog = DiscoBase & "\Drasara\log\" & sFechaHoyLog & "\CLI_" & myName & ".log"
                Me.FicheroLog = Replace(FicheroLog, " ", "_")
                Me.FicheroResultados = DiscoBase & "\Drasara\log\" & sFechaHoyLog & "\RES_CLI_" & myName & ".txt"
                Me.FicheroResultados = Replace(FicheroResultados, " ", "_")

                ' The day's folder is created only while that day's log file does not exist yet,
                ' which is before the first line of the day is written.
                If Not My.Computer.FileSystem.FileExists(RutaLocal(FicheroLog)) Then
                    CrearDirectoriosNecesarios(DiscoBase, "\Drasara\log\" & sFechaHoyLog)
                End If
                ' Level 1, so the start of each round is visible only with tracing enabled.
                WriteLogThread(Me.FicheroLog, "Comienza  vuelta", 1, NivelTrace)
                Dim bEliminadoUnElemento As Boolean = False
                Me.FechaHoy = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & "_" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & "_" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
                'Lo primero transmitimos los ficheros
                For i As Integer = 0 To NumeroMaximoServicios - 1

                    'Primero mira el siguiente
                    'De esa forma al elegir el primero si ya estaba transmitiendo en ese momento comprobamos el siguiente
                    indiceElementoEnviar = (indiceTransmitir + i) Mod NumeroMaximoServicios
                    ' Slots are visited in rotated order. With NumeroMaximoServicios = 4 and
                    ' indiceTransmitir = 2 the order is 2, 3, 0, 1, and the next round starts at
                    ' 3. Slots in TERMINADO or any other unlisted state are skipped.
                    Select Case arrTransmisiones(indiceCliente, indiceElementoEnviar).idEstadoTrs
                        ' A pending slot is sent at once and keeps the thread alive by clearing
                        ' the idle counter.
                        Case EstadoTrs.PEND_DE_TRANSMITIR
                            WriteLogThread(Me.FicheroLog, "Se va a transmitir el servicio (IndiceCliente: " & Trim(indiceCliente) & ", IndiceElementoEnviar: " & Trim(indiceElementoEnviar) & ") NbServicio= " & arrServicios(indiceElementoEnviar).nbServicio & ". Contador Reintentos: " & Trim(arrTransmisiones(indiceCliente, indiceElementoEnviar).nReintentos), 0, NivelTrace)
                            Transmitir(indiceElementoEnviar)
                            WriteLogThread(Me.FicheroLog, "Fin proceso de transmitir el servicio  (IndiceCliente: " & Trim(indiceCliente) & ", IndiceElementoEnviar: " & Trim(indiceElementoEnviar) & ") NbServicio= " & arrServicios(indiceElementoEnviar).nbServicio, 0, NivelTrace)
                            Me.TiempoSinTrabajo = 0
                        ' An ERROR slot also keeps the thread alive. Its own counter grows by 3
                        ' seconds per round. Once it passes 60, at 63 and so on the 21st round
                        ' after the failure, the slot is set back to pending and sent in this same
                        ' pass.
                        Case EstadoTrs.ERROR
                            Me.TiempoSinTrabajo = 0
                            arrTransmisiones(indiceCliente, indiceElementoEnviar).SegundosDesdeUltimoIntento = arrTransmisiones(indiceCliente, indiceElementoEnviar).SegundosDesdeUltimoIntento + Me.TimeToSleep \ 1000
                            If arrTransmisiones(indiceCliente, indiceElementoEnviar).SegundosDesdeUltimoIntento > TIEMPO_VIDA_SIN_TRABAJO Then
                                'Ha pasado el tiempo de espera tras el error y se vuelve a enviar
                                arrTransmisiones(indiceCliente, indiceElementoEnviar).SegundosDesdeUltimoIntento = 0
                                arrTransmisiones(indiceCliente, indiceElementoEnviar).idEstadoTrs = EstadoTrs.PEND_DE_TRANSMITIR
                                WriteLogThread(Me.FicheroLog, "Se va a transmitir el servicio (IndiceCliente: " & Trim(indiceCliente) & ", IndiceElementoEnviar: " & Trim(indiceElementoEnviar) & ") NbServicio= " & arrServicios(indiceElementoEnviar).nbServicio & ". Contador Reintentos: " & Trim(arrTransmisiones(indiceCliente, indiceElementoEnviar).nReintentos), 0, NivelTrace)
                                Transmitir(indiceElementoEnviar)
                                WriteLogThread(Me.FicheroLog, "Fin proceso de transmitir el servicio  (IndiceCliente: " & Trim(indiceCliente) & ", IndiceElementoEnviar: " & Trim(indiceElementoEnviar) & ") NbServicio= " & arrServicios(indiceElementoEnviar).nbServicio, 0, NivelTrace)
                            End If
                        ' A slot that ran out of retries is moved to TERMINADO on the next round,
                        ' so later rounds skip it until the arrays are reset.
                        Case EstadoTrs.TERMINADO_ERROR
                            arrTransmisiones(indiceCliente, indiceElementoEnviar).idEstadoTrs = EstadoTrs.TERMINADO
                    End Select
                    ' Checked after every slot, so a stop request does not wait for the remaining
                    ' slots of the round.
                    If bParar Then Exit For
                Next
                'Luego nos ponemos a transmitir datos
                'No me hace falta gestionar el pendiente de transmitir porque el array de estados tiene esa informacion
                indiceTransmitir = (indiceTransmitir + 1) Mod NumeroMaximoServicios
                ' Idle exit. It is taken when TiempoSinTrabajo has passed 60, that is, after 21
                ' consecutive rounds (about 63 seconds of sleep) with no pending or ERROR slot.
                If Me.TiempoSinTrabajo > Me.TIEMPO_VIDA_SIN_TRABAJO Then
                    ' Before leaving, a summary still held in ServiciosEnError is mailed if at
                    ' least 15 seconds have passed since the last one. Otherwise it is not sent,
                    ' and InicailizarRecursos clears it on the next Start.
                    If Me.ServiciosEnError <> "" Then
                        sDatosEnvio = "Maquina: " & Maquina & ". Cliente de envio: " & arrClientes(indiceCliente).Cliente & ": Error, se finalizado el intento de transmitir el grupo de archivos: " & ServiciosEnError & " porque se ha alacanzado el nº máxmo de reintentos (" & Trim(NumMaxReintentos) & ") sin exito."
                        sDatosEnvio = sDatosEnvio & ". " & vbCrLf & "El grupo de archivos (" & ServiciosEnError & ") no se han enviado, reintentalo más tarde y/o ponte en contacto con el cliente para solucionr el problema. Comprueba el detalle del error antes de hablar con el cliente."
                        If Me.TiempoDesdeUltimoEnviCorreoError >= 15 Then
                            GuardarComoCorreo(odbcMySqlTH, "Oe_Transmisor_64, Cliente de envio  " & arrClientes(indiceCliente).Cliente & ". Error nº de reintentos superado.", sDatosEnvio)
                            Me.TiempoDesdeUltimoEnviCorreoError = 0
                            Me.ServiciosEnError = ""
                        End If
                    End If
                    ' Clears this client's slots and resets its arrClientes entry, so none of this
                    ' run's slot states survive the exit.
                    Call InicializarArrayTransmisiones(Me.indiceCliente, Me.indiceCliente, 0, NumeroMaximoServicios - 1)
                    Call ResetElementoArrayClientes(Me.indiceCliente)
                    WriteLogThread(Me.FicheroLog, "Fin del bucle, nada que transmitir.", 0, NivelTrace)
                    bFinPorInactividad = True
                    ' Setting the flag here ends the Do loop at its Loop While test, without
                    ' sleeping again.
                    Me.bParar = True
                Else
                    ' Counters advance by the whole seconds of the coming sleep, not by measured
                    ' time, so time spent sending is never counted.
                    Me.TiempoSinTrabajo = Me.TiempoSinTrabajo + (Me.TimeToSleep \ 1000)
                    ' Stops exactly at 1800, because 1800 is a multiple of 3. The comparisons in
                    ' Transmitir then stay true until a summary resets the counter.
                    If Me.TiempoDesdeUltimoEnviCorreoError < 30 * 60 Then Me.TiempoDesdeUltimoEnviCorreoError = Me.TiempoDesdeUltimoEnviCorreoError + (Me.TimeToSleep \ 1000)
                    Thread.Sleep(Me.TimeToSleep)
                End If
            Loop While Not Me.bParar
            ' The idle exit has already reset the arrays, so they are reset here only when bParar
            ' was set by Stopt, even if the idle counter passed the limit during the last sleep.
            If Not bFinPorInactividad Then
                Call InicializarArrayTransmisiones(Me.indiceCliente, Me.indiceCliente, 0, NumeroMaximoServicios - 1)
                Call ResetElementoArrayClientes(Me.indiceCliente)
                WriteLogThread(Me.FicheroLog, "Fin del bucle, orden de parar.", 0, NivelTrace)
            End If
        Catch ex As Exception
            WriteLogThread(Me.FicheroLog, "Error inicializando Thread, DoWork,  Err: " & ex.ToString, 0, NivelTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Appends one timestamped line to sLogFile when TipoInfo &lt;= iNivelTraceCliente. Level 0
    ''' messages appear at any trace level from 0 up, and level 1 messages only at trace level 1 or
    ''' higher. Every I/O error is swallowed, so logging never throws into the caller, and a missing
    ''' directory just loses the line.
    ''' </summary>
    Private Sub WriteLogThread(ByVal sLogFile As String, ByVal sTexto As String, ByVal TipoInfo As Short, ByVal iNivelTraceCliente As Short)

        If TipoInfo <= iNivelTraceCliente Then
            Try
                ' The TimeOfDay value is replaced at once by the text from
                ' GetFechaHoy_yyyy_mm_dd_hh_mm_ss, and that text is what appears in the line.
                Dim oHora As Object = TimeOfDay
                oHora = GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z")
                System.IO.File.AppendAllText(RutaLocal(sLogFile), Trim(oHora) & ": " & sTexto & vbCrLf)
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Runs once at the start of DoWork. It clears the per-run mail state, makes sure the log
    ''' folder and the client's transmission folder exist, and passes the latter to
    ''' BorrarRecorriendoDirectorios. It must run before the first round, because the first copy
    ''' into DirectorioTransmision needs that folder.
    ''' </summary>
    Private Sub InicailizarRecursos()
        Try
            bEnviadoMensajeTamano0 = False
            Me.TiempoDesdeUltimoEnviCorreoError = 30 * 60
            Me.ServiciosEnError = ""
            'Antes de empezar la primera vuelta del bucle
            'Comprobamos directorios para escribir ficheros

            'Comprobamos si el archivo de log esta en un directorio existente
            Dim iPosicionDirectorio As Short
            iPosicionDirectorio = InStrRev(Me.FicheroLog, "\")
            ' A path with no backslash skips the log folder creation.
            If iPosicionDirectorio <> 0 Then
                Dim sConsulta As String
                ' Example: with DiscoBase "D:" and log D:\Drasara\log\<date>\CLI_X.log this
                ' yields \Drasara\log\<date>, the relative form CrearDirectoriosNecesarios
                ' expects. Replace removes every occurrence of DiscoBase, not only the leading
                ' one.
                sConsulta = Mid(Me.FicheroLog, 1, iPosicionDirectorio - 1)
                sConsulta = Replace(sConsulta, DiscoBase, "")

                Call CrearDirectoriosNecesarios(DiscoBase, sConsulta)
            End If

            'Comprobamos directorio donde se copia el archivo a transmitir
            'La siguiente instruccion comprueba el directorio temporal y borra o mueve los archivos que hay en el, esto
            'lo hace pq esto solo se ejecuta al principio

            indiceTransmitir = 0
            ' Builds the same THR plus 8-digit id folder name as the constructor's
            ' DirectorioTransmision. The two must stay in step, or the folder created here would
            ' differ from the one cleared on the next line and used for copies.
            Call CrearDirectoriosNecesarios(DiscoBase, "\Drasara\Transmitir\THR" & String.Format("{0:00000000}", arrClientes(indiceCliente).idCliente))
            Call BorrarRecorriendoDirectorios(Me.DirectorioTransmision, 0)

        Catch ex As Exception
            WriteLog("Error inicializando Thread, InicailizarRecursos,  Err: " & ex.ToString, 0)
        End Try

    End Sub
    ''' <summary>
    ''' Sends one slot. It returns True when an attempt was made, and False when the copy into the
    ''' transmission folder failed or an exception occurred. DoWork ignores the return value and
    ''' relies on the state written into arrTransmisiones. Every branch stamps start and end times,
    ''' turns the result code into TERMINADO, ERROR or TERMINADO_ERROR, and passes the outcome to
    ''' ActualizarResultado.
    ''' </summary>
    Private Function Transmitir(ByVal indiceElemento As Integer) As Boolean


        Try
            Dim sNombreFicheroCliente As String
            Dim sFechaHoy As String
            Dim sHoraFin As String
            Dim sHoraInicio As String
            Dim iErrorWeb As Integer
            Dim iProxy As System.Net.IWebProxy
            Dim dataTransmision() As Byte
            Dim sMensajeHttp As String
            Dim sMensaje As String
            Dim bTransmision As Boolean
            Dim bExito As Boolean
            ' Marks the client busy for the whole attempt. Both the normal end and the exception
            ' handler set it back to ESTADO_TRS_LIBRE.
            arrClientes(indiceCliente).Estado = Estado.BUSY
            ' Copies only when the source was updated, and the copy clears bActualizado. An
            ' unchanged file that failed earlier is therefore resent from the copy already in
            ' DirectorioTransmision.
            If arrTransmisiones(indiceCliente, indiceElemento).bActualizado Then
                bTransmision = CopiarFiheroADirTransmision()
            Else
                'En este caso no hay nada que copiar porque ya estaba copiado en la cola del cliente y ya no lo han actualizado
                'Se guarda para no tener que volver a hacerlo.
                bTransmision = True
            End If
            ' Start time in yyyy-MM-ddTHH:mm:ss form; for example 9:05:07 is written as 09:05:07
            ' after the date and a T. The end time in each branch uses the same layout.
            sFechaHoy = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
            sFechaHoy = sFechaHoy & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month)
            sFechaHoy = sFechaHoy & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)

            sHoraInicio = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour)
            sHoraInicio = sHoraInicio & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute)
            sHoraInicio = sHoraInicio & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

            sHoraInicio = sFechaHoy & "T" & sHoraInicio
            ' When the copy failed, nothing is sent and the slot keeps its state. It is tried
            ' again on the next round without counting a retry.
            If bTransmision Then
                bExito = True
                sMensajeHttp = ""
                Select Case TipoProtocolo
                    ' COPA_SIMPLE posts the raw bytes of the copied file together with the
                    ' metadata header built below.
                    Case TipoProto.HTTP_COPA_SIMPLE
                        mi_header = ""
                        iProxy = Nothing
                        WriteLogThread(Me.FicheroLog, "Se transmite archivo: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        ' This follows the same layout as the EVTETIA_FILE example below, plus
                        ' v_thread carrying the client id. The whole JSON is one header, so none
                        ' of the fields may contain '#', which HttpMethodPost treats as a header
                        ' separator.
                        mi_header = "x-meta-feed-parameters: {"
                        mi_header = mi_header & """v_feed_type"":""" & Trim(arrServicios(indiceElemento).SiglasServicioEnHeader) & """"
                        mi_header = mi_header & ",""v_year_comp_id"":""" & Trim(arrServicios(indiceElemento).idCompe) & """"
                        mi_header = mi_header & ",""v_sport_id"":""" & Trim(arrServicios(indiceElemento).idDep) & """"
                        mi_header = mi_header & ",""v_comp_id"":""" & Trim(arrServicios(indiceElemento).idCompeUnico) & """"
                        mi_header = mi_header & ",""v_season_id"":""" & Trim(arrServicios(indiceElemento).idTemp) & """"
                        mi_header = mi_header & ",""v_fg"":""" & Trim(arrServicios(indiceElemento).FG) & """"
                        mi_header = mi_header & ",""v_fn"":""" & Trim(arrServicios(indiceElemento).FN) & """"
                        ' v_thread carries the numeric idCliente, the same id used in the THR
                        ' folder name.
                        mi_header = mi_header & ",""v_thread"":""" & Trim(myidCliente) & """"
                        mi_header = mi_header & "}"
                        ' Reads the whole file into memory. HttpMethodPost then sets the request
                        ' length to this byte count.
                        dataTransmision = GetFileInBytes(DirectorioTransmision & arrServicios(indiceElemento).nbServicio)
                        iErrorWeb = HttpMethodPost(arrClientes(indiceCliente).HttpData.Url, dataTransmision, iProxy, arrClientes(indiceCliente).HttpData.User, arrClientes(indiceCliente).HttpData.Pwd, mi_header, sMensajeHttp)
                        sHoraFin = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
                        sHoraFin = sHoraFin & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month)
                        sHoraFin = sHoraFin & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
                        sHoraFin = sHoraFin & "T" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour)
                        sHoraFin = sHoraFin & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute)
                        sHoraFin = sHoraFin & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)
                        ' Any non-zero code from HttpMethodPost counts as a failed attempt.
                        If iErrorWeb = 0 Then
                            arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.TERMINADO
                        Else
                            arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.ERROR
                            arrTransmisiones(indiceCliente, indiceElemento).nReintentos = arrTransmisiones(indiceCliente, indiceElemento).nReintentos + 1
                            ' Retry limit: with NumMaxReintentos = 3, failures 1 to 3 leave the
                            ' slot in ERROR for another try, and the 4th makes it TERMINADO_ERROR,
                            ' so at most 4 attempts are made. With 0 or less the limit is off, and
                            ' an ERROR slot is retried for as long as the thread runs.
                            If NumMaxReintentos > 0 And arrTransmisiones(indiceCliente, indiceElemento).nReintentos > NumMaxReintentos Then
                                arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.TERMINADO_ERROR
                                ' A per-file mail is queued only when the client has error mail
                                ' enabled and an address set.
                                If arrClientes(indiceCliente).bEmailError Then
                                    If arrClientes(indiceCliente).EmailErrorAdd <> "" Then
                                        sMensaje = "Maquina: " & Maquina & ". Error enviando el archivo " & arrServicios(indiceElemento).nbServicio & ". Hora: " & sHoraFin
                                        sMensaje = sMensaje & ". Datos de envio: URL  = " & arrClientes(indiceCliente).HttpData.Url & ". Descripción del error: " & sMensajeHttp
                                        GuardarComoCorreo(odbcMySqlTH, "Trasmitir, Error enviando archivo de datos.", sMensaje)
                                    End If
                                End If
                                ' The file joins the pending summary. The summary goes out here
                                ' only if 30 minutes have passed since the last one; otherwise it
                                ' waits for a later failure or for the idle exit in DoWork.
                                Me.ServiciosEnError = Me.ServiciosEnError & arrServicios(indiceElemento).nbServicio & ","
                                sMensaje = "Maquina: " & Maquina & ". Cliente de envio: " & arrClientes(indiceCliente).Cliente & ": Error, se finalizado el intento de transmitir el grupo de archivos: " & ServiciosEnError & " porque se ha alacanzado el nº máxmo de reintentos (" & Trim(NumMaxReintentos) & ") sin exito."
                                sMensaje = sMensaje & ". " & vbCrLf & "El grupo de archivos (" & ServiciosEnError & ") no se han enviado, reintentalo más tarde y/o ponte en contacto con el cliente para solucionr el problema. Comprueba el detalle del error antes de hablar con el cliente."
                                If Me.TiempoDesdeUltimoEnviCorreoError >= 30 * 60 Then
                                    GuardarComoCorreo(odbcMySqlTH, "Oe_Transmisor_64, Cliente de envio  " & arrClientes(indiceCliente).Cliente & ". Error nº de reintentos superado.", sMensaje)
                                    Me.ServiciosEnError = ""
                                    Me.TiempoDesdeUltimoEnviCorreoError = 0
                                End If
                                WriteLogThread(Me.FicheroLog, "Error, se finaliza el intento de transmitir el archivo: " & arrServicios(indiceElemento).nbServicio & " porque se ha alacanzado el nº máxmo de reintentos (" & Trim(NumMaxReintentos) & ") sin exito.", 0, NivelTrace)
                            End If
                        End If
                        WriteLogThread(Me.FicheroLog, "Archivo transmitido, Resultado: " & sMensajeHttp & ". Datos transmision: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        ' idServicio = -1 only adds a log line; the result is still recorded with
                        ' that id.
                        If arrTransmisiones(indiceCliente, indiceElemento).idServicio = -1 Then
                            WriteLogThread(Me.FicheroLog, "Error en idServicio = -1: " & sMensajeHttp & ". Datos transmision: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        End If
                        WriteLogThread(Me.FicheroLog, "Archivo transmitido, Resultado: " & sMensajeHttp & ". Datos transmision: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        ' The result is recorded for every attempt, successful or not, with
                        ' EnvioCorreo 0. sHoraFin fills the HoraEnvio column.
                        Call ActualizarResultado(arrClientes(indiceCliente).idCliente, arrTransmisiones(indiceCliente, indiceElemento).idServicio, arrServicios(indiceElemento).nbServicio, arrServicios(indiceElemento).idCompe, arrServicios(indiceElemento).SiglasServicio, sHoraFin, sHoraInicio, 0, TipoTransmision.HTTP_COPA_SIMPLE, iErrorWeb, sMensajeHttp, Maquina, arrServicios(indiceElemento).ArchivoCopia, arrServicios(indiceElemento).ClaveArchivo, 0)


                    ' FTP and SFTP upload the copied file under a remote name that may differ,
                    ' while the local copy keeps nbServicio.
                    Case TipoProto.FTP_PUSH

                        ' Every "PO3" in the name becomes "POP" on the remote side only; for
                        ' example X_PO3.xml is stored as X_POP.xml.
                        If Not InStr(arrServicios(indiceElemento).nbServicio, "PO3") = 0 Then
                            'Parche para que viernes acepte el fichero, quitar en unas semanas. Fecha: 06/10/2010
                            sNombreFicheroCliente = Replace(arrServicios(indiceElemento).nbServicio, "PO3", "POP")
                        Else
                            sNombreFicheroCliente = arrServicios(indiceElemento).nbServicio
                        End If
                        ' The port is trimmed and passed as text, and an empty port is left out of
                        ' the URI.
                        iErrorWeb = subirFichero(Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio, arrClientes(indiceCliente).FtpData.FtpAdd, Trim(arrClientes(indiceCliente).FtpData.Port), arrClientes(indiceCliente).FtpData.Directorio, sNombreFicheroCliente, sMensajeHttp)
                        sHoraFin = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
                        sHoraFin = sHoraFin & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month)
                        sHoraFin = sHoraFin & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
                        sHoraFin = sHoraFin & "T" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour)
                        sHoraFin = sHoraFin & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute)
                        sHoraFin = sHoraFin & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)
                        WriteLogThread(Me.FicheroLog, "Archivo transmitido, Resultado: " & sMensajeHttp & ". Datos transmision: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        If iErrorWeb = 0 Then
                            arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.TERMINADO
                        Else
                            arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.ERROR
                            arrTransmisiones(indiceCliente, indiceElemento).nReintentos = arrTransmisiones(indiceCliente, indiceElemento).nReintentos + 1
                            ' Same limit rule as the HTTP branches, but the summary mail here
                            ' needs only 15 seconds since the last one. sMensajeHttp also gets an
                            ' "ERROR. FIN" prefix, so the recorded Respuesta shows the final
                            ' failure.
                            If NumMaxReintentos > 0 And arrTransmisiones(indiceCliente, indiceElemento).nReintentos > NumMaxReintentos Then
                                If arrClientes(indiceCliente).bEmailError Then
                                    If arrClientes(indiceCliente).EmailErrorAdd <> "" Then
                                        sMensaje = "Maquina: " & Maquina & ". Error enviando el archivo " & arrServicios(indiceElemento).nbServicio & ". Hora: " & sHoraFin
                                        sMensaje = sMensaje & ". Datos de envio: Ftp Add = " & arrClientes(indiceCliente).FtpData.FtpAdd & ". Descripción del error: " & sMensajeHttp
                                        GuardarComoCorreo(odbcMySqlTH, "Oe_Transmisor_64 ElvitraEs, Error enviando archivo de datos.", sMensaje)
                                    End If
                                End If
                                arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.TERMINADO_ERROR
                                Me.ServiciosEnError = Me.ServiciosEnError & arrServicios(indiceElemento).nbServicio & ","
                                sMensaje = "Maquina: " & Maquina & ". Cliente de envio: " & arrClientes(indiceCliente).Cliente & ": Error, se finalizado el intento de transmitir el grupo de archivos: " & ServiciosEnError & " porque se ha alacanzado el nº máxmo de reintentos (" & Trim(NumMaxReintentos) & ") sin exito."
                                sMensaje = sMensaje & ". " & vbCrLf & "El grupo de archivos (" & ServiciosEnError & ") no se han enviado, reintentalo más tarde y/o ponte en contacto con el cliente para solucionr el problema. Comprueba el detalle del error antes de hablar con el cliente."
                                If Me.TiempoDesdeUltimoEnviCorreoError >= 15 Then
                                    GuardarComoCorreo(odbcMySqlTH, "Oe_Transmisor_64, Cliente de envio  " & arrClientes(indiceCliente).Cliente & ". Error nº de reintentos superado.", sMensaje)
                                    Me.TiempoDesdeUltimoEnviCorreoError = 0
                                    Me.ServiciosEnError = ""
                                End If
                                WriteLogThread(Me.FicheroLog, "Error, se finaliza el intento de transmitir el archivo: " & arrServicios(indiceElemento).nbServicio & " porque se ha alacanzado el nº máxmo de reintentos (" & Trim(NumMaxReintentos) & ") sin exito.", 0, NivelTrace)
                                sMensajeHttp = "ERROR. FIN por alcanzar nº de Reintentos. " & sMensajeHttp
                            End If

                        End If
                        If arrTransmisiones(indiceCliente, indiceElemento).idServicio = -1 Then
                            WriteLogThread(Me.FicheroLog, "Error en idServicio = -1: " & sMensajeHttp & ". Datos transmision: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 0, NivelTrace)
                        End If
                        WriteLogThread(Me.FicheroLog, "Archivo transmitido, Resultado: " & sMensajeHttp & ". Datos transmision: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        Call ActualizarResultado(arrClientes(indiceCliente).idCliente, arrTransmisiones(indiceCliente, indiceElemento).idServicio, arrServicios(indiceElemento).nbServicio, arrServicios(indiceElemento).idCompe, arrServicios(indiceElemento).SiglasServicio, sHoraFin, sHoraInicio, 0, TipoTransmision.FTP_PUSH, iErrorWeb, sMensajeHttp, Maquina, arrServicios(indiceElemento).ArchivoCopia, arrServicios(indiceElemento).ClaveArchivo, 0)

                    ' Same flow as FTP_PUSH but through subirFicheroViaSFTP, and the port is
                    ' passed untrimmed.
                    Case TipoProto.SFTP

                        If Not InStr(arrServicios(indiceElemento).nbServicio, "PO3") = 0 Then
                            'Parche para que viernes acepte el fichero, quitar en unas semanas. Fecha: 06/10/2010
                            sNombreFicheroCliente = Replace(arrServicios(indiceElemento).nbServicio, "PO3", "POP")
                        Else
                            sNombreFicheroCliente = arrServicios(indiceElemento).nbServicio
                        End If
                        iErrorWeb = subirFicheroViaSFTP(Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio, arrClientes(indiceCliente).FtpData.FtpAdd, arrClientes(indiceCliente).FtpData.Port, arrClientes(indiceCliente).FtpData.Directorio, sNombreFicheroCliente, sMensajeHttp)
                        sHoraFin = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
                        sHoraFin = sHoraFin & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month)
                        sHoraFin = sHoraFin & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
                        sHoraFin = sHoraFin & "T" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour)
                        sHoraFin = sHoraFin & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute)
                        sHoraFin = sHoraFin & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)
                        WriteLogThread(Me.FicheroLog, "Archivo transmitido, Resultado: " & sMensajeHttp & ". Datos transmision: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        If iErrorWeb = 0 Then
                            arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.TERMINADO
                        Else
                            arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.ERROR
                            arrTransmisiones(indiceCliente, indiceElemento).nReintentos = arrTransmisiones(indiceCliente, indiceElemento).nReintentos + 1
                            ' Limit and mail rules match the FTP branch: 15-second summary spacing
                            ' and the FIN prefix on the recorded message.
                            If NumMaxReintentos > 0 And arrTransmisiones(indiceCliente, indiceElemento).nReintentos > NumMaxReintentos Then
                                If arrClientes(indiceCliente).bEmailError Then
                                    If arrClientes(indiceCliente).EmailErrorAdd <> "" Then
                                        sMensaje = "Maquina: " & Maquina & ". Error enviando el archivo " & arrServicios(indiceElemento).nbServicio & ". Hora: " & sHoraFin
                                        sMensaje = sMensaje & ". Datos de envio: SFTP Add = " & arrClientes(indiceCliente).FtpData.FtpAdd & ". Descripción del error: " & sMensajeHttp
                                        GuardarComoCorreo(odbcMySqlTH, "ElvitraEs, Error enviando archivo de datos.", sMensaje)
                                    End If
                                End If
                                arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.TERMINADO_ERROR
                                Me.ServiciosEnError = Me.ServiciosEnError & arrServicios(indiceElemento).nbServicio & ","
                                sMensaje = "Maquina: " & Maquina & ". Cliente de envio: " & arrClientes(indiceCliente).Cliente & ": Error, se finalizado el intento de transmitir el grupo de archivos: " & ServiciosEnError & " porque se ha alacanzado el nº máxmo de reintentos (" & Trim(NumMaxReintentos) & ") sin exito."
                                sMensaje = sMensaje & ". " & vbCrLf & "El grupo de archivos (" & ServiciosEnError & ") no se han enviado, reintentalo más tarde y/o ponte en contacto con el cliente para solucionr el problema. Comprueba el detalle del error antes de hablar con el cliente."
                                If Me.TiempoDesdeUltimoEnviCorreoError >= 15 Then
                                    GuardarComoCorreo(odbcMySqlTH, "Oe_Transmisor_64, Cliente de envio  " & arrClientes(indiceCliente).Cliente & ". Error nº de reintentos superado.", sMensaje)
                                    Me.TiempoDesdeUltimoEnviCorreoError = 0
                                    Me.ServiciosEnError = ""
                                End If
                                WriteLogThread(Me.FicheroLog, "Error, se finaliza el intento de transmitir el archivo: " & arrServicios(indiceElemento).nbServicio & " porque se ha alacanzado el nº máxmo de reintentos (" & Trim(NumMaxReintentos) & ") sin exito.", 0, NivelTrace)
                                sMensajeHttp = "ERROR. FIN por alcanzar nº de Reintentos. " & sMensajeHttp
                            End If

                        End If
                        If arrTransmisiones(indiceCliente, indiceElemento).idServicio = -1 Then
                            WriteLogThread(Me.FicheroLog, "Error en idServicio = -1: " & sMensajeHttp & ". Datos transmision: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 0, NivelTrace)
                        End If
                        WriteLogThread(Me.FicheroLog, "Archivo transmitido, Resultado: " & sMensajeHttp & ". Datos transmision: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        Call ActualizarResultado(arrClientes(indiceCliente).idCliente, arrTransmisiones(indiceCliente, indiceElemento).idServicio, arrServicios(indiceElemento).nbServicio, arrServicios(indiceElemento).idCompe, arrServicios(indiceElemento).SiglasServicio, sHoraFin, sHoraInicio, 0, TipoTransmision.SFTP, iErrorWeb, sMensajeHttp, Maquina, arrServicios(indiceElemento).ArchivoCopia, arrServicios(indiceElemento).ClaveArchivo, 0)


                    ' The body is not the copied file but text that EnviarAEvtetia builds for the
                    ' slot. HttpMethodPost sends it as a form post and ignores mi_header for this
                    ' protocol.
                    Case TipoProto.HTTP_EVTETIA_XML

                        mi_header = ""
                        iProxy = Nothing
                        WriteLogThread(Me.FicheroLog, "Se transmite archivo: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        szFileString = EnviarAEvtetia(indiceElemento)
                        ' The EVTETIA_XML body is encoded with the system's default ANSI code
                        ' page, while PRISA_XML below uses UTF-8. Each receiver must expect its
                        ' own encoding.
                        dataTransmision = Encoding.Default.GetBytes(szFileString)
                        ' The full body is logged at level 1, so it appears only with tracing
                        ' enabled.
                        WriteLogThread(Me.FicheroLog, "Datos a enviar: " & szFileString, 1, NivelTrace)
                        iErrorWeb = HttpMethodPost(arrClientes(indiceCliente).HttpData.Url, dataTransmision, iProxy, arrClientes(indiceCliente).HttpData.User, arrClientes(indiceCliente).HttpData.Pwd, mi_header, sMensajeHttp)
                        sHoraFin = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
                        sHoraFin = sHoraFin & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month)
                        sHoraFin = sHoraFin & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
                        sHoraFin = sHoraFin & "T" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour)
                        sHoraFin = sHoraFin & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute)
                        sHoraFin = sHoraFin & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)
                        If iErrorWeb = 0 Then
                            arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.TERMINADO
                        Else
                            arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.ERROR
                            arrTransmisiones(indiceCliente, indiceElemento).nReintentos = arrTransmisiones(indiceCliente, indiceElemento).nReintentos + 1
                            ' Retry limit and 30-minute summary spacing are the same as in
                            ' COPA_SIMPLE.
                            If NumMaxReintentos > 0 And arrTransmisiones(indiceCliente, indiceElemento).nReintentos > NumMaxReintentos Then
                                arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.TERMINADO_ERROR
                                If arrClientes(indiceCliente).bEmailError Then
                                    If arrClientes(indiceCliente).EmailErrorAdd <> "" Then
                                        sMensaje = "Maquina: " & Maquina & ". Error enviando el archivo " & arrServicios(indiceElemento).nbServicio & ". Hora: " & sHoraFin
                                        sMensaje = sMensaje & ". Datos de envio: URL  = " & arrClientes(indiceCliente).HttpData.Url & ". Descripción del error: " & sMensajeHttp
                                        GuardarComoCorreo(odbcMySqlTH, "Oe_Transmisor_64. Error enviando archivo de datos.", sMensaje)
                                    End If
                                End If
                                Me.ServiciosEnError = Me.ServiciosEnError & arrServicios(indiceElemento).nbServicio & ","
                                sMensaje = "Maquina: " & Maquina & ". Cliente de envio: " & arrClientes(indiceCliente).Cliente & ": Error, se finalizado el intento de transmitir el grupo de archivos: " & ServiciosEnError & " porque se ha alacanzado el nº máxmo de reintentos (" & Trim(NumMaxReintentos) & ") sin exito."
                                sMensaje = sMensaje & ". " & vbCrLf & "El grupo de archivos (" & ServiciosEnError & ") no se han enviado, reintentalo más tarde y/o ponte en contacto con el cliente para solucionr el problema. Comprueba el detalle del error antes de hablar con el cliente."
                                If Me.TiempoDesdeUltimoEnviCorreoError >= 30 * 60 Then
                                    GuardarComoCorreo(odbcMySqlTH, "Oe_Transmisor_64, Cliente de envio  " & arrClientes(indiceCliente).Cliente & ". Error nº de reintentos superado.", sMensaje)
                                    Me.ServiciosEnError = ""
                                    Me.TiempoDesdeUltimoEnviCorreoError = 0
                                End If
                                WriteLogThread(Me.FicheroLog, "Error, se finaliza el intento de transmitir el archivo: " & arrServicios(indiceElemento).nbServicio & " porque se ha alacanzado el nº máxmo de reintentos (" & Trim(NumMaxReintentos) & ") sin exito.", 0, NivelTrace)
                            End If
                        End If
                        WriteLogThread(Me.FicheroLog, "Archivo transmitido, Resultado: " & sMensajeHttp & ". Datos transmision: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        If arrTransmisiones(indiceCliente, indiceElemento).idServicio = -1 Then
                            WriteLogThread(Me.FicheroLog, "Error en idServicio = -1: " & sMensajeHttp & ". Datos transmision: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        End If
                        WriteLogThread(Me.FicheroLog, "Archivo transmitido, Resultado: " & sMensajeHttp & ". Datos transmision: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        Call ActualizarResultado(arrClientes(indiceCliente).idCliente, arrTransmisiones(indiceCliente, indiceElemento).idServicio, arrServicios(indiceElemento).nbServicio, arrServicios(indiceElemento).idCompe, arrServicios(indiceElemento).SiglasServicio, sHoraFin, sHoraInicio, 0, TipoTransmision.HTTP_EVTETIA_XML, iErrorWeb, sMensajeHttp, Maquina, arrServicios(indiceElemento).ArchivoCopia, arrServicios(indiceElemento).ClaveArchivo, 0)


                    ' The body is built by EnviarAPrisa and encoded as UTF-8. HttpMethodPost
                    ' labels it multipart/form-data with boundary AaB03x, so the built text has to
                    ' use that boundary to be parsed as such.
                    Case TipoProto.HTTP_PRISA_XML

                        mi_header = ""
                        iProxy = Nothing
                        WriteLogThread(Me.FicheroLog, "Se transmite archivo: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        szFileString = EnviarAPrisa(indiceElemento)
                        dataTransmision = System.Text.Encoding.UTF8.GetBytes(szFileString)
                        WriteLogThread(Me.FicheroLog, "Datos a enviar: " & szFileString, 1, NivelTrace)
                        iErrorWeb = HttpMethodPost(arrClientes(indiceCliente).HttpData.Url, dataTransmision, iProxy, arrClientes(indiceCliente).HttpData.User, arrClientes(indiceCliente).HttpData.Pwd, mi_header, sMensajeHttp)
                        sHoraFin = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
                        sHoraFin = sHoraFin & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month)
                        sHoraFin = sHoraFin & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
                        sHoraFin = sHoraFin & "T" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour)
                        sHoraFin = sHoraFin & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute)
                        sHoraFin = sHoraFin & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)
                        If iErrorWeb = 0 Then
                            arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.TERMINADO
                        Else
                            arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.ERROR
                            arrTransmisiones(indiceCliente, indiceElemento).nReintentos = arrTransmisiones(indiceCliente, indiceElemento).nReintentos + 1
                            If NumMaxReintentos > 0 And arrTransmisiones(indiceCliente, indiceElemento).nReintentos > NumMaxReintentos Then
                                arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.TERMINADO_ERROR
                                If arrClientes(indiceCliente).bEmailError Then
                                    If arrClientes(indiceCliente).EmailErrorAdd <> "" Then
                                        sMensaje = "Maquina: " & Maquina & ". Error enviando el archivo " & arrServicios(indiceElemento).nbServicio & ". Hora: " & sHoraFin
                                        sMensaje = sMensaje & ". Datos de envio: URL  = " & arrClientes(indiceCliente).HttpData.Url & ". Descripción del error: " & sMensajeHttp
                                        GuardarComoCorreo(odbcMySqlTH, "Oe_Transmisor_64Error enviando archivo de datos.", sMensaje)
                                    End If
                                End If
                                Me.ServiciosEnError = Me.ServiciosEnError & arrServicios(indiceElemento).nbServicio & ","
                                sMensaje = "Maquina: " & Maquina & ". Cliente de envio: " & arrClientes(indiceCliente).Cliente & ": Error, se finalizado el intento de transmitir el grupo de archivos: " & ServiciosEnError & " porque se ha alacanzado el nº máxmo de reintentos (" & Trim(NumMaxReintentos) & ") sin exito."
                                sMensaje = sMensaje & ". " & vbCrLf & "El grupo de archivos (" & ServiciosEnError & ") no se han enviado, reintentalo más tarde y/o ponte en contacto con el cliente para solucionr el problema. Comprueba el detalle del error antes de hablar con el cliente."
                                If Me.TiempoDesdeUltimoEnviCorreoError >= 30 * 60 Then
                                    GuardarComoCorreo(odbcMySqlTH, "Oe_Transmisor_64, Cliente de envio  " & arrClientes(indiceCliente).Cliente & ". Error nº de reintentos superado.", sMensaje)
                                    Me.ServiciosEnError = ""
                                    Me.TiempoDesdeUltimoEnviCorreoError = 0
                                End If
                                WriteLogThread(Me.FicheroLog, "Error, se finaliza el intento de transmitir el archivo: " & arrServicios(indiceElemento).nbServicio & " porque se ha alacanzado el nº máxmo de reintentos (" & Trim(NumMaxReintentos) & ") sin exito.", 0, NivelTrace)
                            End If
                        End If
                        WriteLogThread(Me.FicheroLog, "Archivo transmitido, Resultado: " & sMensajeHttp & ". Datos transmision: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        If arrTransmisiones(indiceCliente, indiceElemento).idServicio = -1 Then
                            WriteLogThread(Me.FicheroLog, "Error en idServicio = -1: " & sMensajeHttp & ". Datos transmision: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        End If
                        WriteLogThread(Me.FicheroLog, "Archivo transmitido, Resultado: " & sMensajeHttp & ". Datos transmision: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        Call ActualizarResultado(arrClientes(indiceCliente).idCliente, arrTransmisiones(indiceCliente, indiceElemento).idServicio, arrServicios(indiceElemento).nbServicio, arrServicios(indiceElemento).idCompe, arrServicios(indiceElemento).SiglasServicio, sHoraFin, sHoraInicio, 0, TipoTransmision.HTTP_PRISA_XML, iErrorWeb, sMensajeHttp, Maquina, arrServicios(indiceElemento).ArchivoCopia, arrServicios(indiceElemento).ClaveArchivo, 0)
                    Case TipoProto.HTTP_EVTETIA_FILE
                        'Segun lo acordado con el cliente:
                        '1 - Les pasamos los parámetros del archivo en el header de la siguiente manera (es muy muy importante que lleven el mimsmo nombre ya que es como ellos lo buscan):
                        '1 - x-meta-feed-parameters: {"v_feed_type":"PtsHistFRF","v_year_comp_id":"12345","v_sport_id":"1","v_comp_id":"89","v_season_id":"4","v_fg":"FG","v_fn":"FN"}

                        mi_header = ""
                        iProxy = Nothing
                        WriteLogThread(Me.FicheroLog, "Se transmite archivo: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        ' The header comes from HeaderParaEnviarComoEvtetia. Because
                        ' HttpMethodPost splits on '#', several headers can be packed into this
                        ' one string.
                        mi_header = HeaderParaEnviarComoEvtetia(indiceElemento)
                        dataTransmision = GetFileInBytes(Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio)
                        WriteLogThread(Me.FicheroLog, "Datos a enviar: header = " & mi_header & "####" & szFileString, 1, NivelTrace)
                        iErrorWeb = HttpMethodPost(arrClientes(indiceCliente).HttpData.Url, dataTransmision, iProxy, arrClientes(indiceCliente).HttpData.User, arrClientes(indiceCliente).HttpData.Pwd, mi_header, sMensajeHttp)
                        sHoraFin = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
                        sHoraFin = sHoraFin & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month)
                        sHoraFin = sHoraFin & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
                        sHoraFin = sHoraFin & "T" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour)
                        sHoraFin = sHoraFin & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute)
                        sHoraFin = sHoraFin & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)
                        ' Result handling is the same as in COPA_SIMPLE, including the 30-minute
                        ' summary spacing.
                        If iErrorWeb = 0 Then
                            arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.TERMINADO
                        Else
                            arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.ERROR
                            arrTransmisiones(indiceCliente, indiceElemento).nReintentos = arrTransmisiones(indiceCliente, indiceElemento).nReintentos + 1
                            If NumMaxReintentos > 0 And arrTransmisiones(indiceCliente, indiceElemento).nReintentos > NumMaxReintentos Then
                                arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.TERMINADO_ERROR
                                If arrClientes(indiceCliente).bEmailError Then
                                    If arrClientes(indiceCliente).EmailErrorAdd <> "" Then
                                        sMensaje = "Maquina: " & Maquina & ". Error enviando el archivo " & arrServicios(indiceElemento).nbServicio & ". Hora: " & sHoraFin
                                        sMensaje = sMensaje & ". Datos de envio: URL  = " & arrClientes(indiceCliente).HttpData.Url & ". Descripción del error: " & sMensajeHttp
                                        GuardarComoCorreo(odbcMySqlTH, "Oe_Transmisor_64Error enviando archivo de datos.", sMensaje)
                                    End If
                                End If
                                Me.ServiciosEnError = Me.ServiciosEnError & arrServicios(indiceElemento).nbServicio & ","
                                sMensaje = "Maquina: " & Maquina & ". Cliente de envio: " & arrClientes(indiceCliente).Cliente & ": Error, se finalizado el intento de transmitir el grupo de archivos: " & ServiciosEnError & " porque se ha alacanzado el nº máxmo de reintentos (" & Trim(NumMaxReintentos) & ") sin exito."
                                sMensaje = sMensaje & ". " & vbCrLf & "El grupo de archivos (" & ServiciosEnError & ") no se han enviado, reintentalo más tarde y/o ponte en contacto con el cliente para solucionr el problema. Comprueba el detalle del error antes de hablar con el cliente."
                                If Me.TiempoDesdeUltimoEnviCorreoError >= 30 * 60 Then
                                    GuardarComoCorreo(odbcMySqlTH, "Oe_Transmisor_64, Cliente de envio  " & arrClientes(indiceCliente).Cliente & ". Error nº de reintentos superado.", sMensaje)
                                    Me.ServiciosEnError = ""
                                    Me.TiempoDesdeUltimoEnviCorreoError = 0
                                End If
                                WriteLogThread(Me.FicheroLog, "Error, se finaliza el intento de transmitir el archivo: " & arrServicios(indiceElemento).nbServicio & " porque se ha alacanzado el nº máxmo de reintentos (" & Trim(NumMaxReintentos) & ") sin exito.", 0, NivelTrace)
                            End If
                        End If
                        WriteLogThread(Me.FicheroLog, "Archivo transmitido, Resultado: " & sMensajeHttp & ". Datos transmision: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        If arrTransmisiones(indiceCliente, indiceElemento).idServicio = -1 Then
                            WriteLogThread(Me.FicheroLog, "Error en idServicio = -1: " & sMensajeHttp & ". Datos transmision: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        End If
                        WriteLogThread(Me.FicheroLog, "Archivo transmitido, Resultado: " & sMensajeHttp & ". Datos transmision: " & Me.DirectorioTransmision & arrServicios(indiceElemento).nbServicio & " a " & arrClientes(indiceCliente).HttpData.Url, 1, NivelTrace)
                        Call ActualizarResultado(arrClientes(indiceCliente).idCliente, arrTransmisiones(indiceCliente, indiceElemento).idServicio, arrServicios(indiceElemento).nbServicio, arrServicios(indiceElemento).idCompe, arrServicios(indiceElemento).SiglasServicio, sHoraFin, sHoraInicio, 0, TipoTransmision.HTTP_EVTETIA_FILE, iErrorWeb, sMensajeHttp, Maquina, arrServicios(indiceElemento).ArchivoCopia, arrServicios(indiceElemento).ClaveArchivo, 0)

                End Select
                ' Reset after an attempt in any branch, so an ERROR slot's wait counts from this
                ' send.
                arrTransmisiones(indiceCliente, indiceElemento).SegundosDesdeUltimoIntento = 0
            Else
                bExito = False

            End If
            arrClientes(indiceCliente).Estado = ESTADO_TRS_LIBRE
            Return bExito


        Catch ex As Exception
            WriteLogThread(Me.FicheroLog, "ERROR Transmitir,  Cliente: " & arrClientes(indiceCliente).Cliente & ", Servicio: " & arrServicios(indiceElemento).nbServicio & ". Err: " & ex.ToString, 0, NivelTrace)
            arrClientes(indiceCliente).Estado = ESTADO_TRS_LIBRE
            ' This mail is queued for every exception, without the bEmailError check or the
            ' summary spacing used above.
            GuardarComoCorreo(odbcMySqlTH, "Oe_Transmisor_64Error Transmisor", "Maquina: " & Maquina & ", Cliente: " & arrClientes(indiceCliente).Cliente & ", Servicio: " & arrServicios(indiceElemento).nbServicio & ". Transmitir: " & ex.ToString)
            ' An exception counts as one attempt and puts the item back in ERROR, or in
            ' TERMINADO_ERROR once the retry limit is passed.
            arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.ERROR
            arrTransmisiones(indiceCliente, indiceElemento).nReintentos = arrTransmisiones(indiceCliente, indiceElemento).nReintentos + 1
            If NumMaxReintentos > 0 And arrTransmisiones(indiceCliente, indiceElemento).nReintentos > NumMaxReintentos Then
                arrTransmisiones(indiceCliente, indiceElemento).idEstadoTrs = EstadoTrs.TERMINADO_ERROR
            End If
            Return False
        End Try

    End Function
    ''' <summary>
    ''' String overload. Its request setup and result rules are the same as in the byte-array
    ''' overload below, except that postData is first encoded with the system's ANSI code page. It
    ''' returns the result code and sets sMensaje to a description that the caller logs and stores.
    ''' A request that gets no response at all is reported as a timeout.
    ''' </summary>
    Private Function HttpMethodPost(ByVal postUrl As String, ByVal postData As String, ByVal proxyServer As System.Net.IWebProxy, ByVal user As String, ByVal password As String, ByVal my_var_header As String, ByRef sMensaje As String) As Integer

        Dim enc As System.Text.Encoding
        Dim iResultado As Integer
        Dim objStreamWriter As IO.Stream = Nothing
        Dim objWebRequest As System.Net.HttpWebRequest = Nothing
        Dim objResponse As System.Net.HttpWebResponse = Nothing
        Dim objBinReader As IO.BinaryReader = Nothing
        Dim indice As Short
        '!!!!!!!!Verificar http para saber si es enviado sin errores.
        Dim HttpStatusCode As Integer
        Dim fs As System.IO.FileStream = Nothing
        ' enc decodes the response body with the ANSI default. The UTF-8 encoding given to the
        ' BinaryReader plays no part, because ReadBytes does not decode.
        enc = Encoding.Default
        iResultado = 0

        Dim vectorparameter() As String
        Dim sHtmlRespuesta As String = ""
        Dim nLeido As Integer
        Dim strBody As String
        Try
            Dim datanew() As Byte
            Dim buffer As Byte()
            datanew = Nothing

            ' Both settings live in ServicePointManager and apply to the whole process, so they
            ' also affect other threads' requests. TLS 1.2 becomes the only protocol offered.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            If IsNothing(proxyServer) Then
                Try
                    System.Net.ServicePointManager.Expect100Continue = False
                Catch ex As Exception
                    WriteLogThread(FicheroLog, " Error: " & ex.ToString & "HttpMethodPost, URL: " & postUrl, 0, Me.NivelTrace)
                End Try
            End If

            Try
                objWebRequest = System.Net.WebRequest.Create(postUrl)
            Catch ex As Exception
                WriteLogThread(FicheroLog, "ERROR: URL NO Valida:  " & postUrl, 0, Me.NivelTrace)
                ' A URL that WebRequest.Create rejects returns at once with MAL_FICHERO. The
                ' Finally block still runs, with no response object.
                iResultado = Resultados.MAL_FICHERO
                sMensaje = "ERROR: HttpMethodPost, URL NO Validaa:  " & postUrl
                Return iResultado
            End Try
            objWebRequest.Method = "POST"
            ' This is the default content type. The EVTETIA_XML and PRISA_XML branches replace
            ' it.
            objWebRequest.ContentType = "text/xml"
            ' Nothing means no proxy at all, and the same Nothing is what triggered the
            ' Expect100Continue change above.
            objWebRequest.Proxy = proxyServer
            ' Credentials are offered only under the Basic scheme, keyed by the post URL.
            Dim miCredencial As New System.Net.NetworkCredential(user, password)
            Dim miCashe As New System.Net.CredentialCache()
            miCashe.Add(New Uri(postUrl), "Basic", miCredencial)
            objWebRequest.Credentials = miCashe
            ' The string is converted with the system's ANSI code page before sending.
            datanew = System.Text.Encoding.Default.GetBytes(postData)

            Select Case TipoProtocolo
                ' EVTETIA_XML is sent over HTTP/1.1 without keep-alive as a form post, and no
                ' ContentLength is set in this branch.
                Case TipoProto.HTTP_EVTETIA_XML
                    objWebRequest.ProtocolVersion = System.Net.HttpVersion.Version11
                    objWebRequest.Host = GetHostFromUrl(postUrl)
                    objWebRequest.KeepAlive = False
                    objWebRequest.ContentType = "application/x-www-form-urlencoded"

                Case TipoProto.HTTP_PRISA_XML
                    objWebRequest.ProtocolVersion = System.Net.HttpVersion.Version11
                    objWebRequest.Host = GetHostFromUrl(postUrl)
                    ' PRISA_XML sets ContentLength from the encoded body length, passed as trimmed
                    ' text and converted back to a number by the property.
                    objWebRequest.ContentLength = Trim(datanew.Length)
                    objWebRequest.KeepAlive = False
                    objWebRequest.ContentType = "multipart/form-data; boundary=AaB03x"

                ' Every other protocol, including COPA_SIMPLE and EVTETIA_FILE, gets the fixed
                ' UserAgent and the '#'-separated headers. Each piece must be a full "Name: value"
                ' line; for example "A: 1#B: 2" adds two headers. An empty my_var_header still
                ' yields one empty piece, which is passed to Headers.Add.
                Case Else

                    objWebRequest.UserAgent = "User-Agent:Mozilla/5.0 (EC; Redhat; Linux x86_64; Elvitra; rv:42.0) Firefox/42.0"
                    vectorparameter = Split(my_var_header, "#", , CompareMethod.Binary)
                    For indice = 0 To UBound(vectorparameter)
                        objWebRequest.Headers.Add(vectorparameter(indice))
                    Next
                    objWebRequest.ContentLength = datanew.Length

            End Select

            ' The body is written in one call and the stream is closed before GetResponse.
            objStreamWriter = objWebRequest.GetRequestStream()

            objStreamWriter.Write(datanew, 0, datanew.Length)

            objStreamWriter.Close()
            objStreamWriter = Nothing

            ' For error statuses GetResponse throws a WebException; other statuses, such as 202,
            ' continue to the read loop.
            objResponse = CType(objWebRequest.GetResponse(), System.Net.HttpWebResponse)

            objBinReader = New System.IO.BinaryReader(objResponse.GetResponseStream, System.Text.Encoding.UTF8)

            nLeido = 0

            sHtmlRespuesta = ""

            ' Reads the body 4096 bytes at a time until ReadBytes returns an empty array at the
            ' end of the stream. Each chunk is decoded on its own with enc.
            Do While True
                buffer = objBinReader.ReadBytes(4096)
                If buffer.Length = 0 Then
                    Exit Do
                Else
                    sHtmlRespuesta &= enc.GetString(buffer)
                    nLeido += buffer.Length
                End If
            Loop
        Catch ex As System.Net.WebException
            WriteLogThread(FicheroLog, " Error: " & ex.ToString & "HttpMethodPost, URL: " & postUrl, 0, Me.NivelTrace)
            ' For an HTTP error status, the exception carries the response, and the Finally block
            ' then evaluates its status code. The body of that response is never read, so
            ' sHtmlRespuesta stays empty.
            objResponse = ex.Response
        Catch ex As Exception
            sMensaje = "URL: " & postUrl & ". Cod error: " & ex.ToString
            WriteLogThread(FicheroLog, sMensaje, 0, Me.NivelTrace)
            ' Any other exception sets MAL_FICHERO. If a response had already been obtained, the
            ' Finally block replaces that result with one derived from the response.
            iResultado = Resultados.MAL_FICHERO
            sMensaje = "ERROR: HttpMethodPost, Cod. err:  " & ex.ToString
        Finally
            If Not IsNothing(objResponse) Then
                HttpStatusCode = objResponse.StatusCode
                ' sMensaje is overwritten with the status and body whenever a response exists,
                ' replacing any message set in the Catch blocks.
                sMensaje = "URL: " & postUrl & ". Cod. Respuesta Http:" & Trim(objResponse.StatusCode) & ". Http Status Description: " & Trim(objResponse.StatusDescription) & ". Respuesta app: " & sHtmlRespuesta
                objResponse.Close()
                WriteLogThread(FicheroLog, sMensaje, 1, Me.NivelTrace)
                ' Success needs no "ERROR" in the first 20 characters of the body, plus either
                ' "OK" anywhere in it (in any case) or status 200 or 201. For example, 200 with
                ' "Error: x" gives MAL_MENSAJE_200_EN_CUERPO, 202 with "Accepted OK" gives EXITO,
                ' and 500 with its unread body gives MAL_FICHERO.
                strBody = Mid(sHtmlRespuesta, 1, 20)
                '! MUY IMPORTANTE hay que verificar si alguna palabra clave de error aparece en la respuesta Html porque
                'algunos clientes muestran errores en el cuerpo de la respuesta pero llega un httcode 200.
                ' uso la sMensaje para tenerlo si sale

                If InStr(UCase(strBody), "ERROR") = 0 And (Not InStr(UCase(sHtmlRespuesta), "OK") = 0 Or HttpStatusCode = 201 Or HttpStatusCode = 200) Then
                    iResultado = Resultados.EXITO

                Else
                    If Not HttpStatusCode = 200 Then
                        iResultado = Resultados.MAL_FICHERO
                    Else
                        iResultado = Resultados.MAL_MENSAJE_200_EN_CUERPO
                    End If
                    WriteLogThread(FicheroLog, "ERROR, respuesta de la aplicación remota: " & sHtmlRespuesta & ". url: " & postUrl, 0, Me.NivelTrace)
                End If

            Else
                ' With no response and iResultado still 0, the failure is reported with the
                ' timeout text and MAL_FICHERO, whatever the actual cause, such as a refused
                ' connection.
                If iResultado = 0 Then
                    WriteLogThread(FicheroLog, "ERROR: Timeout, tiempo de espera:  " & Trim(TiempoEsperaRespuestaHTTP) & " mls. URL: " & postUrl, 0, Me.NivelTrace)
                    iResultado = Resultados.MAL_FICHERO
                    sMensaje = "ERROR: Timeout, tiempo de espera:  " & Trim(TiempoEsperaRespuestaHTTP) & " mls"
                End If

            End If

        End Try

        Return iResultado

    End Function
    ''' <summary>
    ''' Byte-array overload, which Transmitir uses for every HTTP protocol. postData is sent
    ''' unchanged, and the request setup, response reading and result rules match the string
    ''' overload above.
    ''' </summary>
    Private Function HttpMethodPost(ByVal postUrl As String, ByVal postData() As Byte, ByVal proxyServer As System.Net.IWebProxy, ByVal user As String, ByVal password As String, ByVal my_var_header As String, ByRef sMensaje As String) As Integer
        'Igual que la anterior, pero en postdata es una cadena de byte
        Dim enc As System.Text.Encoding
        Dim iResultado As Integer
        Dim objStreamWriter As IO.Stream = Nothing
        Dim objWebRequest As System.Net.HttpWebRequest = Nothing
        Dim objResponse As System.Net.HttpWebResponse = Nothing
        Dim objBinReader As IO.BinaryReader = Nothing
        Dim indice As Short
        '!!!!!!!!Verificar http para saber si es enviado sin errores.
        Dim HttpStatusCode As Integer
        Dim fs As System.IO.FileStream = Nothing
        enc = Encoding.Default
        iResultado = 0

        Dim vectorparameter() As String
        Dim sHtmlRespuesta As String = ""
        Dim nLeido As Integer
        Dim strBody As String
        Try
            Dim datanew() As Byte
            Dim buffer As Byte()
            datanew = Nothing

            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            If IsNothing(proxyServer) Then
                Try
                    System.Net.ServicePointManager.Expect100Continue = False
                Catch ex As Exception
                    WriteLogThread(FicheroLog, " Error: " & ex.ToString & "HttpMethodPost, URL: " & postUrl, 0, Me.NivelTrace)
                End Try
            End If

            Try
                objWebRequest = System.Net.WebRequest.Create(postUrl)
            Catch ex As Exception
                WriteLogThread(FicheroLog, "ERROR: URL NO Valida:  " & postUrl, 0, Me.NivelTrace)
                iResultado = Resultados.MAL_FICHERO
                sMensaje = "ERROR: HttpMethodPost, URL NO Validaa:  " & postUrl
                Return iResultado
            End Try
            objWebRequest.Method = "POST"
            objWebRequest.ContentType = "text/xml"
            objWebRequest.Proxy = proxyServer
            Dim miCredencial As New System.Net.NetworkCredential(user, password)
            Dim miCashe As New System.Net.CredentialCache()
            miCashe.Add(New Uri(postUrl), "Basic", miCredencial)
            objWebRequest.Credentials = miCashe
            ' The caller's array is used as it is, so its encoding is whatever Transmitir chose:
            ' raw file bytes, ANSI text or UTF-8 text.
            datanew = postData

            Select Case TipoProtocolo
                Case TipoProto.HTTP_EVTETIA_XML
                    objWebRequest.ProtocolVersion = System.Net.HttpVersion.Version11
                    objWebRequest.Host = GetHostFromUrl(postUrl)
                    objWebRequest.KeepAlive = False
                    objWebRequest.ContentType = "application/x-www-form-urlencoded"

                Case TipoProto.HTTP_PRISA_XML
                    objWebRequest.ProtocolVersion = System.Net.HttpVersion.Version11
                    objWebRequest.Host = GetHostFromUrl(postUrl)
                    objWebRequest.ContentLength = Trim(datanew.Length)
                    objWebRequest.KeepAlive = False
                    objWebRequest.ContentType = "multipart/form-data; boundary=AaB03x"
                Case Else
                    objWebRequest.UserAgent = "User-Agent:Mozilla/5.0 (EC; Redhat; Linux x86_64; Elvitra; rv:42.0) Firefox/42.0"
                    vectorparameter = Split(my_var_header, "#", , CompareMethod.Binary)
                    For indice = 0 To UBound(vectorparameter)
                        objWebRequest.Headers.Add(vectorparameter(indice))
                    Next
                    objWebRequest.ContentLength = datanew.Length

            End Select

            objStreamWriter = objWebRequest.GetRequestStream()

            objStreamWriter.Write(datanew, 0, datanew.Length)

            objStreamWriter.Close()
            objStreamWriter = Nothing

            objResponse = CType(objWebRequest.GetResponse(), System.Net.HttpWebResponse)

            objBinReader = New System.IO.BinaryReader(objResponse.GetResponseStream, System.Text.Encoding.UTF8)

            nLeido = 0

            sHtmlRespuesta = ""

            Do While True
                buffer = objBinReader.ReadBytes(4096)
                If buffer.Length = 0 Then
                    Exit Do
                Else
                    sHtmlRespuesta &= enc.GetString(buffer)
                    nLeido += buffer.Length
                End If
            Loop
        Catch ex As System.Net.WebException
            WriteLogThread(FicheroLog, " Error: " & ex.ToString & "HttpMethodPost, URL: " & postUrl, 0, Me.NivelTrace)
            objResponse = ex.Response
        Catch ex As Exception
            sMensaje = "URL: " & postUrl & ". Cod error: " & ex.ToString
            WriteLogThread(FicheroLog, sMensaje, 0, Me.NivelTrace)
            iResultado = Resultados.MAL_FICHERO
            sMensaje = "ERROR: HttpMethodPost, Cod. err:  " & ex.ToString
        Finally
            If Not IsNothing(objResponse) Then
                HttpStatusCode = objResponse.StatusCode
                sMensaje = "URL: " & postUrl & ". Cod. Respuesta Http:" & Trim(objResponse.StatusCode) & ". Http Status Description: " & Trim(objResponse.StatusDescription) & ". Respuesta app: " & sHtmlRespuesta
                objResponse.Close()
                WriteLogThread(FicheroLog, sMensaje, 1, Me.NivelTrace)
                ' Same result rule as the string overload, and Transmitir treats only 0 as
                ' success.
                strBody = Mid(sHtmlRespuesta, 1, 20)
                '! MUY IMPORTANTE hay que verificar si alguna palabra clave de error aparece en la respuesta Html porque
                'algunos clientes muestran errores en el cuerpo de la respuesta pero llega un httcode 200.
                ' uso la sMensaje para tenerlo si sale

                If InStr(UCase(strBody), "ERROR") = 0 And (Not InStr(UCase(sHtmlRespuesta), "OK") = 0 Or HttpStatusCode = 201 Or HttpStatusCode = 200) Then
                    iResultado = Resultados.EXITO
                Else
                    If Not HttpStatusCode = 200 Then
                        iResultado = Resultados.MAL_FICHERO
                    Else
                        iResultado = Resultados.MAL_MENSAJE_200_EN_CUERPO
                    End If
                    WriteLogThread(FicheroLog, "ERROR, respuesta de la aplicación remota: " & sHtmlRespuesta & ". url: " & postUrl, 0, Me.NivelTrace)
                End If
            Else
                If iResultado = 0 Then
                    WriteLogThread(FicheroLog, "ERROR: Timeout, tiempo de espera:  " & Trim(TiempoEsperaRespuestaHTTP) & " mls. URL: " & postUrl, 0, Me.NivelTrace)
                    iResultado = Resultados.MAL_FICHERO
                    sMensaje = "ERROR: Timeout, tiempo de espera:  " & Trim(TiempoEsperaRespuestaHTTP) & " mls"
                End If
            End If

        End Try

        Return iResultado


    End Function

    ''' <summary>
    ''' Copies arrServicios(indiceElementoEnviar).Archivo into DirectorioTransmision under
    ''' nbServicio, overwriting an older copy. bActualizado is cleared only after the copy succeeds,
    ''' so a failed copy is tried again on the next attempt. On failure it logs the exception and
    ''' returns False.
    ''' </summary>
    Private Function CopiarFiheroADirTransmision() As Boolean

        'Copia el archivo de servicio al directorio de transmision
        Dim bRetorno As Boolean
        bRetorno = False
        Try
            My.Computer.FileSystem.CopyFile(RutaLocal(arrServicios(indiceElementoEnviar).Archivo), RutaLocal(Me.DirectorioTransmision & arrServicios(indiceElementoEnviar).nbServicio), True)
            arrTransmisiones(indiceCliente, indiceElementoEnviar).bActualizado = False
            bRetorno = True
        Catch ex As Exception
            WriteLogThread(Me.FicheroLog, ex.ToString, 0, Me.NivelTrace)
        End Try
        Return bRetorno
    End Function


    ''' <summary>
    ''' Builds one INSERT for Envios_Envios with 14 columns, whose values follow the same order as
    ''' the column list. The statement goes to GuardarResultadoEnFichero rather than the database,
    ''' so a send is recorded even without a connection. HoraFinEnvio fills HoraEnvio.
    ''' </summary>
    Private Sub ActualizarResultado(ByVal idCliente As Integer, ByVal idServicio As Integer, ByVal Servicio As String, ByVal idCompe As Integer, ByVal siglasProducto As String, ByVal HoraFinEnvio As String, ByVal HoraInicioEnvio As String, ByVal EnvioCorreo As Short, ByVal iTipoEnvio As Short, ByVal Resultado As Short, ByVal Respuesta As String, ByVal Maquina As String, ByVal FicheroEnviado As String, ByVal idFicheroEnviado As String, ByVal SobrePasoNumReintentos As Short)
        Try
            Dim SqlSentence As String = ""

            SqlSentence = "INSERT INTO Envios_Envios ("
            SqlSentence = SqlSentence & "idCliente,"
            SqlSentence = SqlSentence & "idServicio,"
            SqlSentence = SqlSentence & "Servicio,"
            SqlSentence = SqlSentence & "HoraEnvio,"
            SqlSentence = SqlSentence & "Resultado,"
            SqlSentence = SqlSentence & "TipoEnvio,"
            SqlSentence = SqlSentence & "HoraInicioEnvio,"
            SqlSentence = SqlSentence & "EnvioCorreo,"
            SqlSentence = SqlSentence & "Respuesta,"
            SqlSentence = SqlSentence & "Maquina,"
            SqlSentence = SqlSentence & "FicheroEnviado,"
            SqlSentence = SqlSentence & "idFicheroEnviado,"
            SqlSentence = SqlSentence & "idCompe,"
            SqlSentence = SqlSentence & "siglasProducto"
            SqlSentence = SqlSentence & ") VALUES ("
            ' Numeric values are written without quotes, and text values go inside single quotes
            ' after EscaparSQL.
            SqlSentence = SqlSentence & Trim(idCliente)
            SqlSentence = SqlSentence & "," & Trim(idServicio)
            SqlSentence = SqlSentence & ",'" & EscaparSQL(Trim(Servicio)) & "'"
            SqlSentence = SqlSentence & ",'" & EscaparSQL(HoraFinEnvio) & "'"
            SqlSentence = SqlSentence & "," & Trim(Resultado)
            SqlSentence = SqlSentence & "," & Trim(iTipoEnvio)
            SqlSentence = SqlSentence & ",'" & EscaparSQL(Trim(HoraInicioEnvio)) & "'"
            SqlSentence = SqlSentence & "," & Trim(EnvioCorreo)
            ' The response is flattened before escaping: ' becomes \, " gets a \ after it, CR and
            ' LF become '-', and a tab becomes a space. Removing line breaks keeps the statement
            ' on one line, which ActualizarResultadosGuardadosEnFichero needs because it reads one
            ' statement per line. For example, a'b becomes a\b and then, after EscaparSQL, a\\b.
            Dim sRespuesta As String = Replace(Respuesta, "'", "\")
            sRespuesta = Replace(sRespuesta, Chr(34), Chr(34) & "\")
            sRespuesta = Replace(sRespuesta, Chr(13), "-")
            sRespuesta = Replace(sRespuesta, Chr(10), "-")
            sRespuesta = Replace(sRespuesta, Chr(9), " ")
            SqlSentence = SqlSentence & ",'" & EscaparSQL(sRespuesta) & "'"
            SqlSentence = SqlSentence & ",'" & EscaparSQL(Trim(Maquina)) & "'"
            SqlSentence = SqlSentence & ",'" & EscaparSQL(Trim(FicheroEnviado)) & "'"
            SqlSentence = SqlSentence & ",'" & EscaparSQL(Trim(idFicheroEnviado)) & "'"
            SqlSentence = SqlSentence & "," & Trim(idCompe)
            SqlSentence = SqlSentence & ",'" & EscaparSQL(Trim(siglasProducto)) & "'"
            SqlSentence = SqlSentence & ")"

            Call GuardarResultadoEnFichero(Me.FicheroResultados, SqlSentence, Me.FicheroLog)

        Catch ex As Exception
            WriteLogThread(Me.FicheroLog, ex.ToString, 0, Me.NivelTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Doubles every backslash and then every single quote; for example it's\x becomes it''s\\x.
    ''' </summary>
    Friend Shared Function EscaparSQL(ByVal sValor As String) As String
        Return Replace(Replace(sValor, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Issues one FTP MakeDirectory on the full URI in dir, with the client's credentials. It
    ''' returns 0 when the server accepts and 1 otherwise, including for an invalid URI, with
    ''' sMensaje set from the exception message.
    ''' </summary>
    Private Function creaDirectorio(ByVal dir As String, ByRef sMensaje As String) As Integer
        Dim reqFTP As System.Net.FtpWebRequest
        Dim respFTP As System.Net.FtpWebResponse

        Try
            creaDirectorio = 0
            sMensaje = ""
            reqFTP = CType(System.Net.FtpWebRequest.Create(New Uri(dir)), System.Net.FtpWebRequest)

            reqFTP.Credentials = New System.Net.NetworkCredential(arrClientes(indiceCliente).FtpData.User, arrClientes(indiceCliente).FtpData.Pwd)
            reqFTP.Method = System.Net.WebRequestMethods.Ftp.MakeDirectory


            Try
                respFTP = CType(reqFTP.GetResponse(), System.Net.FtpWebResponse)
                respFTP.Close()
                WriteLogThread(Me.FicheroLog, "Directorio " & Trim(dir) & " creado.", 1, Me.NivelTrace)
            Catch ex As Exception
                sMensaje = ex.Message
                WriteLogThread(Me.FicheroLog, ex.Message, 0, Me.NivelTrace)
                creaDirectorio = 1
            End Try
        Catch ex As Exception
            sMensaje = ex.Message
            WriteLogThread(Me.FicheroLog, ex.Message, 0, Me.NivelTrace)
            creaDirectorio = 1
        End Try

    End Function
    Private Function subirFichero(ByVal fichero As String, ByVal ftpAdd As String, ByVal sport As String, ByVal sdir As String, ByVal ficheroDestino As String, ByRef sMensaje As String) As Integer

        Dim reqFTP As System.Net.FtpWebRequest
        Dim fShort As System.IO.FileInfo = New System.IO.FileInfo(RutaLocal(fichero))
        Dim fShortStream As System.IO.FileStream = Nothing
        Dim packetSize As Integer
        Dim chunk() As Byte
        Dim sizeRead As Integer
        Dim sMensajeSize As String
        Dim iErrorResp As Integer = 0
        Dim respFTP As System.Net.FtpWebResponse
        sMensaje = ""
        Dim myUri As String
        myUri = "ftp://" & ftpAdd


        If sport <> "" Then
            myUri = myUri & ":" & sport
        End If
        If sdir <> "" Then
            myUri = myUri & "/" & sdir
        End If

        myUri = myUri & "/" & ficheroDestino

        reqFTP = Nothing
        ' TLS = 1 installs AcceptAllCertifications as the process-wide validation callback,
        ' replacing any other callback.
        If arrClientes(indiceCliente).FtpData.TLS = 1 Then
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptAllCertifications
        End If

        Try
            reqFTP = CType(System.Net.FtpWebRequest.Create(New Uri(myUri)), System.Net.FtpWebRequest)
        Catch ex As Exception
            If Not IsNothing(reqFTP) Then reqFTP.Credentials = Nothing
            WriteLogThread(Me.FicheroLog, ex.Message, 0, Me.NivelTrace)
            sMensaje = ex.Message & ". " & ex.ToString
            iErrorResp = 1
            Return iErrorResp

        End Try
        Try
            reqFTP.Credentials = New System.Net.NetworkCredential(arrClientes(indiceCliente).FtpData.User, arrClientes(indiceCliente).FtpData.Pwd)
        Catch ex As Exception
            WriteLogThread(Me.FicheroLog, ex.Message, 0, Me.NivelTrace)
            sMensaje = ex.Message & ". " & ex.ToString
            iErrorResp = 1
        End Try
        reqFTP.KeepAlive = True

        If arrClientes(indiceCliente).FtpData.TLS = 1 Then
            reqFTP.EnableSsl = True
        End If

        ' Passive mode is used only when FtpPassive is exactly 1; any other value selects active
        ' mode.
        If arrClientes(indiceCliente).FtpData.FtpPassive = 1 Then
            reqFTP.UsePassive = True
        Else
            reqFTP.UsePassive = False
        End If

        reqFTP.Method = System.Net.WebRequestMethods.Ftp.UploadFile

        reqFTP.Proxy = Nothing

        reqFTP.UseBinary = True

        ' ContentLength is the local size, which is also the value the later size check compares
        ' against.
        reqFTP.ContentLength = fShort.Length
        reqFTP.Timeout = 120000
        packetSize = 2048

        ' VB array bounds are inclusive, so this array holds 2049 bytes, and each read fills at
        ' most the first 2048.
        chunk = New Byte(packetSize) {}
        ' Opened outside the Try, so if opening throws, the exception reaches Transmitir's
        ' handler.
        fShortStream = fShort.OpenRead()

        Dim objBinReader As IO.Stream


        Try
            objBinReader = reqFTP.GetRequestStream()
            ' Copies in 2048-byte reads until Read returns 0; for example, a 5000-byte file takes
            ' reads of 2048, 2048 and 904.
            sizeRead = fShortStream.Read(chunk, 0, packetSize)
            While (sizeRead <> 0)
                objBinReader.Write(chunk, 0, sizeRead)
                sizeRead = fShortStream.Read(chunk, 0, packetSize)
            End While
            ' Closing the request stream ends the upload. From here on the result is 0 unless the
            ' size check reports a mismatch.
            objBinReader.Close()
            fShortStream.Close()
            iErrorResp = 0
            sMensaje = "OK"
            reqFTP = Nothing
            Try
                ' A fresh request on the same URI asks the server for the stored size of the file.
                reqFTP = CType(System.Net.FtpWebRequest.Create(New Uri(myUri)), System.Net.FtpWebRequest)
            Catch ex As Exception
                reqFTP.Credentials = Nothing
                WriteLogThread(Me.FicheroLog, sMensaje, 0, Me.NivelTrace)
                Return iErrorResp
            End Try
            Try
                reqFTP.Credentials = New System.Net.NetworkCredential(arrClientes(indiceCliente).FtpData.User, arrClientes(indiceCliente).FtpData.Pwd)
            Catch ex As Exception
                WriteLogThread(Me.FicheroLog, sMensaje, 0, Me.NivelTrace)
                Return iErrorResp
            End Try
            'tamaño archvito
            Try
                reqFTP.KeepAlive = False
                reqFTP.Method = System.Net.WebRequestMethods.Ftp.GetFileSize
                respFTP = DirectCast(reqFTP.GetResponse, System.Net.FtpWebResponse)
                ' Mismatch example: 0 bytes remote against 5000 local sets the result to 1 and
                ' writes both sizes into the message.
                If Not respFTP.ContentLength = fShort.Length Then
                    iErrorResp = 1
                    sMensaje = "ERROR, Tamaño del archivo es distinto en destino y en origen. Tamaño en destino = " & Trim(respFTP.ContentLength) & ", tamaño en origen = " & Trim(fShort.Length)
                    WriteLogThread(Me.FicheroLog, sMensaje, 0, Me.NivelTrace)
                    If Not bEnviadoMensajeTamano0 Then
                        sMensajeSize = "Maquina: " & Maquina & ". Error enviando el archivo " & fichero & ". Hora: " & HoraFin
                        sMensajeSize = sMensajeSize & ". Datos de envio: Ftp Add = " & arrClientes(indiceCliente).FtpData.FtpAdd & ". Descripción del error: El tamaño del archivo en el directorio destino es 0 bytes. Resvisar si el modo (Active o Passive) del FTP"
                        bEnviadoMensajeTamano0 = True

                    End If

                End If
                respFTP.Close()
            Catch ex As Exception
                ' A failed size query is only logged, and the upload keeps its result of 0.
                WriteLogThread(Me.FicheroLog, ex.Message & ". " & ex.ToString, 0, Me.NivelTrace)

            End Try


        Catch ex As Exception
            ' A write failure closes the local file and returns 1 with the exception text.
            WriteLogThread(Me.FicheroLog, "Error: " & ex.Message & "FicheroDestino: " & myUri & ". ", 0, Me.NivelTrace)
            fShortStream.Close()
            sMensaje = ex.Message & ". " & ex.ToString
            iErrorResp = 1
        End Try

        Return iErrorResp
    End Function

    ''' <summary>
    ''' Asks the server for the timestamp of the object at the full URI dir. It returns True when
    ''' any response arrives, and False with a log line when the request throws, for example when
    ''' the object is missing. Request creation sits outside the Try, so an invalid URI throws to
    ''' the caller.
    ''' </summary>
    Private Function existeObjeto(ByVal dir As String) As Boolean
        Dim reqFTP As System.Net.FtpWebRequest
        reqFTP = CType(System.Net.FtpWebRequest.Create(New Uri(dir)), System.Net.FtpWebRequest)
        reqFTP.Credentials = New System.Net.NetworkCredential(arrClientes(indiceCliente).FtpData.User, arrClientes(indiceCliente).FtpData.Pwd)
        reqFTP.Method = System.Net.WebRequestMethods.Ftp.GetDateTimestamp
        If arrClientes(indiceCliente).FtpData.FtpPassive = 1 Then
            reqFTP.UsePassive = True
        Else
            reqFTP.UsePassive = False
        End If

        Dim respFTP As System.Net.FtpWebResponse

        Try
            respFTP = CType(reqFTP.GetResponse(), System.Net.FtpWebResponse)
            Return True
        Catch ex As Exception
            WriteLogThread(Me.FicheroLog, ex.Message, 0, Me.NivelTrace)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Certificate validation callback. It returns True only when sslPolicyErrors is None, so a
    ''' certificate with any chain or name problem is rejected.
    ''' </summary>
    Private Function AcceptAllCertifications(ByVal sender As Object, ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function
    ''' <summary>
    ''' Connects with a fixed private-key file, uploads one fixed local XML file under the same name
    ''' into the login directory, overwriting any existing file, and disconnects. It takes no
    ''' parameters, returns nothing, and lets every exception reach the caller.
    ''' </summary>
    Public Sub EnviarVisSFTP()
        Dim KeyFile As String
        Dim PassPhrase As String
        KeyFile = "C:\drasara\private.pem"
        PassPhrase = "<PASSPHRASE>"
        Dim key As New PrivateKeyFile(RutaLocal(KeyFile), PassPhrase)
        Dim cn As New PrivateKeyConnectionInfo("203.0.113.10", "usuario_sftp", ProxyTypes.Socks5, "", 0, "", "", key)
        Dim sftp As New SftpClient(cn)
        Dim mistreamwriter, mistream As System.IO.Stream
        sftp.Connect()
        mistreamwriter = New System.IO.FileStream(RutaLocal("c:archivo.txt"), IO.FileMode.Create)

        System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptAllCertifications
        mistream = System.IO.File.OpenRead(RutaLocal("c:\drasara\srml-23-2016-results.xml"))
        sftp.UploadFile(mistream, "srml-23-2016-results.xml", True)
        mistream.Close()
        mistreamwriter.Close()
        sftp.Disconnect()
        sftp.Dispose()


    End Sub
    ''' <summary>
    ''' Writes sTexto to the file, replacing any earlier content. Every error is swallowed, so the
    ''' caller cannot tell whether the write happened.
    ''' </summary>
    Private Sub WriteCertificate(ByVal sCertificateFile As String, ByVal sTexto As String)

        Try

            System.IO.File.WriteAllText(RutaLocal(sCertificateFile), sTexto)

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Uploads one local file over SFTP with password or key login, overwriting any remote file of
    ''' the same name. It returns 0 with sMensaje "OK", or 1 with the failing step named in
    ''' sMensaje. The client is disposed after a failed connect, after a failed upload and after
    ''' success.
    ''' </summary>
    Public Function subirFicheroViaSFTP(ByVal fichero As String, ByVal ftpAdd As String, ByVal port As String, ByVal sdir As String, ByVal ficheroDestino As String, ByRef sMensaje As String) As Integer
        'SFTP, subit un archivo a un log aseguro SSH
        Dim iErrResult As Integer = 0
        sMensaje = ""
        Try
            Dim coninfo As Renci.SshNet.ConnectionInfo
            Dim coninfo2 As Renci.SshNet.PasswordConnectionInfo
            Dim connectionmethod As PrivateKeyAuthenticationMethod
            Dim myUriFicheroDestinoFtp As String
            Dim File_priv_key As PrivateKeyFile

            Dim sftp As SftpClient
            ' iKey 0 logs in with user and password. Any other value loads
            ' <DiscoBase>\drasara\keys\<idCliente>.ppk (e.g. 42.ppk) with no passphrase, so that
            ' key file must not be encrypted.
            If arrClientes(indiceCliente).FtpData.iKey = 0 Then
                'sin certificado
                If Trim(port) <> "" Then
                    ' A blank port uses the constructor without a port, which connects on port 22.
                    ' Otherwise the text is converted to the port number, and a non-numeric value
                    ' ends in the outer handler with result 1.
                    coninfo2 = New Renci.SshNet.PasswordConnectionInfo(ftpAdd, port, arrClientes(indiceCliente).FtpData.User, arrClientes(indiceCliente).FtpData.Pwd)
                Else
                    coninfo2 = New Renci.SshNet.PasswordConnectionInfo(ftpAdd, arrClientes(indiceCliente).FtpData.User, arrClientes(indiceCliente).FtpData.Pwd)
                End If
                Try
                    sftp = New SftpClient(coninfo2)
                Catch ex As Exception
                    WriteLogThread(Me.FicheroLog, ex.Message, 0, Me.NivelTrace)

                    sMensaje = "subirFicheroViaSFTP, New SftpClient(conexion). " & ex.Message & ". " & ex.ToString
                    iErrResult = 1
                    Return iErrResult
                End Try
            Else
                'con certificado
                File_priv_key = New PrivateKeyFile(RutaLocal(DiscoBase & "\drasara\keys\" & Trim(arrClientes(indiceCliente).idCliente) & ".ppk"))
                connectionmethod = New PrivateKeyAuthenticationMethod(arrClientes(indiceCliente).FtpData.User, File_priv_key)
                If Trim(port) <> "" Then
                    coninfo = New Renci.SshNet.ConnectionInfo(ftpAdd, port, arrClientes(indiceCliente).FtpData.User, connectionmethod)
                Else
                    coninfo = New Renci.SshNet.ConnectionInfo(ftpAdd, arrClientes(indiceCliente).FtpData.User, connectionmethod)
                End If
                Try
                    sftp = New SftpClient(coninfo)

                Catch ex As Exception
                    WriteLogThread(Me.FicheroLog, ex.Message, 0, Me.NivelTrace)

                    sMensaje = "subirFicheroViaSFTP, New SftpClient(conexion). " & ex.Message & ". " & ex.ToString
                    iErrResult = 1
                    Return iErrResult
                End Try
            End If
            ' Remote path is dir/name, for example in/a.xml, or the bare name relative to the
            ' login directory when dir is empty.
            If sdir <> "" Then
                myUriFicheroDestinoFtp = sdir & "/" & ficheroDestino
            Else
                'Para raro, incoming no quiere directorio
                myUriFicheroDestinoFtp = ficheroDestino
            End If
            Try
                System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf AcceptAllCertifications
            Catch ex As Exception
                WriteLogThread(Me.FicheroLog, ex.Message, 0, Me.NivelTrace)
                sMensaje = "subirFicheroViaSFTP, ServicePointManager.ServerCertificateValidationCallback. " & ex.Message & ". " & ex.ToString
            End Try
            Try
                sftp.Connect()
            Catch ex As Exception
                WriteLogThread(Me.FicheroLog, ex.Message, 0, Me.NivelTrace)
                sMensaje = "subirFicheroViaSFTP, sftp.Connect. " & ex.Message & ". " & ex.ToString
                sftp.Dispose()
                iErrResult = 1
                Return iErrResult
            End Try

            ' The local file is opened only after a successful connect. A missing file ends in the
            ' outer handler with result 1.
            Dim mistream As System.IO.Stream = System.IO.File.OpenRead(RutaLocal(fichero))
            Try
                ' True lets the upload overwrite an existing remote file.
                sftp.UploadFile(mistream, myUriFicheroDestinoFtp, True)
            Catch ex As Exception
                WriteLogThread(Me.FicheroLog, ex.Message, 0, Me.NivelTrace)
                sMensaje = "subirFicheroViaSFTP, sftp.UploadFile. " & ex.Message & ". " & ex.ToString
                mistream.Close()
                sftp.Dispose()
                iErrResult = 1
                Return iErrResult
            End Try

            mistream.Close()

            sftp.Disconnect()

            sftp.Dispose()


        Catch ex As Exception
            WriteLogThread(Me.FicheroLog, ex.Message, 0, Me.NivelTrace)
            sMensaje = "subirFicheroViaSFTP. " & ex.Message & ". " & ex.ToString
            iErrResult = 1
            Return iErrResult
        End Try
        iErrResult = 0
        sMensaje = "OK"
        Return iErrResult
    End Function


    ''' <summary>
    ''' Appends one SQL statement as one line. A failure is logged to sLogfile together with the
    ''' statement text.
    ''' </summary>
    Public Sub GuardarResultadoEnFichero(ByVal FicheroResultados As String, ByVal SqlSentence As String, ByVal sLogfile As String)
        Dim sNombreFicheroResultados As String
        Dim sminutos As String
        sminutos = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & "_" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute)
        ' Results go to one file per hour and minute inside the folder named by sFechaHoy. For
        ' example, 14:05 gives RES_CLI_14_05.txt, and every client thread that writes during that
        ' minute appends to the same file, one thread at a time.
        sNombreFicheroResultados = DiscoBase & "\Drasara\log\" & sFechaHoy & "\RES_CLI_" & sminutos & ".txt"
        Try
            ' Locking on the class type serialises appends from all instances in the process, so
            ' lines written by different client threads never interleave.
            SyncLock GetType(ClassThread)
                System.IO.File.AppendAllText(RutaLocal(sNombreFicheroResultados), SqlSentence & vbCrLf)
            End SyncLock
        Catch ex As Exception
            WriteLogThread(sLogfile, "No se puede salvar el resultado en el archivo " & sNombreFicheroResultados & Err.ToString & " SentenciaSQL = " & SqlSentence, 0, Me.NivelTrace)
        End Try

    End Sub
    ''' <summary>
    ''' Replays a results file against odbcMySqlTH, one statement per line, only when the file
    ''' exists and bConexionMySqlTH is True. If every statement runs, the file is deleted; an empty
    ''' file has no statements and is deleted too. Errors outside the per-statement handler are
    ''' swallowed.
    ''' </summary>
    Public Sub ActualizarResultadosGuardadosEnFichero(ByVal sFicheroResultados As String, ByVal sLogfile As String)

        Try
            Dim odbcCommand As OdbcCommand
            Dim iResultAffected As Integer
            Dim bError As Boolean
            Dim vectorSentencia() As String
            Dim i As Integer
            If System.IO.File.Exists(RutaLocal(sFicheroResultados)) Then
                If bConexionMySqlTH Then
                    bError = False
                    vectorSentencia = System.IO.File.ReadAllLines(RutaLocal(sFicheroResultados))
                    For i = 0 To UBound(vectorSentencia)
                        ' A new command is made for each line. The affected-row count is not
                        ' checked, so a statement that touches 0 rows still counts as done.
                        odbcCommand = New OdbcCommand(vectorSentencia(i), odbcMySqlTH)
                        Try
                            iResultAffected = odbcCommand.ExecuteNonQuery()

                        Catch ex As Exception
                            WriteLogThread(sLogfile, "No se puede actualizar el resultado guardado en el archivo " & sFicheroResultados & Err.ToString & " SentenciaSQL = " & vectorSentencia(i), 0, Me.NivelTrace)
                            bError = True
                            ' The first failing statement stops the batch. The file is rewritten
                            ' with that statement and the ones after it, so statements already
                            ' executed do not run again on the next call.
                            Dim vectorPendiente(UBound(vectorSentencia) - i) As String
                            Array.Copy(vectorSentencia, i, vectorPendiente, 0, vectorPendiente.Length)
                            System.IO.File.WriteAllLines(RutaLocal(sFicheroResultados), vectorPendiente)
                            Exit Sub
                        End Try
                    Next
                    If Not bError Then
                        Try
                            ' A failed delete is ignored, so the same statements are still in the
                            ' file for the next call.
                            System.IO.File.Delete(RutaLocal(sFicheroResultados))
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If
        Catch ex As Exception
        End Try


    End Sub

End Class
