''' <summary>
''' Builds the competition-list XML files from the database, names them after Datos_DLL.TipoXml and
''' the padded competition number, and then publishes each one. TCM_Preparar runs TCM_Generar for
''' the current type. When that type is TCM, it switches Datos_DLL.TipoXml to TCMF and then to TCMT
''' and runs TCMF_TCMT_Generar for each. Every generator opens the shared streamWriter, calls the
''' section writers in document order, closes the file, checks its nodes with Comprobar_Nodos_Xml
''' and then hands it off or copies it. The section writers share sFichero_XML, sLinea, sql and
''' streamWriter, so the file name must be set and the writer opened before any of them runs, and
''' only one file can be in progress at a time. Queries run over the odbcMysql connection. A failed
''' query is only logged and leaves its section empty.
''' </summary>
Module Mdl_Xml_TCM

    ''' <summary>
    ''' Returns 0 on success or the first negative or nonzero code. Exceptions thrown while writing
    ''' a file propagate to the caller unchanged. For any starting type other than TCM, only
    ''' TCM_Generar runs. Starting from TCM, Datos_DLL.TipoXml is left at XML_TIPO_TCMT on return,
    ''' even when an earlier step failed, because the two assignments are not guarded by the result.
    ''' </summary>
    Public Function TCM_Preparar(ByRef sMensaje As String) As Short
        ' Starting from TCM, TCMF and TCMT follow only while the runs before succeed, so the
        ' return value and sMensaje are those of the first failure.
        TCM_Preparar = TCM_Generar(sMensaje)

        ' TCM_Generar does not change Datos_DLL.TipoXml, so this still tests the type the caller
        ' set.
        Select Case Datos_DLL.TipoXml

            Case XML_TIPO_TCM
                ' The type must be switched before the call, because the file name, the DG header,
                ' the send record and the history query filter all read Datos_DLL.TipoXml.
                Datos_DLL.TipoXml = XML_TIPO_TCMF
                If TCM_Preparar = 0 Then TCM_Preparar = TCMF_TCMT_Generar(sMensaje)

                Datos_DLL.TipoXml = XML_TIPO_TCMT
                If TCM_Preparar = 0 Then TCM_Preparar = TCMF_TCMT_Generar(sMensaje)

        End Select


    End Function


    ''' <summary>
    ''' Result codes are 0 for success, -9999 when the node check reports a message, -2003 when the
    ''' local copy fails, or whatever nonzero value SalvarFicheroAEnviar returns. An exception while
    ''' writing closes the file and is rethrown instead of producing a code.
    ''' </summary>
    Public Function TCM_Generar(ByRef sMensaje As String) As Short

        TCM_Generar = 0

        '------------------------------
        'Nombre del archivo
        '------------------------------
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)

        ' Only TC1 adds the client number. For example, TipoXml "TC1", iCom 7 and iCli 12 give
        ' "TC1_00007_00012", while "TCM" with iCom 7 gives "TCM_00007". The empty TCM case and any
        ' unlisted type keep the base name.
        Select Case Datos_DLL.TipoXml

            Case XML_TIPO_TCM, XML_TIPO_TCMF, XML_TIPO_TCMT
            Case XML_TIPO_TC1
                sFichero_XML = sFichero_XML & "_" & String.Format("{0:00000}", Datos_Param.iCli)

        End Select

        ' The 00000 format pads to at least five digits. Larger numbers simply produce longer
        ' names.
        sFichero_XML = sFichero_XML & ".Xml"


        '------------------------------
        'Directorio
        '------------------------------
        Dim Directorio As String = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"


        '------------------------------
        'Abrimos en archivo
        '------------------------------
        streamWriter = New System.IO.StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & Directorio & sFichero_XML), False, System.Text.Encoding.UTF8)
        ' The writer is created outside the Try, so a path that cannot be opened throws straight
        ' to the caller. The False argument overwrites any existing file of the same name.
        Try

        '------------------------------
        'Formamos la cabecera
        '------------------------------
        streamWriter.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) & "?>")
        ' The root element stays open until the last WriteLine inside the Try. The sections
        ' between are written in the order the node check lists them.
        streamWriter.WriteLine("<Competiciones>")

        '------------------------------
        ' Datos Generales
        '------------------------------
        TCM_Seccion_Datos_Generales()

        '------------------------------
        'Seccion Deportes
        '------------------------------
        streamWriter.WriteLine(Chr(9) & "<Deportes>")
        ' A query failure in this writer is only logged, so the Deportes element can be written
        ' empty without aborting the file.
        TCM_Seccion_Deportes()
        streamWriter.WriteLine(Chr(9) & "</Deportes>")

        '------------------------------
        'Seccion Idiomas
        '------------------------------
        streamWriter.WriteLine(Chr(9) & "<Idiomas>")
        TCM_Seccion_Idiomas()
        streamWriter.WriteLine(Chr(9) & "</Idiomas>")

        '------------------------------
        'Seccion Lista de competiciones
        '------------------------------
        streamWriter.WriteLine(Chr(9) & "<ListaCompeticiones>")

        ' TC1 lists only competitions served to the clients of Datos_Param.iCli. The TCM family
        ' lists rows from Competiciones, filtered by type inside TCM_Seccion_ListaCompeticiones.
        Select Case Datos_DLL.TipoXml

            Case XML_TIPO_TCM, XML_TIPO_TCMF, XML_TIPO_TCMT
                TCM_Seccion_ListaCompeticiones()

            Case XML_TIPO_TC1
                TCM_Seccion_ListaCompeticiones_Clientes()

        End Select

        streamWriter.WriteLine(Chr(9) & "</ListaCompeticiones>")

        '------------------------------
        'Fin del archivo
        '------------------------------
        streamWriter.WriteLine("</Competiciones>")
        Catch
            ' The file handle is released and the shared writer cleared before the exception is
            ' rethrown. The partly written file stays on disk and is neither checked nor
            ' published.
            streamWriter.Close()
            streamWriter = Nothing
            Throw
        End Try
        '------------------------------
        streamWriter.Flush()
        ' The file is closed before the check, so it is complete and unlocked when
        ' Comprobar_Nodos_Xml reads it back from the same path.
        streamWriter.Close()
        streamWriter = Nothing

        '---------------------------------------------------
        'COMPROBAMOS QUE EL XML SE HA GENERADO BIEN
        '---------------------------------------------------
        sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & Directorio & sFichero_XML, "<Competiciones>,<DG,<Deportes,<Deporte,<Idiomas,<IDM,<ListaCompeticiones,<Competicion,<FASE")

        ' Any non-empty message from the check counts as failure, and the file is neither sent nor
        ' copied.
        If sMensaje <> "" Then
            TCM_Generar = -9999
            Exit Function
        End If


        '------------------------------
        'Operaciones Complementarias
        '------------------------------
        If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then

            ' The test uses UCase, so "REMOTO" matches in any letter case anywhere in
            ' Directorio_OnLine. In that case the file is passed to SalvarFicheroAEnviar instead
            ' of being copied, and that call's return value becomes this function's result.
            TCM_Generar = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & Directorio & sFichero_XML, sMensaje)
            If TCM_Generar <> 0 Then
                ' The file path and target tables are prefixed to the text left in sMensaje, so
                ' the caller sees both the context and the underlying error.
                sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & Directorio & sFichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                Exit Function
            Else
                ' bErrorGenerando is cleared only after a successful publish. On every failure
                ' path it keeps whatever value it had before.
                bErrorGenerando = False
            End If

        Else

            'Directamente en el mismo servidor en el que aON
            Try
                ' The destination is plain concatenation of Unidad_OnLine, Directorio_OnLine and
                ' the file name, so Directorio_OnLine must already end with a path separator.
                FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & Directorio & sFichero_XML),
                         RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML))
                bErrorGenerando = False

            Catch ex As Exception
                ' The exception detail is dropped. The message only names the source and
                ' destination paths.
                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & Directorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                TCM_Generar = -2003
                Exit Function
            End Try

        End If

    End Function

    ''' <summary>
    ''' Follows the same open, write, check and publish sequence as TCM_Generar, with these
    ''' differences: the name never takes a client suffix, there is no Idiomas section, competitions
    ''' come from the history tables without FASE children, bErrorGenerando is never touched, and a
    ''' failed remote save returns its code without wrapping sMensaje.
    ''' </summary>
    Public Function TCMF_TCMT_Generar(ByRef sMensaje As String) As Short

        TCMF_TCMT_Generar = 0

        '------------------------------
        'Nombre del archivo
        '------------------------------
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)

        ' The name is always TipoXml_ccccc.Xml, so a TCMF file and a TCMT file for the same
        ' competition number sit side by side in the same directory.
        sFichero_XML = sFichero_XML & ".Xml"


        '------------------------------
        'Directorio
        '------------------------------
        Dim Directorio As String = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"


        '------------------------------
        'Abrimos en archivo
        '------------------------------
        streamWriter = New System.IO.StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & Directorio & sFichero_XML), False, System.Text.Encoding.UTF8)
        Try

        '------------------------------
        'Formamos la cabecera
        '------------------------------
        streamWriter.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) & "?>")
        streamWriter.WriteLine("<Competiciones>")

        '------------------------------
        ' Datos Generales
        '------------------------------
        TCM_Seccion_Datos_Generales()

        '------------------------------
        'Seccion Deportes
        '------------------------------
        streamWriter.WriteLine(Chr(9) & "<Deportes>")
        TCM_Seccion_Deportes()
        streamWriter.WriteLine(Chr(9) & "</Deportes>")

        '------------------------------
        'Seccion Lista de competiciones
        '------------------------------
        streamWriter.WriteLine(Chr(9) & "<ListaCompeticiones>")
        ' Each competition here is a single empty element built from CompeticionesUID_Detalle, not
        ' from the live Competiciones rows used by TCM_Seccion_Competicion.
        TCMF_TCMT_Seccion_ListaCompeticiones_Histotico()
        streamWriter.WriteLine(Chr(9) & "</ListaCompeticiones>")

        '------------------------------
        'Fin del archivo
        '------------------------------
        streamWriter.WriteLine("</Competiciones>")
        Catch
            streamWriter.Close()
            streamWriter = Nothing
            Throw
        End Try
        '------------------------------
        streamWriter.Flush()
        streamWriter.Close()
        streamWriter = Nothing

        '---------------------------------------------------
        'COMPROBAMOS QUE EL XML SE HA GENERADO BIEN
        '---------------------------------------------------
        sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & Directorio & sFichero_XML, "<Competiciones>,<DG,<Deportes,<Deporte,<Idiomas,<IDM,<ListaCompeticiones,<Competicion,<FASE")

        ' The check is given the same node list as TCM_Generar.
        If sMensaje <> "" Then
            TCMF_TCMT_Generar = -9999
            Exit Function
        End If

        ' Published as TCM is.
        If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
            ' Whatever SalvarFicheroAEnviar returns is passed back as is, and any message it
            ' leaves in sMensaje is not prefixed.
            TCMF_TCMT_Generar = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & Directorio & sFichero_XML, sMensaje)
        Else
            Try
                FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & Directorio & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML))
            Catch ex As Exception
                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & Directorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                ' The function falls through to End Function with -2003; nothing else follows the
                ' copy.
                TCMF_TCMT_Generar = -2003
            End Try
        End If

    End Function

    ''' <summary>
    ''' Writes the single DG header element and then prepares strDatosEnvio for the send record. It
    ''' reads sFichero_XML for FN, FG and nbServicio, so it must run after the generator has built
    ''' the name.
    ''' </summary>
    Public Sub TCM_Seccion_Datos_Generales()
        '------------------------------
        sLinea = "<DG ID=" & Chr(34) & Trim(Datos_Compe.idCompe) & Chr(34) & " "
        ' The previous line ends with a space, so the attributes are separated by two spaces. This
        ' is still valid XML.
        sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8("Listado de todas las competiciones de la temporada") & Chr(34)

        Select Case Datos_DLL.TipoXml

            ' TCM, and also TCMF and TCMT, which reach no case here, get no extra attributes. Only
            ' TC1 inserts CLI and IDCLI between DES and DEP.
            Case XML_TIPO_TCM
                '<DG ID="0" DES="Listado de todas las competiciones de la temporada" DEP="0" FN="TCM_00001.Xml" FG="TCM_00001.Xml" TEMP="18-19"></DG>

            Case XML_TIPO_TC1
                ' Sacar_Datos_Cliente returns text that already starts with a space. On a query
                ' failure it returns an empty string, which leaves CLI and IDCLI out altogether.
                sLinea = sLinea & Sacar_Datos_Cliente()
        End Select

        sLinea = sLinea & " DEP=" & Chr(34) & Trim(Datos_Compe.idDeporte) & Chr(34)
        sLinea = sLinea & " FN=" & Chr(34) & sFichero_XML & Chr(34)
        sLinea = sLinea & " FG=" & Chr(34) & sFichero_XML & Chr(34)
        ' TS is the local clock written as 14 digits in year, month, day, hour, minute, second
        ' order, each part zero-padded, so hour 9 becomes "09".
        Dim dtAhora As Date = My.Computer.Clock.LocalTime
        sLinea = sLinea & " TS=" & Chr(34) & String.Format("{0:0000}", dtAhora.Year) &
                                              String.Format("{0:00}", dtAhora.Month) &
                                              String.Format("{0:00}", dtAhora.Day) &
                                              String.Format("{0:00}", dtAhora.Hour) &
                                              String.Format("{0:00}", dtAhora.Minute) &
                                              String.Format("{0:00}", dtAhora.Second) & Chr(34)

        sLinea = sLinea & " IDUNICO=" & Chr(34) & Trim(Datos_Compe.idCompeUnico) & Chr(34)
        sLinea = sLinea & " TEMP=" & Chr(34) & Trim(Datos_Compe.Temporada) & Chr(34)
        sLinea = sLinea & "></DG>" ' End tag

        streamWriter.WriteLine(Chr(9) & sLinea)

        '------------------------------
        'INSERTAMOS EL REGISTRO EN LA TABLA Envios_Ficheros
        '------------------------------
        ResetStrArchivoEnviar()
        ' The record is cleared and then filled from Datos_Compe and the file name. The local,
        ' visitor and table ids and both match fields are fixed at 0 or empty for these list
        ' files.
        strDatosEnvio.SiglasServicio = Datos_DLL.TipoXml
        strDatosEnvio.nbServicio = sFichero_XML
        strDatosEnvio.SiglasServicioEnHeader = Datos_DLL.TipoXml
        strDatosEnvio.idCompe = Datos_Compe.idCompe
        strDatosEnvio.idCompeUnico = Datos_Compe.idCompeUnico
        strDatosEnvio.idTemp = Datos_Compe.Temporada
        strDatosEnvio.idDep = Datos_Compe.idDeporte
        strDatosEnvio.idLoc = 0
        strDatosEnvio.idVis = 0
        strDatosEnvio.idTabla = 0
        strDatosEnvio.FG = sFichero_XML
        strDatosEnvio.FN = sFichero_XML
        strDatosEnvio.ValdeGameId = ""
        strDatosEnvio.ValdeMatchDay = ""


        '<DG ID="0" DES="Listado de todas las competiciones de la temporada" DEP="0" FN="TCM_00001.Xml" FG="TCM_00001.Xml" TEMP="18-19"></DG>

    End Sub

    ''' <summary>
    ''' Writes one Deporte element per concept of type 4, ordered by idConcepto. If the query fails,
    ''' the error is logged and no rows are written. A DBNull in a text column makes Trim throw, and
    ''' that exception escapes to the generator's Try and aborts the file.
    ''' </summary>
    Public Sub TCM_Seccion_Deportes()
        '------------------------------
        sql = "SELECT * FROM Conceptos"
        ' Type 4 is the same concept type that the competition queries join as DEP.
        sql = sql & " WHERE idTipo = 4" '4
        sql = sql & " ORDER BY idConcepto"

        Dim Tabla As New DataTable

        Dim adaptador As System.Data.Odbc.OdbcDataAdapter
        Try
            adaptador = New System.Data.Odbc.OdbcDataAdapter(sql, odbcMysql)
            adaptador.Fill(Tabla)
            adaptador.Dispose()

        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try

        adaptador = Nothing

        For i As Integer = 0 To Tabla.Rows.Count - 1
            '------------------------------
            sLinea = "<Deporte ID=" & Chr(34) & Trim(Tabla.Rows(i).Item("idConcepto")) & Chr(34) & " "
            sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(Tabla.Rows(i).Item("nbConcepto"))) & Chr(34)
            sLinea = sLinea & " DesC=" & Chr(34) & ANSI_To_UTF8(Trim(Tabla.Rows(i).Item("abrConcepto"))) & Chr(34)
            sLinea = sLinea & " DesEN=" & Chr(34) & ANSI_To_UTF8(Trim(Tabla.Rows(i).Item("nbConceptoING"))) & Chr(34)

            sLinea = sLinea & "></Deporte>" ' End tag
            streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)
        Next

        Tabla = Nothing

        '<Deportes>
        '<Deporte ID="1" DES="FÚTBOL" DesC="FUT" DesEN="SOCCER"></Deporte>
        '<Deporte ID="101" DES="FUTSAL" DesC="FTS" DesEN="FUTSAL"></Deporte>
        '</Deportes>

    End Sub

    ''' <summary>
    ''' Writes one IDM element per concept of type 9, ordered by idConcepto, with the same failure
    ''' and null behaviour as the sports section.
    ''' </summary>
    Public Sub TCM_Seccion_Idiomas()
        '------------------------------
        sql = "SELECT * FROM Conceptos"
        sql = sql & " WHERE idTipo = 9"
        sql = sql & " ORDER BY idConcepto"

        Dim Tabla As New DataTable

        Dim adaptador As System.Data.Odbc.OdbcDataAdapter
        Try
            adaptador = New System.Data.Odbc.OdbcDataAdapter(sql, odbcMysql)
            adaptador.Fill(Tabla)
            adaptador.Dispose()

        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try

        adaptador = Nothing

        For i As Integer = 0 To Tabla.Rows.Count - 1
            '------------------------------
            sLinea = "<IDM ID=" & Chr(34) & Trim(Tabla.Rows(i).Item("idConcepto")) & Chr(34) & " "
            sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(Tabla.Rows(i).Item("nbConcepto"))) & Chr(34)
            sLinea = sLinea & "></IDM>" ' End tag
            streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)
        Next

        Tabla = Nothing

        '<Idiomas>
        '<IDM ID="ESP" DES="Español"></IDM>
        '<IDM ID="ENG" DES="Ingles"></IDM>
        '</Idiomas>

    End Sub

    ''' <summary>
    ''' Both joins are outer joins, so a competition is kept even without a matching sport concept
    ''' or country. PaisINT falls back to 'ZZZ' when no Paises row matches or its value is null.
    ''' </summary>
    Public Sub TCM_Seccion_ListaCompeticiones()

        sql = "SELECT COM.*, DEP.*, IFNULL(PaisINT,'ZZZ') as PaisINT FROM Competiciones COM"

        sql = sql & " LEFT OUTER JOIN Conceptos DEP     ON DEP.idConcepto  = COM.iddeporte"
        sql = sql & "                                  AND DEP.idTipo      = 4"

        sql = sql & " LEFT OUTER JOIN Paises PAIS     ON PAIS.Pais  = COM.Pais"


        Select Case Datos_DLL.TipoXml

            Case XML_TIPO_TCM
                ' TCM lists only competitions whose idEstado is 0.
                sql = sql & " WHERE idEstado = 0"

            Case XML_TIPO_TCMF
                ' TCMF lists competitions of the two sports in any state. The constants are
                ' trimmed into the text of the IN list.
                sql = sql & " WHERE idDeporte IN (" & Trim(DEPORTE_FUTBOL) & "," & Trim(DEPORTE_FUTSAL) & ")"

            ' TCMT adds no WHERE clause, so every competition is listed.
            Case XML_TIPO_TCMT
        End Select

        sql = sql & " ORDER BY idCompe"

        Dim Tabla As New DataTable

        Dim adaptador As System.Data.Odbc.OdbcDataAdapter
        Try
            adaptador = New System.Data.Odbc.OdbcDataAdapter(sql, odbcMysql)
            adaptador.Fill(Tabla)
            adaptador.Dispose()

        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try

        adaptador = Nothing

        For i As Integer = 0 To Tabla.Rows.Count - 1
            ' Each row becomes a Competicion element with its phases. A failure inside
            ' TCM_Seccion_Competicion is logged there and does not stop the loop.
            TCM_Seccion_Competicion(Tabla.Rows(i))

        Next
        Tabla = Nothing


    End Sub

    ''' <summary>
    ''' Works in two queries. First it joins the idCliente values of every client under master
    ''' Datos_Param.iCli into a list; for example, ids 5 and 9 give "5,9". Then it lists the
    ''' competitions served to those clients. With no clients the list is empty, the second
    ''' statement becomes "IN ()", which MySQL rejects, and the section is left empty after logging.
    ''' </summary>
    Public Sub TCM_Seccion_ListaCompeticiones_Clientes()
        Dim Tabla As New DataTable

        sql = "SELECT * FROM Clientes"
        sql = sql & " WHERE idClienteMaster = " & Datos_Param.iCli.ToString


        Dim adaptador As System.Data.Odbc.OdbcDataAdapter

        Dim sClientes As String = ""

        Tabla = New DataTable

        Try
            adaptador = New System.Data.Odbc.OdbcDataAdapter(sql, odbcMysql)
            adaptador.Fill(Tabla)
            adaptador.Dispose()

        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        adaptador = Nothing

        For i As Integer = 0 To Tabla.Rows.Count - 1
            ' The comma is added only before the second and later ids, so the list never starts or
            ' ends with a comma.
            If Trim(sClientes) <> "" Then
                sClientes = sClientes & ","
            End If
            sClientes = sClientes & Trim(Tabla.Rows(i).Item("idCliente"))

        Next

        Tabla = Nothing

        '------------------------------
        ' DATOS DE COMPETICIONES
        '------------------------------
        sql = "SELECT DISTINCT SER.idCompe, COM.*, DEP.*, IFNULL(PaisINT,'ZZZ') as PaisINT"
        sql = sql & " FROM Servicios SER"
        ' Because idEstado is tested in the ON clause, competitions in any other state join no
        ' service row. Their idCliente is then null, and the WHERE clause removes them, so only
        ' state-0 competitions with a service for one of the clients remain.
        sql = sql & " RIGHT OUTER JOIN Competiciones COM ON COM.idCompe = SER.idCompe"
        sql = sql & "                                  AND COM.idEstado= 0"

        sql = sql & " LEFT OUTER JOIN Conceptos DEP     ON DEP.idConcepto  = COM.iddeporte"
        sql = sql & "                                  AND DEP.idTipo      = 4"

        sql = sql & " LEFT OUTER JOIN Paises PAIS     ON PAIS.Pais  = COM.Pais"

        ' DISTINCT collapses the duplicate rows produced when several of the listed clients hold
        ' services for the same competition.
        sql = sql & " WHERE idCliente IN (" & Trim(sClientes) & ")"
        sql = sql & " ORDER BY SER.idCompe"

        Tabla = New DataTable

        Try
            adaptador = New System.Data.Odbc.OdbcDataAdapter(sql, odbcMysql)
            adaptador.Fill(Tabla)
            adaptador.Dispose()

        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        adaptador = Nothing

        For i As Integer = 0 To Tabla.Rows.Count - 1
            TCM_Seccion_Competicion(Tabla.Rows(i))

        Next
        Tabla = Nothing

    End Sub


    ''' <summary>
    ''' The opening tag is written only after every attribute has been read. An exception while
    ''' building the attributes is therefore logged, and nothing at all is written for that row.
    ''' </summary>
    Public Sub TCM_Seccion_Competicion(ByVal aRow As DataRow)
        '------------------------------
        Try

            sLinea = "<Competicion ID=" & Chr(34) & Trim(aRow.Item("idCompe")) & Chr(34)
            sLinea = sLinea & " Des=" & Chr(34) & ANSI_To_UTF8(Trim(aRow.Item("nbCompe"))) & Chr(34)
            ' XML attribute names are case-sensitive, so Des and DES are two separate attributes
            ' carrying the same name. TEQ and TEQU, and CODGEN and IDUNICO, are likewise
            ' duplicates of one column each.
            sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(aRow.Item("nbCompe"))) & Chr(34)

            sLinea = sLinea & " DEP=" & Chr(34) & Trim(aRow.Item("idDeporte")) & Chr(34)
            sLinea = sLinea & " TEQ=" & Chr(34) & Trim(aRow.Item("idTipoEquipo")) & Chr(34)
            sLinea = sLinea & " TEQU=" & Chr(34) & Trim(aRow.Item("idTipoEquipo")) & Chr(34)

            sLinea = sLinea & " AG=" & Chr(34) & Trim(aRow.Item("opcAgencia")) & Chr(34)
            sLinea = sLinea & " RE=" & Chr(34) & Trim(aRow.Item("opcResultados")) & Chr(34)
            sLinea = sLinea & " CRR=" & Chr(34) & Trim(aRow.Item("opcCarrusel")) & Chr(34)
            sLinea = sLinea & " CLF=" & Chr(34) & Trim(aRow.Item("opcClasificacion")) & Chr(34)

            sLinea = sLinea & " TIPO=" & Chr(34) & Trim(aRow.Item("idTipoCompe")) & Chr(34)
            sLinea = sLinea & " TPREVIA=" & Chr(34) & Trim(aRow.Item("idTipoPrevia")) & Chr(34)

            sLinea = sLinea & " CODGEN=" & Chr(34) & Trim(aRow.Item("idCompeUnico")) & Chr(34)
            sLinea = sLinea & " IDUNICO=" & Chr(34) & Trim(aRow.Item("idCompeUnico")) & Chr(34)
            sLinea = sLinea & " TEMP=" & Chr(34) & Trim(aRow.Item("Temporada")) & Chr(34)

            ' AINICIO repeats the Temporada value, not a separate start-year column.
            sLinea = sLinea & " AINICIO=" & Chr(34) & Trim(aRow.Item("Temporada")) & Chr(34)
            sLinea = sLinea & " CATAG=" & Chr(34) & Trim(aRow.Item("idCategoriaAgenda")) & Chr(34)

            ' A null date is written as an empty attribute instead of being passed to Trim, which
            ' would throw on DBNull.
            If Not IsDBNull(aRow.Item("FechaInicio")) Then
                sLinea = sLinea & " FINICIO=" & Chr(34) & Trim(aRow.Item("FechaInicio")) & Chr(34)
            Else
                sLinea = sLinea & " FINICIO=" & Chr(34) & Chr(34)
            End If

            If Not IsDBNull(aRow.Item("FechaFin")) Then
                sLinea = sLinea & " FFIN=" & Chr(34) & Trim(aRow.Item("FechaFin")) & Chr(34)
            Else
                sLinea = sLinea & " FFIN=" & Chr(34) & Chr(34)
            End If

            sLinea = sLinea & " DIV=" & Chr(34) & Trim(aRow.Item("Division")) & Chr(34)
            sLinea = sLinea & " WIDCOMP=" & Chr(34) & Trim(aRow.Item("idCompeElvitra")) & Chr(34)
            sLinea = sLinea & " WIDSEASON=" & Chr(34) & Trim(aRow.Item("idSeasonElvitra")) & Chr(34)
            sLinea = sLinea & " PACOI=" & Chr(34) & ANSI_To_UTF8(Trim(aRow.Item("PaisINT"))) & Chr(34)
            ' This inner Try means a missing or null Pais column omits the PA attribute, instead
            ' of dropping the whole competition as a failure in the other attributes would.
            Try
                sLinea = sLinea & " PA=" & Chr(34) & ANSI_To_UTF8(Trim(aRow.Item("Pais"))) & Chr(34)
            Catch ex As Exception
            End Try

            ' For participant type 101, TPART carries the Division value instead of the type. For
            ' example, Division "2" gives TPART="2".
            Select Case aRow.Item("idTipoParticipante")
                Case 101
                    sLinea = sLinea & " TPART=" & Chr(34) & Trim(aRow.Item("Division")) & Chr(34)
                Case Else
                    sLinea = sLinea & " TPART=" & Chr(34) & Trim(aRow.Item("idTipoParticipante")) & Chr(34)
            End Select

            ' Only TCMF adds IDEST, so that list can show competitions in every state. TCM lists
            ' only state 0 and needs no IDEST.
            Select Case Datos_DLL.TipoXml

                Case XML_TIPO_TCM

                Case XML_TIPO_TCMF
                    sLinea = sLinea & " IDEST=" & Chr(34) & Trim(aRow.Item("idEstado")) & Chr(34)

            End Select

            sLinea = sLinea & ">" ' End tag
            streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)

            '------------------------------
            TCM_Seccion_Fases(aRow)
            '------------------------------

            sLinea = "</Competicion>" ' End tag
            streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)

        Catch ex As Exception
            WriteLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Competition types 1, 4 and 7 get one fixed phase, with ID 0 and GRP 0, taking NJOR from the
    ''' competition row without a query. Every other type reads its rows from CompeticionesFases,
    ''' highest CodFase first. A competition with no phase rows, or whose phase query fails, still
    ''' gets its closing tag from the caller.
    ''' </summary>
    Public Sub TCM_Seccion_Fases(ByVal aRow As DataRow)

        Select Case aRow.Item("idTipoCompe")

            Case 1, 4, 7
                sLinea = "<FASE ID=" & Chr(34) & "0" & Chr(34)
                sLinea = sLinea & " GRP=" & Chr(34) & "0" & Chr(34)
                sLinea = sLinea & " NJOR=" & Chr(34) & Trim(aRow.Item("NJornadas")) & Chr(34)
                sLinea = sLinea & "></FASE>" ' End tag
                streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & sLinea)

            Case Else

                sql = "SELECT FAS.*, nbConcepto as nbFase FROM CompeticionesFases FAS"

                sql = sql & " LEFT OUTER JOIN Conceptos CON     ON CON.idConcepto  = FAS.CodFase"
                ' Concept type 22 holds the phase names; a CodFase with no matching concept leaves
                ' nbFase null, and NFASE is written empty.
                sql = sql & "                                  AND CON.idTipo      = 22"

                ' idCompe is trimmed and inserted as text into the statement.
                sql = sql & " WHERE idCompe = " & Trim(aRow.Item("idCompe"))
                sql = sql & " ORDER BY CodFase DESC"

                Dim Tabla As New DataTable
                Dim adaptador As System.Data.Odbc.OdbcDataAdapter
                Try
                    adaptador = New System.Data.Odbc.OdbcDataAdapter(sql, odbcMysql)
                    adaptador.Fill(Tabla)
                    adaptador.Dispose()

                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Exit Sub
                End Try
                adaptador = Nothing

                For i As Integer = 0 To Tabla.Rows.Count - 1

                    sLinea = "<FASE ID=" & Chr(34) & Trim(Tabla.Rows(i).Item("CodFase")) & Chr(34)
                    sLinea = sLinea & " GRP=" & Chr(34) & Trim(Tabla.Rows(i).Item("TGrupos")) & Chr(34)
                    sLinea = sLinea & " NGRP=" & Chr(34) & Trim(Tabla.Rows(i).Item("NGrupos")) & Chr(34)
                    sLinea = sLinea & " NJOR=" & Chr(34) & Trim(Tabla.Rows(i).Item("NJornadas")) & Chr(34)
                    sLinea = sLinea & " TFASE=" & Chr(34) & Trim(Tabla.Rows(i).Item("TFases")) & Chr(34)
                    sLinea = sLinea & " PTO=" & Chr(34) & Trim(Tabla.Rows(i).Item("Puesto")) & Chr(34)
                    sLinea = sLinea & " NCLF=" & Chr(34) & Trim(Tabla.Rows(i).Item("NClasificados")) & Chr(34)
                    sLinea = sLinea & " NSETS=" & Chr(34) & Trim(Tabla.Rows(i).Item("Sets")) & Chr(34)
                    sLinea = sLinea & " DULTSET=" & Chr(34) & Trim(Tabla.Rows(i).Item("DifUltSet")) & Chr(34)
                    ' Convert.ToString, unlike the Trim calls on the other columns, turns a DBNull
                    ' into an empty string instead of throwing. The phase name is not trimmed.
                    sLinea = sLinea & " NFASE=" & Chr(34) & ANSI_To_UTF8(Convert.ToString(Tabla.Rows(i).Item("nbFase"))) & Chr(34)

                    sLinea = sLinea & "></FASE>" ' End tag
                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & sLinea)

                Next
                Tabla = Nothing

        End Select


    End Sub

    ''' <summary>
    ''' Returns the CLI and IDCLI attributes for master client Datos_Param.iCli, each starting with
    ''' a space so it can be appended directly after DES. Only the first matching row is used. No
    ''' matching row gives both attributes empty, and a query failure returns an empty string.
    ''' </summary>
    Public Function Sacar_Datos_Cliente() As String

        Dim Tabla As DataTable
        Dim adaptador As System.Data.Odbc.OdbcDataAdapter

        Dim ret As String = ""

        sql = "SELECT * FROM ClientesMaster"
        sql = sql & " WHERE idClienteMaster = " & Trim(Datos_Param.iCli)

        Tabla = New DataTable
        Try
            adaptador = New System.Data.Odbc.OdbcDataAdapter(sql, odbcMysql)
            adaptador.Fill(Tabla)
            adaptador.Dispose()

        Catch ex As Exception
            WriteLog(ex.ToString)
            Return ret
        End Try
        adaptador = Nothing

        If Tabla.Rows.Count > 0 Then
            Sacar_Datos_Cliente = " CLI=" & Chr(34) & ANSI_To_UTF8(Trim(Tabla.Rows(0).Item("nbClienteMaster"))) & Chr(34)
            Sacar_Datos_Cliente = Sacar_Datos_Cliente & " IDCLI=" & Chr(34) & Trim(Tabla.Rows(0).Item("idClienteMaster")) & Chr(34)
        Else
            Sacar_Datos_Cliente = " CLI=" & Chr(34) & Chr(34)
            Sacar_Datos_Cliente = Sacar_Datos_Cliente & " IDCLI=" & Chr(34) & Chr(34)
        End If
        Tabla = Nothing

        ret = Sacar_Datos_Cliente

        Return ret

    End Function

    ''' <summary>
    ''' Lists every detail row whose idCompeunico is greater than 0 as a Competicion element with no
    ''' phases. Missing joined rows are filled with defaults: idCompeUnico and idDeporte fall back
    ''' to 0 when there is no CompeticionesUID row, and idEstado falls back to 7 when there is no
    ''' Competiciones row.
    ''' </summary>
    Public Sub TCMF_TCMT_Seccion_ListaCompeticiones_Histotico()

        sql = "SELECT DET.idCompe as idCompe "
        sql = sql & ", DET.nbCompe as nbCompe"
        sql = sql & ", DET.idTipoCompe as idTipoCompe"

        sql = sql & ", IFNULL(UID.idcompeunico,0) as idCompeUnico"
        sql = sql & ", IFNULL(UID.idDeporte,0)    as idDeporte"
        sql = sql & ", IFNULL(COM.idEstado,7)     as idEstado"

        sql = sql & " FROM CompeticionesUID_Detalle DET"
        sql = sql & " LEFT OUTER JOIN CompeticionesUID UID ON UID.idCompeUnico = DET.idCompeUnico"
        sql = sql & " LEFT OUTER JOIN Competiciones    COM ON COM.idCompe      = DET.idCompe"

        sql = sql & " WHERE DET.idCompeunico > 0"

        Select Case Datos_DLL.TipoXml

            Case XML_TIPO_TCMF
                ' The sport filter tests the left-joined UID table in the WHERE clause, so in TCMF
                ' a detail row without a CompeticionesUID row has a null idDeporte and is
                ' excluded. TCMT keeps it with DEP 0.
                sql = sql & " AND UID.idDeporte IN(" & "1" & ", " & "101" & ")"

            Case XML_TIPO_TCMT

        End Select

        sql = sql & " ORDER BY idDeporte, idCompe"

        Dim Tabla As New DataTable
        Dim adaptador As System.Data.Odbc.OdbcDataAdapter
        Try
            adaptador = New System.Data.Odbc.OdbcDataAdapter(sql, odbcMysql)
            adaptador.Fill(Tabla)
            adaptador.Dispose()

        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try

        adaptador = Nothing

        For i As Integer = 0 To Tabla.Rows.Count - 1
            '------------------------------
            sLinea = "<Competicion ID=" & Chr(34) & Trim(Tabla.Rows(i).Item("idCompe")) & Chr(34)
            sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(Tabla.Rows(i).Item("nbCompe"))) & Chr(34)
            sLinea = sLinea & " DEP=" & Chr(34) & Trim(Tabla.Rows(i).Item("idDeporte")) & Chr(34)
            sLinea = sLinea & " TIP=" & Chr(34) & Trim(Tabla.Rows(i).Item("idTipoCompe")) & Chr(34)
            ' EST shows 7 for detail rows that have no live competition row, because of the IFNULL
            ' default in the query.
            sLinea = sLinea & " EST=" & Chr(34) & Trim(Tabla.Rows(i).Item("idEstado")) & Chr(34)
            sLinea = sLinea & "></Competicion>" ' End tag
            streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)
        Next
        Tabla = Nothing

    End Sub


End Module
