' Builds one competition XML file from the database reached through the shared ODBC connection
' odbcMysql, checks it, and then publishes it. CMP_Generar opens the shared streamWriter and
' writes the root element. It then calls one section routine per child element in a fixed order.
' Each section routine runs one query, and its _Detalle helper turns every DataRow into one
' indented line, built in the shared sLinea buffer. Which sections get rows and which attributes
' appear depend on Datos_Compe.idDeporte, idTipoCompe, idTipoEquipo and idTipoEstadio, and on
' Datos_DLL.TipoXml. After the file is closed, the expected tags are verified, the file is stored
' through SalvarFicheroAEnviar or copied to the online folder, and a further copy is kept under
' \Infofutbol\CMP\.
Imports System.IO

Module Mdl_Xml_CMP

    '========================================================================================================================
    Public Function CMP_Preparar(ByRef sMensaje As String) As Short
        ' The status code from CMP_Generar is returned unchanged, and sMensaje is passed by
        ' reference so the caller receives the text CMP_Generar fills in. 0 means success; any
        ' other value is a code set in CMP_Generar or passed up from SalvarFicheroAEnviar.
        Dim iError As Short

        iError = CMP_Generar(sMensaje)

        CMP_Preparar = iError
    End Function
    '========================================================================================================================
    '20150707 Se pasan los estadios de la Cpetición a la sección Estadios y los de los equipos a EquiposTmp
    Public Function CMP_Generar(ByRef sMensaje As String) As Short
        ' The function result is not assigned on the success path, so a completed run returns 0.
        ' Each failure path after the file is written assigns a code and exits. Exceptions raised
        ' while the XML is being written are not turned into codes; they reach the caller.
        Dim iError As Integer
        Dim sDir As String

        ' Example: with TipoXml "CMP" and iCom 42, the name is CMP_00042.Xml. The id is
        ' zero-padded to five digits, and a longer id prints in full. sFichero_XML is shared: the
        ' general-data section reads it again for FN, FG and the send record.
        sFichero_XML = Datos_DLL.TipoXml + "_" + String.Format("{0:00000}", Datos_Param.iCom) + ".Xml"
        ' The storage subfolder is the same padded id plus a backslash, e.g. "00042\" after
        ' Directorio_Almacen. Every later use builds the full path the same way, as Unidad_Almacen
        ' + sDir + sFichero_XML.
        sDir = Datos_DLL.Directorio_Almacen + String.Format("{0:00000}", Datos_Param.iCom) + "\"

        ' Append False truncates any earlier file of the same name, so each run rewrites it from
        ' scratch. Encoding.UTF8 matches the declaration written first and also puts a byte order
        ' mark at the start of the file. The writer is a shared variable that every section
        ' routine writes through, so it must stay open until all sections are done.
        streamWriter = New StreamWriter(Datos_DLL.Unidad_Almacen + sDir + sFichero_XML, False, System.Text.Encoding.UTF8)
        Try

        streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
        streamWriter.WriteLine("<Competicion>")                   ' Etiqueta raiz

        ' ============================================== DATOS GENERALES
        CMP_Seccion_Datos_Generales()

        ' The general-data line goes directly under the root. The later section routines write
        ' only child lines, so the enclosing open and close tags for each of them are written here
        ' around each call. This order of sections is also the order of the tag list checked after
        ' the file is closed.
        streamWriter.WriteLine(vbTab + "<Equipos>")
        CMP_Seccion_Equipos()
        streamWriter.WriteLine(vbTab + "</Equipos>")

        streamWriter.WriteLine(vbTab + "<Jugadores>")
        CMP_Seccion_Jugadores()
        streamWriter.WriteLine(vbTab + "</Jugadores>")

        ' The <JugadoresMun> element appears only when TipoXml is "CMJ". It reuses the <Jg> line
        ' format, but takes its players from ClasificacionPruebas instead of the season roster. It
        ' is not among the tags verified below.
        Select Case Datos_DLL.TipoXml
            Case "CMJ"
                streamWriter.WriteLine(vbTab + "<JugadoresMun>")
                CMP_Seccion_Jugadores_Clasificaciones()
                streamWriter.WriteLine(vbTab + "</JugadoresMun>")
        End Select

        streamWriter.WriteLine(vbTab + "<Arbitros>")
        CMP_Seccion_Arbitros()
        streamWriter.WriteLine(vbTab + "</Arbitros>")

        streamWriter.WriteLine(vbTab + "<Entrenadores>")
        CMP_Seccion_Entrenadores()
        streamWriter.WriteLine(vbTab + "</Entrenadores>")

        streamWriter.WriteLine(vbTab + "<Presidentes>")
        CMP_Seccion_Presidentes()
        streamWriter.WriteLine(vbTab + "</Presidentes>")

        ' CMP_Seccion_Estadios writes nothing when idTipoEstadio is 4, so the element can be
        ' empty; the same holds for any section whose sport group is skipped.
        streamWriter.WriteLine(vbTab + "<Estadios>")
        CMP_Seccion_Estadios()
        streamWriter.WriteLine(vbTab + "</Estadios>")

        streamWriter.WriteLine(vbTab + "<Equipaciones>")
        CMP_Seccion_Equipaciones()
        streamWriter.WriteLine(vbTab + "</Equipaciones>")

        streamWriter.WriteLine("</Competicion>")               ' Fin etiqueta raiz
        Catch
            ' Any exception from a section routine or from these writes closes the writer and
            ' clears the shared reference before being rethrown. This releases the file handle,
            ' and the caller gets the original exception instead of a status code.
            streamWriter.Close()
            streamWriter = Nothing
            Throw
        End Try
        ' The file must be flushed and closed before the tag check, because the check is given the
        ' path on disk. Lines still buffered in the writer would not be part of that file yet.
        streamWriter.Flush()
        streamWriter.Close()

        streamWriter = Nothing

        ' Comprobar si tiene todos los nodos creados
        sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen + sDir + sFichero_XML, "<Competicion>" _
                                                                                       + ",<DG" _
                                                                                       + ",<Equipos" _
                                                                                       + ",<Eq" _
                                                                                       + ",<Jugadores" _
                                                                                       + ",<Jg" _
                                                                                       + ",<Arbitros" _
                                                                                       + ",<Ar" _
                                                                                       + ",<Entrenadores" _
                                                                                       + ",<En" _
                                                                                       + ",<Presidentes" _
                                                                                       + ",<Pr" _
                                                                                       + ",<Estadios" _
                                                                                       + ",<Es" _
                                                                                       + ",<Equipaciones" _
                                                                                       + ",<Eqp")

        ' A non-empty message from the tag check is treated as failure. The function returns
        ' -9999, and the file is neither published nor archived, though it remains in the storage
        ' folder.
        If sMensaje <> "" Then
            CMP_Generar = -9999

            Exit Function
        End If


        ' The publishing route is chosen by a case-insensitive substring test. A Directorio_OnLine
        ' containing "remoto" in any letter case sends the file through SalvarFicheroAEnviar. Any
        ' other value copies the file into that folder on Unidad_OnLine.
        If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
            ' SalvarFicheroAEnviar reports through its return value and through sMensaje. On
            ' failure its message is wrapped with the file path, and its code is returned as the
            ' result of this function.
            iError = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen + sDir + sFichero_XML, sMensaje)
            If iError <> 0 Then
                sMensaje = "ERROR al guardar en Envios_Resultados " + Datos_DLL.Unidad_Almacen + sDir + sFichero_XML + " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " + sMensaje
                CMP_Generar = iError
                Exit Function
            End If
            ' bErrorGenerando is cleared only after the file has been handed on successfully. The
            ' earlier failure paths return without touching it.
            bErrorGenerando = False
        Else
            Try
                ' FileCopy overwrites a file of the same name in the online folder. A failure is
                ' turned into -2003, with a message naming the source and target paths.
                FileCopy(Datos_DLL.Unidad_Almacen + sDir + sFichero_XML, Datos_DLL.Unidad_OnLine + Datos_DLL.Directorio_OnLine + sFichero_XML)  ' Mover a Online
                bErrorGenerando = False
            Catch ex As Exception
                sMensaje = "ERROR al copiar " + Datos_DLL.Unidad_Almacen + sDir + sFichero_XML + " en el directorio " + Datos_DLL.Unidad_OnLine + Datos_DLL.Directorio_OnLine + sFichero_XML
                CMP_Generar = -2003

                Exit Function
            End Try
        End If


        Try
            ' The archive copy runs only after a successful publish. A -2003 from this block
            ' therefore means the file was already sent or copied even though an error is
            ' reported. Crear_Directorios is called with the same folder that the copy targets,
            ' just before the copy.
            Crear_Directorios(Datos_DLL.Unidad_Almacen, "\Infofutbol\CMP\")
            FileCopy(Datos_DLL.Unidad_Almacen + sDir + sFichero_XML, Datos_DLL.Unidad_Almacen + "\Infofutbol\CMP\" + sFichero_XML)  ' Para tenerlo Almacen. No fallaría nunca
        Catch ex As Exception
            sMensaje = "ERROR al copiar " + Datos_DLL.Unidad_Almacen + sDir + sFichero_XML + " en el directorio " + Datos_DLL.Unidad_Almacen + Datos_DLL.Directorio_OnLine + sFichero_XML
            CMP_Generar = -2003
            Exit Function
        End Try
    End Function

    '===================================================================================================================== DATOS GENERALES
    Public Sub CMP_Seccion_Datos_Generales()

        ' Builds the single general-data element from Datos_Compe. Text values pass through Trim,
        ' and names also through ANSI_To_UTF8. The competition name is written twice (Des and DES)
        ' and the sport id twice (CD and DEP), so both copies must change together.
        sLinea = "<DG ID=""" + Trim(Datos_Compe.idCompe) + """"
        sLinea = sLinea + " Des=""" + ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) + """"
        sLinea = sLinea + " DES=""" + ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) + """"
        sLinea = sLinea + " CD=""" + Trim(Datos_Compe.idDeporte) + """"
        sLinea = sLinea + " DEP=""" + Trim(Datos_Compe.idDeporte) + """"

        sLinea = sLinea + " PG=""" + Trim(Datos_Compe.PuntosGanar) + """"
        sLinea = sLinea + " PE=""" + Trim(Datos_Compe.PuntosEmpatar) + """"
        sLinea = sLinea + " PP=""" + Trim(Datos_Compe.PuntosPerder) + """"

        sLinea = sLinea + " TEQU=""" + Trim(Datos_Compe.idTipoEquipo) + """"


        ' For CMJ, FN and FG take the CMJ_ form of the file name. When idTipoCompe is 7, four more
        ' attributes describe the round chosen by Get_Proxima_Jornada. For every other TipoXml, FN
        ' and FG are the plain file name.
        Select Case Datos_DLL.TipoXml
            Case "CMJ"
                sLinea = sLinea + " FN=""" + Trim(Replace(sFichero_XML, "CMP_", "CMJ_")) + """"
                sLinea = sLinea + " FG=""" + Trim(Replace(sFichero_XML, "CMP_", "CMJ_")) + """"
                Select Case Datos_Compe.idTipoCompe
                    Case 7
                        ' Get_Proxima_Jornada must run before the next lines because it fills the
                        ' shared CMJ_Jornada, CMJ_idEstadio and CMJ_nbEstadio that they read. If
                        ' it finds nothing, these stay 0, 0 and "", so JOR prints "00" and NES
                        ' prints "0".
                        Get_Proxima_Jornada()

                        sLinea = sLinea + " FA=""" + "0" + """"
                        ' JOR is padded to at least two digits: round 3 gives "03", round 12 gives
                        ' "12", and round 120 prints in full.
                        sLinea = sLinea + " JOR=""" + String.Format("{0:00}", CMJ_Jornada) + """"
                        sLinea = sLinea + " NES=""" + Trim(CMJ_idEstadio) + """"
                        sLinea = sLinea + " EST=""" + ANSI_To_UTF8(Trim(CMJ_nbEstadio)) + """"
                End Select

            Case Else
                sLinea = sLinea + " FN=""" + Trim(sFichero_XML) + """"
                sLinea = sLinea + " FG=""" + Trim(sFichero_XML) + """"
        End Select

        sLinea = sLinea + " DIV=""" + Trim(Datos_Compe.Division) + """"

        ' TS is the local time as fourteen digits: year, month, day, hour, minute and second, each
        ' zero-padded. A time of 9:05:07 ends the value with "090507". The clock is read once, so
        ' all six parts come from the same instant.
        Dim dAhora As Date = My.Computer.Clock.LocalTime
        sLinea = sLinea + " TS=""" +
                 String.Format("{0:0000}", dAhora.Year) + "" + String.Format("{0:00}", dAhora.Month) + "" + String.Format("{0:00}", dAhora.Day) +
                 "" + String.Format("{0:00}", dAhora.Hour) + "" + String.Format("{0:00}", dAhora.Minute) + "" + String.Format("{0:00}", dAhora.Second) + """"

        sLinea = sLinea + " WIDSEASON=""" + Trim(Datos_Compe.idSeasonElvitra) + """"


        ' A stored -1 is written as the literal "-1". Any other value is converted to text by
        ' Trim.
        If Datos_Compe.idCompeElvitra = -1 Then
            sLinea = sLinea + " WIDCOMP=""" + "-1" + """"
        Else
            sLinea = sLinea + " WIDCOMP=""" + Trim(Datos_Compe.idCompeElvitra) + """"
        End If


        sLinea = sLinea + " IDUNICO=""" + Trim(Datos_Compe.idCompeUnico) + """"
        sLinea = sLinea + " TEMP=""" + Trim(Datos_Compe.Temporada) + """"

        ' The element is written as an empty open/close pair, the same form every detail line
        ' uses, with one tab of indent because it sits directly under the root.
        sLinea = sLinea + "></DG>"
        streamWriter.WriteLine(vbTab + sLinea)

        ' Rellenar envio Xml 
        ResetStrArchivoEnviar()
        ' After ResetStrArchivoEnviar, the shared strDatosEnvio record is filled from the values
        ' used in the element. Both service fields take TipoXml, FG and FN both take sFichero_XML,
        ' and idLoc and idVis are set to 0. The record is therefore filled only once writing has
        ' reached this section.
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

    '===================================================================================================================== Equipos
    Public Sub CMP_Seccion_Equipos()

        ' For the sport ids in this group, team lines come from CalendarioDavis only when
        ' idTipoCompe is 11; any other type leaves <Equipos> empty. Every other sport takes its
        ' teams from EquiposTemporadas.
        Select Case Datos_Compe.idDeporte

            Case 12, 112, 212, 19, 119, 219, 72, 172, 272
                Select Case Datos_Compe.idTipoCompe
                    Case 11
                        CMP_Seccion_Equipos_Calendario()
                End Select
            Case Else
                CMP_Seccion_Equipos_Temporadas()

        End Select

    End Sub
    '========================================================================================================================
    Public Sub CMP_Seccion_Equipos_Temporadas()
        Dim dtsEquipos As DataTable
        Dim i As Integer
        Dim myAdp As Odbc.OdbcDataAdapter
        Dim sSQL As String

        ' Lists every team registered in EquiposTemporadas for Datos_Param.iCom, with team and
        ' country data joined in. Every column but EQU.idEquipo is wrapped in IFNULL, so the
        ' detail routine can Trim each value without DBNull checks. EQU.idEquipo is NULL when the
        ' registered id has no Equipos row, and the detail routine skips such rows.
        sSQL = "SELECT EQU.idEquipo"
        sSQL = sSQL + ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sSQL = sSQL + ", IFNULL(EQU.Pais,'')     as Pais"
        sSQL = sSQL + ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sSQL = sSQL + ", IFNULL(Provincia,'')    as Provincia"
        sSQL = sSQL + ", IFNULL(Localidad,'')    as Localidad"
        sSQL = sSQL + ", IFNULL(idEstadio,'0')   as idEstadio"
        sSQL = sSQL + ", IFNULL(abrEquipo,'')    as abrEquipo"
        sSQL = sSQL + ", IFNULL(InternacionalRkg,'0')    as InternacionalRkg"
        sSQL = sSQL + ", IFNULL(PaginaWeb,'')    as PaginaWeb"
        sSQL = sSQL + ", IFNULL(idEquipoElviTra,'') as idEquipoElvitra"
        sSQL = sSQL + ", IFNULL(idEquipoSDAPI,'') as idEquipoSDAPI"
        sSQL = sSQL + ", IFNULL(Fundacion,'')    as Fundacion"

        sSQL = sSQL + " FROM EquiposTemporadas TEM"
        sSQL = sSQL + " LEFT OUTER JOIN Equipos EQU    ON EQU.idEquipo = TEM.idEquipo"
        sSQL = sSQL + " LEFT OUTER JOIN Paises PAI     ON PAI.Pais = EQU.Pais"

        ' This filter uses Datos_Param.iCom, the same id that names the file. The calendar,
        ' classification and roster queries in this module filter on Datos_Compe.idCompe instead.
        sSQL = sSQL + " WHERE idCompe = " + Datos_Param.iCom.ToString

        sSQL = sSQL + " ORDER BY idEquipo"

        dtsEquipos = New DataTable
        ' If the query fails, the exception text is logged and the section ends with no rows.
        ' Generation continues and the file is completed with an empty element, so a database
        ' error here does not stop CMP_Generar.
        Try
            myAdp = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            myAdp.Fill(dtsEquipos)
            myAdp.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString())
            Exit Sub
        End Try
        myAdp = Nothing

        ' One line is written per row, in the idEquipo order given by the query.
        For i = 0 To dtsEquipos.Rows.Count - 1
            CMP_Seccion_Equipos_Detalle(dtsEquipos.Rows(i))
        Next
        dtsEquipos = Nothing
    End Sub
    '========================================================================================================================
    Public Sub CMP_Seccion_Equipos_Clasificacion()
        Dim dtsEquipos As DataTable
        Dim i As Integer
        Dim myAdp As Odbc.OdbcDataAdapter
        Dim sSQL As String = ""


        ' Lists, once per team thanks to DISTINCT, every team with a positive id that has an idClf
        ' 1 row in ClasificacionPruebas for Datos_Compe.idCompe. CLF.idEquipo is selected instead
        ' of EQU.idEquipo, so the team still gets a line, with empty names, when its Equipos row
        ' is absent.
        sSQL = "SELECT DISTINCT CLF.idEquipo"
        sSQL = sSQL + ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sSQL = sSQL + ", IFNULL(EQU.Pais,'')     as Pais"
        sSQL = sSQL + ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sSQL = sSQL + ", IFNULL(Provincia,'')    as Provincia"
        sSQL = sSQL + ", IFNULL(Localidad,'')    as Localidad"
        sSQL = sSQL + ", IFNULL(idEstadio,'0')   as idEstadio"
        sSQL = sSQL + ", IFNULL(abrEquipo,'')    as abrEquipo"
        sSQL = sSQL + ", IFNULL(InternacionalRkg,'0')    as InternacionalRkg"
        sSQL = sSQL + ", IFNULL(PaginaWeb,'')    as PaginaWeb"
        sSQL = sSQL + ", IFNULL(idEquipoElviTra,'') as idEquipoElvitra"
        sSQL = sSQL + ", IFNULL(idEquipoSDAPI,'') as idEquipoSDAPI"
        sSQL = sSQL + ", IFNULL(Fundacion,'')    as Fundacion"

        sSQL = sSQL + " FROM ClasificacionPruebas CLF"
        sSQL = sSQL + " LEFT OUTER JOIN Equipos   EQU     ON EQU.idEquipo  = CLF.idEquipo"
        sSQL = sSQL + " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = EQU.Pais"

        sSQL = sSQL + " WHERE idCompe = " + Datos_Compe.idCompe.ToString
        sSQL = sSQL + "   AND idClf = 1"
        sSQL = sSQL + "   AND CLF.idEquipo > 0"

        sSQL = sSQL + " ORDER BY idEquipo"

        dtsEquipos = New DataTable
        Try
            myAdp = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            myAdp.Fill(dtsEquipos)
            myAdp.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString())
            Exit Sub
        End Try
        myAdp = Nothing

        For i = 0 To dtsEquipos.Rows.Count - 1
            CMP_Seccion_Equipos_Detalle(dtsEquipos.Rows(i))
        Next
        dtsEquipos = Nothing
    End Sub

    '========================================================================================================================
    Public Sub CMP_Seccion_Equipos_Jugadores()
        Dim dtsEquipos As DataTable
        Dim i As Integer
        Dim myAdp As Odbc.OdbcDataAdapter
        Dim sSQL As String = ""


        ' Takes the team list from players instead of a season table. It lists every team holding
        ' a player of the competition's sport whose idDemarcacion equals Datos_Compe.Division,
        ' excluding ids 0 or below and 9999. This query has no idEquipoSDAPI column, which the
        ' detail routine does not read.
        sSQL = "SELECT DISTINCT JUG.idEquipo"
        sSQL = sSQL + ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sSQL = sSQL + ", IFNULL(EQU.Pais,'')     as Pais"
        sSQL = sSQL + ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sSQL = sSQL + ", IFNULL(Provincia,'')    as Provincia"
        sSQL = sSQL + ", IFNULL(Localidad,'')    as Localidad"
        sSQL = sSQL + ", IFNULL(idEstadio,'0')   as idEstadio"
        sSQL = sSQL + ", IFNULL(abrEquipo,'')    as abrEquipo"
        sSQL = sSQL + ", IFNULL(InternacionalRkg,'0')    as InternacionalRkg"
        sSQL = sSQL + ", IFNULL(PaginaWeb,'')    as PaginaWeb"
        sSQL = sSQL + ", IFNULL(idEquipoElviTra,'') as idEquipoElvitra"
        sSQL = sSQL + ", IFNULL(Fundacion,'')    as Fundacion"

        sSQL = sSQL + " FROM Jugadores JUG"
        sSQL = sSQL + " LEFT OUTER JOIN Equipos   EQU     ON EQU.idEquipo  = JUG.idEquipo"
        sSQL = sSQL + " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = EQU.Pais"

        sSQL = sSQL + " WHERE JUG.idDeporte = " + Datos_Compe.idDeporte.ToString
        sSQL = sSQL + "   AND idDemarcacion = " + Datos_Compe.Division.ToString
        sSQL = sSQL + "   AND JUG.idEquipo > 0"
        sSQL = sSQL + "   AND JUG.idEquipo <> 9999"

        sSQL = sSQL + " ORDER BY idEquipo"

        dtsEquipos = New DataTable
        Try
            myAdp = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            myAdp.Fill(dtsEquipos)
            myAdp.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString())
            Exit Sub
        End Try
        myAdp = Nothing

        For i = 0 To dtsEquipos.Rows.Count - 1
            CMP_Seccion_Equipos_Detalle(dtsEquipos.Rows(i))
        Next
        dtsEquipos = Nothing
    End Sub
    '============================================ SOLO PARA DEPORTES DE COMBATE Y DAVIS
    Public Sub CMP_Seccion_Equipos_Calendario()
        Dim dtsEquipos As DataTable
        Dim i As Integer
        Dim myAdp As Odbc.OdbcDataAdapter
        Dim sSQL As String
        Dim aCampos
        Dim K As Short

        aCampos = {"idLoc", "idVis"}

        sSQL = ""
        ' One SELECT is built per column in aCampos, and they are joined with UNION DISTINCT, so a
        ' team that appears as idLoc in one row and idVis in another is listed once. For K = 0 no
        ' UNION keyword is added. The result reads SELECT … CAL.idLoc … AND idLoc > 0 UNION
        ' DISTINCT SELECT … CAL.idVis … AND idVis > 0, and the ORDER BY added after the loop sorts
        ' the combined rows.
        For K = 0 To UBound(aCampos)
            If K > 0 Then sSQL = sSQL & " UNION DISTINCT"

            sSQL = sSQL & " SELECT DISTINCT EQU.idEquipo"
            sSQL = sSQL & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
            sSQL = sSQL & ", IFNULL(EQU.Pais,'')     as Pais"
            sSQL = sSQL & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
            sSQL = sSQL & ", IFNULL(Provincia,'')    as Provincia"
            sSQL = sSQL & ", IFNULL(Localidad,'')    as Localidad"
            ' idEstadio is a constant empty string here. The detail routine writes NES only for
            ' sports outside this group, so the value is not read.
            sSQL = sSQL & ", ''   as idEstadio"
            sSQL = sSQL & ", IFNULL(abrEquipo,'')    as abrEquipo"
            sSQL = sSQL & ", IFNULL(InternacionalRkg,'0')    as InternacionalRkg"
            sSQL = sSQL & ", IFNULL(PaginaWeb,'')    as PaginaWeb"
            sSQL = sSQL & ", IFNULL(idEquipoElviTra,'') as idEquipoElvitra"
            sSQL = sSQL & ", IFNULL(idEquipoSDAPI,'') as idEquipoSDAPI"
            sSQL = sSQL & ", IFNULL(Fundacion,'')    as Fundacion"

            sSQL = sSQL & " FROM CalendarioDavis CAL"
            sSQL = sSQL + " LEFT OUTER JOIN Equipos   EQU     ON EQU.idEquipo  = CAL." + aCampos(K)
            sSQL = sSQL & " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = EQU.Pais"

            sSQL = sSQL & " WHERE idCompe = " + Datos_Compe.idCompe.ToString
            sSQL = sSQL + "   AND " + aCampos(K) + " > 0"
        Next

        sSQL = sSQL + " ORDER BY idEquipo"

        dtsEquipos = New DataTable
        Try
            myAdp = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            myAdp.Fill(dtsEquipos)
            myAdp.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString())
            Exit Sub
        End Try
        myAdp = Nothing

        For i = 0 To dtsEquipos.Rows.Count - 1
            CMP_Seccion_Equipos_Detalle(dtsEquipos.Rows(i))
        Next
        dtsEquipos = Nothing
    End Sub
    '========================================================================================================================
    Public Sub CMP_Seccion_Equipos_Detalle(ByVal arow As DataRow)
        Dim aWeb As String

        ' Rows whose idEquipo is NULL produce no line. Every other column read below must be
        ' non-null, because converting DBNull to a string for Trim throws an exception; the
        ' queries ensure this with IFNULL.
        If Not IsDBNull(arow.Item("idEquipo")) Then

            sLinea = ""
            sLinea = sLinea + "<Eq ID=""" + Trim(arow.Item("idEquipo")) + """"
            sLinea = sLinea + " NB=""" + ANSI_To_UTF8(Trim(arow.Item("nbEquipo"))) + """"
            sLinea = sLinea + " PA=""" + Trim(arow.Item("Pais")) + """"
            sLinea = sLinea + " PACOI=""" + Trim(arow.Item("PaisCOI")) + """"
            sLinea = sLinea + " COR=""" + ANSI_To_UTF8(Trim(arow.Item("abrEquipo"))) + """"

            ' The PR, LO, NES and RFF attributes are written only for sports outside both listed
            ' groups. The two empty cases exist only to exclude those ids.
            Select Case Datos_Compe.idDeporte

                Case 12, 112, 212, 19, 119, 219, 72, 172, 272

                Case 11, 10, 111, 211, 9, 109
                Case Else
                    sLinea = sLinea + " PR=""" + ANSI_To_UTF8(Trim(arow.Item("Provincia"))) + """"
                    sLinea = sLinea + " LO=""" + ANSI_To_UTF8(Trim(arow.Item("Localidad"))) + """"
                    sLinea = sLinea + " NES=""" + Trim(arow.Item("idEstadio")) + """"
                    sLinea = sLinea + " RFF=""" + Trim(arow.Item("InternacionalRkg")) + """"
            End Select


            aWeb = ANSI_To_UTF8(Trim(Replace(arow.Item("PaginaWeb"), vbCr, "")))
            If Trim(aWeb) <> "" Then
                If InStr(LCase(aWeb), "http://") = 0 And InStr(LCase(aWeb), "https://") = 0 Then aWeb = "http://" + aWeb
            End If
            sLinea = sLinea + " URL=""" + aWeb + """"


            ' Ids 11, 10, 111 and 211 omit WIDEQ and FUND. Ids 1 and 101 send the stored
            ' idEquipoElvitra, which is an empty string when NULL. Every other sport sends the
            ' literal "-1" as WIDEQ, but still the foundation value.
            Select Case Datos_Compe.idDeporte
                Case 11, 10, 111, 211

                Case 1, 101
                    sLinea = sLinea + " WIDEQ=""" + Trim(arow.Item("idEquipoElviTra")) + """"
                    sLinea = sLinea + " FUND=""" + Trim(arow.Item("Fundacion")) + """"
                Case Else
                    sLinea = sLinea + " WIDEQ=""" + "-1" + """"
                    sLinea = sLinea + " FUND=""" + Trim(arow.Item("Fundacion")) + """"

            End Select

            sLinea = sLinea + "></Eq>"

            streamWriter.WriteLine(vbTab + vbTab + sLinea)
        End If
    End Sub

    '===================================================================================================================== Arbitros
    Public Sub CMP_Seccion_Arbitros()
        Dim dtsArbitros As DataTable
        Dim i As Integer
        Dim myAdp As Odbc.OdbcDataAdapter
        Dim sSQL As String
        Dim inro As Short

        ' Referees are skipped for both listed sport groups, which leaves <Arbitros> empty.
        ' Otherwise the query unites referees assigned in CalendarioArbitros with those registered
        ' in ArbitrosTemporadas for the competition. UNION DISTINCT lists a referee once when both
        ' rows have identical columns. A FechaNac of 9999 is sent as an empty string.
        Select Case Datos_Compe.idDeporte

            Case 11, 10, 111, 211, 9, 109

            Case 12, 112, 212, 19, 119, 219, 72, 172, 272

            Case Else
                sSQL = ""
                sSQL = sSQL + " SELECT CAL.idArbitro"
                sSQL = sSQL + ", IFNULL(ARB.nbArbitro,'') as nbArbitro"
                sSQL = sSQL + ", IFNULL(ARB.Pais,'')     as Pais"
                sSQL = sSQL + ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                sSQL = sSQL + ", CASE FechaNac"
                sSQL = sSQL + "    WHEN 9999 THEN ''"
                sSQL = sSQL + "    ELSE IFNULL(FechaNac,'')"
                sSQL = sSQL + "  END as FechaNac"
                sSQL = sSQL + ", IFNULL(Profesion,'')    as Profesion"
                sSQL = sSQL + ", IFNULL(InternacionalNro,'0')   as InternacionalNro"
                sSQL = sSQL + ", IFNULL(Colegio,'')    as Colegio"

                sSQL = sSQL + " FROM CalendarioArbitros CAL"
                sSQL = sSQL + " LEFT OUTER JOIN Arbitros ARB     ON ARB.idArbitro = CAL.idArbitro"
                sSQL = sSQL + " LEFT OUTER JOIN Paises   PAI     ON PAI.Pais = ARB.Pais"

                ' The IS NOT NULL test on the joined Arbitros id drops assignments whose referee
                ' has no Arbitros row. Without it, such rows would produce lines with empty names.
                sSQL = sSQL + " WHERE ARB.idArbitro IS NOT NULL"

                sSQL = sSQL + "   AND idCompe = " + Datos_Param.iCom.ToString

                sSQL = sSQL + " UNION DISTINCT"

                sSQL = sSQL + " SELECT ARB.idArbitro"
                sSQL = sSQL + ", IFNULL(ARB.nbArbitro,'') as nbArbitro"
                sSQL = sSQL + ", IFNULL(ARB.Pais,'')     as Pais"
                sSQL = sSQL + ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                sSQL = sSQL + ", CASE FechaNac"
                sSQL = sSQL + "    WHEN 9999 THEN ''"
                sSQL = sSQL + "    ELSE IFNULL(FechaNac,'')"
                sSQL = sSQL + "  END as FechaNac"
                sSQL = sSQL + ", IFNULL(Profesion,'')    as Profesion"
                sSQL = sSQL + ", IFNULL(InternacionalNro,'0')   as InternacionalNro"
                sSQL = sSQL + ", IFNULL(Colegio,'')    as Colegio"

                sSQL = sSQL + " FROM ArbitrosTemporadas TEM"
                sSQL = sSQL + " LEFT OUTER JOIN Arbitros ARB     ON ARB.idArbitro = TEM.idArbitro"
                sSQL = sSQL + " LEFT OUTER JOIN Paises   PAI     ON PAI.Pais = ARB.Pais"

                sSQL = sSQL + " WHERE ARB.idArbitro IS NOT NULL"

                sSQL = sSQL + "   AND idCompe = " + Datos_Param.iCom.ToString

                ' This ORDER BY sorts the whole union, not only the second SELECT.
                sSQL = sSQL + " ORDER BY idArbitro"

                dtsArbitros = New DataTable
                Try
                    myAdp = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
                    myAdp.Fill(dtsArbitros)
                    myAdp.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString())
                    Exit Sub
                End Try
                myAdp = Nothing

                For i = 0 To dtsArbitros.Rows.Count - 1
                    CMP_Seccion_Arbitros_Detalle(dtsArbitros.Rows(i), inro)
                Next
                dtsArbitros = Nothing
        End Select


    End Sub
    '========================================================================================================================
    Public Sub CMP_Seccion_Arbitros_Detalle(ByVal aRow As DataRow, ByVal inro As Short)

        ' Writes one referee line from the row's columns. Several attributes end with an extra
        ' space, so the line contains doubled spaces; XML accepts any whitespace between
        ' attributes.
        sLinea = "<Ar ID=""" + Trim(aRow.Item("idArbitro")) + """"
        sLinea = sLinea + " NB=""" + ANSI_To_UTF8(Trim(aRow.Item("nbArbitro"))) + """"
        sLinea = sLinea + " PA=""" + Trim(aRow.Item("Pais")) + """"
        sLinea = sLinea + " PACOI=""" + Trim(aRow.Item("PaisCOI")) + """"
        sLinea = sLinea + " FCH=""" + Trim(aRow.Item("FechaNac")) + """ "
        sLinea = sLinea + " PRF=""" + ANSI_To_UTF8(Trim(aRow.Item("Profesion"))) + """ "
        sLinea = sLinea + " AIN=""" + Trim(aRow.Item("InternacionalNro")) + """ "
        sLinea = sLinea + " CLG=""" + ANSI_To_UTF8(Trim(aRow.Item("Colegio"))) + """ "

        sLinea = sLinea + "></Ar>"

        streamWriter.WriteLine(vbTab + vbTab + sLinea)
    End Sub


    '===================================================================================================================== Entrenadores
    Public Sub CMP_Seccion_Entrenadores()
        Dim dtsEntrenadores As DataTable
        Dim i As Integer
        Dim myAdp As Odbc.OdbcDataAdapter
        Dim sSQL As String

        ' Coaches are skipped for ids 10, 111 and 211 and for the second group. Unlike the referee
        ' section, ids 11, 9 and 109 still get coaches.
        Select Case Datos_Compe.idDeporte
            Case 10, 111, 211
            Case 12, 112, 212, 19, 119, 219, 72, 172, 272
            Case Else
                sSQL = "SELECT TEM.idEntrenador as idEntrenador"
                sSQL = sSQL + ", IFNULL(ENT.nbEntrenador,'') as nbEntrenador"
                sSQL = sSQL + ", IFNULL(ENT.Pais,'')     as Pais"
                sSQL = sSQL + ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                sSQL = sSQL + ", IFNULL(FechaNac,'')    as FechaNac"
                sSQL = sSQL + ", idEquipo"
                sSQL = sSQL + ", idTipoEntrenador"

                sSQL = sSQL + " FROM EntrenadoresTemporadas TEM"
                sSQL = sSQL + " LEFT OUTER JOIN Entrenadores ENT     ON ENT.idEntrenador = TEM.idEntrenador"
                sSQL = sSQL + " LEFT OUTER JOIN Paises       PAI     ON PAI.Pais = ENT.Pais"

                sSQL = sSQL + " WHERE ENT.idEntrenador IS NOT NULL"

                sSQL = sSQL + "   AND idCompe = " + Datos_Param.iCom.ToString

                ' The executed query lists every coach registered in EntrenadoresTemporadas for
                ' the competition who has an Entrenadores row, ordered by idEquipo so that each
                ' team's coaches are adjacent. idEquipo and idTipoEntrenador are not wrapped in
                ' IFNULL, so a NULL in either would make the detail line's Trim throw.
                sSQL = "SELECT TEM.idEntrenador as idEntrenador"
                sSQL = sSQL + ", IFNULL(ENT.nbEntrenador,'') as nbEntrenador"
                sSQL = sSQL + ", IFNULL(ENT.Pais,'')     as Pais"
                sSQL = sSQL + ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                sSQL = sSQL + ", IFNULL(FechaNac,'')    as FechaNac"
                sSQL = sSQL + ", idEquipo"
                sSQL = sSQL + ", idTipoEntrenador"

                sSQL = sSQL + " FROM EntrenadoresTemporadas TEM"
                sSQL = sSQL + " LEFT OUTER JOIN Entrenadores ENT     ON ENT.idEntrenador = TEM.idEntrenador"
                sSQL = sSQL + " LEFT OUTER JOIN Paises       PAI     ON PAI.Pais = ENT.Pais"

                sSQL = sSQL + " WHERE ENT.idEntrenador IS NOT NULL"

                sSQL = sSQL + "   AND idCompe = " + Datos_Param.iCom.ToString

                sSQL = sSQL + " ORDER BY idEquipo"

                dtsEntrenadores = New DataTable
                Try
                    myAdp = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
                    myAdp.Fill(dtsEntrenadores)
                    myAdp.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString())
                    Exit Sub
                End Try
                myAdp = Nothing

                For i = 0 To dtsEntrenadores.Rows.Count - 1
                    CMP_Seccion_Entrenadores_Detalle(dtsEntrenadores.Rows(i))
                Next
                dtsEntrenadores = Nothing
        End Select
    End Sub
    '========================================================================================================================
    Public Sub CMP_Seccion_Entrenadores_Detalle(ByVal aRow As DataRow)

        ' CE carries the team under which the coach is registered in this competition, taken from
        ' EntrenadoresTemporadas rather than from the coach's own record.
        sLinea = "<En ID=""" + Trim(aRow.Item("idEntrenador")) + """"
        sLinea = sLinea + " NB=""" + ANSI_To_UTF8(Trim(aRow.Item("nbEntrenador"))) + """"
        sLinea = sLinea + " CE=""" + Trim(aRow.Item("idEquipo")) + """ "
        sLinea = sLinea + " PA=""" + Trim(aRow.Item("Pais")) + """"
        sLinea = sLinea + " PACOI=""" + Trim(aRow.Item("PaisCOI")) + """"
        sLinea = sLinea + " FCH=""" + Trim(aRow.Item("FechaNac")) + """"
        sLinea = sLinea + " TIPO=""" + Trim(aRow.Item("idTipoEntrenador")) + """"

        sLinea = sLinea + "></En>"

        streamWriter.WriteLine(vbTab + vbTab + sLinea)
    End Sub

    '===================================================================================================================== Presidentes
    Public Sub CMP_Seccion_Presidentes()
        Dim dtsPresidentes As DataTable
        Dim i As Integer
        Dim myAdp As Odbc.OdbcDataAdapter
        Dim sSQL As String

        ' Presidents are skipped for 10, 111, 211, 9, 109 and the second sport group. The list
        ' comes from the competition's teams whose Equipos row points to a president id above
        ' zero, so teams without one are absent. When that id has no Presidentes row, IFNULL gives
        ' ID 0 and an empty name.
        Select Case Datos_Compe.idDeporte
            Case 10, 111, 211, 9, 109
            Case 12, 112, 212, 19, 119, 219, 72, 172, 272
            Case Else
                sSQL = "SELECT TEM.idEquipo"
                sSQL = sSQL + ", IFNULL(PRE.nbPresidente,'') as nbPresidente"
                sSQL = sSQL + ", IFNULL(PRE.idPresidente,0)  as idPresidente"

                sSQL = sSQL + " FROM EquiposTemporadas TEM"
                sSQL = sSQL + " LEFT OUTER JOIN Equipos     EQU     ON EQU.idEquipo = TEM.idEquipo"
                sSQL = sSQL + " LEFT OUTER JOIN Presidentes PRE     ON PRE.idPresidente = EQU.idPresidente"

                sSQL = sSQL + " WHERE idCompe = " + Datos_Param.iCom.ToString
                sSQL = sSQL + "   AND EQU.idPresidente > 0"
                sSQL = sSQL + " ORDER BY idEquipo"

                dtsPresidentes = New DataTable

                Try
                    myAdp = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
                    myAdp.Fill(dtsPresidentes)
                    myAdp.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString())
                    Exit Sub
                End Try
                myAdp = Nothing

                For i = 0 To dtsPresidentes.Rows.Count - 1
                    CMP_Seccion_Presidentes_Detalle(dtsPresidentes.Rows(i))
                Next
                dtsPresidentes = Nothing
        End Select
    End Sub
    '========================================================================================================================
    Public Sub CMP_Seccion_Presidentes_Detalle(ByVal aRow As DataRow)

        ' Lines are produced per team, not per president: a president linked to two teams of the
        ' competition appears twice, with different CE values.
        sLinea = "<Pr ID=""" + Trim(aRow.Item("idPresidente")) + """"
        sLinea = sLinea + " NB=""" + ANSI_To_UTF8(Trim(aRow.Item("nbPresidente"))) + """"
        sLinea = sLinea + " CE=""" + Trim(aRow.Item("idEquipo")) + """ "

        sLinea = sLinea + "></Pr>"

        streamWriter.WriteLine(vbTab + vbTab + sLinea)
    End Sub

    '===================================================================================================================== Jugadores
    Public Sub CMP_Seccion_Jugadores()

        ' The listed sport group builds its player list from the match calendar through
        ' CMP_Seccion_Jugadores_Tenis. All other sports use the season roster.
        Select Case Datos_Compe.idDeporte
            Case 12, 112, 212, 19, 119, 219, 72, 172, 272
                CMP_Seccion_Jugadores_Tenis()
            Case Else
                CMP_Seccion_Jugadores_Temporada()
        End Select

    End Sub
    '========================================================================================================================
    Public Sub CMP_Seccion_Jugadores_Temporada()
        Dim dtsCompe As DataTable
        Dim i As Integer
        Dim myAdp As Odbc.OdbcDataAdapter
        Dim sSQL As String = ""

        ' Lists the players registered in JugadoresTemporadas for Datos_Compe.idCompe. Two team
        ' ids come out. idEquipo is the team under which the player is registered in this
        ' competition (0 when NULL). idEquipoJugador, nbEquipo and abrEquipo come from the team on
        ' the player's own Jugadores record. The detail line uses the first for CE and the second
        ' for Eq, CL and CodCL.
        sSQL = sSQL + " SELECT TEM.idJugador"
        sSQL = sSQL + ", IFNULL(TEM.idEquipo,0) as idEquipo"
        sSQL = sSQL + ", IFNULL(EQU.idEquipo,'') as idEquipoJugador"
        sSQL = sSQL + ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sSQL = sSQL + ", IFNULL(EQU.abrEquipo,'') as abrEquipo"
        sSQL = sSQL + ", IFNULL(JUG.nbJugador,'') as nbJugador "
        sSQL = sSQL + ", IFNULL(JUG.ncJugador,'') as ncJugador"
        sSQL = sSQL + ", IFNULL(JUG.abrJugador,'') as abrJugador"
        sSQL = sSQL + ", IFNULL(PAI.Pais,'')  as Pais"
        sSQL = sSQL + ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sSQL = sSQL + ", CASE FechaNac"
        sSQL = sSQL + "    WHEN 9999 THEN ''"
        sSQL = sSQL + "    ELSE IFNULL(FechaNac,'')"
        sSQL = sSQL + "  END as FechaNac"
        ' The defaults keep every column non-null. An unknown idDemarcacion becomes 3; a missing
        ' dorsal, height or weight becomes 0; and a missing idJugadorElvitra becomes -1, which
        ' WIDJG then shows.
        sSQL = sSQL + ", IFNULL(idDemarcacion,'3')  as idDemarcacion"
        sSQL = sSQL + ", IFNULL(idDemarcacionDet,'') as idDemarcacionDet"
        sSQL = sSQL + ", IFNULL(Altura,'0') as Altura"
        sSQL = sSQL + ", IFNULL(Peso,'0') as Peso"
        sSQL = sSQL + ", IFNULL(TEM.Dorsal,'0') as Dorsal"
        sSQL = sSQL + ", IFNULL(idConcepto5,'') as idConcepto5"
        sSQL = sSQL + ", IFNULL(idConcepto6,'') as idConcepto6"
        sSQL = sSQL + ", IFNULL(idJugadorElvitra,'-1') as idJugadorElvitra"
        sSQL = sSQL + ", IFNULL(InternacionalNro,'') as InternacionalNro"
        sSQL = sSQL + ", IFNULL(PAIEQ.PaisINT,'')  as PaisCOIEquipo"
        sSQL = sSQL + ", IFNULL(PAINAC.PaisINT,'')  as PaisNacCOI"
        sSQL = sSQL + ", IFNULL(PAINAC.Pais,'')  as PaisNac"

        ' Paises is joined three times: PAI for the player's country, PAIEQ for the country of the
        ' player's own team, and PAINAC for the country of birth. Each join feeds separate output
        ' attributes.
        sSQL = sSQL + " FROM JugadoresTemporadas TEM"
        sSQL = sSQL + " LEFT OUTER JOIN Jugadores JUG     ON JUG.idJugador = TEM.idJugador"
        sSQL = sSQL + " LEFT OUTER JOIN Equipos   EQU     ON EQU.idEquipo  = JUG.idEquipo"
        sSQL = sSQL + " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = JUG.Pais"
        sSQL = sSQL + " LEFT OUTER JOIN Paises    PAIEQ   ON PAIEQ.Pais = EQU.Pais"
        sSQL = sSQL + " LEFT OUTER JOIN Paises    PAINAC   ON PAINAC.Pais = JUG.PaisNac"

        sSQL = sSQL + " WHERE idCompe = " + Datos_Compe.idCompe.ToString
        sSQL = sSQL + " ORDER BY idEquipo, idJugador"

        dtsCompe = New DataTable
        Try
            myAdp = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            myAdp.Fill(dtsCompe)
            myAdp.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString())
            Exit Sub
        End Try
        myAdp = Nothing

        For i = 0 To dtsCompe.Rows.Count - 1
            CMP_Seccion_Jugadores_Detalle(dtsCompe.Rows(i))
        Next
        dtsCompe = Nothing
    End Sub
    '========================================================================================================================
    Public Sub CMP_Seccion_Jugadores_Motor()
        Dim dtsCompe As DataTable
        Dim i As Integer
        Dim myAdp As Odbc.OdbcDataAdapter
        Dim sSQL As String = ""

        ' Lists every player of the competition's sport whose idDemarcacion equals
        ' Datos_Compe.Division, except those attached to team 9999, whether or not they are
        ' registered in any season. Here CE is the player's own team.
        sSQL = sSQL + " SELECT idJugador"
        sSQL = sSQL + ", IFNULL(JUG.idEquipo,0) as idEquipo"
        sSQL = sSQL + ", IFNULL(EQU.idEquipo,'') as idEquipoJugador"
        sSQL = sSQL + ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sSQL = sSQL + ", IFNULL(EQU.abrEquipo,'') as abrEquipo"
        sSQL = sSQL + ", IFNULL(nbJugador,'') as nbJugador "
        sSQL = sSQL + ", IFNULL(ncJugador,'') as ncJugador"
        sSQL = sSQL + ", IFNULL(abrJugador,'') as abrJugador"
        sSQL = sSQL + ", IFNULL(PAI.Pais,'')  as Pais"
        sSQL = sSQL + ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sSQL = sSQL + ", CASE FechaNac"
        sSQL = sSQL + "    WHEN 9999 THEN ''"
        sSQL = sSQL + "    ELSE IFNULL(FechaNac,'')"
        sSQL = sSQL + "  END as FechaNac"
        sSQL = sSQL + ", IFNULL(idDemarcacion,'3')  as idDemarcacion"
        sSQL = sSQL + ", IFNULL(idDemarcacionDet,'') as idDemarcacionDet"
        sSQL = sSQL + ", IFNULL(Altura,'0') as Altura"
        sSQL = sSQL + ", IFNULL(Peso,'0') as Peso"
        sSQL = sSQL + ", IFNULL(JUG.Dorsal,'0') as Dorsal"
        sSQL = sSQL + ", IFNULL(idConcepto5,'') as idConcepto5"
        sSQL = sSQL + ", IFNULL(idConcepto6,'') as idConcepto6"
        sSQL = sSQL + ", IFNULL(idJugadorElvitra,'-1') as idJugadorElvitra"
        sSQL = sSQL + ", IFNULL(InternacionalNro,'') as InternacionalNro"
        sSQL = sSQL + ", IFNULL(PAIEQ.PaisINT,'')  as PaisCOIEquipo"
        sSQL = sSQL + ", IFNULL(PAINAC.PaisINT,'')  as PaisNacCOI"
        sSQL = sSQL + ", IFNULL(PAINAC.Pais,'')  as PaisNac"

        sSQL = sSQL + " FROM Jugadores JUG"
        sSQL = sSQL + " LEFT OUTER JOIN Equipos   EQU     ON EQU.idEquipo  = JUG.idEquipo"
        sSQL = sSQL + " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = JUG.Pais"
        sSQL = sSQL + " LEFT OUTER JOIN Paises    PAIEQ   ON PAIEQ.Pais = EQU.Pais"
        sSQL = sSQL + " LEFT OUTER JOIN Paises    PAINAC   ON PAINAC.Pais = JUG.PaisNac"

        sSQL = sSQL + " WHERE JUG.idDeporte = " + Datos_Compe.idDeporte.ToString
        sSQL = sSQL + "   AND idDemarcacion = " + Datos_Compe.Division.ToString
        sSQL = sSQL + "   AND JUG.idEquipo <> 9999"

        sSQL = sSQL + " ORDER BY idJugador"

        dtsCompe = New DataTable
        Try
            myAdp = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            myAdp.Fill(dtsCompe)
            myAdp.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString())
            Exit Sub
        End Try
        myAdp = Nothing

        For i = 0 To dtsCompe.Rows.Count - 1
            CMP_Seccion_Jugadores_Detalle(dtsCompe.Rows(i))
        Next
        dtsCompe = Nothing
    End Sub
    '========================================================================================================================
    Public Sub CMP_Seccion_Jugadores_Clasificaciones()
        Dim dtsCompe As DataTable
        Dim i As Integer
        Dim myAdp As Odbc.OdbcDataAdapter
        Dim sSQL As String = ""

        ' Feeds the <JugadoresMun> section. It lists, once each thanks to DISTINCT, every player
        ' with a positive id who has an idClf 1 row in ClasificacionPruebas for the competition.
        ' Unlike the other player queries, FechaNac is not mapped from 9999 to an empty string, so
        ' that value is written as it is.
        sSQL = sSQL + " SELECT DISTINCT CLF.idJugador"
        sSQL = sSQL + ", IFNULL(JUG.idEquipo,0) as idEquipo"
        sSQL = sSQL + ", IFNULL(EQU.idEquipo,'') as idEquipoJugador"
        sSQL = sSQL + ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sSQL = sSQL + ", IFNULL(EQU.abrEquipo,'') as abrEquipo"
        sSQL = sSQL + ", IFNULL(JUG.nbJugador,'') as nbJugador "
        sSQL = sSQL + ", IFNULL(JUG.ncJugador,'') as ncJugador"
        sSQL = sSQL + ", IFNULL(JUG.abrJugador,'') as abrJugador"
        sSQL = sSQL + ", IFNULL(PAI.Pais,'')  as Pais"
        sSQL = sSQL + ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sSQL = sSQL + ", IFNULL(FechaNac,'') as FechaNac"
        sSQL = sSQL + ", IFNULL(idDemarcacion,'3')  as idDemarcacion"
        sSQL = sSQL + ", IFNULL(idDemarcacionDet,'') as idDemarcacionDet"
        sSQL = sSQL + ", IFNULL(Altura,'0') as Altura"
        sSQL = sSQL + ", IFNULL(Peso,'0') as Peso"
        sSQL = sSQL + ", IFNULL(JUG.Dorsal,'0') as Dorsal"
        sSQL = sSQL + ", IFNULL(idConcepto5,'') as idConcepto5"
        sSQL = sSQL + ", IFNULL(idConcepto6,'') as idConcepto6"
        sSQL = sSQL + ", IFNULL(idJugadorElvitra,'-1') as idJugadorElvitra"
        sSQL = sSQL + ", IFNULL(InternacionalNro,'') as InternacionalNro"
        sSQL = sSQL + ", IFNULL(PAIEQ.PaisINT,'')  as PaisCOIEquipo"
        sSQL = sSQL + ", IFNULL(PAINAC.PaisINT,'')  as PaisNacCOI"
        sSQL = sSQL + ", IFNULL(PAINAC.Pais,'')  as PaisNac"

        sSQL = sSQL + " FROM ClasificacionPruebas CLF"
        sSQL = sSQL + " LEFT OUTER JOIN Jugadores JUG     ON JUG.idJugador = CLF.idJugador"
        sSQL = sSQL + " LEFT OUTER JOIN Equipos   EQU     ON EQU.idEquipo  = JUG.idEquipo"
        sSQL = sSQL + " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = JUG.Pais"
        sSQL = sSQL + " LEFT OUTER JOIN Paises    PAIEQ   ON PAIEQ.Pais = EQU.Pais"
        sSQL = sSQL + " LEFT OUTER JOIN Paises    PAINAC   ON PAINAC.Pais = JUG.PaisNac"

        sSQL = sSQL + " WHERE idCompe = " + Datos_Compe.idCompe.ToString
        sSQL = sSQL + "   AND idClf = 1"
        sSQL = sSQL + "   AND CLF.idJugador > 0"

        sSQL = sSQL + " ORDER BY idJugador"

        dtsCompe = New DataTable
        Try
            myAdp = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            myAdp.Fill(dtsCompe)
            myAdp.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString())
            Exit Sub
        End Try
        myAdp = Nothing

        For i = 0 To dtsCompe.Rows.Count - 1
            CMP_Seccion_Jugadores_Detalle(dtsCompe.Rows(i))
        Next
        dtsCompe = Nothing
    End Sub

    '========================================================================================================================
    Public Sub CMP_Seccion_Jugadores_Tenis()
        Dim dtsCompe As DataTable
        Dim i As Integer
        Dim myAdp As Odbc.OdbcDataAdapter
        Dim sSQL As String
        Dim aCampos
        Dim K As Short

        aCampos = {"idLoc", "idLoc2", "idVis", "idVis2"}

        sSQL = ""
        ' Unites four SELECTs, one per calendar column in aCampos, so every player appearing in
        ' any of those columns for the competition is listed once. The team columns, Dorsal and
        ' the position columns are constant empty strings. InternacionalNro, PaisCOIEquipo and
        ' idEquipoJugador are not selected; this works only because the detail routine reads them
        ' in branches this sport group never enters.
        For K = 0 To UBound(aCampos)
            If K > 0 Then sSQL = sSQL & " UNION DISTINCT"

            sSQL = sSQL & " SELECT idJugador"
            sSQL = sSQL + ", '' as idEquipo"
            sSQL = sSQL + ", '' as nbEquipo"
            sSQL = sSQL + ", '' as abrEquipo"
            sSQL = sSQL + ", IFNULL(JUG.nbJugador,'') as nbJugador "
            sSQL = sSQL + ", IFNULL(JUG.ncJugador,'') as ncJugador"
            sSQL = sSQL + ", IFNULL(JUG.abrJugador,'') as abrJugador"
            sSQL = sSQL + ", IFNULL(PAI.Pais,'')  as Pais"
            sSQL = sSQL + ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
            sSQL = sSQL + ", IFNULL(PAINAC.PaisINT,'')  as PaisNacCOI"
            sSQL = sSQL + ", IFNULL(PAINAC.Pais,'')  as PaisNac"
            sSQL = sSQL + ", CASE FechaNac"
            sSQL = sSQL + "    WHEN 9999 THEN ''"
            sSQL = sSQL + "    ELSE IFNULL(FechaNac,'')"
            sSQL = sSQL + "  END as FechaNac"
            sSQL = sSQL + ", '' as idDemarcacion"
            sSQL = sSQL + ", '' as idDemarcacionDet"
            sSQL = sSQL + ", IFNULL(Altura,'0') as Altura"
            sSQL = sSQL + ", IFNULL(Peso,'0') as Peso"
            sSQL = sSQL + ", '' as Dorsal"
            sSQL = sSQL + ", IFNULL(idConcepto5,'') as idConcepto5"
            sSQL = sSQL + ", IFNULL(idConcepto6,'') as idConcepto6"
            sSQL = sSQL + ", IFNULL(idJugadorElvitra,'-1') as idJugadorElvitra"

            sSQL = sSQL + " FROM Calendario CAL"
            sSQL = sSQL + " LEFT OUTER JOIN Jugadores JUG     ON JUG.idJugador = CAL." + aCampos(K)
            sSQL = sSQL + " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = JUG.Pais"
            sSQL = sSQL + " LEFT OUTER JOIN Paises    PAINAC   ON PAINAC.Pais = JUG.PaisNac"

            sSQL = sSQL + " WHERE idCompe = " + Datos_Compe.idCompe.ToString
            sSQL = sSQL + "   AND " + aCampos(K) + " > 0"
        Next

        sSQL = sSQL + " ORDER BY idJugador"

        dtsCompe = New DataTable
        Try
            myAdp = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            myAdp.Fill(dtsCompe)
            myAdp.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString())
            Exit Sub
        End Try
        myAdp = Nothing

        For i = 0 To dtsCompe.Rows.Count - 1
            CMP_Seccion_Jugadores_Detalle(dtsCompe.Rows(i))
        Next
        dtsCompe = Nothing
    End Sub
    '========================================================================================================================
    Public Sub CMP_Seccion_Jugadores_Detalle(ByVal aRow As DataRow)

        ' Shared by all four player queries, so each query must supply every column read
        ' unconditionally here, including idJugadorElvitra, PaisNac and PaisNacCOI. Lookups such
        ' as IdConcepto5 find idConcepto5 because DataRow column names are matched
        ' case-insensitively when no exact match exists.
        sLinea = "<Jg ID=""" + Trim(aRow.Item("idJugador")) + """"
        sLinea = sLinea + " CE=""" + Trim(aRow.Item("idEquipo")) + """"
        sLinea = sLinea + " NB=""" + ANSI_To_UTF8(Trim(aRow.Item("nbJugador"))) + """"
        sLinea = sLinea + " NC=""" + ANSI_To_UTF8(Trim(aRow.Item("ncJugador"))) + """"
        sLinea = sLinea + " PA=""" + ANSI_To_UTF8(Trim(aRow.Item("Pais"))) + """"
        sLinea = sLinea + " PACOI=""" + ANSI_To_UTF8(Trim(aRow.Item("PaisCOI"))) + """"
        sLinea = sLinea + " FCH=""" + Trim(aRow.Item("FechaNac")) + """"
        sLinea = sLinea + " DE=""" + Trim(aRow.Item("idDemarcacion")) + """"
        sLinea = sLinea + " AL=""" + Trim(aRow.Item("Altura")) + """"
        sLinea = sLinea + " PE=""" + Trim(aRow.Item("Peso")) + """"
        sLinea = sLinea + " DO=""" + Trim(aRow.Item("Dorsal")) + """"
        sLinea = sLinea + " DD=""" + Trim(aRow.Item("idDemarcacionDet")) + """"
        sLinea = sLinea + " SK=""" + Trim(aRow.Item("IdConcepto5")) + """"
        sLinea = sLinea + " HA=""" + Trim(aRow.Item("IdConcepto6")) + """"

        ' Team attributes by sport: the first group gets none; 11, 10, 111 and 211 get the team
        ' name as Eq; 9 and 109 get the abbreviation as Eq, plus CL and CodCL when idTipoEquipo is
        ' 2; every other sport gets CL, CodCL, NIN and PAE only when idTipoEquipo is 2.
        Select Case Datos_Compe.idDeporte

            Case 12, 112, 212, 19, 119, 219, 72, 172, 272

            Case 11, 10, 111, 211
                sLinea = sLinea + " Eq=""" + ANSI_To_UTF8(Trim(aRow.Item("nbEquipo"))) + """"
            Case 9, 109
                sLinea = sLinea + " Eq=""" + ANSI_To_UTF8(Trim(aRow.Item("abrEquipo"))) + """"

                ' Nombre del equipo cuando clasificacion y tipo equipo = 2
                Select Case Datos_Compe.idTipoEquipo
                    Case 2
                        sLinea = sLinea + " CL=""" + ANSI_To_UTF8(Trim(aRow.Item("nbEquipo"))) + """"
                        sLinea = sLinea + " CodCL=""" + Trim(aRow.Item("idEquipoJugador")) + """"
                End Select
            Case Else
                Select Case Datos_Compe.idTipoEquipo
                    Case 2
                        sLinea = sLinea + " CL=""" + ANSI_To_UTF8(Trim(aRow.Item("nbEquipo"))) + """"
                        sLinea = sLinea + " CodCL=""" + Trim(aRow.Item("idEquipoJugador")) + """"
                        Select Case Datos_Compe.idDeporte
                            Case 1
                                ' For sport 1, NIN is the sum of NPJ over the player's palmares
                                ' rows instead of the stored InternacionalNro. This runs one extra
                                ' query per player, and a result of -1 means there were no rows or
                                ' one row held -1.
                                sLinea = sLinea + " NIN=""" + Trim(GetSumEstadisticaJugador(aRow.Item("idJugador"), "NPJ")) + """"
                            Case Else
                                sLinea = sLinea + " NIN=""" + Trim(aRow.Item("InternacionalNro")) + """"
                        End Select
                        sLinea = sLinea + " PAE=""" + ANSI_To_UTF8(Trim(aRow.Item("PaisCOIEquipo"))) + """"
                End Select
        End Select

        Select Case Datos_Compe.idDeporte
            Case 12, 112
                ' Sports 12 and 112 also get two ranking positions. Each call can run two queries,
                ' so these two lines can add up to four queries per player.
                sLinea = sLinea + " RAP=""" + Get_Ranking_Tenis(aRow.Item("idJugador"), 1) + """"
                sLinea = sLinea + " RWR=""" + Get_Ranking_Tenis(aRow.Item("idJugador"), 2) + """"
        End Select

        ' A NULL idJugadorElvitra is sent as "-1".
        sLinea = sLinea + " WIDJG=""" + Trim(aRow.Item("idJugadorElvitra")) + """"

        Select Case Datos_Compe.idDeporte
            ' COR, the player's abbreviation, is written for 11, 10 and 111 but not for 211.
            Case 11, 10, 111
                sLinea = sLinea + " COR=""" + Trim(aRow.Item("abrJugador")) + """"
        End Select

        ' Birth-country attributes close every player line, whatever the sport.
        sLinea = sLinea + " PANAC=""" + ANSI_To_UTF8(Trim(aRow.Item("PaisNac"))) + """"
        sLinea = sLinea + " PANACCOI=""" + ANSI_To_UTF8(Trim(aRow.Item("PaisNacCOI"))) + """"

        sLinea = sLinea + "></Jg>"

        streamWriter.WriteLine(vbTab + vbTab + sLinea)
    End Sub
    '========================================================================================================================
    Public Function Get_Ranking_Tenis(ByVal idJug As Integer, ByVal idTipo As Short) As String
        Dim dtsDatos As DataTable
        Dim myAdp As Odbc.OdbcDataAdapter
        Dim sFecha As String = ""
        Dim sRes As String = ""
        Dim sSQL As String
        Dim idComp As Integer

        ' Maps the ranking type and sport to the ranking competition that is read: type 1 gives
        ' 7400 for sport 12 and 7401 for 112, and type 2 gives 7453 and 7454. Any other
        ' combination leaves idComp at 0, and both queries then look up competition 0.
        Select Case idTipo
            Case 1
                Select Case Datos_Compe.idDeporte
                    Case 12
                        idComp = 7400
                    Case 112
                        idComp = 7401
                End Select
            Case 2
                Select Case Datos_Compe.idDeporte
                    Case 12
                        idComp = 7453
                    Case 112
                        idComp = 7454
                End Select
        End Select

        ' First finds the latest ranking date of the season. The LIKE test keeps Fecha values
        ' whose text starts with Datos_Compe.Temporada. MAX over no rows still returns one row
        ' holding NULL, and the IsDBNull test below turns it into an empty sFecha.
        sSQL = "SELECT MAX(Fecha) FROM ClasificacionTenis"
        sSQL = sSQL + " WHERE idCompe = " + Trim(idComp)
        sSQL = sSQL + "   AND Fecha LIKE '" + Trim(Datos_Compe.Temporada) + "%'"

        dtsDatos = New DataTable

        Try
            myAdp = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            myAdp.Fill(dtsDatos)
            myAdp.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString())
            GoTo salir
        End Try
        myAdp = Nothing

        If dtsDatos.Rows.Count > 0 Then
            If Not IsDBNull(dtsDatos.Rows(0).Item(0)) Then
                sFecha = dtsDatos.Rows(0).Item(0)
            End If
        End If

        dtsDatos = Nothing

        ' With no ranking date the result is an empty string. Otherwise the player's Puesto on
        ' that date is returned, and a player with no row on that date gets "+200". A query
        ' failure jumps to salir and returns sRes as it stands, which is still empty.
        If sFecha <> "" Then
            sSQL = "SELECT * FROM ClasificacionTenis"
            sSQL = sSQL + " WHERE idCompe = " + Trim(idComp)
            sSQL = sSQL + "   AND idJugador = " + Trim(idJug)
            sSQL = sSQL + "   AND Fecha = '" + sFecha + "'"

            dtsDatos = New DataTable

            Try
                myAdp = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
                myAdp.Fill(dtsDatos)
                myAdp.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString())
                GoTo salir
            End Try
            myAdp = Nothing

            If dtsDatos.Rows.Count > 0 Then
                sRes = Trim(dtsDatos.Rows(0).Item("Puesto"))
            Else
                sRes = "+200"
            End If

            dtsDatos = Nothing
        End If

salir:
        Get_Ranking_Tenis = sRes
    End Function

    '===================================================================================================================== Equipaciones
    Public Sub CMP_Seccion_Equipaciones()
        Dim dtsEquipaciones As DataTable
        Dim i As Integer
        Dim myAdp As Odbc.OdbcDataAdapter
        Dim sSQL As String

        Select Case Datos_Compe.idDeporte
            Case 12, 112, 212, 19, 119, 219, 72, 172, 272
            Case 11, 10, 111, 211, 9, 109
            Case Else
                ' Lists one row per team, kit and garment for the competition's teams, ordered so
                ' that each team's garments are grouped by kit.
                sSQL = "SELECT TEM.idEquipo"
                sSQL = sSQL + ", IFNULL(EQP.idEquipacion,'') as idEquipacion"
                sSQL = sSQL + ", IFNULL(idPrenda,'')  as idPrenda"
                sSQL = sSQL + ", IFNULL(codColorHtml,'')  as codColorHtml"

                sSQL = sSQL + " FROM EquiposTemporadas TEM"
                sSQL = sSQL + " RIGHT OUTER JOIN Equipos      EQU     ON EQU.idEquipo = TEM.idEquipo"
                sSQL = sSQL + " RIGHT OUTER JOIN Equipaciones EQP     ON EQP.idEquipo = EQU.idEquipo"

                sSQL = sSQL + " WHERE idCompe = " + Datos_Param.iCom.ToString

                sSQL = sSQL + " ORDER BY idEquipo, EQP.idEquipacion, idPrenda"

                dtsEquipaciones = New DataTable
                Try
                    myAdp = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
                    myAdp.Fill(dtsEquipaciones)
                    myAdp.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString())
                    Exit Sub
                End Try
                myAdp = Nothing

                For i = 0 To dtsEquipaciones.Rows.Count - 1
                    CMP_Seccion_Equipaciones_Detalle(dtsEquipaciones.Rows(i))
                Next
                dtsEquipaciones = Nothing
        End Select
    End Sub
    '========================================================================================================================
    Public Sub CMP_Seccion_Equipaciones_Detalle(ByVal aRow As DataRow)

        sLinea = ""
        sLinea = sLinea + "<Eqp CE=""" + Trim(aRow.Item("idEquipo")) + """"
        sLinea = sLinea + " IDEqp=""" + Trim(aRow.Item("idEquipacion")) + """"
        sLinea = sLinea + " CodPrd=""" + Trim(aRow.Item("idPrenda")) + """"
        ' The colour code is uppercased, so a stored "a1b2c3" is written as "A1B2C3". The other
        ' values are only trimmed.
        sLinea = sLinea + " CodColor=""" + UCase(Trim(aRow.Item("codColorHtml"))) + """"

        sLinea = sLinea + "></Eqp>"

        streamWriter.WriteLine(vbTab + vbTab + sLinea)
    End Sub

    '========================================================================================================================
    Public Sub CMP_Seccion_Estadios()
        Dim dtsCue As DataTable
        Dim iEst As Short
        Dim i As Integer
        Dim myAdp As Odbc.OdbcDataAdapter
        Dim sSQL As String

        ' idTipoEstadio 4 writes no stadiums. Otherwise the list starts with the stadiums used in
        ' the competition's calendar. It adds the home stadiums of the competition's teams unless
        ' idTipoEstadio is 3, and the EstadiosTemporadas stadiums unless the sport is in either
        ' listed group. For example, idTipoEstadio 3 with sport 1 unites only the calendar and
        ' EstadiosTemporadas queries.
        Select Case Datos_Compe.idTipoEstadio
            Case 4

            Case Else
                sSQL = ""
                sSQL = sSQL + " SELECT DISTINCT CAL.idEstadio as idEstadio"
                sSQL = sSQL + ", IFNULL(EST.nbEstadio,'') as nbEstadio"
                sSQL = sSQL + ", IFNULL(EST.Pais,'')     as Pais"
                sSQL = sSQL + ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                sSQL = sSQL + ", IFNULL(Localidad,'')    as Localidad"
                sSQL = sSQL + ", IFNULL(Provincia,'')    as Provincia"
                sSQL = sSQL + ", IFNULL(Capacidad,'')    as Capacidad"
                sSQL = sSQL + ", IFNULL(Largo,'')        as Largo"
                sSQL = sSQL + ", IFNULL(Ancho,'')        as Ancho"
                sSQL = sSQL + ", IFNULL(idZonaHoraria,'') as idZonaHoraria"
                sSQL = sSQL + ", IFNULL(Direccion,'')    as Direccion"
                sSQL = sSQL + ", IFNULL(Coordenadas,'')  as Coordenadas"
                sSQL = sSQL + ", IFNULL(Fundacion,'')  as Fundacion"
                sSQL = sSQL + ", IFNULL(FechaUltModif,'')  as FechaUltModif"

                sSQL = sSQL + " FROM Calendario CAL"
                sSQL = sSQL + " LEFT OUTER JOIN Estadios EST     ON EST.idEstadio = CAL.idEstadio"
                sSQL = sSQL + " LEFT OUTER JOIN Paises   PAI     ON PAI.Pais = EST.Pais"
                sSQL = sSQL + " WHERE idCompe = " + Datos_Param.iCom.ToString
                sSQL = sSQL + "   AND CAL.idEstadio > 0"

                Select Case Datos_Compe.idTipoEstadio
                    Case 3

                    Case Else
                        sSQL = sSQL + " UNION DISTINCT"

                        ' Each SELECT in this union must return the same fourteen columns in the
                        ' same order, so a column added to one must be added to all three. UNION
                        ' DISTINCT then lists a stadium once when its rows match.
                        sSQL = sSQL + " SELECT EST.idEstadio as idEstadio"
                        sSQL = sSQL + ", IFNULL(EST.nbEstadio,'') as nbEstadio"
                        sSQL = sSQL + ", IFNULL(EST.Pais,'')     as Pais"
                        sSQL = sSQL + ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                        sSQL = sSQL + ", IFNULL(EST.Localidad,'')    as Localidad"
                        sSQL = sSQL + ", IFNULL(EST.Provincia,'')    as Provincia"
                        sSQL = sSQL + ", IFNULL(Capacidad,'')    as Capacidad"
                        sSQL = sSQL + ", IFNULL(Largo,'')        as Largo"
                        sSQL = sSQL + ", IFNULL(Ancho,'')        as Ancho"
                        sSQL = sSQL + ", IFNULL(idZonaHoraria,'') as idZonaHoraria"
                        sSQL = sSQL + ", IFNULL(Direccion,'')    as Direccion"
                        sSQL = sSQL + ", IFNULL(Coordenadas,'')  as Coordenadas"
                        sSQL = sSQL + ", IFNULL(EST.Fundacion,'')  as Fundacion"
                        sSQL = sSQL + ", IFNULL(FechaUltModif,'')  as FechaUltModif"

                        sSQL = sSQL + " FROM EquiposTemporadas TEM"
                        sSQL = sSQL + " LEFT OUTER JOIN Equipos  EQU     ON EQU.idEquipo = TEM.idEquipo"
                        sSQL = sSQL + " LEFT OUTER JOIN Estadios EST     ON EST.idEstadio = EQU.idEstadio"
                        sSQL = sSQL + " LEFT OUTER JOIN Paises   PAI     ON PAI.Pais = EST.Pais"

                        sSQL = sSQL + " WHERE idCompe = " + Datos_Param.iCom.ToString
                        sSQL = sSQL + "   AND EQU.idEstadio > 0"
                End Select

                Select Case Datos_Compe.idDeporte
                    Case 12, 112, 212, 19, 119, 219, 72, 172, 272
                    Case 11, 10, 111, 211, 9, 109
                    Case Else
                        sSQL = sSQL + " UNION DISTINCT"


                        sSQL = sSQL + " SELECT TEM.idEstadio as idEstadio"
                        sSQL = sSQL + ", IFNULL(nbEstadio,'') as nbEstadio"
                        sSQL = sSQL + ", IFNULL(EST.Pais,'')     as Pais"
                        sSQL = sSQL + ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                        sSQL = sSQL + ", IFNULL(Localidad,'')    as Localidad"
                        sSQL = sSQL + ", IFNULL(Provincia,'')    as Provincia"
                        sSQL = sSQL + ", IFNULL(Capacidad,'')    as Capacidad"
                        sSQL = sSQL + ", IFNULL(Largo,'')        as Largo"
                        sSQL = sSQL + ", IFNULL(Ancho,'')        as Ancho"
                        sSQL = sSQL + ", IFNULL(idZonaHoraria,'') as idZonaHoraria"
                        sSQL = sSQL + ", IFNULL(Direccion,'')    as Direccion"
                        sSQL = sSQL + ", IFNULL(Coordenadas,'')  as Coordenadas"
                        sSQL = sSQL + ", IFNULL(EST.Fundacion,'')  as Fundacion"
                        sSQL = sSQL + ", IFNULL(FechaUltModif,'')  as FechaUltModif"

                        '20150707 Se pasan los estadios de la Cpetición a la sección Estadios y los de los equipos a EquiposTmp
                        sSQL = sSQL + " FROM EstadiosTemporadas TEM"
                        sSQL = sSQL + " LEFT OUTER JOIN Estadios EST     ON EST.idEstadio = TEM.idEstadio"
                        sSQL = sSQL + " LEFT OUTER JOIN Paises   PAI     ON PAI.Pais = EST.Pais"
                        sSQL = sSQL + " WHERE idCompe = " + Datos_Param.iCom.ToString
                        sSQL = sSQL + "   AND TEM.idEstadio > 0"
                End Select

                ' The ORDER BY is added after all optional parts, so it sorts the whole union by
                ' idEstadio.
                sSQL = sSQL + " ORDER BY idEstadio"


                dtsCue = New DataTable
                Try
                    myAdp = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
                    myAdp.Fill(dtsCue)
                    myAdp.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString())
                    Exit Sub
                End Try
                myAdp = Nothing

                iEst = 0
                For i = 0 To dtsCue.Rows.Count - 1
                    iEst = iEst + 1
                    CMP_Seccion_Estadios_Detalle(dtsCue.Rows(i))
                Next
                dtsCue = Nothing
        End Select
    End Sub
    '========================================================================================================================
    Public Sub CMP_Seccion_Estadios_Detalle(ByVal aRow As DataRow)
        Dim sCoor As String

        Dim sGLatitud As String = ""
        Dim sGLongitud As String = ""
        Dim aCoor() As String

        ' Coordinates are stored as text such as "(1.5,2.5)". The parentheses are removed and the
        ' text is split on the comma, giving latitude "1.5" and longitude "2.5". An empty value
        ' gives one empty part, so both attributes are empty; a value without a comma fills only
        ' the latitude.
        sCoor = Replace(aRow.Item("Coordenadas"), "(", "")
        sCoor = Replace(sCoor, ")", "")

        aCoor = Split(sCoor, ",")
        sGLatitud = aCoor(0)
        If aCoor.Length > 1 Then sGLongitud = aCoor(1)

        sLinea = "<Es ID=""" + Trim(aRow.Item("idEstadio")) + """"
        sLinea = sLinea + " NB=""" + ANSI_To_UTF8(Trim(aRow.Item("nbEstadio"))) + """"
        sLinea = sLinea + " PA=""" + Trim(aRow.Item("Pais")) + """"
        sLinea = sLinea + " PACOI=""" + Trim(aRow.Item("PaisCOI")) + """"
        sLinea = sLinea + " LO=""" + ANSI_To_UTF8(Trim(aRow.Item("Localidad"))) + """ "
        sLinea = sLinea + " PR=""" + ANSI_To_UTF8(Trim(aRow.Item("Provincia"))) + """ "
        sLinea = sLinea + " LG=""" + Trim(aRow.Item("Largo")) + """ "
        sLinea = sLinea + " AN=""" + Trim(aRow.Item("Ancho")) + """ "
        sLinea = sLinea + " CP=""" + Trim(aRow.Item("Capacidad")) + """ "
        sLinea = sLinea + " IDTZ=""" + Trim(aRow.Item("idZonaHoraria")) + """ "
        sLinea = sLinea + " CGLA=""" + Trim(sGLatitud) + """ "
        sLinea = sLinea + " CGLO=""" + Trim(sGLongitud) + """ "
        sLinea = sLinea + " ADD=""" + Trim(aRow.Item("Direccion")) + """ "

        ' The construction and last-modified attributes are written only for sports 10 and 11.
        Select Case Datos_Compe.idDeporte
            Case 10, 11
                sLinea = sLinea + " ACONST=""" + Trim(aRow.Item("Fundacion")) + """ "
                sLinea = sLinea + " AMODIF=""" + Trim(aRow.Item("FechaUltModif")) + """ "
        End Select

        sLinea = sLinea + "></Es>"

        streamWriter.WriteLine(vbTab + vbTab + sLinea)
    End Sub

    '=====================================================================================================================
    Public Function GetSumEstadisticaJugador(ByVal idJugador As Integer, ByVal sEst As String) As Integer
        Dim dtsCompe As DataTable
        Dim myAdp As Odbc.OdbcDataAdapter
        Dim sSQL As String
        Dim iRes As Integer = 0
        Dim i As Integer

        ' sEst is both the selected column and the column summed, so it must name a
        ' Palmares_Jugadores column. Rows are limited to protagonist type 6 with this player id,
        ' NPJ above 0, and competitions whose CompeticionesUID row has idTipoEquipo 2.
        sSQL = "SELECT Palmares_Jugadores." & sEst
        sSQL = sSQL + ", Palmares_Jugadores.idEquipo "
        sSQL = sSQL + ", Palmares_Jugadores.idCompeUnico "
        sSQL = sSQL + ", Palmares_Jugadores.Year "
        sSQL = sSQL + " FROM Palmares_Jugadores, CompeticionesUID"
        sSQL = sSQL + " WHERE idTipoProtagonista = 6"
        sSQL = sSQL + "   AND idProtagonista = " + Trim(idJugador)
        sSQL = sSQL + "   AND NPJ > 0"
        sSQL = sSQL + "   AND Palmares_Jugadores.idCompeUnico = CompeticionesUID.idCompeUnico "
        sSQL = sSQL + "   AND idTipoEquipo = " + Trim(2)

        dtsCompe = New DataTable
        Try
            myAdp = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            myAdp.Fill(dtsCompe)
            myAdp.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString())
            GoTo Salir
        End Try
        myAdp = Nothing

        ' No rows gives -1. Otherwise the values are summed, so 3 and 5 give 8, but any row
        ' holding -1 makes the whole result -1. A query failure jumps to Salir and returns 0.
        If dtsCompe.Rows.Count = 0 Then
            iRes = -1
        Else
            For i = 0 To dtsCompe.Rows.Count - 1
                If dtsCompe.Rows(i).Item(sEst) = -1 Then
                    iRes = -1
                    Exit For
                Else
                    iRes = iRes + dtsCompe.Rows(i).Item(sEst)
                End If
            Next
            dtsCompe = Nothing
        End If

Salir:

        GetSumEstadisticaJugador = iRes
    End Function

    '========================================================================================================================
    Public Function CMP_Comprobar_si_Primera_Jornada_Fin() As Boolean
        Dim dtsCompe As DataTable
        Dim myAdp As Odbc.OdbcDataAdapter
        Dim sSQL As String
        Dim bRes As Boolean = False

        ' Returns True when at least one calendar row of round 1 of the competition has idEstado
        ' 7. No rows, or a query error, gives False.
        sSQL = "SELECT * FROM Calendario"
        sSQL = sSQL + " WHERE idCompe = " + Datos_Compe.idCompe.ToString
        sSQL = sSQL + "   AND Jornada = 1"
        sSQL = sSQL + "   AND idEstado = 7"

        dtsCompe = New DataTable
        Try
            myAdp = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            myAdp.Fill(dtsCompe)
            myAdp.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString())
            GoTo salir
        End Try
        myAdp = Nothing

        If dtsCompe.Rows.Count > 0 Then
            bRes = True
        End If
        dtsCompe = Nothing

salir:
        CMP_Comprobar_si_Primera_Jornada_Fin = bRes
    End Function

    '========================================================================================================================
    Public Sub Get_Proxima_Jornada()
        Dim dtsCompe As DataTable
        Dim myAdp As Odbc.OdbcDataAdapter
        Dim sSQL As String
        ' Runs two passes. The first takes the earliest round among rows with idEstado below 7.
        ' Only if that gives no round, or round 0, does the second take the highest round with
        ' idEstado exactly 7. For example, rounds 1–3 at 7 and rounds 4–10 below 7 give round 4;
        ' ten rounds all at 7 give round 10.
        Dim aEstados As Object = {"<7", "=7"}
        Dim aOrden As Object = {"", "DESC"}
        Dim K As Short


        ' The results go into the shared CMJ_ variables. They are cleared first, so a call that
        ' finds nothing, or whose query fails, leaves 0, 0 and an empty name.
        CMJ_Jornada = 0
        CMJ_idEstadio = 0
        CMJ_nbEstadio = ""

        For K = 0 To UBound(aEstados)
            sSQL = "SELECT Jornada "
            sSQL = sSQL + ", IFNULL(CAL.idEstadio,'0') as idEstadio"
            sSQL = sSQL + ", IFNULL(nbEstadio,'') as nbEstadio"

            sSQL = sSQL + " FROM Calendario CAL"
            sSQL = sSQL + " LEFT OUTER JOIN Estadios EST    ON EST.idEstadio = CAL.idEstadio"

            sSQL = sSQL + " WHERE idCompe = " + Trim(Datos_Compe.idCompe)
            sSQL = sSQL + "   AND idEstado " + aEstados(K)

            sSQL = sSQL + " ORDER BY Jornada " + aOrden(K)

            dtsCompe = New DataTable
            Try
                myAdp = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
                myAdp.Fill(dtsCompe)
                myAdp.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString())
                Exit Sub
            End Try
            myAdp = Nothing

            If dtsCompe.Rows.Count > 0 Then
                ' Only the first row of each pass is used, so the stadium id and name come from
                ' the first listed match of the chosen round.
                CMJ_Jornada = dtsCompe.Rows(0).Item("Jornada")
                CMJ_idEstadio = dtsCompe.Rows(0).Item("idEstadio")
                CMJ_nbEstadio = dtsCompe.Rows(0).Item("nbEstadio")
            End If
            dtsCompe = Nothing

            ' The loop exits as soon as a nonzero round is found, so the second pass cannot
            ' overwrite it.
            If CMJ_Jornada <> 0 Then Exit Sub
        Next
    End Sub
End Module
