''' <summary>
''' Builds the competitions XML listings and delivers them for sending. TCM_Preparar calls
''' TCM_Generar for the type in Datos_DLL.TipoXml, and when that type is "TCM" it also builds the
''' "TCMF" and "TCMT" history files through TCMF_TCMT_Generar. Each generator opens the shared
''' streamWriter on a file in the store directory and writes the document root. It then calls the
''' section routines in a fixed order, and each of those queries the ODBC connection odbcMysql and
''' writes lines through sLinea. Every section needs the writer to be open and sFichero_XML to be
''' set already. After the file is closed, Comprobar_Nodos_Xml checks it for the required tags
''' before any copy or upload.
''' </summary>
Module Mdl_Xml_TCM

    ''' <summary>
    ''' Returns the first non-zero error in call order, with its message. For a "TCM" run it also
    ''' builds the history files. Example: the main file returns 0, "TCMF" returns -9999 and "TCMT"
    ''' returns 0. The result is then -9999 with the "TCMF" message. If the main file fails, the
    ''' history files are still built but their results are ignored.
    ''' </summary>
    Public Function TCM_Preparar(ByRef sMensaje As String) As Short
        '-------------------------------------------------------------------------
        Dim iError As Short
        Dim iErrorHist As Short
        Dim sMensajeHist As String = ""

        iError = TCM_Generar(sMensaje)

        ' Only "TCM" triggers the extra files. The routine leaves Datos_DLL.TipoXml set to "TCMT",
        ' so later code that reads it sees that value, not the original type.
        Select Case Datos_DLL.TipoXml
            Case "TCM"
                ' TCMF_TCMT_Generar takes its file name and query filters from TipoXml, so TipoXml
                ' must be set before each call.
                Datos_DLL.TipoXml = "TCMF"
                iErrorHist = TCMF_TCMT_Generar(sMensajeHist)
                If iError = 0 Then
                    iError = iErrorHist
                    sMensaje = sMensajeHist
                End If
                Datos_DLL.TipoXml = "TCMT"
                iErrorHist = TCMF_TCMT_Generar(sMensajeHist)
                If iError = 0 Then
                    iError = iErrorHist
                    sMensaje = sMensajeHist
                End If

        End Select

        TCM_Preparar = iError
    End Function
    ''' <summary>
    ''' Writes one listing file, checks its mandatory tags, then uploads or copies it. It returns 0
    ''' on success, -9999 when the tag check reports something, -2003 when the file copy fails, or
    ''' the upload routine's own code.
    ''' </summary>
    Public Function TCM_Generar(ByRef sMensaje As String) As Short
        '-------------------------------------------------------------------------
        Dim iError As Int32
        Dim Error_Global As Short
        Dim sRuta As String
        ' Target of the Catch in the local-copy branch below.
        Dim FIC As System.Exception

        ' A non-zero value chosen below is returned once control reaches Fin.
        Error_Global = 0

        '-------------------------------------------------------------------------------------------
        '-------------------------------------------------------------------------------------------
        'Abrimos el XML
        sFichero_XML = Datos_DLL.TipoXml & "_" & Format(Datos_Param.iCom, "00000")

        ' Only "TC1" files carry the client number. Example: TipoXml "TC1", iCom 42 and iCli 7
        ' give "TC1_00042_00007.Xml". TipoXml "TCM" with iCom 42 gives "TCM_00042.Xml".
        Select Case Datos_DLL.TipoXml
            Case "TCM", "TCMF", "TCMT"
            Case "TC1"
                sFichero_XML = sFichero_XML & "_" & Format(Datos_Param.iCli, "00000")
        End Select

        sFichero_XML = sFichero_XML & ".Xml"

        ' The file goes into a per-competition subfolder named by the five-digit iCom, under
        ' Unidad_Almacen and Directorio_Almacen. That folder must already exist for the writer to
        ' open.
        sRuta = Datos_DLL.Directorio_Almacen & Format(Datos_Param.iCom, "00000") & "\"

        ' Append is False, so an earlier file with the same name is overwritten. Encoding.UTF8
        ' writes a byte-order mark before the declaration.
        streamWriter = New System.IO.StreamWriter(Datos_DLL.Unidad_Almacen & sRuta & sFichero_XML, False, System.Text.Encoding.UTF8)
        ' The Finally closes the file even if a section throws. The exception then reaches the
        ' caller and no tag check or delivery happens.
        Try
        streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
        streamWriter.WriteLine("<Competiciones>")

        '-------------------------------------------------------------------------------------------------
        'Seccion de datos generales
        TCM_Seccion_Datos_Generales()

        '-------------------------------------------------------------------------------------------
        'Seccion de deportes
        streamWriter.WriteLine("" & vbTab & "<Deportes>")
        TCM_Seccion_Deportes()
        streamWriter.WriteLine("" & vbTab & "</Deportes>")

        '-------------------------------------------------------------------------------------------
        'Seccion de idiomas
        streamWriter.WriteLine("" & vbTab & "<Idiomas>")
        TCM_Seccion_Idiomas()
        streamWriter.WriteLine("" & vbTab & "</Idiomas>")

        streamWriter.WriteLine("" & vbTab & "<ListaCompeticiones>")

        ' Any other TipoXml value leaves ListaCompeticiones empty.
        Select Case Datos_DLL.TipoXml
            Case "TCM", "TCMF", "TCMT"
                TCM_Seccion_ListaCompeticiones()
            Case "TC1"
                TCM_Seccion_ListaCompeticiones_Clientes()

        End Select
        streamWriter.WriteLine("" & vbTab & "</ListaCompeticiones>")
        '-----------------------------------------------------------------
        streamWriter.WriteLine("</Competiciones>")
        streamWriter.Flush()
        Finally
        streamWriter.Close()
        End Try
        ' Clearing the shared writer means a section called outside a generator fails instead of
        ' writing into a closed file.
        streamWriter = Nothing

        '------------------------------------------------------------------------------------------------
        'Realizamos comprobacion de tags obligatorios --> si existe error en el XML no se copia al FTP
        sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sRuta & sFichero_XML, "<Competiciones>,<DG,<Deportes,<Deporte,<Idiomas,<IDM,<ListaCompeticiones,<Competicion,<FASE")
        If sMensaje <> "" Then
            Error_Global = -9999
        Else

            '------------------------------------------------------------------------------------------------
            'Si la unidad de envios es un remoto subimos los ficheros / si no mediante FSO
            If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then

                iError = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sRuta & sFichero_XML, sMensaje)
                If iError <> 0 Then
                    ' Any message already returned by the upload routine is kept at the end of
                    ' this text.
                    sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & sRuta & sFichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                    Error_Global = CShort(iError)
                    GoTo Fin
                Else
                    ' bErrorGenerando is cleared only when delivery succeeds. Every failure path
                    ' leaves it as it was.
                    bErrorGenerando = False
                End If
            Else
                Try
                    ' The copy keeps the same file name in the online directory.
                    FileCopy(Datos_DLL.Unidad_Almacen & sRuta & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)
                    bErrorGenerando = False
                Catch FIC
                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sRuta & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                    Error_Global = -2003
                    GoTo Fin
                End Try

            End If

        End If


Fin:

        TCM_Generar = Error_Global

    End Function
    ''' <summary>
    ''' Builds the "TCMF" or "TCMT" history file named by TipoXml and iCom, then runs the same tag
    ''' check as TCM_Generar. It returns 0 or -9999 and does not upload or copy the file.
    ''' </summary>
    Public Function TCMF_TCMT_Generar(ByRef sMensaje As String) As Short
        '-------------------------------------------------------------------------
        Dim Error_Global As Short
        Dim sRuta As String

        Error_Global = 0

        '-------------------------------------------------------------------------------------------
        '-------------------------------------------------------------------------------------------
        'Abrimos el XML
        sFichero_XML = Datos_DLL.TipoXml & "_" & Format(Datos_Param.iCom, "00000")
        sFichero_XML = sFichero_XML & ".Xml"

        sRuta = Datos_DLL.Directorio_Almacen & Format(Datos_Param.iCom, "00000") & "\"
        streamWriter = New System.IO.StreamWriter(Datos_DLL.Unidad_Almacen & sRuta & sFichero_XML, False, System.Text.Encoding.UTF8)
        streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
        streamWriter.WriteLine("<Competiciones>")

        '-------------------------------------------------------------------------------------------------
        'Seccion de datos generales
        TCM_Seccion_Datos_Generales()

        '-------------------------------------------------------------------------------------------
        'Seccion de deportes
        streamWriter.WriteLine("" & vbTab & "<Deportes>")
        TCM_Seccion_Deportes()
        streamWriter.WriteLine("" & vbTab & "</Deportes>")

        '-------------------------------------------------------------------------------------------
        'Seccion LISTA DE COMPETICIONES
        streamWriter.WriteLine("" & vbTab & "<ListaCompeticiones>")
        ' Replaces the competition-and-phase list with one flat Competicion element per history
        ' row, which carries no FASE children.
        TCMF_TCMT_Seccion_ListaCompeticiones_Histotico()
        streamWriter.WriteLine("" & vbTab & "</ListaCompeticiones>")

        '-----------------------------------------------------------------
        streamWriter.WriteLine("</Competiciones>")
        streamWriter.Flush()
        ' There is no Try here, so an exception from a section propagates with the file still
        ' open.
        streamWriter.Close()
        streamWriter = Nothing

        '------------------------------------------------------------------------------------------------
        'Realizamos comprobacion de tags obligatorios --> si existe error en el XML no se copia al FTP
        sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sRuta & sFichero_XML, "<Competiciones>,<DG,<Deportes,<Deporte,<Idiomas,<IDM,<ListaCompeticiones,<Competicion,<FASE")
        If sMensaje <> "" Then
            Error_Global = -9999
        Else
        End If

        TCMF_TCMT_Generar = Error_Global

    End Function

    ''' <summary>
    ''' Writes the single DG header element and fills the shared strDatosEnvio record for the
    ''' current file.
    ''' </summary>
    Public Sub TCM_Seccion_Datos_Generales()
        '---------------------------------------------------------------------------
        sLinea = "<DG ID=""" & Trim(CStr(Datos_Compe.idCompe)) & """ "
        sLinea = sLinea & " DES=""" & ANSI_To_UTF8("Listado de todas las competiciones de la temporada") & """"
        ' Only "TC1" adds the CLI and IDCLI client attributes. All other types, including "TCMF"
        ' and "TCMT", add none.
        Select Case Datos_DLL.TipoXml
            Case "TCM"
            Case "TC1"
                sLinea = sLinea & Sacar_Datos_Cliente()

        End Select

        sLinea = sLinea & " DEP=""" & Trim(CStr(Datos_Compe.idDeporte)) & """"
        ' FN and FG both carry the bare file name, without its path.
        sLinea = sLinea & " FN=""" & sFichero_XML & """"
        sLinea = sLinea & " FG=""" & sFichero_XML & """"
        ' The timestamp is local time as yyyyMMddHHmmss, 14 digits. Each component reads the clock
        ' separately, so a second boundary crossed between reads can mix two instants.
        sLinea = sLinea & " TS=""" & Format(My.Computer.Clock.LocalTime.Year, "0000") & Format(My.Computer.Clock.LocalTime.Month, "00") & Format(My.Computer.Clock.LocalTime.Day, "00") & Format(My.Computer.Clock.LocalTime.Hour, "00") & Format(My.Computer.Clock.LocalTime.Minute, "00") & Format(My.Computer.Clock.LocalTime.Second, "00") & """"
        sLinea = sLinea & " IDUNICO=""" & Trim(CStr(Datos_Compe.idCompeUnico)) & """"
        sLinea = sLinea & " TEMP=""" & Trim(CStr(Datos_Compe.Temporada)) & """"
        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine("" & vbTab & sLinea)
        '--------------------------------------------------------------------------------------------
        ResetStrArchivoEnviar()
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

    End Sub
    ''' <summary>
    ''' Lists the concept rows of type 4 as Deporte elements in idConcepto order. If the query
    ''' fails, the error is logged and nothing goes inside the Deportes tags the caller writes.
    ''' </summary>
    Public Sub TCM_Seccion_Deportes()
        '---------------------------------------------------------------------
        Dim Tabla As DataTable
        Dim sSql As String
        Dim iBucle As Integer
        Dim BDAdap As System.Data.Odbc.OdbcDataAdapter
        Dim FIC As System.Exception

        sSql = "SELECT * FROM Conceptos"
        sSql = sSql & " WHERE idTipo = 4"
        sSql = sSql & " ORDER BY idConcepto"

        Tabla = New DataTable
        Try
            BDAdap = New System.Data.Odbc.OdbcDataAdapter(sSql, odbcMysql)
            BDAdap.Fill(Tabla)
            BDAdap.Dispose()
        Catch FIC
            WriteLog(FIC.ToString)
            Exit Sub
        End Try
        BDAdap = Nothing

        ' An empty table writes no Deporte elements. CStr on a null column throws out of this
        ' routine, because only the query step is inside the Try.
        For iBucle = 0 To Tabla.Rows.Count - 1
            sLinea = "<Deporte ID=""" & Trim(CStr(Tabla.Rows(iBucle)("idConcepto"))) & """ "
            sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(CStr(Tabla.Rows(iBucle)("nbConcepto")))) & """"
            sLinea = sLinea & " DesC=""" & ANSI_To_UTF8(Trim(CStr(Tabla.Rows(iBucle)("abrConcepto")))) & """"
            sLinea = sLinea & " DesEN=""" & ANSI_To_UTF8(Trim(CStr(Tabla.Rows(iBucle)("nbConceptoING")))) & """"
            sLinea = sLinea & "></Deporte>"
            streamWriter.WriteLine("" & vbTab & vbTab & sLinea)
        Next
        Tabla = Nothing

    End Sub
    ''' <summary>
    ''' Same pattern as the sports section, but uses concept type 9 and writes only ID and DES for
    ''' each IDM element.
    ''' </summary>
    Public Sub TCM_Seccion_Idiomas()
        '---------------------------------------------------------------------
        Dim Tabla As DataTable
        Dim sSql As String
        Dim iBucle As Integer
        Dim BDAdap As System.Data.Odbc.OdbcDataAdapter
        Dim FIC As System.Exception

        sSql = "SELECT * FROM Conceptos"
        sSql = sSql & " WHERE idTipo = 9"
        sSql = sSql & " ORDER BY idConcepto"

        Tabla = New DataTable
        Try
            BDAdap = New System.Data.Odbc.OdbcDataAdapter(sSql, odbcMysql)
            BDAdap.Fill(Tabla)
            BDAdap.Dispose()
        Catch FIC
            WriteLog(FIC.ToString)
            Exit Sub
        End Try
        BDAdap = Nothing

        For iBucle = 0 To Tabla.Rows.Count - 1
            sLinea = "<IDM ID=""" & Trim(CStr(Tabla.Rows(iBucle)("idConcepto"))) & """ "
            sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(CStr(Tabla.Rows(iBucle)("nbConcepto")))) & """"
            sLinea = sLinea & "></IDM>"
            streamWriter.WriteLine("" & vbTab & vbTab & sLinea)

        Next
        Tabla = Nothing

    End Sub
    ''' <summary>
    ''' Selects the competitions for "TCM", "TCMF" and "TCMT", joined to their sport concept and
    ''' country, and writes each one with its phases.
    ''' </summary>
    Public Sub TCM_Seccion_ListaCompeticiones()
        '---------------------------------------------------------------------
        Dim Tabla As DataTable
        Dim sSql As String
        Dim iBucle As Integer
        Dim BDAdap As System.Data.Odbc.OdbcDataAdapter
        Dim FIC As System.Exception

        ' PaisINT falls back to 'ZZZ' when the competition's country has no Paises row, so PACOI
        ' is never empty for that reason.
        sSql = "SELECT COM.*, DEP.*, IFNULL(PaisINT,'ZZZ') as PaisINT FROM Competiciones COM"
        sSql = sSql & " LEFT OUTER JOIN Conceptos DEP     ON DEP.idConcepto  = COM.iddeporte"
        sSql = sSql & "                                  AND DEP.idTipo      = 4"
        sSql = sSql & " LEFT OUTER JOIN Paises PAIS     ON PAIS.Pais  = COM.Pais"

        ' "TCM" keeps only competitions with idEstado 0. "TCMF" keeps sports 1 and 101 in any
        ' state. "TCMT" applies no filter.
        Select Case Datos_DLL.TipoXml
            Case "TCM"
                sSql = sSql & " WHERE idEstado = 0"
            Case "TCMF"
                sSql = sSql & " WHERE idDeporte IN (" & Trim(CStr(1)) & "," & Trim(CStr(101)) & ")"
            Case "TCMT"
        End Select
        sSql = sSql & " ORDER BY idCompe"

        Tabla = New DataTable
        Try
            BDAdap = New System.Data.Odbc.OdbcDataAdapter(sSql, odbcMysql)
            BDAdap.Fill(Tabla)
            BDAdap.Dispose()
        Catch FIC
            WriteLog(FIC.ToString)
            Exit Sub
        End Try
        BDAdap = Nothing

        For iBucle = 0 To Tabla.Rows.Count - 1
            Call TCM_Seccion_Competicion(Tabla.Rows(iBucle))
        Next
        Tabla = Nothing

    End Sub
    ''' <summary>
    ''' For "TC1" files. Collects the client ids under the master client iCli, then lists every
    ''' competition for which any of those clients has a service.
    ''' </summary>
    Public Sub TCM_Seccion_ListaCompeticiones_Clientes()
        '---------------------------------------------------------------------
        Dim Tabla As DataTable
        Dim sSql As String
        Dim iBucle As Integer
        Dim BDAdap As System.Data.Odbc.OdbcDataAdapter
        Dim FIC As System.Exception
        Dim sClientes As String

        sSql = "SELECT * FROM Clientes"
        sSql = sSql & " WHERE idClienteMaster = " & Datos_Param.iCli.ToString

        sClientes = ""
        Tabla = New DataTable
        Try
            BDAdap = New System.Data.Odbc.OdbcDataAdapter(sSql, odbcMysql)
            BDAdap.Fill(Tabla)
            BDAdap.Dispose()
        Catch FIC
            WriteLog(FIC.ToString)
            Exit Sub
        End Try
        BDAdap = Nothing

        ' Builds a comma-separated id list with no leading or trailing comma. Example: rows 3, 5
        ' and 9 give "3,5,9".
        For iBucle = 0 To Tabla.Rows.Count - 1
            If Trim(sClientes) <> "" Then
                sClientes = sClientes & ","
            End If
            sClientes = sClientes & Trim(Tabla.Rows(iBucle)("idCliente"))
        Next
        Tabla = Nothing

        ' DISTINCT removes the duplicate rows a competition gets when several of the listed
        ' clients have a service for it.
        sSql = "SELECT DISTINCT SER.idCompe, COM.*, DEP.*, IFNULL(PaisINT,'ZZZ') as PaisINT"
        sSql = sSql & " FROM Servicios SER"
        ' The idEstado 0 condition is in the join rather than the WHERE. A service whose
        ' competition is not in state 0 therefore still yields a row, with empty competition
        ' columns.
        sSql = sSql & " RIGHT OUTER JOIN Competiciones COM ON COM.idCompe = SER.idCompe"
        sSql = sSql & "                                  AND COM.idEstado= 0"
        sSql = sSql & " LEFT OUTER JOIN Conceptos DEP     ON DEP.idConcepto  = COM.iddeporte"
        sSql = sSql & "                                  AND DEP.idTipo      = 4"
        sSql = sSql & " LEFT OUTER JOIN Paises PAIS     ON PAIS.Pais  = COM.Pais"

        sSql = sSql & " WHERE idCliente IN (" & Trim(sClientes) & ")"
        sSql = sSql & " ORDER BY SER.idCompe"

        Tabla = New DataTable
        Try
            BDAdap = New System.Data.Odbc.OdbcDataAdapter(sSql, odbcMysql)
            BDAdap.Fill(Tabla)
            BDAdap.Dispose()
        Catch FIC
            WriteLog(FIC.ToString)
            Exit Sub
        End Try
        BDAdap = Nothing

        For iBucle = 0 To Tabla.Rows.Count - 1
            Call TCM_Seccion_Competicion(Tabla.Rows(iBucle))
        Next
        Tabla = Nothing

    End Sub
    ''' <summary>
    ''' Writes one Competicion element from a joined row, followed by its FASE children. Any error
    ''' in this row is logged and ends only this competition, so the caller's loop goes on with the
    ''' next row.
    ''' </summary>
    Public Sub TCM_Seccion_Competicion(ByVal aRow As System.Data.DataRow)
        '---------------------------------------------------------------------
        Dim ex As Exception

        Try

            ' Several attributes are written twice under different names with the same value:
            ' Des/DES, TEQ/TEQU, CODGEN/IDUNICO and TEMP/AINICIO. Readers using either name get
            ' identical data.
            sLinea = "<Competicion ID=""" & Trim(CStr(aRow("idCompe"))) & """"
            sLinea = sLinea & " Des=""" & ANSI_To_UTF8(Trim(CStr(aRow("nbCompe")))) & """"
            sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(CStr(aRow("nbCompe")))) & """"
            sLinea = sLinea & " DEP=""" & Trim(CStr(aRow("idDeporte"))) & """"
            sLinea = sLinea & " TEQ=""" & Trim(CStr(aRow("idTipoEquipo"))) & """"
            sLinea = sLinea & " TEQU=""" & Trim(CStr(aRow("idTipoEquipo"))) & """"
            sLinea = sLinea & " AG=""" & Trim(CStr(aRow("opcAgencia"))) & """"
            sLinea = sLinea & " RE=""" & Trim(CStr(aRow("opcResultados"))) & """"
            sLinea = sLinea & " CRR=""" & Trim(CStr(aRow("opcCarrusel"))) & """"
            sLinea = sLinea & " CLF=""" & Trim(CStr(aRow("opcClasificacion"))) & """"
            sLinea = sLinea & " TIPO=""" & Trim(CStr(aRow("idTipoCompe"))) & """"
            sLinea = sLinea & " TPREVIA=""" & Trim(CStr(aRow("idTipoPrevia"))) & """"
            sLinea = sLinea & " CODGEN=""" & Trim(CStr(aRow("idCompeUnico"))) & """"
            sLinea = sLinea & " IDUNICO=""" & Trim(CStr(aRow("idCompeUnico"))) & """"
            sLinea = sLinea & " TEMP=""" & Trim(CStr(aRow("Temporada"))) & """"
            sLinea = sLinea & " AINICIO=""" & Trim(CStr(aRow("Temporada"))) & """"
            sLinea = sLinea & " CATAG=""" & Trim(CStr(aRow("idCategoriaAgenda"))) & """"
            ' Only the two dates are checked for null. They become empty attributes, while a null
            ' in any other column throws and is handled by the outer Catch.
            If Not IsDBNull(aRow("FechaInicio")) Then
                sLinea = sLinea & " FINICIO=""" & Trim(CStr(aRow("FechaInicio"))) & """"
            Else
                sLinea = sLinea & " FINICIO="""""
            End If
            If Not IsDBNull(aRow("FechaFin")) Then
                sLinea = sLinea & " FFIN=""" & Trim(CStr(aRow("FechaFin"))) & """"
            Else
                sLinea = sLinea & " FFIN="""""
            End If
            sLinea = sLinea & " DIV=""" & Trim(CStr(aRow("Division"))) & """"
            sLinea = sLinea & " WIDCOMP=""" & Trim(CStr(aRow("idCompeElvitra"))) & """"
            sLinea = sLinea & " WIDSEASON=""" & Trim(CStr(aRow("idSeasonElvitra"))) & """"
            sLinea = sLinea & " PACOI=""" & ANSI_To_UTF8(Trim(CStr(aRow("PaisINT")))) & """"
            ' If reading Pais fails, the PA attribute is left out and the element is still
            ' written.
            Try
                sLinea = sLinea & " PA=""" & ANSI_To_UTF8(Trim(CStr(aRow("Pais")))) & """"
            Catch ex
            End Try
            ' For participant type 101, TPART carries the Division value instead of the type id.
            Select Case aRow("idTipoParticipante")
                Case 101
                    sLinea = sLinea & " TPART=""" & Trim(CStr(aRow("Division"))) & """"
                Case Else
                    sLinea = sLinea & " TPART=""" & Trim(CStr(aRow("idTipoParticipante"))) & """"
            End Select
            ' Only "TCMF" adds the IDEST state attribute, because that list is not limited to
            ' state 0.
            Select Case Datos_DLL.TipoXml
                Case "TCM"
                Case "TCMF"
                    sLinea = sLinea & " IDEST=""" & Trim(CStr(aRow("idEstado"))) & """"
                Case "TCMT"
            End Select
            sLinea = sLinea & ">"
            ' The opening tag is written only after all attributes have been built. A failure
            ' while building therefore writes nothing for this competition.
            streamWriter.WriteLine("" & vbTab & vbTab & sLinea)
            ' If the phase section throws, the exception reaches the Catch here and the closing
            ' Competicion tag is never written.
            Call TCM_Seccion_Fases(aRow)
            '-----------------------------------------------------------------
            'Cierre del COMPETICION
            sLinea = "</Competicion>"
            streamWriter.WriteLine("" & vbTab & vbTab & sLinea)
        Catch ex
            WriteLog(ex.ToString)
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Writes the FASE children of one competition, chosen by its idTipoCompe.
    ''' </summary>
    Public Sub TCM_Seccion_Fases(ByVal aRow As System.Data.DataRow)
        '---------------------------------------------------------------------
        Dim Tabla As DataTable
        Dim sSql As String
        Dim iBucle As Integer
        Dim BDAdap As System.Data.Odbc.OdbcDataAdapter
        Dim FIC As System.Exception

        Select Case aRow("idTipoCompe")
            ' Types 1, 4 and 7 get one fixed phase, ID 0 with no groups, that takes its round
            ' count from the competition row. No phase table is read for them.
            Case 1, 4, 7
                sLinea = "<FASE ID=""0"""
                sLinea = sLinea & " GRP=""0"""
                sLinea = sLinea & " NJOR=""" & Trim(CStr(aRow("NJornadas"))) & """"
                sLinea = sLinea & "></FASE>"
                streamWriter.WriteLine("" & vbTab & vbTab & vbTab & sLinea)
            Case Else
                ' Phase names come from concept type 22. The left join keeps phases that have no
                ' name.
                sSql = "SELECT FAS.*, nbConcepto as nbFase FROM CompeticionesFases FAS"
                sSql = sSql & " LEFT OUTER JOIN Conceptos CON     ON CON.idConcepto  = FAS.CodFase"
                sSql = sSql & "                                  AND CON.idTipo      = 22"
                sSql = sSql & " WHERE idCompe = " & Trim(CStr(aRow("idCompe")))
                ' Phases are written from the highest CodFase down.
                sSql = sSql & " ORDER BY CodFase DESC"

                Tabla = New DataTable
                Try
                    BDAdap = New System.Data.Odbc.OdbcDataAdapter(sSql, odbcMysql)
                    BDAdap.Fill(Tabla)
                    BDAdap.Dispose()
                Catch FIC
                    WriteLog(FIC.ToString)
                    Exit Sub
                End Try
                BDAdap = Nothing

                For iBucle = 0 To Tabla.Rows.Count - 1
                    sLinea = "<FASE ID=""" & Trim(CStr(Tabla.Rows(iBucle)("CodFase"))) & """"
                    sLinea = sLinea & " GRP=""" & Trim(CStr(Tabla.Rows(iBucle)("TGrupos"))) & """"
                    sLinea = sLinea & " NGRP=""" & Trim(CStr(Tabla.Rows(iBucle)("NGrupos"))) & """"
                    sLinea = sLinea & " NJOR=""" & Trim(CStr(Tabla.Rows(iBucle)("NJornadas"))) & """"
                    sLinea = sLinea & " TFASE=""" & Trim(CStr(Tabla.Rows(iBucle)("TFases"))) & """"
                    sLinea = sLinea & " PTO=""" & Trim(CStr(Tabla.Rows(iBucle)("Puesto"))) & """"
                    sLinea = sLinea & " NCLF=""" & Trim(CStr(Tabla.Rows(iBucle)("NClasificados"))) & """"
                    sLinea = sLinea & " NSETS=""" & Trim(CStr(Tabla.Rows(iBucle)("Sets"))) & """"
                    sLinea = sLinea & " DULTSET=""" & Trim(CStr(Tabla.Rows(iBucle)("DifUltSet"))) & """"
                    ' Convert.ToString turns a null phase name into an empty string, where CStr
                    ' would throw.
                    sLinea = sLinea & " NFASE=""" & ANSI_To_UTF8(Convert.ToString(Tabla.Rows(iBucle)("nbFase"))) & """"
                    sLinea = sLinea & "></FASE>"
                    streamWriter.WriteLine("" & vbTab & vbTab & vbTab & sLinea)
                Next
                Tabla = Nothing


        End Select


    End Sub
    ''' <summary>
    ''' Returns attribute text for the master client iCli, ready to append to the DG line. A failed
    ''' query returns an empty string. A missing client returns CLI and IDCLI with empty values.
    ''' </summary>
    Public Function Sacar_Datos_Cliente() As String
        '------------------------------------------------------------------------------
        'Funcion para sacar la razon social que nos envia el cliente al enviar el XML
        Dim Tabla As DataTable
        Dim Sql As String
        Dim sRas As String
        Dim BDAdap As System.Data.Odbc.OdbcDataAdapter

        Sacar_Datos_Cliente = ""

        Sql = "SELECT * FROM ClientesMaster"
        Sql = Sql & " WHERE idClienteMaster = " & Trim(CStr(Datos_Param.iCli))

        Tabla = New DataTable
        Try
            BDAdap = New System.Data.Odbc.OdbcDataAdapter(Sql, odbcMysql)
            BDAdap.Fill(Tabla)
            BDAdap.Dispose()
        Catch FIC As System.Exception
            WriteLog(FIC.ToString)
            Exit Function
        End Try
        BDAdap = Nothing

        If Tabla.Rows.Count > 0 Then
            sRas = " CLI=""" & ANSI_To_UTF8(Trim(Tabla.Rows(0)("nbClienteMaster"))) & """"
            sRas = sRas & " IDCLI=""" & Trim(Tabla.Rows(0)("idClienteMaster")) & """"
        Else
            sRas = " CLI="""""
            sRas = sRas & " IDCLI="""""
        End If
        Tabla = Nothing

        Sacar_Datos_Cliente = sRas

    End Function

    ''' <summary>
    ''' Writes the flat competition list for the history files, built from the unique-id detail
    ''' table.
    ''' </summary>
    Public Sub TCMF_TCMT_Seccion_ListaCompeticiones_Histotico()
        '-----------------------------------------------------
        Dim Tabla As DataTable
        Dim sSql As String
        Dim iBucle As Integer
        Dim BDAdap As System.Data.Odbc.OdbcDataAdapter
        Dim FIC As System.Exception

        sSql = "SELECT DET.idCompe as idCompe "
        sSql = sSql & ", DET.nbCompe as nbCompe"
        sSql = sSql & ", DET.idTipoCompe as idTipoCompe"
        ' The IFNULL defaults keep detail rows that have no match. A missing unique-id row gives
        ' sport 0 and unique id 0. A competition missing from Competiciones gets state 7.
        sSql = sSql & ", IFNULL(UID.idcompeunico,0) as idCompeUnico"
        sSql = sSql & ", IFNULL(UID.idDeporte,0)    as idDeporte"
        sSql = sSql & ", IFNULL(COM.idEstado,7)     as idEstado"
        sSql = sSql & " FROM CompeticionesUID_Detalle DET"
        sSql = sSql & " LEFT OUTER JOIN CompeticionesUID UID ON UID.idCompeUnico = DET.idCompeUnico"
        sSql = sSql & " LEFT OUTER JOIN Competiciones    COM ON COM.idCompe      = DET.idCompe"
        ' Only detail rows linked to a unique id above 0 are listed.
        sSql = sSql & " WHERE DET.idCompeunico > 0"
        Select Case Datos_DLL.TipoXml
            Case "TCMF"
                ' "TCMF" limits the list to sports 1 and 101. "TCMT" lists every sport.
                sSql = sSql & " AND UID.idDeporte IN(1, 101)"
            Case "TCMT"
        End Select
        ' Ordering by sport and then competition groups the elements by sport in the output.
        sSql = sSql & " ORDER BY idDeporte, idCompe"

        Tabla = New DataTable
        Try
            BDAdap = New System.Data.Odbc.OdbcDataAdapter(sSql, odbcMysql)
            BDAdap.Fill(Tabla)
            BDAdap.Dispose()
        Catch FIC
            WriteLog(FIC.ToString)
            Exit Sub
        End Try
        BDAdap = Nothing


        For iBucle = 0 To Tabla.Rows.Count - 1
            sLinea = "<Competicion ID=""" & Trim(CStr(Tabla.Rows(iBucle)("idCompe"))) & """"
            sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(CStr(Tabla.Rows(iBucle)("nbCompe")))) & """"
            sLinea = sLinea & " DEP=""" & Trim(CStr(Tabla.Rows(iBucle)("idDeporte"))) & """"
            sLinea = sLinea & " TIP=""" & Trim(CStr(Tabla.Rows(iBucle)("idTipoCompe"))) & """"
            sLinea = sLinea & " EST=""" & Trim(CStr(Tabla.Rows(iBucle)("idEstado"))) & """"
            sLinea = sLinea & "></Competicion>"
            streamWriter.WriteLine("" & vbTab & vbTab & sLinea)
        Next
        Tabla = Nothing

    End Sub

End Module
