' Builds one XML results file (root element CRR) for a competition round from the calendar and
' event tables over the shared odbcMysql connection, then publishes it by queueing it or by
' copying it to the online directory. CRR_Generar drives the run. CRR_Sacar_datos_Jornada first
' settles the phase, round and date in Datos_JOR. The general-data line, one RE element per match,
' and nested goal, card or period-score elements are then written through the module-level
' streamWriter and sLinea. The helpers read Datos_Compe, Datos_Param and Datos_JOR, so those must
' be filled before CRR_Preparar runs, and CRR_Seccion_Datos_Generales must run before publishing
' because it fills strDatosEnvio.
Imports System.Data.Odbc

Module Mdl_Xml_CRR

    ''' <summary>
    ''' Passes CRR_Generar's result code and message back unchanged; zero means the file was
    ''' written, passed the node check and was published.
    ''' </summary>
    Function CRR_Preparar(ByRef sMensaje As String) As Short

        CRR_Preparar = CRR_Generar(sMensaje)

    End Function
    ''' <summary>
    ''' Writes the round file, checks its nodes and publishes it. It returns 0 on success, -2010
    ''' when no round is found, -9999 when node checking fails, -2003 when a copy fails, the
    ''' queueing error code, the match section error code, or -3000 for any other exception.
    ''' </summary>
    Function CRR_Generar(ByRef sMensaje As String) As Short

        'Generar XML de CARRUSEL 1 FUTBOL

        Dim bCargarArbitros As Boolean

        ' Holds each step's result code; a non-zero code from the match section or from queueing
        ' becomes the function's own return value.
        Dim iRes As Short
        Dim iNroFechas As Short
        Dim SubDir As String

        ' Starts at success; each failure path below sets its own code and leaves at once, so
        ' reaching the end means every step succeeded.
        CRR_Generar = 0


        ' Only sport codes 12 and 112 trigger the CargarAbrJugadoresDataset call, keyed by the
        ' requested competition and its division; every other code skips it.
        Select Case Datos_Compe.idDeporte
            Case 12, 112
                bCargarArbitros = 1
            Case Else
                bCargarArbitros = 0
        End Select

        If bCargarArbitros Then

            CargarAbrJugadoresDataset(Datos_Param.iCom, Datos_Compe.Division)

        End If
        ' With no round requested, today's earliest match writes its round and phase into
        ' Datos_Param. The call matters only for that side effect, because CRR_Sacar_datos_Jornada
        ' below copies Datos_Param into Datos_JOR, and the updated Datos_Param.idJor later decides
        ' whether the second, fixed-name copy is published. If nothing is scheduled today the
        ' parameters stay zero.
        If Datos_Param.idJor = 0 Then
            iRes = CRR_Sacar_datos_Fase_Jornada_EnJuego()
        End If
        ' CRR_Sacar_datos_Jornada returns either 0 or -2010. A negative result stops the run
        ' before any file is opened, and the message reports the requested Datos_Param values, not
        ' the resolved Datos_JOR ones.
        iRes = CRR_Sacar_datos_Jornada()
        Select Case iRes
            Case Is < 0
                sMensaje = "NO EXISTEN PARTIDOS PARA LA COMPETICION = " & Datos_Param.iCom.ToString & " FEC=" & Datos_Param.sFecCrr & " FAS=" & Datos_Param.idFas.ToString & " JOR=" & Datos_Param.idJor.ToString
                CRR_Generar = -2010
                Exit Function
            Case Else

        End Select

        ' Per-round name built from the resolved values. For example, competition 42, phase 3 and
        ' round 7 give TipoXml followed by _00042_03_07.Xml.
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        sFichero_XML &= "_" & String.Format("{0:00}", Datos_JOR.idFas)
        sFichero_XML &= "_" & String.Format("{0:00}", Datos_JOR.idJor)
        sFichero_XML &= ".Xml"
        '
        '- Crear en el fichero destino el CONNODE
        '
        sFichero_XML_FG = "CR1_" & String.Format("{0:00000}", Datos_Param.iCom) & ".Xml"

        ' The storage path is Unidad_Almacen, then Directorio_Almacen, then the five-digit
        ' competition folder and a backslash. The folder is not created here, so it must already
        ' exist.
        SubDir = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"


        ' Append is False, so any earlier file for the same competition, phase and round is
        ' overwritten. The writer is opened before the Try, so an exception from opening it
        ' reaches the caller instead of becoming -3000.
        streamWriter = New IO.StreamWriter(Datos_DLL.Unidad_Almacen & SubDir & sFichero_XML, False, System.Text.Encoding.UTF8)

        Try

            streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
            streamWriter.WriteLine("<CRR>")

            ' Must be the first element inside CRR; it also resets strDatosEnvio and fills it with
            ' the round file's defaults used by the first queueing call.
            Call CRR_Seccion_Datos_Generales()

            ' Yields 0 or 1: 1 makes CRR_Seccion_Partidos run a second pass for matches of the
            ' round dated on other days.
            iNroFechas = CRR_Sacar_Numero_Fechas_Distintas()

            ' This call runs before Datos_JOR.idTipoFas is read on the next lines, so that value
            ' matches the phase resolved above.
            Call Mdl_Generales.Get_Sacar_Tipo_de_Fase(Datos_JOR.idFas)

            streamWriter.WriteLine("" & vbTab & "<RES>")
            sMensaje = ""
            ' sMensaje is cleared first so that a message left over from an earlier step does not
            ' appear as this section's error text.
            iRes = CRR_Seccion_Partidos(iNroFechas, Datos_JOR.idTipoFas, sMensaje)
            ' On a section error the file is closed without its closing RES and CRR tags and is
            ' neither node-checked nor published, and the section's own code and message are
            ' returned.
            If iRes <> 0 Then
                streamWriter.Flush() : streamWriter.Close()
                streamWriter = Nothing
                CRR_Generar = iRes
                Exit Function
            End If

            streamWriter.WriteLine("" & vbTab & "</RES>")


            streamWriter.WriteLine("</CRR>") : streamWriter.Flush() : streamWriter.Close()
            streamWriter = Nothing
            ' The writer is closed before the check so the whole file is on disk. The list gives
            ' the element openings this module writes; any non-empty message from
            ' Comprobar_Nodos_Xml yields -9999 and nothing is published.
            sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & SubDir & sFichero_XML, "<CRR>,<DG,<RES>,<RE,<GOL,<TAR,<RCTOS>,<RC")
            If sMensaje <> "" Then
                CRR_Generar = -9999
                Exit Function
            End If

            ' A case-insensitive match of REMOTO anywhere in Directorio_OnLine switches from a
            ' file copy to queueing via SalvarFicheroAEnviar; the same test is repeated for the
            ' second publication.
            If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
                ' Queued with the strDatosEnvio values set in CRR_Seccion_Datos_Generales, where
                ' FN and FG are both the per-round name.
                iRes = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & SubDir & sFichero_XML, sMensaje)
                If iRes <> 0 Then
                    sMensaje = "ERROR al guardar en Envios_Resultados " & Datos_DLL.Unidad_Almacen & SubDir & sFichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                    CRR_Generar = iRes
                    Exit Function
                Else
                    ' Cleared only after the first publication succeeds; the failure paths leave
                    ' bErrorGenerando as it was.
                    bErrorGenerando = 0
                End If
            Else

                Try

                    ' Copies under the same per-round name and overwrites (True). A failure
                    ' returns -2003 and skips the second publication.
                    My.Computer.FileSystem.CopyFile(Datos_DLL.Unidad_Almacen & SubDir & sFichero_XML,
                                                    Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML,
                                                    True)

                    bErrorGenerando = 0
                    ' The success message names the target folder; on the queueing path sMensaje
                    ' keeps whatever SalvarFicheroAEnviar left in it.
                    sMensaje = "FICHEROS GENERADOS EN" & vbCr & vbCr & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine
                Catch ex As Exception
                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & SubDir & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                    CRR_Generar = -2003
                    Exit Function
                End Try

            End If

            ' Runs only when Datos_Param.idJor is non-zero, whether the caller set it or today's
            ' lookup did. This is the same condition CRR_Seccion_Datos_Generales used to choose
            ' the FG attribute, so the file names itself correctly.
            If Datos_Param.idJor <> 0 Then

                If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then

                    ' strDatosEnvio is rewritten for the fixed-name service: FG becomes the CR1
                    ' name while FN stays the per-round name, and the same stored file is queued a
                    ' second time.
                    strDatosEnvio.SiglasServicio = "CR1"
                    strDatosEnvio.nbServicio = sFichero_XML_FG
                    strDatosEnvio.SiglasServicioEnHeader = "CR1"
                    strDatosEnvio.idCompe = Datos_Compe.idCompe
                    strDatosEnvio.idCompeUnico = Datos_Compe.idCompeUnico
                    strDatosEnvio.idTemp = Datos_Compe.Temporada
                    strDatosEnvio.idDep = Datos_Compe.idDeporte
                    strDatosEnvio.idLoc = 0
                    strDatosEnvio.idVis = 0
                    strDatosEnvio.FG = sFichero_XML_FG
                    strDatosEnvio.FN = sFichero_XML

                    iRes = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & SubDir & sFichero_XML, sMensaje)
                    If iRes <> 0 Then
                        sMensaje = "ERROR al guardar en Envios_Resultados " & Datos_DLL.Unidad_Almacen & SubDir & sFichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                        CRR_Generar = iRes
                        Exit Function
                    End If
                Else

                    Try

                        ' The same stored file is copied a second time, now under the fixed CR1
                        ' name, overwriting the previous one.
                        My.Computer.FileSystem.CopyFile(Datos_DLL.Unidad_Almacen & SubDir & sFichero_XML,
                                                        Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML_FG,
                                                        True)

                    Catch ex As Exception
                        sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & SubDir & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML_FG
                        CRR_Generar = -2003
                        Exit Function
                    End Try

                End If
            End If

        Catch ex As Exception

            ' Reached on any unexpected exception while writing or publishing. An open writer is
            ' flushed and closed so the file handle is released, and the full exception text is
            ' returned with -3000.
            If streamWriter IsNot Nothing Then
                streamWriter.Flush() : streamWriter.Close()
                streamWriter = Nothing
            End If
            CRR_Generar = -3000
            sMensaje = "Error CRR_Generar: " & ex.ToString
        End Try

    End Function
    ''' <summary>
    ''' Writes the single DG line of general data and prepares strDatosEnvio. It relies on
    ''' sFichero_XML and sFichero_XML_FG having been set by CRR_Generar, because both go into the FN
    ''' and FG attributes.
    ''' </summary>
    Sub CRR_Seccion_Datos_Generales()

        ' Attribute values are wrapped in Chr(34) double quotes; text fields go through
        ' ANSI_To_UTF8 because the writer produces UTF-8.
        sLinea = "<DG ID=" & Chr(34) & String.Format("{0:0000}", Datos_Compe.idCompe) & Chr(34)
        sLinea &= " DES=" & Chr(34) & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & Chr(34)
        sLinea &= " JO=" & Chr(34) & String.Format("{0:00}", Datos_JOR.idJor) & Chr(34)
        ' A phase of zero or below writes an empty FA attribute rather than 00.
        If Datos_JOR.idFas > 0 Then
            sLinea &= " FA=" & Chr(34) & String.Format("{0:00}", Datos_JOR.idFas) & Chr(34)
        Else
            sLinea &= " FA=" & Chr(34) & Chr(34)
        End If
        ' The round date is stored in AMD order and written in D-M-A form by Formatear_Fechas.
        sLinea &= " FE=" & Chr(34) & Formatear_Fechas(Datos_JOR.sFec, "AMD", "D-M-A") & Chr(34)
        sLinea &= " DEP=" & Chr(34) & Trim(Datos_Compe.idDeporte) & Chr(34)
        sLinea &= " TIP=" & Chr(34) & Trim(Datos_Compe.idTipoCompe) & Chr(34)
        sLinea &= " FN=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
        ' FG names the file a consumer should treat as the general one: the per-round file when no
        ' round was requested, otherwise the fixed CR1 name that CRR_Generar also publishes.
        If Datos_Param.idJor = 0 Then
            sLinea &= " FG=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
        Else
            sLinea &= " FG=" & Chr(34) & Trim(sFichero_XML_FG) & Chr(34)
        End If
        ' The text returned by Get_Atributos_NFAS_NJOR_NGRU is appended as is, so it must begin
        ' with a space and carry its own quoting.
        sLinea &= Get_Atributos_NFAS_NJOR_NGRU()
        sLinea &= " TEQU=" & Chr(34) & Trim(Datos_Compe.idTipoEquipo) & Chr(34)
        sLinea &= " DIV=" & Chr(34) & Trim(Datos_Compe.Division) & Chr(34)
        ' TS is the local clock packed as 14 digits: four-digit year, then two digits each for
        ' month, day, hour, minute and second.
        Dim dtAhora As Date = My.Computer.Clock.LocalTime
        sLinea &= " TS=" & Chr(34) & String.Format("{0:0000}", dtAhora.Year)
        sLinea &= String.Format("{0:00}", dtAhora.Month)
        sLinea &= String.Format("{0:00}", dtAhora.Day)
        sLinea &= String.Format("{0:00}", dtAhora.Hour)
        sLinea &= String.Format("{0:00}", dtAhora.Minute)
        sLinea &= String.Format("{0:00}", dtAhora.Second)
        sLinea &= Chr(34)
        sLinea &= " WIDSEASON=" & Chr(34) & Trim(Datos_Compe.idSeasonElvitra) & Chr(34)
        sLinea &= " WIDCOMP=" & Chr(34) & Trim(Datos_Compe.idCompeElvitra) & Chr(34)
        sLinea &= " IDUNICO=" & Chr(34) & Trim(Datos_Compe.idCompeUnico) & Chr(34)
        sLinea &= " TEMP=" & Chr(34) & Trim(Datos_Compe.Temporada) & Chr(34)
        sLinea &= "></DG>"

        streamWriter.WriteLine(vbTab & sLinea)

        ' ResetStrArchivoEnviar clears the structure first so that no field from an earlier run
        ' leaks into this one. FN and FG both start as the per-round name; CRR_Generar overwrites
        ' them before the second queueing call.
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
        strDatosEnvio.FG = sFichero_XML
        strDatosEnvio.FN = sFichero_XML
        strDatosEnvio.ValdeMatchDay = Trim(Datos_JOR.idJor)

    End Sub
    ''' <summary>
    ''' Writes one RE element per match of the resolved round, with goal and card children or period
    ''' scores. It returns 0, -3000 when a query fails or -2006 when a pass finds no matches, and
    ''' stops at the first error. iNroFechas is 0 for one pass on the round date or 1 to add a
    ''' second pass for the round's other dates.
    ''' </summary>
    Function CRR_Seccion_Partidos(ByVal iNroFechas As Short, ByVal iTipoFase As Short, ByRef sMensaje As String) As Short

        Dim i As Integer
        Dim iFec As Short

        Dim Res As Short
        Dim dtTabla As DataTable
        Dim sPartidos As String
        Dim dadButSesion As OdbcDataAdapter
        Dim iPar As Short
        Dim iGolesToUpdate As Short
        Dim iTarjetasToUpdate As Short
        Dim bPartidoJugado As Boolean
        Dim oError As Exception
        Dim iGolesLocFG As Short
        Dim iGolesVisFG As Short

        Dim sCodigoPartido As String
        Dim tEquLoc As tEqu
        Dim tEquVis As tEqu

        CRR_Seccion_Partidos = 0
        sMensaje = ""

        iPar = 0

        ' Pass 0 takes matches on Datos_JOR.sFec and pass 1 those on any other date, so a round
        ' spread over several days lists the main date first.
        For iFec = 0 To iNroFechas

            sPartidos = "SELECT CAL.* "
            ' The stadium name is blank when the match has stadium id 0 or when no stadium row
            ' joins.
            sPartidos &= ", CASE CAL.idEstadio "
            sPartidos &= "    WHEN 0 THEN ''"
            sPartidos &= "    ELSE   IFNULL(EST.nbEstadio,'') "
            sPartidos &= "  END as nbEstadio"
            ' A missing TV link gives ',,'; CTVS below strips the first and last character, so
            ' that case writes an empty CTVS.
            sPartidos &= ", IFNULL(idsTelevisiones,',,') AS idsTelevisiones"


            sPartidos &= " FROM Calendario CAL"

            sPartidos &= " LEFT OUTER JOIN Estadios     EST ON EST.idEstadio = CAL.idEstadio"
            sPartidos &= " LEFT OUTER JOIN Televisiones TV  ON TV.idTV = CAL.idTV"
            ' Only TV rows with idClase 1 and idCategoria 1 join; any other TV row leaves
            ' idsTelevisiones null and it falls back to ',,'.
            sPartidos = sPartidos & "                                      AND TV.idClase = " & Trim(1)
            sPartidos = sPartidos & "                                      AND TV.idCategoria = " & Trim(1)

            sPartidos = sPartidos & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)

            ' Types 1 and 4 filter by round only; types 2, 6 and 11 filter by phase and round. Any
            ' other type adds neither filter and lists every match of the competition on the
            ' selected dates.
            Select Case Datos_Compe.idTipoCompe
                Case 1, 4
                    sPartidos = sPartidos & " AND Jornada    = " & Trim(Datos_JOR.idJor)
                Case 2, 6, 11
                    sPartidos = sPartidos & " AND CodFase = " & Trim(Datos_JOR.idFas)
                    sPartidos = sPartidos & " AND Jornada = " & Trim(Datos_JOR.idJor)
            End Select

            ' The date is bound as a parameter. ODBC placeholders are positional, so the name
            ' Fecha given to AddWithValue has no effect and only the order matters.
            If iFec = 0 Then
                sPartidos = sPartidos & " AND Fecha =  ?"
            Else
                sPartidos = sPartidos & " AND Fecha <> ?"
            End If
            ' Matches with state 100 are left out here and in every other calendar lookup of this
            ' round.
            sPartidos = sPartidos & " AND idEstado <> 100"
            sPartidos = sPartidos & " ORDER BY Fecha, Hora"

            dtTabla = New DataTable
            Try
                dadButSesion = New OdbcDataAdapter(sPartidos, odbcMysql) : dadButSesion.SelectCommand.Parameters.AddWithValue("Fecha", Trim(Datos_JOR.sFec)) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
            Catch ex As Exception
                ' A failed query is logged. The loop stops and the function returns -3000 with the
                ' error text in sMensaje.
                oError = ex
                WriteLog(oError.ToString)
                sMensaje = "Error CRR_Seccion_Partidos: " & ex.ToString
                CRR_Seccion_Partidos = -3000
                Exit For
            End Try
            dadButSesion = Nothing

            ' An empty pass is an error even when pass 0 alone is empty and other dates hold
            ' matches. The full SQL text is returned to identify the filters used.
            If dtTabla.Rows.Count = 0 Then
                sMensaje = String.Format("{0:00000}", Datos_Compe.idCompe) & "-CRR-Error. No existe en calendario " & Trim(sPartidos)
                CRR_Seccion_Partidos = -2006
                Exit For
            End If
            For i = 0 To dtTabla.Rows.Count - 1

                iGolesToUpdate = 0

                Res = 0
                iTarjetasToUpdate = 0

                ' A match counts as played when its state is non-zero or its score is not 0-0.
                ' Only played matches query goal and card counts, so for a scheduled 0-0 match NG
                ' and NT stay 0.
                bPartidoJugado = False
                If dtTabla.Rows(i).Item("idEstado") <> 0 Then
                    bPartidoJugado = True
                Else

                    If Not (dtTabla.Rows(i).Item("ResLoc") = 0 And dtTabla.Rows(i).Item("ResVis") = 0) Then
                        bPartidoJugado = True
                    End If

                End If
                If bPartidoJugado Then
                    ' The counters were reset to zero just above because
                    ' CRR_Sacar_Numero_Goles_Tarjetas adds to them rather than assigning.
                    CRR_Sacar_Numero_Goles_Tarjetas(dtTabla.Rows(i).Item("idCal"), iGolesToUpdate, iTarjetasToUpdate)
                End If

                ' The ID runs on across both passes: three matches on the main date and two on
                ' other dates give IDs 1 to 5.
                iPar = iPar + 1
                sCodigoPartido = ""
                sLinea = "<RE ID = " & Chr(34) & Trim(iPar) & Chr(34)
                ' The group text is kept in sCodigoPartido because the CON2 block further down
                ' runs only when it is blank.
                If Not IsDBNull(dtTabla.Rows(i).Item("Grupo")) Then
                    sCodigoPartido = Trim(dtTabla.Rows(i).Item("Grupo"))
                End If
                sLinea &= " GR=" & Chr(34) & Trim(sCodigoPartido) & Chr(34)   'Grupo

                ' Team codes are padded to four digits (team 7 becomes 0007) while the names are
                ' trimmed and converted.
                sLinea &= " CL=" & Chr(34) & String.Format("{0:0000}", dtTabla.Rows(i).Item("idLoc")) & Chr(34)  'Codigo equipo local "
                sLinea &= " EL=" & Chr(34) & ANSI_To_UTF8(Trim(dtTabla.Rows(i).Item("nbLoc"))) & Chr(34)           'Equipo   local
                sLinea &= " CV=" & Chr(34) & String.Format("{0:0000}", dtTabla.Rows(i).Item("idVis")) & Chr(34)  'Codigo equipo visitante
                sLinea &= " EV=" & Chr(34) & ANSI_To_UTF8(Trim(dtTabla.Rows(i).Item("nbVis"))) & Chr(34)            'Equipo visitante

                sLinea &= " GL=" & Chr(34) & Trim((dtTabla.Rows(i).Item("ResLoc"))) & Chr(34)   'Goles o Sets local
                sLinea &= " GV=" & Chr(34) & Trim((dtTabla.Rows(i).Item("ResVis"))) & Chr(34) 'Goles o Sets Visitante

                sLinea &= " FP=" & Chr(34) & Formatear_Fechas((dtTabla.Rows(i).Item("Fecha")), "AMD", "D-M-A") & Chr(34) 'Fecha

                ' A null kick-off time writes a single space. Otherwise the time text is split
                ' after its first two characters, so 2045 becomes 20:45.
                If IsDBNull(dtTabla.Rows(i).Item("Hora")) Then
                    sLinea &= " HI=" & Chr(34) & " " & Chr(34)           'Hora 'hh.mm'
                Else
                    sLinea &= " HI=" & Chr(34) & Mid(Trim((dtTabla.Rows(i).Item("Hora"))), 1, 2) & ":" & Mid(Trim((dtTabla.Rows(i).Item("Hora"))), 3, 2) & Chr(34) 'Hora 'hh.mm'
                End If

                'Estados
                '0	00	Programado
                '1	Min.	En Juego
                '2	Descanso	Descanso
                '3	Min.	2ª Parte
                '4	Verificar	Final
                '5	Suspendido	Suspendido
                '6	Min. Ext.	Prórroga
                '7	Verificar	Final Prórroga
                '

                sLinea &= " ES=" & Chr(34) & Trim((dtTabla.Rows(i).Item("idEstado"))) & Chr(34) 'Estado del partido( Ver xls)

                ' Only sport codes 1 and 101 get the goal and card counts and the penalty columns;
                ' other codes omit those four attributes entirely.
                Select Case Datos_Compe.idDeporte
                    Case 1, 101 'Futbol
                        sLinea &= " NG=" & Chr(34) & Trim(iGolesToUpdate) & Chr(34)         'Num goles en el partido
                        sLinea &= " NT=" & Chr(34) & Trim(iTarjetasToUpdate) & Chr(34)      'Num tarjetas del partido
                        sLinea &= " PL=" & Chr(34) & Trim((dtTabla.Rows(i).Item("PenLoc"))) & Chr(34) 'Resultado Penaltis. Local
                        sLinea &= " PV=" & Chr(34) & Trim((dtTabla.Rows(i).Item("PenVis"))) & Chr(34) 'Resultado Penaltis. Visitante
                    Case Else
                End Select

                sLinea &= " EST=" & Chr(34) & ANSI_To_UTF8(Trim((dtTabla.Rows(i).Item("nbEstadio")))) & Chr(34) 'Nombre del Estadio

                sLinea &= " IDPAR=" & Chr(34) & Trim(dtTabla.Rows(i).Item("idCal")) & Chr(34)

                ' For the listed sport codes CORL and CORV are empty; every other code looks up
                ' both teams through Get_Datos_Equipos and writes their abrEquipo field.
                Select Case Datos_Compe.idDeporte
                    Case 12, 112, 212, 19, 119, 219, 72, 172, 272 ' Baloncesto, Futbol sala
                        sLinea &= " CORL=" & Chr(34) & Chr(34)
                        sLinea &= " CORV=" & Chr(34) & Chr(34)
                    Case Else
                        tEquLoc = Get_Datos_Equipos(dtTabla.Rows(i).Item("idLoc"))
                        tEquVis = Get_Datos_Equipos(dtTabla.Rows(i).Item("idVis"))
                        sLinea &= " CORL=" & Chr(34) & ANSI_To_UTF8(tEquLoc.abrEquipo) & Chr(34)
                        sLinea &= " CORV=" & Chr(34) & ANSI_To_UTF8(tEquVis.abrEquipo) & Chr(34)
                End Select

                With dtTabla.Rows(i)

                    ' GSDirecto 0 writes CP only when GsFicha is set and positive; values 1 to 3
                    ' always call GetCodigoPartido. Values 1 and 3 set GD to 1, only 3 sets GDN to
                    ' 1, and any other value writes none of GD, GDN or CP.
                    Select Case .Item("GSDirecto")
                        Case 0                                                      'Partido Normal
                            sLinea &= " GD=" & Chr(34) & "0" & Chr(34)
                            sLinea &= " GDN=" & Chr(34) & "0" & Chr(34)
                            If Not IsDBNull(.Item("GsFicha")) AndAlso .Item("GsFicha") > 0 Then
                                sLinea &= " CP=" & Chr(34) & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, dtTabla.Rows(i)) & Chr(34)
                            Else
                                sLinea &= " CP=" & Chr(34) & Chr(34)
                            End If
                        Case 1                                      'Local en directo y visitante pendiente
                            sLinea &= " GD=" & Chr(34) & "1" & Chr(34)
                            sLinea &= " GDN=" & Chr(34) & "0" & Chr(34)
                            sLinea &= " CP=" & Chr(34) & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, dtTabla.Rows(i)) & Chr(34)
                        Case 2                                      'Local pendiente y visitante en directo
                            sLinea &= " GD=" & Chr(34) & "0" & Chr(34)
                            sLinea &= " GDN=" & Chr(34) & "0" & Chr(34)
                            sLinea &= " CP=" & Chr(34) & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, dtTabla.Rows(i)) & Chr(34)
                        Case 3                                      'Local en directo y visitante en directo
                            sLinea &= " GD=" & Chr(34) & "1" & Chr(34)
                            sLinea &= " GDN=" & Chr(34) & "1" & Chr(34)
                            sLinea &= " CP=" & Chr(34) & GetCodigoPartido(Datos_Compe.idCompe, Datos_Compe.idDeporte, dtTabla.Rows(i)) & Chr(34)
                    End Select

                End With

                ' Only competition type 2 matches without a group get CON2 and CODG. Clf L or V
                ' takes the home or visiting team's name and id; any other Clf value is written as
                ' CON2 text with an empty CODG.
                Select Case Datos_Compe.idTipoCompe
                    Case 2
                        If Trim(sCodigoPartido) = "" Then
                            sLinea &= " CON2=" & Chr(34)
                            Select Case Trim(dtTabla.Rows(i).Item("Clf"))
                                Case "L"
                                    sLinea &= ANSI_To_UTF8(Trim(dtTabla.Rows(i).Item("nbLoc"))) : sLinea &= Chr(34)
                                    sLinea &= " CODG=" & Chr(34) : sLinea &= Trim(dtTabla.Rows(i).Item("idLoc")) : sLinea &= Chr(34)
                                Case "V"
                                    sLinea &= ANSI_To_UTF8(Trim(dtTabla.Rows(i).Item("nbVis"))) : sLinea &= Chr(34)
                                    sLinea &= " CODG=" & Chr(34) : sLinea &= Trim(dtTabla.Rows(i).Item("idVis")) : sLinea &= Chr(34)

                                Case Else
                                    If Not IsDBNull(dtTabla.Rows(i).Item("Clf")) Then
                                        sLinea &= ANSI_To_UTF8(Trim(dtTabla.Rows(i).Item("Clf")))
                                    End If
                                    sLinea &= Chr(34)
                                    sLinea &= " CODG=" & Chr(34) : sLinea &= Chr(34)
                            End Select
                            '
                            '- Si es partido de vuelta, envia los goles del partido de ida
                            '
                            If Datos_JOR.idJor > 1 And iTipoFase = 2 Then

                                ' Reset before the lookup because Get_Resultado_Partido_Ida leaves
                                ' both values untouched when its query fails.
                                iGolesLocFG = 0 : iGolesVisFG = 0
                                Get_Resultado_Partido_Ida(dtTabla.Rows(i).Item("idLoc"), dtTabla.Rows(i).Item("idVis"), iGolesLocFG, iGolesVisFG)

                                sLinea &= " IGL=" & Chr(34) & Trim(iGolesLocFG) & Chr(34)
                                sLinea &= " IGV=" & Chr(34) & Trim(iGolesVisFG) & Chr(34)
                            End If

                        End If
                End Select

                ' A null GsFicha writes 0; otherwise its trimmed value is written.
                If Not IsDBNull(dtTabla.Rows(i).Item("GSFicha")) Then
                    If Err.Number <> 0 Then
                        sLinea &= " GF=" & Chr(34) & "0" & Chr(34)             'Visible en la Ficha On Line
                    Else
                        sLinea &= " GF=" & Chr(34) & Trim(dtTabla.Rows(i).Item("GsFicha")) & Chr(34)             'Visible en la Ficha On Line

                    End If
                Else
                    sLinea &= " GF=" & Chr(34) & "0" & Chr(34)
                End If

                ' Only state 7 looks up HF through CRR_Sacar_Hora_Fin_Partido; all other states
                ' write an empty HF.
                If dtTabla.Rows(i).Item("idEstado") = 7 Then
                    sLinea &= " HF=" & Chr(34) & CRR_Sacar_Hora_Fin_Partido(dtTabla.Rows(i).Item("idCal")) & Chr(34) 'Hora 'hh.mm'
                Else
                    sLinea &= " HF=" & Chr(34) & Chr(34)
                End If

                ' Both country attributes come from PaisLoc: the trimmed text itself and its
                ' Get_Pais_COI code; a null writes both empty. The visiting side below follows the
                ' same rule.
                If Not IsDBNull(dtTabla.Rows(i).Item("PaisLoc")) Then
                    sLinea &= " PAISL=" & Chr(34) & ANSI_To_UTF8(Trim(dtTabla.Rows(i).Item("PaisLoc"))) & Chr(34)             'Pais local
                    sLinea &= " PACOIL=" & Chr(34) & ANSI_To_UTF8(Get_Pais_COI(Trim(dtTabla.Rows(i).Item("PaisLoc")))) & Chr(34)             'Pais local
                Else
                    sLinea &= " PAISL=" & Chr(34) & Chr(34)             'Pais local
                    sLinea &= " PACOIL=" & Chr(34) & Chr(34)             'Pais local
                End If

                If Not IsDBNull(dtTabla.Rows(i).Item("PaisVis")) Then
                    sLinea &= " PAISV=" & Chr(34) & ANSI_To_UTF8(Trim(dtTabla.Rows(i).Item("PaisVis"))) & Chr(34)             'Pais Visitante
                    sLinea &= " PACOIV=" & Chr(34) & ANSI_To_UTF8(Get_Pais_COI(Trim(dtTabla.Rows(i).Item("PaisVis")))) & Chr(34)             'Pais Visitante
                Else
                    sLinea &= " PAISV=" & Chr(34) & Chr(34)             'Pais Visitante
                    sLinea &= " PACOIV=" & Chr(34) & Chr(34)             'Pais Visitante
                End If
                If Not IsDBNull(dtTabla.Rows(i).Item("idEstadio")) Then
                    sLinea &= " NES=" & Chr(34) & Trim(dtTabla.Rows(i).Item("idEstadio")) & Chr(34)    'Numero de estadio
                Else
                    sLinea &= " NES=" & Chr(34) & Chr(34)    'Numero de estadio
                End If

                ' Get_Arbitros_Partido fills the shared Datos_Arbitros array, and only element 0
                ' is written as ARB and NAR.
                Select Case Datos_Compe.idDeporte
                    Case 1, 101 'Futbol
                        Call Get_Arbitros_Partido(dtTabla.Rows(i).Item("idCal"))
                        sLinea &= " ARB=" & Chr(34) & ANSI_To_UTF8(Datos_Arbitros(0).nbArbitro) & Chr(34)            'Arbitro principal
                        sLinea &= " NAR=" & Chr(34) & Trim(Datos_Arbitros(0).idArbitro) & Chr(34)
                End Select

                ' For sport codes 1 and 101 the minute is worked out from the event log by
                ' CRR_Sacar_Minuto_Partido, and only for started matches. Other codes copy the
                ' stored Minuto column, blank when it is null.
                Select Case Datos_Compe.idDeporte
                    Case 1, 101 'Futbol
                        If dtTabla.Rows(i).Item("idEstado") <> 0 Then
                            sLinea &= " MIN=" & Chr(34) & Trim(CRR_Sacar_Minuto_Partido(dtTabla.Rows(i).Item("idCal"), dtTabla.Rows(i).Item("idEstado"))) & Chr(34)
                        Else
                            sLinea &= " MIN=" & Chr(34) & Chr(34)
                        End If
                    Case Else
                        If Not IsDBNull(dtTabla.Rows(i).Item("Minuto")) Then
                            sLinea &= " MIN=" & Chr(34) & Trim(dtTabla.Rows(i).Item("Minuto")) & Chr(34)
                        Else
                            sLinea &= " MIN=" & Chr(34) & Chr(34)
                        End If
                End Select

                If Not IsDBNull(dtTabla.Rows(i).Item("FechaUTC")) Then
                    sLinea &= " TUTC=" & Chr(34) & ANSI_To_UTF8(Trim(dtTabla.Rows(i).Item("FechaUTC"))) & Chr(34)             'Fecha
                Else
                    sLinea &= " TUTC=" & Chr(34) & Chr(34)          'Fecha
                End If

                If Not IsDBNull(dtTabla.Rows(i).Item("DesUTC")) Then
                    sLinea &= " DTL=" & Chr(34) & ANSI_To_UTF8(Trim(dtTabla.Rows(i).Item("DesUTC"))) & Chr(34)
                Else
                    sLinea &= " DTL=" & Chr(34) & Chr(34)
                End If

                ' A null external match id writes -1 instead of an empty value.
                If Not IsDBNull(dtTabla.Rows(i).Item("idCalElvitra")) Then
                    sLinea &= " WIDPAR=" & Chr(34) & ANSI_To_UTF8(Trim(dtTabla.Rows(i).Item("idCalElvitra"))) & Chr(34)
                Else
                    sLinea &= " WIDPAR=" & Chr(34) & "-1" & Chr(34)
                End If

                ' The list is stored with a comma at each end, and Mid from position 2 for length
                ' minus 2 strips both, so ',5,7,' becomes '5,7'.
                sLinea &= " CTVS=" & Chr(34) & Mid(Trim(dtTabla.Rows(i).Item("idsTelevisiones")), 2, Len(dtTabla.Rows(i).Item("idsTelevisiones")) - 2) & Chr(34)

                ' The RE tag is left open so that the child elements written below nest inside it
                ' before the closing tag.
                sLinea &= ">"
                streamWriter.WriteLine("" & vbTab & vbTab & sLinea)

                '
                '- Almacenar goles 
                '

                Select Case Datos_Compe.idDeporte
                    ' Sport codes 1 and 101 write GOL and then TAR children, each only when its
                    ' count is non-zero. Every other code always writes an RCTOS block, even when
                    ' it holds no period rows.
                    Case 1, 101 'Futbol
                        If iGolesToUpdate <> 0 Then
                            Call CRR_Seccion_Goles_Tarjetas("G", dtTabla.Rows(i).Item("idCal"), dtTabla.Rows(i).Item("idLoc"), dtTabla.Rows(i).Item("idVis"))
                        End If
                        If iTarjetasToUpdate <> 0 Then
                            Call CRR_Seccion_Goles_Tarjetas("T", dtTabla.Rows(i).Item("idCal"), dtTabla.Rows(i).Item("idLoc"), dtTabla.Rows(i).Item("idVis"))
                        End If
                    Case Else
                        Call CRR_Seccion_Partes_Cuartos(dtTabla.Rows(i))
                End Select

                streamWriter.WriteLine("" & vbTab & vbTab & "</RE>")

            Next

        Next

    End Function
    ''' <summary>
    ''' Writes GOL children (sTipo G) or TAR children (sTipo T) for one match from its event rows. A
    ''' query failure is only logged and writes no children, but the caller still closes the RE
    ''' element.
    ''' </summary>
    Sub CRR_Seccion_Goles_Tarjetas(ByVal sTipo As String, ByVal idCal As Integer, ByVal idLoc As Integer, ByVal idVis As Integer)

        Dim bGolTarPart As Boolean
        Dim iRes As Short
        Dim Min As Short
        Dim dtTabla As DataTable
        Dim sPartidos As String
        Dim dadButSesion As OdbcDataAdapter
        Dim iLoc As Short
        Dim iVis As Short
        Dim oError As Exception
        Dim sLineaGol As String

        ' Only event codes below 5 with state 0 are read. Ordering by part and then minute lets
        ' the running score below follow match time.
        sPartidos = "SELECT * FROM Carrusel CRR"
        sPartidos = sPartidos & " WHERE idCompe = " & Trim(Datos_Param.iCom)
        sPartidos = sPartidos & "   AND idCal   = " & Trim(idCal)
        sPartidos = sPartidos & " AND idEstado = 0"
        sPartidos = sPartidos & " AND idAccion < " & Trim(5)
        sPartidos = sPartidos & " ORDER BY Parte, Minuto"

        dtTabla = New DataTable
        Try
            dadButSesion = New OdbcDataAdapter(sPartidos, odbcMysql) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
        Catch ex As Exception
            oError = ex
            WriteLog(oError.ToString)
            Exit Sub
        End Try
        dadButSesion = Nothing

        iRes = 0
        iLoc = 0 : iVis = 0
        ' The loop variable iGST is not declared in this routine; CRR_Sacar_Numero_Goles_Tarjetas
        ' uses the same name.
        For iGST = 0 To dtTabla.Rows.Count - 1

            sLineaGol = ""
            ' The running score counts every goal-type event (codes 1, 3 and 4) for the team given
            ' in idEquipo, including in card mode, so each TAR line also carries the score at that
            ' moment.
            Select Case dtTabla.Rows(iGST).Item("idAccion")
                Case 1, 4, 3 'Marcado gol,  gol anulado, gol en propia puerta
                    Select Case dtTabla.Rows(iGST).Item("idEquipo")
                        Case idLoc
                            iLoc = iLoc + 1
                        Case idVis
                            iVis = iVis + 1
                    End Select
            End Select

            bGolTarPart = False
            ' In G mode codes 1, 3 and 4 are written; in T mode only code 2 is written.
            Select Case sTipo
                Case "G"
                    Select Case dtTabla.Rows(iGST).Item("idAccion")
                        Case 1, 4, 3 'Marcado gol,  gol anulado, gol en propia puerta
                            bGolTarPart = True
                    End Select
                Case "T"
                    If dtTabla.Rows(iGST).Item("idAccion") = 2 Then
                        bGolTarPart = True
                    End If
            End Select

            If bGolTarPart Then
                ' IDs count only the events written in this mode, starting at 1, so the goal and
                ' card lists of one match each start from 1.
                iRes = iRes + 1

                Select Case sTipo
                    Case "G"
                        sLineaGol = "<GOL ID=" & Chr(34) & Trim(iRes) & Chr(34)
                    Case "T"
                        sLineaGol = "<TAR ID=" & Chr(34) & Trim(iRes) & Chr(34)

                End Select

                sLineaGol &= " ML=" & Chr(34) & Trim(iLoc) & Chr(34)
                sLineaGol &= " MV=" & Chr(34) & Trim(iVis) & Chr(34)
                sLineaGol &= " PA=" & Chr(34) & Trim(dtTabla.Rows(iGST).Item("Parte")) & Chr(34)

                ' The minute is made absolute per part. Part 1 is capped at 45; part 2 adds 45 and
                ' is capped at 90, so minute 12 gives 57 and minute 47 gives 90; part 3 adds 90
                ' and is capped at 105; any other part adds 105.
                Select Case dtTabla.Rows(iGST).Item("Parte")
                    Case 1
                        If dtTabla.Rows(iGST).Item("Minuto") > 45 Then
                            Min = 45
                        Else
                            Min = dtTabla.Rows(iGST).Item("Minuto")
                        End If
                    Case 2
                        If dtTabla.Rows(iGST).Item("Minuto") > 45 Then
                            Min = 90
                        Else
                            Min = dtTabla.Rows(iGST).Item("Minuto") + 45
                        End If
                    Case 3
                        If dtTabla.Rows(iGST).Item("Minuto") > 15 Then
                            Min = 105
                        Else
                            Min = dtTabla.Rows(iGST).Item("Minuto") + 90
                        End If
                    Case Else
                        Min = dtTabla.Rows(iGST).Item("Minuto") + 105
                End Select

                sLineaGol &= " MI=" & Chr(34) & Trim(Min) & Chr(34)

                sLineaGol &= " JU=" & Chr(34) & ANSI_To_UTF8(Trim(dtTabla.Rows(iGST).Item("nbJugador"))) & Chr(34)
                ' TI is 2 for code 3, 1 for code 4 and 0 for everything else, which includes card
                ' events.
                Select Case dtTabla.Rows(iGST).Item("idAccion")
                    Case 3
                        sLineaGol &= " TI=" & Chr(34) & "2" & Chr(34)
                    Case 4
                        sLineaGol &= " TI=" & Chr(34) & "1" & Chr(34)
                    Case Else
                        sLineaGol &= " TI=" & Chr(34) & "0" & Chr(34)
                End Select

                ' The team code is padded to four digits and the player code to five.
                sLineaGol &= " CE=" & Chr(34) & String.Format("{0:0000}", dtTabla.Rows(iGST).Item("idEquipo")) & Chr(34)
                sLineaGol &= " CJ=" & Chr(34) & String.Format("{0:00000}", dtTabla.Rows(iGST).Item("idJugador")) & Chr(34)

                ' A null shirt number and a zero both write an empty DJ attribute.
                If IsDBNull(dtTabla.Rows(iGST).Item("Dorsal")) Then
                    sLineaGol &= " DJ=" & Chr(34) & Chr(34)
                Else
                    If dtTabla.Rows(iGST).Item("Dorsal") = 0 Then
                        sLineaGol &= " DJ=" & Chr(34) & Chr(34)
                    Else
                        sLineaGol &= " DJ=" & Chr(34) & Trim(dtTabla.Rows(iGST).Item("Dorsal")) & Chr(34)
                    End If

                End If

                sLineaGol &= ">"
                Select Case sTipo
                    Case "G"
                        sLineaGol &= "</GOL>"
                    Case "T"
                        sLineaGol &= "</TAR>"
                End Select

                streamWriter.WriteLine("" & vbTab & vbTab & vbTab & sLineaGol)

            End If

        Next

        dtTabla = Nothing

    End Sub
    ''' <summary>
    ''' Writes the RCTOS block for non-goal sports from the period columns ResL1 to ResL9 and ResV1
    ''' to ResV9 of the match row.
    ''' </summary>
    Sub CRR_Seccion_Partes_Cuartos(ByVal aRow As DataRow)

        sLinea = "<RCTOS>"
        streamWriter.WriteLine("" & vbTab & vbTab & vbTab & sLinea)
        ' The loop stops at the first null home period. Blank periods and those scored 0-0 are
        ' skipped but do not stop it. For example, periods 20-18, 0-0 and then a null give one RC
        ' line with ID 1.
        For i = 1 To 9
            If Not IsDBNull(aRow.Item("ResL" & Trim(i))) Then
                If Not Trim(aRow.Item("ResL" & Trim(i))) = "" Then
                    ' A period counts as empty only when both sides are 0; a 0-3 period is still
                    ' written.
                    If aRow.Item("ResL" & Trim(i)) = 0 And aRow.Item("ResV" & Trim(i)) = 0 Then
                    Else
                        sLinea = "<RC ID=" & Chr(34) & Trim(i) & Chr(34)
                        sLinea &= " MLC=" & Chr(34) & Trim(aRow.Item("ResL" & Trim(i))) & Chr(34)
                        sLinea &= " MLV=" & Chr(34) & Trim(aRow.Item("ResV" & Trim(i))) & Chr(34)
                        sLinea &= "></RC>"
                        streamWriter.WriteLine("" & vbTab & vbTab & vbTab & vbTab & sLinea)
                    End If
                End If
            Else
                Exit For

            End If
        Next
        sLinea = "</RCTOS>"
        streamWriter.WriteLine("" & vbTab & vbTab & vbTab & sLinea)

    End Sub

    ''' <summary>
    ''' Returns the first-leg score of a tie through the ByRef arguments, seen from the current home
    ''' team. When the query fails the arguments keep their incoming values.
    ''' </summary>
    Sub Get_Resultado_Partido_Ida(ByVal idLoc As Integer,
                                  ByVal idVis As Integer,
                                  ByRef iGolesLoc As Short,
                                  ByRef iGolesVis As Short)

        Dim oError As Exception
        Dim dtTabla As DataTable
        Dim dadButSesion As OdbcDataAdapter

        Dim sSql As String

        ' The first leg is taken as round 1 of the same phase with home and visiting teams
        ' swapped.
        sSql = "SELECT ResLoc, ResVis FROM Calendario "
        sSql &= " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sSql &= "   AND CodFase = " & Trim(Datos_JOR.idFas)
        sSql &= "   AND Jornada = 1 "
        sSql &= "   AND idLoc   = " & Trim(idVis)
        sSql &= "   AND idVis   = " & Trim(idLoc)

        dtTabla = New DataTable
        Try
            dadButSesion = New OdbcDataAdapter(sSql, odbcMysql) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
        Catch ex As Exception
            oError = ex
            WriteLog(oError.ToString)
            Exit Sub
        End Try
        dadButSesion = Nothing

        ' The columns are swapped back. If B hosted A in round 1 and won 2-1, the current A-B
        ' match gets iGolesLoc 1 and iGolesVis 2.
        If dtTabla.Rows.Count > 0 Then
            iGolesLoc = dtTabla.Rows(0).Item("ResVis")
            iGolesVis = dtTabla.Rows(0).Item("ResLoc")
        Else
            iGolesVis = 0
            iGolesLoc = 0
        End If
        dtTabla = Nothing

    End Sub
    ''' <summary>
    ''' Adds to the caller's goal and card counters for one match from event codes 1, 2, 3 and 4
    ''' with state 0. The counters are added to and never reset here, and are left as they were when
    ''' the query fails.
    ''' </summary>
    Sub CRR_Sacar_Numero_Goles_Tarjetas(ByVal idCal As Integer, ByRef iNroGol As Short, ByRef iNroTar As Short)

        Dim dtTabla As DataTable
        Dim sPartidos As String
        Dim dadButSesion As OdbcDataAdapter
        Dim oError As Exception

        sPartidos = "SELECT * FROM Carrusel "
        sPartidos = sPartidos & " WHERE idCompe = " & Trim(Datos_Param.iCom)
        sPartidos = sPartidos & "   AND idCal   = " & Trim(idCal)
        sPartidos = sPartidos & "   AND idAccion IN(" & Trim(1) & "," & Trim(3) & "," & Trim(4) & "," & Trim(2) & ")"
        sPartidos = sPartidos & "   AND idEstado = 0"


        dtTabla = New DataTable
        Try
            dadButSesion = New OdbcDataAdapter(sPartidos, odbcMysql) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
        Catch ex As Exception
            oError = ex
            WriteLog(oError.ToString)
            Exit Sub
        End Try
        dadButSesion = Nothing

        ' Code 2 counts as a card; the other three codes admitted by the query each count as a
        ' goal.
        For iGST = 0 To dtTabla.Rows.Count - 1

            Select Case dtTabla.Rows(iGST).Item("idAccion")
                Case 2  'Si es tarjeta
                    iNroTar = iNroTar + 1
                Case Else
                    iNroGol = iNroGol + 1
            End Select
        Next

        dtTabla = Nothing

    End Sub
    ''' <summary>
    ''' Returns the real time of a match's event code 1007 as hh:mm, for example 2134 becomes 21:34.
    ''' It returns an empty string when no such event exists or the query fails.
    ''' </summary>
    Function CRR_Sacar_Hora_Fin_Partido(ByVal idCal As Integer) As String

        Dim oError As Exception
        Dim sSql As String
        Dim dtTabla As DataTable
        Dim dadButSesion As OdbcDataAdapter

        CRR_Sacar_Hora_Fin_Partido = ""

        sSql = "SELECT HoraReal FROM Carrusel "
        sSql = sSql & " WHERE idCompe = " & Trim(Datos_Param.iCom)
        sSql = sSql & "   AND idCal   = " & Trim(idCal)
        sSql = sSql & "   AND idAccion = " & Trim(1007)
        dtTabla = New DataTable
        Try
            dadButSesion = New OdbcDataAdapter(sSql, odbcMysql) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
        Catch ex As Exception
            oError = ex
            WriteLog(oError.ToString)
            Exit Function
        End Try

        dadButSesion = Nothing
        If dtTabla.Rows.Count > 0 Then
            ' Without ORDER BY, when there are several 1007 rows the first row returned by the
            ' server is used.
            CRR_Sacar_Hora_Fin_Partido = Mid(Trim(dtTabla.Rows(0).Item("HoraReal")), 1, 2) & ":" & Mid(Trim(dtTabla.Rows(0).Item("HoraReal")), 3, 2)
        Else
            CRR_Sacar_Hora_Fin_Partido = ""
        End If
        dtTabla = Nothing

    End Function
    ''' <summary>
    ''' Works out a live minute as text from the event log. It takes the larger of the elapsed clock
    ''' time and the last logged event, then caps it around the breaks. On a query failure it jumps
    ''' to Salir and returns an empty string.
    ''' </summary>
    Function CRR_Sacar_Minuto_Partido(ByVal idCal As Integer, ByVal iEstadoCal As Short) As String

        Dim oError As Exception
        Dim sSql As String
        Dim dtTabla As DataTable
        Dim dadButSesion As OdbcDataAdapter
        Dim Min As Short
        Dim iUltMin As Short
        Dim iMinuto As Short
        Dim iHInf As Short
        Dim iMInf As Short
        Dim iHSup As Short
        Dim iMSup As Short
        Dim sHInf As String
        Dim sHSup As String
        Dim sMin As String

        CRR_Sacar_Minuto_Partido = ""

        ' The first query finds the latest event by part and minute (codes below 500). Its
        ' absolute minute, iUltMin, is a floor for the computed minute.
        sSql = "SELECT * FROM Carrusel "
        sSql = sSql & " WHERE idCompe = " & Trim(Datos_Param.iCom)
        sSql = sSql & "   AND idCal   = " & Trim(idCal)
        sSql = sSql & "   AND idEstado = 0"
        sSql = sSql & "   AND idAccion < 500"
        sSql = sSql & " ORDER BY Parte DESC, Minuto DESC "

        dtTabla = New DataTable
        Try
            dadButSesion = New OdbcDataAdapter(sSql, odbcMysql) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
        Catch ex As Exception
            oError = ex
            WriteLog(oError.ToString)
            GoTo Salir
        End Try

        dadButSesion = Nothing

        If dtTabla.Rows.Count = 0 Then
            iUltMin = 0
        Else
            ' Same per-part mapping as the goal lines: part 2 minute 30 gives 75, and part 1
            ' minute 50 is capped at 45.
            Select Case dtTabla.Rows(0).Item("Parte")
                Case 1
                    If dtTabla.Rows(0).Item("Minuto") > 45 Then
                        iUltMin = 45
                    Else
                        iUltMin = dtTabla.Rows(0).Item("Minuto")
                    End If
                Case 2
                    If dtTabla.Rows(0).Item("Minuto") > 45 Then
                        iUltMin = 90
                    Else
                        iUltMin = dtTabla.Rows(0).Item("Minuto") + 45
                    End If
                Case 3
                    If dtTabla.Rows(0).Item("Minuto") > 15 Then
                        iUltMin = 105
                    Else
                        iUltMin = dtTabla.Rows(0).Item("Minuto") + 90
                    End If
                Case Else
                    iUltMin = dtTabla.Rows(0).Item("Minuto") + 105
            End Select
        End If
        dtTabla = Nothing

        ' The second query reads the timing events (codes above 1000) in ascending code order, so
        ' higher codes processed later override the bounds set by lower ones.
        sSql = "SELECT * FROM Carrusel "
        sSql = sSql & " WHERE idCompe = " & Trim(Datos_Param.iCom)
        sSql = sSql & "   AND idCal   = " & Trim(idCal)
        sSql = sSql & "   AND idEstado = 0"
        sSql = sSql & "   AND idAccion > 1000 "
        sSql = sSql & " ORDER BY idAccion "

        dtTabla = New DataTable
        Try
            dadButSesion = New OdbcDataAdapter(sSql, odbcMysql) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
        Catch ex As Exception
            oError = ex
            WriteLog(oError.ToString)
            GoTo Salir
        End Try

        dadButSesion = Nothing
        ' Codes 1001 and 1003 set the lower bound from HoraReal and the upper bound from the
        ' current local time; 1003 also starts the count at 46 instead of 0. Codes 1002 and 1007
        ' replace only the upper bound with their own HoraReal.
        For iC = 0 To dtTabla.Rows.Count - 1

            Select Case dtTabla.Rows(iC).Item("idAccion")
                Case 1001
                    iHInf = Mid(dtTabla.Rows(iC).Item("HoraReal"), 1, 2)
                    iMInf = Mid(dtTabla.Rows(iC).Item("HoraReal"), 3, 2)

                    iHSup = CShort(DateAndTime.Hour(DateAndTime.TimeOfDay))
                    iMSup = CShort(DateAndTime.Minute(DateAndTime.TimeOfDay))

                    sHInf = dtTabla.Rows(iC).Item("HoraReal")
                    iMinuto = 0
                Case 1003
                    iHInf = Mid(dtTabla.Rows(iC).Item("HoraReal"), 1, 2)
                    iMInf = Mid(dtTabla.Rows(iC).Item("HoraReal"), 3, 2)

                    iHSup = CShort(DateAndTime.Hour(DateAndTime.TimeOfDay))
                    iMSup = CShort(DateAndTime.Minute(DateAndTime.TimeOfDay))

                    iMinuto = 46
                Case 1002
                    iHSup = Mid(dtTabla.Rows(iC).Item("HoraReal"), 1, 2)
                    iMSup = Mid(dtTabla.Rows(iC).Item("HoraReal"), 3, 2)

                    sHSup = dtTabla.Rows(iC).Item("HoraReal")
                Case 1007
                    iHSup = Mid(dtTabla.Rows(iC).Item("HoraReal"), 1, 2)
                    iMSup = Mid(dtTabla.Rows(iC).Item("HoraReal"), 3, 2)

                    sHSup = dtTabla.Rows(iC).Item("HoraReal")

            End Select

        Next
        dtTabla = Nothing

        ' The elapsed minutes are the difference of the two hh:mm times. For example, 1003 at 2105
        ' with the clock at 21:30 gives 46 + 25 = 71. With no timing events both bounds stay 0 and
        ' only the base count remains.
        Min = ((iHSup * 60) + iMSup) - ((iHInf * 60) + iMInf)
        iMinuto = iMinuto + Min

        ' A last event later than the clock estimate moves the minute one past it: an estimate of
        ' 71 with the last event at 75 gives 76.
        If iUltMin > iMinuto Then
            iMinuto = iUltMin + 1
        End If

        ' The plain value is captured here. The two state cases below replace it only when their
        ' capped minute passes 45 or 90; every other state returns this plain value.
        sMin = Trim(iMinuto)

        ' For state 2 the minute is held between 45 and 48 and the event floor is applied again;
        ' 50 is capped to 48 and written as 45+3.
        Select Case iEstadoCal
            Case 2  'Sacar minuto desde la HR del descanso 
                If iMinuto < 45 Then
                    iMinuto = 45
                End If
                If iMinuto > 48 Then
                    iMinuto = 48
                End If

                If iUltMin > iMinuto Then
                    iMinuto = iUltMin + 1
                End If

                If iMinuto > 45 Then
                    sMin = "45+" & Trim(iMinuto - 45)
                End If

            ' For state 7 the minute is held between 90 and 96 the same way; 93 is written as
            ' 90+3.
            Case 7
                If iMinuto < 90 Then
                    iMinuto = 90
                End If
                If iMinuto > 96 Then
                    iMinuto = 96
                End If

                If iUltMin > iMinuto Then
                    iMinuto = iUltMin + 1
                End If

                If iMinuto > 90 Then
                    sMin = "90+" & Trim(iMinuto - 90)
                End If

        End Select
        CRR_Sacar_Minuto_Partido = sMin
Salir:

    End Function

    ''' <summary>
    ''' Returns 1 when the round, under the same competition-type filters as the match query, has
    ''' any non-excluded match dated other than Datos_JOR.sFec, otherwise 0. It also returns 0 when
    ''' the query fails.
    ''' </summary>
    Function CRR_Sacar_Numero_Fechas_Distintas() As Short

        Dim oError As Exception
        Dim sSql As String
        Dim dtTabla As DataTable
        Dim dadButSesion As OdbcDataAdapter

        CRR_Sacar_Numero_Fechas_Distintas = 0

        sSql = "SELECT Count(*) FROM Calendario "

        sSql = sSql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        Select Case Datos_Compe.idTipoCompe
            Case 1, 4
                sSql = sSql & " AND Jornada    = " & Trim(Datos_JOR.idJor)
            Case 2, 6, 11
                sSql = sSql & " AND CodFase = " & Trim(Datos_JOR.idFas)
                sSql = sSql & " AND Jornada = " & Trim(Datos_JOR.idJor)
        End Select

        sSql = sSql & " AND Fecha <> ?"
        sSql = sSql & " AND idEstado <> 100"

        dtTabla = New DataTable

        Try
            dadButSesion = New OdbcDataAdapter(sSql, odbcMysql) : dadButSesion.SelectCommand.Parameters.AddWithValue("Fecha", Trim(Datos_JOR.sFec)) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
        Catch ex As Exception
            oError = ex
            WriteLog(oError.ToString)
            Exit Function
        End Try

        dadButSesion = Nothing

        If dtTabla.Rows.Count > 0 Then
            If Not IsDBNull(dtTabla.Rows(0).Item(0)) Then
                If dtTabla.Rows(0).Item(0) > 0 Then
                    CRR_Sacar_Numero_Fechas_Distintas = 1
                End If
            End If
        End If

        dtTabla = Nothing

    End Function
    ''' <summary>
    ''' Decides the phase, round and date in Datos_JOR. It starts from Datos_Param and tries
    ''' progressively looser calendar lookups, each of which overwrites Datos_JOR when it finds a
    ''' match. It returns 0 on the first hit and -2010 when none applies.
    ''' </summary>
    Function CRR_Sacar_datos_Jornada() As Short

        Dim bRes As Boolean

        CRR_Sacar_datos_Jornada = -2010

        ' Every lookup below reads and may overwrite Datos_JOR, never Datos_Param.
        Datos_JOR.idJor = Datos_Param.idJor
        Datos_JOR.idFas = Datos_Param.idFas
        Datos_JOR.sFec = Datos_Param.sFecCrr

        '
        '- Comprobar partidos con todos los parametros
        '

        bRes = CRR_Comprobar_Partidos_Con_Parametros_Todos(Datos_JOR.idFas, Datos_JOR.idJor, Datos_JOR.sFec)
        ' An exact hit on phase, round and date keeps the requested values unchanged.
        If bRes Then
            '
            '- Formato Crr
            '
            CRR_Sacar_datos_Jornada = 0
            Exit Function
        Else
            ' With only a date given, any match of the competition on that date supplies phase and
            ' round.
            If Datos_JOR.idJor = 0 And Datos_JOR.idFas = 0 And Not Trim(Datos_JOR.sFec) = "" Then
                bRes = CRR_Comprobar_Partidos_Con_Parametros_Fecha(Datos_JOR.sFec)
                If bRes Then
                    CRR_Sacar_datos_Jornada = 0
                    Exit Function
                End If
            End If
        End If

        '
        '- Trabajamos sin fecha.
        '
        If Trim(Datos_JOR.sFec) = "" Then
            '
            '- Primera Fase (Regular) del año en Juego
            '
            Select Case Datos_Compe.idTipoCompe
                ' For league types 1 and 4 with a round but no date, a started match (states 1 to
                ' 7) of that phase and round supplies the date.
                Case 1, 4 'Ligas
                    If Datos_JOR.idJor > 0 Then
                        bRes = CRR_Comprobar_Partidos_Sin_Parametros_Fecha(Datos_JOR.idFas, Datos_JOR.idJor)
                        If bRes Then
                            CRR_Sacar_datos_Jornada = 0
                            Exit Function
                        End If
                    End If
                ' For cup types 2, 6 and 11 with a phase but no round, the latest-dated started
                ' match of the phase is used; with a round as well, the same lookup as for leagues
                ' applies.
                Case 2, 6, 11 'Copas + Fases Ida y vuelta
                    If Datos_JOR.idFas > 0 Then
                        Select Case Datos_JOR.idJor
                            Case 0 'Sacar el ultimo partido
                                bRes = CRR_Comprobar_Partidos_Con_Parametros_Fase(Datos_JOR.idFas)
                                If bRes Then
                                    CRR_Sacar_datos_Jornada = 0
                                    Exit Function
                                End If
                            Case Else
                                'Ha podido terminarse y quere ver el resultado final.
                                bRes = CRR_Comprobar_Partidos_Sin_Parametros_Fecha(Datos_JOR.idFas, Datos_JOR.idJor)
                                If bRes Then
                                    CRR_Sacar_datos_Jornada = 0
                                    Exit Function
                                End If
                        End Select

                    End If
            End Select
        End If
        ' Only a request with no phase, no round and no date falls back to the latest-dated
        ' started match of the whole competition; any other unmatched request keeps -2010.
        If Datos_JOR.idJor = 0 And Datos_JOR.idFas = 0 And Trim(Datos_JOR.sFec) = "" Then
            bRes = CRR_Comprobar_Partidos_Sin_Parametros()
            If bRes Then
                CRR_Sacar_datos_Jornada = 0
                Exit Function
            End If
        Else
            'Hemos fijado el codigo de la fase. Pueden estar ya todos los partidos finalizados.
        End If

    End Function
    ''' <summary>
    ''' True when at least one non-excluded match has exactly this phase, round and date. It is
    ''' False on no rows or on a query failure, and Datos_JOR is not changed.
    ''' </summary>
    Function CRR_Comprobar_Partidos_Con_Parametros_Todos(ByVal iFas As Short, ByVal iJor As Short, ByVal sFec As String) As Boolean

        Dim bRes As Boolean = False
        Dim sSql As String
        Dim dtTabla As DataTable
        Dim dadButSesion As OdbcDataAdapter
        Dim oError As Exception

        sSql = "SELECT * FROM Calendario "
        sSql = sSql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sSql = sSql & "   AND CodFase = " & Trim(iFas)
        sSql = sSql & "   AND Jornada = " & Trim(iJor)
        sSql = sSql & "   AND Fecha = ?"
        sSql = sSql & "   AND idEstado <> 100"

        dtTabla = New DataTable
        Try
            dadButSesion = New OdbcDataAdapter(sSql, odbcMysql) : dadButSesion.SelectCommand.Parameters.AddWithValue("Fecha", Trim(sFec)) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
        Catch ex As Exception
            oError = ex
            WriteLog(oError.ToString)
            Exit Function
        End Try

        dadButSesion = Nothing
        If dtTabla.Rows.Count > 0 Then
            bRes = True
        Else
            bRes = False
        End If
        dtTabla = Nothing

        Return bRes

    End Function
    ''' <summary>
    ''' Looks for a started match (states 1 to 7) in the phase and round. Without ORDER BY, the
    ''' first row returned by the server supplies phase, round and date. It is False on no rows or a
    ''' query failure.
    ''' </summary>
    Function CRR_Comprobar_Partidos_Sin_Parametros_Fecha(ByVal iFas As Short, ByVal iJor As Short) As Boolean

        Dim bRes As Boolean = False
        Dim sSql As String
        Dim dtTabla As DataTable
        Dim dadButSesion As OdbcDataAdapter
        Dim oError As Exception

        sSql = "SELECT * FROM Calendario "
        sSql = sSql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sSql = sSql & "   AND CodFase = " & Trim(iFas)
        sSql = sSql & "   AND Jornada = " & Trim(iJor)
        sSql = sSql & "   AND idEstado BETWEEN 1 AND 7"

        dtTabla = New DataTable
        Try
            dadButSesion = New OdbcDataAdapter(sSql, odbcMysql) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
        Catch ex As Exception
            oError = ex
            WriteLog(oError.ToString)
            Exit Function
        End Try

        dadButSesion = Nothing
        If dtTabla.Rows.Count > 0 Then
            Datos_JOR.idFas = dtTabla.Rows(0).Item("CodFase")
            Datos_JOR.idJor = dtTabla.Rows(0).Item("Jornada")
            Datos_JOR.sFec = dtTabla.Rows(0).Item("Fecha")
            bRes = True
        Else
            bRes = False
        End If
        dtTabla = Nothing

        Return bRes

    End Function
    ''' <summary>
    ''' Any match of the competition on that date, in any state, supplies phase, round and date from
    ''' the first row returned.
    ''' </summary>
    Function CRR_Comprobar_Partidos_Con_Parametros_Fecha(ByVal sFec As String) As Boolean

        Dim bRes As Boolean = False
        Dim sSql As String
        Dim dtTabla As DataTable
        Dim dadButSesion As OdbcDataAdapter
        Dim oError As Exception

        sSql = "SELECT * FROM Calendario"
        sSql = sSql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sSql = sSql & "   AND Fecha = ?"

        dtTabla = New DataTable
        Try
            dadButSesion = New OdbcDataAdapter(sSql, odbcMysql) : dadButSesion.SelectCommand.Parameters.AddWithValue("Fecha", sFec) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
        Catch ex As Exception
            oError = ex
            WriteLog(oError.ToString)
            Exit Function
        End Try

        dadButSesion = Nothing
        If dtTabla.Rows.Count > 0 Then
            Datos_JOR.idFas = dtTabla.Rows(0).Item("CodFase")
            Datos_JOR.idJor = dtTabla.Rows(0).Item("Jornada")
            Datos_JOR.sFec = dtTabla.Rows(0).Item("Fecha")
            bRes = True
        Else
            bRes = False
        End If
        dtTabla = Nothing

        Return bRes

    End Function
    ''' <summary>
    ''' Takes the latest-dated started match of the phase. Matches on the same date come in no
    ''' defined order.
    ''' </summary>
    Function CRR_Comprobar_Partidos_Con_Parametros_Fase(ByVal iFas As Short) As Boolean

        Dim bRes As Boolean = False
        Dim sSql As String
        Dim dtTabla As DataTable
        Dim dadButSesion As OdbcDataAdapter
        Dim oError As Exception

        sSql = "SELECT * FROM Calendario"
        sSql = sSql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sSql = sSql & "   AND codFase = " & Trim(iFas)
        sSql = sSql & "   AND idEstado BETWEEN 1 AND 7"
        sSql = sSql & " ORDER BY Fecha DESC"
        dtTabla = New DataTable
        Try
            dadButSesion = New OdbcDataAdapter(sSql, odbcMysql) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
        Catch ex As Exception
            oError = ex
            WriteLog(oError.ToString)
            Exit Function
        End Try

        dadButSesion = Nothing
        If dtTabla.Rows.Count > 0 Then
            Datos_JOR.idFas = dtTabla.Rows(0).Item("CodFase")
            Datos_JOR.idJor = dtTabla.Rows(0).Item("Jornada")
            Datos_JOR.sFec = dtTabla.Rows(0).Item("Fecha")
            bRes = True
        Else
            bRes = False
        End If
        dtTabla = Nothing

        Return bRes

    End Function
    ''' <summary>
    ''' Same as the phase lookup but across the whole competition, so the newest started round is
    ''' chosen.
    ''' </summary>
    Function CRR_Comprobar_Partidos_Sin_Parametros() As Boolean

        Dim bRes As Boolean = False
        Dim sSql As String
        Dim dtTabla As DataTable
        Dim dadButSesion As OdbcDataAdapter
        Dim oError As Exception

        sSql = "SELECT * FROM Calendario"
        sSql = sSql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sSql = sSql & "   AND idEstado BETWEEN 1 AND 7"
        sSql = sSql & " ORDER BY Fecha DESC"
        dtTabla = New DataTable
        Try
            dadButSesion = New OdbcDataAdapter(sSql, odbcMysql) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
        Catch ex As Exception
            oError = ex
            WriteLog(oError.ToString)
            Exit Function
        End Try

        dadButSesion = Nothing
        If dtTabla.Rows.Count > 0 Then
            Datos_JOR.idFas = dtTabla.Rows(0).Item("CodFase")
            Datos_JOR.idJor = dtTabla.Rows(0).Item("Jornada")
            Datos_JOR.sFec = dtTabla.Rows(0).Item("Fecha")
            bRes = True
        Else
            bRes = False
        End If
        dtTabla = Nothing

        Return bRes

    End Function
    ''' <summary>
    ''' Another resolution of Datos_JOR that mostly returns 0. It returns 3 or 1 from the
    ''' PuestoFinal checks on phase 1, and -2006 when the competition has no calendar rows at all.
    ''' </summary>
    Function CRR_Sacar_datos_Jornada_bkp() As Short

        Dim oError As Exception
        Dim sSql As String
        Dim dtTabla As DataTable
        Dim dadButSesion As OdbcDataAdapter

        Datos_JOR.idJor = Datos_Param.idJor
        Datos_JOR.idFas = Datos_Param.idFas
        Datos_JOR.sFec = Datos_Param.sFecCrr

        ' With no round and no phase but a date, the first match on that date supplies the round,
        ' and also the phase when that match's round is 0; no match clears the date.
        If Datos_JOR.idJor = 0 And Datos_JOR.idFas = 0 Then
            If Not Trim(Datos_JOR.sFec) = "" Then
                sSql = "SELECT * FROM Calendario"
                sSql = sSql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                sSql = sSql & "   AND Fecha = ?"
                dtTabla = New DataTable
                Try
                    dadButSesion = New OdbcDataAdapter(sSql, odbcMysql) : dadButSesion.SelectCommand.Parameters.AddWithValue("Fecha", Datos_JOR.sFec) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
                Catch ex As Exception
                    oError = ex
                    WriteLog(oError.ToString)
                    GoTo Salir
                End Try

                dadButSesion = Nothing
                If dtTabla.Rows.Count > 0 Then
                    If dtTabla.Rows(0).Item("Jornada") = 0 Then
                        Datos_JOR.idFas = dtTabla.Rows(0).Item("CodFase")
                        Datos_JOR.idJor = dtTabla.Rows(0).Item("Jornada")
                    Else
                        Datos_JOR.idJor = dtTabla.Rows(0).Item("Jornada")
                    End If
                Else
                    Datos_JOR.sFec = ""
                End If
                dtTabla = Nothing
            End If

            ' With no usable date, leagues take the latest date having state 7 matches and then
            ' that date's round; cups take the lowest phase having state 7 matches and then its
            ' highest round and date.
            If Trim(Datos_JOR.sFec) = "" Then

                Select Case Datos_Compe.idTipoCompe
                    Case 1, 4 'Ligas
                        sSql = "SELECT MAX(Fecha) FROM Calendario"
                        sSql = sSql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                        sSql = sSql & "   AND idEstado = 7"
                        dtTabla = New DataTable
                        Try
                            dadButSesion = New OdbcDataAdapter(sSql, odbcMysql) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
                        Catch ex As Exception
                            oError = ex
                            WriteLog(oError.ToString)
                            GoTo Salir
                        End Try
                        dadButSesion = Nothing
                        If dtTabla.Rows.Count > 0 Then
                            If Not IsDBNull(dtTabla.Rows(0).Item(0)) Then
                                Datos_JOR.sFec = dtTabla.Rows(0).Item(0)
                            End If
                        Else
                            Datos_JOR.sFec = ""
                        End If
                        dtTabla = Nothing
                        sSql = "SELECT * FROM Calendario"
                        sSql = sSql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                        sSql = sSql & "   AND Fecha = ?"
                        dtTabla = New DataTable
                        Try
                            dadButSesion = New OdbcDataAdapter(sSql, odbcMysql) : dadButSesion.SelectCommand.Parameters.AddWithValue("Fecha", Datos_JOR.sFec) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
                        Catch ex As Exception
                            oError = ex
                            WriteLog(oError.ToString)
                            GoTo Salir
                        End Try
                        dadButSesion = Nothing
                        If dtTabla.Rows.Count > 0 Then
                            Datos_JOR.idJor = dtTabla.Rows(0).Item("Jornada")
                        Else
                            Datos_JOR.sFec = ""
                        End If
                        dtTabla = Nothing

                    Case 2, 6, 11 'Copas + Fases Ida y vuelta
                        sSql = "SELECT MIN(CodFase) FROM Calendario"
                        sSql = sSql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                        sSql = sSql & "   AND idEstado = 7"
                        dtTabla = New DataTable
                        Try
                            dadButSesion = New OdbcDataAdapter(sSql, odbcMysql) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
                        Catch ex As Exception
                            oError = ex
                            WriteLog(oError.ToString)
                            GoTo Salir
                        End Try
                        dadButSesion = Nothing
                        If dtTabla.Rows.Count > 0 Then
                            If Not IsDBNull(dtTabla.Rows(0).Item(0)) Then
                                Datos_JOR.idFas = dtTabla.Rows(0).Item(0)
                            End If
                        End If
                        dtTabla = Nothing
                        If Datos_JOR.idFas > 0 Then
                            sSql = "SELECT MAX(Jornada), MAX(Fecha) FROM Calendario"
                            sSql = sSql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                            sSql = sSql & "   AND idEstado = 7"
                            sSql = sSql & "   AND CodFase = " & Trim(Datos_JOR.idFas)
                            dtTabla = New DataTable
                            Try
                                dadButSesion = New OdbcDataAdapter(sSql, odbcMysql) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
                            Catch ex As Exception
                                oError = ex
                                WriteLog(oError.ToString)
                                GoTo Salir
                            End Try
                            dadButSesion = Nothing
                            If dtTabla.Rows.Count > 0 Then
                                If Not IsDBNull(dtTabla.Rows(0).Item(0)) Then
                                    Datos_JOR.idJor = dtTabla.Rows(0).Item(0)
                                    Datos_JOR.sFec = dtTabla.Rows(0).Item(1)
                                End If
                            End If
                            dtTabla = Nothing
                        End If
                End Select
            End If

        Else
            ' When a round or phase was requested, only phase 1 is checked further: a PuestoFinal
            ' 3 match on that phase, round and date returns 3, otherwise a PuestoFinal 1 match
            ' returns 1.
            If Datos_JOR.idFas = 1 Then

                sSql = "SELECT * FROM Calendario"

                sSql = sSql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                sSql = sSql & "   AND  CodFase = " & Trim(Datos_JOR.idFas)
                sSql = sSql & "   AND  Jornada = " & Trim(Datos_JOR.idJor)
                sSql = sSql & "   AND  Fecha = ?"
                sSql = sSql & "   AND  PuestoFinal = 3"
                dtTabla = New DataTable
                Try
                    dadButSesion = New OdbcDataAdapter(sSql, odbcMysql) : dadButSesion.SelectCommand.Parameters.AddWithValue("Fecha", Datos_JOR.sFec) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
                Catch ex As Exception
                    oError = ex
                    WriteLog(oError.ToString)
                    GoTo Salir
                End Try

                dadButSesion = Nothing
                If dtTabla.Rows.Count > 0 Then
                    CRR_Sacar_datos_Jornada_bkp = 3  'Jornada Actual
                    dtTabla = Nothing
                Else
                    sSql = "SELECT * FROM Calendario"

                    sSql = sSql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                    sSql = sSql & "   AND  CodFase = " & Trim(Datos_JOR.idFas)
                    sSql = sSql & "   AND  Jornada = " & Trim(Datos_JOR.idJor)
                    sSql = sSql & "   AND  Fecha = ?"
                    sSql = sSql & "   AND  PuestoFinal = 1"
                    dtTabla = New DataTable
                    Try
                        dadButSesion = New OdbcDataAdapter(sSql, odbcMysql) : dadButSesion.SelectCommand.Parameters.AddWithValue("Fecha", Datos_JOR.sFec) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
                    Catch ex As Exception
                        oError = ex
                        WriteLog(oError.ToString)
                        GoTo Salir
                    End Try

                    dadButSesion = Nothing
                    If dtTabla.Rows.Count > 0 Then
                        CRR_Sacar_datos_Jornada_bkp = 1  ' Todavia hay partidos en jornada actual por jugar
                    End If
                    dtTabla = Nothing
                End If

            End If
        End If
        ' If round and phase are still both zero, the earliest-dated match of the competition
        ' supplies date, phase and round.
        If Datos_JOR.idJor = 0 And Datos_JOR.idFas = 0 Then
            sSql = "SELECT * FROM Calendario"
            sSql = sSql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            sSql = sSql & " ORDER BY Fecha"
            dtTabla = New DataTable
            Try
                dadButSesion = New OdbcDataAdapter(sSql, odbcMysql) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
            Catch ex As Exception
                oError = ex
                WriteLog(oError.ToString)
                GoTo Salir
            End Try

            dadButSesion = Nothing
            If dtTabla.Rows.Count > 0 Then
                Datos_JOR.sFec = dtTabla.Rows(0).Item("Fecha")
                Datos_JOR.idFas = dtTabla.Rows(0).Item("CodFase")
                Datos_JOR.idJor = dtTabla.Rows(0).Item("Jornada")
            Else
                CRR_Sacar_datos_Jornada_bkp = -2006
                GoTo Salir ' No existe jornada
            End If
            dtTabla = Nothing
        End If

Salir:

    End Function
    ''' <summary>
    ''' Sets Datos_Param round and phase from the earliest-timed match of the competition dated
    ''' today by the local clock. It leaves them unchanged when none exists or a query fails, and
    ''' its return value is always the default 0.
    ''' </summary>
    Function CRR_Sacar_datos_Fase_Jornada_EnJuego() As Integer
        '
        '- Esta funcion sirve para un proceso Batch de envio.
        '
        Dim oError As Exception
        Dim sSql As String
        Dim dtTabla As DataTable
        Dim dadButSesion As OdbcDataAdapter

        Try

            sSql = "SELECT CodFase, Jornada FROM Calendario"
            sSql = sSql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            ' Today is written as an eight-digit year-month-day literal, the same form the
            ' calendar's Fecha column is compared with elsewhere in this module.
            sSql = sSql & " AND Fecha = '" &
                        String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & "'"
            sSql = sSql & " ORDER BY Hora"
            dtTabla = New DataTable
            Try
                dadButSesion = New OdbcDataAdapter(sSql, odbcMysql) : dadButSesion.Fill(dtTabla) : dadButSesion.Dispose()
            Catch ex As Exception
                oError = ex
                WriteLog(oError.ToString)
                GoTo Salir
            End Try

            dadButSesion = Nothing
            ' Matches are ordered by Hora, so the first row is today's earliest kick-off.
            If dtTabla.Rows.Count > 0 Then
                Datos_Param.idJor = dtTabla.Rows(0).Item("Jornada")
                Datos_Param.idFas = dtTabla.Rows(0).Item("CodFase")
            End If
            dtTabla = Nothing
        Catch ex As Exception
            WriteLog(" CRR_Sacar_datos_Fase_Jornada_EnJuego, err: " & ex.ToString)

        End Try
Salir:


    End Function
End Module
