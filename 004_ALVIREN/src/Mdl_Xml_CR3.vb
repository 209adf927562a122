' Builds a tennis results XML file for one competition and delivers it. CR3_Generar works out the
' day to report and opens the output file in the store directory. It writes the header and the
' general-data element through CR3_Seccion_Datos_Generales, then CR3_Seccion_Partidos queries
' three groups of matches and hands each row to CR3_Seccion_RES, which writes one result element
' with its sets. All writers share the streamWriter that CR3_Generar opens and closes, and build
' each element in the shared sLinea, so the section routines may only run while that stream is
' open. After closing, the file's nodes are checked and the file is either passed to
' SalvarFicheroAEnviar or copied to the online directory.
Imports System.Xml
Imports System.IO
Imports System.Text
Imports System.data.odbc

Module Mdl_Xml_CR3
    '-------------------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------------------
    Public Function CR3_Preparar(ByRef sMensaje As String) As Int16
        ' Delegates entirely to CR3_Generar; the return code and sMensaje come back unchanged.
        CR3_Preparar = CR3_Generar(sMensaje)
    End Function
    '-------------------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------------------
    Public Function CR3_Generar(ByRef sMensaje As String) As Int16
        ' Returns 0 on success, -9999 when the node check fails, -2003 when the copy to the online
        ' directory fails, -3000 for any other exception raised inside the main Try, or the
        ' nonzero code from SalvarFicheroAEnviar; sMensaje carries the matching text.
        Dim iRtn As Int16
        Dim DirectorioEnAlmacen As String


        CR3_Generar = 0

        '----------------------------------------------------------------------------------------
        ' FECHA DE LA JORNADA A GENERAR
        '----------------------------------------------------------------------------------------
        Datos_JOR.sFec = Datos_Param.sFecCrr
        ' An empty configured date falls back to today's local date as eight digits (four-digit
        ' year, two-digit month, two-digit day); this and the previous day in sFecAyer must be set
        ' before CR3_Seccion_Partidos runs, since its second and third queries bind them.
        If Datos_Param.sFecCrr = "" Then
            Datos_JOR.sFec = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) _
                           & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) _
                           & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)

        End If

        '----------------------------------------------------------------------------------------
        ' RECUPERAMOS FECHA DE AYER PARA LOS PARTIDOS
        '----------------------------------------------------------------------------------------
        Datos_JOR.sFecAyer = Fechas_Sumar_Dias(Datos_JOR.sFec, -1, "AMD", "AMD")


        iRtn = 0
        If iRtn < 0 Then
            sMensaje = "NO EXISTE CALENDARIO EN LA COMPETICIÓN CON ID=" & Datos_Param.iCom.ToString
            CR3_Generar = iRtn
            GoTo CERRAR


        End If

        '----------------------------------------------------------------------------------------
        ' CARGAR EN BASE DE DATOS
        '----------------------------------------------------------------------------------------
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        sFichero_XML = sFichero_XML & ".Xml"


        DirectorioEnAlmacen = Datos_DLL.Directorio_Almacen & _
                              String.Format("{0:00000}", Datos_Param.iCom) & "\"
        ' Opened with append False, so a previous file of the same name is replaced on every run,
        ' and encoded as UTF-8 to match the header. The stream is opened before the Try, so a
        ' failure to open it reaches the caller instead of becoming -3000.
        streamWriter = New StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & DirectorioEnAlmacen & sFichero_XML), False, Encoding.UTF8)

        Try


            '------------------------------------------------------------------------------
            ' CABECERA DE LOS FICHEROS XML
            '------------------------------------------------------------------------------
            streamWriter.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) & "?>")
            ' Element order matters: CRR holds one DG element and then one RES element whose
            ' children are the match results, and the node check below looks for these tags.
            streamWriter.WriteLine("<CRR>")
            '------------------------------------------------------------------------------
            ' Sección 1: Datos generales 
            '------------------------------------------------------------------------------
            CR3_Seccion_Datos_Generales()

            '------------------------------------------------------------------------------
            ' CUERPO DE PARTIDOS
            '------------------------------------------------------------------------------
            streamWriter.WriteLine(vbTab & "<RES>")
            sMensaje = ""
            ' Query failures inside are rethrown and end in the Catch below with -3000, leaving
            ' the file without its closing tags.
            iRtn = CR3_Seccion_Partidos(sMensaje)
            '------------------------------------------------------------------------------
            ' FIN DE LOS PARTIDOS
            '------------------------------------------------------------------------------

            '------------------------------------------------------------------------------
            ' FIN DEL FICHERO
            '------------------------------------------------------------------------------
            streamWriter.WriteLine(vbTab & "</RES>")
            streamWriter.WriteLine("</CRR>")

            ' The writer must be flushed and closed before the check below reads the file back
            ' from disk; setting it to Nothing also tells the Catch that there is nothing left to
            ' close.
            streamWriter.Flush()
            streamWriter.Close()
            streamWriter = Nothing

            '------------------------------------------------------------------------------
            ' COMPROBAR QUE EL FICHERO ESTA BIEN CONSTRUIDO
            '------------------------------------------------------------------------------
            sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & DirectorioEnAlmacen & sFichero_XML, _
                                           "<CRR>,<DG,<RES>,<RE,<GOL,<TAR,<RCTOS>,<RC")
            ' A non-empty result from the node check is treated as failure: it stays in sMensaje,
            ' the code becomes -9999, and the file is neither passed on for sending nor copied.
            If sMensaje <> "" Then
                CR3_Generar = -9999
                GoTo CERRAR
            End If

            '------------------------------------------------------------------------------
            ' GRABAR EN BASE DE DATOS
            '------------------------------------------------------------------------------
            '----------------------------------------------------------------------------------------
            ' VERIFICAMOS SI ENVIAMOS POR REMOTO
            '----------------------------------------------------------------------------------------
            If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
                ' Delivery mode comes from Directorio_OnLine: if it contains REMOTO in any letter
                ' case, the file path and the online unit go to SalvarFicheroAEnviar. Otherwise
                ' the file is copied into Unidad_OnLine plus Directorio_OnLine. A nonzero code
                ' from SalvarFicheroAEnviar is returned as is, with its text wrapped around the
                ' file path.
                iRtn = SalvarFicheroAEnviar( _
                                            Datos_DLL.Unidad_OnLine, _
                                            Datos_DLL.Unidad_Almacen & DirectorioEnAlmacen & sFichero_XML, _
                                            sMensaje)
                If iRtn <> 0 Then
                    sMensaje = "ERROR al guardar en Envios_Resultados " & Datos_DLL.Unidad_Almacen & DirectorioEnAlmacen & sFichero_XML _
                             & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                    CR3_Generar = iRtn
                    GoTo CERRAR
                End If


                ' On this path sMensaje keeps whatever SalvarFicheroAEnviar left in it, while the
                ' copy path sets its own success text.
                bErrorGenerando = False
            Else
                '----------------------------------------------------------------------------------------
                '  ENVIAR FICHERO A CENTRAL
                '----------------------------------------------------------------------------------------
                Try

                    ' The target keeps the same file name, and RutaLocal is applied to both paths;
                    ' a copy failure is reported as -2003 with both paths in the message and
                    ' leaves the stored file in place.
                    FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & DirectorioEnAlmacen & sFichero_XML) _
                            , RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML))
                    bErrorGenerando = False
                    sMensaje = "FICHEROS GENERADOS EN" _
                             & vbCr & vbCr & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine
                Catch ex As Exception
                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & DirectorioEnAlmacen & sFichero_XML _
                             & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                    CR3_Generar = -2003
                    GoTo CERRAR
                End Try
            End If

        Catch ex As Exception
            ' If the failure happened while writing, the stream is still open and is closed here
            ' to release the partly written file; if it came after the close, streamWriter is
            ' already Nothing.
            If streamWriter IsNot Nothing Then
                streamWriter.Close()
                streamWriter = Nothing
            End If
            CR3_Generar = -3000
            sMensaje = ex.ToString
            GoTo CERRAR

        End Try

CERRAR:

    End Function
    '-------------------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------------------
    Sub CR3_Seccion_Datos_Generales()
        Dim sFecha As String

        sFecha = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) _
               & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) _
               & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
        '------------------------------------------------------------------------------
        ' DATOS GENERALES
        '------------------------------------------------------------------------------
        sLinea = "<DG ID=" & Chr(34) & String.Format("{0:0000}", Datos_Compe.idCompe) & Chr(34)
        ' DG carries the competition id padded to four digits (idCompe 7 gives 0007), a fixed
        ' description, the report day turned from year-month-day into day-month-year by
        ' Formatear_Fechas, and the file name twice, as FN and FG.
        sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8("Resultados de Tenis en directo") & Chr(34)
        sLinea = sLinea & " FE=" & Chr(34) & Formatear_Fechas(Datos_JOR.sFec, "AMD", "D-M-A") & Chr(34)
        sLinea = sLinea & " FN=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
        sLinea = sLinea & " FG=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
        ' TS is the generation moment as 14 digits: four-digit year, then month, day, hour, minute
        ' and second, each padded to two digits; all parts come from this single clock reading.
        Dim dtAhora As Date = My.Computer.Clock.LocalTime
        sLinea = sLinea & " TS=" & Chr(34) _
                        & String.Format("{0:0000}", dtAhora.Year) _
                        & String.Format("{0:00}", dtAhora.Month) _
                        & String.Format("{0:00}", dtAhora.Day) _
                        & String.Format("{0:00}", dtAhora.Hour) _
                        & String.Format("{0:00}", dtAhora.Minute) _
                        & String.Format("{0:00}", dtAhora.Second) _
                        & Chr(34)
        ' These ids are taken from Datos_Compe as trimmed text; nothing in this module assigns
        ' Datos_Compe, so it must already hold the competition when CR3_Generar runs.
        sLinea = sLinea & " WIDSEASON=" & Chr(34) & Trim(Datos_Compe.idSeasonElvitra) & Chr(34)
        sLinea = sLinea & " WIDCOMP=" & Chr(34) & Trim(Datos_Compe.idCompeElvitra) & Chr(34)
        sLinea = sLinea & " IDUNICO=" & Chr(34) & Trim(Datos_Compe.idCompeUnico) & Chr(34)

        ' DG is written as an empty element with an explicit closing tag rather than self-closing.
        sLinea = sLinea & "></DG>"

        streamWriter.WriteLine(vbTab & sLinea)
        '-------------------------------------------------------------------
        ' PARA CONTROL DE ENVÍOS
        '-------------------------------------------------------------------
        ResetStrArchivoEnviar()
        ' strDatosEnvio is reset and refilled for each generated file, after sFichero_XML has been
        ' set in CR3_Generar; service name, FG and FN all hold the XML file name, and idLoc and
        ' idVis are 0, so the record names no single match.
        strDatosEnvio.SiglasServicio = Datos_DLL.TipoXml
        strDatosEnvio.nbServicio = sFichero_XML
        strDatosEnvio.SiglasServicioEnHeader = Datos_DLL.TipoXml
        strDatosEnvio.idCompe = Datos_Compe.idCompe
        strDatosEnvio.idCompeUnico = Datos_Compe.idCompeUnico
        strDatosEnvio.idTemp = Datos_Compe.Temporada
        strDatosEnvio.idDep = Datos_Compe.idDeporte
        strDatosEnvio.idLoc = 0
        strDatosEnvio.idVis = 0
        strDatosEnvio.FG = sFichero_XML
        strDatosEnvio.FN = sFichero_XML


    End Sub
    '-------------------------------------------------------------------------------------------------
    ' Sección TORNEOS COPA
    '-------------------------------------------------------------------------------------------------
    Function CR3_Seccion_Partidos(ByRef sMensaje As String) As Int16
        ' Runs the same Calendario query three times with a different state filter and order,
        ' writing each returned row through CR3_Seccion_RES at once. The RES section therefore
        ' lists pass 1 rows, then pass 2, then pass 3; the three idEstado filters do not overlap,
        ' so a match cannot come from two passes. Returns 0, and query errors are rethrown rather
        ' than returned.
        Dim dtDatos As DataTable
        Dim di As Int32
        Dim dtAdapter As Odbc.OdbcDataAdapter


        ' Both arrays have upper bound 3 and are used from index 1, so red runs 1 to 3 and index 0
        ' stays empty.
        Dim sWhere(3) As String
        Dim sOrder(3) As String
        Dim red As Integer

        CR3_Seccion_Partidos = 0

        ' Pass 1: states 1 and 8 on any date, earliest FechaUTC first.
        sWhere(1) = " WHERE CAL.idEstado IN(1,8)"

        ' Pass 2: state 0 only on the report day, bound from Datos_JOR.sFec.
        sWhere(2) = " WHERE CAL.idEstado = 0 AND Fecha = ?"

        ' Pass 3: state 7 on the report day or the day before, latest first because of the
        ' descending order.
        sWhere(3) = " WHERE CAL.idEstado = 7 AND Fecha IN(?,?)"

        sOrder(1) = " ORDER BY FechaUTC"
        sOrder(2) = " ORDER BY FechaUTC"
        sOrder(3) = " ORDER BY FechaUTC DESC"

        For red = 1 To 3
            '---------------------------------------------------------------------------------
            ' 1º Parte de la SQL
            '---------------------------------------------------------------------------------
            sql = "SELECT CAL.* "
            sql = sql & ", COM.idCompe"
            sql = sql & ", nbCompe"
            sql = sql & ", idDeporte"
            sql = sql & ", Temporada"
            sql = sql & ", idTipoCompe"

            sql = sql & " FROM Calendario CAL"
            sql = sql & " LEFT OUTER JOIN Competiciones COM ON COM.idCompe = CAL.idCompe"
            ' Common filters on every pass: competition type 2 or 11, positive idLoc and idVis,
            ' Division 1 and sport 12 or 112; Trim on the integer literals only turns them into
            ' their digits, giving IN (2,11) and IN(12,112).
            sql = sql & sWhere(red)
            sql = sql & " AND idTipoCompe IN (" & Trim(2) & "," & Trim(11) & ")"
            sql = sql & " AND idLoc > 0"
            sql = sql & " AND idVis > 0"
            sql = sql & " AND Division = 1"
            sql = sql & " AND idDeporte IN(" & Trim(12) & "," & Trim(112) & ")"
            sql = sql & sOrder(red)

            dtDatos = New DataTable
            Try
                dtAdapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
                ' ODBC binds ? markers by position, not by the names given here, so values must be
                ' added in marker order: for pass 3 the report day first, then the previous day,
                ' matching Fecha IN(?,?). Pass 1 has no markers and adds nothing.
                If red = 2 Then
                    dtAdapter.SelectCommand.Parameters.AddWithValue("@Fecha", Datos_JOR.sFec)
                ElseIf red = 3 Then
                    dtAdapter.SelectCommand.Parameters.AddWithValue("@Fecha", Datos_JOR.sFec)
                    dtAdapter.SelectCommand.Parameters.AddWithValue("@FechaAyer", Datos_JOR.sFecAyer)
                End If
                ' An empty result leaves dtDatos with no rows, so the loop below writes nothing
                ' and the next pass runs.
                dtAdapter.Fill(dtDatos)
                dtAdapter.Dispose()

            Catch ex As Exception
                ' A failed query is logged and passed on to CR3_Generar, which returns -3000
                ' and does not check or send the file.
                WriteLog(ex.ToString)
                Throw
            End Try
            dtAdapter = Nothing

            '---------------------------------------------------------------------------------
            ' Recorremos la tabla de Calendario
            '---------------------------------------------------------------------------------
            For di = 0 To dtDatos.Rows.Count - 1
                '------------------------------------------------------------------
                ' PARTIDO INDIVIDUAL
                '------------------------------------------------------------------
                CR3_Seccion_RES(dtDatos.Rows(di))

            Next di
            dtDatos = Nothing
        Next red
        '------------------------------------------------------------------
        '------------------------------------------------------------------


    End Function
    '-------------------------------------------------------------------------------------------------
    '-------------------------------------------------------------------------------------------------
    Function CR3_Seccion_RES(ByVal aRow As DataRow) As Int16
        ' Writes one RE element for a Calendario row: an opening tag whose attributes come from
        ' the row, the competition name and the Paises lookups, then a SETS block with up to five
        ' SET children, then the closing tag. Columns are read by name, so the row must contain
        ' every column named below, including RESL1 to RESL5, RESV1 to RESV5, RtbL1 to RtbL5 and
        ' RtbV1 to RtbV5. Always returns 0.
        Dim i As Int32
        Dim nbCompe, nbCompeP As String
        Dim sPaisEspL, sPaisPorL, sPaisCoiL As String
        Dim sPaisEspV, sPaisPorV, sPaisCoiV As String

        nbCompe = ""
        nbCompeP = ""

        sPaisEspL = ""
        sPaisEspV = ""
        sPaisPorL = ""
        sPaisPorV = ""
        sPaisCoiL = ""
        sPaisCoiV = ""
        CR3_Seccion_RES = 0


        sLinea = "<RE "
        sLinea = sLinea & " ID=" & Chr(34) & Trim(aRow.Item("idCompe")) & Chr(34)

        nbCompe = aRow.Item("nbCompe")
        nbCompeP = aRow.Item("nbCompe")

        If Trim(nbCompe) <> "" Then
            sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(nbCompe)) & Chr(34)
        Else
            sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(aRow.Item("nbCompe"))) & Chr(34)
        End If

        ' When the trimmed name is blank, DESP falls back to ALI_Get_Alias_Competicion, called
        ' with 4, the competition id and the name.
        If Trim(nbCompeP) <> "" Then
            sLinea = sLinea & " DESP=" & Chr(34) & ANSI_To_UTF8(Trim(nbCompeP)) & Chr(34)
        Else
            sLinea = sLinea & " DESP=" & Chr(34) & ANSI_To_UTF8(ALI_Get_Alias_Competicion(4, aRow.Item("idCompe"), aRow.Item("nbCompe"))) & Chr(34)
        End If

        ' SEX follows the sport id: 12 gives 1, 112 gives 2 and 212 gives 3, and any other id
        ' writes no SEX attribute; the query in CR3_Seccion_Partidos returns only 12 and 112, so
        ' here only 1 and 2 appear.
        Select Case aRow.Item("idDeporte")

            Case 12
                sLinea = sLinea & " SEX=" & Chr(34) & "1" & Chr(34)
            Case 112
                sLinea = sLinea & " SEX=" & Chr(34) & "2" & Chr(34)
            Case 212
                sLinea = sLinea & " SEX=" & Chr(34) & "3" & Chr(34)
        End Select

        ' CAT is 1 when idLoc2 is zero or negative and 2 otherwise.
        If aRow.Item("idLoc2") <= 0 Then
            sLinea = sLinea & " CAT=" & Chr(34) & "1" & Chr(34)
        Else
            sLinea = sLinea & " CAT=" & Chr(34) & "2" & Chr(34)

        End If
        sLinea = sLinea & " GR=" & Chr(34) & ANSI_To_UTF8(Trim(aRow.Item("Grupo"))) & Chr(34)
        sLinea = sLinea & " FA=" & Chr(34) & Trim(aRow.Item("CodFase")) & Chr(34)
        sLinea = sLinea & " JO=" & Chr(34) & Trim(aRow.Item("Jornada")) & Chr(34)
        ' Only idEquipoLoc decides which ids and names are used for both sides. A value of 0 uses
        ' idLoc/idVis with nbLoc/nbVis; any other value uses idEquipoLoc/idEquipoVis and joins the
        ' two names per side with " # ", so nbLoc A and nbLoc2 B give EL="A # B".
        If aRow.Item("idEquipoLoc") = 0 Then
            sLinea = sLinea & " CL=" & Chr(34) & Trim(aRow.Item("idLoc")) & Chr(34)
            sLinea = sLinea & " EL=" & Chr(34) & ANSI_To_UTF8(Trim(aRow.Item("nbLoc"))) & Chr(34)
            sLinea = sLinea & " CV=" & Chr(34) & Trim(aRow.Item("idVis")) & Chr(34)
            sLinea = sLinea & " EV=" & Chr(34) & ANSI_To_UTF8(Trim(aRow.Item("nbVis"))) & Chr(34)
        Else
            sLinea = sLinea & " CL=" & Chr(34) & Trim(aRow.Item("idEquipoLoc")) & Chr(34)
            sLinea = sLinea & " EL=" & Chr(34) & ANSI_To_UTF8(Trim(aRow.Item("nbLoc")) & " # " & Trim(aRow.Item("nbLoc2"))) & Chr(34)
            sLinea = sLinea & " CV=" & Chr(34) & Trim(aRow.Item("idEquipoVis")) & Chr(34)
            sLinea = sLinea & " EV=" & Chr(34) & ANSI_To_UTF8(Trim(aRow.Item("nbVis")) & " # " & Trim(aRow.Item("nbVis2"))) & Chr(34)
        End If
        sLinea = sLinea & " ML=" & Chr(34) & Trim(aRow.Item("ResLoc")) & Chr(34)
        sLinea = sLinea & " MV=" & Chr(34) & Trim(aRow.Item("ResVis")) & Chr(34)
        sLinea = sLinea & " ES=" & Chr(34) & Trim(aRow.Item("idEstado")) & Chr(34)

        sLinea = sLinea & " IDPAR=" & Chr(34) & Trim(aRow.Item("idCal")) & Chr(34)
        sLinea = sLinea & " SV=" & Chr(34) & Trim(aRow.Item("Servicio")) & Chr(34)

        ' GN marks the side from Clf: L gives 1, V gives 2, and anything else gives an empty
        ' value.
        If aRow.Item("Clf") = "L" Then
            sLinea = sLinea & " GN=" & Chr(34) & "1" & Chr(34)

        ElseIf aRow.Item("Clf") = "V" Then
            sLinea = sLinea & " GN=" & Chr(34) & "2" & Chr(34)
        Else
            sLinea = sLinea & " GN=" & Chr(34) & "" & Chr(34)
        End If


        ' AB is empty when Abandono is 0; when it is positive it names the side opposite Clf (L
        ' gives 2, V gives 1). With any other Clf, or a negative Abandono, no AB attribute is
        ' written at all.
        If aRow.Item("Abandono") = 0 Then
            sLinea = sLinea & " AB=" & Chr(34) & "" & Chr(34)
        ElseIf aRow.Item("Abandono") > 0 Then
            Select Case aRow.Item("Clf")

                Case "L"
                    sLinea = sLinea & " AB=" & Chr(34) & "2" & Chr(34)
                Case "V"
                    sLinea = sLinea & " AB=" & Chr(34) & "1" & Chr(34)
            End Select
        End If

        ' A zero set count becomes 5 only for competition type 11; for type 2 it stays 0, and any
        ' nonzero NSets is written as stored.
        If aRow.Item("NSets") = 0 Then

            If aRow.Item("idTipoCompe") = 11 Then
                sLinea = sLinea & " NS=" & Chr(34) & "5" & Chr(34)
            Else
                sLinea = sLinea & " NS=" & Chr(34) & Trim(aRow.Item("NSets")) & Chr(34)
            End If
        Else
            sLinea = sLinea & " NS=" & Chr(34) & Trim(aRow.Item("NSets")) & Chr(34)
        End If


        ' GD, GDN and CP always appear together: GSDirecto 1 or 2 gives GD equal to it and GDN 0,
        ' and 3 gives GD 3 and GDN 1, both asking GetCodigoPartido for CP; any other value or a
        ' null gives GD 0, GDN 0 and an empty CP.
        If IsDBNull(aRow.Item("GSDirecto")) = False Then
            Select Case aRow.Item("GSDirecto")

                Case 1, 2
                    sLinea = sLinea & " GD=" & Chr(34) & Trim(aRow.Item("GSDirecto")) & Chr(34)
                    sLinea = sLinea & " GDN=" & Chr(34) & "0" & Chr(34)
                    sLinea = sLinea & " CP=" & Chr(34) & GetCodigoPartido(aRow.Item("idCompe"), aRow.Item("idDeporte"), aRow) & Chr(34)
                Case 3
                    sLinea = sLinea & " GD=" & Chr(34) & Trim(aRow.Item("GSDirecto")) & Chr(34)
                    sLinea = sLinea & " GDN=" & Chr(34) & "1" & Chr(34)
                    sLinea = sLinea & " CP=" & Chr(34) & GetCodigoPartido(aRow.Item("idCompe"), aRow.Item("idDeporte"), aRow) & Chr(34)
                Case Else
                    sLinea = sLinea & " GD=" & Chr(34) & "0" & Chr(34)
                    sLinea = sLinea & " GDN=" & Chr(34) & "0" & Chr(34)
                    sLinea = sLinea & " CP=" & Chr(34) & "" & Chr(34)
            End Select
        Else
            sLinea = sLinea & " GD=" & Chr(34) & "0" & Chr(34)
            sLinea = sLinea & " GDN=" & Chr(34) & "0" & Chr(34)
            sLinea = sLinea & " CP=" & Chr(34) & "" & Chr(34)
        End If
        ' HI and HF hold the start and end UTC columns as trimmed text, or an empty value when the
        ' column is null.
        If Not IsDBNull(aRow.Item("FechaUTC")) Then
            sLinea = sLinea & " HI=" & Chr(34) & Trim(aRow.Item("FechaUTC")) & Chr(34)

        Else
            sLinea = sLinea & " HI=" & Chr(34) & Chr(34)

        End If

        If Not IsDBNull(aRow.Item("FechaFinUTC")) Then
            sLinea = sLinea & " HF=" & Chr(34) & Trim(aRow.Item("FechaFinUTC")) & Chr(34)
        Else
            sLinea = sLinea & " HF=" & Chr(34) & Chr(34)
        End If
        '--------------------------------------------------------
        ' PAISES ESPAÑOL/PORTUGUES/INTERNACIONAL
        '
        GetPaisGeneral( _
       aRow.Item("PaisLoc"), _
       aRow.Item("PaisVis"), _
       sPaisEspL, _
       sPaisEspV, _
       sPaisPorL, _
       sPaisPorV, _
       sPaisCoiL, _
       sPaisCoiV)

        ' GetPaisGeneral fills the six names from the PaisLoc and PaisVis codes: PL/PV take
        ' nbPais, PPL/PPV take nbPaisPOR and PACOIL/PACOIV take PaisINT; an unknown code or a null
        ' column leaves the attribute empty.
        sLinea = sLinea & " PL=" & Chr(34) & _
                  ANSI_To_UTF8(sPaisEspL) & Chr(34)

        sLinea = sLinea & " PV=" & Chr(34) & _
            ANSI_To_UTF8(sPaisEspV) & Chr(34)

        sLinea = sLinea & " PACOIL=" & Chr(34) & _
            ANSI_To_UTF8(sPaisCoiL) & Chr(34)
        sLinea = sLinea & " PACOIV=" & Chr(34) & _
            ANSI_To_UTF8(sPaisCoiV) & Chr(34)
        sLinea = sLinea & " PPL=" & Chr(34) & _
            ANSI_To_UTF8(sPaisPorL) & Chr(34)
        sLinea = sLinea & " PPV=" & Chr(34) & _
            ANSI_To_UTF8(sPaisPorV) & Chr(34)
        '--------------------------------------------------------
        sLinea = sLinea & ">"
        ' The RE start tag ends with ">" rather than closing itself, because the SETS children
        ' must follow before </RE>.
        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)


        sLinea = "<SETS>"
        streamWriter.WriteLine(vbTab & vbTab & vbTab & vbTab & sLinea)


        ' Sets are read in order 1 to 5, and the loop stops at the first set whose games are null,
        ' blank or both zero, so later sets are never written even if filled; for example 6-4,
        ' 3-6, 0-0 writes two SET elements.
        For i = 1 To 5

            If IsDBNull(aRow.Item("RESL" & Trim(i))) = True Then Exit For
            If IsDBNull(aRow.Item("RESV" & Trim(i))) = True Then Exit For
            If Trim(aRow.Item("RESL" & Trim(i))) = "" Or Trim(aRow.Item("RESV" & Trim(i))) = "" Then Exit For
            If aRow.Item("RESL" & Trim(i)) = "0" And aRow.Item("RESV" & Trim(i)) = 0 Then Exit For

            sLinea = "<SET "

            '--------------------------------------------------------
            sLinea = sLinea & " ID=" & Chr(34) & Trim(i) & Chr(34)
            sLinea = sLinea & " ML=" & Chr(34) & Trim(aRow.Item("RESL" & Trim(i))) & Chr(34)
            sLinea = sLinea & " MV=" & Chr(34) & Trim(aRow.Item("RESV" & Trim(i))) & Chr(34)

            ' Tiebreak points are optional per set: a null RtbL or RtbV writes an empty MLTB or
            ' MVTB.
            If IsDBNull(aRow.Item("RtbL" & Trim(i))) = True Then
                sLinea = sLinea & " MLTB=" & Chr(34) & Chr(34)
            Else
                sLinea = sLinea & " MLTB=" & Chr(34) & Trim(aRow.Item("RtbL" & Trim(i))) & Chr(34)

            End If

            If IsDBNull(aRow.Item("RtbV" & Trim(i))) = True Then
                sLinea = sLinea & " MVTB=" & Chr(34) & Chr(34)
            Else
                sLinea = sLinea & " MVTB=" & Chr(34) & Trim(aRow.Item("RtbV" & Trim(i))) & Chr(34)
            End If

            sLinea = sLinea & "></SET>"

            streamWriter.WriteLine(vbTab & vbTab & vbTab & vbTab & sLinea)

        Next i
        ' SETS is always written, even when the first set stops the loop, so a match with no games
        ' yet gets an empty SETS block.
        sLinea = "</SETS>"
        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

        sLinea = "</RE>"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)

    End Function
    '-------------------------------------------------------------------------------------------------
    ' DATOS DE CABECERA PARA LOS PROGRAMAS
    '-------------------------------------------------------------------------------------------------
    Function GetTornero_gsDeportistas( _
                                      ByVal iCompe As Int64, _
                                      ByVal iTemp As Int32, _
                                      ByVal iDep As Int32, _
                                      ByRef sTorneoNB As String, _
                                      ByRef sTorneoNBB As String) As String

        ' Looks up Torneos by idCompGeca, year and sport and returns the first row's trimmed
        ' Nombre and NombreBrasil through the ByRef arguments. The numeric parameters are inserted
        ' into the SQL as their digits. With no row, or when the query fails (it is logged), both
        ' arguments keep what the caller passed; the function's own result is always empty.
        Dim sSql As String
        Dim dtdataadapter As Odbc.OdbcDataAdapter
        Dim dtDato As DataTable

        GetTornero_gsDeportistas = ""

        sSql = "SELECT Nombre, NombreBrasil FROM Torneos"
        sSql = sSql & " WHERE idCompGeca = " & Trim(iCompe)
        sSql = sSql & "   AND Anno = " & Trim(iTemp)
        sSql = sSql & "   AND idDeporte = " & Trim(iDep)


        dtDato = New DataTable
        Try
            dtdataadapter = New Odbc.OdbcDataAdapter(sSql, odbcMysql)
            dtdataadapter.Fill(dtDato)
            dtdataadapter.Dispose()

        Catch ex As Exception
            WriteLog(ex.ToString)
            GoTo CERRAR
        End Try
        dtdataadapter = Nothing
        ' If several rows match, only the first is used.
        If dtDato.Rows.Count > 0 Then
            sTorneoNB = Trim(dtDato.Rows(0).Item("Nombre"))
            sTorneoNBB = Trim(dtDato.Rows(0).Item("NombreBrasil"))

        End If
        dtDato = Nothing
CERRAR:


    End Function

    ''' <summary>
    ''' Resolves two country codes through two separate Paises lookups, home first and then visitor,
    ''' each matched on the trimmed code through a bound parameter. All six outputs are cleared
    ''' first, so anything not found stays empty; the return value is always empty.
    ''' </summary>
    Function GetPaisGeneral( _
    ByVal sSiglasL As String, _
    ByVal sSiglasV As String, _
    ByRef sPaisEspL As String, _
    ByRef sPaisEspV As String, _
    ByRef sPaisPorL As String, _
    ByRef sPaisPorV As String, _
    ByRef sPaisCoiL As String, _
    ByRef sPaisCoiV As String) As String


        Dim sql As String
        Dim dtAdapter As Odbc.OdbcDataAdapter
        Dim dtDatos As DataTable

        GetPaisGeneral = ""
        '--------------------------------------------------------------------
        'PAIS LOCAL
        '--------------------------------------------------------------------
        sPaisEspL = ""
        sPaisEspV = ""

        sPaisPorL = ""
        sPaisPorV = ""


        sPaisCoiL = ""

        sPaisCoiV = ""
        '--------------------------------------------------------------------
        sql = "SELECT * FROM Paises "
        sql = sql & " WHERE Pais = ?"
        Try

            dtDatos = New DataTable
            dtAdapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            dtAdapter.SelectCommand.Parameters.AddWithValue("@Pais", Trim(sSiglasL))
            dtAdapter.Fill(dtDatos)
            dtAdapter.Dispose()

        Catch ex As Exception
            WriteLog(ex.ToString)
            ' A failed home lookup is logged and jumps to the end, skipping the visitor lookup, so
            ' the visitor names stay empty as well.
            GoTo CERRAR
        End Try
        dtAdapter = Nothing
        ' Only the first matching row is used, and each of the three name columns is copied only
        ' when it is not null.
        If dtDatos.Rows.Count > 0 Then
            If IsDBNull(dtDatos.Rows(0).Item("nbPais")) = False Then
                sPaisEspL = Trim(dtDatos.Rows(0).Item("nbPais"))
            End If
            If IsDBNull(dtDatos.Rows(0).Item("nbPaisPOR")) = False Then
                sPaisPorL = Trim(dtDatos.Rows(0).Item("nbPaisPOR"))
            End If
            If IsDBNull(dtDatos.Rows(0).Item("PaisINT")) = False Then
                sPaisCoiL = Trim(dtDatos.Rows(0).Item("PaisINT"))
            End If

        End If
        dtDatos = Nothing
        '--------------------------------------------------------------------
        'PAIS VISITANTE
        '--------------------------------------------------------------------
        sql = "SELECT * FROM Paises "
        sql = sql & " WHERE Pais = ?"
        Try

            dtDatos = New DataTable
            dtAdapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            dtAdapter.SelectCommand.Parameters.AddWithValue("@Pais", Trim(sSiglasV))
            dtAdapter.Fill(dtDatos)
            dtAdapter.Dispose()

        Catch ex As Exception
            WriteLog(ex.ToString)
            ' A failed visitor lookup is logged, and the home names already found are kept.
            GoTo CERRAR
        End Try
        dtAdapter = Nothing
        If dtDatos.Rows.Count > 0 Then
            If IsDBNull(dtDatos.Rows(0).Item("nbPais")) = False Then
                sPaisEspV = Trim(dtDatos.Rows(0).Item("nbPais"))
            End If
            If IsDBNull(dtDatos.Rows(0).Item("nbPaisPOR")) = False Then
                sPaisPorV = Trim(dtDatos.Rows(0).Item("nbPaisPOR"))
            End If
            If IsDBNull(dtDatos.Rows(0).Item("PaisINT")) = False Then
                sPaisCoiV = Trim(dtDatos.Rows(0).Item("PaisINT"))
            End If
        End If
        dtDatos = Nothing

CERRAR:

    End Function


End Module
