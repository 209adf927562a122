''' <summary>
''' Builds ranking XML files from classification settings stored in a MySQL database reached over
''' ODBC, then publishes each finished file. RKG_Preparar is the entry point: it either handles one
''' table or loops over the service rows of a competition, and each table goes through
''' RKG_Preparar_Tabla. That method loads the table's settings into the shared Datos_CLF_XML record,
''' splits the detail rows into parallel module arrays (T_COL, T_SEC, T_WHE and others), and hands
''' off to a DCF or OCF generator. File output relies on the shared streamWriter and sFichero_XML:
''' RKG_Abrir_Fichero creates the file and writes its header and DG element, and RKG_Cerrar_Fichero
''' closes it and copies or registers it for sending. Errors from the database queries are logged
''' and mostly rethrown, and RKG_Preparar turns them into a -8888 result.
''' </summary>
Module Mdl_Xml_Ranking

    Public Function RKG_Preparar(ByRef sMensaje As String) As Int16

        bExiste_Gral = False
        bExiste_Flow = False
        ' Reset for every run; RKG_Preparar_Tabla sets it again per table, raising it to 100 for
        ' team-player rankings.
        iNroItems_Maximo = 30 'Valor por defecto

        RKG_Preparar = 0

        Try

            ' Zero means no table was requested, so the competition's service rows decide which
            ' tables to build. Any other value builds that single table, with the team and siglas
            ' already set in Datos_Param.
            Select Case Datos_Param.iTabla

                Case 0 ' Servicios-Competición
                    ' The return values of both preparers are ignored, so only an exception
                    ' changes this function's result from 0.
                    RKG_Preparar_Servicios(sMensaje)

                Case Else ' Tabla concreta
                    RKG_Preparar_Tabla(sMensaje)

            End Select

        Catch ex As Exception
            ' Every exception raised below, including the rethrown query failures, ends up here
            ' with this prefix and the -8888 code.
            sMensaje = "ERROR EN DLL RANKINGS. " & ex.Message.ToString
            RKG_Preparar = -8888

            ' A file may still be open if generation failed partway through. This closes it, and
            ' the inner catch swallows the error raised when no writer is open.
            Try
                streamWriter.Flush()
                streamWriter.Close()
                streamWriter = Nothing
            Catch ex2 As Exception

            End Try

        End Try

    End Function

    Public Function RKG_Preparar_Servicios(ByRef sMensaje As String) As Int16

        RKG_Preparar_Servicios = 0

        '-- servicios ---------------------------------------------------------------------------------------------
        Dim sSql As String
        Dim bFiltroSiglas As Boolean = False

        ' DISTINCT makes each (table, team, siglas) combination produce one generation pass,
        ' however many service rows repeat it.
        sSql = "SELECT DISTINCT idTabla, idEquipo, siglasProducto FROM Servicios"
        sSql = sSql & " WHERE idCompe = " & Datos_Param.iCom.ToString
        ' "RKG" selects both product families. Any other TipoXml value is bound as the single ODBC
        ' parameter, and ODBC matches parameters by position, so the name given in AddWithValue
        ' has no effect.
        If Datos_DLL.TipoXml = "RKG" Then
            sSql = sSql & " AND siglasProducto IN('DCF','OCF')"
        Else
            sSql = sSql & " AND siglasProducto = ?"
            bFiltroSiglas = True
        End If

        ' These filters apply only when the value is nonzero. When this method is reached through
        ' RKG_Preparar, iTabla is always 0 here.
        If Datos_Param.iTabla <> 0 Then sSql = sSql & "   AND idTabla = " & Datos_Param.iTabla.ToString
        If Datos_Param.iEqu <> 0 Then sSql = sSql & "   AND idEquipo = " & Datos_Param.iEqu.ToString
        Dim daServicios As Data.DataTable = New Data.DataTable
        Dim odaServicios As Odbc.OdbcDataAdapter
        Try
            odaServicios = New Odbc.OdbcDataAdapter(sSql, odbcMysql)
            If bFiltroSiglas Then odaServicios.SelectCommand.Parameters.AddWithValue("siglasProducto", If(Datos_DLL.TipoXml, ""))
            odaServicios.Fill(daServicios)
            odaServicios.Dispose()
        Catch exDB As Exception
            ' A query failure is logged and passed on to the caller.
            Call WriteLog(exDB.ToString)
            Throw
        End Try
        odaServicios = Nothing

        ' Each row overwrites the shared Datos_Param table, team and siglas before
        ' RKG_Preparar_Tabla reads them. Example: rows (12, 0, DCF) and (12, 5, DCF) build table
        ' 12 twice, the second time for team 5. After the loop, Datos_Param keeps the values from
        ' the last row.
        For i = 0 To daServicios.Rows.Count - 1

            Datos_Param.iTabla = daServicios.Rows(i).Item("idTabla")
            Datos_Param.iEqu = daServicios.Rows(i).Item("idEquipo")
            Datos_Param.sSiglas = daServicios.Rows(i).Item("siglasProducto")

            RKG_Preparar_Tabla(sMensaje)

        Next

        daServicios = Nothing
        '----------------------------------------------------------------------------------------------------------
    End Function

    Public Function RKG_Preparar_Tabla(ByRef sMensaje As String) As Int16

        RKG_Preparar_Tabla = 0

        '-- tabla ------------------------------------------------------------------------------------------------
        Dim sSql As String

        ' Only the first matching row is used. If no row matches, the method does nothing and
        ' returns 0.
        sSql = "SELECT * FROM ClasificacionesXml"
        sSql = sSql & " WHERE idTabla = " & Trim(Datos_Param.iTabla)
        Dim daClasificaciones As Data.DataTable = New Data.DataTable
        Dim odaClasificaciones As Odbc.OdbcDataAdapter
        Try
            odaClasificaciones = New Odbc.OdbcDataAdapter(sSql, odbcMysql)
            odaClasificaciones.Fill(daClasificaciones)
            odaClasificaciones.Dispose()
        Catch exDB As Exception
            Call WriteLog(exDB.ToString)
            Throw
        End Try
        odaClasificaciones = Nothing

        If daClasificaciones.Rows.Count > 0 Then

            '-- datos clf_xml ----------------------------------------------------------------------------------------
            Datos_CLF_XML.idTabla = Datos_Param.iTabla
            Datos_CLF_XML.idEquipo = Datos_Param.iEqu
            ' sWhereEQU starts from the table's team list, and the current team is appended when
            ' it is positive. Example: list "3,4" with team 7 gives "3,4,7"; an empty list with
            ' team 7 gives "7".
            Datos_CLF_XML.sWhereEQU = daClasificaciones.Rows(0).Item("idEquipoLista")
            If Datos_CLF_XML.idEquipo > 0 Then
                If Trim(Datos_CLF_XML.sWhereEQU) <> "" Then Datos_CLF_XML.sWhereEQU = Datos_CLF_XML.sWhereEQU & ","
                Datos_CLF_XML.sWhereEQU = Datos_CLF_XML.sWhereEQU & Trim(Datos_Param.iEqu)
            End If
            ' The siglas that choose the generator come from the service row or caller in
            ' Datos_Param. The table's own siglasProducto is stored separately as sPrefijo.
            Datos_CLF_XML.sSiglas = Datos_Param.sSiglas
            Datos_CLF_XML.nbTabla = daClasificaciones.Rows(0).Item("nbTabla")
            Datos_CLF_XML.sPrefijo = daClasificaciones.Rows(0).Item("siglasProducto")
            Datos_CLF_XML.iNroItems = daClasificaciones.Rows(0).Item("NumeroItems")
            Datos_CLF_XML.idProta = daClasificaciones.Rows(0).Item("idProtagonista")
            Datos_CLF_XML.idTipoOrden = daClasificaciones.Rows(0).Item("idTipoOrden")
            Datos_CLF_XML.sOrderBy = daClasificaciones.Rows(0).Item("OrderBy")
            Datos_CLF_XML.bdCompe = daClasificaciones.Rows(0).Item("idCompeUnicoLista")
            Datos_CLF_XML.LstEquipos = daClasificaciones.Rows(0).Item("idEquipoLista")
            Datos_CLF_XML.idDep = daClasificaciones.Rows(0).Item("idDeporte")
            Datos_CLF_XML.idListaAttr = daClasificaciones.Rows(0).Item("idListaAttr")
            'Limitacion de numero de items en cada clasificacion
            iNroItems_Maximo = 30 'Valor por defecto
            ' Protagonist 10 writes the same XML type as 2 but allows up to 100 items. Any
            ' protagonist value not listed leaves idTipoXml as it was from the previous table.
            Select Case Datos_CLF_XML.idProta
                Case 1 ' - Equipos
                    Datos_CLF_XML.idTipoXml = 1
                Case 2 ' - Jugadores
                    Datos_CLF_XML.idTipoXml = 2
                Case 10 ' Jugadores EQU
                    Datos_CLF_XML.idTipoXml = 2
                    iNroItems_Maximo = 100 'Valor fijo para un equipo
                Case 9
                    Datos_CLF_XML.idTipoXml = 9
                Case 3 ' - Regiones/Paises
                    Datos_CLF_XML.idTipoXml = 3
            End Select
            '-- Añado las secciones a tratar ----------------------------------------------------------------
            RKG_Sacar_Secciones_Columnas_Xml()
            '-----------------------------------------------------------------------------------------------
            '  -- Atributos Generales y por seccion
            If Datos_CLF_XML.idListaAttr > 0 Then RKG_Sacar_Secciones_Columnas_Attr_Xml()

            ' The column and attribute arrays must be filled before dispatch, because the
            ' generators run after them. Combinations not listed here produce no file.
            Select Case Datos_CLF_XML.sSiglas
                Case "DCF"
                    Select Case Datos_CLF_XML.idProta
                        Case 1 ' - Equipos
                            DCF_Generar_Equipos_OD()
                        Case 2 ' - Jugadores
                            DCF_Generar_Jugadores_OD(Datos_CLF_XML.idEquipo)
                        Case 10 ' Jugadores EQU
                            DCF_Preparar_Jugadores()
                    End Select

                Case "OCF"
                    Select Case Datos_CLF_XML.idProta
                        Case 1 ' - Equipos
                            OCF_Generar_Equipos_OD()
                        Case 2 ' - Jugadores
                            OCF_Generar_Jugadores_OD()
                    End Select
            End Select
            '-----------------------------------------------------------------------------------------------
        End If
        daClasificaciones = Nothing
        '----------------------------------------------------------------------------------------------------------
    End Function

    ''' <summary>
    ''' Finds the column named in the table's OrderBy clause by removing " DESC" or " ASC" and
    ''' matching it case-insensitively against T_COL. It therefore needs
    ''' RKG_Sacar_Secciones_Columnas_Xml to have run first. Example: "NGolesAFavor DESC" becomes
    ''' "NGolesAFavor", and the matching index supplies the WHERE fragment and flow flag.
    ''' </summary>
    Public Sub RKG_Sacar_Orden_Xml()

        Dim iTipoOrden As Int16 = 0
        Dim sColumnaOrder As String = ""
        Dim sWhereOrder As String = ""

        Select Case Datos_CLF_XML.idTipoOrden
            Case 1 ' Por Puntos -----------------------------------------
            Case 2 ' Goles a favor --------------------------------------
                ' An OrderBy that mentions NGolesEnContra skips the column lookup and only sets
                ' the order type.
                If InStr(Datos_CLF_XML.sOrderBy, "NGolesEnContra") > 0 Then
                    iTipoOrden = 2
                Else
                    sColumnaOrder = Datos_CLF_XML.sOrderBy
                    sColumnaOrder = Trim(sColumnaOrder.Replace(" DESC", ""))
                    sColumnaOrder = Trim(sColumnaOrder.Replace(" ASC", ""))
                    'Añado la seccion
                    For i = 0 To T_COL.Length - 1
                        If UCase(T_COL(i)) = UCase(sColumnaOrder) Then
                            sWhereOrder = T_WHE(i)
                            If T_FLOW(i) = "1" Then iTipoOrden = 1
                            Exit For
                        End If
                    Next
                End If
            Case 3 ' Cociente goles a favor / encajados -----------------
        End Select

    End Sub

    Public Sub RKG_Sacar_Secciones_Columnas_Xml()

        Dim sSql As String

        ' Ordering by idDetalle keeps the position of each detail row the same across all the
        ' parallel lists built below.
        sSql = "SELECT * FROM ClasificacionesXmlDetalle DET"
        sSql = sSql & " WHERE idTabla = " & Trim(Datos_CLF_XML.idTabla)
        sSql = sSql & " ORDER BY idDetalle"
        Dim daDatosClf As Data.DataTable = New Data.DataTable
        Dim odaDatosClf As Odbc.OdbcDataAdapter
        Try
            odaDatosClf = New Odbc.OdbcDataAdapter(sSql, odbcMysql)
            odaDatosClf.Fill(daDatosClf)
            odaDatosClf.Dispose()
        Catch exDB As Exception
            Call WriteLog(exDB.ToString)
            Throw
        End Try
        odaDatosClf = Nothing

        '-- Seccion
        Datos_CLF_XML.sColumnas = ""
        Datos_CLF_XML.sSecciones = ""
        Datos_CLF_XML.sWhere = ""
        Datos_CLF_XML.sMedias = ""
        Datos_CLF_XML.sChkFlow = ""
        For i = 0 To daDatosClf.Rows.Count - 1

            If Trim(Datos_CLF_XML.sColumnas) <> "" Then Datos_CLF_XML.sColumnas = Datos_CLF_XML.sColumnas & ","
            If Trim(Datos_CLF_XML.sSecciones) <> "" Then Datos_CLF_XML.sSecciones = Datos_CLF_XML.sSecciones & ","
            If Trim(Datos_CLF_XML.sWhere) <> "" Then Datos_CLF_XML.sWhere = Datos_CLF_XML.sWhere & ","
            If i > 0 Then Datos_CLF_XML.sMedias = Datos_CLF_XML.sMedias & ","
            If i > 0 Then Datos_CLF_XML.sChkFlow = Datos_CLF_XML.sChkFlow & ","

            ' WhereSelect has a placeholder, and Media and chkFlow get a comma for every row after
            ' the first. An empty Columna or SeccionXml in the leading rows gets no comma, which
            ' shifts later entries against the other arrays. A value containing a comma splits
            ' into two entries.
            Datos_CLF_XML.sColumnas = Datos_CLF_XML.sColumnas & Trim(daDatosClf.Rows(i).Item("Columna"))
            Datos_CLF_XML.sSecciones = Datos_CLF_XML.sSecciones & Trim(daDatosClf.Rows(i).Item("SeccionXml"))
            ' An empty WhereSelect is written as "?" so that its entry still counts toward the
            ' trimmed-empty check on the next row. The "?" is then removed before the split.
            ' Example: "" then "x=1" gives "?,x=1", then ",x=1", then T_WHE = {"", "x=1"}.
            If Trim(daDatosClf.Rows(i).Item("WhereSelect")) = "" Then
                Datos_CLF_XML.sWhere = Datos_CLF_XML.sWhere & "?"
            Else
                Datos_CLF_XML.sWhere = Datos_CLF_XML.sWhere & Trim(daDatosClf.Rows(i).Item("WhereSelect"))
            End If
            Datos_CLF_XML.sMedias = Datos_CLF_XML.sMedias & Trim(daDatosClf.Rows(i).Item("Media"))
            Datos_CLF_XML.sChkFlow = Datos_CLF_XML.sChkFlow & Trim(daDatosClf.Rows(i).Item("chkFlow"))

        Next

        daDatosClf = Nothing

        Datos_CLF_XML.sWhere = Replace(Datos_CLF_XML.sWhere, "?", "")
        ' The VB Split function turns an empty string into a one-element array holding "", so
        ' these arrays are never empty even when the table has no detail rows.
        T_COM = Split(Datos_CLF_XML.bdCompe, ",")
        T_COL = Split(Datos_CLF_XML.sColumnas, ",")
        T_SEC = Split(Datos_CLF_XML.sSecciones, ",")
        T_WHE = Split(Datos_CLF_XML.sWhere, ",")
        T_MED = Split(Datos_CLF_XML.sMedias, ",")
        T_FLOW = Split(Datos_CLF_XML.sChkFlow, ",")

        '-- Para totalizar las columnas
        ReDim T_TOTAL_TEMP(0 To T_COL.Length)
        For i = 0 To T_COL.Length - 1
            T_TOTAL_TEMP(i) = 0
        Next

    End Sub

    Public Sub RKG_Sacar_Secciones_Columnas_Attr_Xml()

        Dim sSql As String

        sSql = ""
        ' Attribute rows with protagonist 0 apply to every table, and the others apply only to the
        ' current protagonist.
        sSql = "SELECT * FROM ClasificacionesXmlAttr"
        sSql = sSql & " WHERE idListaAttr = " & Trim(Datos_CLF_XML.idListaAttr)
        sSql = sSql & "   AND idProtagonista IN(0, " & Trim(Datos_CLF_XML.idProta) & ")"
        sSql = sSql & " ORDER BY idDetalle"
        Dim daDatosClfAttr As Data.DataTable = New Data.DataTable
        Dim odaDatosClfAttr As Odbc.OdbcDataAdapter
        Try
            odaDatosClfAttr = New Odbc.OdbcDataAdapter(sSql, odbcMysql)
            odaDatosClfAttr.Fill(daDatosClfAttr)
            odaDatosClfAttr.Dispose()
        Catch exDB As Exception
            Call WriteLog(exDB.ToString)
            ' Unlike the other queries, this failure is not rethrown. The attribute arrays keep
            ' whatever a previous table left in them.
            Exit Sub
        End Try
        odaDatosClfAttr = Nothing

        Datos_CLF_XML.sColumnasAttr = ""
        Datos_CLF_XML.sSeccionesAttr = ""
        For i = 0 To daDatosClfAttr.Rows.Count - 1
            If Trim(Datos_CLF_XML.sColumnasAttr) <> "" Then Datos_CLF_XML.sColumnasAttr = Datos_CLF_XML.sColumnasAttr & ","
            If Trim(Datos_CLF_XML.sSeccionesAttr) <> "" Then Datos_CLF_XML.sSeccionesAttr = Datos_CLF_XML.sSeccionesAttr & ","

            Datos_CLF_XML.sColumnasAttr = Datos_CLF_XML.sColumnasAttr & Trim(daDatosClfAttr.Rows(i).Item("Columna"))
            Datos_CLF_XML.sSeccionesAttr = Datos_CLF_XML.sSeccionesAttr & Trim(daDatosClfAttr.Rows(i).Item("AttrXml"))

        Next
        daDatosClfAttr = Nothing
        ' Columna and AttrXml end up at the same index, so T_COL_ATTR(i) pairs with T_SEC_ATTR(i).
        T_COL_ATTR = Split(Datos_CLF_XML.sColumnasAttr, ",")
        T_SEC_ATTR = Split(Datos_CLF_XML.sSeccionesAttr, ",")

    End Sub

    Public Sub RKG_Abrir_Fichero(ByVal iNroItems As Int16, ByVal iNroFic As Int16)

        ' Name pattern: siglas_competition_protagonist_table, with the team added for protagonist
        ' 10. Example: DCF, competition 42, protagonist 10, table 12, team 7 gives
        ' "DCF_00042_10_00012_00007.Xml".
        sFichero_XML = Datos_CLF_XML.sSiglas & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_CLF_XML.idProta)
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00000}", Datos_CLF_XML.idTabla)
        Select Case Datos_CLF_XML.idProta
            Case 10
                sFichero_XML = sFichero_XML & "_" & String.Format("{0:00000}", Datos_CLF_XML.idEquipo)
        End Select
        ' The part suffix is added only when iNroItems is above 100. Example: 150 items with
        ' iNroFic 2 appends "-02".
        If iNroItems > 0 And iNroItems > 100 Then sFichero_XML = sFichero_XML & "-" & String.Format("{0:00}", iNroFic)
        sFichero_XML = sFichero_XML & ".Xml"

        '-- Abrir el fichero para escribir
        Dim sDirectorio_Almacen As String = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
        ' The False argument means an existing file with the same name is overwritten. The shared
        ' writer stays open until RKG_Cerrar_Fichero or the error handler in RKG_Preparar closes
        ' it.
        streamWriter = New IO.StreamWriter(Datos_DLL.Unidad_Almacen & sDirectorio_Almacen & sFichero_XML, False, System.Text.Encoding.UTF8)
        streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
        streamWriter.WriteLine("<CLF>")
        'Escribir la seccion de datos generales
        RKG_Seccion_Datos_Generales()

    End Sub

    Public Function RKG_Cerrar_Fichero(ByRef sMensaje As String) As Int16

        Dim iError As Integer

        RKG_Cerrar_Fichero = 0
        'Fin del XML
        streamWriter.WriteLine("</CLF>")
        streamWriter.Flush()
        streamWriter.Close()
        streamWriter = Nothing

        Dim sDirectorio_Almacen As String = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
        '-- copia en el directorio de envios ----------------------------------------------------------------------------------
        If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
            iError = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sDirectorio_Almacen & sFichero_XML, sMensaje)
            If iError <> 0 Then
                sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & sDirectorio_Almacen & sFichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                Return iError
            End If
            ' bErrorGenerando is cleared only when publishing succeeds. The result is 0 on
            ' success, the send error code, or -2003 when the copy fails.
            bErrorGenerando = False
        Else
            Try
                ' The copy goes to the online drive and directory without the per-competition
                ' subfolder used in the store.
                FileCopy(Datos_DLL.Unidad_Almacen & sDirectorio_Almacen & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)
                bErrorGenerando = False
            Catch ex As Exception
                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio_Almacen & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                Return -2003
            End Try
        End If
        '----------------------------------------------------------------------------------------------------------------------

    End Function

    Public Sub RKG_Seccion_Datos_Generales()

        ' Writes the single DG element that RKG_Abrir_Fichero places right after the opening CLF
        ' tag. FN and FG both carry the file name.
        sLinea = "<DG ID=""" & String.Format("{0:0000}", Datos_Compe.idCompe) & """"
        sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"
        sLinea = sLinea & " IDXML=""" & String.Format("{0:0000}", Datos_CLF_XML.idTabla) & """"
        sLinea = sLinea & " TIPXML=""" & Trim(Datos_CLF_XML.idTipoXml) & """"
        sLinea = sLinea & " FN=""" & Trim(sFichero_XML) & """"
        sLinea = sLinea & " FG=""" & Trim(sFichero_XML) & """"
        sLinea = sLinea & " TCOM=""" & Trim(Datos_Compe.idTipoCompe) & """"
        sLinea = sLinea & " DEP=""" & Trim(Datos_Compe.idDeporte) & """"
        ' Both helpers run their own queries. On a query failure the CODF/JOR attributes are left
        ' out, while CE/EQ falls back to empty values.
        sLinea = sLinea & Get_Atributos_CODF_JOR()
        sLinea = sLinea & Get_Atributos_CE_EQ()
        ' TS is the local time in yyyyMMddHHmmss form. Each part is read from the clock
        ' separately, so the parts can come from different seconds when the time ticks between
        ' reads.
        sLinea = sLinea & " TS=""" & _
                        String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & _
                        String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & _
                        String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & _
                        String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & _
                        String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & _
                        String.Format("{0:00}", My.Computer.Clock.LocalTime.Second) & _
                        """"
        sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
        sLinea = sLinea & " TEMP=""" & Trim(Datos_Compe.Temporada) & """"
        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(vbTab & sLinea)

        With strDatosEnvio
            ' The send record is reset and then refilled for this file. SiglasServicio takes the
            ' first three characters of the file name, which are the siglas, for example "DCF".
            ResetStrArchivoEnviar()
            .SiglasServicio = Mid(sFichero_XML, 1, 3)
            .nbServicio = sFichero_XML
            .SiglasServicioEnHeader = .SiglasServicio

            .idCompe = Datos_Compe.idCompe
            .idCompeUnico = Datos_Compe.idCompeUnico
            .idTemp = Datos_Compe.Temporada
            .idDep = Datos_Compe.idDeporte
            .idLoc = 0
            .idVis = 0
            .idTabla = Datos_CLF_XML.idTabla
            .FG = sFichero_XML
            .FN = sFichero_XML
            .ValdeGameId = ""
            .ValdeMatchDay = ""
        End With
    End Sub

    Public Sub RKG_Rellenar()


    End Sub

    Public Function Get_Atributos_CE_EQ() As String

        ' This default with empty attributes is returned for every protagonist except 10, and also
        ' when the team query fails or finds no row.
        Get_Atributos_CE_EQ = " CE="""" EQ="""""

        Select Case Datos_CLF_XML.idProta
            Case 10

                Dim sSql As String

                sSql = "SELECT * FROM Equipos"
                sSql = sSql & " WHERE idEquipo = " & Trim(Datos_CLF_XML.idEquipo)
                Dim daEquipos As Data.DataTable = New Data.DataTable
                Dim odaEquipos As Odbc.OdbcDataAdapter
                Try
                    odaEquipos = New Odbc.OdbcDataAdapter(sSql, odbcMysql)
                    odaEquipos.Fill(daEquipos)
                    odaEquipos.Dispose()
                Catch exDB As Exception
                    Call WriteLog(exDB.ToString)
                    Exit Function
                End Try
                odaEquipos = Nothing
                ' The team name is converted with ANSI_To_UTF8 like the competition name, because
                ' the file is written as UTF-8.
                If daEquipos.Rows.Count > 0 Then Get_Atributos_CE_EQ = " CE=""" & Trim(Datos_CLF_XML.idEquipo) & """ EQ=""" & ANSI_To_UTF8(Trim(daEquipos.Rows(0).Item("nbEquipo"))) & """"
                daEquipos = Nothing

        End Select

    End Function

    Public Function Get_Atributos_CODF_JOR() As String

        Get_Atributos_CODF_JOR = ""
        Dim iCodF, iJor As Int16

        Dim sSql As String

        ' Finds the lowest phase with a status 7 calendar row. IFNULL gives 0 when there is none,
        ' so the next query then searches phase 0.
        sSql = "SELECT IFNULL( MIN(codFase), 0) FROM Calendario"
        sSql = sSql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sSql = sSql & "   AND idEstado = 7"
        Dim daFases As Data.DataTable = New Data.DataTable
        Dim odaFases As Odbc.OdbcDataAdapter
        Try
            odaFases = New Odbc.OdbcDataAdapter(sSql, odbcMysql)
            odaFases.Fill(daFases)
            odaFases.Dispose()
        Catch exDB As Exception
            Call WriteLog(exDB.ToString)
            Exit Function
        End Try
        odaFases = Nothing
        ' The values are assigned to Int16 variables, so they must fit that range.
        If daFases.Rows.Count > 0 Then iCodF = daFases.Rows(0).Item(0)
        daFases = Nothing

        ' Finds the highest matchday with status 7 within that phase, with IFNULL defaulting to 1.
        ' Example: phase 1 with status 7 matchdays up to 5 gives CODF="1" JOR="5".
        sSql = "SELECT IFNULL( MAX(Jornada), 1) FROM Calendario"
        sSql = sSql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sSql = sSql & "   AND codFase = " & Trim(iCodF)
        sSql = sSql & "   AND idEstado = 7"
        Dim daJor As Data.DataTable = New Data.DataTable
        Dim odaJor As Odbc.OdbcDataAdapter
        Try
            odaJor = New Odbc.OdbcDataAdapter(sSql, odbcMysql)
            odaJor.Fill(daJor)
            odaJor.Dispose()
        Catch exDB As Exception
            Call WriteLog(exDB.ToString)
            ' Exiting here returns the empty string set at the start, so DG gets no CODF or JOR
            ' attribute at all.
            Exit Function
        End Try
        odaJor = Nothing
        If daJor.Rows.Count > 0 Then iJor = daJor.Rows(0).Item(0)
        daJor = Nothing

        Get_Atributos_CODF_JOR = " CODF=""" & Trim(iCodF) & """ JOR=""" & Trim(iJor) & """"

    End Function

End Module
