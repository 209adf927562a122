' Runs a background job that reads its working mode and tick length, creates local import folders,
' calls EliminarParado for "IMP-RES", and then drives all work from a System.Timers.Timer kept
' alive by a form-less message loop. Each tick opens the database, may stop the process, and, if
' CheckIfEmpiezoACurrar allows, takes one branch: a calendar load when the clock crosses 08:00:00,
' a full results pass once ContadorTiempoResultados exceeds 5, or otherwise a live results pass.
' Module-level flags, counters and the TiempoAnterior/TiempoActual pair carry state between ticks.
Imports System.Data.Odbc
Imports System.Timers

Module Mdl_Main

    ''' <summary>
    ''' Kept at module level because ElapsedTimer switches this same timer off and back on around
    ''' its work.
    ''' </summary>
    Dim tmrTime As System.Timers.Timer


    Public Sub Main()
        Version = "Version:2022-05-31"

        ' bX64 is passed to every AbrirBBDD call, here and in ElapsedTimer.
        bX64 = Environment.Is64BitProcess
        bPlataformaDocker = ComprobarPlataformaEjecucion()


        ' Working mode is replaced at startup by Leer_ModoTrabajo_XML and may be replaced again by
        ' a MODOTRABAJO argument.
        iModoTrabajo = 2
        FicheroLog = GetnbFicheroLog()


        ' Para leer si hay otro proceso ejecutandose ....'
        Dim iRetorno = Comprobar_Proceso_Ejecutandose("OE_IMP_RESULTADOS_64")
        ' A count above 1 is only logged; startup goes on either way.
        If iRetorno > 1 Then
            WriteLog("Hay otro proceso ejecutandose, continuo.")
        End If
        '--------------------------------------------------



        Dim fecha As Date
        iModoTrabajo = Leer_ModoTrabajo_XML()
        fecha = My.Computer.Clock.LocalTime

        ' Only the last two digits of the current milliseconds are kept, so the value is 0 to 99;
        ' for example 537 ms gives 37.
        Unidad_Online = Trim(fecha.Millisecond Mod 100)
        ' Default tick is 60000 ms; a TIEMPO_BUCLE argument gives seconds, so TIEMPO_BUCLE=30
        ' yields 30000.
        TiempoBucle = 60000

        '-------------------- Verificos PARAMETROS DE ENTRADA ----------------

        Dim nb_Parametros = Command()

        'Quiero descomponer el string en trozos
        If Not Trim(nb_Parametros) = "" Then

            Dim trozos() As String
            Dim trozos_2() As String
            ' An argument string such as "MODOTRABAJO=1&TIEMPO_BUCLE=30" is split on "&" and each
            ' piece on "="; keys are compared in upper case and unknown keys are ignored.
            trozos = Split(nb_Parametros, "&")


            For i As Short = 0 To UBound(trozos)
                trozos_2 = Split(trozos(i), "=")
                Select Case UCase(trozos_2(0))
                    Case "MODOTRABAJO"
                        iModoTrabajo = Trim(trozos_2(1))
                    Case "TIEMPO_BUCLE"
                        ' A non-numeric TIEMPO_BUCLE leaves the 60000 ms default in place.
                        If IsNumeric(Trim(trozos_2(1))) Then
                            TiempoBucle = CInt(Trim(trozos_2(1))) * 1000
                        End If

                End Select

            Next i
        End If
        '----------------- Creo si no existen los dirdctorios necesarios ------------

        CrearDirectoriosNecesarios("c:", "\Drasara\Elvitra\Recibidos")
        ' The call above creates the folder that CargarArchivosF1_F3 later reads as
        ' c:\drasara\elvitra\recibidos; Windows paths ignore case, so both name the same folder.
        CrearDirectoriosNecesarios("c:", "\Drasara\Importar\")
        CrearDirectoriosNecesarios("c:", "\Drasara\Importar\Elvitra")
        CrearDirectoriosNecesarios("c:", "\Drasara\Importar\Elvitra\Recibidos")
        CrearDirectoriosNecesarios("c:", "\Drasara\Importar\SDAPI")
        CrearDirectoriosNecesarios("c:", "\Drasara\Importar\STATS")
        CrearDirectoriosNecesarios("c:", "\Drasara\Importar\GSM")

        '------------------- Inicio ------------------------------------------------

        bPrimeraVez = True
        ' bPrimeraVez makes the first working tick look up idCompeQuiniela.
        bEstoyTrabajando = False

        TiempoActual = ""

        ' Times are zero-padded "HH:mm:ss" strings, so plain string comparison orders them
        ' correctly, e.g. "07:59:40" <= "08:00:00" < "08:00:40".
        TiempoAnterior = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) + ":" +
                         String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) + ":" +
                         String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)


        ContadorTiempoResultados = 0
        ContadorTiempoResultadosDirecto = 0
        OMO_Sacar_Configuracion()

        Correo_Leer_Configuracion(3)

        ' Both user tags are built from the machine name plus "-IMP-RES-".
        usrModif = My.Computer.Name + "-IMP-RES-"
        usrAlta = My.Computer.Name + "-IMP-RES-"

        usrModifResult = My.Computer.Name + "-IMP-RES-"
        usrAltaResult = My.Computer.Name + "-IMP-RES-"

        ' Starting with bEnviadoLoDeInicioDia True means the midnight send stays off until the
        ' 22:00 send has run and set it back to False.
        bEnviadoLoDeInicioDia = True
        bEnviadoLoDelDia = False

        ' Taken again after the configuration reads, so the first tick compares against a time
        ' close to when the timer starts.
        TiempoAnterior = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) + ":" +
                             String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) + ":" +
                             String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)


        ' The connection is opened only for EliminarParado and closed at once; every tick opens
        ' its own.
        bConexionMySql = AbrirBBDD("W", bX64)
        If bConexionMySql Then

            EliminarParado(odbcMySQL, "IMP-RES")

            CerrarBBDD()

        End If


        tmrTime = New System.Timers.Timer
        ' The interval counts from re-enabling, because ElapsedTimer disables the timer during its
        ' work.
        tmrTime.Interval = TiempoBucle

        AddHandler tmrTime.Elapsed, AddressOf ElapsedTimer
        tmrTime.Start()
        ' Application.Run keeps the main thread alive; Elapsed is raised on thread-pool threads.
        System.Windows.Forms.Application.Run()

    End Sub

    '---------------------------------------------------------------------------------
    '-------------------------- ELAPSEDTIMER -----------------------------------------

    Public Sub ElapsedTimer(sender As Object, args As System.Timers.ElapsedEventArgs)
        Dim bEstadoConexion As Boolean
        Dim nb_Competiciones As String = ""

        Dim iFase As Integer

        iFase = 30

        ' Disabling first stops another tick from starting while this one is still working.
        tmrTime.Enabled = False
        Try

        bEstadoConexion = ComprobarSiCambioDeLog()

        ' When the log changes, the 22:00 flag is cleared and idCompeQuiniela is looked up again
        ' on this tick.
        If ComprobarSiCambioDeLog() Then
            bEnviadoLoDelDia = False
            bPrimeraVez = True
        End If

        ' Both counters advance on every tick, even when the database does not open.
        ContadorTiempoResultados = ContadorTiempoResultados + 1
        ContadorTiempoResultadosDirecto = ContadorTiempoResultadosDirecto + 1


        bConexionMySql = AbrirBBDD("W", bX64)
        If bConexionMySql Then

            If bPrimeraVez Then
                bPrimeraVez = False
                idCompeQuiniela = QUI_Sacar_id_Competicion(odbcMySQL, bConexionMySql)
            End If


            ' TiempoActual is only refreshed when the connection opens; otherwise the end of the
            ' tick copies its older value into TiempoAnterior.
            TiempoActual = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) + ":" +
                         String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) + ":" +
                         String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

            ' End terminates the whole process after closing the connection.
            If ComprobarSiParar() Then
                CerrarBBDD()
                WriteLog("Orden de parar ejecutada.")

                End
                WriteLog("Instruccion 'End' y sigue.")


            End If

            ' bGenerarQuiniela is cleared on each working tick, so a quiniela is generated only if
            ' something in this same tick sets it to True.
            If CheckIfEmpiezoACurrar(odbcMySQL, "IMP-RES") Then
                bGenerarQuiniela = False
                EliminarInactividad(odbcMySQL, "IMP-RES")
                ActualizarActividad(odbcMySQL, "IMP-RES")

                ' Fires once, on the tick that crosses 8 AM, e.g. previous "07:59:40" and current
                ' "08:00:40"; that tick skips the results passes.
                If TiempoAnterior <= "08:00:00" And TiempoActual > "08:00:00" Then


                    '-------------------------------------------------------------------------
                    ' A LAS 8 AM, carga los calendarios


                    WriteLog("Bucle de carga de calendarios (Elvitra, SDAPI, STATS y GSM)")

                    WriteLog("Carga de calendarios SDAPI")
                    ' Proveedor is reassigned before each loader, so the shared value matches the
                    ' step that follows.
                    Proveedor = 101
                    CargarCalendariosCompeticionesSDAPI3(10, iFase)


                    WriteLog("Carga de calendarios STATS")
                    Proveedor = 100
                    CargarCompeticionesStats(1, 10, iFase)


                    WriteLog("Descarga de calendarios de Elvitra")
                    Proveedor = 102


                    ' bConexionMySql is checked again right after this call, and file processing
                    ' is skipped when it is False.
                    BajarCalendariosElvitra(odbcMySQL, bConexionMySql)
                    If bConexionMySql Then


                        WriteLog("Procesa calendarios de Elvitra")

                        CargarArchivosF1_F3(1, "c:\drasara\elvitra\recibidos", iFase)
                    End If


                    WriteLog("Bucle de carga de calendarios (Elvitra, SDAPI y STATS), FIN")
                ElseIf ContadorTiempoResultados > 5 Then
                    '------------------------------------------------------------

                    ' BUSCA RESULTADOS ELVITRA, SDAPI Y STATS
                    Try


                        ' The counter is reset at the end of a completed pass, so with 60 s ticks
                        ' it reaches 6 and triggers again about every six minutes.
                        CompeticionesCambiadas = ""

                        ActualizarActividad(odbcMySQL, "IMP-RES")

                        WriteLog("Bucle de busqueda de resultados (Elvitra, SDAPI, STATS y GSM)")


                        '-------------------------------------------------------------------------

                        WriteLog("Bucle de busqueda de resultados ( SDAPI)")
                        Proveedor = 101
                        ' Los resultados, los pongo 3 dias para atras
                        CargarResultadosSDAPI(3, 1)
                        '---------------------------------------------------------------------

                        WriteLog("Bucle de busqueda de resultados (STATS)")
                        Proveedor = 100
                        ' aqui son los resultados de Stats, pero correos
                        CargarCompeticionesStats(2, 3, 0)


                        '--------------------------------------------------------------

                        WriteLog("Baja resultados de Elvitra (Elvitra)")
                        Proveedor = 102

                        BajarResultadosElvitra(odbcMySQL, bConexionMySql)
                        If bConexionMySql Then


                            WriteLog("carga archivos de Elvitra")
                            CargarArchivosF26()

                            CargarArchivosF1_F3(10, "c:\drasara\elvitra\recibidos", 10)



                            If bConexionMySql Then
                                If bGenerarQuiniela Then

                                    nb_Competiciones = ""
                                    WriteLog("Genera quiniela")
                                    ' The dispatch file is only generated when
                                    ' ACTUALIZA_QUI_Preparar returns zero or more; its data is
                                    ' "COM=" followed by idCompeQuiniela.
                                    If ACTUALIZA_QUI_Preparar(odbcMySQL, nb_Competiciones, bConexionMySql) >= 0 Then
                                        Dim Datos As String
                                        Datos = "COM=" + Trim(idCompeQuiniela)
                                        Generar_Fichero_Para_Envio_Automatico(odbcMySQL, idCompeQuiniela, "QUC", Datos)

                                    End If
                                End If

                            End If

                            WriteLog("Bucle de busqueda de resultados (Elvitra, SDAPI y STATS), FIN")

                            ' Counters reset only when the Elvitra step is reached with the
                            ' connection still open; otherwise full results are tried again on the
                            ' next tick.
                            ContadorTiempoResultados = 0
                            ContadorTiempoResultadosDirecto = 0
                        End If


                    Catch ex As Exception
                        WriteLog("ElapsedTimer, + err = " + ex.ToString())

                    End Try
                Else
                    ' Runs when neither branch above ran and the counter exceeds 2, i.e. about
                    ' every third tick; a full results pass also resets this counter.
                    If ContadorTiempoResultadosDirecto > 2 Then
                        '---------------------------------------------------------------------
                        'Partidos en Directo para SDAPI
                        WriteLog("Bucle de busqueda de resultados Directo ( SDAPI)")
                        Proveedor = 101
                        CargarResultadosSDAPI(3, 2)
                        ContadorTiempoResultadosDirecto = 0
                    End If

                End If


                ' Sends once during the 22:00 hour, then arms the midnight send by clearing
                ' bEnviadoLoDeInicioDia.
                If My.Computer.Clock.LocalTime.Hour = 22 And bEnviadoLoDelDia = False Then

                    '---------------------------------------------------------------------------
                    'Envia el calendario del dia siguiente al finalizar el dia actual
                    EnviarCalendarioCompeticionesDelDia(odbcMySQL)
                    bEnviadoLoDelDia = True
                    bEnviadoLoDeInicioDia = False
                End If

                '------------------------------------------------------------------

                If My.Computer.Clock.LocalTime.Hour = 0 And bEnviadoLoDeInicioDia = False Then


                    '------------------------------------------------------------------
                    'Envia el calendario del dia

                    EnviarAgendaDelDia(odbcMySQL)
                    ' Runs during hour 0 only after the 22:00 send has armed it; both sends depend
                    ' on this instance being the working one at those hours.
                    EnviarCMPTenis(odbcMySQL)
                    bEnviadoLoDeInicioDia = True

                End If

            Else
                ' No estoy trabajando
                bEstoyTrabajando = False
                ' Ticks where CheckIfEmpiezoACurrar is False only record inactivity.
                GrabarInactividad(odbcMySQL, "IMP-RES")


            End If
        End If
        Catch ex As Exception
            ' Errors from any step are logged here, and the tick still closes the connection and
            ' re-enables the timer.
            WriteLog("ElapsedTimer, ERR: " + ex.ToString())
        End Try


        ' Called on every tick, whether or not AbrirBBDD succeeded.
        CerrarBBDD()

        ' The next tick's 08:00:00 crossing check compares against this value.
        TiempoAnterior = TiempoActual
        Try
            ' Kept in its own Try so an error here is logged instead of leaving the handler; if it
            ' fails, no further ticks are raised.
            tmrTime.Enabled = True
        Catch ex As Exception
            WriteLog("ElapsedTimer, ERR: " + ex.ToString())

        End Try
    End Sub

End Module
