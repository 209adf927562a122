' Main prepares the transmitter: it refuses to run beside another instance, loads the working mode
' and mail settings, builds and cleans the working folders under c:, opens the database, sizes the
' transmission, service and client arrays, and records its version and activity. It then starts a
' 3-second timer and keeps the process running. All later work happens in the tick handler. On
' every second tick it opens the database if needed, looks for files to send, checks services and
' clients, and refreshes results and mail. It also watches for a stop order, and the process ends
' once no clients remain active. All state is shared through module-level globals.
Imports System.Data.Odbc
Imports System.Reflection

Module Mdl_Main

    Private WithEvents tmrTime As System.Timers.Timer

    <STAThread>
    Public Sub Main()

        bX64 = Environment.Is64BitProcess()
        bPlataformaDocker = ComprobarPlataformaEjecucion()
        Version = "Version:2022-05-09"
        TraceLevel = 0
        DiscoBase = "c:"
        DiscoConfiguracion = "c:"
        Dim VersionActual As String = My.Computer.Clock.LocalTime.Year.ToString("0000") & My.Computer.Clock.LocalTime.Month.ToString("00") & My.Computer.Clock.LocalTime.Day.ToString("00")
        ListaClientesSeleccionados = ""
        bConexionMySqlTH = False
        bConexionMySql = False
        iModoTrabajo = 2  ' bloqueamos el modo en local

        ' The log name is resolved before the instance check so that the "another instance"
        ' message can be written.
        FicheroLog = GetnbFicheroLog()

        ' The running process counts itself, so a count of 2 or more means a second copy is
        ' running, and End terminates this one at once.
        If Comprobar_Proceso_Ejecutandose("OE_TRANSMISOR_64") > 1 Then
            WriteLog("Hay otro ejecutandose, no continuo", 0)
            End
        End If
        iModoTrabajo = Leer_ModoTrabajo_XML()
        iModoEjecucion = 1
        Unidad_Servidor = "c:"
        DiscoConfiguracion = "c:"
        Nid_Usuario = 1
        Nivel_Usuario = 99


        Correo_Leer_Configuracion(4)
        Correo_ListaUsuariosReceptoresTrsDesatendido()

        Unidad_Servidor = "c:"


        DiscoBase = "c:"
        ' All paths derive from DiscoBase; with "c:" this gives "c:\Drasara\Transmitir\",
        ' "c:\Drasara\Online\" and so on.
        DirectorioTransmitir = DiscoBase & "\Drasara\Transmitir\"
        MaquinaDondeCogerArchivos = DiscoBase

        DirectorioOnLineElvitra = MaquinaDondeCogerArchivos & "\Drasara\Elvitra\Online\"
        DirectorioOnLineGs = MaquinaDondeCogerArchivos & "\Drasara\Online\"
        DirectorioOnLineDescriptores = MaquinaDondeCogerArchivos & "\Drasara\Transmitir\Desc\"

        NumMaxReintentos = 10

        CrearDirectoriosNecesarios(DiscoBase, "\Drasara\Transmitir\")
        CrearDirectoriosNecesarios(DiscoBase, "\Drasara\Online\")
        ' The second argument is 0 for the Transmitir tree (marked as all) and 8 for the log tree.
        BorrarRecorriendoDirectorios(DiscoBase & "\Drasara\Transmitir\", 0) '''' Todos
        BorrarRecorriendoDirectorios(DiscoBase & "\Drasara\log\", 8)
        NumMaxReintentos = 10
        TraceLevel = 0
        TiempoBucle = 3000
        bSoloClientesConPendientes = True

        bConexionMySql = AbrirBBDD("W", bX64)


        If bConexionMySql = True Then
            LeerConfiguracionBaseDeDatos(odbcMySql)
        End If
        idMaquina = CType(GetIdMaquinaMySql(Maquina), Integer)
        Maquina = Leer_Nombre_Maquina() '' CORRECTO
        ' The field is declared WithEvents, so assigning the new timer here attaches trmTime_Tick
        ' through its Handles clause.
        tmrTime = New System.Timers.Timer()

        tmrTime.Interval = 3000
        NumeroServiciosActivos = 0
        NumeroClientesActivos = 0

        bPararTransmisiones = False
        bSoloClientesConPendientes = False

        ' ReDim upper bounds are inclusive, so each dimension gets N+1 slots, while the
        ' initializers cover indexes 0 to N-1.
        ReDim arrTransmisiones(NumeroMaximoThreadsParaTransmitir, NumeroMaximoThreadsParaTransmitir)
        InicializarArrayTransmisiones(0, NumeroMaximoThreadsParaTransmitir - 1, 0, NumeroMaximoThreadsParaTransmitir - 1)

        ReDim arrServicios(NumeroMaximoThreadsParaTransmitir)
        InicializarArrayServicios(0, NumeroMaximoThreadsParaTransmitir - 1)
        ReDim arrClientes(NumeroMaximoThreadsParaTransmitir)
        InicializarArrayClientes(0, NumeroMaximoThreadsParaTransmitir - 1)
        NumeroMaximoClientes = NumeroMaximoThreadsParaTransmitir
        NumeroMaximoServicios = NumeroMaximoThreadsParaTransmitir

        Dim strParametros As String = "Parametros: " & vbCrLf
        If iModoTrabajo = 1 Then
            strParametros = strParametros & "MODO_TRABAJO = MODO_TRABAJO_EN_LOCAL " & vbCrLf
        Else
            strParametros = "MODO_TRABAJO = MODO_TRABAJO_EN_SERVIDOR " & vbCrLf
        End If
        WriteLog("Siguiente paso", 0)

        ContadorBusquedas = 0
        ContadorBusquedasEnvioRemotos = 0
        ContadorCambioDia = 0
        ContadorBusquedas = 0


        ' A folder creation or cleanup failure is only logged, so startup goes on.
        Try
            CrearDirectoriosNecesarios("c:", "\Drasara\Transmitir\Desc\")
            BorrarAntiguos(DirectorioOnLineDescriptores)
            CrearDirectoriosNecesarios("c:", "\Drasara\Elvitra\Online\")
            BorrarAntiguos(DirectorioOnLineElvitra)
            CrearDirectoriosNecesarios("c:", "\Drasara\Online\")
            BorrarAntiguos(DirectorioOnLineGs)
        Catch ex As Exception
            WriteLog(ex.ToString, 0)
        End Try


        strParametros = vbCrLf & vbTab & "Parametros: ModoTrabajo = " & Trim(iModoTrabajo) & ", ModoEjecucion =" & Trim(iModoEjecucion)
        strParametros = strParametros & vbCrLf & vbTab & vbTab & "DirectorioOnline = " & DirectorioOnLineGs
        strParametros = strParametros & vbCrLf & vbTab & vbTab & "Nº de reintentos = " & Trim(NumMaxReintentos)

        strParametros = strParametros & vbCrLf & vbTab & vbTab & "MaquinaDondeCogerArchivos =" & Trim(MaquinaDondeCogerArchivos)
        strParametros = strParametros & vbCrLf & vbTab & vbTab & "Lista de correos =" & Trim(ListaDireccionesCorreo)

        WriteLog("Arranca OeTransmisor:" & strParametros, 0)

        WriteLog("ActualizarActividad", 0)

        ' The connection is closed again after recording, and the tick handler reopens it on
        ' demand.
        If bConexionMySql = False Then bConexionMySql = AbrirBBDD("W", bX64)
        If bConexionMySql = True Then
            Call GrabarVersionProgrma(odbcMySql)
            ' The PARADO record key uses the upper-cased machine name, while the activity key uses
            ' the name as returned.
            Call BorrarRegistroParado(odbcMySql, "PARADO-TRS-" & UCase(My.Computer.Name))
            Call ActualizarActividad(odbcMySql, "TRS-" & My.Computer.Name)
            Call CerrarBBDD()
        End If


        ' The interval counts ticks. At 40, remote searches happen about every 40 ticks (roughly 2
        ' minutes at 3 s each).
        INTERVALO_LENTO_BUSQUEDA_TRANSMISIONES_REMOTAS = 40
        IntervaloBusquedaEnviosRemotos = INTERVALO_LENTO_BUSQUEDA_TRANSMISIONES_REMOTAS


        ' The Handles clause attaches the tick handler; the timer starts only after all state is
        ' set. Application.Run keeps the process alive without a form until End is called.

        tmrTime.Start()
        System.Windows.Forms.Application.Run()


    End Sub


    Private Sub trmTime_Tick(ByVal sender As System.Object, ByVal e As EventArgs) Handles tmrTime.Elapsed

        tmrTime.Enabled = False
        ' True means the connection is closed at the end of the pass. It becomes False only while
        ' clients are active, so the connection stays open between busy passes.
        Dim bHuboTransmisiones As Boolean = True

        Try

            ContadorBusquedas = ContadorBusquedas + 1
            ContadorBusquedasEnvioRemotos = ContadorBusquedasEnvioRemotos + 1
            ContadorCambioDia = ContadorCambioDia + 1
            ' Work runs only on every second tick: the counter goes 1 (skip) then 2 (reset and
            ' run).
            If (ContadorBusquedas >= 2) Then
                ContadorBusquedas = 0

                If CheckIfNeededOpenDatabase() = True Then

                    If bConexionMySql = False Then bConexionMySql = AbrirBBDD("W", bX64)
                    If bConexionMySql = True Then

                        If bPararTransmisiones = False Then
                            Call BuscarArchivosGS()
                            ' This counter grows on every tick but is checked only on working
                            ' passes. With interval 40 it first qualifies at tick 40; with
                            ' interval 2 it qualifies on every working pass.
                            If ContadorBusquedasEnvioRemotos >= IntervaloBusquedaEnviosRemotos Then
                                Call BuscarArchivosRemotos()
                                ContadorBusquedasEnvioRemotos = 0
                            End If
                        End If

                        Call CheckServiciosTransmitiendose_NA()
                        Call CheckClientesExistentes_NA()

                        ' A stop order ends the process only once no client is active. Otherwise
                        ' idle passes fall back to the slow remote-search interval.
                        If NumeroClientesActivos = 0 Then
                            If bPararTransmisiones = True Then
                                WriteLog("trmTime_Tick, Orden de parar desde Menu, o base de datos", 0)
                                End
                            Else
                                IntervaloBusquedaEnviosRemotos = INTERVALO_LENTO_BUSQUEDA_TRANSMISIONES_REMOTAS
                                bHuboTransmisiones = True
                            End If
                        Else
                            ' Active clients speed remote searches up to every working pass and
                            ' keep the connection open.
                            IntervaloBusquedaEnviosRemotos = 2
                            bHuboTransmisiones = False
                        End If

                        ActualizarResultadosDesdeTexto()
                        ActualizarCorreosDesdeTexto()
                        If NumeroServiciosActivos > 0 And NumeroClientesConArchivosPendientes = 0 Then

                        End If
                        If bPararTransmisiones = False Then

                            ComprobarSiParar()
                            If bPararTransmisiones = True Then
                                Call PararLasTransmisiones()
                            Else
                                Call ActualizarActividad(odbcMySql, "TRS-" & My.Computer.Name)
                            End If

                        End If

                        ' ContadorCambioDia counts every tick but is tested only on even ones, so
                        ' this block runs at about tick 602, roughly half an hour.
                        If ContadorCambioDia > 600 Then
                            ContadorCambioDia = 0
                            Dim bCambio As Boolean
                            bCambio = ComprobarSiCambioDeLog()
                            If bCambio = True Then
                                BorrarRecorriendoDirectorios(DiscoBase & "\Drasara\log\", 8)
                                BorrarRecorriendoDirectorios(DiscoBase & "\Drasara\Transmitir", 8)
                            End If
                        End If
                        If bHuboTransmisiones = True Then Call CerrarBBDD()
                    Else
                        ' The failed open is logged at level 1, and the next working pass tries
                        ' again.
                        WriteLog("trmTime_Tick, NO HAY CONEXION A LA BASE DE DATOS. Se estan perdiendo resultados de envios.", 1)
                    End If
                End If
            End If
        Catch ex As Exception
            ' Exceptions are caught here so that the timer is always re-enabled below.
            WriteLog("trmTime_Tick, Err: " & ex.ToString, 0)
        End Try
        tmrTime.Enabled = True

    End Sub


End Module
