''' <summary>
''' Scans the shared tables of services, clients and transmissions to count activity and refresh
''' status grids, and stops client threads on demand. arrTransmisiones is indexed as (client,
''' service): a cell whose idEstadoTrs is 1 counts as active, any other value above zero as waiting,
''' and zero or below as empty. The service scans also free any named service slot that has no
''' transmissions left. Each routine resets its global counters before recounting, so those globals
''' reflect only the latest scan. The _NA variants do the same counting without touching a grid.
''' </summary>
Module Mdl_Chequeos

    ''' <summary>
    ''' Clears the grid, then adds one row for each named service with at least one live
    ''' transmission, holding the name, the active count and the waiting count. For example, if a
    ''' service's column holds states 1, 3, 0, -1, 1, the row reads name, 2, 1, and
    ''' NumeroServiciosActivos grows by one.
    ''' </summary>
    Sub CheckServiciosTransmitiendose(ByVal dg As DataGridView)
        Dim Row As DataGridViewRow
        Dim cell As DataGridViewCell
        Dim bNoHayClientesActivos As Boolean
        Dim nCanaIO As Short
        Dim i, j As Short
        Dim nCanalesActivos As Short
        Dim nCanalesEnEspera As Short

        Call dg.Rows.Clear()

        NumeroServiciosActivos = 0

        For nCanaIO = 0 To NumeroMaximoServicios - 1
            bNoHayClientesActivos = True

            ' An empty name marks a free slot, which is skipped without counting or resetting.
            If arrServicios(nCanaIO).nbServicio <> "" Then
                nCanalesActivos = 0
                nCanalesEnEspera = 0

                For j = 0 To NumeroMaximoClientes - 1
                    ' Only states above zero are counted; state 1 is active and every other
                    ' positive state is waiting.
                    If Not arrTransmisiones(j, nCanaIO).idEstadoTrs <= 0 Then
                        If arrTransmisiones(j, nCanaIO).idEstadoTrs = 1 Then
                            nCanalesActivos = nCanalesActivos + 1
                        Else
                            nCanalesEnEspera = nCanalesEnEspera + 1
                        End If

                        bNoHayClientesActivos = False
                    End If
                Next 'j

                ' A named service with no positive state in any client row is released and gets no
                ' grid row. Its slot is reset and its column of transmissions is reinitialised,
                ' passing all client indexes and this one service index as both service bounds.
                If bNoHayClientesActivos = True Then
                    Call ResetElementoArrayServicios(CShort(nCanaIO))
                    Call InicializarArrayTransmisiones(0, NumeroMaximoClientes - 1, nCanaIO, nCanaIO)
                Else
                    NumeroServiciosActivos = NumeroServiciosActivos + 1
                    Row = New DataGridViewRow
                    cell = New DataGridViewTextBoxCell()
                    cell.Value = arrServicios(nCanaIO).nbServicio
                    Row.Cells.Add(cell)

                    cell = New DataGridViewTextBoxCell()
                    cell.Value = Trim(CStr(nCanalesActivos))
                    Row.Cells.Add(cell)

                    cell = New DataGridViewTextBoxCell()
                    cell.Value = Trim(CStr(nCanalesEnEspera))
                    Row.Cells.Add(cell)

                    Call dg.Rows.Add(Row)
                End If
            End If
        Next 'nCanaIO
    End Sub

    ''' <summary>
    ''' Runs the same pass as CheckServiciosTransmitiendose, including the release of idle service
    ''' slots, but only recomputes NumeroServiciosActivos; the per-service counts are discarded.
    ''' </summary>
    Sub CheckServiciosTransmitiendose_NA()
        Dim bNoHayClientesActivos As Boolean
        Dim nCanaIO As Short
        Dim j, iAux As Short
        Dim nCanalesActivos As Short
        Dim nCanalesEnEspera As Short

        NumeroServiciosActivos = 0

        For nCanaIO = 0 To NumeroMaximoServicios - 1
            bNoHayClientesActivos = True

            If arrServicios(nCanaIO).nbServicio <> "" Then
                nCanalesActivos = 0
                nCanalesEnEspera = 0

                For j = 0 To NumeroMaximoClientes - 1
                    If j = 20 Then
                        j = 20
                    End If

                    If Not arrTransmisiones(j, nCanaIO).idEstadoTrs <= 0 Then
                        If arrTransmisiones(j, nCanaIO).idEstadoTrs = 1 Then
                            nCanalesActivos = nCanalesActivos + 1
                            If j = 20 Then
                                j = 20
                            End If
                        Else
                            nCanalesEnEspera = nCanalesEnEspera + 1
                            If j = 20 Then
                                j = 20
                            End If
                        End If

                        bNoHayClientesActivos = False
                    End If
                Next 'j

                If bNoHayClientesActivos = True Then
                    Call ResetElementoArrayServicios(CShort(nCanaIO))
                    Call InicializarArrayTransmisiones(0, NumeroMaximoClientes - 1, nCanaIO, nCanaIO)
                Else
                    NumeroServiciosActivos = NumeroServiciosActivos + 1
                End If
            End If
        Next 'nCanaIO
    End Sub

    ''' <summary>
    ''' Clears the grid and walks the client slots whose idCliente is above zero, counting each
    ''' client's transmissions across all services in row nCliIO of arrTransmisiones. Every such
    ''' client raises NumeroClientesActivos; those with any positive state also raise
    ''' NumeroClientesConArchivosPendientes.
    ''' </summary>
    Sub CheckClientesExistentes(ByVal dg As DataGridView)
        Dim Row As DataGridViewRow
        Dim cell As DataGridViewCell
        Dim bNoHayServiciosActivos As Boolean
        Dim nCliIO As Short
        Dim i, j As Short
        Dim nCanalesActivos As Short
        Dim nCanalesEnEspera As Short

        Call dg.Rows.Clear()

        NumeroClientesActivos = 0
        NumeroClientesConArchivosPendientes = 0

        For nCliIO = 0 To NumeroMaximoClientes - 1
            If arrClientes(nCliIO).idCliente > 0 Then
                nCanalesActivos = 0
                nCanalesEnEspera = 0

                For j = 0 To NumeroMaximoServicios - 1
                    If Not arrTransmisiones(nCliIO, j).idEstadoTrs <= 0 Then
                        If arrTransmisiones(nCliIO, j).idEstadoTrs = 1 Then
                            nCanalesActivos = nCanalesActivos + 1
                        Else
                            nCanalesEnEspera = nCanalesEnEspera + 1
                        End If

                        bNoHayServiciosActivos = False
                    End If
                Next 'j

                If nCanalesEnEspera + nCanalesActivos > 0 Then
                    NumeroClientesConArchivosPendientes = NumeroClientesConArchivosPendientes + 1
                End If
                NumeroClientesActivos = NumeroClientesActivos + 1 'Numero de clientes activos porque casi siempre va  haber alguno

                ' When bSoloClientesConPendientes is True, only clients with at least one
                ' transmission get a row. For example, a client with counts 0 and 0 is still
                ' counted as active but is not shown.
                If (bSoloClientesConPendientes = False) Or (nCanalesEnEspera + nCanalesActivos > 0) Then
                    Row = New DataGridViewRow
                    cell = New DataGridViewTextBoxCell()
                    cell.Value = arrClientes(nCliIO).Cliente
                    Row.Cells.Add(cell)

                    cell = New DataGridViewTextBoxCell()
                    ' Estado 1 shows as waiting and any other value as transmitting, independent
                    ' of the transmission counts.
                    If arrClientes(nCliIO).Estado = 1 Then
                        cell.Value = "En Espera"
                    Else
                        cell.Value = "Transmitiendo"
                    End If
                    Row.Cells.Add(cell)

                    cell = New DataGridViewTextBoxCell()
                    cell.Value = Trim(CStr(nCanalesActivos))
                    Row.Cells.Add(cell)

                    cell = New DataGridViewTextBoxCell()
                    cell.Value = Trim(CStr(nCanalesEnEspera))
                    Row.Cells.Add(cell)

                    Call dg.Rows.Add(Row)
                End If
            End If
        Next 'nCliIO
    End Sub

    ''' <summary>
    ''' Recomputes the two client counters exactly as CheckClientesExistentes does, without building
    ''' grid rows and ignoring bSoloClientesConPendientes.
    ''' </summary>
    Sub CheckClientesExistentes_NA()
        Dim bNoHayServiciosActivos As Boolean
        Dim nCliIO As Short
        Dim j As Short
        Dim nCanalesActivos As Short
        Dim nCanalesEnEspera As Short

        NumeroClientesActivos = 0
        NumeroClientesConArchivosPendientes = 0

        For nCliIO = 0 To NumeroMaximoClientes - 1
            If arrClientes(nCliIO).idCliente > 0 Then
                nCanalesActivos = 0
                nCanalesEnEspera = 0

                For j = 0 To NumeroMaximoServicios - 1
                    If Not arrTransmisiones(nCliIO, j).idEstadoTrs <= 0 Then
                        If arrTransmisiones(nCliIO, j).idEstadoTrs = 1 Then
                            nCanalesActivos = nCanalesActivos + 1
                        Else
                            nCanalesEnEspera = nCanalesEnEspera + 1
                        End If

                        bNoHayServiciosActivos = False
                    End If
                Next 'j

                If nCanalesEnEspera + nCanalesActivos > 0 Then
                    NumeroClientesConArchivosPendientes = NumeroClientesConArchivosPendientes + 1
                End If
                NumeroClientesActivos = NumeroClientesActivos + 1 'Numero de clientes activos porque casi siempre va  haber alguno
            End If
        Next 'nCliIO
    End Sub

    ''' <summary>
    ''' Asks the thread of every occupied client slot to stop, then raises bPararTransmisiones.
    ''' </summary>
    Sub PararLasTransmisiones()
        Dim i As Short

        Call WriteLog("PararLasTransmisiones, Parar las transmisiones - El Admin ha dado orden de parar transmisor y se para todos los thread.", 0)
        Try
            'LAS PARAMOS UNA A UNA
            For i = 0 To NumeroMaximoClientes - 1
                If arrClientes(i).idCliente > 0 Then
                    ' Each stop has its own handler, so one failing client is logged and the loop
                    ' moves on to the rest.
                    Try
                        Call arrClientes(i).Thread.Stopt()
                    Catch exc1 As Exception
                        Call WriteLog("PararLasTransmisiones, Err: " & exc1.ToString, 0)
                    End Try
                End If
            Next 'i

            ' Set only after the loop finishes; if the outer handler catches an error, the flag
            ' stays False.
            bPararTransmisiones = True

        Catch exc As Exception
            Call WriteLog("PararLasTransmisiones, Err: " & exc.ToString, 0)
        End Try
    End Sub

End Module
