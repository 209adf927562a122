' Builds the results XML file for one competition round from the Calendario and Carrusel tables,
' then publishes it. It publishes either through SalvarFicheroAEnviar when the online directory
' setting contains REMOTO, or by copying into the online folder. CRR_Generar drives the run: it
' settles which phase, round and date to use by filling Datos_JOR, opens the shared streamWriter,
' writes the DG header and one RE node per fixture, closes the file and validates its nodes. RE
' nodes get GOL/TAR children for sport ids 1 and 101 and RCTOS/RC children for any other sport.
' All helpers share module-level state: the sql string, sLinea, streamWriter, Datos_JOR,
' Datos_Param, Datos_Compe and strDatosEnvio. So each query string must be built just before the
' adapter that runs it, and the DG section must run before publishing because it fills
' strDatosEnvio.
Imports System.Xml
Imports System.IO

Module Mdl_Xml_CRR
    '=======================================================================
    Public Function CRR_Preparar(ByRef sMensaje As String) As Short
        ' Thin entry point that passes the message through by reference and returns CRR_Generar's
        ' code unchanged.
        Return CRR_Generar(sMensaje)
    End Function
    '=======================================================================
    Public Function CRR_Generar(ByRef sMensaje As String) As Short
        '=======================================================================
        Dim s As Short = 0                              'RETORNO
        ' Only sport ids 112 and 12 set the flag, so only those sports load the
        ' player-abbreviation dataset before any XML is written.
        Dim iTempo As Integer = 0
        Select Case Datos_Compe.idDeporte               'SE ANADEW EL 9/5/2018
            Case 112, 12
                iTempo = 1
            Case Else

        End Select
        If iTempo = 1 Then
            Call CargarAbrJugadoresDataset(Datos_Param.iCom, Datos_Compe.Division)     'PARA ABREVIAR CORRECTAMENTE EL NOMBRE DEL JUGADOR.
        End If

        ' When no round was requested, CRR_Sacar_datos_Fase_Jornada_EnJuego copies today's first
        ' fixture's phase and round into Datos_Param, so the lookup below starts from them. Its
        ' return value is overwritten on the next line.
        If Datos_Param.idJor = 0 Then
            s = CRR_Sacar_datos_Fase_Jornada_EnJuego()
        End If
        ' Resolves Datos_JOR (phase, round, date) through a cascade of Calendario lookups; a
        ' negative result means no fixtures matched anything tried.
        s = CRR_Sacar_datos_Jornada()
        If s < 0 Then
            ' -2010 is returned before any file is opened, so an earlier output file of the same
            ' name is left as it was.
            sMensaje = "NO EXISTEN PARTIDOS PARA LA COMPETICION = " & Datos_Param.iCom.ToString & " FEC=" & Datos_Param.sFecCrr & " FAS=" & Datos_Param.idFas.ToString & " JOR=" & Datos_Param.idJor.ToString
            Return -2010
        End If

        ' The output name is built from the resolved Datos_JOR rather than the request, with
        ' five-digit competition and two-digit phase and round. For example, TipoXml CRR,
        ' competition 54, phase 0 and round 19 would give CRR_00054_00_19.Xml.
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_JOR.idFas)
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_JOR.idJor)
        sFichero_XML = sFichero_XML & ".Xml"
        '...Apertura del primer fichero como trabajo
        sFichero_XML_FG = "CR1" & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        sFichero_XML_FG = sFichero_XML_FG & ".Xml"
        '...Apertura de los ficheros
        Dim sSubDirectorio As String = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
        ' The writer is created outside the Try, so a failure opening the file reaches the caller
        ' as an exception rather than -3000. Passing False truncates any earlier file of the same
        ' name, and the output is UTF-8 inside a per-competition subfolder of the store.
        streamWriter = New StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML), False, System.Text.Encoding.UTF8)

        ' Any exception while writing sections, validating or publishing is caught at the end.
        ' There the writer is closed if still open and -3000 is returned.
        Try
            '...Cabecera del Fichero
            streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
            '...Tabulador General
            streamWriter.WriteLine("<CRR>")
            '--------------------------------------------------------------------------------------------
            'DG
            '--------------------------------------------------------------------------------------------
            Call CRR_Seccion_Datos_Generales()
            '--------------------------------------------------------------------------------------------


            '--------------------------------------------------------------------------------------------
            'RES
            '--------------------------------------------------------------------------------------------
            '...OBTENER EL NUMERO DE FECHAS DISTINTAS
            Dim iNroFechas As Short = CRR_Sacar_Numero_Fechas_Distintas()
            '...Seccion del fichero de RESULTADOS (goles)
            Call Get_Sacar_Tipo_de_Fase(Datos_JOR.idFas)  '...Averiguar en que tipo de fase estamos en ese momento
            '...Seccion de los datos del calendario en la zona de RESULTADOS
            streamWriter.WriteLine(vbTab & "<RES>")
            '...Tratamiento de las distintas fechas
            sMensaje = ""
            ' iNroFechas is 0 or 1, so CRR_Seccion_Partidos makes one pass for fixtures on the
            ' resolved date, or a second pass for the same round's fixtures on other dates.
            ' Get_Sacar_Tipo_de_Fase has just set Datos_JOR.idTipoFas, which decides whether
            ' first-leg scores are added.
            s = CRR_Seccion_Partidos(iNroFechas, Datos_JOR.idTipoFas, sMensaje)
            ' RES and CRR are closed even when the match section returned an error, so the partly
            ' written file still ends with its closing tags before the code is returned.
            streamWriter.WriteLine(vbTab & "</RES>")

            '=====================================================================================
            'FIN
            '====================================================================================
            streamWriter.WriteLine("</CRR>")
            '...Cerrar los ficheros
            streamWriter.Flush()
            streamWriter.Close()
            streamWriter = Nothing
            ' The file is closed before this check so no writer stays open on the early return. A
            ' non-zero code from the match section skips validation and publishing.
            If s <> 0 Then
                Return s
            End If
            '--------------------------------------------------------------------------------------------
            sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML, "<CRR>,<DG,<RES>,<RE,<GOL,<TAR,<RCTOS>,<RC")
            ' Comprobar_Nodos_Xml re-reads the finished file against the listed node prefixes; any
            ' non-empty message it returns is kept in sMensaje and turned into -9999.
            If sMensaje <> "" Then
                Return -9999
            End If
            '--------------------------------------------------------------------------------------------
            '...Guardar en base de datos o copiar al directorio ONLINE
            If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
                '...Guardar en base de datos
                s = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML, sMensaje)
                '...Comprobar errores
                If s <> 0 Then
                    ' SalvarFicheroAEnviar works from strDatosEnvio, which
                    ' CRR_Seccion_Datos_Generales filled with TipoXml and with FG and FN both set
                    ' to the round file. REMOTO is matched case-insensitively anywhere in
                    ' Directorio_OnLine.
                    sMensaje = "ERROR al guardar en Envios_Resultados " & Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                    Return s
                End If
                ' The error flag is cleared only after a successful save here, or after a
                ' successful copy in the other branch.
                bErrorGenerando = False
            Else        '...Directorio ONLINE = Copia a la carpeta del directorio ONLINE
                Try
                    ' The copy overwrites any file of the same name in the online folder; a copy
                    ' failure returns -2003 and leaves bErrorGenerando as it was.
                    My.Computer.FileSystem.CopyFile(RutaLocal(Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML), True)
                    bErrorGenerando = False
                    ' On the copy path sMensaje becomes a success text naming the online folder,
                    ' which the caller receives with return value 0 unless the second publication
                    ' below fails.
                    sMensaje = "FICHEROS GENERADOS EN" & vbCr & vbCr & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine
                Catch ex As Exception
                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                    Return -2003
                End Try
            End If

            '----Si es crr en juego
            If Datos_Param.idJor <> 0 Then '2) Si es 0 es que es EN JUEGO = tenemos que sacar 2 carruseles
                ' Second publication of the same file under the fixed CR1 name, made whenever
                ' Datos_Param.idJor is non-zero at this point, including rounds filled in by the
                ' today lookup. Falling out of the Try after this returns the function's default
                ' value 0, which callers treat as success.
                If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
                    '1) Guardamos en BDD el tipo en Etapa
                    strDatosEnvio.SiglasServicio = "CR1"
                    ' strDatosEnvio is rewritten for the CR1 service: the stored service name and
                    ' FG become the fixed CR1 file name, while FN stays the round file. The save
                    ' below therefore records the same content under the fixed name.
                    strDatosEnvio.nbServicio = sFichero_XML_FG
                    strDatosEnvio.SiglasServicioEnHeader = "CR1"
                    strDatosEnvio.idCompe = Datos_Compe.idCompe
                    strDatosEnvio.idCompeUnico = Datos_Compe.idCompeUnico
                    strDatosEnvio.idTemp = Datos_Compe.Temporada
                    strDatosEnvio.idDep = Datos_Compe.idDeporte
                    strDatosEnvio.idLoc = 0
                    strDatosEnvio.idVis = 0
                    '...Fichero de entrada y salida
                    strDatosEnvio.FG = sFichero_XML_FG
                    strDatosEnvio.FN = sFichero_XML
                    '...Guardar en base de datos
                    s = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML, sMensaje)
                    '...Comprobar errores
                    If s <> 0 Then
                        sMensaje = "ERROR al guardar en Envios_Resultados " & Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                        Return s
                    End If
                Else        '...Directorio ONLINE = Copia a la carpeta del directorio ONLINE
                    Try
                        ' Copies the round file into the online folder under the CR1 name,
                        ' replacing the previous copy there.
                        My.Computer.FileSystem.CopyFile(RutaLocal(Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML_FG), True)
                    Catch ex As Exception
                        sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML_FG
                        Return -2003
                    End Try

                End If
            End If
            '...Fin OK
        Catch ex As Exception
            ' The writer is already closed and set to Nothing if the exception came after the file
            ' was finished, hence the check before closing it again.
            If streamWriter IsNot Nothing Then
                streamWriter.Flush()
                streamWriter.Close()
                streamWriter = Nothing
            End If
            sMensaje = "Error CRR_Generar: " & ex.ToString
            ' -3000 covers every unexpected exception after the file was opened; ex.ToString puts
            ' the exception type, message and stack trace into the message.
            Return -3000
        End Try

    End Function
    '=======================================================================
    Public Sub CRR_Seccion_Datos_Generales()
        '=======================================================================
        '-------------------------------------------------------------------------------
        '<DG ID="0054" DES="LIGA PROFESIONAL BANCO POPULAR" JO="20" FA="00" 
        'FE="27-4-2014" DEP="7" TIP="1" 
        'FN="RES_00054_19.Xml" FG="RES_00054_19.Xml" NFAS="1" NJOR="26" NGRU="1" 
        'TEQU="0" DIV="1" TS="2014-04-26T20:59:59" WIDSEASON="59" WIDCOMP="36" IDUNICO="2289" 
        'TEMP="13"></DG>
        '-------------------------------------------------------------------------------
        sLinea = "<DG ID=""" & String.Format("{0:0000}", Datos_Compe.idCompe) & """"
        ' Builds the single DG element in the shared sLinea and writes it one tab deep, then
        ' prepares strDatosEnvio for the first publication. It reads the resolved Datos_JOR and
        ' both file names, so it must run after CRR_Sacar_datos_Jornada and after sFichero_XML and
        ' sFichero_XML_FG are set. Text fields are trimmed and passed through ANSI_To_UTF8 before
        ' being written.
        sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"
        sLinea = sLinea & " JO=""" & String.Format("{0:00}", Datos_JOR.idJor) & """"
        ' Phase 0 gives an empty FA; any positive phase is two digits, so phase 3 gives FA="03".
        If Datos_JOR.idFas > 0 Then
            sLinea = sLinea & " FA=""" & String.Format("{0:00}", Datos_JOR.idFas) & """"
        Else
            sLinea = sLinea & " FA="""""
        End If
        ' Datos_JOR.sFec is held year-month-day and is rewritten day-month-year by
        ' Formatear_Fechas.
        sLinea = sLinea & " FE=""" & Formatear_Fechas(Datos_JOR.sFec, "AMD", "D-M-A") & """"
        sLinea = sLinea & " DEP=""" & Trim(Datos_Compe.idDeporte) & """"
        sLinea = sLinea & " TIP=""" & Trim(Datos_Compe.idTipoCompe) & """"
        sLinea = sLinea & " FN=""" & Trim(sFichero_XML) & """"
        ' FG names the round file itself when no round was requested, and the fixed CR1 file
        ' otherwise. The test reads Datos_Param.idJor as it stands now, which the today lookup may
        ' already have filled.
        If Datos_Param.idJor = 0 Then
            sLinea = sLinea & " FG=""" & Trim(sFichero_XML) & """"
        Else
            sLinea = sLinea & " FG=""" & Trim(sFichero_XML_FG) & """"
        End If
        sLinea = sLinea & Get_Atributos_NFAS_NJOR_NGRU()
        sLinea = sLinea & " TEQU=""" & Trim(Datos_Compe.idTipoEquipo) & """"
        sLinea = sLinea & " DIV=""" & Trim(Datos_Compe.Division) & """"
        Dim dtAhora As Date = My.Computer.Clock.LocalTime
        ' The timestamp is the local clock built by hand as four-digit year, then two-digit month,
        ' day, hour, minute and second with a T separator, on a 24-hour clock and with no time
        ' zone.
        sLinea = sLinea & " TS=""" & String.Format("{0:0000}", dtAhora.Year) & "-" & String.Format("{0:00}", dtAhora.Month) & "-" & String.Format("{0:00}", dtAhora.Day) & "T" & String.Format("{0:00}", dtAhora.Hour) & ":" & String.Format("{0:00}", dtAhora.Minute) & ":" & String.Format("{0:00}", dtAhora.Second) & """"
        sLinea = sLinea & " WIDSEASON=""" & Trim(Datos_Compe.idSeasonElvitra) & """"
        sLinea = sLinea & " WIDCOMP=""" & Trim(Datos_Compe.idCompeElvitra) & """"
        sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
        sLinea = sLinea & " TEMP=""" & Trim(Datos_Compe.Temporada) & """"
        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(Chr(9) & sLinea)
        '------------------------------------------------------------------
        '2.- DATOS DEL FICHERO PARA EL ENVIO
        '-------------------------------------------------------------------
        Call ResetStrArchivoEnviar()
        ' After ResetStrArchivoEnviar clears it, strDatosEnvio describes the main file: service
        ' and header use TipoXml, FG and FN are both the round file, and no home or away team is
        ' set. CRR_Generar's REMOTO branch saves using exactly these values.
        strDatosEnvio.SiglasServicio = Datos_DLL.TipoXml
        strDatosEnvio.nbServicio = sFichero_XML
        strDatosEnvio.SiglasServicioEnHeader = Datos_DLL.TipoXml
        strDatosEnvio.idCompe = Datos_Compe.idCompe
        strDatosEnvio.idCompeUnico = Datos_Compe.idCompeUnico
        strDatosEnvio.idTemp = Datos_Compe.Temporada
        strDatosEnvio.idDep = Datos_Compe.idDeporte
        strDatosEnvio.idLoc = 0
        strDatosEnvio.idVis = 0
        '...Fichero de entrada y salida
        strDatosEnvio.FG = sFichero_XML
        strDatosEnvio.FN = sFichero_XML
        ' ValdeMatchDay is the resolved round number as text.
        strDatosEnvio.ValdeMatchDay = Trim(Datos_JOR.idJor)
        '------------------------------------------------------------------
    End Sub
    '=======================================================================
    Public Function CRR_Seccion_Partidos(ByVal iNroFechas As Short, ByVal iTipoFase As Short, ByRef sMensaje As String) As Short
        '=======================================================================
        Dim bPartidoTerminado As Boolean
        ' Writes one RE element per fixture of the resolved round into the open RES block. It
        ' returns 0, or -2006 after a failed query or a pass with no rows. Each RE carries score,
        ' status, kick-off, venue, referee, country, TV and external-id attributes taken from the
        ' Calendario row and from helper lookups. After it come GOL/TAR children for sport ids 1
        ' and 101, or an RCTOS block for every other sport.
        Dim s As Short = 0
        ' The RE counter is not reset between passes, so IDs keep rising. For example, four
        ' fixtures on the main date and two on another date give IDs 1 to 6.
        Dim iContNodoRE As Short = 0
        sMensaje = ""
        ' iNroFechas is 0 or 1: pass 0 selects fixtures on Datos_JOR.sFec, and pass 1, when
        ' present, those of the same round on any other date.
        For iNroFase As Short = 0 To iNroFechas
            '---------------------------------------------------------------------------------------------
            'Vamos a ir metiendo las jornadas, la primera corresponde a la más cercana a la fecha en juego
            'La segunda corresponde a las demás fechas.
            '---------------------------------------------------------------------------------------------
            sql = "SELECT CAL.* "
            ' The venue name is empty for idEstadio 0 and when no Estadios row matches. A fixture
            ' with no matching Televisiones row gets ',,' so the CTVS trimming below still has two
            ' characters to strip.
            sql = sql & ", CASE CAL.idEstadio "
            sql = sql & "    WHEN 0 THEN ''"
            sql = sql & "    ELSE   IFNULL(EST.nbEstadio,'') "
            sql = sql & "  END as nbEstadio"
            sql = sql & ", IFNULL(idsTelevisiones,',,') AS idsTelevisiones"
            sql = sql & " FROM Calendario CAL"
            sql = sql & " LEFT OUTER JOIN Estadios     EST ON EST.idEstadio = CAL.idEstadio"
            sql = sql & " LEFT OUTER JOIN Televisiones TV  ON TV.idTV = CAL.idTV"
            sql = sql & "                                      AND TV.idClase = " & Trim(1)
            sql = sql & "                                      AND TV.idCategoria = " & Trim(1)
            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            ' League types 1 and 4 filter by round only, and cup types 2, 6 and 11 by phase and
            ' round. Any other type gets neither filter and selects every fixture of the
            ' competition on, or off, the date.
            Select Case Datos_Compe.idTipoCompe
                Case 1, 4
                    sql = sql & " AND Jornada    = " & Trim(Datos_JOR.idJor)
                Case 2, 6, 11
                    sql = sql & " AND CodFase = " & Trim(Datos_JOR.idFas)
                    sql = sql & " AND Jornada = " & Trim(Datos_JOR.idJor)
            End Select
            '...Condicion para la generacion del carrusel (Fecha en juego o restantes)
            If iNroFase = 0 Then        'Fecha en Juego
                ' The ? is bound to Datos_JOR.sFec by Get_Adaptador_Con_Fecha, which reads the sql
                ' string as it is when called, so the query must be complete first.
                sql = sql & " AND Fecha =  ?"
            Else                        'Resto de Fechas
                sql = sql & " AND Fecha <> ?"
            End If
            ' Status 100 is left out here as in the counting query, so both agree on whether a
            ' second pass has fixtures.
            sql = sql & " AND idEstado <> 100"      'Fuera de concurso
            sql = sql & " ORDER BY Fecha, Hora"
            Dim dtTable As New DataTable
            Dim myAdapterCAL As Odbc.OdbcDataAdapter
            Try
                myAdapterCAL = Get_Adaptador_Con_Fecha(Trim(Datos_JOR.sFec))
                myAdapterCAL.Fill(dtTable)
                myAdapterCAL.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                ' A query failure is logged and ends both passes with -2006.
                sMensaje = String.Format("{0:00000}", Datos_Compe.idCompe) & "-CRR-Error. " & ex.Message
                s = -2006
                Exit For
            End Try
            myAdapterCAL = Nothing
            ' A pass with no rows ends the whole section at once, even the main-date pass, with
            ' the SQL text in the message for diagnosis. Any RE nodes from an earlier pass stay in
            ' RES.
            If dtTable.Rows.Count = 0 Then
                sMensaje = String.Format("{0:00000}", Datos_Compe.idCompe) & "-CRR-Error. No existe en calendario " & Trim(sql)
                Return -2006
            Else
                Dim iCont As Integer
                For iCont = 0 To dtTable.Rows.Count - 1
                    ' The counts are declared inside the loop with initial zeros, so each fixture
                    ' starts from 0 before the ByRef count call adds to them.
                    Dim iGoles As Short = 0
                    Dim iTarjetas As Short = 0
                    ' Child counts are fetched only for fixtures that have a non-zero status or
                    ' already show a score. A status-0 fixture at 0-0 keeps zero goals and cards,
                    ' and so gets no GOL/TAR children.
                    bPartidoTerminado = False
                    '...Miramos si está empezado o tiene algún gol
                    If dtTable.Rows(iCont)("idEstado") <> 0 Then                       'Si esta empezado, ...
                        bPartidoTerminado = True
                    Else
                        If Not (dtTable.Rows(iCont)("ResLoc") = 0 And dtTable.Rows(iCont)("ResVis") = 0) Then    '...vemos si tiene algún gol
                            bPartidoTerminado = True
                        End If
                    End If
                    If bPartidoTerminado Then
                        Call CRR_Sacar_Numero_Goles_Tarjetas(dtTable.Rows(iCont)("idCal"), iGoles, iTarjetas)
                    End If
                    iContNodoRE = iContNodoRE + 1
                    Dim sGrupo As String = ""
                    sLinea = "<RE ID = """ & Trim(iContNodoRE) & """"
                    ' A null Grupo becomes an empty GR, and an empty group is also what enables
                    ' the CON2 block for type-2 competitions.
                    If Not IsDBNull(dtTable.Rows(iCont)("Grupo")) Then
                        sGrupo = Trim(dtTable.Rows(iCont)("Grupo"))
                    End If
                    sLinea = sLinea & " GR=""" & Trim(sGrupo) & """"
                    ' Team ids are padded to four digits, so 89 becomes 0089; names are trimmed
                    ' and converted to UTF-8.
                    sLinea = sLinea & " CL=""" & String.Format("{0:0000}", dtTable.Rows(iCont)("idLoc")) & """"
                    sLinea = sLinea & " EL=""" & ANSI_To_UTF8(Trim(dtTable.Rows(iCont)("nbLoc"))) & """"
                    sLinea = sLinea & " CV=""" & String.Format("{0:0000}", dtTable.Rows(iCont)("idVis")) & """"
                    sLinea = sLinea & " EV=""" & ANSI_To_UTF8(Trim(dtTable.Rows(iCont)("nbVis"))) & """"
                    sLinea = sLinea & " GL=""" & Trim(dtTable.Rows(iCont)("ResLoc")) & """"
                    sLinea = sLinea & " GV=""" & Trim(dtTable.Rows(iCont)("ResVis")) & """"
                    sLinea = sLinea & " FP=""" & Formatear_Fechas(dtTable.Rows(iCont)("Fecha"), "AMD", "D-M-A") & """"
                    ' Hora is held as HHMM text, so '2045' becomes HI="20:45". A null Hora is
                    ' written as a single space, not an empty value.
                    If IsDBNull(dtTable.Rows(iCont)("Hora")) Then
                        sLinea = sLinea & " HI="" """
                    Else
                        sLinea = sLinea & " HI=""" & Mid(Trim(dtTable.Rows(iCont)("Hora")), 1, 2) & ":" & Mid(Trim(dtTable.Rows(iCont)("Hora")), 3, 2) & """"
                    End If
                    sLinea = sLinea & " ES=""" & Trim(dtTable.Rows(iCont)("idEstado")) & """"

                    ' Goal and card counts and the penalty columns PL and PV appear only for sport
                    ' ids 1 and 101.
                    Select Case Datos_Compe.idDeporte
                        Case 1, 101        '-------fútbol y  amer
                            sLinea = sLinea & " NG=""" & Trim(iGoles) & """"
                            sLinea = sLinea & " NT=""" & Trim(iTarjetas) & """"
                            sLinea = sLinea & " PL=""" & Trim(dtTable.Rows(iCont)("PenLoc")) & """"
                            sLinea = sLinea & " PV=""" & Trim(dtTable.Rows(iCont)("PenVis")) & """"
                        Case Else
                    End Select

                    sLinea = sLinea & " EST=""" & ANSI_To_UTF8(Trim(dtTable.Rows(iCont)("nbEstadio"))) & """"
                    sLinea = sLinea & " IDPAR=""" & Trim(dtTable.Rows(iCont)("idCal")) & """"

                    ' The listed sport ids get empty CORL/CORV; every other sport fetches each
                    ' team's abbreviation through Get_Datos_Equipos.
                    Select Case Datos_Compe.idDeporte
                        Case 12, 112, 212, 19, 119, 219, 72, 172, 272
                            sLinea = sLinea & " CORL="""""
                            sLinea = sLinea & " CORV="""""
                        Case Else
                            Dim rDato_Loc As tEqu = Get_Datos_Equipos(dtTable.Rows(iCont)("idLoc"))
                            Dim rDato_Vis As tEqu = Get_Datos_Equipos(dtTable.Rows(iCont)("idVis"))
                            sLinea = sLinea & " CORL=""" & ANSI_To_UTF8(rDato_Loc.abrEquipo) & """"
                            sLinea = sLinea & " CORV=""" & ANSI_To_UTF8(rDato_Vis.abrEquipo) & """"

                    End Select

                    ' GSDirecto picks GD, GDN and CP. Value 0 gives 0/0, with a CP only when
                    ' GsFicha is positive; 1 gives 1/0, 2 gives 0/0 and 3 gives 1/1. The last
                    ' three always carry a CP from GetCodigoPartido, and any other value writes
                    ' none of the three attributes.
                    Select Case dtTable.Rows(iCont)("GSDirecto")
                        Case 0
                            sLinea = sLinea & " GD=""0"""
                            sLinea = sLinea & " GDN=""0"""
                            If dtTable.Rows(iCont)("GsFicha") > 0 Then
                                sLinea = sLinea & " CP=""" & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, dtTable.Rows(iCont)) & """"
                            Else
                                sLinea = sLinea & " CP="""""
                            End If
                        Case 1
                            sLinea = sLinea & " GD=""1"""
                            sLinea = sLinea & " GDN=""0"""
                            sLinea = sLinea & " CP=""" & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, dtTable.Rows(iCont)) & """"
                        Case 2
                            sLinea = sLinea & " GD=""0"""
                            sLinea = sLinea & " GDN=""0"""
                            sLinea = sLinea & " CP=""" & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, dtTable.Rows(iCont)) & """"
                        Case 3
                            sLinea = sLinea & " GD=""1"""
                            sLinea = sLinea & " GDN=""1"""
                            sLinea = sLinea & " CP=""" & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, dtTable.Rows(iCont)) & """"
                    End Select

                    ' CON2 and CODG appear only for competition type 2 and only on fixtures
                    ' without a group. Clf 'L' or 'V' names the home or away team and gives its
                    ' id; any other non-null value is copied as text with an empty CODG.
                    Select Case Datos_Compe.idTipoCompe 'Solo en partidos de tipo copa
                        Case 2
                            If Trim(sGrupo) = "" Then
                                sLinea = sLinea & " CON2="""
                                Select Case Trim(dtTable.Rows(iCont)("Clf"))
                                    Case "L" 'Local
                                        sLinea = sLinea & ANSI_To_UTF8(Trim(dtTable.Rows(iCont)("nbLoc")))
                                        sLinea = sLinea & """"
                                        sLinea = sLinea & " CODG="""
                                        sLinea = sLinea & Trim(dtTable.Rows(iCont)("idLoc"))
                                        sLinea = sLinea & """"
                                    Case "V" 'Visitante
                                        sLinea = sLinea & ANSI_To_UTF8(Trim(dtTable.Rows(iCont)("nbVis")))
                                        sLinea = sLinea & """"
                                        sLinea = sLinea & " CODG="""
                                        sLinea = sLinea & Trim(dtTable.Rows(iCont)("idVis"))
                                        sLinea = sLinea & """"

                                    Case Else
                                        If Not IsDBNull(dtTable.Rows(iCont)("Clf")) Then
                                            sLinea = sLinea & ANSI_To_UTF8(Trim(dtTable.Rows(iCont)("Clf")))
                                        End If
                                        sLinea = sLinea & """"
                                        sLinea = sLinea & " CODG="""
                                        sLinea = sLinea & """"
                                End Select

                                '...Ver si hay informacion de ida (finales a dos partidos)
                                Dim iGolesLocIda As Short
                                Dim iGolesVisIda As Short
                                ' First-leg goals IGL/IGV are added only when the round is above 1
                                ' and the phase type passed in is 2. Both start at 0, so a failed
                                ' lookup writes zeros.
                                If Datos_JOR.idJor > 1 And iTipoFase = 2 Then
                                    iGolesLocIda = 0
                                    iGolesVisIda = 0
                                    ' The current home and away ids are passed in their normal
                                    ' order; the helper swaps them itself to find the first leg.
                                    Call Get_Resultado_Partido_Ida(dtTable.Rows(iCont)("idLoc"), dtTable.Rows(iCont)("idVis"), iGolesLocIda, iGolesVisIda)
                                    sLinea = sLinea & " IGL=""" & Trim(iGolesLocIda) & """"
                                    sLinea = sLinea & " IGV=""" & Trim(iGolesVisIda) & """"

                                End If
                            End If
                        Case Else

                    End Select

                    ' GF copies GsFicha as text and falls back to 0 when the column is null.
                    If Not IsDBNull(dtTable.Rows(iCont)("GSFicha")) Then
                        If Err.Number <> 0 Then
                            sLinea = sLinea & " GF=""0"""
                        Else
                            sLinea = sLinea & " GF=""" & Trim(dtTable.Rows(iCont)("GsFicha")) & """"
                        End If
                    Else
                        sLinea = sLinea & " GF=""0"""
                    End If

                    '...Miramos si esta terminado para escribir la hora de fin
                    If dtTable.Rows(iCont)("idEstado") = 7 Then
                        ' Only status 7 fixtures get an HF, taken from their end-of-match event;
                        ' an empty string comes back if none is recorded.
                        sLinea = sLinea & " HF=""" & CRR_Sacar_Hora_Fin_Partido(dtTable.Rows(iCont)("idCal")) & """"
                    Else
                        sLinea = sLinea & " HF="""""
                    End If
                    ' Country and its COI code are written as a pair, both empty when the country
                    ' column is null. Get_Pais_COI receives the trimmed country text.
                    If Not IsDBNull(dtTable.Rows(iCont)("PaisLoc")) Then
                        sLinea = sLinea & " PAISL=""" & ANSI_To_UTF8(Trim(dtTable.Rows(iCont)("PaisLoc"))) & """"
                        sLinea = sLinea & " PACOIL=""" & ANSI_To_UTF8(Get_Pais_COI(Trim(dtTable.Rows(iCont)("PaisLoc")))) & """"
                    Else
                        sLinea = sLinea & " PAISL="""""
                        sLinea = sLinea & " PACOIL="""""
                    End If

                    If Not IsDBNull(dtTable.Rows(iCont)("PaisVis")) Then
                        sLinea = sLinea & " PAISV=""" & ANSI_To_UTF8(Trim(dtTable.Rows(iCont)("PaisVis"))) & """"
                        sLinea = sLinea & " PACOIV=""" & ANSI_To_UTF8(Get_Pais_COI(Trim(dtTable.Rows(iCont)("PaisVis")))) & """"
                    Else
                        sLinea = sLinea & " PAISV="""""
                        sLinea = sLinea & " PACOIV="""""
                    End If

                    ' NES is the raw stadium id, written alongside the EST name resolved by the
                    ' query's CASE.
                    If Not IsDBNull(dtTable.Rows(iCont)("idEstadio")) Then
                        sLinea = sLinea & " NES=""" & Trim(dtTable.Rows(iCont)("idEstadio")) & """"
                    Else
                        sLinea = sLinea & " NES="""""
                    End If

                    Select Case Datos_Compe.idDeporte
                        Case 1, 101        '-------fútbol y  amer
                            ' Get_Arbitros_Partido fills the shared Datos_Arbitros array, and only
                            ' its first entry is written as ARB and NAR.
                            Call Get_Arbitros_Partido(dtTable.Rows(iCont)("idCal"))
                            sLinea = sLinea & " ARB=""" & ANSI_To_UTF8(Datos_Arbitros(0).nbArbitro) & """"
                            sLinea = sLinea & " NAR=""" & Trim(Datos_Arbitros(0).idArbitro) & """"
                    End Select

                    Select Case Datos_Compe.idDeporte
                        Case 1, 101        '-------fútbol y  amer
                            ' For sport ids 1 and 101 the minute is computed from Carrusel events
                            ' once the status is non-zero, with the status passed so 2 and 7 can
                            ' be shown as added time. Other sports copy the stored Minuto column.
                            If dtTable.Rows(iCont)("idEstado") <> 0 Then
                                sLinea = sLinea & " MIN=""" & Trim(CRR_Sacar_Minuto_Partido(dtTable.Rows(iCont)("idCal"), dtTable.Rows(iCont)("idEstado"))) & """"
                            Else
                                sLinea = sLinea & " MIN="""""
                            End If
                        Case Else
                            If Not IsDBNull(dtTable.Rows(iCont)("Minuto")) Then
                                sLinea = sLinea & " MIN=""" & Trim(dtTable.Rows(iCont)("Minuto")) & """"
                            Else
                                sLinea = sLinea & " MIN="""""
                            End If
                    End Select

                    ' The UTC kick-off and its offset are copied as text when present, and written
                    ' as empty attributes otherwise.
                    If Not IsDBNull(dtTable.Rows(iCont)("FechaUTC")) Then
                        sLinea = sLinea & " TUTC=""" & ANSI_To_UTF8(Trim(dtTable.Rows(iCont)("FechaUTC"))) & """"
                    Else
                        sLinea = sLinea & " TUTC="""""
                    End If
                    If Not IsDBNull(dtTable.Rows(iCont)("DesUTC")) Then
                        sLinea = sLinea & " DTL=""" & ANSI_To_UTF8(Trim(dtTable.Rows(iCont)("DesUTC"))) & """"
                    Else
                        sLinea = sLinea & " DTL="""""
                    End If
                    ' A null idCalElvitra is written as -1 rather than left empty.
                    If Not IsDBNull(dtTable.Rows(iCont)("idCalElvitra")) Then
                        sLinea = sLinea & " WIDPAR=""" & ANSI_To_UTF8(Trim(dtTable.Rows(iCont)("idCalElvitra"))) & """"
                    Else
                        sLinea = sLinea & " WIDPAR=""-1"""
                    End If
                    'CTVS="1, 2, 3" Códigos de los canales de TV que emiten el partido
                    '...Quitar las comas de detrás y delante
                    sLinea = sLinea & " CTVS=""" & Mid(Trim(dtTable.Rows(iCont)("idsTelevisiones")), 2, Len(dtTable.Rows(iCont)("idsTelevisiones")) - 2) & """"

                    ' The CTVS value just appended drops the first and last character of
                    ' idsTelevisiones, so ',3,7,' becomes '3,7' and the ',,' default becomes
                    ' empty.
                    sLinea = sLinea & ">"
                    ' The RE start tag is written two tabs deep and left open so the child nodes
                    ' land inside it before the closing tag below.
                    streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)

                    'Meter los goles
                    Select Case Datos_Compe.idDeporte
                        ' Goals and cards are queried separately, each only when the earlier count
                        ' found some. Other sports always get an RCTOS block, which may be empty.
                        Case 1, 101        '-------fútbol y  amer
                            If iGoles <> 0 Then
                                Call CRR_Seccion_Goles_Tarjetas("G", dtTable.Rows(iCont)("idCal"), dtTable.Rows(iCont)("idLoc"), dtTable.Rows(iCont)("idVis"))
                            End If
                            If iTarjetas <> 0 Then
                                Call CRR_Seccion_Goles_Tarjetas("T", dtTable.Rows(iCont)("idCal"), dtTable.Rows(iCont)("idLoc"), dtTable.Rows(iCont)("idVis"))
                            End If
                        Case Else
                            ' The whole Calendario row is passed because the period scores live in
                            ' its ResL and ResV columns.
                            Call CRR_Seccion_Partes_Cuartos(dtTable.Rows(iCont))
                    End Select
                    streamWriter.WriteLine(Chr(9) & Chr(9) & "</RE>")
                Next
            End If
        Next
        Return s
    End Function
    '======================================================================
    Public Sub CRR_Seccion_Goles_Tarjetas(ByVal sTipo As String, ByVal idCal As Integer, ByVal idLoc As Integer, ByVal idVis As Integer)
        '=========================================================================================
        'sTipo puede ser goles (G); tarjetas(T)
        '<GOL ID="01" ML="1" MV="0"  PA="1" MI="0" JU="JUGADOR"  CE="0089" CJ="00088"  DJ="6"/>
        '<TAR ID="01" ML="1" MV="0"  PA="1" MI="10" JU="JUGADOR"  CE="0089" CJ="00088"  DJ="5"/>
        '=========================================================================================
        sql = "SELECT * FROM Carrusel CRR"                                      'Los sucesos
        ' Writes GOL (sTipo G) or TAR (sTipo T) children for one fixture from its Carrusel events
        ' with action below 5 and status 0, in half and minute order. Each element carries the
        ' running score at that moment, so even the card call walks every goal event. A failed
        ' query is logged and nothing is written, leaving the RE without these children.
        sql = sql & " WHERE idCompe = " & Trim(Datos_Param.iCom)                'De la competición
        sql = sql & "   AND idCal   = " & Trim(idCal)                           'de ese calendario
        sql = sql & " AND idEstado = 0"                                         'Partidos no borrados
        sql = sql & " AND idAccion < " & Trim(5)                                'goles, tarjetas y penaltis
        sql = sql & " ORDER BY Parte, Minuto"                                   'Del primero al último
        Dim dtTable As New DataTable
        Dim myAdapterCRR As Odbc.OdbcDataAdapter
        Try
            ' The events are filtered by Datos_Param.iCom, while the fixture queries use
            ' Datos_Compe.idCompe; the query has no parameter, so a plain adapter on odbcMysql is
            ' enough.
            myAdapterCRR = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            myAdapterCRR.Fill(dtTable)
            myAdapterCRR.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        myAdapterCRR = Nothing
        ' This local sLinea hides the module-level one inside this method.
        Dim sLinea As String
        ' iNroGol counts home-team scoring events and iNroJornada away-team ones; iNroTar numbers
        ' the elements actually written, starting at 1 on each call.
        Dim iNroGol As Short = 0
        Dim iNroTar As Short = 0
        Dim iNroJornada As Short = 0
        For iCont As Integer = 0 To dtTable.Rows.Count - 1
            sLinea = ""
            ' Every action 1, 3 or 4 moves the running score before its element is written, so a
            ' goal's ML/MV already include that goal. For example, a home goal then an away goal
            ' give 1/0 then 1/1. An event whose team is neither idLoc nor idVis moves neither
            ' count.
            Select Case dtTable.Rows(iCont)("idAccion")
                Case 1, 4, 3            'Gol, penalti fallado, penalti marcado
                    '...Decidir si es como visitante o no
                    Select Case dtTable.Rows(iCont)("idEquipo")
                        Case idLoc
                            iNroGol = iNroGol + 1
                        Case idVis
                            iNroJornada = iNroJornada + 1
                    End Select
            End Select
            Dim bEscribirElemento As Boolean = False
            ' Goal elements take actions 1, 3 and 4 and card elements take action 2; every other
            ' event only updates the running score.
            Select Case sTipo
                Case "G"
                    Select Case dtTable.Rows(iCont)("idAccion")
                        Case 1, 4, 3
                            bEscribirElemento = True
                    End Select
                Case "T"
                    Select Case dtTable.Rows(iCont)("idAccion")
                        Case 2          'Tarjeta
                            bEscribirElemento = True
                    End Select

            End Select
            If bEscribirElemento Then
                iNroTar = iNroTar + 1
                Select Case sTipo
                    Case "G"
                        sLinea = "<GOL ID=""" & Trim(iNroTar) & """"
                    Case "T"
                        sLinea = "<TAR ID=""" & Trim(iNroTar) & """"
                End Select
                sLinea = sLinea & " ML=""" & Trim(iNroGol) & """"
                sLinea = sLinea & " MV=""" & Trim(iNroJornada) & """"
                sLinea = sLinea & " PA=""" & Trim(dtTable.Rows(iCont)("Parte")) & """"
                Dim iMinuto As Short      'El minuto del suceso

                ' Converts a half-relative minute to a match minute with caps. Half 1 caps at 45;
                ' half 2 adds 45 and gives 90 when above 45; half 3 adds 90 and gives 105 when
                ' above 15; later halves add 105. So half 2 minute 12 gives 57, half 2 minute 47
                ' gives 90, and half 3 minute 5 gives 95.
                Select Case dtTable.Rows(iCont)("Parte")
                    Case 1
                        If dtTable.Rows(iCont)("Minuto") > 45 Then
                            iMinuto = 45
                        Else
                            iMinuto = dtTable.Rows(iCont)("Minuto")
                        End If
                    Case 2
                        If dtTable.Rows(iCont)("Minuto") > 45 Then
                            iMinuto = 90
                        Else
                            iMinuto = dtTable.Rows(iCont)("Minuto") + 45
                        End If
                    Case 3
                        If dtTable.Rows(iCont)("Minuto") > 15 Then
                            iMinuto = 105
                        Else
                            iMinuto = dtTable.Rows(iCont)("Minuto") + 90
                        End If
                    Case Else
                        iMinuto = dtTable.Rows(iCont)("Minuto") + 105
                End Select
                sLinea = sLinea & " MI=""" & Trim(iMinuto) & """"
                sLinea = sLinea & " JU=""" & ANSI_To_UTF8(Trim(dtTable.Rows(iCont)("nbJugador"))) & """"

                '...Goles (0= Normal, 1= Penalti fallado, 2= Penalti bueno)
                Select Case dtTable.Rows(iCont)("idAccion")
                    Case 3
                        sLinea = sLinea & " TI=""2"""
                    Case 4
                        sLinea = sLinea & " TI=""1"""
                    Case Else
                        sLinea = sLinea & " TI=""0"""
                End Select
                ' The team id is padded to four digits and the player id to five.
                sLinea = sLinea & " CE=""" & String.Format("{0:0000}", dtTable.Rows(iCont)("idEquipo")) & """"
                sLinea = sLinea & " CJ=""" & String.Format("{0:00000}", dtTable.Rows(iCont)("idJugador")) & """"
                ' A null or zero Dorsal gives an empty DJ rather than a number.
                If IsDBNull(dtTable.Rows(iCont)("Dorsal")) Then
                    sLinea = sLinea & " DJ="""""
                Else
                    If dtTable.Rows(iCont)("Dorsal") = 0 Then
                        sLinea = sLinea & " DJ="""""
                    Else
                        sLinea = sLinea & " DJ=""" & Trim(dtTable.Rows(iCont)("Dorsal")) & """"
                    End If
                End If
                ' Elements are written with an explicit closing tag rather than self-closed, three
                ' tabs deep inside the RE.
                sLinea = sLinea & ">"

                Select Case sTipo
                    Case "G"
                        sLinea = sLinea & "</GOL>"
                    Case "T"
                        sLinea = sLinea & "</TAR>"
                End Select
                streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & sLinea)
            End If
        Next
        dtTable = Nothing
    End Sub
    '======================================================================
    Public Sub CRR_Seccion_Partes_Cuartos(ByVal aRow As DataRow)
        '=========================================================================================
        'Resultados por partes o cuartos
        '=========================================================================================
        sLinea = "<RCTOS>"
        ' Writes an RCTOS block for one fixture from its per-period columns ResL1 to ResL9 and
        ' ResV1 to ResV9. The opening and closing tags are written even when no period qualifies.
        streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & sLinea)
        ' Walks periods 1 to 9 and stops at the first null home column; blank home values and 0-0
        ' periods are skipped but do not stop the walk. For example, 20/18 in period 1, 0/0 in
        ' period 2 and a null ResL3 give a single RC with ID 1.
        For iCont As Integer = 1 To 9
            If Not IsDBNull(aRow("ResL" & Trim(iCont))) Then
                If Trim(aRow("ResL" & Trim(iCont))) = "" Then
                    'Sin resultado en esa parte
                ElseIf aRow("ResL" & Trim(iCont)) = 0 And aRow("ResV" & Trim(iCont)) = 0 Then
                    'Sin puntos en esa parte
                Else
                    sLinea = "<RC ID=""" & Trim(iCont) & """"
                    sLinea = sLinea & " MLC=""" & Trim(aRow("ResL" & Trim(iCont))) & """"
                    sLinea = sLinea & " MLV=""" & Trim(aRow("ResV" & Trim(iCont))) & """"
                    sLinea = sLinea & "></RC>"
                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea)
                End If

            Else
                Exit For
            End If
        Next
        sLinea = "</RCTOS>"
        streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & sLinea)

    End Sub
    '=======================================================================
    Public Sub Get_Resultado_Partido_Ida(ByVal idLoc As Integer, ByVal idVis As Integer, ByRef iGolesLoc As Short, ByRef iGolesVis As Short)
        '=======================================================================
        sql = "SELECT ResLoc, ResVis FROM Calendario "
        ' Looks up the first leg of the current tie: round 1 of the same phase with home and away
        ' swapped. It returns that result from the current home team's view, since the first leg's
        ' away score belongs to today's home team. So with A at home to B and a first leg of B 2,
        ' A 1, it gives iGolesLoc 1 and iGolesVis 2. No row gives 0-0, and a failed query leaves
        ' the arguments as passed.
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND CodFase = " & Trim(Datos_JOR.idFas)
        sql = sql & "   AND Jornada = 1 "
        sql = sql & "   AND idLoc   = " & Trim(idVis)
        sql = sql & "   AND idVis   = " & Trim(idLoc)

        Dim dtTable As New DataTable
        Dim myAdapter As Odbc.OdbcDataAdapter
        Try
            myAdapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            myAdapter.Fill(dtTable)
            myAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        myAdapter = Nothing
        If dtTable.Rows.Count > 0 Then
            iGolesLoc = dtTable.Rows(0)("ResVis")
            iGolesVis = dtTable.Rows(0)("ResLoc")
        Else
            iGolesVis = 0
            iGolesLoc = 0
        End If
        dtTable = Nothing
    End Sub
    '=======================================================================
    Public Sub CRR_Sacar_Numero_Goles_Tarjetas(ByVal idCal As Integer, ByRef iNroGol As Short, ByRef iNroTar As Short)
        '=======================================================================
        sql = "SELECT * FROM Carrusel "             'Goles y tarjetas
        ' Counts a fixture's live events: action 2 as cards and actions 1, 3 and 4 as goals. Both
        ' totals are added onto the ByRef values, so callers must pass zeros. A failed query is
        ' logged and leaves both counts as passed, which then suppresses the GOL/TAR children.
        sql = sql & " WHERE idCompe = " & Trim(Datos_Param.iCom) 'De la competición
        sql = sql & "   AND idCal   = " & Trim(idCal)            'de ese calendario
        sql = sql & "   AND idAccion IN(" & Trim(1) & "," & Trim(3) & "," & Trim(4) & "," & Trim(2) & ")"            'goles, penaltis y tarjetas
        sql = sql & "   AND idEstado = 0"

        Dim dtTable As New DataTable
        Dim myAdapter As Odbc.OdbcDataAdapter
        Try
            myAdapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            myAdapter.Fill(dtTable)
            myAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        myAdapter = Nothing
        For i As Integer = 0 To dtTable.Rows.Count - 1
            Select Case dtTable.Rows(i)("idAccion")
                Case 2      'Tarjeta
                    iNroTar = iNroTar + 1
                Case Else   'Todos los demás son goles
                    iNroGol = iNroGol + 1
            End Select
        Next

        dtTable = Nothing

    End Sub
    '=======================================================================
    Public Function CRR_Sacar_Hora_Fin_Partido(ByVal idCal As Integer) As String
        '=======================================================================
        Dim sHora As String = ""
        ' Returns the real time of the fixture's action 1007 event, turning its HHMM text into
        ' HH:MM, so '2152' gives '21:52'. If several rows match, the first returned is used; no
        ' row or a failed query gives an empty string.
        sql = "SELECT HoraReal FROM Carrusel "
        sql = sql & " WHERE idCompe = " & Trim(Datos_Param.iCom)           'De la competición
        sql = sql & "   AND idCal   = " & Trim(idCal)                        'de ese calendario
        sql = sql & "   AND idAccion = " & Trim(1007)                        'Final del partido
        Dim dtTable As New DataTable
        Dim myAdapter As Odbc.OdbcDataAdapter
        Try
            myAdapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            myAdapter.Fill(dtTable)
            myAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            GoTo Get_Hora_Fin_Partido_Salir
        End Try
        myAdapter = Nothing
        If dtTable.Rows.Count > 0 Then
            sHora = Mid(Trim(dtTable.Rows(0)("HoraReal")), 1, 2) & ":" & Mid(Trim(dtTable.Rows(0)("HoraReal")), 3, 2)
        Else
            sHora = ""
        End If
        dtTable = Nothing
Get_Hora_Fin_Partido_Salir:

        Return sHora
    End Function

    '=======================================================================
    Public Function CRR_Sacar_Minuto_Partido(ByVal idCal As Integer, ByVal iEstadoCal As Short) As String
        '=======================================================================
        Dim sMinuto As String = ""
        ' Computes the displayed match minute from two queries. The latest scoring-type event
        ' (action below 500) sets a floor, and the period-time events (above 1000) give minutes
        ' elapsed since the last kick-off. The result never falls below the floor, and statuses 2
        ' and 7 clamp it into added-time forms. A failed query returns an empty string.
        Dim iMiniPrimero As Short           'El minuto del último evento en el marcador
        sql = "SELECT * FROM Carrusel "
        sql = sql & " WHERE idCompe = " & Trim(Datos_Param.iCom)           'De la competición
        sql = sql & "   AND idCal   = " & Trim(idCal)                        'de ese calendario
        sql = sql & "   AND idEstado = 0"
        sql = sql & "   AND idAccion < 500"
        ' Latest event first, by highest half and then highest minute; only row 0 is used, through
        ' the same half-to-match-minute conversion as the GOL/TAR elements.
        sql = sql & " ORDER BY Parte DESC, Minuto DESC "                    'El último suceso
        Dim dtTable As New DataTable
        Dim myAdapter As Odbc.OdbcDataAdapter
        Try
            myAdapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            myAdapter.Fill(dtTable)
            myAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            GoTo Get_Minuto_Partido_Salir
        End Try
        myAdapter = Nothing
        If dtTable.Rows.Count = 0 Then
            iMiniPrimero = 0
        Else
            Select Case dtTable.Rows(0)("Parte")
                Case 1
                    If dtTable.Rows(0)("Minuto") > 45 Then
                        iMiniPrimero = 45
                    Else
                        iMiniPrimero = dtTable.Rows(0)("Minuto")
                    End If
                Case 2
                    If dtTable.Rows(0)("Minuto") > 45 Then
                        iMiniPrimero = 90
                    Else
                        iMiniPrimero = dtTable.Rows(0)("Minuto") + 45
                    End If
                Case 3
                    If dtTable.Rows(0)("Minuto") > 15 Then
                        iMiniPrimero = 105
                    Else
                        iMiniPrimero = dtTable.Rows(0)("Minuto") + 90
                    End If
                Case Else
                    iMiniPrimero = dtTable.Rows(0)("Minuto") + 105

            End Select

        End If
        dtTable = Nothing

        sql = "SELECT * FROM Carrusel "
        sql = sql & " WHERE idCompe = " & Trim(Datos_Param.iCom)           'De la competición
        sql = sql & "   AND idCal   = " & Trim(idCal)                        'de ese calendario
        sql = sql & "   AND idEstado = 0"
        sql = sql & "   AND idAccion > 1000 "      'Solo sucesos de tiempo
        ' Sorting by idAccion processes 1001, 1002, 1003 and 1007 in that order, so later events
        ' override earlier ones. 1001 and 1003 set the start time and take now as the current
        ' time, while 1002 and 1007 replace the current time with their recorded time.
        sql = sql & " ORDER BY idAccion "          'Ordenado por el campo idAccion
        '1001- INICIO DEL PARTIDO
        '1002- FIN DEL PRIMER TIEMPO
        '1003- INICIO DEL SEGUNDO TIEMPO
        '1007- FINAL DEL PARTIDO
        dtTable = New DataTable
        Try
            myAdapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            myAdapter.Fill(dtTable)
            myAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            GoTo Get_Minuto_Partido_Salir
        End Try
        myAdapter = Nothing
        'Recorrer los distintos estados hasta encontrar el último

        Dim iHoraReal As String       'La hora real del suceso encontrado
        Dim iHora As Short           'La hora de inicio
        Dim iMinu As Short           'Los minutos de inicio
        Dim iHoraAct As Short           'La hora actual
        Dim iMinuAct As Short           'Los minutos actuales
        Dim iIncremento As Short        'El minuto de partido
        ' For example, kick-off at '2000' with now 20:30 gives 30, and a 1002 at '2047' fixes it
        ' at 47. A 1003 at '2105' with now 21:20 then gives 46 + 15 = 61, and a 1007 at '2152'
        ' gives 46 + 47 = 93.
        For iCont As Integer = 0 To dtTable.Rows.Count - 1
            Select Case dtTable.Rows(iCont)("idAccion")
                Case 1001  'Se empieza el PARTIDO
                    ' HoraReal is HHMM text: characters 1-2 are the hour and 3-4 the minute,
                    ' turned into Short by implicit conversion.
                    iHora = Mid(dtTable.Rows(iCont)("HoraReal"), 1, 2)
                    iMinu = Mid(dtTable.Rows(iCont)("HoraReal"), 3, 2)
                    iHoraAct = Hour(TimeOfDay)
                    iMinuAct = Minute(TimeOfDay)
                    iHoraReal = dtTable.Rows(iCont)("HoraReal")
                    iIncremento = 0
                Case 1003  'Se empieza el SEGUNDO TIEMPO
                    iHora = Mid(dtTable.Rows(iCont)("HoraReal"), 1, 2)
                    iMinu = Mid(dtTable.Rows(iCont)("HoraReal"), 3, 2)
                    iHoraAct = Hour(TimeOfDay)
                    iMinuAct = Minute(TimeOfDay)
                    ' The second-half count starts from 46, so fifteen minutes after the restart
                    ' reads 61.
                    iIncremento = 46
                Case 1002  'Se acaba el primer tiempo
                    iHoraAct = Mid(dtTable.Rows(iCont)("HoraReal"), 1, 2)
                    iMinuAct = Mid(dtTable.Rows(iCont)("HoraReal"), 3, 2)
                    iHoraReal = dtTable.Rows(iCont)("HoraReal")
                Case 1007  'Se acaba el partido
                    iHoraAct = Mid(dtTable.Rows(iCont)("HoraReal"), 1, 2)
                    iMinuAct = Mid(dtTable.Rows(iCont)("HoraReal"), 3, 2)
                    iHoraReal = dtTable.Rows(iCont)("HoraReal")
            End Select
        Next
        dtTable = Nothing
        '...Obtener los minutos transcurridos
        Dim iMiniSegundos As Short = ((iHoraAct * 60) + iMinuAct) - ((iHora * 60) + iMinu)
        iIncremento = iIncremento + iMiniSegundos

        '...Comprobar que es mayor que el iMiniPrimero sino se le cambia
        If iMiniPrimero > iIncremento Then
            iIncremento = iMiniPrimero + 1     'Seguimos incrementando
        End If
        ' sMinuto is set here for every status; only statuses 2 and 7 reformat it below.
        sMinuto = Trim(iIncremento)
        '...Obtener los datos del estado del calendario para decir lo que se muestra
        Select Case iEstadoCal
            ' Status 2 holds the minute between 45 and 48 and shows anything above 45 as added
            ' time, so 47 becomes '45+2'. Status 7 does the same between 90 and 96, so 93 becomes
            ' '90+3'. The floor is applied again after clamping, so a late event can push the
            ' value past the cap.
            Case 2
                If iIncremento < 45 Then iIncremento = 45
                If iIncremento > 48 Then iIncremento = 48
                If iMiniPrimero > iIncremento Then
                    iIncremento = iMiniPrimero + 1
                End If
                sMinuto = Trim(iIncremento)
                If iIncremento > 45 Then
                    sMinuto = "45+" & Trim(iIncremento - 45)
                End If
            Case 7
                If iIncremento < 90 Then iIncremento = 90
                If iIncremento > 96 Then iIncremento = 96
                If iMiniPrimero > iIncremento Then
                    iIncremento = iMiniPrimero + 1
                End If
                sMinuto = Trim(iIncremento)
                If iIncremento > 90 Then
                    sMinuto = "90+" & Trim(iIncremento - 90)
                End If
        End Select
Get_Minuto_Partido_Salir:
        Return sMinuto
    End Function
    '=======================================================================
    Public Function CRR_Sacar_Numero_Fechas_Distintas() As Short
        '=======================================================================
        'Devuelve 1 si hay partidos de la jornada en otras fechas
        Dim s As Short = 0
        ' Returns 1 when at least one fixture of the resolved round, other than status 100, lies
        ' on a date other than Datos_JOR.sFec, and 0 otherwise. It uses the same type-based
        ' filters as the pass query in CRR_Seccion_Partidos. A failed query gives 0, which limits
        ' that method to the main-date pass.
        sql = "SELECT Count(*) FROM Calendario "
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)           'De la competición
        '----------------------------------------------------------------------------------------------
        Select Case Datos_Compe.idTipoCompe                                     'Ver si tenemos fases o no
            Case 1, 4
                sql = sql & " AND Jornada    = " & Trim(Datos_JOR.idJor)
            Case 2, 6, 11
                sql = sql & " AND CodFase = " & Trim(Datos_JOR.idFas)
                sql = sql & " AND Jornada = " & Trim(Datos_JOR.idJor)
        End Select
        '----------------------------------------------------------------------------------------------
        sql = sql & " AND Fecha <> ?"
        sql = sql & " AND idEstado <> 100"      'Fuera de concurso

        Dim dtTable As New DataTable
        Dim myAdapter As Odbc.OdbcDataAdapter
        Try
            myAdapter = Get_Adaptador_Con_Fecha(Trim(Datos_JOR.sFec))
            myAdapter.Fill(dtTable)
            myAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString())
            GoTo Sacar_Numero_Fechas_Distintas_Salir
        End Try
        myAdapter = Nothing
        If dtTable.Rows.Count > 0 Then
            If Not IsDBNull(dtTable.Rows(0)(0)) Then
                If dtTable.Rows(0)(0) > 0 Then
                    s = 1
                End If
            End If
        End If
        dtTable = Nothing
Sacar_Numero_Fechas_Distintas_Salir:

        Return s

    End Function
    '=======================================================================
    Public Function CRR_Sacar_datos_Jornada() As Short
        '=======================================================================
        Dim s As Short = -2010                'RET
        ' Resolves which fixtures to publish: it copies the requested phase, round and date into
        ' Datos_JOR and tries lookups in order until one finds rows. A successful lookup may
        ' overwrite Datos_JOR from its first row. Returns 0 on success and -2010 when every
        ' applicable lookup fails.
        Dim bTesting As Boolean            '...Retorno de función

        ' Datos_JOR starts as a copy of the request; only a lookup that finds rows changes it, so
        ' on failure it still holds the request.
        Datos_JOR.idJor = Datos_Param.idJor 'La competición y jornada que se quiere generar
        Datos_JOR.idFas = Datos_Param.idFas 'La competición y jornada que se quiere generar
        Datos_JOR.sFec = Datos_Param.sFecCrr

        '=============================================================
        bTesting = CRR_Comprobar_Partidos_Con_Parametros_Todos(Datos_JOR.idFas, Datos_JOR.idJor, Datos_JOR.sFec)
        ' First tries the exact phase, round and date as given; this check only confirms that
        ' fixtures exist and leaves Datos_JOR unchanged.
        If bTesting = True Then             'Tiene partidos
            Return 0
        End If
        '=============================================================

        '...Obtener datos con fecha
        If Datos_JOR.idJor = 0 And Datos_JOR.idFas = 0 And Trim(Datos_JOR.sFec) <> "" Then
            '...TEMPORADA REGULAR
            bTesting = CRR_Comprobar_Partidos_Con_Parametros_Fecha(Datos_JOR.sFec)
            ' With only a date given, the first fixture on that date supplies the phase and round.
            If bTesting = True Then             'Tiene datos
                Return 0
            End If
        End If

        '...Obtener jornada En juego si no se han definido
        If Trim(Datos_JOR.sFec) = "" Then       'No hay fecha
            ' With no date, league types use a given round and cup types a given phase. Each takes
            ' its date, and possibly phase and round, from a fixture with status 1 to 7. For cups,
            ' round 0 means the latest date across the whole phase.
            Select Case Datos_Compe.idTipoCompe             'Ver si es una liga, una copa o unas supercopa
                Case 1, 4
                    If Datos_JOR.idJor > 0 Then             'Una jornada cualquiera pero en liga
                        bTesting = CRR_Comprobar_Partidos_Sin_Parametros_Fecha(Datos_JOR.idFas, Datos_JOR.idJor)
                        If bTesting = True Then             'Tiene datos
                            Return 0
                        End If
                    End If
                Case 2, 6, 11      'Copa en juego 
                    If Datos_JOR.idFas > 0 Then             'Si se ha puesto una fase
                        Select Case Datos_JOR.idJor
                            Case 0      'COMPROBAR SI NO ES LA PRIMERA JORNADA DE UNA FASE, SALE TODA LA FASE (ART 17.3)
                                bTesting = CRR_Comprobar_Partidos_Con_Parametros_Fase(Datos_JOR.idFas)
                                If bTesting = True Then             'Tiene datos
                                    Return 0
                                End If
                            Case Else
                                bTesting = CRR_Comprobar_Partidos_Sin_Parametros_Fecha(Datos_JOR.idFas, Datos_JOR.idJor)
                                If bTesting = True Then             'Tiene datos
                                    Return 0
                                End If

                        End Select
                    End If
            End Select
        End If

        '...Obtener datos 
        If Datos_JOR.idJor = 0 And Datos_JOR.idFas = 0 And Trim(Datos_JOR.sFec) = "" Then
            ' With nothing given at all, the most recent fixture of the competition with status 1
            ' to 7 fills Datos_JOR.
            bTesting = CRR_Comprobar_Partidos_Sin_Parametros()
            If bTesting = True Then             'Tiene datos
                Return 0
            End If
        End If

        Return s
    End Function
    '=======================================================================
    Public Function CRR_Comprobar_Partidos_Con_Parametros_Todos(ByVal iFas As Short, ByVal iJor As Short, ByVal sFec As String) As Boolean
        '=======================================================================
        Dim bPasar As Boolean = False
        ' Checks that fixtures exist for exactly this phase, round and date, excluding status 100.
        ' The date is bound through the ? parameter, and Datos_JOR is not modified. A failed query
        ' counts as no fixtures.
        sql = "SELECT * FROM Calendario "       'Existen partidos
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)          'De la competición
        sql = sql & "   AND CodFase = " & Trim(iFas)               'de la fase
        sql = sql & "   AND Jornada = " & Trim(iJor)               'de la jornada
        sql = sql & "   AND Fecha = ?"                              'de esa fecha
        sql = sql & "   AND idEstado <> 100"      'Fuera de concurso

        Dim dtTable As New DataTable
        Dim myAdapterCAL As Odbc.OdbcDataAdapter
        Try
            myAdapterCAL = Get_Adaptador_Con_Fecha(Trim(sFec))
            myAdapterCAL.Fill(dtTable)
            myAdapterCAL.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            GoTo Comprobar_Partidos_Con_Parametros_Salir
        End Try
        myAdapterCAL = Nothing

        If dtTable.Rows.Count > 0 Then
            bPasar = True
        Else
            bPasar = False
        End If
        dtTable = Nothing

Comprobar_Partidos_Con_Parametros_Salir:
        Return bPasar

    End Function
    '=======================================================================
    Public Function CRR_Comprobar_Partidos_Sin_Parametros_Fecha(ByVal iFas As Short, ByVal iJor As Short) As Boolean
        '=======================================================================
        'SACAR LA FECHA QUE SEA DE UNA JORNADA o Fecha dada
        Dim bPasar As Boolean = False
        ' Finds a fixture of the given phase and round whose status is 1 to 7, leaving out status
        ' 0 and status 100, and copies its phase, round and date into Datos_JOR. The query has no
        ' ORDER BY, so the database decides which matching row supplies the date.
        sql = "SELECT * FROM Calendario "       'Existen partidos
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)          'De la competición
        sql = sql & "   AND CodFase = " & Trim(iFas)               'de la fase
        sql = sql & "   AND Jornada = " & Trim(iJor)               'de la jornada
        sql = sql & "   AND idEstado BETWEEN 1 AND 7"
        Dim dtTable As New DataTable
        Dim myAdapterCAL As Odbc.OdbcDataAdapter
        Try
            myAdapterCAL = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            myAdapterCAL.Fill(dtTable)
            myAdapterCAL.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            GoTo Obtener_Fecha_Jornada_Con_Parametros_Err
        End Try
        myAdapterCAL = Nothing

        If dtTable.Rows.Count > 0 Then
            Datos_JOR.idFas = dtTable.Rows(0)("CodFase")
            Datos_JOR.idJor = dtTable.Rows(0)("Jornada")
            Datos_JOR.sFec = dtTable.Rows(0)("Fecha")
            bPasar = True
        Else
            bPasar = False
        End If
        dtTable = Nothing

Obtener_Fecha_Jornada_Con_Parametros_Err:
        Return bPasar

    End Function
    '=======================================================================
    Public Function CRR_Comprobar_Partidos_Con_Parametros_Fecha(ByVal sFec As String) As Boolean
        '=======================================================================
        'SACAR LA FECHA QUE ME ENTRA Y COGER LA JORNADA Y LA FASE
        Dim bPasar As Boolean = False
        ' Any fixture on the given date supplies phase, round and date. Unlike the other lookups
        ' it applies no status filter, so a status-100 fixture can match here.
        sql = "SELECT * FROM Calendario"       'Existen partidos
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)          'De la competición
        sql = sql & "   AND Fecha = ?"                               'de esa fecha

        Dim dtTable As New DataTable
        Dim myAdapterCAL As Odbc.OdbcDataAdapter
        Try
            myAdapterCAL = Get_Adaptador_Con_Fecha(sFec)
            myAdapterCAL.Fill(dtTable)
            myAdapterCAL.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            GoTo Obtener_Fecha_Jornada_Fecha_Err
        End Try
        myAdapterCAL = Nothing

        If dtTable.Rows.Count > 0 Then
            Datos_JOR.idFas = dtTable.Rows(0)("CodFase")
            Datos_JOR.idJor = dtTable.Rows(0)("Jornada")
            Datos_JOR.sFec = dtTable.Rows(0)("Fecha")
            bPasar = True
        Else
            bPasar = False
        End If
        dtTable = Nothing

Obtener_Fecha_Jornada_Fecha_Err:
        Return bPasar

    End Function
    '=======================================================================
    Public Function CRR_Comprobar_Partidos_Con_Parametros_Fase(ByVal iFas As Short) As Boolean
        '=======================================================================
        'SACAR ULTIMA JORNADA DE UNA FASE
        Dim bPasar As Boolean = False
        ' ORDER BY Fecha DESC puts the latest date of the phase first among fixtures with status 1
        ' to 7; row 0 then supplies round and date, and fixtures sharing that date are in no set
        ' order.
        sql = "SELECT * FROM Calendario"       'Existen partidos
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)          'De la competición
        sql = sql & "   AND codFase = " & Trim(iFas)                   'de esa fase
        sql = sql & "   AND idEstado BETWEEN 1 AND 7"
        sql = sql & " ORDER BY Fecha DESC"          'De la fecha mas nueva a la mas vieja
        Dim dtTable As New DataTable
        Dim myAdapterCAL As Odbc.OdbcDataAdapter
        Try
            myAdapterCAL = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            myAdapterCAL.Fill(dtTable)
            myAdapterCAL.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            GoTo Obtener_Fecha_Jornada_Fase_Err
        End Try
        myAdapterCAL = Nothing
        If dtTable.Rows.Count > 0 Then
            Datos_JOR.idFas = dtTable.Rows(0)("CodFase")
            Datos_JOR.idJor = dtTable.Rows(0)("Jornada")
            Datos_JOR.sFec = dtTable.Rows(0)("Fecha")
            bPasar = True
        Else
            bPasar = False
        End If
        dtTable = Nothing
Obtener_Fecha_Jornada_Fase_Err:
        Return bPasar

    End Function
    '=======================================================================
    Public Function CRR_Comprobar_Partidos_Sin_Parametros() As Boolean
        '=======================================================================
        'SACAR LA ULTIMA FECHA CON PARTIDOS DE LA COMPETICION
        Dim bPasar As Boolean = False
        ' The most recent fixture across all phases of the competition, status 1 to 7, supplies
        ' phase, round and date.
        sql = "SELECT * FROM Calendario"       'Existen partidos
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)          'De la competición
        sql = sql & "   AND idEstado BETWEEN 1 AND 7"
        sql = sql & " ORDER BY Fecha DESC"          'De la fecha mas nueva a la mas vieja
        Dim dtTable As New DataTable
        Dim myAdapterCAL As Odbc.OdbcDataAdapter
        Try
            myAdapterCAL = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            myAdapterCAL.Fill(dtTable)
            myAdapterCAL.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            GoTo Obtener_Fecha_Jornada_Err
        End Try
        myAdapterCAL = Nothing
        If dtTable.Rows.Count > 0 Then
            Datos_JOR.idFas = dtTable.Rows(0)("CodFase")
            Datos_JOR.idJor = dtTable.Rows(0)("Jornada")
            Datos_JOR.sFec = dtTable.Rows(0)("Fecha")
            bPasar = True
        Else
            bPasar = False
        End If
        dtTable = Nothing
Obtener_Fecha_Jornada_Err:
        Return bPasar

    End Function

    '=======================================================================
    Public Function CRR_Sacar_datos_Jornada_bkp() As Short
        '=======================================================================
        Dim s As Short = 0
        ' Alternative resolver that fills Datos_JOR from Datos_Param through a different set of
        ' lookups and returns 0, 1, 3 or -2006. A failure in the aggregate lookups leaves through
        ' Exit Function, which returns the default value 0.
        Dim dtTable As DataTable
        Dim myAdapterCAL As Odbc.OdbcDataAdapter
        Datos_JOR.idJor = Datos_Param.idJor 'La competición y jornada que se quiere generar
        Datos_JOR.idFas = Datos_Param.idFas 'La competición y jornada que se quiere generar
        Datos_JOR.sFec = Datos_Param.sFecCrr
        '...Obtener datos con fecha
        If Datos_JOR.idJor = 0 And Datos_JOR.idFas = 0 Then
            '...Obtener jornada y fase con fecha
            If Trim(Datos_JOR.sFec) <> "" Then      'Ojo, comprobar que no son nula ni blanco

                ' With only a date given, the first fixture on that date sets the round, and the
                ' phase too when that round is 0. No fixture clears the date so the block below
                ' falls back to other lookups.
                sql = "SELECT * FROM Calendario"       'Existen partidos
                sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)          'De la competición
                sql = sql & "   AND Fecha = ?"          'De esa fecha

                dtTable = New DataTable
                Try
                    myAdapterCAL = Get_Adaptador_Con_Fecha(Datos_JOR.sFec)
                    myAdapterCAL.Fill(dtTable)
                    myAdapterCAL.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    GoTo Sacar_Datos_Jornada_Salir
                End Try
                myAdapterCAL = Nothing
                If dtTable.Rows.Count > 0 Then                  'Si hay jornada dada.

                    Select Case dtTable.Rows(0)("Jornada")
                        Case 0
                            Datos_JOR.idFas = dtTable.Rows(0)("CodFase")
                            Datos_JOR.idJor = dtTable.Rows(0)("Jornada")
                        Case Else
                            Datos_JOR.idJor = dtTable.Rows(0)("Jornada")
                    End Select
                Else                                            'Si no hay jornada dada
                    Datos_JOR.sFec = ""
                End If
                dtTable = Nothing
            End If
            '...Obtener jornada En juego ojo que no son obligatorios las fechas en la BDD
            If Trim(Datos_JOR.sFec) = "" Then
                ' Without a date, leagues take the latest date that has finished (status 7)
                ' fixtures, then the round of the first fixture on it. Cup types take the lowest
                ' phase with finished fixtures, then its highest finished round and latest
                ' finished date.
                Select Case Datos_Compe.idTipoCompe             'Ver si es una liga, una copa o unas supercopa
                    Case 1, 4                                   'Liga o supercopa
                        '...Obtener la ultima fecha con partidos acabados
                        sql = "SELECT MAX(Fecha) FROM Calendario"       'Existen partidos
                        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)          'De la competición
                        sql = sql & "   AND idEstado = 7"             'Acabados
                        '...Obtiene FECHA
                        dtTable = New DataTable
                        Try
                            myAdapterCAL = New Odbc.OdbcDataAdapter(sql, odbcMysql)
                            myAdapterCAL.Fill(dtTable)
                            myAdapterCAL.Dispose()
                        Catch ex As Exception
                            WriteLog(ex.ToString)
                            Exit Function
                        End Try
                        myAdapterCAL = Nothing
                        If dtTable.Rows.Count > 0 Then
                            If Not IsDBNull(dtTable.Rows(0)(0)) Then
                                Datos_JOR.sFec = dtTable.Rows(0)(0)
                            End If
                        Else
                            Datos_JOR.sFec = ""
                        End If
                        dtTable = Nothing

                        sql = "SELECT * FROM Calendario"       'Existen partidos
                        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)          'De la competición
                        sql = sql & "   AND Fecha = ?"          'De esa fecha
                        '...Obtiene JORNADA
                        dtTable = New DataTable
                        Try
                            ' If MAX(Fecha) was null, the date is still empty when this query is
                            ' bound, and the round stays as it was when nothing matches.
                            myAdapterCAL = Get_Adaptador_Con_Fecha(Datos_JOR.sFec)
                            myAdapterCAL.Fill(dtTable)
                            myAdapterCAL.Dispose()
                        Catch ex As Exception
                            WriteLog(ex.ToString)
                            GoTo Sacar_Datos_Jornada_Salir
                        End Try
                        myAdapterCAL = Nothing
                        If dtTable.Rows.Count > 0 Then
                            Datos_JOR.idJor = dtTable.Rows(0)("Jornada")
                        Else
                            Datos_JOR.sFec = ""
                        End If
                        dtTable = Nothing
                    Case 2, 6, 11   'Playoff, copa y eliminatorias
                        '...Obtener la primera fase con partidos acabados
                        sql = "SELECT MIN(CodFase) FROM Calendario"       'Existen partidos
                        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)          'De la competición
                        sql = sql & "   AND idEstado = 7"             'Acabados
                        '...Obtiene FASE
                        dtTable = New DataTable
                        Try
                            myAdapterCAL = New Odbc.OdbcDataAdapter(sql, odbcMysql)
                            myAdapterCAL.Fill(dtTable)
                            myAdapterCAL.Dispose()
                        Catch ex As Exception
                            WriteLog(ex.ToString)
                            Exit Function
                        End Try
                        myAdapterCAL = Nothing
                        If dtTable.Rows.Count > 0 Then
                            If Not IsDBNull(dtTable.Rows(0)(0)) Then
                                Datos_JOR.idFas = dtTable.Rows(0)(0)
                            End If
                        End If
                        dtTable = Nothing
                        '...Tenemos la primera fase desde la que empezar
                        '...Obtener la ultima jornada acabada de esa fase
                        If Datos_JOR.idFas > 0 Then
                            sql = "SELECT MAX(Jornada), MAX(Fecha) FROM Calendario"       'Existen partidos
                            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)          'De la competición
                            sql = sql & "   AND idEstado = 7"             'Acabados
                            sql = sql & "   AND CodFase = " & Trim(Datos_JOR.idFas)
                            '...Obtiene FECHA Y JORNADA
                            dtTable = New DataTable
                            Try
                                myAdapterCAL = New Odbc.OdbcDataAdapter(sql, odbcMysql)
                                myAdapterCAL.Fill(dtTable)
                                myAdapterCAL.Dispose()
                            Catch ex As Exception
                                WriteLog(ex.ToString)
                                Exit Function
                            End Try
                            myAdapterCAL = Nothing
                            If dtTable.Rows.Count > 0 Then
                                If Not IsDBNull(dtTable.Rows(0)(0)) Then
                                    Datos_JOR.idJor = dtTable.Rows(0)(0)
                                    Datos_JOR.sFec = dtTable.Rows(0)(1)
                                End If
                            End If
                            dtTable = Nothing
                        End If
                End Select
            End If
        Else
            '...Obtener el Numero de la fase y de la jornada

            If Datos_JOR.idFas = 1 Then
                ' When phase 1 was requested, a fixture on the requested date with PuestoFinal 3
                ' sets the result to 3. Failing that, one with PuestoFinal 1 sets it to 1, and
                ' other phases leave the result at 0.
                sql = "SELECT * FROM Calendario"       'Existen partidos
                sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)          'De la competición
                sql = sql & "   AND  CodFase = " & Trim(Datos_JOR.idFas)           'Esa fase
                sql = sql & "   AND  Jornada = " & Trim(Datos_JOR.idJor)          'Esa jornada
                sql = sql & "   AND  Fecha = ?"                                     'Esa fecha
                sql = sql & "   AND  PuestoFinal = " & Trim(3)
                '...Obtiene FECHA Y JORNADA
                dtTable = New DataTable
                Try
                    myAdapterCAL = Get_Adaptador_Con_Fecha(Datos_JOR.sFec)
                    myAdapterCAL.Fill(dtTable)
                    myAdapterCAL.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    GoTo Sacar_Datos_Jornada_Salir
                End Try
                myAdapterCAL = Nothing
                If dtTable.Rows.Count > 0 Then
                    s = 3
                    dtTable = Nothing
                Else
                    sql = "SELECT * FROM Calendario"       'Existen partidos
                    sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)          'De la competición
                    sql = sql & "   AND  CodFase = " & Trim(Datos_JOR.idFas)           'Esa fase
                    sql = sql & "   AND  Jornada = " & Trim(Datos_JOR.idJor)          'Esa jornada
                    sql = sql & "   AND  Fecha = ?"                                     'Esa fecha
                    sql = sql & "   AND  PuestoFinal = " & Trim(1)
                    '...Obtiene FECHA Y JORNADA
                    dtTable = New DataTable
                    Try
                        myAdapterCAL = Get_Adaptador_Con_Fecha(Datos_JOR.sFec)
                        myAdapterCAL.Fill(dtTable)
                        myAdapterCAL.Dispose()
                    Catch ex As Exception
                        WriteLog(ex.ToString)
                        GoTo Sacar_Datos_Jornada_Salir
                    End Try
                    myAdapterCAL = Nothing
                    If dtTable.Rows.Count > 0 Then
                        s = 1
                    End If
                    dtTable = Nothing
                End If
            End If
        End If
        '...Obtener datos sin nada
        If Datos_JOR.idJor = 0 And Datos_JOR.idFas = 0 Then
            ' If phase and round are still both 0, the earliest-dated fixture of the competition
            ' fills date, phase and round; with no fixture at all, -2006 is returned.
            sql = "SELECT * FROM Calendario"       'Existen partidos
            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)          'De la competición
            sql = sql & " ORDER BY Fecha"          'Ordenado por fecha
            '...Obtiene FECHA Y JORNADA
            dtTable = New DataTable
            Try
                myAdapterCAL = New Odbc.OdbcDataAdapter(sql, odbcMysql)
                myAdapterCAL.Fill(dtTable)
                myAdapterCAL.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                Exit Function
            End Try
            myAdapterCAL = Nothing
            If dtTable.Rows.Count > 0 Then
                Datos_JOR.sFec = dtTable.Rows(0)("Fecha")
                Datos_JOR.idFas = dtTable.Rows(0)("CodFase")
                Datos_JOR.idJor = dtTable.Rows(0)("Jornada")
            Else
                '...Ninguna fecha
                Return -2006
            End If
            dtTable = Nothing
        End If

Sacar_Datos_Jornada_Salir:
        Return s
    End Function
    '=======================================================================
    Public Function CRR_Sacar_datos_Fase_Jornada_EnJuego() As Integer
        '=======================================================================
        '...Retorno de funcion
        Dim s As Integer = 0

        '...Sacador de las fecha y CodCal
        Try
            '...Obtener jornada y fase a traves de la fecha de hoy
            sql = "SELECT CodFase, Jornada FROM Calendario"       'Existen partidos
            ' Takes today's fixtures ordered by kick-off and copies the first one's round and
            ' phase into Datos_Param rather than Datos_JOR. CRR_Sacar_datos_Jornada then starts
            ' from them when it copies Datos_Param. No fixture today leaves Datos_Param unchanged.
            ' The result is always 0, including after a logged failure, because s never changes
            ' and Exit Function returns the default.
            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)          'De la competición
            ' The date is a yyyyMMdd literal (the form of Calendario.Fecha) built from the local clock.
            sql = sql & " AND Fecha = '" & String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & "'" 'LA FECHA DE HOY 
            ' Hora is HHMM text, so ordering by it puts the earliest kick-off in row 0.
            sql = sql & " ORDER BY Hora"          'Ordenado por hora
            '...Obtiene FASE Y JORNADA
            Dim dtTable As New DataTable
            Dim myAdapterCAL As Odbc.OdbcDataAdapter
            Try
                myAdapterCAL = New Odbc.OdbcDataAdapter(sql, odbcMysql)
                myAdapterCAL.Fill(dtTable)
                myAdapterCAL.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                Exit Function
            End Try
            myAdapterCAL = Nothing
            If dtTable.Rows.Count > 0 Then
                ' Only round and phase are replaced; the requested date in Datos_Param.sFecCrr is
                ' kept as given.
                Datos_Param.idJor = dtTable.Rows(0)("Jornada")
                Datos_Param.idFas = dtTable.Rows(0)("CodFase")
            End If
            dtTable = Nothing
        Catch ex As Exception

            WriteLog(" CRR_Sacar_datos_Fase_Jornada_EnJuego, err: " & ex.ToString)
        End Try

        Return s
    End Function
    '=======================================================================
    Private Function Get_Adaptador_Con_Fecha(ByVal sFec As String) As Odbc.OdbcDataAdapter
        '=======================================================================
        '...Adaptador para la consulta actual con la fecha como parametro
        Dim cmdSql As New Odbc.OdbcCommand(sql, odbcMysql)
        ' The command takes the module-level sql at call time, so callers must build sql first.
        ' ODBC binds parameters by position to the ? marker, so the @Fecha name is only a label,
        ' and each query passed here carries exactly one ?. Callers dispose the returned adapter
        ' after Fill.
        cmdSql.Parameters.AddWithValue("@Fecha", sFec)
        Return New Odbc.OdbcDataAdapter(cmdSql)
    End Function

End Module
