Module Mdl_EnviosRemotos

    Private stream As System.IO.Stream
    Private streamWriter As System.IO.StreamWriter
    Public ID_CLIENTE_TRANSMISOR As Integer = 1000


    Public Sub BuscarArchivosRemotos()
        ' Buscamos si hay algún archivo remoto para enviar en Drasara.dbo.Envios_Resultados
        '   Paso 1º:
        'Ponemos a interface ya el servicio en la tabla Envios_Resultados, para que el cliente que lo solicitó no lo solicite otra vez
        Dim sqlTmp As String
        Dim dpb_cmd As Odbc.OdbcCommand
        Dim rdt As DataTable
        Dim iRowsAffected As Integer


        '   se marca como a pillar el servicio (poniendo el nombre de la máquina en HoraUltimoBien)
        '    Esto se hace para que no entre nada más que un ID_CLIENTE_TRANSMISOR y para que los clientes web se pillen solos

        sqlTmp = "UPDATE Envios_Resultados SET HoraUltimoBien = ?" & " , Maquina = CONCAT(Maquina, ' Enviado por: ', ?)"
        sqlTmp = sqlTmp & " WHERE idCliente = " & Trim(ID_CLIENTE_TRANSMISOR)
        sqlTmp = sqlTmp & " AND Finalizado = 0" ' se busca sólo que esté en marcha, ojo, no marcamos Orden, porque el cliente dará prioridad, debe estar ya marcado para enviarse y NO estar en marcha
        sqlTmp = sqlTmp & " AND HoraUltimoBien =''"

        ' Only rows with an empty HoraUltimoBien are claimed, and each gets this machine's name,
        ' so two machines never claim the same request. Zero rows affected means nothing was
        ' pending.
        dpb_cmd = New Odbc.OdbcCommand(sqlTmp, Mdl_Globales.odbcMySql)
        ' Both parameters and the later SELECT must use the same 20-character cut of the machine
        ' name, or claimed rows would never be selected.
        dpb_cmd.Parameters.AddWithValue("?", Mid(Mdl_Globales.Maquina, 1, 20))
        dpb_cmd.Parameters.AddWithValue("?", Mid(Mdl_Globales.Maquina, 1, 20))
        Try
            iRowsAffected = dpb_cmd.ExecuteNonQuery()
        Catch ex As Exception
            WriteLog("BuscarArchivosRemotos,  SQL: " & sqlTmp & ". ERR:  " & ex.ToString, 0)
            ' A failed claim marks the connection as down and stops the pass before anything is
            ' read.
            bConexionMySql = False
            Exit Sub
        End Try
        dpb_cmd = Nothing

        If iRowsAffected = 0 Then
            Exit Sub ' salimos, no hay ningún servicio remoto para meter en colas
        End If

        '    Si hemos tenido éxito marcando el servicio con el nombre de la máquina,
        'seguimos. A los servicios que se han quedado marcados los buscamos y los metemos en las colas (ver más abajo)...

        Dim DefaultHour As String
        ' Stamp in the form yyyyMMddTHHmmss (15 characters), built once so every request finalized
        ' in this pass gets the same value.
        DefaultHour = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) &
                String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) &
                String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) &
                "T" &
                String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) &
                String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) &
                String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

        '   Cogemos todos los servicios para Enviar del cliente web, si hay varios los cogemos por FechaEnvio (que nos da igual, aquí no nos importa el cliente por el que se envían...)
        sqlTmp = "SELECT * FROM Envios_Resultados"
        sqlTmp = sqlTmp & " WHERE idCliente = " & Trim(ID_CLIENTE_TRANSMISOR)
        sqlTmp = sqlTmp & " AND Finalizado = 0"
        ' Picks up rows claimed in this pass and any left claimed by earlier passes on this
        ' machine.
        sqlTmp = sqlTmp & " AND HoraUltimoBien = ?"
        sqlTmp = sqlTmp & " ORDER BY FechaEnvio"

        rdt = New DataTable
        Dim cs As Odbc.OdbcDataAdapter
        Try
            cs = New Odbc.OdbcDataAdapter(sqlTmp, Mdl_Globales.odbcMySql)
            cs.SelectCommand.Parameters.AddWithValue("?", Mid(Mdl_Globales.Maquina, 1, 20))
            cs.Fill(rdt)
            cs.Dispose()
        Catch ex As Exception
            bConexionMySql = False
            WriteLog("BuscarArchivosRemotos, SQL sentence: " & sqlTmp & ". ERR: " & ex.ToString, 0)
            Exit Sub
        End Try
        cs = Nothing


        Dim i As Integer
        For i = 0 To rdt.Rows.Count - 1
            '   Cogemos la clave en el campo TipoEnvio del servicio
            '   Cogemos la nbServicio en el campo HoraInicio y HoraUltimoMal
            Try
                Dim servicio As String
                ' strArchivoEncontrado is shared module state; it is reset so fields from the
                ' previous row never carry over.
                ResetArchivoEncontrado()
                strArchivoEncontrado.ClaveArchivo = Trim(rdt.Rows(i).Item("TipoEnvio"))

                ' The file name is split across two columns and joined here.
                strArchivoEncontrado.nbServicio = Trim(rdt.Rows(i).Item("HoraInicio")) & Trim(rdt.Rows(i).Item("HoraUltimoMal"))
                ' A name that resolves outside Transmitir is rejected. Such a row, like one whose
                ' file could not be written, keeps this machine's claim and Finalizado = 0, so it
                ' is picked up and logged again on every pass.
                If Not RutaDentroDeCarpeta(DiscoBase & "\Drasara\Transmitir\", DiscoBase & "\Drasara\Transmitir\" & strArchivoEncontrado.nbServicio) Then
                    WriteLog("BuscarArchivosRemotos, nombre de archivo no válido: " & strArchivoEncontrado.nbServicio, 0)
                ElseIf GetArchivoAEnviar(strArchivoEncontrado.ClaveArchivo, DiscoBase & "\Drasara\Transmitir\" & strArchivoEncontrado.nbServicio) Then
                    strArchivoEncontrado.Archivo = DiscoBase & "\Drasara\Transmitir\" & strArchivoEncontrado.nbServicio
                    strArchivoEncontrado.ArchivoCopia = DiscoBase & "\Drasara\Transmitir\" & strArchivoEncontrado.nbServicio

                    servicio = Trim(rdt.Rows(i).Item("Servicio"))

                    strArchivoEncontrado.SiglasServicio = GetCampoResultado(servicio, "SS")
                    strArchivoEncontrado.SiglasServicioEnHeader = GetCampoResultado(servicio, "SSH")
                    ' PO3 and PO2 both go out as POP in the header.
                    If strArchivoEncontrado.SiglasServicioEnHeader = "PO3" Then
                        strArchivoEncontrado.SiglasServicioEnHeader = "POP"
                    End If
                    If strArchivoEncontrado.SiglasServicioEnHeader = "PO2" Then
                        strArchivoEncontrado.SiglasServicioEnHeader = "POP"
                    End If
                    strArchivoEncontrado.idCompe = Trim(GetCampoResultado(servicio, "idC"))
                    strArchivoEncontrado.idTemp = Trim(GetCampoResultado(servicio, "idS"))
                    strArchivoEncontrado.idCompeUnico = Trim(GetCampoResultado(servicio, "idU"))
                    strArchivoEncontrado.idDep = Trim(GetCampoResultado(servicio, "idD"))
                    strArchivoEncontrado.idLoc = Trim(GetCampoResultado(servicio, "idL"))
                    strArchivoEncontrado.idTabla = Trim(GetCampoResultado(servicio, "idT"))
                    strArchivoEncontrado.idVis = Trim(GetCampoResultado(servicio, "idV"))
                    strArchivoEncontrado.ValdeMatchDay = Trim(GetCampoResultado(servicio, "VD"))
                    strArchivoEncontrado.ValdeGameId = Trim(GetCampoResultado(servicio, "VG"))
                    strArchivoEncontrado.FG = Trim(GetCampoResultado(servicio, "FG"))
                    strArchivoEncontrado.FN = Trim(GetCampoResultado(servicio, "FN"))

                    ' Buscamos el servicio remoto en las colas, que lo suyo es que esté...
                    Dim iIndiceServicio As Integer
                    iIndiceServicio = GetIndiceServicio()

                    ' Index found: queue it and close the request with the pass stamp.
                    If iIndiceServicio > -1 Then
                        '   hay que actualizar el servicio twitter en todas las posiciones en que se haya encontrado en las colas de envios
                        '   pero realmente no hace falta, a diferencia de con twitter, el servicio se debe mandar sólo una vez a sólo un cliente... hay que mandarlo a todos los cliente,
                        '       y si esto se pone más adelante a más cliente se debe buscar esta sentencia dentro de arrTransmisiones() y
                        '           actualizarla para todos los clientes que esté, aunque en principio (de momento) estará sólo en la cola de un solo cliente...
                        AnadirAColasTransmisionLosRemotos(iIndiceServicio)
                        sqlTmp = "UPDATE Envios_Resultados SET HoraUltimoBien = '" & DefaultHour & "' , Finalizado =100"
                        sqlTmp = sqlTmp & " WHERE idResultado = ?"
                    ElseIf iIndiceServicio = -100 Then
                        ' ya estaba en la cola, se tiene que salir al exterior...
                        sqlTmp = "UPDATE Envios_Resultados SET HoraUltimoBien = ''"
                        sqlTmp = sqlTmp & " WHERE idResultado = ?"
                    Else
                        '   buscamos en el array de Globales y no está (no está el nb_servicio)
                        '       lo sacamos de la cola de ENVIAR ... de momento lo ponemos a Finalizado = 100 y fuera...
                        sqlTmp = "UPDATE Envios_Resultados SET HoraUltimoBien = 'NO Cliente' , Finalizado =100"
                        sqlTmp = sqlTmp & " WHERE idResultado = ?"
                        WriteLog("BuscarArchivosRemotos, No hay clientes para el archivo: " & strArchivoEncontrado.nbServicio, 0)
                    End If

                    dpb_cmd = New Odbc.OdbcCommand(sqlTmp, Mdl_Globales.odbcMySql)
                    dpb_cmd.Parameters.AddWithValue("?", Trim(rdt.Rows(i).Item("idResultado")))
                    Try
                        ' A failed status update is only logged; the row stays claimed and the
                        ' loop moves on.
                        iRowsAffected = dpb_cmd.ExecuteNonQuery()
                    Catch ex As Exception
                        WriteLog("BuscarArchivosRemotos, SQL: " & sqlTmp & ". ERR:  " & ex.ToString, 0)
                    End Try
                    dpb_cmd = Nothing
                End If
            Catch ex As Exception
                WriteLog("BuscarArchivosRemotos, " & ex.ToString, 0)
            End Try
        Next
        rdt = Nothing


    End Sub


    Private Function RutaDentroDeCarpeta(ByVal carpeta As String, ByVal ruta As String) As Boolean
        Try
            Dim baseCompleta As String = System.IO.Path.GetFullPath(RutaLocal(carpeta))
            ' The trailing separator stops a sibling such as Transmitir2 from passing the prefix
            ' check.
            If Not baseCompleta.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
                baseCompleta = baseCompleta & System.IO.Path.DirectorySeparatorChar
            End If
            Dim rutaCompleta As String = System.IO.Path.GetFullPath(RutaLocal(ruta))
            ' The path must be strictly longer than the folder, so an empty name, which resolves
            ' to the folder itself, is refused.
            Return rutaCompleta.Length > baseCompleta.Length AndAlso
                rutaCompleta.StartsWith(baseCompleta, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' GetFullPath throws on malformed paths; those count as outside.
            Return False
        End Try
    End Function

    Public Function GetArchivoAEnviar(ByVal idFicheroEnviado As String, ByVal pathArchivo As String) As Boolean
        Dim ficheroEnviado As String
        Dim rdt As DataTable
        Dim cs As Odbc.OdbcDataAdapter
        Dim sqlTmp As String

        GetArchivoAEnviar = False

        sqlTmp = "SELECT  FicheroEnviado FROM Envios_Ficheros WHERE idFicheroEnviado = ?"
        rdt = New DataTable
        Try
            cs = New Odbc.OdbcDataAdapter(sqlTmp, Mdl_Globales.odbcMySql)
            cs.SelectCommand.Parameters.AddWithValue("?", If(idFicheroEnviado, ""))
            cs.Fill(rdt)
            cs.Dispose()
        Catch ex As Exception
            WriteLog(" GetArchivoAEnviar, sqltmp = " & sqlTmp & ". Err: " & ex.ToString, 0)
            Exit Function
        End Try
        cs = Nothing

        ' With no matching row this line throws, and the caller's per-row Catch logs it.
        ficheroEnviado = rdt.Rows(0).Item("FicheroEnviado")
        rdt = Nothing

        ' Grabamos el archivo a disco
        Try
            Dim sw As System.IO.StreamWriter
            ' False overwrites any existing file. Encoding.UTF8 writes a byte order mark first.
            sw = New System.IO.StreamWriter(RutaLocal(pathArchivo), False, System.Text.Encoding.UTF8)

            ' Leading and trailing whitespace of the stored content is dropped.
            sw.Write(Trim(ficheroEnviado))
            sw.Close()
            GetArchivoAEnviar = True
        Catch ex As Exception
            WriteLog(" GetArchivoAEnviar, grabando archivo cogido de la base (en utf8). Err: " & ex.ToString, 0)
        End Try

    End Function

    Public Sub AnadirAColasTransmisionLosRemotos(indiceServicio As Integer)
        Dim i As Int16

        WriteLog("AnadirAColasTransmisionLosRemotos, indiceServicio = " & Trim(indiceServicio), 0)

        arrServicios(indiceServicio).ClaveArchivo = strArchivoEncontrado.ClaveArchivo
        For i = 0 To NumeroMaximoClientes - 1
            ' An idServicio of 0 means this client slot has no service assigned.
            If arrTransmisiones(i, indiceServicio).idServicio <> 0 Then  ' el servicio está asignado. actualizamos
                arrTransmisiones(i, indiceServicio).bActualizado = True
                ' Only state 0 is moved to 1, so a service already pending or sent is not queued
                ' again.
                If arrTransmisiones(i, indiceServicio).idEstadoTrs = 0 Then
                    arrTransmisiones(i, indiceServicio).idEstadoTrs = 1     'Hay que transmitirlo si es un servicio nuevo
                Else
                    ' Se manda sólo una vez.
                End If
            End If
        Next
    End Sub

End Module
