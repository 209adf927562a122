''' <summary>
''' Builds a standings XML file for one competition and round from the tables reached through
''' odbcMysql, then publishes it together with a generic CGF copy. CSF_Preparar calls CSF_Generar.
''' CSF_Generar first settles the round and phase in Datos_JOR through CSF_Sacar_datos_Jornada, then
''' builds the file names and opens the module-level streamWriter. It writes a DG section followed
''' either by per-group team tables or, for the race-style sport codes, by per-event JOR/CLF/Puesto
''' blocks. Every section writer depends on shared globals (streamWriter, sLinea, Datos_JOR,
''' bDobles, strDatosEnvio), so each one only works after CSF_Generar has opened the writer and
''' filled them. Last, the file is checked for required nodes and then queued or copied online.
''' </summary>
Module Mdl_Xml_CSF

    ''' <summary>
    ''' Passes the caller's message variable through by reference, so the text that CSF_Generar
    ''' leaves in it (an error description or the offline success note) reaches the caller together
    ''' with the numeric code.
    ''' </summary>
    Function CSF_Preparar(ByRef sMensaje As String) As Short
        CSF_Preparar = CSF_Generar(sMensaje)
    End Function

    ''' <summary>
    ''' Returns 0 on success. Failures return a negative code: -2009 for an unsupported phase type,
    ''' -7777 when the file cannot be opened, -8888 for a write failure, -9999 when the node check
    ''' fails, and -2003 for copy or unexpected errors. The result of CSF_Sacar_datos_Jornada or
    ''' SalvarFicheroAEnviar can also be returned as is. Every GoTo CSF_FIN skips the steps after
    ''' it, so a later file is never produced once an earlier step has failed.
    ''' </summary>
    Function CSF_Generar(ByRef sMensaje As String) As Short

        Dim iTim As Integer = 0
        Dim iTimPROCESO As Integer = 0

        Try
            ' Start tick for the optional duration trace written just before the return.
            iTimPROCESO = My.Computer.Clock.TickCount

            Dim iErr As Short = 0

            Dim sDirectorio_XML As String

            Dim iResu As Short

            ' This must run before anything else. It sets Datos_JOR.idJor, idFas, sFec and
            ' idTipoFas, and the sport switch below and every section writer read those fields.
            ' Its return value chooses below between the "no calendar" message and file
            ' generation.
            iResu = CSF_Sacar_datos_Jornada()

            '-------------------------------------------------------------------------------------------------------------------------------------------------------------
            ' @@@ TIRO INTERNACIONAL / HOCKEY SOBRE PATINES @@@
            ' Leer los nbLoc de los calendarios de las pruebas - Cargar el Array de las Fases en Variables_Globales.Array_Fases(idFase, nbFase)
            '-------------------------------------------------------------------------------------------------------------------------------------------------------------
            Select Case Datos_Compe.idDeporte
                ' These sport codes write per-event JOR blocks and skip phase loading. Every other
                ' sport needs phase type 0 or 3; any other type returns -2009 with no file written
                ' and sMensaje left as the caller passed it.
                Case 9, 10, 11, 111, 109, 211

                Case Else
                    Select Case Datos_JOR.idTipoFas
                        Case 0, 3
                            Call Mdl_Generales.Cargar_Fases()

                        Case Else
                            iErr = -2009
                            GoTo CSF_FIN
                    End Select
            End Select
            '-------------------------------------------------------------------------------------------------------------------------------------------------------------

            Select Case iResu

                ' A negative lookup result produces only the message and the code; the code then
                ' falls through to the duration trace and returns iErr.
                Case Is < 0

                    sMensaje = "NO EXISTE CALENDARIO EN LA COMPETICIÓN CON ID=" & Datos_Param.iCom.ToString
                    iErr = iResu

                Case Else

                    '---------------------------------------------
                    'Creamos el nombre del fichero
                    sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
                    ' The suffix depends on the competition type. For example, with competition
                    ' 42, type 4 and round 7 the name is TipoXml & "_00042_0007.Xml". With type 2
                    ' or 11 and phase 3 it is TipoXml & "_00042_03.Xml".
                    Select Case Datos_Compe.idTipoCompe
                        Case 4 ' LIGA
                            sFichero_XML = sFichero_XML & "_" & String.Format("{0:0000}", Datos_JOR.idJor)

                        Case 2, 11 ' ELIMINATORIAS - LIGUILLA
                            sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_JOR.idFas)

                        ' Knockout play-offs return 0 without opening the writer, so no file is
                        ' written and sMensaje is left unchanged.
                        Case 6 ' PLAY-OFF KNOCKOUT
                            iErr = 0
                            GoTo CSF_FIN

                        Case Else
                            ' Sports 9 and 109 always use the round number. Other sports map round
                            ' 0 to "_01", which matches the JOR="01" that
                            ' CSF_Seccion_Datos_Generales writes for round 0.
                            Select Case Datos_Compe.idDeporte
                                Case 9, 109
                                    sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_JOR.idJor)
                                Case Else
                                    If Datos_JOR.idJor = 0 Then
                                        sFichero_XML += "_01"
                                    Else
                                        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_JOR.idJor)
                                    End If
                            End Select

                    End Select

                    sFichero_XML = sFichero_XML & ".Xml"

                    ' The generic name has only the competition, for example "CGF_00042.Xml", so
                    ' each new round overwrites the previous generic file.
                    sFichero_XML_FG = "CGF" & "_" & String.Format("{0:00000}", Datos_Param.iCom)
                    sFichero_XML_FG = sFichero_XML_FG & ".Xml"
                    '---------------------------------------------

                    '---------------------------------------------
                    'habrimos el fichero
                    sDirectorio_XML = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
                    ' The store path is Unidad_Almacen & Directorio_Almacen & the five-digit
                    ' competition & "\". The writer is created with append False, so an existing
                    ' file is overwritten. Encoding.UTF8 writes a byte-order mark ahead of the
                    ' declaration line.
                    Try
                        streamWriter = New IO.StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML), False, System.Text.Encoding.UTF8)

                    Catch Ex As Exception
                        sMensaje = "ERROR. Nose puede abrir para escritura el archivo: " & Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML & ". " & Ex.ToString
                        iErr = -7777
                        GoTo CSF_FIN

                    End Try
                    '---------------------------------------------

                    '----------------------
                    'CREAMOS EL STRING CON LAS LINEAS OBJETO DEL FICHERO
                    Try
                        '-------------------------
                        'Escribimos la cabecera del fichero :
                        streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
                        '-------------------------

                        streamWriter.WriteLine("<Clasificaciones>")

                        ' The DG line must come first. It reads sFichero_XML and sFichero_XML_FG
                        ' for its FN and FG attributes, so the names must already be set. It also
                        ' resets strDatosEnvio and fills it for the main file.
                        Call CSF_Seccion_Datos_Generales()

                        Select Case Datos_Compe.idDeporte

                            ' These sports get two JOR blocks: one with parameter 0 for the
                            ' round's own events (prueba ids under 100), and one with 999999 for
                            ' the general standings (ids 101 to 299).
                            Case 11, 10, 111, 211, 9, 109
                                ' Diferentes CLF dentro de la JOR por cada Calendario
                                ' Por cada nbLoc distinto
                                Call CSF_Clasificaciones_Otros_Deportes_Seccion_Jornada(0)
                                Call CSF_Clasificaciones_Otros_Deportes_Seccion_Jornada(999999)

                            Case 12, 112, 212 ' BILLAR: CARAMBOLAS/ POOL / SNOOKER    
                                ' The flag is kept in the module-level bDobles because
                                ' CSF_Seccion_Clasificacion_Detalle reads it to pick between the
                                ' stored name and the two-player name lookup.
                                bDobles = CAL_Comprobar_Si_Dobles()
                                If bDobles = False Then
                                    Call CSF_Seccion_Clasificacion()
                                Else
                                    Call CSF_Seccion_Clasificacion_Dobles()
                                End If

                            Case Else

                                Call CSF_Seccion_Clasificacion()

                        End Select

                        streamWriter.WriteLine("</Clasificaciones>")

                        '-------------------------------------------------------
                        streamWriter.Flush()
                        ' The writer is closed before the node check because that check reads the
                        ' finished file by its path.
                        streamWriter.Close()
                        streamWriter = Nothing
                        '-------------------------------------------------------

                    Catch Ex As Exception
                        ' Flush and Close are guarded separately, so a failing Flush still lets
                        ' Close run. Any partial file stays on disk, and the code returns -8888.
                        Try
                            streamWriter.Flush()
                        Catch
                        End Try
                        Try
                            streamWriter.Close()
                        Catch
                        End Try
                        streamWriter = Nothing

                        sMensaje = "Error: CSF_Generar " & Ex.ToString
                        iErr = -8888
                        GoTo CSF_FIN
                    End Try

                    Select Case Datos_Compe.idDeporte
                        Case 11, 10, 111, 211, 9, 109
                            ' Each layout is checked for its own node list: JOR and Puesto for the
                            ' event layout, CLF and Equipo for the team layout. Any non-empty text
                            ' returned is treated as a failure (-9999) and becomes the caller's
                            ' message.
                            sMensaje = Mdl_Generales.Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML, "<Clasificaciones>,<DG,<JOR,<CLF,<Puesto")

                        Case Else
                            sMensaje = Mdl_Generales.Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML, "<Clasificaciones>,<DG,<CLF,<Equipo")

                    End Select

                    If sMensaje <> "" Then
                        iErr = -9999
                        GoTo CSF_FIN
                    End If
                    '----------------------

                    '------------------------
                    'Copiar ficheros al online
                    If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
                        ' Las clasificaciones son generadas en el online
                        iResu = Mdl_Envios.SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML, sMensaje)
                        ' Remote mode applies when Directorio_OnLine contains REMOTO in any letter
                        ' case. The main file is then queued from the store. A non-zero result is
                        ' returned as the code, with the queue's own message wrapped in the error
                        ' text.
                        If iResu <> 0 Then
                            sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                            iErr = iResu
                            GoTo CSF_FIN
                        Else
                            ' bErrorGenerando is cleared only after the main file has been queued
                            ' or copied online.
                            bErrorGenerando = False
                        End If
                    Else

                        ' Las clasificaciones son generadas en el offline y se copian directamente
                        Try
                            ' Offline mode copies the file and overwrites the online target. The
                            ' target path is Unidad_OnLine & Directorio_OnLine & name with nothing
                            ' in between, so the configured directory string has to end with a
                            ' separator.
                            IO.File.Copy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML), True)
                            bErrorGenerando = False

                            ' In offline mode this success text is what the caller receives,
                            ' unless a later failure replaces it.
                            sMensaje = "FICHEROS GENERADOS EN" & vbCr & vbCr & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine

                        Catch Ex As Exception
                            sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                            sMensaje = sMensaje & vbCrLf & "(" & Ex.Message.ToString & ")"

                            iErr = -2003
                            GoTo CSF_FIN

                        End Try

                    End If
                    '------------------------

                    '----------------------
                    'Ahora creamos el fichero comodin de datos generales
                    Try
                        ' The CGF file is a byte copy of the main file. Its DG FN and FG
                        ' attributes are therefore the same as in the main file, and only the file
                        ' name differs.
                        IO.File.Copy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML), RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML_FG), True)

                    Catch Ex As Exception
                        sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML & " AL GENÉRICO " & Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML_FG
                        sMensaje = sMensaje & vbCrLf & "(" & Ex.Message.ToString & ")"

                        iErr = -2003
                        GoTo CSF_FIN

                    End Try
                    '----------------------

                    '------------------------
                    'Copiar ficheros al online
                    If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then

                        ' Las clasificaciones son generadas en el online
                        strDatosEnvio.SiglasServicio = "CGF"
                        ' strDatosEnvio was filled for the main file in
                        ' CSF_Seccion_Datos_Generales. These fields switch it to the CGF file
                        ' before queuing and leave the Evtetia fields as they were.
                        strDatosEnvio.nbServicio = sFichero_XML_FG
                        strDatosEnvio.SiglasServicioEnHeader = "CGF"
                        strDatosEnvio.idCompe = Datos_Compe.idCompe
                        strDatosEnvio.idCompeUnico = Datos_Compe.idCompeUnico
                        strDatosEnvio.idTemp = Datos_Compe.Temporada
                        strDatosEnvio.idDep = Datos_Compe.idDeporte
                        strDatosEnvio.idLoc = 0
                        strDatosEnvio.idVis = 0
                        strDatosEnvio.FG = sFichero_XML_FG
                        strDatosEnvio.FN = sFichero_XML

                        ' The CGF copy is queued from the store using the strDatosEnvio values set
                        ' just above. A non-zero result ends generation with that code.
                        iResu = Mdl_Envios.SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML_FG, sMensaje)
                        If iResu <> 0 Then
                            sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML_FG & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                            iErr = iResu
                            GoTo CSF_FIN

                        End If

                    Else

                        'Copio el fichero genérico de datos generales
                        Try
                            ' The offline generic copy uses the main file as its source, whose
                            ' content is identical to the stored CGF copy, and writes it online
                            ' under the generic name.
                            IO.File.Copy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML_FG), True)
                        Catch Ex As Exception
                            sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML_FG
                            sMensaje = sMensaje & vbCrLf & "(" & Ex.Message.ToString & ")"

                            iErr = -2003
                            GoTo CSF_FIN

                        End Try


                    End If
                    '------------------------

                    '---------------------------------------
                    'Si el deporte se disputa en una serie de días, que empieza un día y finaliza otro
                    'duplico el Fichero original para cada Jornada
                    If Datos_JOR.idFas > 0 Then
                        Try
                            ' With a phase present, the file is also stored under a name that adds
                            ' the round, for example "X_00042_03.Xml" with round 7 becomes
                            ' "X_00042_03_07.Xml". This copy stays in the store directory only.
                            IO.File.Copy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML), RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio_XML & Replace(sFichero_XML, ".Xml", "_" & String.Format("{0:00}", Datos_JOR.idJor) & ".Xml", 1, -1)), True)

                        Catch Ex As Exception
                            sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_Almacen & sDirectorio_XML & sFichero_XML_FG
                            iErr = -2003
                            GoTo CSF_FIN

                        End Try

                    End If
                    '---------------------------------------

            End Select

            '-------------------------------------------------------------------------
            iTim = My.Computer.Clock.TickCount
            ' Prints seconds and milliseconds from the tick difference; for example, 2345 ticks
            ' prints "2.345".
            If Datos_Param.bDuracion Then Debug.WriteLine("DURACIÓN " & Datos_DLL.TipoXml & ": " & Trim((iTim - iTimPROCESO) \ 1000) & "." & String.Format("{0:000}", (iTim - iTimPROCESO) Mod 1000))
            '-------------------------------------------------------------------------

CSF_FIN:
            '---------------------------------------------
            Return iErr

        Catch Ex As Exception
            ' Any exception not handled above returns -2003 with the full exception text.
            sMensaje = "ERROR " & Ex.ToString

            Return -2003
        End Try

    End Function

    ''' <summary>
    ''' Writes one CLF element per group, with one Equipo line per team for the current competition,
    ''' phase and round. It then appends the qualifying-positions block built from the same rows.
    ''' </summary>
    Sub CSF_Seccion_Clasificacion()

        Dim dtbClasi As DataTable
        Dim i As Integer
        Dim iTot As Integer
        Dim adapBD As Odbc.OdbcDataAdapter
        Dim sSQL As String
        Dim sGrupoAnterior As String

        ' The branches differ only in the name source. Billiards reads names from Jugadores by
        ' matching idJugador to CLF.idEquipo and writes an empty short name. The other types read
        ' Equipos.
        Select Case Datos_Compe.idTipoCompe
            Case 11 ' Liguilla

                sSQL = "SELECT CLF.* "
                sSQL = sSQL & ", IFNULL(nbEquipo,'') as nbEquipo"
                sSQL = sSQL & ", IFNULL(abrEquipo,'') as abrEquipo"
                sSQL = sSQL & ", IFNULL(PAI.Pais,'') as Pais"
                sSQL = sSQL & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                ' A self-join on the previous round of the same phase gives each team its earlier
                ' position. -1 means no earlier row, which the detail writer turns into VA="0".
                sSQL = sSQL & ", IFNULL(CLFANT.Puesto,-1)  as PuestoAnterior"

                sSQL = sSQL & " FROM Clasificacion CLF"
                sSQL = sSQL & " LEFT OUTER JOIN Clasificacion CLFANT ON CLFANT.idCompe  = CLF.idCompe"
                sSQL = sSQL & "                                     AND CLFANT.codFase  = " & Trim(Datos_JOR.idFas)
                sSQL = sSQL & "                                     AND CLFANT.Jornada  = " & Trim(Datos_JOR.idJor - 1)
                sSQL = sSQL & "                                     AND CLFANT.idEquipo = CLF.idEquipo"
                sSQL = sSQL & " LEFT OUTER JOIN Equipos       EQU    ON EQU.idEquipo = CLF.idEquipo"
                sSQL = sSQL & " LEFT OUTER JOIN Paises        PAI    ON PAI.Pais = EQU.Pais"

            Case Else
                Select Case Datos_Compe.idDeporte
                    Case 12, 112, 212 ' BILLAR: CARAMBOLAS/ POOL / SNOOKER    
                        sSQL = "SELECT CLF.* "
                        sSQL = sSQL & ", IFNULL(nbJugador,'') as nbEquipo"
                        sSQL = sSQL & ",'' as abrEquipo"
                        sSQL = sSQL & ", IFNULL(PAI.Pais,'') as Pais"
                        sSQL = sSQL & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                        sSQL = sSQL & ", IFNULL(CLFANT.Puesto,-1)  as PuestoAnterior"

                        sSQL = sSQL & " FROM Clasificacion CLF"
                        sSQL = sSQL & " LEFT OUTER JOIN Clasificacion CLFANT ON CLFANT.idCompe  = CLF.idCompe"
                        sSQL = sSQL & "                                     AND CLFANT.codFase  = " & Trim(Datos_JOR.idFas)
                        sSQL = sSQL & "                                     AND CLFANT.Jornada  = " & Trim(Datos_JOR.idJor - 1)
                        sSQL = sSQL & "                                     AND CLFANT.idEquipo = CLF.idEquipo"
                        sSQL = sSQL & " LEFT OUTER JOIN Jugadores     EQU    ON EQU.idJugador   = CLF.idEquipo"
                        sSQL = sSQL & " LEFT OUTER JOIN Paises        PAI    ON PAI.Pais = EQU.Pais"

                    Case Else
                        sSQL = "SELECT CLF.* "
                        sSQL = sSQL & ", IFNULL(nbEquipo,'') as nbEquipo"
                        sSQL = sSQL & ", IFNULL(abrEquipo,'') as abrEquipo"
                        sSQL = sSQL & ", IFNULL(PAI.Pais,'') as Pais"
                        sSQL = sSQL & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                        sSQL = sSQL & ", IFNULL(CLFANT.Puesto,-1)  as PuestoAnterior"

                        sSQL = sSQL & " FROM Clasificacion CLF"
                        sSQL = sSQL & " LEFT OUTER JOIN Clasificacion CLFANT ON CLFANT.idCompe  = CLF.idCompe"
                        sSQL = sSQL & "                                     AND CLFANT.codFase  = " & Trim(Datos_JOR.idFas)
                        sSQL = sSQL & "                                     AND CLFANT.Jornada  = " & Trim(Datos_JOR.idJor - 1)
                        sSQL = sSQL & "                                     AND CLFANT.idEquipo = CLF.idEquipo"
                        sSQL = sSQL & " LEFT OUTER JOIN Equipos       EQU    ON EQU.idEquipo = CLF.idEquipo"
                        sSQL = sSQL & " LEFT OUTER JOIN Paises        PAI    ON PAI.Pais = EQU.Pais"
                End Select
        End Select

        ' ORDER BY Grupo, Puesto is required. The loop below opens a new CLF only when the group
        ' value changes, so unsorted groups would produce split elements.
        sSQL = sSQL & " WHERE CLF.idCompe = " & Trim(Datos_Compe.idCompe)
        sSQL = sSQL & "   AND CLF.codFase = " & Trim(Datos_JOR.idFas)
        sSQL = sSQL & "   AND CLF.Jornada = " & Trim(Datos_JOR.idJor)
        sSQL = sSQL & " ORDER BY Grupo, Puesto"

        ' "zzz" marks that no group is open yet, so the first row writes no closing tag.
        sGrupoAnterior = "zzz"

        dtbClasi = New DataTable
        Try
            adapBD = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            adapBD.Fill(dtbClasi)
            adapBD.Dispose()

        Catch Ex As Exception
            ' If the query fails, the error is logged and no CLF or detail block is written for
            ' this section.
            WriteLog(Ex.ToString)
            Exit Sub
        End Try
        adapBD = Nothing

        iTot = dtbClasi.Rows.Count - 1
        For i = 0 To iTot

            ' Values are compared after trimming, so "A" and "A " count as the same group.
            If Trim(sGrupoAnterior) <> Trim(dtbClasi.Rows(i).Item("Grupo")) Then
                If Trim(sGrupoAnterior) <> "zzz" Then
                    sLinea = "</CLF>"
                    streamWriter.WriteLine(vbTab & sLinea)
                End If

                Select Case Trim(dtbClasi.Rows(i).Item("Grupo"))
                    ' An empty group or group "0" is written as GRP=" ", without the NCF counter.
                    Case "", "0"
                        sLinea = "<CLF GRP=" & Chr(34) & " " & Chr(34) & ">"

                    Case Else

                        sLinea = "<CLF GRP=" & Chr(34) & Trim(dtbClasi.Rows(i).Item("Grupo")) & Chr(34)
                        ' NCF is added only when Datos_JOR.iNroCLF is positive.
                        ' CSF_Sacar_datos_Jornada sets it to 0 before generation.
                        If Datos_JOR.iNroCLF > 0 Then sLinea = sLinea & " NCF=""" & Trim(CStr(Datos_JOR.iNroCLF)) & """"
                        sLinea = sLinea & ">"

                End Select

                streamWriter.WriteLine(vbTab & sLinea)

            End If

            CSF_Seccion_Clasificacion_Detalle(dtbClasi.Rows(i))

            sGrupoAnterior = dtbClasi.Rows(i).Item("Grupo")

        Next

        ' Closes the last open group. The DetallePuestos block that follows sits outside every CLF
        ' and indexes this same ordered table by position.
        sLinea = "</CLF>"
        streamWriter.WriteLine(vbTab & sLinea)

        '---------------------------------------------------
        'Aqui añadimos el detalle de los puestos clasificados
        '---------------------------------------------------
        Call IncluirDetalleClasificados(dtbClasi)
        dtbClasi = Nothing
        '---------------------------------------------------

    End Sub

    ''' <summary>
    ''' Same grouping as CSF_Seccion_Clasificacion, but names always come from Jugadores, and no
    ''' qualifying-positions block is appended.
    ''' </summary>
    Sub CSF_Seccion_Clasificacion_Dobles()

        Dim dtbClasi As DataTable
        Dim i As Integer
        Dim iTot As Integer
        Dim adapBD As Odbc.OdbcDataAdapter
        Dim sSQL As String
        Dim sGrupoAnterior As String

        sSQL = "SELECT CLF.* "
        sSQL = sSQL & ", IFNULL(nbJugador,'') as nbEquipo"
        sSQL = sSQL & ",'' as abrEquipo"
        sSQL = sSQL & ", IFNULL(PAI.Pais,'') as Pais"
        sSQL = sSQL & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sSQL = sSQL & ", IFNULL(CLFANT.Puesto,-1)  as PuestoAnterior"

        sSQL = sSQL & " FROM Clasificacion CLF"
        sSQL = sSQL & " LEFT OUTER JOIN Clasificacion CLFANT ON CLFANT.idCompe  = CLF.idCompe"
        sSQL = sSQL & "                                     AND CLFANT.codFase  = " & Trim(Datos_JOR.idFas)
        sSQL = sSQL & "                                     AND CLFANT.Jornada  = " & Trim(Datos_JOR.idJor - 1)
        sSQL = sSQL & "                                     AND CLFANT.idEquipo = CLF.idEquipo"
        sSQL = sSQL & " LEFT OUTER JOIN Jugadores     EQU    ON EQU.idJugador   = CLF.idEquipo"
        sSQL = sSQL & " LEFT OUTER JOIN Paises        PAI    ON PAI.Pais = EQU.Pais"

        sSQL = sSQL & " WHERE CLF.idCompe = " & Trim(Datos_Compe.idCompe)
        sSQL = sSQL & "   AND CLF.codFase = " & Trim(Datos_JOR.idFas)
        sSQL = sSQL & "   AND CLF.Jornada = " & Trim(Datos_JOR.idJor)
        sSQL = sSQL & " ORDER BY Grupo, Puesto"

        dtbClasi = New DataTable
        Try
            adapBD = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            adapBD.Fill(dtbClasi)
            adapBD.Dispose()

        Catch Ex As Exception
            WriteLog(Ex.ToString)
            Exit Sub
        End Try
        adapBD = Nothing

        ' Same "zzz" rule: no closing tag is written before the first group.
        sGrupoAnterior = "zzz"
        iTot = dtbClasi.Rows.Count - 1
        For i = 0 To iTot

            If Trim(sGrupoAnterior) <> Trim(dtbClasi.Rows(i).Item("Grupo")) Then
                If Trim(sGrupoAnterior) <> "zzz" Then
                    sLinea = "</CLF>"
                    streamWriter.WriteLine(vbTab & sLinea)
                End If

                Select Case Trim(dtbClasi.Rows(i).Item("Grupo"))
                    Case "", "0"
                        sLinea = "<CLF GRP=" & Chr(34) & " " & Chr(34) & ">"

                    Case Else

                        sLinea = "<CLF GRP=" & Chr(34) & Trim(dtbClasi.Rows(i).Item("Grupo")) & Chr(34)
                        If Datos_JOR.iNroCLF > 0 Then sLinea = sLinea & " NCF=""" & Trim(CStr(Datos_JOR.iNroCLF)) & """"
                        sLinea = sLinea & ">"

                End Select

                streamWriter.WriteLine(vbTab & sLinea)

            End If

            CSF_Seccion_Clasificacion_Detalle(dtbClasi.Rows(i))

            sGrupoAnterior = dtbClasi.Rows(i).Item("Grupo")

        Next

        dtbClasi = Nothing

        sLinea = "</CLF>"
        streamWriter.WriteLine(vbTab & sLinea)

    End Sub

    ''' <summary>
    ''' Reports whether any calendar row of the competition has a second home player (idLoc2 &gt;
    ''' 0), which the billiards branch uses to choose doubles output. Mini-leagues (type 11) always
    ''' get False.
    ''' </summary>
    Function CAL_Comprobar_Si_Dobles() As Boolean

        CAL_Comprobar_Si_Dobles = False

        Dim dtbCalen As DataTable
        Dim adapBD As Odbc.OdbcDataAdapter
        Dim sSQL As String

        Select Case Datos_Compe.idTipoCompe
            Case 11 ' Liguilla
                CAL_Comprobar_Si_Dobles = False
                Exit Function

            Case Else
                sSQL = "SELECT * FROM Calendario"
                sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                sSQL = sSQL & "   AND idLoc2 > 0"

                dtbCalen = New DataTable
                Try
                    adapBD = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
                    adapBD.Fill(dtbCalen)
                    adapBD.Dispose()

                Catch Ex As Exception
                    ' If the query fails, False is returned, because the function value was set to
                    ' False on entry.
                    WriteLog(Ex.ToString)
                    Exit Function
                End Try
                adapBD = Nothing

                If dtbCalen.Rows.Count > 0 Then
                    CAL_Comprobar_Si_Dobles = True
                Else
                    CAL_Comprobar_Si_Dobles = False
                End If

                dtbCalen = Nothing

        End Select

    End Function

    ''' <summary>
    ''' Builds one Equipo line from a standings row. It relies on the globals bDobles and
    ''' Datos_Compe and on the column aliases produced by the section queries (nbEquipo, abrEquipo,
    ''' Pais, PaisCOI, PuestoAnterior).
    ''' </summary>
    Sub CSF_Seccion_Clasificacion_Detalle(ByVal aRow As DataRow)

        Dim bFase As Boolean = True

        '---------------------------------------------------------
        'Cabecera XML de Equipo, Grupo....
        '---------------------------------------------------------
        sLinea = "<Equipo PTO=""" & Trim(aRow.Item("Puesto")) & """"

        Select Case Datos_Compe.idDeporte
            Case 12, 112, 212 ' BILLAR
                ' bFase is always True here, so the ElseIf branch is the doubles case: the name is
                ' built from the two player ids packed into idEquipo.
                If bDobles = False Then
                    sLinea = sLinea & " NOM=" & Chr(34) & ANSI_To_UTF8(Trim(aRow.Item("nbEquipo"))) & Chr(34)
                    sLinea = sLinea & " COD=" & Chr(34) & String.Format("{0:0000}", aRow.Item("idEquipo")) & Chr(34)
                ElseIf bDobles = bFase Then
                    sLinea = sLinea & " NOM=" & Chr(34) & ANSI_To_UTF8(CSF_Sacar_Nombre_Jugadores_Dobles(aRow.Item("idEquipo"))) & Chr(34)
                    sLinea = sLinea & " COD=" & Chr(34) & String.Format("{0:0000}", aRow.Item("idEquipo")) & Chr(34)
                End If

            Case Else
                sLinea = sLinea & " NOM=" & Chr(34) & ANSI_To_UTF8(Trim(aRow.Item("nbEquipo"))) & Chr(34)
                sLinea = sLinea & " COD=" & Chr(34) & String.Format("{0:0000}", aRow.Item("idEquipo")) & Chr(34)
        End Select

        Select Case Datos_Compe.idTipoCompe
            Case 4 ' LIGA
                Select Case Datos_Compe.idTipoClasificacion
                    Case 4 ' Competiciones de Rally
                        ' Rally-type leagues store points times 1000; for example, NPuntos 12345
                        ' is written as "12.345", using the current culture's decimal mark.
                        sLinea = sLinea & " PUN=" & Chr(34) & String.Format("{0:0.000}", aRow.Item("NPuntos") / 1000) & Chr(34)
                    Case Else
                        sLinea = sLinea & " PUN=" & Chr(34) & Trim(aRow.Item("NPuntos")) & Chr(34)
                End Select

            Case Else

                Select Case Datos_Compe.idTipoClasificacion
                    Case 40 ' Tipo execiones en las que NPuntos viene con 2 decimales
                        ' Type 40 also divides by 1000 but keeps two decimals; for example, 12340
                        ' is written as "12.34".
                        sLinea = sLinea & " PUN=" & Chr(34) & String.Format("{0:0.00}", aRow.Item("NPuntos") / 1000) & Chr(34)
                    Case Else
                        sLinea = sLinea & " PUN=" & Chr(34) & Trim(aRow.Item("NPuntos")) & Chr(34)
                End Select

        End Select


        sLinea = sLinea & " PJ=" & Chr(34) & Trim(aRow.Item("NPartidosJugados")) & Chr(34)
        sLinea = sLinea & " PG=" & Chr(34) & Trim(aRow.Item("NPartidosGanados")) & Chr(34)
        sLinea = sLinea & " PE=" & Chr(34) & Trim(aRow.Item("NPartidosEmpatados")) & Chr(34)
        sLinea = sLinea & " PP=" & Chr(34) & Trim(aRow.Item("NPartidosPerdidos")) & Chr(34)
        sLinea = sLinea & " GF=" & Chr(34) & Trim(aRow.Item("NGolesAFavor")) & Chr(34)
        sLinea = sLinea & " GC=" & Chr(34) & Trim(aRow.Item("NGolesEnContra")) & Chr(34)

        sLinea = sLinea & " PJC=" & Chr(34) & Trim(aRow.Item("NPartidosJugadosCasa")) & Chr(34)
        sLinea = sLinea & " PGC=" & Chr(34) & Trim(aRow.Item("NPartidosGanadosCasa")) & Chr(34)
        sLinea = sLinea & " PEC=" & Chr(34) & Trim(aRow.Item("NPartidosEmpatadosCasa")) & Chr(34)
        sLinea = sLinea & " PPC=" & Chr(34) & Trim(aRow.Item("NPartidosPerdidosCasa")) & Chr(34)
        sLinea = sLinea & " GFC=" & Chr(34) & Trim(aRow.Item("NGolesAFavorCasa")) & Chr(34)
        sLinea = sLinea & " GCC=" & Chr(34) & Trim(aRow.Item("NGolesEnContraCasa")) & Chr(34)

        sLinea = sLinea & " PJF=" & Chr(34) & Trim(aRow.Item("NPartidosJugadosFuera")) & Chr(34)
        sLinea = sLinea & " PGF=" & Chr(34) & Trim(aRow.Item("NPartidosGanadosFuera")) & Chr(34)
        sLinea = sLinea & " PEF=" & Chr(34) & Trim(aRow.Item("NPartidosEmpatadosFuera")) & Chr(34)
        sLinea = sLinea & " PPF=" & Chr(34) & Trim(aRow.Item("NPartidosPerdidosFuera")) & Chr(34)
        sLinea = sLinea & " GFF=" & Chr(34) & Trim(aRow.Item("NGolesAFavorFuera")) & Chr(34)
        sLinea = sLinea & " GCF=" & Chr(34) & Trim(aRow.Item("NGolesEnContraFuera")) & Chr(34)

        sLinea = sLinea & " PTOC=" & Chr(34) & Trim(aRow.Item("PuestoC")) & Chr(34)

        Select Case Datos_Compe.idTipoCompe
            Case 4 ' LIGA
                Dim sGB As String
                ' GB is stored times 100. After formatting with one decimal, a trailing ",0" or
                ' ".0" is removed with either decimal mark; for example, 350 gives "3.5" and 300
                ' gives "3".
                sGB = String.Format("{0:0.0}", aRow.Item("GB") / 100)
                sGB = Replace(sGB, ",0", "", 1, -1)
                sGB = Replace(sGB, ".0", "", 1, -1)
                sLinea = sLinea & " GB=" & Chr(34) & sGB & Chr(34)
        End Select
        sLinea = sLinea & " PI=" & Chr(34) & Trim(aRow.Item("idEstado")) & Chr(34)

        Select Case Datos_Compe.idDeporte
            ' These sport codes get an empty COR, so the short name is not used for them.
            Case 12, 112, 212, 13, 113, 19, 119, 219, 72, 172, 272 ' Billar / Bolos / Golf / Remo
                sLinea = sLinea & " COR=" & Chr(34) & Chr(34)

            Case Else

                sLinea = sLinea & " COR=" & Chr(34) & Trim(aRow.Item("abrEquipo")) & Chr(34)
        End Select

        sLinea = sLinea & " PAIS=" & Chr(34) & Trim(aRow.Item("Pais")) & Chr(34)
        sLinea = sLinea & " PACOI=" & Chr(34) & Trim(aRow.Item("PaisCOI")) & Chr(34)

        ' VA is left out for rounds 0 and 1. Otherwise it is the previous position minus the
        ' current one; for example, 5th last round and 2nd now gives VA="3", and a team with no
        ' previous row gets "0".
        Select Case aRow.Item("Jornada")

            Case 0, 1
            Case Else
                Select Case aRow.Item("PuestoAnterior")
                    Case -1
                        sLinea = sLinea & " VA=" & Chr(34) & "0" & Chr(34)

                    Case Else
                        sLinea = sLinea & " VA=" & Chr(34) & Trim(CStr(aRow.Item("PuestoAnterior") - aRow.Item("Puesto"))) & Chr(34)

                End Select

        End Select

        sLinea = sLinea & " PUNC=" & Chr(34) & Trim(aRow.Item("NPuntosCasa")) & Chr(34)
        sLinea = sLinea & " PUNF=" & Chr(34) & Trim(aRow.Item("NPuntosFuera")) & Chr(34)

        Select Case Datos_Compe.idTipoCompe
            Case 4 ' LIGA
                ' Only leagues get conference counts, the streak and the last-ten record, each
                ' looked up per team from the calendar with a window of 10 matches.
                sLinea = sLinea & " PJCONF=" & Chr(34) & Trim(aRow.Item("ConJ")) & Chr(34)
                sLinea = sLinea & " PGCONF=" & Chr(34) & Trim(aRow.Item("ConG")) & Chr(34)
                sLinea = sLinea & " PPCONF=" & Chr(34) & Trim(aRow.Item("ConP")) & Chr(34)
                sLinea = sLinea & " RACHA=" & Chr(34) & Trim(CSF_Sacar_Racha(10, aRow.Item("idEquipo"))) & Chr(34)
                sLinea = sLinea & " ULT10=" & Chr(34) & Trim(CSF_Sacar_Ultimos_Partidos(10, aRow.Item("idEquipo"))) & Chr(34)

        End Select

        'YA CLASIFICADO
        Try
            ' -1 writes an empty COPJ; other values are divided by 1000 with two decimals, so 1500
            ' gives "1.50". If the column is absent or unreadable, the exception is caught and
            ' COPJ is written empty.
            If aRow.Item("YaClasificado") = -1 Then
                sLinea = sLinea & " COPJ=" & Chr(34) & Chr(34)
            Else
                sLinea = sLinea & " COPJ=" & Chr(34) & String.Format("{0:0.00}", aRow.Item("YaClasificado") / 1000) & Chr(34)
            End If
        Catch Ex As Exception
            sLinea = sLinea & " COPJ=" & Chr(34) & Chr(34)
        End Try

        '-----------------------------
        'Cierre de etiqueta XML
        '-----------------------------
        sLinea = sLinea & "></Equipo>"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)

    End Sub

    ''' <summary>
    ''' Builds a doubles name from a packed id. The id is padded to ten digits, and each five-digit
    ''' half plus idDeporte times 1000000 is the id of one player.
    ''' </summary>
    Function CSF_Sacar_Nombre_Jugadores_Dobles(ByVal iEqu As Integer) As String

        CSF_Sacar_Nombre_Jugadores_Dobles = ""

        Dim adapBD As Odbc.OdbcDataAdapter
        Dim dtbJuga As DataTable
        Dim sSQL As String
        Dim iRec As Short

        Dim sEquipo10 As String = String.Format("{0:0000000000}", iEqu)

        Dim iJug(2) As Integer
        ' For example, sport 12 and id 123400567 pad to "0123400567", giving player ids 12001234
        ' and 12000567.
        iJug(1) = Datos_Compe.idDeporte * 1000000 + CInt(Mid(sEquipo10, 1, 5))
        iJug(2) = Datos_Compe.idDeporte * 1000000 + CInt(Mid(sEquipo10, 6, 5))

        Dim sNombre_Aux As String = ""
        For iRec = 1 To 2

            sSQL = "SELECT * FROM Jugadores"
            sSQL = sSQL & " WHERE idDeporte = " & Trim(Datos_Compe.idDeporte)
            sSQL = sSQL & "   AND idJugador = " & Trim(iJug(iRec))

            dtbJuga = New DataTable
            Try
                adapBD = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
                adapBD.Fill(dtbJuga)
                adapBD.Dispose()

            Catch Ex As Exception
                WriteLog(Ex.ToString)
                Exit Function
            End Try
            adapBD = Nothing

            ' The two names are joined with no separator; a player not found adds one space
            ' instead. If a query fails, the function returns the empty string it was given on
            ' entry.
            If dtbJuga.Rows.Count > 0 Then
                sNombre_Aux = sNombre_Aux & Trim(dtbJuga.Rows(0).Item("nbJugador"))
            Else
                sNombre_Aux = sNombre_Aux & " "
            End If
            dtbJuga = Nothing

        Next

        CSF_Sacar_Nombre_Jugadores_Dobles = sNombre_Aux

    End Function

    ''' <summary>
    ''' Writes the DG general-data line and then prepares strDatosEnvio for the main file. FN and FG
    ''' are read from sFichero_XML and sFichero_XML_FG, so CSF_Generar must have built those names
    ''' first.
    ''' </summary>
    Sub CSF_Seccion_Datos_Generales()

        sLinea = "<DG ID=""" & Trim(Datos_Compe.idCompe) & """"
        sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"

        Select Case Datos_Compe.idDeporte
            Case 9, 109 ' Tiro Internacional  / Hockey
                ' Sports 9 and 109 write the raw round number, the fixed general id 999999 and the
                ' extra attributes from Get_Atributos_PETA_PGRAL.
                sLinea = sLinea & " Fch=""" & Datos_JOR.sFec & """"
                sLinea = sLinea & " JOR=""" & Trim(CStr(Datos_JOR.idJor)) & """"
                sLinea = sLinea & " CLFGRAL=""999999"""
                sLinea = sLinea & " TCOM=""" & Trim(CStr(Datos_Compe.idTipoCompe)) & """"
                sLinea = sLinea & " DEP=""" & Trim(CStr(Datos_Compe.idDeporte)) & """"
                sLinea = sLinea & " FN=""" & Trim(sFichero_XML) & """"
                sLinea = sLinea & " FG=""" & Trim(sFichero_XML_FG) & """"
                sLinea = sLinea & Mdl_Generales.Get_Atributos_PETA_PGRAL()

            Case 11, 10, 111, 211 ' Liguilla / Golf
                sLinea = sLinea & " Fch=""" & Datos_JOR.sFec & """"
                ' These sports also use 999999, but map round 0 to JOR="1".
                If Datos_JOR.idJor = 0 Then
                    sLinea = sLinea & " JOR=""1"""
                Else
                    sLinea = sLinea & " JOR=""" & Trim(CStr(Datos_JOR.idJor)) & """"
                End If
                sLinea = sLinea & " CLFGRAL=""999999"""
                sLinea = sLinea & " TCOM=""" & Trim(CStr(Datos_Compe.idTipoCompe)) & """"
                sLinea = sLinea & " DEP=""" & Trim(CStr(Datos_Compe.idDeporte)) & """"
                sLinea = sLinea & " FN=""" & Trim(sFichero_XML) & """"
                sLinea = sLinea & " FG=""" & Trim(sFichero_XML_FG) & """"
                sLinea = sLinea & Mdl_Generales.Get_Atributos_PETA_PGRAL()

            Case Else
                ' Phase 0 gives empty FASE and FA and CODF="00". Any other phase indexes
                ' Array_Titulos_Fases by idFas for its title.
                Select Case Datos_JOR.idFas
                    Case 0 ' Sin fases planificadas
                        sLinea = sLinea & " FASE=" & Chr(34) & Chr(34)
                        sLinea = sLinea & " CODF=" & """00"""
                        sLinea = sLinea & " FA=" & Chr(34) & Chr(34)

                    Case Else
                        sLinea = sLinea & " FASE=""" & ANSI_To_UTF8(Trim(Array_Titulos_Fases(Datos_JOR.idFas))) & Chr(34)
                        sLinea = sLinea & " CODF=" & Chr(34) & String.Format("{0:00}", Datos_JOR.idFas) & Chr(34)
                        sLinea = sLinea & " FA=" & Chr(34) & String.Format("{0:00}", Datos_JOR.idFas) & Chr(34)
                End Select

                ' Round 0 is written as "01", matching the "_01" suffix in the file name.
                If Datos_JOR.idJor = 0 Then
                    sLinea = sLinea & " JOR=" & Chr(34) & "01" & Chr(34)
                Else
                    sLinea = sLinea & " JOR=" & Chr(34) & String.Format("{0:00}", Datos_JOR.idJor) & Chr(34)
                End If

                '-------------------------------------------------------------------------------------------------------------

                sLinea = sLinea & " ELI=" & Chr(34) & Chr(34)

                sLinea = sLinea & " TCOM=" & Chr(34) & Trim(CStr(Datos_Compe.idTipoCompe)) & Chr(34)
                sLinea = sLinea & " DEP=" & Chr(34) & Trim(CStr(Datos_Compe.idDeporte)) & Chr(34)
                sLinea = sLinea & " FN=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
                sLinea = sLinea & " FG=" & Chr(34) & Trim(sFichero_XML_FG) & Chr(34)

                sLinea = sLinea & " FE=" & Chr(34) & Trim(Datos_JOR.sFec) & Chr(34)
                sLinea = sLinea & " TEQU=" & Chr(34) & Trim(CStr(Datos_Compe.idTipoEquipo)) & Chr(34)
                sLinea = sLinea & " DIV=" & Chr(34) & Trim(CStr(Datos_Compe.Division)) & Chr(34)
                sLinea = sLinea & " TFAS=" & Chr(34) & Trim(CStr(Datos_JOR.idTipoFas)) & Chr(34)

        End Select

        ' TS is the local time as fourteen digits, year down to second, with no separators.
        Dim dtAhora As Date = My.Computer.Clock.LocalTime
        sLinea = sLinea & " TS=" & Chr(34) & String.Format("{0:0000}", dtAhora.Year) & _
                 String.Format("{0:00}", dtAhora.Month) & _
                 String.Format("{0:00}", dtAhora.Day) & _
                 String.Format("{0:00}", dtAhora.Hour) & _
                 String.Format("{0:00}", dtAhora.Minute) & _
                 String.Format("{0:00}", dtAhora.Second) & _
                 Chr(34)
        sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
        sLinea = sLinea & " TEMP=""" & Trim(CStr(Datos_Compe.Temporada)) & """"

        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(vbTab & sLinea)

        ' Clears the send data and fills it for the main file. CSF_Generar later reuses it and
        ' switches only the service and file-name fields for the CGF copy.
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
        strDatosEnvio.FG = sFichero_XML_FG
        strDatosEnvio.FN = sFichero_XML
        ' Both values join the two numbers as text; for example, competition 42 and round 7 give
        ' "427".
        strDatosEnvio.ValdeGameId = Trim(Datos_Compe.idCompe) & Trim(Datos_JOR.idJor)
        strDatosEnvio.ValdeMatchDay = Trim(Datos_Compe.idCompe) & Trim(Datos_JOR.idJor)

    End Sub

    ''' <summary>
    ''' Writes one JOR block. Parameter 0 covers the round's events; 999999 covers the general
    ''' standings. Each event becomes a CLF holding its Puesto lines.
    ''' </summary>
    Sub CSF_Clasificaciones_Otros_Deportes_Seccion_Jornada(ByVal idTipoClf As Integer)
        'varios xml dentro de cada jornada
        'cada xml con su clasificacion por nbLoc
        'y con su calendario 0 y ++ de las pruebas de cada Loc.

        Dim i As Integer
        Dim iTot As Integer

        Dim dtbCalen As DataTable
        Dim adapBD As Odbc.OdbcDataAdapter
        Dim sSQL As String

        '-----------------------------
        'Leemos las diferentes pruebas del dia de la Jornada
        sSQL = "SELECT Jornada "
        ' The first calendar row of the round sets Datos_JOR.sEtapa (used as the JOR DESC) and
        ' idGP. If the round has no rows, the values from the previous call stay in place.
        sSQL = sSQL & ", nbLoc, idLoc"
        sSQL = sSQL & " FROM Calendario CAL"
        sSQL = sSQL & " WHERE CAL.idCompe = " & Trim(Datos_Compe.idCompe)
        sSQL = sSQL & "   AND CAL.Jornada = " & Trim(Datos_JOR.idJor)

        dtbCalen = New DataTable
        Try
            adapBD = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            adapBD.Fill(dtbCalen)
            adapBD.Dispose()

        Catch Ex As Exception
            WriteLog(Ex.ToString)

            Exit Sub
        End Try
        adapBD = Nothing

        If dtbCalen.Rows.Count > 0 Then
            Datos_JOR.sEtapa = Trim(dtbCalen.Rows(0).Item("nbLoc"))
            Datos_JOR.idGP = dtbCalen.Rows(0).Item("idLoc")
        End If
        dtbCalen = Nothing
        '-----------------------------


        '-----------------------------
        'Leemos las diferentes pruebas del dia de la Jornada
        sSQL = "SELECT CAL.Jornada as Jornada "
        ' idPruebaUnico is read as an absolute value, so both signs of a stored id select and
        ' display the same way.
        sSQL = sSQL & ", nbLoc"
        sSQL = sSQL & ", ABS(idPruebaUnico) as idPruebaUnico"
        sSQL = sSQL & ", nbPrueba"
        sSQL = sSQL & ", idPrueba"
        sSQL = sSQL & ", idLoc"
        sSQL = sSQL & " FROM Calendario CAL"
        ' Although this is a LEFT JOIN, the conditions on idPruebaUnico in WHERE drop calendar
        ' rows that have no matching event. Only rows with an event are listed.
        sSQL = sSQL & " LEFT OUTER JOIN CalendarioPruebas PRU ON PRU.idCompe = CAL.idCompe"
        sSQL = sSQL & "                                      AND PRU.Jornada = CAL.Jornada"
        sSQL = sSQL & "                                      AND ABS(PRU.idPruebaUnico) NOT IN (30)" ' 30: Directo
        sSQL = sSQL & " WHERE CAL.idCompe = " & Trim(Datos_Compe.idCompe)

        Select Case idTipoClf
            Case 999999 ' Clasificación GENERAL
                ' The general block reads the latest round that has a main-race general result and
                ' takes events 101 to 299. The round block takes the current round's events under
                ' 100.
                sSQL = sSQL & "   AND CAL.Jornada = " & Trim(CSF_Sacar_Jornada_General(Datos_JOR.idJor))
                sSQL = sSQL & "   AND ABS(idPruebaUnico) > 100 "
                sSQL = sSQL & "   AND ABS(idPruebaUnico) < 300 "

            Case Else
                sSQL = sSQL & "   AND CAL.Jornada = " & Trim(Datos_JOR.idJor)
                sSQL = sSQL & "   AND ABS(idPruebaUnico) < 100 "
        End Select

        sSQL = sSQL & " ORDER BY PRU.Orden"
        dtbCalen = New DataTable
        Try
            adapBD = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            adapBD.Fill(dtbCalen)
            adapBD.Dispose()

        Catch Ex As Exception
            WriteLog(Ex.ToString)

            Exit Sub
        End Try
        adapBD = Nothing

        Select Case idTipoClf
            Case 999999 ' Clasificación GENERAL
                ' The general block's JOR ID is 999999 itself, so readers can tell it apart from
                ' the round block.
                sLinea = "<JOR ID=" & Chr(34) & Trim(CStr(idTipoClf)) & Chr(34)

            Case Else


                sLinea = "<JOR ID=" & Chr(34) & Trim(CStr(Datos_JOR.idJor)) & Chr(34)

        End Select
        sLinea = sLinea & "  DESC=""" & ANSI_To_UTF8(Datos_JOR.sEtapa) & Chr(34)

        Select Case Datos_Compe.idDeporte
            Case 11, 10, 111 'Liguilla / Tiro al Plato

                If dtbCalen.Rows.Count > 0 Then
                    ' i is still 0 here, so IDGP and NBGP come from the first event row, in
                    ' PRU.Orden order.
                    sLinea = sLinea & "  IDGP=""" & Trim(dtbCalen.Rows(i).Item("idLoc")) & Chr(34)
                    sLinea = sLinea & "  NBGP=""" & ANSI_To_UTF8(dtbCalen.Rows(i).Item("nbLoc")) & Chr(34)
                End If

            Case Else

        End Select

        sLinea = sLinea & ">"
        streamWriter.WriteLine(vbTab & sLinea)

        '-----------------------------
        iTot = dtbCalen.Rows.Count - 1
        ' Each event writes its CLF opening line and its positions here; the matching closing tag
        ' is written right after.
        For i = 0 To iTot

            CSF_Seccion_CLF_Clasificaciones_Otros_Deportes(idTipoClf, dtbCalen.Rows(i))
            CSF_Seccion_PUESTO_Clasificaciones_Otros_Deportes(dtbCalen.Rows(i).Item("idPrueba"), dtbCalen.Rows(i).Item("idPruebaUnico"))

            streamWriter.WriteLine(vbTab & vbTab & "</CLF>")

        Next

        dtbCalen = Nothing
        streamWriter.WriteLine(vbTab & "</JOR>")


    End Sub

    ''' <summary>
    ''' Returns the latest round, up to and including the one given, that has a main-race (101)
    ''' general result (idClf 99). For example, with results stored for rounds 1, 3 and 5, asking
    ''' for 4 returns 3.
    ''' </summary>
    Function CSF_Sacar_Jornada_General(ByVal iJornada As Short) As Short

        CSF_Sacar_Jornada_General = iJornada
        Dim iJornada_General As Short = iJornada

        Dim dtbClasi As DataTable
        Dim adapBD As Odbc.OdbcDataAdapter
        Dim sSQL As String

        sSQL = "SELECT MAX(Jornada) as Jor "
        sSQL = sSQL & " FROM ClasificacionPruebas"

        sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sSQL = sSQL & "   AND idClf = 99"
        sSQL = sSQL & "   AND idPruebaUnico = 101" ' Carrerra Principal
        sSQL = sSQL & "   AND Jornada <= " & Trim(iJornada)

        dtbClasi = New DataTable
        Try
            adapBD = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            adapBD.Fill(dtbClasi)
            adapBD.Dispose()

        Catch Ex As Exception
            WriteLog(Ex.ToString)
            Exit Function
        End Try
        adapBD = Nothing

        ' MAX gives NULL when no round qualifies, and then the round passed in is kept. If the
        ' query fails, that same value is returned, because it was set on entry.
        If dtbClasi.Rows.Count > 0 Then
            If IsDBNull(dtbClasi.Rows(0).Item("Jor")) = False Then
                iJornada_General = dtbClasi.Rows(0).Item("Jor")
            End If
        End If

        dtbClasi = Nothing

        CSF_Sacar_Jornada_General = iJornada_General

    End Function

    ''' <summary>
    ''' Writes the opening CLF tag of one event. The tag is left open on purpose, because the caller
    ''' writes the Puesto lines and then the closing tag.
    ''' </summary>
    Sub CSF_Seccion_CLF_Clasificaciones_Otros_Deportes(ByVal idTipoClf As Integer, ByVal aRow As DataRow)

        '-----------------------------------------------------------------------
        'Creamos la apertura del Clf
        '-----------------------------------------------------------------------
        Select Case idTipoClf
            Case 999999 ' Clasificación GENERAL
                Select Case Datos_Compe.idDeporte
                    Case 211, 9, 109

                        ' General ids are shown minus 100: for example, 103 gives ID "3" for
                        ' sports 211, 9 and 109, and "03" for the others.
                        sLinea = "<CLF ID=" & Chr(34) & Trim(CStr(aRow.Item("idPruebaUnico") - 100)) & Chr(34)
                    Case Else
                        sLinea = "<CLF ID=" & Chr(34) & String.Format("{0:00}", aRow.Item("idPruebaUnico") - 100) & Chr(34)
                End Select

                sLinea = sLinea & " ParDES=""" & ANSI_To_UTF8(Trim(aRow.Item("nbPrueba"))) & Chr(34)
                Select Case Datos_Compe.idDeporte
                    Case 9, 109 ' Tiro Internacional
                        sLinea = sLinea & " PrbID=" & Chr(34) & Trim(CStr(aRow.Item("idPruebaUnico") - 100)) & Chr(34)

                    Case Else
                        ' Division 16 keeps the full general id as PrbID; other divisions subtract
                        ' 100 like the ID.
                        Select Case Datos_Compe.Division
                            Case 16 ' Escolar
                                sLinea = sLinea & " PrbID=" & Chr(34) & Trim(CStr(aRow.Item("idPruebaUnico"))) & Chr(34)

                            Case Else
                                sLinea = sLinea & " PrbID=" & Chr(34) & Trim(CStr(aRow.Item("idPruebaUnico") - 100)) & Chr(34)
                        End Select

                End Select

            Case Else

                ' For a round block, the ID is the round number and ParDES is the venue name
                ' (nbLoc), instead of the event name.
                sLinea = "<CLF ID=" & Chr(34) & Trim(CStr(Datos_JOR.idJor)) & Chr(34)
                sLinea = sLinea & " ParDES=""" & ANSI_To_UTF8(Trim(aRow.Item("nbLoc"))) & Chr(34)
                Select Case Datos_Compe.idDeporte
                    Case 9, 109 ' Tiro Internacional
                        sLinea = sLinea & " PrbID=" & Chr(34) & Trim(aRow.Item("idPruebaUnico")) & Chr(34)
                    Case Else
                        'PrbID: Es un numero que podemos indicar desde BD para separar por prueba
                        sLinea = sLinea & " PrbID=" & Chr(34) & String.Format("{0:00}", aRow.Item("idPruebaUnico")) & Chr(34)
                End Select

        End Select

        sLinea = sLinea & " PrbDES=""" & ANSI_To_UTF8(Trim(aRow.Item("nbPrueba"))) & Chr(34)
        sLinea = sLinea & " CLFIND=" & Chr(34) & "S" & Chr(34)

        Select Case Datos_Compe.idDeporte
            Case 11 ' Liguilla
                ' For sport 11, the CLFPRB letter comes from event-id ranges: 80-99 and 193-195
                ' give T, 191-192 give M, 181-185 give D, and any other id gives an empty value.
                Select Case aRow.Item("idPruebaUnico")
                    Case 80 To 99
                        sLinea = sLinea & " CLFPRB=""T"""

                    Case 191, 192 ' Tanda Mixta
                        sLinea = sLinea & " CLFPRB=""M"""

                    Case 181 To 185
                        sLinea = sLinea & " CLFPRB=""D"""

                    Case 193 To 195
                        sLinea = sLinea & " CLFPRB=""T"""

                    Case Else

                        sLinea = sLinea & " CLFPRB="""""
                End Select

            Case 111 ' Tiro al Plato

                ' For sport 111, events 40 to 70 get "G" plus the round number, but only in the
                ' round block; the general block leaves CLFPRB empty.
                Select Case aRow.Item("idPruebaUnico")
                    Case 40 To 70 ' - Sumatorio de carrerars

                        Select Case idTipoClf
                            Case 999999 ' Clasificación GENERAL
                                sLinea = sLinea & " CLFPRB="""""
                            Case Else
                                sLinea = sLinea & " CLFPRB=""G" & Trim(CStr(Datos_JOR.idJor)) & Chr(34)

                        End Select

                    Case Else
                        sLinea = sLinea & " CLFPRB="""""
                End Select

            Case Else
                sLinea = sLinea & " CLFPRB="""""

        End Select

        sLinea = sLinea & ">"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)

    End Sub

    ''' <summary>
    ''' Writes the Puesto lines of one event. It fills CON1 to CON11, CONT and CONP from
    ''' ClasificacionPruebas and shows time gaps to the first-placed entry.
    ''' </summary>
    Sub CSF_Seccion_PUESTO_Clasificaciones_Otros_Deportes(ByVal idPrueba As Integer, ByVal idPruebaUnico As Short)

        Dim iHor, iHor2, iMin, iMin2, iSeg, iSeg2, iDec, iDec2 As Short

        Dim Diferencia As TimeSpan
        Dim TiemPrimero As TimeSpan

        Dim dtbClasi As DataTable
        Dim i As Integer
        Dim iTot As Integer
        Dim adapBD As Odbc.OdbcDataAdapter
        Dim sSQL As String
        Dim iPos As Short

        Dim sNbJugador As String
        Dim sPtos As String = ""

        Dim sTmp As String = ""

        '--------------------------------------------
        Dim sPruebasGanadas_por_CadaEquipo As String
        '--------------------------------------------


        sSQL = "SELECT Puesto "
        ' Country and country code are read twice, once through the player and once through the
        ' team, so later code can choose per event.
        sSQL = sSQL & ", CLF.idJugador"
        sSQL = sSQL & ", IFNULL(ncJugador,'') as ncJugador"
        sSQL = sSQL & ", IFNULL(JUG.Pais,'') as PaisJug"
        sSQL = sSQL & ", IFNULL(EQU.Pais,'') as PaisEqu"
        sSQL = sSQL & ", CLF.idEquipo"
        sSQL = sSQL & ", IFNULL(nbEquipo,'') as nbEquipo"
        sSQL = sSQL & ", IFNULL(abrEquipo,'') as abrEquipo"
        sSQL = sSQL & ", IFNULL(TEM.Dorsal,0) as Dorsal"
        sSQL = sSQL & ", Tiempo_hor"
        sSQL = sSQL & ", Tiempo_min"
        sSQL = sSQL & ", Tiempo_seg"
        sSQL = sSQL & ", Tiempo_dec"
        sSQL = sSQL & ", Puntos"
        sSQL = sSQL & ", PuntosVR"
        sSQL = sSQL & ", Vueltas"
        sSQL = sSQL & ", EtapaAbandono"
        sSQL = sSQL & ", Abandono"
        sSQL = sSQL & ", Descalificado"
        sSQL = sSQL & ", IFNULL(PAISJ.PaisINT,'') as PaisCoiJug"
        sSQL = sSQL & ", IFNULL(PAISE.PaisINT,'') as PaisCoiEqu"
        sSQL = sSQL & ", IFNULL(PuestosTmp,'') as PuestosTmp"


        sSQL = sSQL & " FROM ClasificacionPruebas CLF"
        sSQL = sSQL & " LEFT OUTER JOIN Jugadores JUG   ON JUG.idJugador = CLF.idJugador"
        sSQL = sSQL & " LEFT OUTER JOIN Equipos   EQU   ON EQU.idEquipo  = CLF.idEquipo"
        sSQL = sSQL & " LEFT OUTER JOIN Paises    PAISJ ON PAISJ.Pais    = JUG.Pais"
        sSQL = sSQL & " LEFT OUTER JOIN Paises    PAISE ON PAISE.Pais    = EQU.Pais"
        sSQL = sSQL & " LEFT OUTER JOIN JugadoresTemporadas TEM   ON TEM.idJugador = CLF.idJugador"
        sSQL = sSQL & "                                          AND TEM.idCompe   = CLF.idCompe"
        sSQL = sSQL & " WHERE CLF.idCompe = " & Trim(Datos_Compe.idCompe)
        ' Only per-round (1) and general (99) result rows are read.
        sSQL = sSQL & "   AND idClf   IN(1, 99)"


        '---------------------------------------------------------------------------------------
        Select Case idPruebaUnico
            ' Retirements (106) collect every round up to the current one, with no event filter,
            ' ordered by the stage of retirement; their position ID is left blank.
            Case 106 ' Abandono

                '--------------------------------------------------------
                sSQL = sSQL & "   AND CLF.Jornada <= " & Trim(CStr(Datos_JOR.idJor))
                '--------------------------------------------------------

            Case 101, 104
                ' The general events 101 and 104 read the latest round with a general result
                ' instead of the current round.
                sSQL = sSQL & "   AND CLF.Jornada = " & Trim(CStr(CSF_Sacar_Jornada_General(Datos_JOR.idJor)))

                sSQL = sSQL & "   AND CLF.idPrueba = " & Trim(CStr(idPrueba))

            Case Else
                sSQL = sSQL & "   AND CLF.Jornada = " & Trim(CStr(Datos_JOR.idJor))
                sSQL = sSQL & "   AND CLF.idPrueba = " & Trim(CStr(idPrueba))
        End Select
        '---------------------------------------------------------------------------------------

        sSQL = sSQL & "   AND CLF.idPruebaUnico = " & Trim(CStr(idPruebaUnico))

        If idPruebaUnico = 106 Then ' Abandono ' Puesto de abandono
            sSQL = sSQL & " ORDER BY EtapaAbandono"

        Else
            sSQL = sSQL & " ORDER BY Puesto"

        End If

        dtbClasi = New DataTable
        Try
            adapBD = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            adapBD.Fill(dtbClasi)
            adapBD.Dispose()

        Catch Ex As Exception
            WriteLog(Ex.ToString)
            Exit Sub
        End Try
        adapBD = Nothing

        iTot = dtbClasi.Rows.Count - 1
        For i = 0 To iTot

            '------------------------------
            'Abrimos el puesto
            sLinea = "<Puesto ID="""
            Select Case idPruebaUnico
                Case 106 'abandono
                    sLinea = sLinea & " "
                Case Else
                    sLinea = sLinea & Trim(dtbClasi.Rows(i).Item("Puesto"))

            End Select
            sLinea = sLinea & Chr(34)

            '-------------------------------------------------------------------------------------------------
            'Datos jugador
            sLinea = sLinea & " CJ=" & Chr(34) & Trim(dtbClasi.Rows(i).Item("idJugador")) & Chr(34)
            ' Events 80 to 95 show PuestosTmp as the name instead of the player's short name.
            Select Case idPruebaUnico
                Case 80 To 95 ' Tiro Pichon
                    sLinea = sLinea & " NJ=" & Chr(34) & ANSI_To_UTF8(Trim(dtbClasi.Rows(i).Item("PuestosTmp"))) & Chr(34)

                Case Else
                    sLinea = sLinea & " NJ=" & Chr(34) & ANSI_To_UTF8(Trim(dtbClasi.Rows(i).Item("ncJugador"))) & Chr(34)
            End Select

            sLinea = sLinea & " CE=" & Chr(34) & Trim(dtbClasi.Rows(i).Item("idEquipo")) & Chr(34)

            Select Case Datos_Compe.idDeporte
                Case 9, 109 ' HOCKEY - TIRO
                    Select Case idPruebaUnico
                        ' For sports 9 and 109, team events 4 and 104 show the full team name;
                        ' other events show the short name.
                        Case 4, 104
                            sLinea = sLinea & " NE=" & Chr(34) & ANSI_To_UTF8(Trim(dtbClasi.Rows(i).Item("nbEquipo"))) & Chr(34)
                        Case Else
                            sLinea = sLinea & " NE=" & Chr(34) & ANSI_To_UTF8(Trim(dtbClasi.Rows(i).Item("abrEquipo"))) & Chr(34)
                    End Select
                    sLinea = sLinea & " DO=" & Chr(34) & (Trim(dtbClasi.Rows(i).Item("Dorsal"))) & Chr(34)

                Case Else
                    sLinea = sLinea & " NE=" & Chr(34) & ANSI_To_UTF8(Trim(dtbClasi.Rows(i).Item("nbEquipo"))) & Chr(34)
                    sLinea = sLinea & " DO=" & Chr(34) & Trim(dtbClasi.Rows(i).Item("Dorsal")) & Chr(34)
            End Select

            '-------------------------------------
            'Tiempos
            'Este concepto dependerá de cada deporte.
            'En carrera se corresponde con el tiempo de carrera.
            sLinea = sLinea & " CON1=" & Chr(34) & Chr(34) 'Este campo no se utiliza

            ' The first-placed row sets the leader time used for every later row's gap. This
            ' depends on ORDER BY Puesto putting position 1 first; without such a row, the leader
            ' time stays at zero.
            Select Case dtbClasi.Rows(i).Item("Puesto")

                Case 1
                    iHor2 = dtbClasi.Rows(i).Item("Tiempo_hor")
                    iMin2 = dtbClasi.Rows(i).Item("Tiempo_min")
                    iSeg2 = dtbClasi.Rows(i).Item("Tiempo_seg")
                    iDec2 = dtbClasi.Rows(i).Item("Tiempo_dec")

                    Select Case Datos_Compe.idDeporte
                        Case 111
                            ' Sport 111 stores tenths, so they are multiplied by 100 to get the
                            ' milliseconds that TimeSpan expects.
                            iDec2 = iDec2 * 100
                    End Select

                    Select Case Datos_Compe.idDeporte
                        Case 9, 109, 211 ' HOCKEY - TIRO A ARCO // PATO

                            sTmp = String.Format("{0:00}:{1:00}:{2:00}", dtbClasi.Rows(i).Item("Tiempo_hor"), dtbClasi.Rows(i).Item("Tiempo_min"), dtbClasi.Rows(i).Item("Tiempo_seg"))

                        Case 11, 10 'Liguilla

                            sTmp = String.Format("{0:00}:{1:00}:{2:00}.{3:000}", dtbClasi.Rows(i).Item("Tiempo_hor"), dtbClasi.Rows(i).Item("Tiempo_min"), dtbClasi.Rows(i).Item("Tiempo_seg"), dtbClasi.Rows(i).Item("Tiempo_dec"))

                        Case 111 'Tiro al Plato
                            sTmp = String.Format("{0:00}:{1:00}:{2:00}.{3:0}", dtbClasi.Rows(i).Item("Tiempo_hor"), dtbClasi.Rows(i).Item("Tiempo_min"), dtbClasi.Rows(i).Item("Tiempo_seg"), dtbClasi.Rows(i).Item("Tiempo_dec"))

                    End Select

                Case Else

                    iHor = dtbClasi.Rows(i).Item("Tiempo_hor")
                    iMin = dtbClasi.Rows(i).Item("Tiempo_min")
                    iSeg = dtbClasi.Rows(i).Item("Tiempo_seg")
                    iDec = dtbClasi.Rows(i).Item("Tiempo_dec")
                    Select Case Datos_Compe.idDeporte
                        Case 111
                            iDec = iDec * 100
                    End Select

                    ' The five-argument TimeSpan takes days, hours, minutes, seconds and
                    ' milliseconds; days are always 0 here.
                    TiemPrimero = New TimeSpan(0, iHor2, iMin2, iSeg2, iDec2)

                    Diferencia = New TimeSpan(0, iHor, iMin, iSeg, iDec)

                    Diferencia = Diferencia.Subtract(TiemPrimero)

                    Select Case Datos_Compe.idDeporte
                        Case 9, 109, 211 ' HOCKEY - TIRO A ARCO // PATO
                            sTmp = ("+" & String.Format("{0:00}:{1:00}:{2:00}", (Diferencia.Days * 24) + Diferencia.Hours, Diferencia.Minutes, Diferencia.Seconds))

                        Case 11, 10 'Liguilla
                            sTmp = ("+" & String.Format("{0:00}:{1:00}:{2:00}.{3:000}", (Diferencia.Days * 24) + Diferencia.Hours, Diferencia.Minutes, Diferencia.Seconds, Diferencia.Milliseconds))

                        Case 111 ' Tiro al plato
                            ' Example for sport 111: leader 00:10:05.2 and rider 00:10:07.5 give a
                            ' gap of 2.3 s, written as "+00:00:02.3". Milliseconds / 100 turns 300
                            ' into 3.
                            sTmp = ("+" & String.Format("{0:00}:{1:00}:{2:00}.{3:0}", (Diferencia.Days * 24) + Diferencia.Hours, Diferencia.Minutes, Diferencia.Seconds, Diferencia.Milliseconds / 100))

                    End Select

                    ' A gap below the leader's time is formatted with minus signs, and any such
                    ' result is replaced by an empty CON7.
                    If InStr(sTmp, "-") > 0 Then
                        sTmp = ""
                    End If

            End Select
            '-------------------------------------

            sPtos = ""
            Select Case Datos_Compe.idDeporte
                Case 9, 109, 211
                    ' Scores are stored times 10. For these events only the integer part is shown
                    ' (257 gives "25"), and CON7 is cleared.
                    Select Case idPruebaUnico
                        Case 2, 3, 102, 103, 107
                            'Sumatorio de Puntos * 10
                            sPtos = sPtos & Trim(CStr(dtbClasi.Rows(i).Item("Puntos") \ 10))
                            sTmp = ""

                        Case 106
                            sPtos = sPtos & Trim(CStr(dtbClasi.Rows(i).Item("EtapaAbandono")))
                            sTmp = ""

                        Case Else
                            sPtos = String.Format("{0:00}:{1:00}:{2:00}", dtbClasi.Rows(i).Item("Tiempo_hor"), dtbClasi.Rows(i).Item("Tiempo_min"), dtbClasi.Rows(i).Item("Tiempo_seg"))

                    End Select

                Case 11, 10 'Liguilla
                    Select Case idPruebaUnico
                        Case 101, 104
                            ' Here the tenth digit is kept when it is not zero: 257 gives "25.7",
                            ' 250 gives "25".
                            sPtos = sPtos & Trim(CStr(dtbClasi.Rows(i).Item("Puntos") \ 10))
                            If dtbClasi.Rows(i).Item("Puntos") Mod 10 <> 0 Then sPtos = sPtos & "." & Trim(CStr(dtbClasi.Rows(i).Item("Puntos") Mod 10))
                            sTmp = ""
                        Case 180 To 199
                            sPtos = sPtos & Trim(CStr(dtbClasi.Rows(i).Item("Puntos") \ 10))
                            If dtbClasi.Rows(i).Item("Puntos") Mod 10 <> 0 Then sPtos = sPtos & "." & Trim(CStr(dtbClasi.Rows(i).Item("Puntos") Mod 10))
                            sTmp = ""
                        Case Else

                            ' Without laps down, CON2 is the race time. With laps down, CON2 and
                            ' CON7 both show the deficit, for example "+2 vueltas".
                            Select Case dtbClasi.Rows(i).Item("Vueltas")
                                Case 0 '  Carreras - Sumatorios de Puntos de Carreras
                                    sPtos = String.Format("{0:00}:{1:00}:{2:00}.{3:000}", dtbClasi.Rows(i).Item("Tiempo_hor"), dtbClasi.Rows(i).Item("Tiempo_min"), dtbClasi.Rows(i).Item("Tiempo_seg"), dtbClasi.Rows(i).Item("Tiempo_dec"))

                                Case 1
                                    sPtos = ("+" & Trim(CStr(dtbClasi.Rows(i).Item("Vueltas"))) & " vuelta")
                                    sTmp = sPtos

                                Case Else
                                    sPtos = ("+" & Trim(CStr(dtbClasi.Rows(i).Item("Vueltas"))) & " vueltas")
                                    sTmp = sPtos
                            End Select

                    End Select

                Case 111
                    Select Case idPruebaUnico
                        Case 101, 104
                            'Sumatorio de Puntos * 10
                            sPtos = sPtos & Trim(CStr(dtbClasi.Rows(i).Item("Puntos") \ 10))
                            If dtbClasi.Rows(i).Item("Puntos") Mod 10 <> 0 Then sPtos = sPtos & "." & Trim(CStr(dtbClasi.Rows(i).Item("Puntos") Mod 10))
                            sTmp = ""

                        Case Else
                            sPtos = String.Format("{0:00}:{1:00}:{2:00}.{3:0}", dtbClasi.Rows(i).Item("Tiempo_hor"), dtbClasi.Rows(i).Item("Tiempo_min"), dtbClasi.Rows(i).Item("Tiempo_seg"), dtbClasi.Rows(i).Item("Tiempo_dec"))

                    End Select

                Case Else

            End Select

            '-------------------------------------
            'Pais y  pais coi
            '-------------------------------------
            Dim sPais As String = ""
            Dim sPaisCoi As String = ""

            ' Team events 4 and 104 take the team's country in sports 9, 109 and 211, and stay
            ' empty in other sports. All other events take the player's country.
            Select Case idPruebaUnico
                Case 4, 104
                    Select Case Datos_Compe.idDeporte
                        Case 9, 109, 211
                            sPais = dtbClasi.Rows(i).Item("PaisEqu")
                            sPaisCoi = dtbClasi.Rows(i).Item("PaisCoiEqu")
                    End Select

                Case Else

                    sPais = dtbClasi.Rows(i).Item("PaisJug")
                    sPaisCoi = dtbClasi.Rows(i).Item("PaisCoiJug")
            End Select

            '-------------------------------------
            sLinea = sLinea & " CON2=" & Chr(34) & sPtos & Chr(34)
            sLinea = sLinea & " CON3=" & Chr(34) & sPais & Chr(34)
            sLinea = sLinea & " PACOI=" & Chr(34) & sPaisCoi & Chr(34)
            sLinea = sLinea & " CON7=" & Chr(34) & sTmp & Chr(34)

            sNbJugador = ""
            sPruebasGanadas_por_CadaEquipo = ""

            ' CON4 and CON8 start empty. Races won (101, 104) come from the MOTOR module. Events
            ' 5, 1, 20 and 21 reuse the times-10 score format for CON8.
            Select Case idPruebaUnico
                Case 101, 104
                    'Sumatorio de carreras ganadas
                    sNbJugador = Mdl_Xml_CSF_MOTOR.CSF_Sacar_Numero_Carreras_Ganadas(dtbClasi.Rows(i).Item("idJugador"), dtbClasi.Rows(i).Item("idEquipo"))

                Case 5
                    'Sumatorio de puntos = numero de pruebas ganadas
                    Select Case Datos_Compe.idDeporte
                        Case 11, 10, 111

                            sPtos = ""
                            If dtbClasi.Rows(i).Item("Puntos") > 0 Then

                                sPtos = Trim(CStr(dtbClasi.Rows(i).Item("Puntos") \ 10))
                                If dtbClasi.Rows(i).Item("Puntos") Mod 10 <> 0 Then sPtos = sPtos & "." & Trim(CStr(dtbClasi.Rows(i).Item("Puntos") Mod 10))
                            End If

                            sPruebasGanadas_por_CadaEquipo = Trim(sPtos)

                        Case Else

                    End Select

                Case 1, 20, 21 'carreras acumulado cerradas por jornada  // 1: piloto // 20: Gineteada // 21: cortador
                    Select Case Datos_Compe.idDeporte
                        Case 11, 10, 111

                            ' iPos is a Short, so the stored score has to fit in that range.
                            iPos = dtbClasi.Rows(i).Item("Puntos")

                            sPtos = Trim(CStr(iPos \ 10))
                            If iPos Mod 10 <> 0 Then sPtos = sPtos & "." & Trim(CStr(iPos Mod 10))

                            sPruebasGanadas_por_CadaEquipo = Trim(sPtos)

                    End Select

            End Select

            sLinea = sLinea & " CON4=" & Chr(34) & sNbJugador & Chr(34)


            sLinea = sLinea & " CON8=" & Chr(34) & sPruebasGanadas_por_CadaEquipo & Chr(34)


            'Añadimos rondas
            If dtbClasi.Rows(i).Item("PuntosVR") <> 0 Then
                sLinea = sLinea & " CON9=" & Chr(34) & "VR" & Chr(34)
            Else
                sLinea = sLinea & " CON9=" & Chr(34) & Chr(34)
            End If

            ' CON9 carries "VR" when PuntosVR is not zero. Abandono 0 or 1 is copied to CON10 with
            ' CON11 "0". Value 2 maps to CON11 "1" and value 3 to "2". Any other value writes
            ' neither attribute.
            Select Case dtbClasi.Rows(i).Item("Abandono")
                Case 0, 1

                    sLinea = sLinea & " CON10=" & Chr(34) & Trim(dtbClasi.Rows(i).Item("Abandono")) & Chr(34)

                    'Tipo de abandono (DNS // DNF // DNQ)
                    sLinea = sLinea & " CON11=" & Chr(34) & "0" & Chr(34)

                Case 2
                    sLinea = sLinea & " CON10=" & Chr(34) & "0" & Chr(34)
                    sLinea = sLinea & " CON11=" & Chr(34) & "1" & Chr(34)

                Case 3
                    sLinea = sLinea & " CON10=" & Chr(34) & "0" & Chr(34)
                    sLinea = sLinea & " CON11=" & Chr(34) & "2" & Chr(34)
            End Select


            'CONT=""
            'CONP=""
            Dim sConT As String = ""
            Dim sConP As String = ""
            ' The totals and per-race positions in CONT and CONP come from the MOTOR module, only
            ' for sports 11, 10 and 111 and general events 101 and 104.
            Select Case Datos_Compe.idDeporte
                Case 11, 10, 111 'TIRO AL PLATO y LIGUILLA
                    Select Case idPruebaUnico
                        Case 101, 104
                            sConT = Mdl_Xml_CSF_MOTOR.CSF_Sacar_Puntos_Carreras_SUM(dtbClasi.Rows(i).Item("idJugador"), dtbClasi.Rows(i).Item("idEquipo"))

                            sConP = Mdl_Xml_CSF_MOTOR.CSF_Sacar_Puestos_General_SUM(dtbClasi.Rows(i).Item("idJugador"), dtbClasi.Rows(i).Item("idEquipo"), idPruebaUnico)

                    End Select
            End Select
            sLinea = sLinea & " CONT=" & Chr(34) & sConT & Chr(34)
            sLinea = sLinea & " CONP=" & Chr(34) & sConP & Chr(34)


            sLinea = sLinea & "></Puesto>"
            streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

        Next

        dtbClasi = Nothing

    End Sub

    ''' <summary>
    ''' Loads the round, phase and date into Datos_JOR from the parameters or from the stored
    ''' results. Its result is the 0 set at entry. A failed query jumps to the end, leaving whatever
    ''' was already set.
    ''' </summary>
    Function CSF_Sacar_datos_Jornada() As Short

        CSF_Sacar_datos_Jornada = 0
        Dim dtbClasi As DataTable
        Dim adapBD As Odbc.OdbcDataAdapter
        Dim sSQL As String

        '-----------------------------------
        'Cargamos los datos de la Jornada Actual
        Datos_JOR.idJor = Datos_Param.idJor
        Datos_JOR.idFas = Datos_Param.idFas

        With Datos_JOR
            ' The default date is today as day-month-year, each part formatted with at least two
            ' digits; it is replaced once a calendar date is found.
            .sFec = String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Year)
        End With

        If Datos_JOR.idJor > 0 Then
            Datos_JOR.sFec = CSF_Sacar_Fecha_Jornada()
        End If

        'iNroCLF será un término que se carga al generar la clasificación
        'Cuyo funcionamiento será el siguiente: Cuando hay grupos, cada vez
        'que se finaliza uno se incrementa en 1 y se lanza una nueva CLF
        'La siguiente jornada reinicia la variable a 0 y cuando vuelve a
        'ocurrir el mismo caso, se repite el funcionamiento.
        Datos_JOR.iNroCLF = 0

        '-----------------------------------
        'Cargamos los datos de la Jornada Actual
        Datos_JOR.idTipoFas = 0

        ' A league (1, 4, 7) with a given round, or a knockout (2, 6, 11) with both round and
        ' phase, keeps the parameters and the date already looked up, and skips the phase-type
        ' lookup.
        Select Case Datos_Compe.idTipoCompe

            Case 1, 4, 7 ' LIGA -----------------------------------
                If Datos_JOR.idJor > 0 Then
                    GoTo tendidoCompleto
                End If
                'FIN LIGA

            Case 2, 6, 11 ' ELIMINATORIAS // KNOCK OUT -- ----------
                If Datos_JOR.idJor > 0 And Datos_JOR.idFas > 0 Then
                    GoTo tendidoCompleto
                End If
                'FIN KNOCK OUT

        End Select

        Select Case Datos_Compe.idTipoCompe
            ' Carreras Por Puntos -----------------------------------------------------
            Case 7 ' Carreras Por Puntos
                ' Points races start from -1 and take the latest round with a per-round result.
                ' Sports 9, 109 and 211 then try general results. If nothing is found, round 1 is
                ' used.
                Datos_JOR.idJor = -1
                sSQL = "SELECT MAX(Jornada) FROM ClasificacionPruebas"
                sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                sSQL = sSQL & "   AND idClf   = 1"

                dtbClasi = New DataTable
                Try
                    adapBD = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
                    adapBD.Fill(dtbClasi)
                    adapBD.Dispose()

                Catch Ex As Exception
                    WriteLog(Ex.ToString)
                    GoTo tendidoCompleto
                End Try
                adapBD = Nothing

                If dtbClasi.Rows.Count > 0 Then
                    If IsDBNull(dtbClasi.Rows(0).Item(0)) = False Then
                        Datos_JOR.idJor = dtbClasi.Rows(0).Item(0)
                    End If
                End If
                dtbClasi = Nothing

                If Datos_JOR.idJor = -1 Then

                    Select Case Datos_Compe.idDeporte
                        Case 9, 109, 211 ' Tiro Internacional

                            sSQL = "SELECT MAX(Jornada) FROM ClasificacionPruebas"
                            sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                            sSQL = sSQL & "   AND idClf   = 99"

                            dtbClasi = New DataTable
                            Try
                                adapBD = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
                                adapBD.Fill(dtbClasi)
                                adapBD.Dispose()

                            Catch Ex As Exception
                                WriteLog(Ex.ToString)
                                GoTo tendidoCompleto

                            End Try
                            adapBD = Nothing

                            If dtbClasi.Rows.Count > 0 Then
                                If IsDBNull(dtbClasi.Rows(0).Item(0)) = False Then
                                    Datos_JOR.idJor = dtbClasi.Rows(0).Item(0)
                                End If
                            End If
                            dtbClasi = Nothing

                            If Datos_JOR.idJor = -1 Then
                                Datos_JOR.idJor = 1
                            End If

                        Case Else
                            Datos_JOR.idJor = 1

                    End Select

                End If

            Case Else

                ' With no phase given, the lowest phase that has standings is taken; the latest
                ' round of that phase is then read.
                If Datos_JOR.idFas = 0 Then
                    sSQL = "SELECT MIN(CodFase) FROM Clasificacion"
                    sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)

                    dtbClasi = New DataTable
                    Try
                        adapBD = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
                        adapBD.Fill(dtbClasi)
                        adapBD.Dispose()

                    Catch Ex As Exception
                        WriteLog(Ex.ToString)
                        GoTo tendidoCompleto

                    End Try
                    adapBD = Nothing

                    If dtbClasi.Rows.Count > 0 Then
                        If IsDBNull(dtbClasi.Rows(0).Item(0)) = False Then
                            Datos_JOR.idFas = dtbClasi.Rows(0).Item(0)
                        End If
                    End If
                    dtbClasi = Nothing
                End If

                sSQL = "SELECT MAX(Jornada) FROM Clasificacion"
                sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                sSQL = sSQL & "   AND codFase = " & Trim(Datos_JOR.idFas)

                dtbClasi = New DataTable
                Try
                    adapBD = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
                    adapBD.Fill(dtbClasi)
                    adapBD.Dispose()

                Catch Ex As Exception
                    WriteLog(Ex.ToString)
                    GoTo tendidoCompleto

                End Try
                adapBD = Nothing

                If dtbClasi.Rows.Count > 0 Then
                    ' A NULL maximum keeps the round from the parameters.
                    If IsDBNull(dtbClasi.Rows(0).Item(0)) = False Then
                        Datos_JOR.idJor = dtbClasi.Rows(0).Item(0)
                    End If
                End If
                dtbClasi = Nothing

        End Select

        '-----------------------------------
        'Cargamos los datos de la Jornada Actual
        Datos_JOR.sFec = CSF_Sacar_Fecha_Jornada()

        ' The phase type is looked up only for a real phase; otherwise idTipoFas stays 0, which
        ' CSF_Generar accepts.
        If Datos_JOR.idFas > 0 Then Call Mdl_Generales.Get_Sacar_Tipo_de_Fase(Datos_JOR.idFas)

tendidoCompleto:

    End Function

    ''' <summary>
    ''' Returns the latest calendar date for the current competition, phase and round, converted
    ''' from AMD to D-M-A. With no row or a failed query, it returns the Datos_JOR.sFec value that
    ''' was current on entry.
    ''' </summary>
    Function CSF_Sacar_Fecha_Jornada() As String

        CSF_Sacar_Fecha_Jornada = Datos_JOR.sFec

        Dim dtbClasi As DataTable
        Dim adapBD As Odbc.OdbcDataAdapter
        Dim sSQL As String

        sSQL = "SELECT * FROM Calendario"
        sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sSQL = sSQL & "   AND codFase = " & Trim(Datos_JOR.idFas)
        sSQL = sSQL & "   AND Jornada = " & Trim(Datos_JOR.idJor)
        sSQL = sSQL & " ORDER BY Fecha DESC"

        dtbClasi = New DataTable
        Try
            adapBD = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            adapBD.Fill(dtbClasi)
            adapBD.Dispose()

        Catch Ex As Exception
            WriteLog(Ex.ToString)
            Exit Function
        End Try
        adapBD = Nothing

        If dtbClasi.Rows.Count > 0 Then
            CSF_Sacar_Fecha_Jornada = Formatear_Fechas(dtbClasi.Rows(0).Item("Fecha"), "AMD", "D-M-A")
        End If
        dtbClasi = Nothing

    End Function

    ''' <summary>
    ''' Returns the current streak over the last iNroPar finished matches (idEstado 7) up to the
    ''' round date. Wins give a positive number and losses a negative one. Counting stops at the
    ''' first result of the other kind.
    ''' </summary>
    Function CSF_Sacar_Racha(ByVal iNroPar As Short, ByVal iEqu As Integer) As String

        CSF_Sacar_Racha = ""
        Dim dtbCalen As DataTable
        Dim adapBD As Odbc.OdbcDataAdapter
        Dim sSQL As String

        Dim iPar As Short = 0
        Dim iPerG As Short = 0
        Dim iPerP As Short = 0
        Dim i As Integer

        sSQL = "SELECT * FROM Calendario"
        sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sSQL = sSQL & "   AND ( idLoc = " & Trim(iEqu) & " OR idVis =" & Trim(iEqu) & ")"
        sSQL = sSQL & "   AND idEstado = 7"
        ' The round date is turned back into AMD form, so the string comparison with Fecha follows
        ' calendar order.
        sSQL = sSQL & "   AND Fecha <= """ & Formatear_Fechas(Datos_JOR.sFec, "D-M-A", "AMD") & """"
        sSQL = sSQL & " ORDER BY Fecha DESC"

        dtbCalen = New DataTable
        Try
            adapBD = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            adapBD.Fill(dtbCalen)
            adapBD.Dispose()

        Catch Ex As Exception
            WriteLog(Ex.ToString)
            Exit Function
        End Try
        adapBD = Nothing

        ' Draws use up one of the iNroPar slots but neither extend nor end the streak. With no
        ' matches, the result is "0".
        For i = 0 To dtbCalen.Rows.Count - 1
            iPar = iPar + 1
            If iPar > iNroPar Then Exit For

            ' A home win, or an away match the visitors won, is a win. For example, newest first
            ' W, W, L gives "2", and L, L, L, W gives "-3".
            If iEqu = dtbCalen.Rows(i).Item("idLoc") Then

                If dtbCalen.Rows(i).Item("ResLoc") > dtbCalen.Rows(i).Item("ResVis") Then
                    If iPerP > 0 Then Exit For
                    iPerG = iPerG + 1
                End If

                If dtbCalen.Rows(i).Item("ResLoc") < dtbCalen.Rows(i).Item("ResVis") Then
                    If iPerG > 0 Then Exit For
                    iPerP = iPerP + 1
                End If

            Else

                If dtbCalen.Rows(i).Item("ResLoc") > dtbCalen.Rows(i).Item("ResVis") Then
                    If iPerG > 0 Then Exit For
                    iPerP = iPerP + 1
                End If

                If dtbCalen.Rows(i).Item("ResLoc") < dtbCalen.Rows(i).Item("ResVis") Then
                    If iPerP > 0 Then Exit For
                    iPerG = iPerG + 1
                End If
            End If

        Next

        dtbCalen = Nothing
        If iPerP > 0 Then
            CSF_Sacar_Racha = Trim(CStr(-iPerP))
        Else
            CSF_Sacar_Racha = Trim(CStr(iPerG))
        End If

    End Function

    ''' <summary>
    ''' Counts wins and losses among the last iNroPar finished matches of the current phase, up to
    ''' this round and date, as "wins-losses". Draws are not counted, so 6-3 can mean 10 matches
    ''' with one draw.
    ''' </summary>
    Function CSF_Sacar_Ultimos_Partidos(ByVal iNroPar As Short, ByVal iEqu As Integer) As String

        CSF_Sacar_Ultimos_Partidos = ""
        Dim dtbCalen As DataTable
        Dim adapBD As Odbc.OdbcDataAdapter
        Dim sSQL As String

        Dim iPar As Short = 0
        Dim iPerG As Short = 0
        Dim iPerP As Short = 0
        Dim i As Integer

        sSQL = "SELECT * FROM Calendario"
        sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sSQL = sSQL & "   AND ( idLoc = " & Trim(iEqu) & " OR idVis =" & Trim(iEqu) & ")"
        sSQL = sSQL & "   AND idEstado = 7"

        'Sacamos los ultimos XX de la jornada
        sSQL = sSQL & "   AND codFase = " & Trim(Datos_JOR.idFas)
        sSQL = sSQL & "   AND Jornada <= " & Trim(Datos_JOR.idJor)
        sSQL = sSQL & "   AND Fecha <= """ & Formatear_Fechas(Datos_JOR.sFec, "D-M-A", "AMD") & """"

        sSQL = sSQL & " ORDER BY Fecha DESC"

        dtbCalen = New DataTable
        Try
            adapBD = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            adapBD.Fill(dtbCalen)
            adapBD.Dispose()

        Catch Ex As Exception
            WriteLog(Ex.ToString)
            Exit Function
        End Try
        adapBD = Nothing

        For i = 0 To dtbCalen.Rows.Count - 1
            iPar = iPar + 1
            If iPar > iNroPar Then Exit For

            If iEqu = dtbCalen.Rows(i).Item("idLoc") Then

                If dtbCalen.Rows(i).Item("ResLoc") > dtbCalen.Rows(i).Item("ResVis") Then iPerG = iPerG + 1
                If dtbCalen.Rows(i).Item("ResLoc") < dtbCalen.Rows(i).Item("ResVis") Then iPerP = iPerP + 1

            Else

                If dtbCalen.Rows(i).Item("ResLoc") > dtbCalen.Rows(i).Item("ResVis") Then iPerP = iPerP + 1
                If dtbCalen.Rows(i).Item("ResLoc") < dtbCalen.Rows(i).Item("ResVis") Then iPerG = iPerG + 1

            End If
        Next

        dtbCalen = Nothing
        CSF_Sacar_Ultimos_Partidos = Trim(CStr(iPerG)) & "-" & Trim(CStr(iPerP))

    End Function

    ''' <summary>
    ''' Writes the DetallePuestos block from the qualifying ranges set for this competition and
    ''' phase. Each position in a range is matched to a row of the standings table passed in.
    ''' </summary>
    Sub IncluirDetalleClasificados(ByVal dtClasi As DataTable)

        '---------------------------------------------------
        'Vemos si hay que crear el Detalle de puestos clasificados
        Dim dtDetaClasi As DataTable
        Dim adapBD As Odbc.OdbcDataAdapter
        Dim sSQL As String
        '---------------------------------------------------
        Dim k, m, n As Integer
        '---------------------------------------------------

        '-----------------------------------------------------------------------------------------------------
        'Rellenamos la tabla y generamos las lineas del fichero XML
        'los dos bucles: uno para el tipo de pto. clasificado y otro para cada puesto clasificado
        '-----------------------------------------------------------------------------------------------------
        'LEMOS EL DETALLE DE LOS PTOS CLASIFICADOS 
        sSQL = "SELECT COF.Grupo AS Grupo, COF.DesdePuesto AS Desde"
        ' Range descriptions come from Conceptos of type 29, joined on the range id, and are
        ' listed in order of that id.
        sSQL = sSQL & ", COF.HastaPuesto AS Hasta, COF.idClasi AS idClasi, CON.NbConcepto as Descri "
        sSQL = sSQL & " FROM CompeticionesCLF  COF, Conceptos CON"
        sSQL = sSQL & " WHERE COF.idCompeUnico = " & Trim(Datos_Compe.idCompeUnico)
        sSQL = sSQL & "  AND COF.CodFase = " & Trim(Datos_JOR.idFas)
        sSQL = sSQL & " AND  CON.idTipo = 29"
        sSQL = sSQL & "  AND  CON.idConcepto = COF.idClasi"
        sSQL = sSQL & " ORDER BY COF.idClasi"

        dtDetaClasi = New DataTable
        Try
            adapBD = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            adapBD.Fill(dtDetaClasi)
            adapBD.Dispose()
        Catch Ex As Exception
            WriteLog(Ex.ToString)
            Exit Sub
        End Try
        adapBD = Nothing

        'Bajamos por todas las filas ó equipos de clasificación
        n = dtClasi.Rows.Count  'número de filas = número de equipos

        ' With no configured ranges, nothing is written, not even the wrapper element.
        If dtDetaClasi.Rows.Count > 0 Then

            sLinea = "<DetallePuestos>"
            streamWriter.WriteLine(vbTab & sLinea)

            Try
                For k = 0 To (dtDetaClasi.Rows.Count) - 1
                    'para cada fila de la tabla ver el tipo de equipo
                    sLinea = "<TIPO IDTIPO=" & Chr(34) & Trim(dtDetaClasi.Rows(k).Item("idClasi")) & Chr(34)
                    sLinea = sLinea & " DESTIPO=" & Chr(34) & ANSI_To_UTF8(dtDetaClasi.Rows(k).Item("Descri")) & Chr(34)
                    sLinea = sLinea & ">"
                    streamWriter.WriteLine(vbTab & vbTab & sLinea)

                    ' The loop runs from Desde to Hasta inclusive.
                    For m = (dtDetaClasi.Rows(k).Item("Desde")) To (dtDetaClasi.Rows(k).Item("Hasta"))

                        Try
                            sLinea = "<PTO ID="
                            sLinea = sLinea & " " & Chr(34) & Trim(CStr(m)) & Chr(34)
                            sLinea = sLinea & " GRP=" & Chr(34) & Trim(CStr(dtDetaClasi.Rows(k).Item("Grupo"))) & Chr(34)
                            ' Position m reads row m - 1 of the table ordered by Grupo and Puesto,
                            ' so with several groups it is the m-th row overall, not the m-th row
                            ' of one group. For example, a range from 1 to 4 reads rows 0 to 3.
                            sLinea = sLinea & " COD=" & Chr(34) & Trim(CStr(dtClasi.Rows(m - 1).Item("idEquipo"))) & Chr(34)
                            sLinea = sLinea & " NOM=" & Chr(34) & ANSI_To_UTF8(Trim(CStr(dtClasi.Rows(m - 1).Item("nbEquipo")))) & Chr(34)
                            sLinea = sLinea & "></PTO>"
                            streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

                        Catch Ex As Exception
                            ' A position with no matching row raises here. The error is logged and
                            ' that PTO line is skipped, because nothing is written until the line
                            ' is complete.
                            WriteLog("IncluirDetalleClasificados, ERR: " & Ex.ToString)

                        End Try

                    Next

                    'Al llegar al final del Bucle escribimos el cierre de la marca
                    sLinea = "</TIPO>"
                    streamWriter.WriteLine(vbTab & vbTab & sLinea)
                Next
                dtDetaClasi = Nothing

            Catch Ex As Exception

            End Try

            '---------------------------

            sLinea = "</DetallePuestos>"
            streamWriter.WriteLine(vbTab & sLinea)

        End If
        '---------------------------------------------------

    End Sub

End Module
