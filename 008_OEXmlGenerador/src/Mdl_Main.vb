' Entry point for a windowless background process that runs one tennis import/export cycle on a
' timer. Main sets the shared globals and exits at once if another generator process is found. It
' then reads the command line, loads database, OMO, mail and log-upload settings, and creates the
' working folders on c:. It starts a System.Timers.Timer and keeps the process alive with
' Application.Run. Each tick disables the timer, prunes old logs when the log changes, and opens
' the database. It then runs the tennis work or records inactivity, closes the database and
' re-enables the timer, so ticks do not overlap.
Imports System.Threading
Imports System.Timers
Imports System.Windows.Forms
Imports System
Imports System.Runtime.InteropServices ' Necessario para llamar a las API para pausar la app.
Imports OE_Xml_Generador.Mdl_Funciones
Imports OE_Xml_Generador.Mdl_Funciones_Comunes
Imports OE_Xml_Generador.Mdl_OMO_Tenis
Imports OE_Xml_Generador.Modulos_Connection_String

Module Mdl_Main

    ''' <summary>
    ''' Kept at module level so ElapsedTimer can switch it off and back on.
    ''' </summary>
    Private tmrTime As System.Timers.Timer

    <STAThread>
    Sub Main()
        Version = "Version:2022-06-02.v33"
        bX64 = Environment.Is64BitProcess

        bPlataformaDocker = ComprobarPlataformaEjecucion()

        iModoTrabajo = Mdl_Globales.MODO_TRABAJO_EN_SERVIDOR
        FicheroLog = GetnbFicheroLog()

        ' A count above 1 for either the 32-bit or the 64-bit process name is treated as another
        ' running copy, and End stops this process at once. Or evaluates both counts.
        If Comprobar_Proceso_Ejecutandose("OE_XML_GENERADOR_32") > 1 Or
            Comprobar_Proceso_Ejecutandose("OE_XML_GENERADOR_64") > 1 Then
            WriteLog("Hay otro proceso ejecutandose, no continuo.")
            End
        End If

        bPrimeraVez = True

        iModoTrabajo = CShort(Leer_ModoTrabajo_XML())

        DirectorioOnline = "REMOTO"
        Unidad_Online = Trim(My.Computer.Clock.LocalTime.Millisecond Mod 100)

        TiempoBucle = TIEMPO_BUCLE_TIMER

        Dim lsCommand As String

        ' Arguments look like MODOTRABAJO=1&DIR_ONLINE=X&TIEMPO_BUCLE=30. Keys are upper-cased but
        ' not trimmed, values are trimmed, and unknown keys are ignored.
        lsCommand = Microsoft.VisualBasic.Interaction.Command()

        If Trim(lsCommand) <> "" Then

            Dim Args() As String
            Dim ArgsCommand() As String
            Dim i As Short
            Dim Parametro As String

            Args = Split(lsCommand, "&")

            For i = 0 To UBound(Args)
                ArgsCommand = Split(Args(i), "=")
                Parametro = UCase(ArgsCommand(0))
                Select Case Parametro
                    Case "MODOTRABAJO"
                        iModoTrabajo = CShort(Trim(ArgsCommand(1)))
                    Case "DIR_ONLINE"
                        DirectorioOnline = Trim(ArgsCommand(1))
                    Case "TIEMPO_BUCLE"
                        ' A non-numeric value leaves the default 120000 in place, while
                        ' TIEMPO_BUCLE=45 becomes 45000 ms.
                        If IsNumeric(Trim(ArgsCommand(1))) Then
                            TiempoBucle = CInt(Trim(ArgsCommand(1))) * 1000
                        End If
                End Select
            Next i

        End If

        If UCase(DirectorioOnline) <> "REMOTO" Then
            Unidad_Online = "c:"
        End If

        LeerConfiguracionBaseDeDatos()

        bEnviadoLoDeInicioDia = False

        ContadorResultados = 0
        ContadorTiempo = 0

        bGenerarCR3 = False

        ' Folders are always created on "c:", whatever DiscoLocal holds.
        CrearDirectoriosNecesarios("c:", DIR_FLASH)

        CrearDirectoriosNecesarios("c:", DIR_TMP)

        CrearDirectoriosNecesarios("c:", "\Infofutbol\Tenis")

        CrearDirectoriosNecesarios("c:", "\Infofutbol\OnLine\")

        CrearDirectoriosNecesarios("c:", "\Infofutbol\Tenis\")

        PathArchivos = "c:\Infofutbol\Tenis\"

        OMO_Sacar_Configuracion()

        Correo_Leer_Configuracion(3)
        Leer_Configuracion_EnvioLogs()
        ' On the test platform the test requests are queued once, before the first tick.
        If bPlataformaDocker Then PruebasRelacionadasConDocker(odbcMySQL)

        ' The first tick fires only after one full interval, not at startup.
        tmrTime = New System.Timers.Timer()
        tmrTime.Interval = TiempoBucle

        AddHandler tmrTime.Elapsed, AddressOf ElapsedTimer
        tmrTime.Start()
        ' With no form, this message loop only keeps Main alive, while Elapsed runs on thread-pool
        ' threads.
        Application.Run()

    End Sub

    Public Sub ElapsedTimer(sender As Object, args As ElapsedEventArgs)

        ' Disabling first stops a slow tick from overlapping the next one. The final Try turns the
        ' timer back on after any exception, but not after End.
        tmrTime.Enabled = False

        Dim bCambioLog As Boolean

        Try
            ' Log pruning has its own Try, so a failure there still lets the database work run.
            bCambioLog = ComprobarSiCambioDeLog()

            If bCambioLog Then
                ' These calls have their own Try so a failure here is logged and the rest of
                ' the tick still runs.
                BorrarRecorriendoDirectorios("c:\infofutbol\log", 20)
                BorrarRecorriendoDirectorios("c:\infofutbol\Flash", 20)
            End If
        Catch ex As Exception
            WriteLog("ElapsedTimer, Err = " & ex.ToString)
        End Try

        Try

            ' If the database cannot be opened, the tick does nothing further and bPrimeraVez
            ' stays True for the next attempt.
            If AbrirBBDD("W", bX64) Then
                If bPrimeraVez Then
                    bPrimeraVez = False
                    BorrarRegistroParado(odbcMySQL, "PARADO-GEX-" + UCase(My.Computer.Name))
                    GrabarVersionProgrma(odbcMySQL)
                End If

                ActualizarActividad("GEX-" + UCase(My.Computer.Name))
                Try
                    ComprobarEnviosPendientes()

                Catch ex As Exception
                    WriteLog("elapsed timer, err:" & ex.ToString)
                End Try

                If Not IsNothing(odbcMySQL) Then

                    ComprobarSiEnvioLogs()

                    ' A stop request closes the database and ends the process inside the tick, so
                    ' the timer is never re-enabled.
                    If ComprobarSiParar("GEX") Then
                        CerrarBBDD()
                        WriteLog("Orden de parar ejecutada.")
                        WriteLogTenis("Orden de parar ejecutada.")
                        End
                    End If

                    ' Only when this check passes does the tick download and send results.
                    ' Otherwise it just records inactivity under the same "IMP-TENIS" key.
                    If CheckIfEmpiezoACurrar(odbcMySQL, "IMP-TENIS") Then
                        Call EliminarInactividadTenis(odbcMySQL, "IMP-TENIS")
                        Call ActualizarActividadTenis(odbcMySQL, "IMP-TENIS")
                        Call DescargarResultadosTenis()

                        RealizarEnvios(odbcMySQL)

                        ' For example, a tick at 23:58 clears the flag, a tick at 00:01 updates
                        ' tournament dates and sends competitions, and a tick at 00:03 skips them.
                        ' If no qualifying tick falls in hour 0, that day's run is missed.
                        If My.Computer.Clock.LocalTime.Hour = 23 Then
                            bEnviadoLoDeInicioDia = False
                        End If

                        If My.Computer.Clock.LocalTime.Hour = 0 And bEnviadoLoDeInicioDia = False Then
                            ActualizarFechasTorneos(odbcMySQL, My.Computer.Clock.LocalTime.Year)
                            EnviarCMPTenis(odbcMySQL)
                            bEnviadoLoDeInicioDia = True
                        End If

                        ComprobarSiImpResultadosCorriendo(odbcMySQL)
                    Else
                        GrabarInactividadTenis(odbcMySQL, "IMP-TENIS")
                    End If

                    ' The connection is closed at the end of every tick and reopened by AbrirBBDD
                    ' on the next one.
                    CerrarBBDD()

                End If

            End If

        Catch ex As Exception
            WriteLog("ElapsedTimer, Err = " & ex.ToString)
        End Try

        Try
            tmrTime.Enabled = True
        Catch ex As Exception
            WriteLog("ElapsedTimer, ERR: " & ex.ToString)
        End Try

    End Sub


End Module
