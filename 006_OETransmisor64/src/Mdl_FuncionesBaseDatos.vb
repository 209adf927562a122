Imports OE_Transmisor_64.Mdl_Globales
Imports OE_Transmisor_64.Mdl_Funciones_Comunes
Imports OE_Transmisor_64.Mdl_SFTP
Imports OE_Transmisor_64.Mdl_Trs1
Module Mdl_FuncionesBaseDatos
    Public Function GetIdMaquinaMySql(ByVal nbMaquina As String) As String
        GetIdMaquinaMySql = "1"
        Try
            GetIdMaquinaMySql = Trim(My.Computer.Clock.LocalTime.Millisecond)
            Exit Function
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Works out a cutoff date that is iDiasAntiguedad days before today and deletes older rows
    ''' from two tables on the given connection. Each DELETE runs in its own Try, so a failure in
    ''' the first is only logged and the second still runs. The closing log line is written even if
    ''' both deletes failed.
    ''' </summary>
    Public Sub BorrarResultados(ByVal odbcMySqlTmp As System.Data.Odbc.OdbcConnection, ByVal iDiasAntiguedad As Int16)
        Dim sSql As String
        '
        Dim odbcComand As System.Data.Odbc.OdbcCommand
        Dim datAhoraTmp As Date
        Dim iAño As Int32
        Dim iMes As Int32
        Dim iDia As Int32
        '
        Dim sFechaEnvio As String
        Dim sFechaEnvioReal As String
        '
        iAño = My.Computer.Clock.LocalTime.Year
        iMes = My.Computer.Clock.LocalTime.Month
        iDia = My.Computer.Clock.LocalTime.Day
        '
        datAhoraTmp = DateSerial(iAño, iMes, iDia - iDiasAntiguedad)
        iAño = datAhoraTmp.Year
        iMes = datAhoraTmp.Month
        iDia = datAhoraTmp.Day
        '
        sFechaEnvio = String.Format("{0:0000}", iAño) & "-" & String.Format("{0:00}", iMes) & "-" & String.Format("{0:00}", iDia) & "T00:00:00"
        ' Builds the same date as yyyyMMdd followed by twelve zeros, so it has the same
        ' fixed-width layout as the idFicheroEnviado keys it is compared with. For example, a
        ' cutoff on the 7th of month 4 gives yyyy0407 plus "000000000000".
        sFechaEnvioReal = String.Format("{0:0000}", iAño) & (String.Format("{0:00}", iMes)) & (String.Format("{0:00}", iDia)) & "000000000000"
        '
        sSql = "DELETE FROM Envios_Envios"
        ' This is a string comparison, so it only matches chronological order because both sides
        ' are zero-padded and of fixed width.
        sSql = sSql & " WHERE idFicheroEnviado < '" & sFechaEnvioReal & "'"
        '
        odbcComand = New System.Data.Odbc.OdbcCommand(sSql, odbcMySqlTmp)
        Try
            odbcComand.ExecuteNonQuery()
        Catch ex As Exception
            ' A failed delete is only logged. Nothing is returned to the caller and bConexionMySql
            ' is not changed.
            Call WriteLog(" BorrarResultados, SQL sentence: " & sSql & "Err: " & ex.ToString, 0)
        End Try
        '
        '
        odbcComand = Nothing
        '
        sSql = "DELETE FROM Envios_Resultados"
        sSql = sSql & " WHERE FechaEnvio < '" & sFechaEnvio & "'"
        '
        odbcComand = New System.Data.Odbc.OdbcCommand(sSql, odbcMySqlTmp)
        Try
            odbcComand.ExecuteNonQuery()
        Catch ex As Exception
            Call WriteLog("BorrarResultados, SQL sentence: " & sSql & "Err: " & ex.ToString, 0)
        End Try
        '
        odbcComand = Nothing
        Try
            Call WriteLog("BorrarResultados, Se han  eliminado de Envios_Ficheros los antiguos", 0)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Maps an idCliente to its slot in arrClientes. It reuses an existing slot first, otherwise
    ''' the first free slot. When every slot is taken, it grows arrClientes and arrTransmisiones by
    ''' 10 rows. A newly assigned slot is filled from the database, which also starts its worker
    ''' thread, and NumeroClientesActivos is incremented. Any exception is logged and -1 is
    ''' returned.
    ''' </summary>
    Public Function GetIndiceCliente(ByVal idCliente As Int32) As Int16
        Dim iSeleccionado As Int16
        Dim iIndiceClienteLibre As Int16
        Dim i As Int16
        '
        Try
            iSeleccionado = -1
            iIndiceClienteLibre = -1
            '
            For i = 0 To NumeroMaximoClientes - 1

                ' The first pass looks for the client already loaded, so repeated calls for the
                ' same idCliente return the same index and start no second thread.
                If (arrClientes(i).idCliente = idCliente) Then
                    iIndiceClienteLibre = i
                    iSeleccionado = i
                    Exit For
                End If
            Next

            '
            If (iSeleccionado = -1) Then
                '
                For i = 0 To NumeroMaximoClientes - 1

                    ' The second pass runs only for an unknown client and treats idCliente = -1 as
                    ' the mark of a free slot.
                    If (arrClientes(i).idCliente = -1) Then
                        iIndiceClienteLibre = i
                        iSeleccionado = i
                        Exit For
                    End If
                Next

                If (iIndiceClienteLibre = -1) Then
                    ' ReDim Preserve keeps the existing clients and raises the upper bound. For
                    ' example, with NumeroMaximoClientes = 20 the bound becomes 30, slots 20 to 29
                    ' are initialised, and the new client gets slot 20.
                    ReDim Preserve arrClientes(NumeroMaximoClientes + 10)
                    InicializarArrayClientes(NumeroMaximoClientes, NumeroMaximoClientes + 10 - 1)
                    ' VB can only ReDim Preserve the last dimension of a multidimensional array,
                    ' and here the client dimension is the first. So a larger array is allocated
                    ' and the old cells are copied into it by hand.
                    Dim arrTransmisionesTmp(NumeroMaximoClientes + 10, NumeroMaximoServicios) As STR__CLIENTES_SERVICIOS
                    If arrTransmisiones IsNot Nothing Then
                        Dim iFila As Int32
                        Dim iColumna As Int32
                        ' Math.Min keeps both loop indexes inside the old and the new bounds, so
                        ' the copy cannot read or write past either array.
                        For iFila = 0 To Math.Min(UBound(arrTransmisiones, 1), NumeroMaximoClientes + 10)
                            For iColumna = 0 To Math.Min(UBound(arrTransmisiones, 2), NumeroMaximoServicios)
                                arrTransmisionesTmp(iFila, iColumna) = arrTransmisiones(iFila, iColumna)
                            Next
                        Next
                    End If
                    ' From this point the global refers to the enlarged array, and the new rows
                    ' are initialised for service columns 0 to NumeroMaximoServicios - 1.
                    arrTransmisiones = arrTransmisionesTmp
                    InicializarArrayTransmisiones(NumeroMaximoClientes, NumeroMaximoClientes + 10 - 1, 0, NumeroMaximoServicios - 1)
                    ' The old NumeroMaximoClientes is used as the new slot index before it is
                    ' raised by 10. Swapping the order of these lines would return an index 10
                    ' positions too high.
                    iIndiceClienteLibre = NumeroMaximoClientes
                    iSeleccionado = NumeroMaximoClientes
                    NumeroMaximoClientes = NumeroMaximoClientes + 10
                End If
                ' RellenarDatosCliente loads the client's row and starts its thread. If the query
                ' returns no matching row, the slot is left as it was, but this index is still
                ' returned and counted as active.
                Call RellenarDatosCliente(iIndiceClienteLibre, idCliente)
                WriteLog("Alta de cliente, el indice de cliente " & Trim(iIndiceClienteLibre) & " corresponde a idCliente " & Trim(idCliente), 1)
                NumeroClientesActivos = NumeroClientesActivos + 1
                '
            End If
            '
        Catch ex As Exception
            WriteLog("GetIndiceCliente, err " & ex.ToString, 1)
            iSeleccionado = -1
        End Try
        Return iSeleccionado
    End Function
    ''' <summary>
    ''' Stores the text of a file in Envios_Ficheros under the key sClave, using a DataAdapter and
    ''' CommandBuilder pair. The parameterised SELECT is filled only to get the table's columns. One
    ''' new row is then added, and Update turns it into an INSERT. If the SELECT fails,
    ''' bConexionMySql is cleared and nothing is written.
    ''' </summary>
    Public Sub GuardarArchivoATransmitir(ByVal sClave As String, ByVal sFicheroATransmitir As String)
        '
        'Guardamos el fichero a Transmitir en Db para que copiador lo pueda copiar
        Dim sSqlSelect As String = ""
        Dim iTimeTranscurridoActual As Int32
        Dim sEvento As String
        Dim sFicheroAtransmitirListaCliente As String   'para que me ahorre el registro completo de las lineas del archivo
        Dim odbdataAdapterTmp As System.Data.Odbc.OdbcDataAdapter
        Dim odbcCommandBuilder As System.Data.Odbc.OdbcCommandBuilder
        Dim datasetTmp As System.Data.DataSet

        'Si el archivo está codificado con Encoding como UTF8 en el disco y lo cargamos con GetFileInString2, 
        'que utiliza default encoding del sistema, no es el mismo que el del disco y lo cargamos con caracteres raros.
        'Por ello, cargamos como UTF8 con GetFileInString3

        sFicheroAtransmitirListaCliente = GetFileInString3(sFicheroATransmitir)
        '
        Try
            '
            sSqlSelect = "SELECT *  FROM Envios_Ficheros WHERE idFicheroEnviado = ?"
            ' TickCount is in milliseconds and is read here to time the whole database round trip.
            iTimeTranscurridoActual = My.Computer.Clock.TickCount
            Try
                '
                odbdataAdapterTmp = New System.Data.Odbc.OdbcDataAdapter(sSqlSelect, odbcMySql)
                ' ODBC binds parameters by the position of each "?" marker, not by name. The
                ' "@idFicheroEnviado" label is therefore only descriptive, and the order of
                ' AddWithValue calls is what matters.
                odbdataAdapterTmp.SelectCommand.Parameters.AddWithValue("@idFicheroEnviado", Trim(sClave))
                ' The builder generates the INSERT that Update needs from the SELECT text, so the
                ' adapter must keep this SELECT until Update has run.
                odbcCommandBuilder = New System.Data.Odbc.OdbcCommandBuilder(odbdataAdapterTmp)
                '
                datasetTmp = New System.Data.DataSet

                ' Fill creates Tables(0) with the table's schema even when no row matches. That is
                ' why NewRow below can use the column names.
                odbdataAdapterTmp.Fill(datasetTmp)
                '
            Catch ex As Exception
                Call WriteLog("GuardarArchivoATransmitir, ERR: " & ex.ToString, 0)
                bConexionMySql = False
                Exit Sub
            End Try
            '
            Dim dRow As System.Data.DataRow
            ' A new row is added whether or not Fill already found a row with this key.
            dRow = datasetTmp.Tables(0).NewRow
            '
            dRow("idFicheroEnviado") = sClave
            dRow("FicheroEnviado") = sFicheroAtransmitirListaCliente
            '
            datasetTmp.Tables(0).Rows.Add(dRow)
            '
            Try
                ' Update sends one INSERT for the single added row. If it fails, the error is
                ' logged with the file name and the method carries on.
                odbdataAdapterTmp.Update(datasetTmp)
            Catch ex As Exception
                Call WriteLog("GuardarArchivoATransmitir," & sFicheroATransmitir & ". ERR: " & ex.ToString, 0)
            End Try
            '

            odbdataAdapterTmp = Nothing
            odbcCommandBuilder = Nothing
            datasetTmp = Nothing
            '
            iTimeTranscurridoActual = My.Computer.Clock.TickCount - iTimeTranscurridoActual
            sEvento = "GuardarArchivoATransmitir, " & sFicheroATransmitir & " Ha tardado: " & Trim(iTimeTranscurridoActual \ 1000) & " sgs y " & Trim(iTimeTranscurridoActual Mod 1000) & " milesimas. "
            '
        Catch ex As Exception
            Call WriteLog("Error en GuardarArchivoATransmitir: " & sFicheroATransmitir & ". ERR: " & ex.ToString, 0)
            bConexionMySql = False

            ' Besides logging, the error is also stored as a mail record through GuardarComoCorreo
            ' on the same connection.
            Call GuardarComoCorreo(odbcMySql, "Error, Transmisor, GuardarArchivoATransmitir", "Maquina: " & Maquina & ". Error en GuardarArchivoATransmitir: Sentencia Sql = " & sSqlSelect & ". ERR = " & ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Reads the whole file and decodes it with the system's default code page. Per the note above,
    ''' this can garble files saved as UTF-8.
    ''' </summary>
    Private Function GetFileInString2(ByVal szfile As String) As String
        '
        Dim objEncoding As System.Text.Encoding
        Dim bFilein() As Byte
        '
        objEncoding = System.Text.Encoding.Default

        bFilein = My.Computer.FileSystem.ReadAllBytes(RutaLocal(szfile))
        Dim szTmp As String = ""
        szTmp = objEncoding.GetString(bFilein)
        GetFileInString2 = szTmp
        '
    End Function

    ''' <summary>
    ''' Reads the whole file as UTF-8 and drops a leading byte-order mark. If bFilein is empty,
    ''' indexing bFilein(0) throws.
    ''' </summary>
    Function GetFileInString3(ByVal szfile As String) As String
        Dim encoding As System.Text.Encoding
        Dim bFilein() As Byte
        encoding = System.Text.Encoding.UTF8
        bFilein = My.Computer.FileSystem.ReadAllBytes(RutaLocal(szfile))
        GetFileInString3 = encoding.GetChars(bFilein)
        ' 239 (0xEF) is the first byte of the UTF-8 byte-order mark. GetChars decodes that mark as
        ' one character, so Mid(..., 2) removes exactly that character. Only the first byte is
        ' checked.
        If bFilein(0) = 239 Then
            GetFileInString3 = Mid(GetFileInString3, 2)
        End If
    End Function

    ''' <summary>
    ''' Returns the raw bytes of the file. The buffer is sized to the stream length and filled with
    ''' a single Read call. A zero-length file gives New Byte(-1), which is an empty array.
    ''' </summary>
    Public Function GetFileInBytes(ByVal szfile As String) As Byte()
        Dim stm As System.IO.Stream
        stm = (System.IO.File.OpenRead(RutaLocal(szfile)))
        GetFileInBytes = (New Byte(stm.Length - 1) {})
        Dim iCharactersRead As Int32
        iCharactersRead = stm.Read(GetFileInBytes, 0, CInt(stm.Length))
    End Function
    ''' <summary>
    ''' Registers in arrTransmisiones, under IndiceServicio, every client subscribed to the service
    ''' of the file in strArchivoEncontrado that is not yet active for it. Subscriptions must be
    ''' allowed, out of quarantine and match the service code and idCompe. A row counts only if its
    ''' client's delivery type is one this module handles.
    ''' </summary>
    Public Sub BuscarClientesNoActivosParaServicio(ByVal IndiceServicio As Int16)
        '
        Dim TablaClientes As DataTable
        '
        Dim i As Int32
        Dim idCliente As Int32
        Dim iIndiceCliente As Int16
        '
        Dim odbcDataAdapter1 As System.Data.Odbc.OdbcDataAdapter
        '
        Dim sSql As String
        Dim sClientesActivos As String
        '
        '
        sClientesActivos = GetClientesYaActivosConServicio(IndiceServicio)
        '
        sSql = "SELECT SER.*, CLI.idTipoEnvio FROM Servicios SER, Clientes CLI"
        sSql = sSql & " WHERE Prohibido = 0 AND SER.idCuarentena = 0"
        sSql = sSql & " AND SiglasProducto = ?"
        sSql = sSql & " AND idCompe = " & Trim(strArchivoEncontrado.idCompe)
        '
        If strArchivoEncontrado.idTabla <> 0 Then
            sSql = sSql & " AND idTabla =  " & Trim(strArchivoEncontrado.idTabla)
        Else
            sSql = sSql & " AND (idEquipo =  0"
            sSql = sSql & " OR idEquipo =  " & Trim(strArchivoEncontrado.idLoc)
            sSql = sSql & " OR idEquipo =  " & Trim(strArchivoEncontrado.idVis)
            sSql = sSql & ")"
        End If
        If sClientesActivos <> "" Then
            sSql = sSql & " AND SER.idCliente NOT IN " & sClientesActivos
        End If
        ' ListaClientesSeleccionados is appended as-is after IN and narrows the search to those
        ' clients when it is not empty.
        If ListaClientesSeleccionados <> "" Then
            sSql = sSql & " AND SER.idCliente IN " & ListaClientesSeleccionados
        End If
        sSql = sSql & " AND SER.idCliente = CLI.idCliente"
        '
        TablaClientes = New DataTable
        '
        Try
            odbcDataAdapter1 = New System.Data.Odbc.OdbcDataAdapter(sSql, odbcMySql)
            ' This binds the single "?" in the statement. Every other filter value is concatenated
            ' into the SQL text.
            odbcDataAdapter1.SelectCommand.Parameters.AddWithValue("@SiglasProducto", Trim(strArchivoEncontrado.SiglasServicio))
            odbcDataAdapter1.Fill(TablaClientes)
            odbcDataAdapter1.Dispose()
        Catch ex As Exception
            Call WriteLog("BuscarClientesNoActivosParaServicio,Error en BuscarClientesNoActivosParaServicio: " & ex.ToString, 0)
            Call GuardarComoCorreo(odbcMySql, "Error, Transmisor, BuscarClientesNoActivosParaServicio", "Error en BuscarClientesParaServicioNuevo: Sentencia Sql = " & sSql & ". ERR = " & ex.ToString)
            bConexionMySql = False
            Exit Sub
        End Try
        '
        odbcDataAdapter1 = Nothing
        '
        Try
            For i = 0 To TablaClientes.Rows.Count - 1

                ' Only delivery types TipoTransmision_Drasara_Ftp, TipoTransmision_Drasara_Http
                ' and 4 to 7 are accepted. This is the same set RellenarDatosCliente selects, and
                ' other rows are skipped without a log entry.
                If (TablaClientes.Rows(i)("idTipoEnvio") = TipoTransmision_Drasara_Ftp Or TablaClientes.Rows(i)("idTipoEnvio") = TipoTransmision_Drasara_Http Or
                    TablaClientes.Rows(i)("idTipoEnvio") = 4S Or TablaClientes.Rows(i)("idTipoEnvio") = 5S Or
                    TablaClientes.Rows(i)("idTipoEnvio") = 6S Or TablaClientes.Rows(i)("idTipoEnvio") = 7S) Then

                    idCliente = CInt(TablaClientes.Rows(i)("idCliente"))
                    ' GetIndiceCliente may create the client's slot and start its thread before
                    ' the service cell is filled in.
                    iIndiceCliente = GetIndiceCliente(idCliente)
                    Call AnadirServicioCliente(IndiceServicio, iIndiceCliente, CInt(TablaClientes.Rows(i)("idServicio")), CInt(TablaClientes.Rows(i)("idProducto")))
                End If
            Next
            TablaClientes = Nothing
        Catch ex As Exception
            Call WriteLog("BuscarClientesNoActivosParaServicio,Error en BuscarClientesNoActivosParaServicio: " & ex.ToString, 0)
            bConexionMySql = False
            Call GuardarComoCorreo(odbcMySql, "Error, Transmisor, BuscarClientesNoActivosParaServicio", "Maquina: " & Maquina & ". Error en BuscarClientesParaServicioNuevo: Sentencia Sql = " & sSql & ". ERR = " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Resets one cell of the client/service matrix for a fresh delivery. It sets the ids, zero
    ''' retries, state 0, a cleared elapsed-time counter and bActualizado = False, overwriting
    ''' whatever the cell held before.
    ''' </summary>
    Public Sub AnadirServicioCliente(ByVal indiceServicio As Int16, ByVal indiceCliente As Int16, ByVal idServicio As Int32, ByVal idProducto As Int32)

        arrTransmisiones(indiceCliente, indiceServicio).idServicio = idServicio
        arrTransmisiones(indiceCliente, indiceServicio).idProducto = idProducto
        arrTransmisiones(indiceCliente, indiceServicio).bActualizado = False
        arrTransmisiones(indiceCliente, indiceServicio).idEstadoTrs = 0
        arrTransmisiones(indiceCliente, indiceServicio).nReintentos = 0
        arrTransmisiones(indiceCliente, indiceServicio).SegundosDesdeUltimoIntento = 0

    End Sub
    ''' <summary>
    ''' Loads a client's row, restricted to the delivery types this module supports, into slot
    ''' indiceCliente. It copies the protocol-specific settings and then creates and starts the
    ''' client's ClassThread. With no matching row nothing is changed. A query failure clears
    ''' bConexionMySql.
    ''' </summary>
    Public Sub RellenarDatosCliente(ByVal indiceCliente As Int16, ByVal idCliente As Int32)
        Dim sSql As String
        '
        sSql = "SELECT * FROM Clientes WHERE idCliente = " & Trim(idCliente)
        sSql = sSql & " AND (idTipoEnvio = " & Trim(TipoTransmision_Drasara_Ftp) & " OR IdTipoEnvio = " & Trim(TipoTransmision_Drasara_Http)
        sSql = sSql & " OR IdTipoEnvio = " & Trim(4S) & " OR IdTipoEnvio = " & Trim(5S)
        sSql = sSql & " OR IdTipoEnvio = " & Trim(6S) & " OR IdTipoEnvio = " & Trim(7S) & ")"

        '
        Dim ada As System.Data.Odbc.OdbcDataAdapter
        '
        Dim dts As DataTable
        '
        dts = New DataTable
        '
        Try
            ada = New System.Data.Odbc.OdbcDataAdapter(sSql, odbcMySql)
            ada.Fill(dts)
            ada.Dispose()
        Catch ex As Exception
            Call WriteLog("RellenarDatosCliente: SQL sentence " & sSql & ". ERR: " & ex.ToString, 0)
            bConexionMySql = False
            Exit Sub
        End Try
        '
        ada = Nothing
        '
        Try
            If (dts.Rows.Count > 0) Then
                arrClientes(indiceCliente).idCliente = idCliente
                arrClientes(indiceCliente).Cliente = Trim(dts.Rows(0)("nbCliente"))
                arrClientes(indiceCliente).DirectorioTransmision = ""
                arrClientes(indiceCliente).Estado = 0
                ' idTipoProtocolo chooses which column group is read below, and it is also handed
                ' to the thread.
                arrClientes(indiceCliente).idTipoProtocolo = CShort(dts.Rows(0)("idTipoEnvio"))
                arrClientes(indiceCliente).NivelTrace = CShort(dts.Rows(0)("Trace"))
                arrClientes(indiceCliente).bEmailError = CBool(dts.Rows(0)("emailError"))
                arrClientes(indiceCliente).EmailErrorAdd = Trim(CStr(dts.Rows(0)("emailErrorAdd")))
                '
                Select Case arrClientes(indiceCliente).idTipoProtocolo
                    Case TipoTransmision_Drasara_Ftp
                        arrClientes(indiceCliente).FtpData.Directorio = Trim(CStr(dts.Rows(0)("Envio_Ftp_Directorio")))
                        arrClientes(indiceCliente).FtpData.FtpAdd = Trim(CStr(dts.Rows(0)("Envio_Ftp_Host")))
                        arrClientes(indiceCliente).FtpData.FtpPassive = CShort(dts.Rows(0)("Envio_Ftp_Passive"))
                        arrClientes(indiceCliente).FtpData.TLS = CShort(dts.Rows(0)("Envio_Ftp_ftps"))
                        arrClientes(indiceCliente).FtpData.Port = Trim(CStr(dts.Rows(0)("Envio_Ftp_Puerto")))
                        arrClientes(indiceCliente).FtpData.Pwd = Trim(CStr(dts.Rows(0)("Envio_Ftp_Password")))
                        arrClientes(indiceCliente).FtpData.User = Trim(CStr(dts.Rows(0)("Envio_Ftp_Usuario")))
                    Case TipoTransmision_Drasara_Http
                        arrClientes(indiceCliente).HttpData.Pwd = Trim(CStr(dts.Rows(0)("Envio_Http_Password")))
                        arrClientes(indiceCliente).HttpData.Url = Trim(CStr(dts.Rows(0)("Envio_Http_Url")))
                        If InStr(LCase(arrClientes(indiceCliente).HttpData.Url), "http://") = 0 And InStr(LCase(arrClientes(indiceCliente).HttpData.Url), "https://") = 0 Then
                            arrClientes(indiceCliente).HttpData.Url = "http://" & arrClientes(indiceCliente).HttpData.Url
                        End If
                        arrClientes(indiceCliente).HttpData.User = Trim(CStr(dts.Rows(0)("Envio_Http_Usuario")))
                    ' Type 4 reads the same FTP columns but forces Passive and TLS to 0. It reuses
                    ' the Envio_Ftp_ftps column as iKey instead.
                    Case 4S
                        arrClientes(indiceCliente).FtpData.Directorio = Trim(CStr(dts.Rows(0)("Envio_Ftp_Directorio")))
                        arrClientes(indiceCliente).FtpData.FtpAdd = Trim(CStr(dts.Rows(0)("Envio_Ftp_Host")))
                        arrClientes(indiceCliente).FtpData.FtpPassive = 0
                        arrClientes(indiceCliente).FtpData.TLS = 0
                        arrClientes(indiceCliente).FtpData.Port = Trim(CStr(dts.Rows(0)("Envio_Ftp_Puerto")))
                        arrClientes(indiceCliente).FtpData.Pwd = Trim(CStr(dts.Rows(0)("Envio_Ftp_Password")))
                        arrClientes(indiceCliente).FtpData.User = Trim(CStr(dts.Rows(0)("Envio_Ftp_Usuario")))
                        arrClientes(indiceCliente).FtpData.iKey = CInt(dts.Rows(0)("Envio_Ftp_ftps"))
                        ' A non-zero iKey makes sure the c:\drasara\keys\ directory exists, then
                        ' calls ObtenerFicheroKeySFTP for this client.
                        If arrClientes(indiceCliente).FtpData.iKey <> 0 Then
                            Call CrearDirectoriosNecesarios("c:", "\drasara\keys\")
                            ObtenerFicheroKeySFTP(odbcMySql, arrClientes(indiceCliente).idCliente)
                        End If
                    ' Types 5, 6 and 7 load only Url and Pwd. Unlike the
                    ' TipoTransmision_Drasara_Http case, HttpData.User is not read here.
                    Case 5S
                        arrClientes(indiceCliente).HttpData.Pwd = Trim(CStr(dts.Rows(0)("Envio_Http_Password")))
                        arrClientes(indiceCliente).HttpData.Url = Trim(CStr(dts.Rows(0)("Envio_Http_Url")))
                        If InStr(LCase(arrClientes(indiceCliente).HttpData.Url), "http://") = 0 And InStr(LCase(arrClientes(indiceCliente).HttpData.Url), "https://") = 0 Then
                            arrClientes(indiceCliente).HttpData.Url = "http://" & arrClientes(indiceCliente).HttpData.Url
                        End If
                    Case 6S
                        arrClientes(indiceCliente).HttpData.Pwd = Trim(CStr(dts.Rows(0)("Envio_Http_Password")))
                        arrClientes(indiceCliente).HttpData.Url = Trim(CStr(dts.Rows(0)("Envio_Http_Url")))
                        If InStr(LCase(arrClientes(indiceCliente).HttpData.Url), "http://") = 0 And InStr(LCase(arrClientes(indiceCliente).HttpData.Url), "https://") = 0 Then
                            arrClientes(indiceCliente).HttpData.Url = "http://" & arrClientes(indiceCliente).HttpData.Url
                        End If
                    Case 7S
                        arrClientes(indiceCliente).HttpData.Pwd = Trim(CStr(dts.Rows(0)("Envio_Http_Password")))
                        arrClientes(indiceCliente).HttpData.Url = Trim(CStr(dts.Rows(0)("Envio_Http_Url")))
                        If InStr(LCase(arrClientes(indiceCliente).HttpData.Url), "http://") = 0 And InStr(LCase(arrClientes(indiceCliente).HttpData.Url), "https://") = 0 Then
                            arrClientes(indiceCliente).HttpData.Url = "http://" & arrClientes(indiceCliente).HttpData.Url
                        End If
                End Select
                '
                arrClientes(indiceCliente).Thread = New ClassThread(indiceCliente, arrClientes(indiceCliente).idTipoProtocolo)
                arrClientes(indiceCliente).Thread.Start()

            End If
            '
            dts = Nothing
            '
        Catch ex As Exception
            Call WriteLog("RellenarDatosCliente: " & ex.ToString, 0)
            bConexionMySql = False
            Call GuardarComoCorreo(odbcMySql, "Error, Transmisor, RellenarDatosCliente", "Maquina: " & Maquina & ".Error en RellenarDatosCliente: Sentencia Sql = " & sSql & ". ERR = " & ex.ToString)
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Counts the allowed services that match the current file. It returns 0 when at least one
    ''' exists. It returns -1 when the count is zero, when no row or a null comes back, or when the
    ''' query fails (Exit Function leaves the initial -1). It returns 1 if reading the result
    ''' throws.
    ''' </summary>
    Public Function CheckIfExistenServicios() As Int32
        'Comprueba si existe el servicio para que no dé error al buscar clientes
        CheckIfExistenServicios = -1
        '
        Dim dtsTmp As DataTable
        Dim sSql As String
        Dim odbcDataAdapter1 As System.Data.Odbc.OdbcDataAdapter
        '
        sSql = "SELECT COUNT(idServicio) FROM Servicios"
        sSql = sSql & " WHERE Prohibido = 0"
        sSql = sSql & " AND SiglasProducto = ?"
        sSql = sSql & " AND idCompe = " & Trim(strArchivoEncontrado.idCompe)
        ' Unlike the two search methods, idTabla is OR'd into the idEquipo group here and
        ' idCuarentena is not filtered. The count can therefore include services those searches
        ' exclude.
        sSql = sSql & " AND (idEquipo =  0"
        sSql = sSql & " OR idEquipo =  " & Trim(strArchivoEncontrado.idLoc)
        sSql = sSql & " OR idEquipo =  " & Trim(strArchivoEncontrado.idVis)
        sSql = sSql & " OR idTabla =  " & Trim(strArchivoEncontrado.idTabla)
        sSql = sSql & ")"
        '
        dtsTmp = New DataTable
        '
        Try
            odbcDataAdapter1 = New System.Data.Odbc.OdbcDataAdapter(sSql, odbcMySql)
            odbcDataAdapter1.SelectCommand.Parameters.AddWithValue("@SiglasProducto", Trim(strArchivoEncontrado.SiglasServicio))
            odbcDataAdapter1.Fill(dtsTmp)
            '
            odbcDataAdapter1.Dispose()
            '
        Catch ex As Exception
            Call WriteLog("CheckIfExistenServicios: SQL sentence " & sSql & ". ERR: " & ex.ToString, 0)
            bConexionMySql = False
            Exit Function
        End Try
        '
        odbcDataAdapter1 = Nothing
        '
        Try
            If dtsTmp.Rows.Count > 0 Then

                ' A null count leaves the result at -1 without writing a log line.
                If Not IsDBNull(dtsTmp.Rows(0).Item(0)) Then
                    If dtsTmp.Rows(0).Item(0) <> 0 Then
                        CheckIfExistenServicios = 0
                    Else
                        Call WriteLog("CheckIfExistenServicios, No existe servicio: Sentencia Sql = " & sSql & ".  Fichero: " & strArchivoEncontrado.Archivo, 0)
                        CheckIfExistenServicios = -1
                    End If
                End If
            Else
                Call WriteLog("CheckIfExistenServicios, No existe servicio: Sentencia Sql = " & sSql & ".  Fichero: " & strArchivoEncontrado.Archivo, 0)
            End If
            '
        Catch ex As Exception
            Call WriteLog("Error en CheckIfExistenServicios: Sentencia Sql = " & sSql & ". ERR = " & ex.ToString, 0)
            bConexionMySql = False
            CheckIfExistenServicios = 1
        End Try
        '
        '
    End Function
    ''' <summary>
    ''' Registers every allowed, non-quarantined subscriber of the current file's service under
    ''' IndiceServicio. Clients already active are not excluded. Rows with a delivery type outside
    ''' the supported set are logged instead of skipped silently.
    ''' </summary>
    Public Sub BuscarClientesParaServicioNuevo(ByVal IndiceServicio As Int16)
        '
        Dim TablaClientes As DataTable
        '
        Dim i As Int32
        Dim RecordData As Object
        Dim idCliente As Int32
        Dim iIndiceCliente As Int16
        '
        Dim odbcDataAdapter1 As System.Data.Odbc.OdbcDataAdapter
        '
        Dim sSql As String
        '
        sSql = "SELECT SER.*, CLI.idTipoEnvio FROM Servicios SER, Clientes CLI"
        sSql = sSql & " WHERE Prohibido = 0 AND SER.idCuarentena = 0"
        sSql = sSql & " AND SiglasProducto = ?"
        sSql = sSql & " AND idCompe = " & Trim(strArchivoEncontrado.idCompe)
        '
        If strArchivoEncontrado.idTabla <> 0 Then
            sSql = sSql & " AND idTabla =  " & Trim(strArchivoEncontrado.idTabla)
        Else
            sSql = sSql & " AND (idEquipo =  0"
            sSql = sSql & " OR idEquipo =  " & Trim(strArchivoEncontrado.idLoc)
            sSql = sSql & " OR idEquipo =  " & Trim(strArchivoEncontrado.idVis)
            sSql = sSql & ")"
        End If
        If ListaClientesSeleccionados <> "" Then
            sSql = sSql & " AND SER.idCliente IN " & ListaClientesSeleccionados
        End If
        sSql = sSql & " AND SER.idCliente = CLI.idCliente"
        '
        TablaClientes = New DataTable
        '
        Try
            odbcDataAdapter1 = New System.Data.Odbc.OdbcDataAdapter(sSql, odbcMySql)
            odbcDataAdapter1.SelectCommand.Parameters.AddWithValue("@SiglasProducto", Trim(strArchivoEncontrado.SiglasServicio))
            odbcDataAdapter1.Fill(TablaClientes)
            odbcDataAdapter1.Dispose()
        Catch ex As Exception
            Call WriteLog("BuscarClientesParaServicioNuevo: SQL sentence " & sSql & ". ERR: " & ex.ToString, 0)
            bConexionMySql = False
            Exit Sub
        End Try
        '
        odbcDataAdapter1 = Nothing
        '
        Try
            For i = 0 To TablaClientes.Rows.Count - 1
                ' RecordData is an Object, so the comparisons below are late-bound. OrElse stops
                ' at the first type that matches.
                RecordData = TablaClientes.Rows(i)("idTipoEnvio")
                If (RecordData = TipoTransmision_Drasara_Http OrElse RecordData = 5S OrElse RecordData = 6S _
                    OrElse RecordData = TipoTransmision_Drasara_Ftp OrElse RecordData = 4S OrElse RecordData = 7S) Then
                    idCliente = CInt(TablaClientes.Rows(i)("idCliente"))
                    ' Reuses an existing slot for a known client, so running this again for the
                    ' same service overwrites that client's cell through AnadirServicioCliente.
                    iIndiceCliente = GetIndiceCliente(idCliente)
                    Call AnadirServicioCliente(IndiceServicio, iIndiceCliente, CInt(TablaClientes.Rows(i)("idServicio")), CInt(TablaClientes.Rows(i)("idProducto")))
                Else
                    Call WriteLog("BuscarClientesParaServicioNuevo, no existe servicio, o tipo de envio,  transmitible para " & strArchivoEncontrado.nbServicio, 0)
                End If
            Next
            TablaClientes = Nothing
        Catch ex As Exception
            Call WriteLog("Error en BuscarClientesParaServicioNuevo: " & ex.ToString, 0)
            bConexionMySql = False
            Call GuardarComoCorreo(odbcMySql, "Error, Transmisor, BuscarClientesParaServicioNuevo", "Maquina: " & Maquina & ". Error en BuscarClientesParaServicioNuevo: Sentencia Sql = " & sSql & ". ERR = " & ex.ToString)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Polls the Seguridad table for a stop request addressed to this machine. If
    ''' "PARAR-TRS-&lt;machine name&gt;" exists, it sets bPararTransmisiones and returns True. It
    ''' then rewrites that record to "PARADO-TRS-&lt;machine name&gt;" and deletes "TRS-&lt;MACHINE
    ''' NAME&gt;". With no request the flag is cleared. If the SELECT fails, it returns False and
    ''' leaves bPararTransmisiones unchanged.
    ''' </summary>
    Public Function ComprobarSiParar() As Boolean
        Dim sFuncionPausarImportador As String
        Dim sFuncionParadoImportador As String
        Dim sSql As String
        Dim iRecordsAffected As Int32
        '
        Dim sAho As String
        '
        sAho = String.Format("{0:0000}", My.Computer.Clock.GmtTime.Year) & "-" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Month) & "-" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Day)
        sAho = sAho & "T" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Hour) & ":" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Minute) & ":" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Second)
        '
        sFuncionPausarImportador = "PARAR-TRS-" & My.Computer.Name
        sFuncionParadoImportador = "PARADO-TRS-" & My.Computer.Name
        ComprobarSiParar = False
        '
        'Comprobamos si tenemos que pararnos
        '
        Try
            sSql = "SELECT * FROM Seguridad WHERE FinCopia = ?"
            '
            '
            Dim dts As DataTable
            dts = New DataTable
            Dim ada As System.Data.Odbc.OdbcDataAdapter
            '
            Try
                ada = New System.Data.Odbc.OdbcDataAdapter(sSql, odbcMySql)
                ada.SelectCommand.Parameters.AddWithValue("@FinCopia", sFuncionPausarImportador)
                ada.Fill(dts)
                ada.Dispose()
            Catch ex As Exception
                Call WriteLog("ComprobarSiParar: SQL sentence " & sSql & ". ERR: " & ex.ToString, 0)
                bConexionMySql = False
                Exit Function
            End Try
            '
            ada = Nothing

            '
            If dts.Rows.Count > 0 Then
                bPararTransmisiones = True
                ComprobarSiParar = True
                ' 
                sSql = "UPDATE Seguridad SET FinCopia = ? WHERE FinCopia = ?"
                Dim odbcComand As System.Data.Odbc.OdbcCommand
                odbcComand = New System.Data.Odbc.OdbcCommand(sSql, odbcMySql)
                ' The positions matter: the first "?" is the new SET value and the second is the
                ' WHERE value, so these two lines must stay in this order.
                odbcComand.Parameters.AddWithValue("@FinCopiaNueva", sFuncionParadoImportador)
                odbcComand.Parameters.AddWithValue("@FinCopia", sFuncionPausarImportador)
                Try
                    ' Errors from the acknowledgement UPDATE are ignored. The method still reports
                    ' the stop.
                    iRecordsAffected = odbcComand.ExecuteNonQuery
                Catch ex As Exception
                End Try
                odbcComand = Nothing
                '
                sFuncionPausarImportador = "TRS-" & UCase(My.Computer.Name)
                sSql = "DELETE FROM Seguridad WHERE FinCopia = ?"
                '
                odbcComand = New System.Data.Odbc.OdbcCommand(sSql, odbcMySql)
                odbcComand.Parameters.AddWithValue("@FinCopia", sFuncionPausarImportador)
                Try
                    iRecordsAffected = odbcComand.ExecuteNonQuery
                Catch ex As Exception
                End Try

            Else
                ' Clearing the flag here means removing the PARAR record lets transmissions resume
                ' on the next poll.
                bPararTransmisiones = False
                '
            End If
            '
            dts = Nothing
            '
        Catch ex As Exception
            Call WriteLog("ComprobarSiParar. ERR: " & ex.ToString, 0)
        End Try
        '
    End Function
    ''' <summary>
    ''' Replays every RES_CLI_*.txt file found at any depth under the log folder by passing it to
    ''' ActualizarResultadosDesdeFichero. The file named for the current hour and minute in today's
    ''' folder is skipped. For example, at 09:05 that is RES_CLI_09_05.txt under sFechaHoy.
    ''' </summary>
    Public Sub ActualizarResultadosDesdeTexto()
        '
        Dim dirInfo As Microsoft.VisualBasic.FileIO.SearchOption
        Dim sRs As String
        '
        Dim sHora As String
        Dim sMinutos As String
        Dim sHoraMin As String
        sHora = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour)
        sMinutos = String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute)
        '
        sHoraMin = sHora & "_" & sMinutos
        '
        Try
            ' GetFiles returns full paths, which is why each path is compared with the full
            ' RutaLocal path of the current file.
            For Each sRs In My.Computer.FileSystem.GetFiles( _
                RutaLocal(DiscoBase & "\Drasara\log\"), Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "RES_CLI_*.txt")
                '
                If sRs <> RutaLocal(DiscoBase & "\Drasara\log\" & sFechaHoy & "\RES_CLI_" & sHoraMin & ".txt") Then
                    '
                    Call ActualizarResultadosDesdeFichero(sRs, "")
                End If
            Next
        Catch ex As Exception
            Call WriteLog(ex.ToString, 0)
        End Try
    End Sub
    ''' <summary>
    ''' Treats each line of the file as one SQL statement and runs the statements in file order.
    ''' Nothing happens if the file is missing or bConexionMySql is already False. The file is
    ''' deleted only when every line succeeded.
    ''' </summary>
    Public Sub ActualizarResultadosDesdeFichero(ByVal sFicheroResultados As String, ByVal sLogfile As String)
        Dim arrData() As String
        '
        Try
            If System.IO.File.Exists(RutaLocal(sFicheroResultados)) = True Then
                '
                If bConexionMySql Then
                    Dim odbcComand As System.Data.Odbc.OdbcCommand
                    Dim iTmp As Int32
                    Dim i As Int32
                    Dim bNoEliminar As Boolean
                    bNoEliminar = False
                    '
                    arrData = System.IO.File.ReadAllLines(RutaLocal(sFicheroResultados))
                    '
                    For i = 0 To UBound(arrData)
                        ' Each line is executed exactly as written, so one line must hold one
                        ' complete statement.
                        odbcComand = New System.Data.Odbc.OdbcCommand(arrData(i), odbcMySql)
                        Try
                            iTmp = odbcComand.ExecuteNonQuery
                        Catch ex As Exception
                            ' On the first failing line the connection is marked lost and the
                            ' method returns, keeping the file. On the next pass all of its lines,
                            ' including those that already succeeded, run again.
                            bConexionMySql = False
                            Call WriteLog("No se puede actualizar el resultado guardado en el archivo " & sFicheroResultados _
                                          & Err.ToString & " SentenciaSQL = " & arrData(i), 0)
                            bNoEliminar = True
                            Exit Sub
                        End Try
                    Next
                    If bNoEliminar = False Then
                        Try
                            ' A failed delete is ignored, and the file is then processed again on
                            ' the next scan.
                            System.IO.File.Delete(RutaLocal(sFicheroResultados))
                        Catch ex As Exception

                        End Try
                    End If
                    '
                End If
                '
            End If
            '
        Catch ex As Exception
            '
        End Try
    End Sub
    ''' <summary>
    ''' Does the same as ActualizarResultadosDesdeTexto for MAIL_CLI_*.txt files, again skipping the
    ''' file named for the current hour and minute.
    ''' </summary>
    Public Sub ActualizarCorreosDesdeTexto()
        '
        Dim dirInfo As Microsoft.VisualBasic.FileIO.SearchOption
        Dim sRs As String
        '
        Dim sHora As String
        Dim sMinutos As String
        Dim sHoraMin As String
        sHora = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour)
        sMinutos = String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute)
        '
        sHoraMin = sHora & "_" & sMinutos
        '
        Try
            For Each sRs In My.Computer.FileSystem.GetFiles( _
                RutaLocal(DiscoBase & "\Drasara\log\"), Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories, "MAIL_CLI_*.txt")
                '
                If sRs <> RutaLocal(DiscoBase & "\Drasara\log\" & sFechaHoy & "\MAIL_CLI_" & sHoraMin & ".txt") Then
                    '
                    Call ActualizarCorreosDesdeFichero(sRs)
                End If
            Next
        Catch ex As Exception
            Call WriteLog(ex.ToString, 0)
        End Try
    End Sub
    ''' <summary>
    ''' Replays each line of a mail file as SQL and deletes the file only when all lines succeed.
    ''' Unlike ActualizarResultadosDesdeFichero, a failing line is logged but bConexionMySql is left
    ''' set.
    ''' </summary>
    Public Sub ActualizarCorreosDesdeFichero(ByVal sFicheroCorroeos As String)
        Dim arrData() As String
        '
        Try
            If System.IO.File.Exists(RutaLocal(sFicheroCorroeos)) = True Then
                '
                If bConexionMySql Then
                    Dim odbcComand As System.Data.Odbc.OdbcCommand
                    Dim iTmp As Int32
                    Dim i As Int32
                    Dim bNoEliminar As Boolean
                    bNoEliminar = False
                    '
                    arrData = System.IO.File.ReadAllLines(RutaLocal(sFicheroCorroeos))
                    '
                    For i = 0 To UBound(arrData)
                        odbcComand = New System.Data.Odbc.OdbcCommand(arrData(i), odbcMySql)
                        Try
                            iTmp = odbcComand.ExecuteNonQuery
                        Catch ex As Exception
                            Call WriteLog("No se puede actualizar el resultado guardado en el archivo " & sFicheroCorroeos _
                                          & Err.ToString & " SentenciaSQL = " & arrData(i), 0)
                            bNoEliminar = True
                            Exit Sub
                        End Try
                    Next
                    If bNoEliminar = False Then
                        Try
                            System.IO.File.Delete(RutaLocal(sFicheroCorroeos))
                        Catch ex As Exception

                        End Try
                    End If
                    '
                End If
                '
            End If
            '
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Deletes the Seguridad rows whose FinCopia equals sFunc, using the connection passed in
    ''' rather than odbcMySql. Every error is swallowed and nothing is reported back.
    ''' </summary>
    Public Sub BorrarRegistroParado(ByVal odbcMysqlTmp As System.Data.Odbc.OdbcConnection, ByVal sFunc As String)
        Try
            Dim odbcComand As System.Data.Odbc.OdbcCommand
            Dim iRecordsAffected As Integer
            Dim sSql As String
            sSql = "DELETE FROM Seguridad WHERE FinCopia = ?"
            '
            odbcComand = New System.Data.Odbc.OdbcCommand(sSql, odbcMysqlTmp)
            odbcComand.Parameters.AddWithValue("@FinCopia", sFunc)
            Try
                iRecordsAffected = odbcComand.ExecuteNonQuery
            Catch exODBC As Exception
            End Try
        Catch ex As Exception
            '
        End Try
    End Sub
End Module
