' Builds ranking XML files from configuration tables read over the shared ODBC connection.
' RKG_Preparar is the entry point. When no table is given, it runs once per matching service row.
' Otherwise it prepares that one table. RKG_Preparar_Tabla loads the table's settings and its
' column and attribute lists into Datos_CLF_XML and the T_* arrays, then hands off to a DCF or OCF
' generator. Files are opened with RKG_Abrir_Fichero and must be finished with RKG_Cerrar_Fichero,
' which closes the root element and publishes the file. All steps share module-level state (sql,
' streamWriter, Datos_Param, Datos_CLF_XML), so the calls must run one after another.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data
Imports System.Text
Imports System.Math
Imports System.Xml
Imports System.Data.Odbc

Module Mdl_Xml_Ranking

    Function RKG_Preparar(ByRef sMensaje As String) As Short

        bExiste_Gral = False
        bExiste_Flow = False

        ' Default item cap; RKG_Preparar_Tabla resets it per table and raises it to 100 for
        ' idProta 10.
        iNroItems_Maximo = 30

        RKG_Preparar = 0
        Try

            ' An iTabla of 0 means every service row for the competition is processed; any other
            ' value prepares just that table with the current Datos_Param values.
            Select Case Datos_Param.iTabla
                Case 0
                    RKG_Preparar_Servicios(sMensaje)
                Case Else
                    RKG_Preparar_Tabla(sMensaje)
            End Select

        Catch ex As Exception
            ' Any exception that reaches here, including those rethrown by RKG_Preparar_Tabla and
            ' the column loader, makes the whole call return -8888 with the message in sMensaje.
            sMensaje = "ERROR EN DLL RANKINGS. " & ex.Message.ToString

            RKG_Preparar = -8888

            ' Closes a file left open by a failed generator; the inner Try swallows the error
            ' raised when no writer is open.
            Try
                streamWriter.Flush()
                streamWriter.Close()
                streamWriter = Nothing
            Catch ex2 As Exception
            End Try


            Exit Function
        End Try

    End Function

    Function RKG_Preparar_Servicios(ByRef sMensaje As String) As Short

        Dim odtMysql As Data.DataTable
        Dim odaMysql As Odbc.OdbcDataAdapter
        Dim iReg As Integer

        RKG_Preparar_Servicios = 0

        ' DISTINCT yields one row per table, team and product prefix combination, so each
        ' combination is generated once.
        sql = "SELECT DISTINCT idTabla, idEquipo, siglasProducto FROM Servicios"
        sql = sql & " WHERE idCompe = " & Datos_Param.iCom.ToString
        ' Type "RKG" covers both DCF and OCF; any other type filters on its own prefix through the
        ' positional ODBC placeholder bound below.
        Select Case Datos_DLL.TipoXml
            Case "RKG"
                sql = sql & " AND siglasProducto IN('DCF','OCF')"
            Case Else
                sql = sql & " AND siglasProducto = ?"
        End Select

        ' Optional narrowing: a zero table or team id leaves that column unfiltered.
        If Datos_Param.iTabla <> 0 Then sql = sql & "   AND idTabla = " & Datos_Param.iTabla.ToString
        If Datos_Param.iEqu <> 0 Then sql = sql & "   AND idEquipo = " & Datos_Param.iEqu.ToString

        odtMysql = New Data.DataTable
        Try
            odaMysql = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            ' The placeholder exists only when the type is not "RKG", so the parameter is added
            ' under the same condition; Nothing is bound as an empty string.
            If Datos_DLL.TipoXml <> "RKG" Then odaMysql.SelectCommand.Parameters.AddWithValue("@siglasProducto", If(Datos_DLL.TipoXml, ""))
            odaMysql.Fill(odtMysql)
            odaMysql.Dispose()
        Catch ex As Exception
            ' A failed lookup is only logged, and the function returns 0 without generating
            ' anything.
            WriteLog(ex.ToString)
            Exit Function
        End Try
        odaMysql = Nothing
        For iReg = 0 To odtMysql.Rows.Count - 1
            ' Each row overwrites the shared Datos_Param before RKG_Preparar_Tabla reads it, so
            ' after the loop Datos_Param holds the last row's values.
            Datos_Param.iTabla = odtMysql.Rows(iReg).Item("idTabla")
            Datos_Param.iEqu = odtMysql.Rows(iReg).Item("idEquipo")
            Datos_Param.sSiglas = odtMysql.Rows(iReg).Item("siglasProducto")
            RKG_Preparar_Tabla(sMensaje)
        Next
        odtMysql = Nothing

    End Function
    ''' <summary>
    ''' Loads the ClasificacionesXml settings for Datos_Param.iTabla, copies them into
    ''' Datos_CLF_XML, loads the column lists, then calls the generator chosen by product prefix and
    ''' idProta. A table id with no row does nothing and returns 0.
    ''' </summary>
    Function RKG_Preparar_Tabla(ByRef sMensaje As String) As Short

        Dim odtMysql As Data.DataTable
        Dim odaMysql As Odbc.OdbcDataAdapter

        RKG_Preparar_Tabla = 0

        sql = "SELECT * FROM ClasificacionesXml"
        sql = sql & " WHERE idTabla = " & Trim(Datos_Param.iTabla)
        odtMysql = New Data.DataTable
        Try
            odaMysql = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            odaMysql.Fill(odtMysql)
            odaMysql.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            ' Rethrowing lets RKG_Preparar report -8888; inside the service loop it also stops the
            ' remaining rows.
            Throw
        End Try
        odaMysql = Nothing

        If odtMysql.Rows.Count > 0 Then

            Datos_CLF_XML.idTabla = Datos_Param.iTabla
            Datos_CLF_XML.idEquipo = Datos_Param.iEqu

            ' Appends the current team to the configured team list, e.g. list "3,7" with team 12
            ' gives "3,7,12", an empty list gives "12", and team 0 leaves the list as stored.
            Datos_CLF_XML.sWhereEQU = odtMysql.Rows(0).Item("idEquipoLista")
            If Datos_CLF_XML.idEquipo > 0 Then
                If Trim(Datos_CLF_XML.sWhereEQU) <> "" Then Datos_CLF_XML.sWhereEQU = Datos_CLF_XML.sWhereEQU & ","
                Datos_CLF_XML.sWhereEQU = Datos_CLF_XML.sWhereEQU & Trim(Datos_Param.iEqu)
            End If
            Datos_CLF_XML.sSiglas = Datos_Param.sSiglas
            Datos_CLF_XML.nbTabla = odtMysql.Rows(0).Item("nbTabla")
            Datos_CLF_XML.sPrefijo = odtMysql.Rows(0).Item("siglasProducto")

            Datos_CLF_XML.iNroItems = odtMysql.Rows(0).Item("NumeroItems")
            Datos_CLF_XML.idProta = odtMysql.Rows(0).Item("idProtagonista")
            Datos_CLF_XML.idTipoOrden = odtMysql.Rows(0).Item("idTipoOrden")
            Datos_CLF_XML.sOrderBy = odtMysql.Rows(0).Item("OrderBy")
            Datos_CLF_XML.bdCompe = odtMysql.Rows(0).Item("idCompeUnicoLista")

            Datos_CLF_XML.LstEquipos = odtMysql.Rows(0).Item("idEquipoLista")
            Datos_CLF_XML.idDep = odtMysql.Rows(0).Item("idDeporte")

            Datos_CLF_XML.idListaAttr = odtMysql.Rows(0).Item("idListaAttr")

            ' Reset here so a previous idProta 10 table does not carry its limit of 100 into this
            ' one.
            iNroItems_Maximo = 30
            ' idProta values other than 1, 2, 3, 9 and 10 leave idTipoXml at whatever an earlier
            ' table set.
            Select Case Datos_CLF_XML.idProta
                Case 1
                    Datos_CLF_XML.idTipoXml = 1
                Case 2
                    Datos_CLF_XML.idTipoXml = 2
                Case 10
                    Datos_CLF_XML.idTipoXml = 2
                    iNroItems_Maximo = 100
                Case 9
                    Datos_CLF_XML.idTipoXml = 9
                Case 3
                    Datos_CLF_XML.idTipoXml = 3
            End Select

            ' Must run before dispatch, since it rebuilds the T_* column arrays for this table.
            RKG_Sacar_Secciones_Columnas_Xml()

            ' Without an attribute list, T_COL_ATTR and T_SEC_ATTR keep the values from the last
            ' table that had one.
            If Datos_CLF_XML.idListaAttr > 0 Then
                RKG_Sacar_Secciones_Columnas_Attr_Xml()
            End If

            ' Only Case Else exists, so the sport does not affect the choice; prefix and idProta
            ' alone pick the generator, and unmatched pairs generate nothing.
            Select Case Datos_Compe.idDeporte
                Case Else
                    Select Case Datos_CLF_XML.sSiglas
                        Case "DCF"
                            Select Case Datos_CLF_XML.idProta
                                Case 1 ' Equipos
                                    DCF_Generar_Equipos_OD()
                                Case 2 ' Jugadores
                                    DCF_Generar_Jugadores_OD(Datos_CLF_XML.idEquipo)
                                Case 10 ' Jugadores_Generales
                                    DCF_Preparar_Jugadores()
                            End Select
                        Case "OCF"
                            Select Case Datos_CLF_XML.idProta
                                Case 1 ' Equipo
                                    OCF_Generar_Equipos_OD()
                                Case 2
                                    OCF_Generar_Jugadores_OD()
                            End Select
                    End Select
            End Select

        End If

        odtMysql = Nothing

    End Function

    ''' <summary>
    ''' Works out an ordering type from the table's OrderBy text, considered only when idTipoOrden
    ''' is 2.
    ''' </summary>
    Sub RKG_Sacar_Orden_Xml()

        Dim iTipoOrden As Short = 0
        Dim sOrdenar As String = ""
        Dim sWhere As String = ""
        Dim iCol As Short

        Select Case Datos_CLF_XML.idTipoOrden
            Case 2
                ' An OrderBy mentioning NGolesEnContra gives type 2 without searching the columns.
                If InStr(Datos_CLF_XML.sOrderBy, "NGolesEnContra") > 0 Then
                    iTipoOrden = 2
                Else
                    ' Strips the direction so the bare column can be matched, e.g. "NPuntos DESC"
                    ' becomes "NPuntos", compared case-insensitively with T_COL.
                    sOrdenar = Datos_CLF_XML.sOrderBy
                    sOrdenar = Trim(sOrdenar.Replace(" DESC", ""))
                    sOrdenar = Trim(sOrdenar.Replace(" ASC", ""))
                    For iCol = 0 To T_COL.Length - 1
                        If UCase(T_COL(iCol)) = UCase(sOrdenar) Then
                            sWhere = T_WHE(iCol)
                            ' The first matching column supplies its where text, and type 1 is
                            ' chosen when its chkFlow flag is "1".
                            If T_FLOW(iCol) = "1" Then
                                iTipoOrden = 1
                            End If
                            Exit For
                        End If
                    Next
                End If
            Case Else
        End Select

    End Sub
    ''' <summary>
    ''' Reads the detail rows for the table in idDetalle order and joins each field into a comma
    ''' list, then splits the lists into the parallel arrays T_COL, T_SEC, T_WHE, T_MED and T_FLOW,
    ''' so index i in each refers to the same detail row.
    ''' </summary>
    Sub RKG_Sacar_Secciones_Columnas_Xml()

        Dim odtMysql As Data.DataTable
        Dim iReg As Integer
        Dim odaMysql As Odbc.OdbcDataAdapter
        Dim i As Short

        sql = "SELECT * FROM ClasificacionesXmlDetalle DET"
        sql = sql & " WHERE idTabla = " & Trim(Datos_CLF_XML.idTabla)
        sql = sql & " ORDER BY idDetalle"
        odtMysql = New Data.DataTable
        Try
            odaMysql = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            odaMysql.Fill(odtMysql)
            odaMysql.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            ' Rethrown so RKG_Preparar_Tabla and RKG_Preparar report the failure.
            Throw
        End Try
        Datos_CLF_XML.sColumnas = ""
        Datos_CLF_XML.sSecciones = ""
        Datos_CLF_XML.sWhere = ""
        Datos_CLF_XML.sMedias = ""
        Datos_CLF_XML.sChkFlow = ""
        odaMysql = Nothing
        For iReg = 0 To odtMysql.Rows.Count - 1
            If Trim(Datos_CLF_XML.sColumnas) <> "" Then Datos_CLF_XML.sColumnas = Datos_CLF_XML.sColumnas + ","
            If Trim(Datos_CLF_XML.sSecciones) <> "" Then Datos_CLF_XML.sSecciones = Datos_CLF_XML.sSecciones + ","
            If Trim(Datos_CLF_XML.sWhere) <> "" Then Datos_CLF_XML.sWhere = Datos_CLF_XML.sWhere + ","
            ' Medias and chkFlow get a comma for every row after the first, so empty values still
            ' keep their position.
            If iReg > 0 Then Datos_CLF_XML.sMedias = Datos_CLF_XML.sMedias + ","
            If iReg > 0 Then Datos_CLF_XML.sChkFlow = Datos_CLF_XML.sChkFlow + ","

            Datos_CLF_XML.sColumnas = Datos_CLF_XML.sColumnas + Trim(odtMysql.Rows(iReg).Item("Columna"))
            Datos_CLF_XML.sSecciones = Datos_CLF_XML.sSecciones + Trim(odtMysql.Rows(iReg).Item("SeccionXml"))

            ' An empty WhereSelect is written as "?" so the non-empty test before the next comma
            ' still passes and later entries keep their index.
            If Trim(odtMysql.Rows(iReg).Item("WhereSelect")) = "" Then
                Datos_CLF_XML.sWhere = Datos_CLF_XML.sWhere + "?"
            Else
                Datos_CLF_XML.sWhere = Datos_CLF_XML.sWhere + Trim(odtMysql.Rows(iReg).Item("WhereSelect"))
            End If

            Datos_CLF_XML.sMedias = Datos_CLF_XML.sMedias + Trim(odtMysql.Rows(iReg).Item("Media"))
            Datos_CLF_XML.sChkFlow = Datos_CLF_XML.sChkFlow + Trim(odtMysql.Rows(iReg).Item("chkFlow"))
        Next

        odtMysql = Nothing

        ' Removes the placeholders, e.g. "?,x>0" becomes ",x>0", which splits into "" and "x>0",
        ' aligned with T_COL.
        Datos_CLF_XML.sWhere = Replace(Datos_CLF_XML.sWhere, "?", "")

        ' Splits the unique competition list taken from idCompeUnicoLista.
        T_COM = Split(Datos_CLF_XML.bdCompe, ",")

        T_COL = Split(Datos_CLF_XML.sColumnas, ",")
        T_SEC = Split(Datos_CLF_XML.sSecciones, ",")
        T_WHE = Split(Datos_CLF_XML.sWhere, ",")
        T_MED = Split(Datos_CLF_XML.sMedias, ",")
        T_FLOW = Split(Datos_CLF_XML.sChkFlow, ",")

        ' Running totals start at zero for each column of this table.
        ReDim T_TOTAL_TEMP(T_COL.Length)

        For i = 0 To T_COL.Length - 1
            T_TOTAL_TEMP(i) = 0
        Next

    End Sub
    ''' <summary>
    ''' Loads the attribute columns for the list, taking rows for this idProta and rows marked 0,
    ''' which apply to every protagonist, in idDetalle order. Their column and XML attribute names
    ''' become the parallel arrays T_COL_ATTR and T_SEC_ATTR.
    ''' </summary>
    Sub RKG_Sacar_Secciones_Columnas_Attr_Xml()

        Dim odtMysql As Data.DataTable
        Dim iReg As Integer
        Dim odaMysql As Odbc.OdbcDataAdapter
        Dim sTextoWhenAttr As String = ""

        sql = "SELECT * FROM ClasificacionesXmlAttr"
        sql = sql & " WHERE idListaAttr = " & Trim(CStr(Datos_CLF_XML.idListaAttr))
        sql = sql & "   AND idProtagonista IN(0, " & Trim(CStr(Datos_CLF_XML.idProta)) & ")"
        sql = sql & " ORDER BY idDetalle"
        odtMysql = New Data.DataTable
        Try
            odaMysql = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            odaMysql.Fill(odtMysql)
            odaMysql.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            ' On a failed query the earlier attribute strings and arrays are left unchanged,
            ' because the reset comes after this block.
            Exit Sub
        End Try
        Datos_CLF_XML.sColumnasAttr = ""
        Datos_CLF_XML.sSeccionesAttr = ""
        odaMysql = Nothing
        For iReg = 0 To odtMysql.Rows.Count - 1
            If Trim(Datos_CLF_XML.sColumnasAttr) <> "" Then Datos_CLF_XML.sColumnasAttr = Datos_CLF_XML.sColumnasAttr + ","
            If Trim(Datos_CLF_XML.sSeccionesAttr) <> "" Then Datos_CLF_XML.sSeccionesAttr = Datos_CLF_XML.sSeccionesAttr + ","

            Datos_CLF_XML.sColumnasAttr = Datos_CLF_XML.sColumnasAttr + Trim(odtMysql.Rows(iReg).Item("Columna"))
            Datos_CLF_XML.sSeccionesAttr = Datos_CLF_XML.sSeccionesAttr + Trim(odtMysql.Rows(iReg).Item("AttrXml"))

        Next

        odtMysql = Nothing

        T_COL_ATTR = Split(Datos_CLF_XML.sColumnasAttr, ",")
        T_SEC_ATTR = Split(Datos_CLF_XML.sSeccionesAttr, ",")

    End Sub

    ''' <summary>
    ''' Names, creates and starts the output file. For example, prefix "DCF", competition 45,
    ''' idProta 2 and table 123 give "DCF_00045_02_00123.Xml"; idProta 10 with team 8 adds "_00008",
    ''' and more than 100 items with file number 2 adds "-02". The file is overwritten, not
    ''' appended, and stays open in streamWriter until RKG_Cerrar_Fichero.
    ''' </summary>
    Sub RKG_Abrir_Fichero(ByVal iNroItems As Short, ByVal iNroFic As Short)

        Dim sPath As String

        sFichero_XML = Datos_CLF_XML.sSiglas & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_CLF_XML.idProta)
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00000}", Datos_CLF_XML.idTabla)
        Select Case Datos_CLF_XML.idProta
            Case 10 ' Jugadores_Generales
                sFichero_XML = sFichero_XML & "_" & String.Format("{0:00000}", Datos_CLF_XML.idEquipo)
        End Select
        If iNroItems > 0 And iNroItems > 100 Then
            sFichero_XML = sFichero_XML & "-" & String.Format("{0:00}", iNroFic)
        End If
        sFichero_XML = sFichero_XML & ".Xml"

        ' Storage folder is the store directory plus the five-digit competition id, e.g. "00045\".
        sPath = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

        streamWriter = New StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & sPath & sFichero_XML), False, System.Text.Encoding.UTF8)

        streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
        streamWriter.WriteLine("<CLF>")

        ' The general-data line follows the root tag immediately and also fills the send record
        ' used when the file is published.
        RKG_Seccion_Datos_Generales()

    End Sub
    ''' <summary>
    ''' Closes the root element and the writer, then publishes the stored file. If Directorio_OnLine
    ''' contains "REMOTO" in any case, the file is registered through SalvarFicheroAEnviar and that
    ''' function's error code is returned. Otherwise the file is copied to the online folder, and a
    ''' failed copy returns -2003. bErrorGenerando is cleared only on success.
    ''' </summary>
    Function RKG_Cerrar_Fichero(ByRef sMensaje As String) As Short

        Dim sPath As String
        Dim iError As Integer

        RKG_Cerrar_Fichero = 0

        ' Must run before Close; a file that skips this call lacks its closing root tag.
        streamWriter.WriteLine("</CLF>")
        streamWriter.Flush()
        streamWriter.Close()
        streamWriter = Nothing

        sPath = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

        If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
            iError = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sPath & sFichero_XML, sMensaje)
            If iError <> 0 Then
                sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & sPath & sFichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                RKG_Cerrar_Fichero = iError
                Exit Function
            End If
            bErrorGenerando = False
        Else
            Try
                FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & sPath & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML))
                bErrorGenerando = False
            Catch ex As Exception
                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sPath & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                RKG_Cerrar_Fichero = -2003
                Exit Function
            End Try
        End If

    End Function

    ''' <summary>
    ''' Writes the DG element describing the competition, the table and this file. TS is 14 digits
    ''' of local year, month, day, hour, minute and second. FN and FG both carry the file name.
    ''' </summary>
    Sub RKG_Seccion_Datos_Generales()

        sLinea = "<DG ID=""" & String.Format("{0:0000}", Datos_Compe.idCompe) & """"
        sLinea = sLinea + " DES=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"
        sLinea = sLinea + " IDXML=""" & String.Format("{0:0000}", Datos_CLF_XML.idTabla) & """"
        sLinea = sLinea + " TIPXML=""" & Trim(CStr(Datos_CLF_XML.idTipoXml)) & """"
        sLinea = sLinea + " FN=""" & Trim(sFichero_XML) & """"
        sLinea = sLinea + " FG=""" & Trim(sFichero_XML) & """"
        sLinea = sLinea + " TCOM=""" & Trim(CStr(Datos_Compe.idTipoCompe)) & """"
        sLinea = sLinea + " DEP=""" & Trim(CStr(Datos_Compe.idDeporte)) & """"
        ' The phase/round and team attributes come from extra database lookups; either may add
        ' nothing or empty values.
        sLinea = sLinea + Get_Atributos_CODF_JOR()
        sLinea = sLinea + Get_Atributos_CE_EQ()
        Dim dtAhora As Date = My.Computer.Clock.LocalTime
        sLinea = sLinea + " TS=""" & String.Format("{0:0000}", dtAhora.Year) & String.Format("{0:00}", dtAhora.Month) & String.Format("{0:00}", dtAhora.Day) & String.Format("{0:00}", dtAhora.Hour) & String.Format("{0:00}", dtAhora.Minute) & String.Format("{0:00}", dtAhora.Second) & """"
        sLinea = sLinea + " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
        sLinea = sLinea + " TEMP=""" & Trim(CStr(Datos_Compe.Temporada)) & """"
        sLinea = sLinea + "></DG>"

        streamWriter.WriteLine(vbTab & sLinea)

        ' Cleared first so no fields from the previously sent file survive; the local and visitor
        ' ids are set to 0.
        ResetStrArchivoEnviar()
        ' The first three characters of the file name, i.e. the prefix when it is three characters
        ' long, such as "DCF".
        strDatosEnvio.SiglasServicio = Mid(sFichero_XML, 1, 3)
        strDatosEnvio.nbServicio = sFichero_XML
        strDatosEnvio.SiglasServicioEnHeader = strDatosEnvio.SiglasServicio

        strDatosEnvio.idCompe = Datos_Compe.idCompe
        strDatosEnvio.idCompeUnico = Datos_Compe.idCompeUnico
        strDatosEnvio.idTemp = Datos_Compe.Temporada
        strDatosEnvio.idDep = Datos_Compe.idDeporte
        strDatosEnvio.idLoc = 0
        strDatosEnvio.idVis = 0
        strDatosEnvio.idTabla = Datos_CLF_XML.idTabla

        strDatosEnvio.FG = sFichero_XML
        strDatosEnvio.FN = sFichero_XML
        strDatosEnvio.ValdeGameId = ""
        strDatosEnvio.ValdeMatchDay = ""

    End Sub
    Sub RKG_Rellenar()

    End Sub
    ''' <summary>
    ''' Adds team code and name only for idProta 10. Any other idProta, a failed lookup or an
    ''' unknown team keeps the empty CE and EQ attributes.
    ''' </summary>
    Function Get_Atributos_CE_EQ() As String

        Dim odtMysql As Data.DataTable
        Dim odaMysql As Odbc.OdbcDataAdapter

        Get_Atributos_CE_EQ = " CE="""" EQ="""""

        Select Case Datos_CLF_XML.idProta
            Case 10 ' Jugadores_Generales
            Case Else
                Exit Function
        End Select

        sql = "SELECT * FROM Equipos"
        sql = sql & " WHERE idEquipo = " & Trim(Datos_CLF_XML.idEquipo)
        odtMysql = New Data.DataTable
        Try
            odaMysql = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            odaMysql.Fill(odtMysql)
            odaMysql.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        odaMysql = Nothing
        If odtMysql.Rows.Count > 0 Then
            Get_Atributos_CE_EQ = " CE=""" & Trim(Datos_CLF_XML.idEquipo) & """ EQ=""" & ANSI_To_UTF8(Trim(odtMysql.Rows(0).Item("nbEquipo"))) & """"
        End If
        odtMysql = Nothing

    End Function
    ''' <summary>
    ''' Returns the CODF and JOR attributes for the DG line. CODF is the lowest phase code among
    ''' calendar rows with idEstado 7, or 0 if there are none. JOR is the highest round in that
    ''' phase with the same state, or 1 if there are none. For example, phases 2 and 3 with rounds
    ''' up to 5 in phase 2 give CODF="2" JOR="5". A failed query returns an empty string, so DG then
    ''' has neither attribute.
    ''' </summary>
    Function Get_Atributos_CODF_JOR() As String

        Dim odtMysql As Data.DataTable
        Dim odaMysql As Odbc.OdbcDataAdapter
        Dim iMinCodFase As Short
        Dim iJornada As Short

        Get_Atributos_CODF_JOR = ""

        ' Min codigo de fase
        sql = "SELECT IFNULL( MIN(codFase), 0) FROM Calendario"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND idEstado = 7"
        odtMysql = New Data.DataTable
        Try
            odaMysql = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            odaMysql.Fill(odtMysql)
            odaMysql.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        odaMysql = Nothing
        If odtMysql.Rows.Count > 0 Then iMinCodFase = odtMysql.Rows(0).Item(0)
        odtMysql = Nothing

        sql = "SELECT IFNULL( MAX(Jornada), 1) FROM Calendario"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        ' Uses the phase found by the first query, so the two queries must run in this order.
        sql = sql & "   AND codFase = " & Trim(CStr(iMinCodFase))
        sql = sql & "   AND idEstado = 7"
        odtMysql = New Data.DataTable
        Try
            odaMysql = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            odaMysql.Fill(odtMysql)
            odaMysql.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        odaMysql = Nothing
        If odtMysql.Rows.Count > 0 Then iJornada = odtMysql.Rows(0).Item(0)
        odtMysql = Nothing

        Get_Atributos_CODF_JOR = " CODF=""" & Trim(CStr(iMinCodFase)) & """ JOR=""" & Trim(CStr(iJornada)) & """"

    End Function

End Module
