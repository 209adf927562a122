' Builds one standings XML file for a competition and matchday from the ODBC database, then
' publishes it. CSF_Generar drives the run. It first resolves the phase, matchday and date into
' Datos_JOR through CSF_Sacar_datos_Jornada, then derives the file names and opens the shared
' streamWriter. It writes a <Clasificaciones> document with a DG header, followed by either
' grouped team rows (CLF/Equipo) or per-event blocks (JOR/CLF/Puesto), depending on
' Datos_Compe.idDeporte. Every section writer builds its text in the shared sql and sLinea
' variables and writes through streamWriter, so the writers can only run while that writer is open
' and after Datos_JOR is filled. The finished file is checked, then either queued with
' SalvarFicheroAEnviar or copied to the online folder, and a generic CGF copy is made the same
' way.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO

Imports System.Security
Imports System.Xml
Imports System.IO.Path
Imports System.Text
Imports System.Data
Imports System.Data.Odbc
Imports System.Diagnostics

Module Mdl_Xml_CSF

    ''' <summary>
    ''' Entry point that hands straight to CSF_Generar. sMensaje is ByRef, so the caller gets back
    ''' either the error text or, in local-copy mode, the success message built during publishing.
    ''' </summary>
    Function CSF_Preparar(ByRef sMensaje As String) As Short

        CSF_Preparar = CSF_Generar(sMensaje)

    End Function

    ''' <summary>
    ''' Returns 0 on success. Otherwise it returns -2009 for an unsupported phase type, the negative
    ''' code from the matchday lookup, -7777 if the file cannot be opened, -8888 if writing fails,
    ''' -9999 if the node check reports a problem, -2003 for a copy failure or any unexpected
    ''' exception, or the non-zero code from SalvarFicheroAEnviar. Every early exit jumps to Salida,
    ''' which sits inside the outer Try.
    ''' </summary>
    Function CSF_Generar(ByRef sMensaje As String) As Short
        'Genera las siguientes secciones

        Dim iRes As Short
        Dim lDuracion_Inicio As Integer = 0
        Dim lDuracion_Proceso As Integer = 0
        Dim sPath_Destino_Online As String

        Try

            ' The tick count taken here is subtracted from the one taken at the end to print the
            ' run time when Datos_Param.bDuracion is set.
            lDuracion_Inicio = My.Computer.Clock.TickCount
            CSF_Generar = 0

            ' The result is not tested until after the phase-type check below. If the phase type
            ' is wrong, -2009 is returned even when this lookup also failed.
            iRes = CSF_Sacar_datos_Jornada()

            'Comprobar que existe el calendario de esta competición
            Select Case Datos_Compe.idDeporte
                ' These sport codes take the per-event path, which has no phases, so phase loading
                ' and the phase-type check are skipped for them.
                Case "11", "10", "111", "211", "09", "109"
                Case Else
                    ' Every other sport accepts only phase type 0 or 3. Cargar_Fases runs here,
                    ' before CSF_Seccion_Datos_Generales reads Array_Titulos_Fases for the FASE
                    ' attribute. Any other type ends the run before a file is created.
                    Select Case Datos_JOR.idTipoFas
                        Case 0, 3
                            Cargar_Fases()
                        Case Else
                            'tipo incorrecto
                            CSF_Generar = -2009
                            GoTo Salida
                    End Select
            End Select

            ' Only a negative value is an error; CSF_Sacar_datos_Jornada returns -1 when one of
            ' its queries fails.
            If iRes < 0 Then
                sMensaje = "NO EXISTE CALENDARIO EN LA COMPETICIÓN CON ID=" & Datos_Param.iCom.ToString
                CSF_Generar = iRes
                GoTo Salida
            End If

            ' Name layout is TipoXml, an underscore and the competition id padded to five digits.
            ' Example: competition 123, type 4, matchday 7 gives TipoXml & "_00123_0007.Xml".
            ' Types 2 and 11 append the two-digit phase instead, so phase 3 gives "_00123_03".
            ' Every other type appends the two-digit matchday, and matchday 0 is written as "01".
            sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)

            Select Case Datos_Compe.idTipoCompe
                Case 4
                    sFichero_XML = sFichero_XML & "_" & String.Format("{0:0000}", Datos_JOR.idJor)
                Case 2, 11
                    sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_JOR.idFas)
                ' Competition type 6 produces no file and reports success, leaving before the
                ' writer is opened.
                Case 6
                    CSF_Generar = 0
                    GoTo Salida
                Case Else
                    If Datos_JOR.idJor = 0 Then
                        sFichero_XML = sFichero_XML & "_" & "01"
                    Else
                        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_JOR.idJor)
                    End If
            End Select

            sFichero_XML = sFichero_XML & ".Xml"

            'Fichero Genérico =======================================================================
            sFichero_XML_FG = "CGF" & "_" & String.Format("{0:00000}", Datos_Param.iCom)

            sFichero_XML_FG = sFichero_XML_FG & ".Xml"

            ' Storage folder is Directorio_Almacen plus the five-digit competition id and a
            ' trailing backslash. Unidad_Almacen is prefixed whenever the full path is used, and
            ' RutaLocal is applied to the whole path.
            Dim sDirectorioDestino As String = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

            '.................................................. Abrir fichero xml

            Try
                ' False means an existing file is overwritten rather than appended to. The UTF-8
                ' encoding matches the encoding named in the XML declaration written next.
                streamWriter = New StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML), False, System.Text.Encoding.UTF8)

            Catch ex As Exception
                sMensaje = "ERROR. Nose puede abrir para escritura el archivo: " & Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML & ". " & ex.ToString
                CSF_Generar = -7777
                GoTo Salida
            End Try

            Try
                ' The document is written as plain text lines, not through an XML writer, so each
                ' section method is responsible for its own opening and closing tags.
                streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
                streamWriter.WriteLine("<Clasificaciones>")

                'DG ------------------------------------------------------------------------------------------------

                CSF_Seccion_Datos_Generales()


                '<JOR ------------------------------------------------------------------------------------------------
                'Solo con resultados por pruebas
                Select Case Datos_Compe.idDeporte
                    ' Same sport codes as the earlier check, here as numbers. Two JOR blocks are
                    ' written: 0 selects the current matchday's events, and 999999 selects the
                    ' general classification, matching the CLFGRAL value written in DG.
                    Case 11, 10, 111, 211, 9, 109


                        CSF_Clasificaciones_Otros_Deportes_Seccion_Jornada(0)
                        CSF_Clasificaciones_Otros_Deportes_Seccion_Jornada(999999)


                    ' For these sports the standings rows may be players or pairs. bDobles is a
                    ' shared flag that CSF_Seccion_Clasificacion_Detalle also reads to pick the
                    ' name source, so it must be set before either section writer runs.
                    Case 12, 112, 212
                        bDobles = CAL_Comprobar_Si_Dobles()

                        If bDobles = False Then
                            CSF_Seccion_Clasificacion()

                        Else
                            CSF_Seccion_Clasificacion_Dobles()

                        End If

                    Case Else
                        '<CLF ------------------------------------------------------------------------------------------------
                        CSF_Seccion_Clasificacion()
                End Select

                ' The writer is closed and released before the node check and the copies, because
                ' those steps read the finished file from disk.
                streamWriter.WriteLine("</Clasificaciones>")

                streamWriter.Flush()
                streamWriter.Close()

                streamWriter = Nothing

            Catch e As Exception
                ' Flush and Close are each wrapped in their own Try, so a failure in one still
                ' lets the other release the file handle. A partial file stays on disk, but -8888
                ' stops the run before anything is copied or queued.
                Try
                    streamWriter.Flush()
                Catch
                End Try
                Try
                    streamWriter.Close()
                Catch
                End Try

                streamWriter = Nothing


                sMensaje = "Error: CSF_Generar " & e.ToString
                CSF_Generar = -8888
                GoTo Salida
            End Try

            ' Comprobar_Nodos_Xml receives the file path and a comma-separated list of tag
            ' openings to look for. Per-event sports list JOR and Puesto, the others CLF and
            ' Equipo. Any non-empty result becomes sMensaje and the run ends with -9999.
            Select Case Datos_Compe.idDeporte
                Case "11", "10", "111", "211", "09", "109"
                    sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML, "<Clasificaciones>,<DG,<JOR,<CLF,<Puesto")
                Case Else
                    sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML, "<Clasificaciones>,<DG,<CLF,<Equipo")
            End Select

            If sMensaje <> "" Then
                CSF_Generar = -9999
                GoTo Salida
            End If

            ' A "REMOTO" anywhere in the online directory name, matched case-insensitively through
            ' UCase, switches publishing from a file copy to SalvarFicheroAEnviar. At this point
            ' strDatosEnvio still holds the values that CSF_Seccion_Datos_Generales loaded for the
            ' specific file.
            If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
                iRes = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML, sMensaje)
                If iRes <> 0 Then
                    sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                    CSF_Generar = iRes
                    GoTo Salida
                End If

                ' bErrorGenerando is cleared only after the specific file reaches its destination.
                ' Error exits leave it as it was.
                bErrorGenerando = False

            Else

                Try
                    ' In local mode the specific file is copied into the online folder,
                    ' overwriting any earlier copy.
                    System.IO.File.Copy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML), True)

                    bErrorGenerando = False

                    ' If the later copies succeed, this success text is what the caller receives
                    ' in local mode.
                    sMensaje = "FICHEROS GENERADOS EN" & vbCr & vbCr & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine

                Catch ioe As Exception
                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                    sMensaje = sMensaje & vbCrLf & "(" & ioe.Message.ToString & ")"
                    CSF_Generar = -2003
                    GoTo Salida
                End Try
            End If

            Try
                ' The generic CGF file in the storage folder is a byte copy of the specific file,
                ' so both always carry the same content, including the FN and FG attributes in DG.
                System.IO.File.Copy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML), RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML_FG), True)

            Catch ioe As Exception
                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML & " AL GENÉRICO " & Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML_FG
                sMensaje = sMensaje & vbCrLf & "(" & ioe.Message.ToString & ")"
                CSF_Generar = -2003
                GoTo Salida
            End Try

            If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
                ' Before the generic file is queued, the send fields are switched to the CGF
                ' service and the generic name. Fields not set here, such as ValdeGameId and
                ' ValdeMatchDay, keep the values filled in during the DG section.
                With strDatosEnvio
                    .SiglasServicio = "CGF"

                    .nbServicio = sFichero_XML_FG

                    .SiglasServicioEnHeader = "CGF"

                    .idCompe = Datos_Compe.idCompe
                    .idCompeUnico = Datos_Compe.idCompeUnico
                    .idTemp = Datos_Compe.Temporada
                    .idDep = Datos_Compe.idDeporte
                    .idLoc = 0
                    .idVis = 0
                    .FG = sFichero_XML_FG
                    .FN = sFichero_XML
                End With

                iRes = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML_FG, sMensaje)
                If iRes <> 0 Then
                    sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML_FG & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                    CSF_Generar = iRes
                    GoTo Salida
                End If
            Else
                Try
                    ' In local mode the online generic file is copied from the specific file, not
                    ' from the storage-folder CGF copy.
                    System.IO.File.Copy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML_FG), True)

                Catch ioe As Exception
                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML_FG
                    sMensaje = sMensaje & vbCrLf & "(" & ioe.Message.ToString & ")"
                    CSF_Generar = -2003
                    GoTo Salida
                End Try
            End If

            ' When a phase is known, an extra archive copy is kept in the storage folder with the
            ' matchday appended. Example: "…_00123_03.Xml" at matchday 5 becomes
            ' "…_00123_03_05.Xml". Replace depends on the exact ".Xml" casing used when the name
            ' was built.
            If Datos_JOR.idFas > 0 Then
                Try
                    System.IO.File.Copy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML), RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorioDestino & Replace(sFichero_XML, ".Xml", "_" & String.Format("{0:00}", Datos_JOR.idJor) & ".Xml")), True)

                Catch ioe As Exception
                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_Almacen & sDirectorioDestino & sFichero_XML_FG
                    CSF_Generar = -2003
                    GoTo Salida
                End Try
            End If

            '======================================================================================================

            lDuracion_Proceso = My.Computer.Clock.TickCount

            ' TickCount is in milliseconds. A run of 2345 ms prints "2.345", the integer division
            ' giving the seconds and Mod 1000 the three-digit remainder.
            If Datos_Param.bDuracion = True Then
                Debug.WriteLine("DURACIÓN " & Datos_DLL.TipoXml & ": " & Trim((lDuracion_Proceso - lDuracion_Inicio) \ 1000) & "." & String.Format("{0:000}", (lDuracion_Proceso - lDuracion_Inicio) Mod 1000))
            End If

' Every GoTo Salida lands here, past all remaining steps, and keeps whatever return code and
' message were set. Exceptions not caught by an inner Try fall to the outer handler below and
' become -2003.
Salida:

        Catch ex As Exception
            sMensaje = "ERROR " & ex.ToString
            CSF_Generar = -2003
        End Try

    End Function

    ''' <summary>
    ''' Writes the team standings as one CLF element per group, each holding an Equipo line per row.
    ''' The query reads Clasificacion for the current competition, phase and matchday, and
    ''' left-joins the same team's row from the previous matchday to get PuestoAnterior, which is -1
    ''' when no such row exists. If the query fails, the error is logged and nothing is written.
    ''' </summary>
    Sub CSF_Seccion_Clasificacion()

        Dim odbcDatos As OdbcDataAdapter
        Dim Tabla As DataTable

        Dim sGrupo As String
        Dim iFila As Integer
        Dim sGrp As String

        Select Case Datos_Compe.idTipoCompe

            ' Competition type 11 always takes names from Equipos, even for sports 12, 112 and
            ' 212. For those sports under other types, names come from Jugadores (nbJugador
            ' aliased as nbEquipo, with an empty abreviation), so Detalle can read the same
            ' columns either way.
            Case 11
                sql = "SELECT CLF.* "
                sql = sql & ", IFNULL(nbEquipo,'') as nbEquipo"
                sql = sql & ", IFNULL(abrEquipo,'') as abrEquipo"
                sql = sql & ", IFNULL(PAI.Pais,'') as Pais"
                sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                sql = sql & ", IFNULL(CLFANT.Puesto,-1)  as PuestoAnterior"

                sql = sql & " FROM Clasificacion CLF"

                ' The previous-matchday join uses idJor - 1 in the same phase. Matchday 5 in phase
                ' 2 looks up Jornada 4, codFase 2; matchday 1 looks up Jornada 0.
                sql = sql & " LEFT OUTER JOIN Clasificacion CLFANT ON CLFANT.idCompe  = CLF.idCompe"
                sql = sql & "                                     AND CLFANT.codFase  = " & Trim(Datos_JOR.idFas)
                sql = sql & "                                     AND CLFANT.Jornada  = " & Trim(Datos_JOR.idJor - 1)
                sql = sql & "                                     AND CLFANT.idEquipo = CLF.idEquipo"

                sql = sql & " LEFT OUTER JOIN Equipos       EQU    ON EQU.idEquipo = CLF.idEquipo"
                sql = sql & " LEFT OUTER JOIN Paises        PAI    ON PAI.Pais = EQU.Pais"
            Case Else
                Select Case Datos_Compe.idDeporte
                    Case 12, 112, 212
                        sql = "SELECT CLF.* "
                        sql = sql & ", IFNULL(nbJugador,'') as nbEquipo"
                        sql = sql & ",'' as abrEquipo"
                        sql = sql & ", IFNULL(PAI.Pais,'') as Pais"
                        sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                        sql = sql & ", IFNULL(CLFANT.Puesto,-1)  as PuestoAnterior"

                        sql = sql & " FROM Clasificacion CLF"

                        sql = sql & " LEFT OUTER JOIN Clasificacion CLFANT ON CLFANT.idCompe  = CLF.idCompe"
                        sql = sql & "                                     AND CLFANT.codFase  = " & Trim(Datos_JOR.idFas)
                        sql = sql & "                                     AND CLFANT.Jornada  = " & Trim(Datos_JOR.idJor - 1)
                        sql = sql & "                                     AND CLFANT.idEquipo = CLF.idEquipo"

                        sql = sql & " LEFT OUTER JOIN Jugadores     EQU    ON EQU.idJugador   = CLF.idEquipo"
                        sql = sql & " LEFT OUTER JOIN Paises        PAI    ON PAI.Pais = EQU.Pais"
                    Case Else
                        sql = "SELECT CLF.* "
                        sql = sql & ", IFNULL(nbEquipo,'') as nbEquipo"
                        sql = sql & ", IFNULL(abrEquipo,'') as abrEquipo"
                        sql = sql & ", IFNULL(PAI.Pais,'') as Pais"
                        sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                        sql = sql & ", IFNULL(CLFANT.Puesto,-1)  as PuestoAnterior"

                        sql = sql & " FROM Clasificacion CLF"

                        sql = sql & " LEFT OUTER JOIN Clasificacion CLFANT ON CLFANT.idCompe  = CLF.idCompe"
                        sql = sql & "                                     AND CLFANT.codFase  = " & Trim(Datos_JOR.idFas)
                        sql = sql & "                                     AND CLFANT.Jornada  = " & Trim(Datos_JOR.idJor - 1)
                        sql = sql & "                                     AND CLFANT.idEquipo = CLF.idEquipo"

                        sql = sql & " LEFT OUTER JOIN Equipos       EQU    ON EQU.idEquipo = CLF.idEquipo"
                        sql = sql & " LEFT OUTER JOIN Paises        PAI    ON PAI.Pais = EQU.Pais"
                End Select
        End Select


        ' These filters pick the standings snapshot resolved by CSF_Sacar_datos_Jornada. The WHERE
        ' clause is appended after whichever SELECT/JOIN text was chosen above.
        sql = sql & " WHERE CLF.idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND CLF.codFase = " & Trim(Datos_JOR.idFas)
        sql = sql & "   AND CLF.Jornada = " & Trim(Datos_JOR.idJor)
        ' The grouping loop below relies on this order: all rows of one group must be contiguous,
        ' and rows are emitted in Puesto order within each group.
        sql = sql & " ORDER BY Grupo, Puesto"

        ' "zzz" is a sentinel that no real group is expected to match. The first row therefore
        ' always opens a CLF element without first closing one.
        sGrupo = "zzz"

        Tabla = New DataTable

        Try
            odbcDatos = New OdbcDataAdapter(sql, odbcMysql)
            odbcDatos.Fill(Tabla)
            odbcDatos.Dispose()

        Catch e As Exception
            Call WriteLog(e.ToString)
            Exit Sub
        End Try

        odbcDatos = Nothing

        ' A change of group closes the previous CLF element and opens a new one; Trim is applied
        ' to both sides so padded group values still compare equal.
        For iFila = 0 To Tabla.Rows.Count - 1
            'Control de Grupos
            If Trim(sGrupo) = Trim(Tabla.Rows(iFila).Item("Grupo")) Then
            Else
                If Trim(sGrupo) <> "zzz" Then
                    sLinea = "</CLF>"
                    streamWriter.WriteLine(vbTab & sLinea)
                End If

                sGrp = Trim(Tabla.Rows(iFila).Item("Grupo"))

                ' An empty or "0" group is written as GRP=" " with no NCF attribute. A named group
                ' gets NCF only when Datos_JOR.iNroCLF is above 0, and CSF_Sacar_datos_Jornada
                ' resets iNroCLF to 0.
                If sGrp = "" Or sGrp = "0" Then
                    sLinea = "<CLF GRP=" & Chr(34) & " " & Chr(34) & ">"
                Else
                    sLinea = "<CLF GRP=" & Chr(34) & Trim(Tabla.Rows(iFila).Item("Grupo")) & Chr(34)
                    If Datos_JOR.iNroCLF > 0 Then
                        sLinea = sLinea & " NCF=" & Chr(34) & Trim(Datos_JOR.iNroCLF) & Chr(34)
                    End If
                    sLinea = sLinea & ">"
                End If

                streamWriter.WriteLine(vbTab & sLinea)

            End If

            CSF_Seccion_Clasificacion_Detalle(Tabla.Rows(iFila))

            ' Stored untrimmed; the comparison at the top of the loop trims both sides.
            sGrupo = Tabla.Rows(iFila).Item("Grupo")
        Next

        Tabla = Nothing

        ' Closes the last group element opened in the loop.
        sLinea = "</CLF>"
        streamWriter.WriteLine(vbTab & sLinea)
    End Sub

    ''' <summary>
    ''' Pair version of CSF_Seccion_Clasificacion, called when bDobles is True. It always joins
    ''' Jugadores whatever the competition type, and uses the same previous-matchday join, group
    ''' ordering and CLF/NCF rules.
    ''' </summary>
    Sub CSF_Seccion_Clasificacion_Dobles()

        sql = "SELECT CLF.* "
        sql = sql & ", IFNULL(nbJugador,'') as nbEquipo"
        sql = sql & ",'' as abrEquipo"
        sql = sql & ", IFNULL(PAI.Pais,'') as Pais"
        sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sql = sql & ", IFNULL(CLFANT.Puesto,-1)  as PuestoAnterior"

        sql = sql & " FROM Clasificacion CLF"

        sql = sql & " LEFT OUTER JOIN Clasificacion CLFANT ON CLFANT.idCompe  = CLF.idCompe"
        sql = sql & "                                     AND CLFANT.codFase  = " & Trim(Datos_JOR.idFas)
        sql = sql & "                                     AND CLFANT.Jornada  = " & Trim(Datos_JOR.idJor - 1)
        sql = sql & "                                     AND CLFANT.idEquipo = CLF.idEquipo"

        sql = sql & " LEFT OUTER JOIN Jugadores     EQU    ON EQU.idJugador   = CLF.idEquipo"
        sql = sql & " LEFT OUTER JOIN Paises        PAI    ON PAI.Pais = EQU.Pais"


        sql = sql & " WHERE CLF.idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND CLF.codFase = " & Trim(Datos_JOR.idFas)
        sql = sql & "   AND CLF.Jornada = " & Trim(Datos_JOR.idJor)
        sql = sql & " ORDER BY Grupo, Puesto"


        Dim sGrupo As String
        Dim iFila As Integer
        Dim sGrp As String

        Dim Tabla As DataTable
        Tabla = New DataTable

        Dim odbcDatos As OdbcDataAdapter

        Try
            odbcDatos = New OdbcDataAdapter(sql, odbcMysql)
            odbcDatos.Fill(Tabla)
            odbcDatos.Dispose()

        Catch e As Exception
            Call WriteLog(e.ToString)
            Exit Sub
        End Try

        odbcDatos = Nothing

        ' Same "zzz" sentinel as in CSF_Seccion_Clasificacion, so the first row opens a group
        ' without closing one.
        sGrupo = "zzz"

        For iFila = 0 To Tabla.Rows.Count - 1
            'Control de Grupos
            If Trim(sGrupo) = Trim(Tabla.Rows(iFila).Item("Grupo")) Then
            Else
                If Trim(sGrupo) <> "zzz" Then
                    sLinea = "</CLF>"
                    streamWriter.WriteLine(vbTab & sLinea)
                End If

                sGrp = Trim(Tabla.Rows(iFila).Item("Grupo"))

                If sGrp = "" Or sGrp = "0" Then
                    sLinea = "<CLF GRP=" & Chr(34) & " " & Chr(34) & ">"
                Else
                    sLinea = "<CLF GRP=" & Chr(34) & Trim(Tabla.Rows(iFila).Item("Grupo")) & Chr(34)
                    If Datos_JOR.iNroCLF > 0 Then
                        sLinea = sLinea & " NCF=" & Chr(34) & Trim(Datos_JOR.iNroCLF) & Chr(34)
                    End If
                    sLinea = sLinea & ">"
                End If

                streamWriter.WriteLine(vbTab & sLinea)

            End If

            CSF_Seccion_Clasificacion_Detalle(Tabla.Rows(iFila))

            sGrupo = Tabla.Rows(iFila).Item("Grupo")
        Next

        Tabla = Nothing

        sLinea = "</CLF>"
        streamWriter.WriteLine(vbTab & sLinea)

    End Sub

    ''' <summary>
    ''' Returns True when any Calendario row of the competition has idLoc2 above 0. Competition type
    ''' 11 is always False without a query. A failed query is logged and the function keeps its
    ''' initial False.
    ''' </summary>
    Function CAL_Comprobar_Si_Dobles() As Boolean

        Dim Tabla As DataTable
        Dim odbcDatos As OdbcDataAdapter

        CAL_Comprobar_Si_Dobles = False

        Select Case Datos_Compe.idTipoCompe

            Case 11

                CAL_Comprobar_Si_Dobles = False

            Case Else

                sql = "SELECT * FROM Calendario"
                sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                sql = sql & "   AND idLoc2 > 0"

                Tabla = New DataTable

                Try
                    odbcDatos = New OdbcDataAdapter(sql, odbcMysql)
                    odbcDatos.Fill(Tabla)
                    odbcDatos.Dispose()

                Catch ex As Exception
                    Call WriteLog(ex.ToString)
                    GoTo Salida
                End Try

                odbcDatos = Nothing

                If Tabla.Rows.Count > 0 Then
                    CAL_Comprobar_Si_Dobles = True
                Else
                    CAL_Comprobar_Si_Dobles = False
                End If

                Tabla = Nothing

        End Select
Salida:

    End Function

    ''' <summary>
    ''' Builds one Equipo element from a standings row and writes it at the second indentation
    ''' level. Which attributes appear depends on idDeporte, idTipoCompe, idTipoClasificacion and
    ''' the shared bDobles flag. Type 4 competitions also trigger two extra Calendario queries per
    ''' row.
    ''' </summary>
    Sub CSF_Seccion_Clasificacion_Detalle(ByVal aRow As DataRow)

        Dim bextOK As Boolean
        Dim cPtos As String
        Dim i As Short
        Dim j As Short
        Dim rs As DataTable

        ' bextOK is never changed after this line, so the test below is the same as bDobles =
        ' True.
        bextOK = True

        sLinea = "<Equipo PTO=" & Chr(34) & Trim(aRow("Puesto")) & Chr(34)

        If Datos_Compe.idDeporte = 12 Or Datos_Compe.idDeporte = 112 Or Datos_Compe.idDeporte = 212 Then
            If bDobles = False Then
                sLinea = sLinea & " NOM=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbEquipo"))) & Chr(34)
                sLinea = sLinea & " COD=" & Chr(34) & String.Format("{0:0000}", aRow("idEquipo")) & Chr(34)
            Else
                If bDobles = bextOK Then
                    ' For pairs, idEquipo packs both player ids; the name is rebuilt from
                    ' Jugadores by CSF_Sacar_Nombre_Jugadores_Dobles. COD is still the packed id,
                    ' padded to at least four digits.
                    sLinea = sLinea & " NOM=" & Chr(34) & ANSI_To_UTF8(CSF_Sacar_Nombre_Jugadores_Dobles(aRow("idEquipo"))) & Chr(34)
                    sLinea = sLinea & " COD=" & Chr(34) & String.Format("{0:0000}", aRow("idEquipo")) & Chr(34)
                End If
            End If
        Else
            sLinea = sLinea & " NOM=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbEquipo"))) & Chr(34)
            sLinea = sLinea & " COD=" & Chr(34) & String.Format("{0:0000}", aRow("idEquipo")) & Chr(34)

        End If

        ' Points are stored multiplied by 1000 for classification type 4 in type 4 competitions,
        ' and for type 40 elsewhere. NPuntos 1500 gives "1.500" in the first case and "1.50" in
        ' the second. The decimal separator follows the current culture because String.Format is
        ' used.
        If Datos_Compe.idTipoCompe = 4 Then
            If Datos_Compe.idTipoClasificacion = 4 Then
                sLinea = sLinea & " PUN=" & Chr(34) & String.Format("{0:0.000}", aRow("NPuntos") / 1000) & Chr(34)
            Else
                sLinea = sLinea & " PUN=" & Chr(34) & Trim(aRow("NPuntos")) & Chr(34)
            End If
        Else
            If Datos_Compe.idTipoClasificacion = 40 Then
                sLinea = sLinea & " PUN=" & Chr(34) & String.Format("{0:0.00}", aRow("NPuntos") / 1000) & Chr(34)
            Else
                sLinea = sLinea & " PUN=" & Chr(34) & Trim(aRow("NPuntos")) & Chr(34)
            End If
        End If

        ' The played, won, drawn, lost and goal counts are written raw, overall and then split
        ' into home (…C) and away (…F).
        sLinea = sLinea & " PJ=" & Chr(34) & Trim(aRow("NPartidosJugados")) & Chr(34)
        sLinea = sLinea & " PG=" & Chr(34) & Trim(aRow("NPartidosGanados")) & Chr(34)
        sLinea = sLinea & " PE=" & Chr(34) & Trim(aRow("NPartidosEmpatados")) & Chr(34)
        sLinea = sLinea & " PP=" & Chr(34) & Trim(aRow("NPartidosPerdidos")) & Chr(34)
        sLinea = sLinea & " GF=" & Chr(34) & Trim(aRow("NGolesAFavor")) & Chr(34)
        sLinea = sLinea & " GC=" & Chr(34) & Trim(aRow("NGolesEnContra")) & Chr(34)
        sLinea = sLinea & " PJC=" & Chr(34) & Trim(aRow("NPartidosJugadosCasa")) & Chr(34)
        sLinea = sLinea & " PGC=" & Chr(34) & Trim(aRow("NPartidosGanadosCasa")) & Chr(34)
        sLinea = sLinea & " PEC=" & Chr(34) & Trim(aRow("NPartidosEmpatadosCasa")) & Chr(34)
        sLinea = sLinea & " PPC=" & Chr(34) & Trim(aRow("NPartidosPerdidosCasa")) & Chr(34)
        sLinea = sLinea & " GFC=" & Chr(34) & Trim(aRow("NGolesAFavorCasa")) & Chr(34)
        sLinea = sLinea & " GCC=" & Chr(34) & Trim(aRow("NGolesEnContraCasa")) & Chr(34)
        sLinea = sLinea & " PJF=" & Chr(34) & Trim(aRow("NPartidosJugadosFuera")) & Chr(34)
        sLinea = sLinea & " PGF=" & Chr(34) & Trim(aRow("NPartidosGanadosFuera")) & Chr(34)
        sLinea = sLinea & " PEF=" & Chr(34) & Trim(aRow("NPartidosEmpatadosFuera")) & Chr(34)
        sLinea = sLinea & " PPF=" & Chr(34) & Trim(aRow("NPartidosPerdidosFuera")) & Chr(34)
        sLinea = sLinea & " GFF=" & Chr(34) & Trim(aRow("NGolesAFavorFuera")) & Chr(34)
        sLinea = sLinea & " GCF=" & Chr(34) & Trim(aRow("NGolesEnContraFuera")) & Chr(34)
        sLinea = sLinea & " PTOC=" & Chr(34) & Trim(aRow("PuestoC")) & Chr(34)

        Select Case Datos_Compe.idTipoCompe
            Case 4
                ' GB is stored in hundredths: 350 gives "3.5" and 300 gives "3.0", which the two
                ' Replace calls shorten to "3". Both ",0" and ".0" are removed so the result is
                ' the same whichever decimal separator the culture uses.
                cPtos = String.Format("{0:0.0}", aRow("GB") / 100)

                'Si es k.o. cOmprobar que no sea de 16vos o cuartos o semis o final, que no se informa GB
                cPtos = Replace(cPtos, ",0", "")

                cPtos = Replace(cPtos, ".0", "")

                sLinea = sLinea & " GB=" & Chr(34) & cPtos & Chr(34)
        End Select

        sLinea = sLinea & " PI=" & Chr(34) & Trim(aRow("idEstado")) & Chr(34)

        Select Case Datos_Compe.idDeporte
            Case 12, 112, 212, 13, 113, 19, 119, 219, 72, 172, 272
                ' For the listed sports COR is always empty; for every other sport it is the team
                ' abbreviation.
                sLinea = sLinea & " COR=" & Chr(34) & "" & Chr(34)
            Case Else
                sLinea = sLinea & " COR=" & Chr(34) & Trim(aRow("abrEquipo")) & Chr(34)
        End Select

        sLinea = sLinea & " PAIS=" & Chr(34) & Trim(aRow("Pais")) & Chr(34)
        sLinea = sLinea & " PACOI=" & Chr(34) & Trim(aRow("PaisCOI")) & Chr(34)

        ' VA is left out for matchdays 0 and 1. With no previous row (PuestoAnterior -1) it is 0;
        ' otherwise it is the previous place minus the current one, so moving from 5th to 3rd
        ' writes VA="2" and dropping from 3rd to 5th writes "-2".
        Select Case aRow("Jornada")
            Case 0, 1
            Case Else
                Select Case aRow("PuestoAnterior")
                    Case -1
                        sLinea = sLinea & " VA=" & Chr(34) & "0" & Chr(34)
                    Case Else
                        sLinea = sLinea & " VA=" & Chr(34) & Trim(aRow("PuestoAnterior") - aRow("Puesto")) & Chr(34)
                End Select
        End Select

        sLinea = sLinea & " PUNC=" & Chr(34) & Trim(aRow("NPuntosCasa")) & Chr(34)
        sLinea = sLinea & " PUNF=" & Chr(34) & Trim(aRow("NPuntosFuera")) & Chr(34)

        Select Case Datos_Compe.idTipoCompe
            Case 4
                sLinea = sLinea & " PJCONF=" & Chr(34) & Trim(aRow("ConJ")) & Chr(34)
                sLinea = sLinea & " PGCONF=" & Chr(34) & Trim(aRow("ConG")) & Chr(34)
                sLinea = sLinea & " PPCONF=" & Chr(34) & Trim(aRow("ConP")) & Chr(34)

                ' RACHA and ULT10 each run their own query over the team's last 10 finished
                ' matches.
                sLinea = sLinea & " RACHA=" & Chr(34) & Trim(CSF_Sacar_Racha(10, aRow("idEquipo"))) & Chr(34)
                sLinea = sLinea & " ULT10=" & Chr(34) & Trim(CSF_Sacar_Ultimos_Partidos(10, aRow("idEquipo"))) & Chr(34)

        End Select

        Try
            ' YaClasificado -1 writes an empty COPJ; any other value is divided by 1000 with two
            ' decimals, so 2500 gives "2.50". Any exception while reading or formatting the value
            ' also writes an empty COPJ instead of aborting the line.
            If aRow("YaClasificado") = -1 Then
                sLinea = sLinea & " COPJ=" & Chr(34) & Chr(34)
            Else
                sLinea = sLinea & " COPJ=" & Chr(34) & String.Format("{0:0.00}", aRow("YaClasificado") / 1000) & Chr(34)
            End If
        Catch ex As Exception
            sLinea = sLinea & " COPJ=" & Chr(34) & Chr(34)
        End Try

        sLinea = sLinea & "></Equipo>"

        streamWriter.WriteLine(vbTab & vbTab & sLinea)

    End Sub

    ''' <summary>
    ''' The pair id is padded to ten digits, and each half is a five-digit player suffix prefixed
    ''' with idDeporte × 1000000. Example: sport 12 and iEqu 1200034 give "0001200034", halves 12
    ''' and 34, so player ids 12000012 and 12000034. The two names are joined with no separator, and
    ''' a missing player adds a single space. A failed query returns "".
    ''' </summary>
    Function CSF_Sacar_Nombre_Jugadores_Dobles(ByVal iEqu As Integer) As String

        Dim Linea As String
        Dim sNbc As String
        Dim iDes As Short

        Dim rs As DataTable
        Dim Tabla As DataTable
        Dim odbcDatos As OdbcDataAdapter

        sNbc = String.Format("{0:0000000000}", iEqu)

        Dim aJug(2) As Integer

        aJug(1) = Datos_Compe.idDeporte * 1000000 + CInt(Mid(sNbc, 1, 5))
        aJug(2) = Datos_Compe.idDeporte * 1000000 + CInt(Mid(sNbc, 6, 5))

        CSF_Sacar_Nombre_Jugadores_Dobles = ""

        Linea = ""

        For iDes = 1 To 2
            sql = "SELECT * FROM Jugadores"
            sql = sql & " WHERE idDeporte = " & Trim(Datos_Compe.idDeporte)
            sql = sql & "   AND idJugador = " & Trim(aJug(iDes))

            Tabla = New DataTable

            Try
                odbcDatos = New OdbcDataAdapter(sql, odbcMysql)
                odbcDatos.Fill(Tabla)
                odbcDatos.Dispose()

            Catch e As Exception
                Call WriteLog(e.ToString)
                GoTo Salida
            End Try

            odbcDatos = Nothing

            If Tabla.Rows.Count > 0 Then
                Linea = Linea & Trim(Tabla.Rows(0).Item("nbJugador"))
            Else
                Linea = Linea & " "
            End If

            Tabla = Nothing
        Next

        CSF_Sacar_Nombre_Jugadores_Dobles = Linea

Salida:
    End Function

    ''' <summary>
    ''' Writes the DG header with one of two attribute layouts: per-event sports or phase-based
    ''' sports. It then resets and refills strDatosEnvio for the specific file, which the remote
    ''' branch of CSF_Generar relies on later. Example: competition 123 and matchday 7 give
    ''' ValdeGameId and ValdeMatchDay "1237", plain concatenation without padding.
    ''' </summary>
    Sub CSF_Seccion_Datos_Generales()

        sLinea = "<DG ID=" & Chr(34) & Trim(Datos_Compe.idCompe) & Chr(34)
        sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & Chr(34)

        Select Case Datos_Compe.idDeporte
            Case "09", "11", "10", "109", "111", "211"
                sLinea = sLinea & " Fch=" & Chr(34) & Datos_JOR.sFec & Chr(34)

                ' Per-event sports write the matchday unpadded, with 0 shown as "1". CLFGRAL is
                ' fixed at 999999, the same ID given to the general JOR block.
                If Datos_JOR.idJor = 0 Then
                    sLinea = sLinea & " JOR=" & Chr(34) & "1" & Chr(34)
                Else
                    sLinea = sLinea & " JOR=" & Chr(34) & Trim(Datos_JOR.idJor) & Chr(34)
                End If

                sLinea = sLinea & " CLFGRAL=" & Chr(34) & "999999" & Chr(34)

                sLinea = sLinea & " TCOM=" & Chr(34) & Trim(Datos_Compe.idTipoCompe) & Chr(34)
                sLinea = sLinea & " DEP=" & Chr(34) & Trim(Datos_Compe.idDeporte) & Chr(34)
                sLinea = sLinea & " FN=" & Chr(34) & Trim(sFichero_XML) & Chr(34)

                sLinea = sLinea & " FG=" & Chr(34) & Trim(sFichero_XML_FG) & Chr(34)

                sLinea = sLinea & Get_Atributos_PETA_PGRAL()

            Case Else
                ' With no phase, FASE and FA are empty and CODF is "00". Otherwise the title is
                ' taken from Array_Titulos_Fases at the phase index, and both codes are the
                ' two-digit phase.
                If Datos_JOR.idFas = 0 Then
                    sLinea = sLinea & " FASE=" & Chr(34) & "" & Chr(34)
                    sLinea = sLinea & " CODF=" & Chr(34) & "00" & Chr(34)
                    sLinea = sLinea & " FA=" & Chr(34) & "" & Chr(34)
                Else
                    sLinea = sLinea & " FASE=" & Chr(34) & ANSI_To_UTF8(Trim(Array_Titulos_Fases(Datos_JOR.idFas))) & Chr(34)
                    sLinea = sLinea & " CODF=" & Chr(34) & String.Format("{0:00}", Datos_JOR.idFas) & Chr(34)
                    sLinea = sLinea & " FA=" & Chr(34) & String.Format("{0:00}", Datos_JOR.idFas) & Chr(34)
                End If

                ' Matchday 0 is written as "01", the same convention used in the file name.
                If Datos_JOR.idJor = 0 Then
                    sLinea = sLinea & " JOR=" & Chr(34) & "01" & Chr(34)
                Else
                    sLinea = sLinea & " JOR=" & Chr(34) & String.Format("{0:00}", Datos_JOR.idJor) & Chr(34)
                End If

                sLinea = sLinea & " ELI=" & Chr(34) & "" & Chr(34)

                sLinea = sLinea & " TCOM=" & Chr(34) & Trim(Datos_Compe.idTipoCompe) & Chr(34)
                sLinea = sLinea & " DEP=" & Chr(34) & Trim(Datos_Compe.idDeporte) & Chr(34)
                sLinea = sLinea & " FN=" & Chr(34) & Trim(sFichero_XML) & Chr(34)

                sLinea = sLinea & " FG=" & Chr(34) & Trim(sFichero_XML_FG) & Chr(34)
                sLinea = sLinea & " FE=" & Chr(34) & Trim(Datos_JOR.sFec) & Chr(34)
                sLinea = sLinea & " TEQU=" & Chr(34) & Trim(Datos_Compe.idTipoEquipo) & Chr(34)
                sLinea = sLinea & " DIV=" & Chr(34) & Trim(Datos_Compe.Division) & Chr(34)

                sLinea = sLinea & " TFAS=" & Chr(34) & Trim(Datos_JOR.idTipoFas) & Chr(34)


        End Select

        ' TS is the local time as a 14-digit year-month-day-hour-minute-second string, with each
        ' part read from the clock separately.
        sLinea = sLinea & " TS=" & Chr(34) & String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & _
            String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & _
            String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & _
            String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & _
            String.Format("{0:00}", My.Computer.Clock.LocalTime.Second) & Chr(34)

        sLinea = sLinea & " IDUNICO=" & Chr(34) & Trim(Datos_Compe.idCompeUnico) & Chr(34)
        sLinea = sLinea & " TEMP=" & Chr(34) & Trim(Datos_Compe.Temporada) & Chr(34)

        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(vbTab & sLinea)

        ResetStrArchivoEnviar()

        'Alimentar la tabla para servir posteriormente

        With strDatosEnvio
            .SiglasServicio = Datos_DLL.TipoXml
            .nbServicio = sFichero_XML
            .SiglasServicioEnHeader = Datos_DLL.TipoXml
            .idCompe = Datos_Compe.idCompe
            .idCompeUnico = Datos_Compe.idCompeUnico
            .idTemp = Datos_Compe.Temporada
            .idDep = Datos_Compe.idDeporte
            .idLoc = 0
            .idVis = 0
            .FG = sFichero_XML_FG
            .FN = sFichero_XML
            .ValdeGameId = Trim(Datos_Compe.idCompe) & Trim(Datos_JOR.idJor)
            .ValdeMatchDay = Trim(Datos_Compe.idCompe) & Trim(Datos_JOR.idJor)
        End With

    End Sub

    ''' <summary>
    ''' Writes one JOR block for the per-event sports. The first query reads the stage name and
    ''' venue id (nbLoc, idLoc) of the current matchday into Datos_JOR. The second lists the events
    ''' of the matchday, or of the general classification when idTipoClf is 999999, in PRU.Orden
    ''' order. For each event it writes a CLF header, its Puesto rows, and the closing &lt;/CLF&gt;.
    ''' </summary>
    Sub CSF_Clasificaciones_Otros_Deportes_Seccion_Jornada(ByVal idTipoClf As Integer)

        Dim odbcDatos As OdbcDataAdapter
        Dim rFila As Integer
        Dim Tabla As DataTable

        sql = "SELECT Jornada "
        sql = sql & ", nbLoc, idLoc"

        sql = sql & " FROM Calendario CAL"

        sql = sql & " WHERE CAL.idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND CAL.Jornada = " & Trim(Datos_JOR.idJor)

        Tabla = New DataTable

        Try
            odbcDatos = New OdbcDataAdapter(sql, odbcMysql)
            odbcDatos.Fill(Tabla)
            odbcDatos.Dispose()

        Catch e As Exception
            Call WriteLog(e.ToString)
            Exit Sub
        End Try

        odbcDatos = Nothing

        ' Only the first calendar row is used. With no row, sEtapa and idGP keep their earlier
        ' values.
        If Tabla.Rows.Count > 0 Then
            Datos_JOR.sEtapa = Trim(Tabla.Rows(0).Item("nbLoc"))
            Datos_JOR.idGP = Tabla.Rows(0).Item("idLoc")
        End If

        Tabla = Nothing

        sql = "SELECT CAL.Jornada as Jornada "
        sql = sql & ", nbLoc"
        sql = sql & ", ABS(idPruebaUnico) as idPruebaUnico"
        sql = sql & ", nbPrueba"
        sql = sql & ", idPrueba"
        sql = sql & ", idLoc"

        sql = sql & " FROM Calendario CAL"

        sql = sql & " LEFT OUTER JOIN CalendarioPruebas PRU ON PRU.idCompe = CAL.idCompe"
        sql = sql & "                                      AND PRU.Jornada = CAL.Jornada"
        ' The sign of idPruebaUnico is ignored both in the filters and in the selected value;
        ' event 30 is left out in either form.
        sql = sql & "                                      AND ABS(PRU.idPruebaUnico) NOT IN (30)"

        sql = sql & " WHERE CAL.idCompe = " & Trim(Datos_Compe.idCompe)

        ' General classification uses the latest general matchday at or before the current one,
        ' and event ids 101 to 299. The matchday block uses the current matchday and ids below
        ' 100.
        Select Case idTipoClf
            Case 999999
                sql = sql & "   AND CAL.Jornada = " & Trim(CSF_Sacar_Jornada_General(Datos_JOR.idJor))
                sql = sql & "   AND ABS(idPruebaUnico) > 100 "
                sql = sql & "   AND ABS(idPruebaUnico) < 300 "
            Case Else
                sql = sql & "   AND CAL.Jornada = " & Trim(Datos_JOR.idJor)
                sql = sql & "   AND ABS(idPruebaUnico) < 100 "
        End Select

        sql = sql & " ORDER BY PRU.Orden"

        Tabla = New DataTable

        Try
            odbcDatos = New OdbcDataAdapter(sql, odbcMysql)
            odbcDatos.Fill(Tabla)
            odbcDatos.Dispose()

        Catch e As Exception
            Call WriteLog(e.ToString)
            Exit Sub
        End Try

        odbcDatos = Nothing

        Select Case idTipoClf
            Case 999999
                ' The JOR ID is either 999999 or the plain matchday number.
                sLinea = "<JOR ID=" & Chr(34) & Trim(idTipoClf) & Chr(34)
            Case Else
                sLinea = "<JOR ID=" & Chr(34) & Trim(Datos_JOR.idJor) & Chr(34)
        End Select

        sLinea = sLinea & "  DESC=" & Chr(34) & ANSI_To_UTF8(Datos_JOR.sEtapa) & Chr(34)

        Select Case Datos_Compe.idDeporte
            Case 11, 10, 111

                ' rFila is still 0 here, so IDGP and NBGP come from the first event row of the
                ' result.
                sLinea = sLinea & "  IDGP=" & Chr(34) & Trim(Tabla.Rows(rFila).Item("idLoc")) & Chr(34)
                sLinea = sLinea & "  NBGP=" & Chr(34) & ANSI_To_UTF8(Tabla.Rows(rFila).Item("nbLoc")) & Chr(34)

            Case Else

        End Select


        sLinea = sLinea & ">"

        streamWriter.WriteLine(vbTab & sLinea)

        For rFila = 0 To Tabla.Rows.Count - 1
            CSF_Seccion_CLF_Clasificaciones_Otros_Deportes(idTipoClf, Tabla.Rows(rFila))
            CSF_Seccion_PUESTO_Clasificaciones_Otros_Deportes(Tabla.Rows(rFila).Item("idPrueba"), Tabla.Rows(rFila).Item("idPruebaUnico"))

            streamWriter.WriteLine(vbTab & vbTab & "</CLF>")
        Next

        Tabla = Nothing

        streamWriter.WriteLine(vbTab & "</JOR>")

    End Sub

    ''' <summary>
    ''' Finds the latest matchday, at or before iJornada, that has a general record (idClf 99, event
    ''' 101). Example: general records at matchdays 3 and 6 with iJornada 8 give 6. With none, MAX
    ''' is NULL and iJornada is returned. A failed query also returns iJornada.
    ''' </summary>
    Function CSF_Sacar_Jornada_General(ByVal iJornada As Short) As Short

        Dim Tabla As DataTable
        Dim odbcDatos As OdbcDataAdapter

        Dim iJor As Short
        iJor = iJornada
        CSF_Sacar_Jornada_General = iJornada

        sql = "SELECT MAX(Jornada) as Jor " & " FROM ClasificacionPruebas"

        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND idClf = 99"
        sql = sql & "   AND idPruebaUnico = 101"

        sql = sql & "   AND Jornada <= " & Trim(iJornada)

        Tabla = New DataTable

        Try
            odbcDatos = New OdbcDataAdapter(sql, odbcMysql)
            odbcDatos.Fill(Tabla)
            odbcDatos.Dispose()

        Catch ex As Exception
            Call WriteLog(ex.ToString)
            GoTo Salida
        End Try

        odbcDatos = Nothing

        If Tabla.Rows.Count > 0 Then
            If IsDBNull(Tabla.Rows(0).Item("Jor")) = False Then
                iJor = Tabla.Rows(0).Item("Jor")
            End If
        End If

        Tabla = Nothing

        CSF_Sacar_Jornada_General = iJor

Salida:
    End Function

    ''' <summary>
    ''' Writes the CLF header of one event. For the general block, ID and PrbID are the event id
    ''' minus 100: event 103 gives "3" for sports 211, 9 and 109, and "03" otherwise. Division "16"
    ''' keeps the full id in PrbID. For the matchday block, ID is the matchday and ParDES is the
    ''' stage name.
    ''' </summary>
    Sub CSF_Seccion_CLF_Clasificaciones_Otros_Deportes(ByVal idTipoClf As Integer, ByVal aRow As DataRow)

        Select Case idTipoClf
            Case 999999
                Select Case Datos_Compe.idDeporte
                    Case 211, 9, 109
                        sLinea = "<CLF ID=" & Chr(34) & Trim(aRow("idPruebaUnico") - 100) & Chr(34)
                    Case Else
                        sLinea = "<CLF ID=" & Chr(34) & String.Format("{0:00}", aRow("idPruebaUnico") - 100) & Chr(34)
                End Select
                sLinea = sLinea & " ParDES=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbPrueba"))) & Chr(34)

                Select Case Datos_Compe.idDeporte
                    Case "09", "109"
                        sLinea = sLinea & " PrbID=" & Chr(34) & Trim(aRow("idPruebaUnico") - 100) & Chr(34)
                    Case Else
                        Select Case Datos_Compe.Division
                            Case "16"
                                sLinea = sLinea & " PrbID=" & Chr(34) & Trim(aRow("idPruebaUnico")) & Chr(34)
                            Case Else
                                sLinea = sLinea & " PrbID=" & Chr(34) & Trim(aRow("idPruebaUnico") - 100) & Chr(34)
                        End Select
                End Select

            Case Else
                'Write Columns to XML file
                sLinea = "<CLF ID=" & Chr(34) & Trim(Datos_JOR.idJor) & Chr(34)
                sLinea = sLinea & " ParDES=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbLoc"))) & Chr(34)

                Select Case Datos_Compe.idDeporte
                    Case "09", "109"
                        sLinea = sLinea & " PrbID=" & Chr(34) & Trim(aRow("idPruebaUnico")) & Chr(34)
                    Case Else
                        sLinea = sLinea & " PrbID=" & Chr(34) & String.Format("{0:00}", aRow("idPruebaUnico")) & Chr(34)
                End Select
        End Select

        sLinea = sLinea & " PrbDES=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbPrueba"))) & Chr(34)
        sLinea = sLinea & " CLFIND=" & Chr(34) & "S" & Chr(34)

        ' CLFPRB letters for sport 11 depend on the event id range, and ids outside those ranges
        ' write it empty. For sport 111, events 40 to 70 in the matchday block write "G" plus the
        ' matchday, so matchday 5 gives "G5"; the general block leaves it empty.
        Select Case Datos_Compe.idDeporte
            Case 11
                Select Case aRow("idPruebaUnico")
                    Case 80 To 99
                        sLinea = sLinea & " CLFPRB=" & Chr(34) & "T" & Chr(34)

                    Case 191, 192
                        sLinea = sLinea & " CLFPRB=" & Chr(34) & "M" & Chr(34)

                    Case 181 To 185
                        sLinea = sLinea & " CLFPRB=" & Chr(34) & "D" & Chr(34)

                    Case 193 To 195
                        sLinea = sLinea & " CLFPRB=" & Chr(34) & "T" & Chr(34)

                    Case Else
                        sLinea = sLinea & " CLFPRB=" & Chr(34) & "" & Chr(34)

                End Select

            Case 111
                Select Case aRow("idPruebaUnico")
                    Case 40 To 70
                        Select Case idTipoClf
                            Case 999999
                                sLinea = sLinea & " CLFPRB=" & Chr(34) & "" & Chr(34)
                            Case Else
                                sLinea = sLinea & " CLFPRB=" & Chr(34) & "G" & Trim(Datos_JOR.idJor) & Chr(34)
                        End Select

                    Case Else
                        sLinea = sLinea & " CLFPRB=" & Chr(34) & "" & Chr(34)
                End Select

            Case Else
                sLinea = sLinea & " CLFPRB=" & Chr(34) & "" & Chr(34)
        End Select

        sLinea = sLinea & ">"

        streamWriter.WriteLine(vbTab & vbTab & sLinea)

    End Sub

    ''' <summary>
    ''' Writes the Puesto rows of one event from ClasificacionPruebas, reading both idClf 1 and 99.
    ''' Event 106 gathers every matchday up to the current one, without an idPrueba filter, ordered
    ''' by EtapaAbandono. Events 101 and 104 use the general matchday from
    ''' CSF_Sacar_Jornada_General; all others use the current matchday.
    ''' </summary>
    Sub CSF_Seccion_PUESTO_Clasificaciones_Otros_Deportes(ByVal idPrueba As Integer, ByVal idPruebaUnico As Short)

        Dim cCon2 As String = ""
        Dim cCon7 As String = ""
        Dim iPosCon7 As Integer

        Dim rs As DataTable
        Dim Tabla As DataTable
        Dim odbcDatos As OdbcDataAdapter

        sql = "SELECT Puesto "
        sql = sql & ", CLF.idJugador"

        sql = sql & ", IFNULL(ncJugador,'') as ncJugador"
        sql = sql & ", IFNULL(JUG.Pais,'') as PaisJug"
        sql = sql & ", IFNULL(EQU.Pais,'') as PaisEqu"
        sql = sql & ", CLF.idEquipo"
        sql = sql & ", IFNULL(nbEquipo,'') as nbEquipo"
        sql = sql & ", IFNULL(abrEquipo,'') as abrEquipo"
        sql = sql & ", IFNULL(TEM.Dorsal,0) as Dorsal"
        sql = sql & ", Tiempo_hor"
        sql = sql & ", Tiempo_min"
        sql = sql & ", Tiempo_seg"
        sql = sql & ", Tiempo_dec"
        sql = sql & ", Puntos"
        sql = sql & ", PuntosVR"
        sql = sql & ", Vueltas"
        sql = sql & ", EtapaAbandono"
        sql = sql & ", Abandono"
        sql = sql & ", Descalificado"
        sql = sql & ", IFNULL(PAISJ.PaisINT,'') as PaisCoiJug"
        sql = sql & ", IFNULL(PAISE.PaisINT,'') as PaisCoiEqu"
        sql = sql & ", IFNULL(PuestosTmp,'') as PuestosTmp"

        sql = sql & " FROM ClasificacionPruebas CLF"

        sql = sql & " LEFT OUTER JOIN Jugadores JUG   ON JUG.idJugador = CLF.idJugador"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU   ON EQU.idEquipo  = CLF.idEquipo"
        sql = sql & " LEFT OUTER JOIN Paises    PAISJ ON PAISJ.Pais    = JUG.Pais"
        sql = sql & " LEFT OUTER JOIN Paises    PAISE ON PAISE.Pais    = EQU.Pais"
        sql = sql & " LEFT OUTER JOIN JugadoresTemporadas TEM   ON TEM.idJugador = CLF.idJugador"
        sql = sql & "                                          AND TEM.idCompe   = CLF.idCompe"

        sql = sql & " WHERE CLF.idCompe = " & Trim(Datos_Compe.idCompe)

        sql = sql & "   AND idClf   IN(1, 99)"

        Select Case idPruebaUnico
            Case 106
                sql = sql & "   AND CLF.Jornada <= " & Trim(Datos_JOR.idJor)
            Case 101, 104
                sql = sql & "   AND CLF.Jornada = " & Trim(CSF_Sacar_Jornada_General(Datos_JOR.idJor))
                sql = sql & "   AND CLF.idPrueba = " & Trim(idPrueba)
            Case Else
                sql = sql & "   AND CLF.Jornada = " & Trim(Datos_JOR.idJor)
                sql = sql & "   AND CLF.idPrueba = " & Trim(idPrueba)

        End Select


        sql = sql & "   AND CLF.idPruebaUnico = " & Trim(idPruebaUnico)

        Select Case idPruebaUnico
            Case 106
                sql = sql & " ORDER BY EtapaAbandono"
            Case Else
                sql = sql & " ORDER BY Puesto"
        End Select


        Tabla = New DataTable

        Try
            odbcDatos = New OdbcDataAdapter(sql, odbcMysql)
            odbcDatos.Fill(Tabla)
            odbcDatos.Dispose()

        Catch e As Exception
            Call WriteLog(e.ToString)
            Exit Sub
        End Try

        odbcDatos = Nothing

        Dim iFila As Integer

        Dim Tiempo1 As TimeSpan
        Dim Tiempo0 As TimeSpan
        Dim Tiempo As TimeSpan

        Dim Hor1 As Short
        Dim Min1 As Short
        Dim Seg1 As Short
        Dim Dec1 As Short
        Dim Hor0 As Short
        Dim Min0 As Short
        Dim Seg0 As Short
        Dim Dec0 As Short

        Dim cPtos As String = ""
        Dim cCon7_1 As String
        Dim cPais As String
        Dim cPaisCoi As String

        Dim iPtos As Short


        cCon7_1 = ""

        ' CON7 is the gap to the winner. The Puesto 1 row stores its time in Hor1..Dec1 and writes
        ' its own absolute time, and each later row subtracts that stored time. This depends on
        ' the winner coming first, which the ORDER BY Puesto ensures. Hor1..Dec1 persist across
        ' rows of this call.
        For iFila = 0 To Tabla.Rows.Count - 1

            sLinea = "<Puesto ID=" & Chr(34)

            ' Event 106 is ordered by stage, not place, so its ID is written as a single space.
            Select Case idPruebaUnico
                Case 106
                    sLinea = sLinea & " "
                Case Else
                    sLinea = sLinea & Trim(Tabla.Rows(iFila).Item("Puesto"))
            End Select

            sLinea = sLinea & Chr(34)

            sLinea = sLinea & " CJ=" & Chr(34) & Trim(Tabla.Rows(iFila).Item("idJugador")) & Chr(34)

            Select Case idPruebaUnico
                ' For events 80 to 95 the NJ name comes from PuestosTmp instead of the player's
                ' name.
                Case 80 To 95
                    sLinea = sLinea & " NJ=" & Chr(34) & ANSI_To_UTF8(Trim(Tabla.Rows(iFila).Item("PuestosTmp"))) & Chr(34)
                Case Else
                    sLinea = sLinea & " NJ=" & Chr(34) & ANSI_To_UTF8(Trim(Tabla.Rows(iFila).Item("ncJugador"))) & Chr(34)
            End Select

            sLinea = sLinea & " CE=" & Chr(34) & Trim(Tabla.Rows(iFila).Item("idEquipo")) & Chr(34)

            Select Case Datos_Compe.idDeporte
                Case 09, 109
                    Select Case idPruebaUnico
                        Case 4, 104
                            sLinea = sLinea & " NE=" & Chr(34) & ANSI_To_UTF8(Trim(Tabla.Rows(iFila).Item("nbEquipo"))) & Chr(34)
                        Case Else
                            sLinea = sLinea & " NE=" & Chr(34) & ANSI_To_UTF8(Trim(Tabla.Rows(iFila).Item("abrEquipo"))) & Chr(34)
                    End Select
                    sLinea = sLinea & " DO=" & Chr(34) & Trim(Tabla.Rows(iFila).Item("Dorsal")) & Chr(34)
                Case Else
                    sLinea = sLinea & " NE=" & Chr(34) & ANSI_To_UTF8(Trim(Tabla.Rows(iFila).Item("nbEquipo"))) & Chr(34)
                    sLinea = sLinea & " DO=" & Chr(34) & Trim(Tabla.Rows(iFila).Item("Dorsal")) & Chr(34)
            End Select

            sLinea = sLinea & " CON1=" & Chr(34) & Chr(34)

            Select Case Tabla.Rows(iFila).Item("Puesto")
                Case 1

                    Hor1 = Tabla.Rows(iFila).Item("Tiempo_hor")
                    Min1 = Tabla.Rows(iFila).Item("Tiempo_min")
                    Seg1 = Tabla.Rows(iFila).Item("Tiempo_seg")
                    Dec1 = Tabla.Rows(iFila).Item("Tiempo_dec")

                    Select Case Datos_Compe.idDeporte
                        Case 111
                            ' For sport 111 Tiempo_dec holds tenths, so it is scaled to
                            ' milliseconds for TimeSpan: 7 becomes 700 ms.
                            Dec1 = Dec1 * 100
                    End Select

                    Select Case Datos_Compe.idDeporte
                        Case 09, 109, 211
                            cCon7_1 = String.Format("{0:00}:{1:00}:{2:00}", Tabla.Rows(iFila).Item("Tiempo_hor"), Tabla.Rows(iFila).Item("Tiempo_min"), Tabla.Rows(iFila).Item("Tiempo_seg"))

                        Case 11, 10
                            cCon7_1 = String.Format("{0:00}:{1:00}:{2:00}.{3:000}", Tabla.Rows(iFila).Item("Tiempo_hor"), Tabla.Rows(iFila).Item("Tiempo_min"), Tabla.Rows(iFila).Item("Tiempo_seg"), Tabla.Rows(iFila).Item("Tiempo_dec"))

                        Case 111
                            cCon7_1 = String.Format("{0:00}:{1:00}:{2:00}.{3:0}", Tabla.Rows(iFila).Item("Tiempo_hor"), Tabla.Rows(iFila).Item("Tiempo_min"), Tabla.Rows(iFila).Item("Tiempo_seg"), Tabla.Rows(iFila).Item("Tiempo_dec"))


                    End Select

                Case Else
                    Hor0 = Tabla.Rows(iFila).Item("Tiempo_hor")
                    Min0 = Tabla.Rows(iFila).Item("Tiempo_min")
                    Seg0 = Tabla.Rows(iFila).Item("Tiempo_seg")
                    Dec0 = Tabla.Rows(iFila).Item("Tiempo_dec")

                    Select Case Datos_Compe.idDeporte
                        Case 111
                            Dec0 = Dec0 * 100
                    End Select

                    ' Example for sports 11 and 10: leader 01:02:03.500, row 01:02:05.200, gap
                    ' "+00:00:01.700". Days × 24 is added to the hours so gaps over a day keep
                    ' counting hours: 25 hours shows as "+25:…".
                    Tiempo1 = New TimeSpan(0, Hor1, Min1, Seg1, Dec1)
                    Tiempo0 = New TimeSpan(0, Hor0, Min0, Seg0, Dec0)

                    Tiempo = Tiempo0.Subtract(Tiempo1)

                    'Se imprime siempre en horas aunque sea un tiempo grande
                    Select Case Datos_Compe.idDeporte
                        Case 09, 109, 211
                            cCon7_1 = "+" & String.Format("{0:00}:{1:00}:{2:00}", (Tiempo.Days * 24) + Tiempo.Hours, Tiempo.Minutes, Tiempo.Seconds)

                        Case 11, 10
                            cCon7_1 = "+" & String.Format("{0:00}:{1:00}:{2:00}.{3:000}", (Tiempo.Days * 24) + Tiempo.Hours, Tiempo.Minutes, Tiempo.Seconds, Tiempo.Milliseconds)
                        Case 111
                            ' Milliseconds / 100 turns the gap back into tenths, so 700 ms prints
                            ' ".7".
                            cCon7_1 = "+" & String.Format("{0:00}:{1:00}:{2:00}.{3:0}", (Tiempo.Days * 24) + Tiempo.Hours, Tiempo.Minutes, Tiempo.Seconds, Tiempo.Milliseconds / 100)
                    End Select

                    ' A row faster than the stored winner gives a negative TimeSpan, whose
                    ' formatted parts contain "-". CON7 is left empty in that case.
                    If InStr(cCon7_1, "-") > 0 Then
                        cCon7_1 = ""
                    End If

            End Select

            ' CON2 depends on sport and event. Points events store tenths: Puntos 125 gives "12.5"
            ' and 120 gives "12". For those events CON7 is cleared. In sports 11 and 10, a lapped
            ' rider shows "+1 vuelta" or "+2 vueltas" in both CON2 and CON7 instead of a time.
            cCon2 = ""

            Select Case Datos_Compe.idDeporte
                Case 09, 109, 211
                    Select Case idPruebaUnico
                        Case 2, 3, 102, 103, 107
                            cCon2 = cCon2 & Trim(Tabla.Rows(iFila).Item("Puntos") \ 10)
                            cCon7_1 = ""
                        Case 106
                            cCon2 = cCon2 & Trim(Tabla.Rows(iFila).Item("EtapaAbandono"))
                            cCon7_1 = ""
                        Case Else
                            cCon2 = String.Format("{0:00}:{1:00}:{2:00}", Tabla.Rows(iFila).Item("Tiempo_hor"), Tabla.Rows(iFila).Item("Tiempo_min"), Tabla.Rows(iFila).Item("Tiempo_seg"))
                    End Select
                Case 11, 10
                    Select Case idPruebaUnico
                        Case 101, 104
                            cCon2 = cCon2 & Trim(Tabla.Rows(iFila).Item("Puntos") \ 10)
                            If Tabla.Rows(iFila).Item("Puntos") Mod 10 <> 0 Then
                                cCon2 = cCon2 & "." & Trim(Tabla.Rows(iFila).Item("Puntos") Mod 10)
                            End If
                            cCon7_1 = ""
                        Case 180 To 199
                            cCon2 = cCon2 & Trim(Tabla.Rows(iFila).Item("Puntos") \ 10)
                            If Tabla.Rows(iFila).Item("Puntos") Mod 10 <> 0 Then
                                cCon2 = cCon2 & "." & Trim(Tabla.Rows(iFila).Item("Puntos") Mod 10)
                            End If
                            cCon7_1 = ""
                        Case Else
                            Select Case Tabla.Rows(iFila).Item("Vueltas")
                                Case 0
                                    cCon2 = String.Format("{0:00}:{1:00}:{2:00}.{3:000}", Tabla.Rows(iFila).Item("Tiempo_hor"), Tabla.Rows(iFila).Item("Tiempo_min"), Tabla.Rows(iFila).Item("Tiempo_seg"), Tabla.Rows(iFila).Item("Tiempo_dec"))

                                Case 1
                                    cCon2 = "+" & Trim(Tabla.Rows(iFila).Item("Vueltas")) & " vuelta"
                                    cCon7_1 = cCon2
                                Case Else
                                    cCon2 = "+" & Trim(Tabla.Rows(iFila).Item("Vueltas")) & " vueltas"
                                    cCon7_1 = cCon2
                            End Select
                    End Select


                Case 111
                    ' Subtracting 100 means cases 1 and 4 match events 101 and 104.
                    Select Case idPruebaUnico - 100
                        Case 1, 4
                            cCon2 = cCon2 & Trim(Tabla.Rows(iFila).Item("Puntos") \ 10)
                            If Tabla.Rows(iFila).Item("Puntos") Mod 10 <> 0 Then
                                cCon2 = cCon2 & "." & Trim(Tabla.Rows(iFila).Item("Puntos") Mod 10)
                            End If
                            cCon7_1 = ""
                        Case Else
                            cCon2 = String.Format("{0:00}:{1:00}:{2:00}.{3:0}", Tabla.Rows(iFila).Item("Tiempo_hor"), Tabla.Rows(iFila).Item("Tiempo_min"), Tabla.Rows(iFila).Item("Tiempo_seg"), Tabla.Rows(iFila).Item("Tiempo_dec"))
                    End Select

            End Select

            cPais = ""
            cPaisCoi = ""

            ' For events 4 and 104 in sports 9, 109 and 211 the country comes from the team. Other
            ' sports leave both country fields empty for these events, and every other event uses
            ' the player's country.
            Select Case idPruebaUnico
                Case 4, 104
                    Select Case Datos_Compe.idDeporte
                        Case 09, 109, 211
                            cPais = Tabla.Rows(iFila).Item("PaisEqu")
                            cPaisCoi = Tabla.Rows(iFila).Item("PaisCoiEqu")
                    End Select
                    'Sacar el pais del equipo es mas indicado
                Case Else
                    cPais = Tabla.Rows(iFila).Item("PaisJug")
                    cPaisCoi = Tabla.Rows(iFila).Item("PaisCoiJug")
            End Select

            sLinea = sLinea & " CON2=" & Chr(34) & cCon2 & Chr(34)
            sLinea = sLinea & " CON3=" & Chr(34) & cPais & Chr(34)

            sLinea = sLinea & " PACOI=" & Chr(34) & cPaisCoi & Chr(34)

            sLinea = sLinea & " CON7=" & Chr(34) & cCon7_1 & Chr(34)

            Dim cCon4 As String
            Dim cCon8 As String

            cCon4 = ""
            cCon8 = ""

            ' CON2 was already appended above, so reassigning cCon2 in these branches only feeds
            ' CON8. For event 5, points of zero or less leave CON8 empty. Events 101 and 104 get
            ' CON4 from a separate per-row count.
            Select Case idPruebaUnico
                Case 101, 104
                    cCon4 = CSF_Sacar_Numero_Carreras_Ganadas(Tabla.Rows(iFila).Item("idJugador"), Tabla.Rows(iFila).Item("idEquipo"))
                Case 5
                    Select Case Datos_Compe.idDeporte
                        Case 11, 10, 111
                            cCon2 = ""
                            If Tabla.Rows(iFila).Item("Puntos") > 0 Then
                                cCon2 = Trim(Tabla.Rows(iFila).Item("Puntos") \ 10)
                                If Tabla.Rows(iFila).Item("Puntos") Mod 10 <> 0 Then
                                    cCon2 = cCon2 & "." & Trim(Tabla.Rows(iFila).Item("Puntos") Mod 10)
                                End If
                            End If
                            cCon8 = Trim(cCon2)
                        Case Else
                    End Select

                ' Matches events 1, 20 and 21. Puntos is held in a Short here before being split
                ' into whole and tenth parts.
                Case Is = 1, 20, 21
                    Select Case Datos_Compe.idDeporte
                        Case 11, 10, 111
                            iPtos = Tabla.Rows(iFila).Item("Puntos")
                            cCon2 = Trim(iPtos \ 10)
                            If iPtos Mod 10 <> 0 Then
                                cCon2 = cCon2 & "." & Trim(iPtos Mod 10)
                            End If
                            cCon8 = Trim(cCon2)
                        Case Else
                    End Select

            End Select

            sLinea = sLinea & " CON4=" & Chr(34) & cCon4 & Chr(34)
            sLinea = sLinea & " CON8=" & Chr(34) & cCon8 & Chr(34)

            ' Any non-zero PuntosVR marks the row with "VR".
            If Tabla.Rows(iFila).Item("PuntosVR") <> 0 Then
                sLinea = sLinea & " CON9=" & Chr(34) & "VR" & Chr(34)
            Else
                sLinea = sLinea & " CON9=" & Chr(34) & Chr(34)
            End If

            ' Abandono 0 or 1 is copied to CON10 with CON11 "0"; 2 gives CON10 "0" and CON11 "1";
            ' 3 gives CON11 "2". Any other value omits both attributes.
            Select Case Tabla.Rows(iFila).Item("Abandono")
                Case 0, 1
                    sLinea = sLinea & " CON10=" & Chr(34) & Trim(Tabla.Rows(iFila).Item("Abandono")) & Chr(34)
                    sLinea = sLinea & " CON11=" & Chr(34) & "0" & Chr(34)
                Case 2
                    sLinea = sLinea & " CON10=" & Chr(34) & "0" & Chr(34)
                    sLinea = sLinea & " CON11=" & Chr(34) & "1" & Chr(34)
                Case 3
                    sLinea = sLinea & " CON10=" & Chr(34) & "0" & Chr(34)
                    sLinea = sLinea & " CON11=" & Chr(34) & "2" & Chr(34)
            End Select

            Dim cCONT As String
            Dim cCONP As String

            cCONT = ""
            cCONP = ""

            ' Only events 101 and 104 in sports 11, 10 and 111 get CONT and CONP, each costing
            ' another query per row.
            Select Case Datos_Compe.idDeporte
                Case 11, 10, 111
                    Select Case idPruebaUnico - 100
                        Case 1, 4
                            cCONT = CSF_Sacar_Puntos_Carreras_SUM(Tabla.Rows(iFila).Item("idJugador"), Tabla.Rows(iFila).Item("idEquipo"))
                            cCONP = CSF_Sacar_Puestos_General_SUM(Tabla.Rows(iFila).Item("idJugador"), Tabla.Rows(iFila).Item("idEquipo"), idPruebaUnico)
                    End Select
            End Select

            sLinea = sLinea & " CONT=" & Chr(34) & cCONT & Chr(34)
            sLinea = sLinea & " CONP=" & Chr(34) & cCONP & Chr(34)

            Select Case idPruebaUnico - 100
                Case 1, 4

            End Select
            sLinea = sLinea & "></Puesto>"

            streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

        Next

        Tabla = Nothing

    End Sub

    ''' <summary>
    ''' Fills Datos_JOR before any writing. The phase and matchday start from Datos_Param, the date
    ''' defaults to today as dd-mm-yyyy, and iNroCLF and idTipoFas are reset to 0. When the caller
    ''' supplied enough (matchday for types 1, 4 and 7; matchday and phase for types 2, 6 and 11),
    ''' it returns early and the phase type stays 0. Returns -1 only when a query fails.
    ''' </summary>
    Function CSF_Sacar_datos_Jornada() As Short
        Dim Tabla As DataTable
        Dim odbcDatos As OdbcDataAdapter

        CSF_Sacar_datos_Jornada = 0

        'Sacar Jornada
        Datos_JOR.idJor = Datos_Param.idJor
        Datos_JOR.idFas = Datos_Param.idFas

        With Datos_JOR
            .sFec = String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & "-" & _
                String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & "-" & _
                 String.Format("{0:00}", My.Computer.Clock.LocalTime.Year)
        End With

        ' A supplied matchday replaces today's date with the calendar date, read using the phase
        ' from Datos_Param.
        If Datos_JOR.idJor > 0 Then
            'Existe jornada suministrada
            Datos_JOR.sFec = CSF_Sacar_Fecha_Jornada()
        End If

        'CLF Logica que delimita si se debe sacar o no cada participante y su parcial
        'asignatdo a su grupo


        Datos_JOR.iNroCLF = 0
        Datos_JOR.idTipoFas = 0

        Select Case Datos_Compe.idTipoCompe
            Case 1, 4, 7
                If Datos_JOR.idJor > 0 Then
                    GoTo Salida
                End If
            Case 2, 6, 11
                If Datos_JOR.idJor > 0 And Datos_JOR.idFas > 0 Then
                    GoTo Salida
                End If
        End Select

        Select Case Datos_Compe.idTipoCompe
            ' Type 7 takes the latest matchday with idClf 1. Failing that, sports 9, 109 and 211
            ' try idClf 99, and the final fallback is matchday 1.
            Case 7 'Para deportes de jornadas y multipruebas
                sql = "SELECT MAX(Jornada) FROM ClasificacionPruebas"
                sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)

                sql = sql & "   AND idClf   = 1"

                Tabla = New DataTable

                Try
                    odbcDatos = New OdbcDataAdapter(sql, odbcMysql)
                    odbcDatos.Fill(Tabla)
                    odbcDatos.Dispose()

                Catch ex As Exception
                    Call WriteLog(ex.ToString)
                    CSF_Sacar_datos_Jornada = -1
                    GoTo Salida
                End Try

                odbcDatos = Nothing

                If Tabla.Rows.Count > 0 Then
                    If IsDBNull(Tabla.Rows(0).Item(0)) = False Then
                        Datos_JOR.idJor = Tabla.Rows(0).Item(0)
                    End If
                End If

                Tabla = Nothing

                If Datos_JOR.idJor = 0 Then
                    Select Case Datos_Compe.idDeporte
                        Case 09, 109, 211

                            sql = "SELECT MAX(Jornada) FROM ClasificacionPruebas"
                            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                            sql = sql & "   AND idClf   = 99"

                            Tabla = New DataTable

                            Try
                                odbcDatos = New OdbcDataAdapter(sql, odbcMysql)
                                odbcDatos.Fill(Tabla)
                                odbcDatos.Dispose()

                            Catch ex As Exception
                                Call WriteLog(ex.ToString)
                                CSF_Sacar_datos_Jornada = -1
                                GoTo Salida
                            End Try

                            odbcDatos = Nothing

                            If Tabla.Rows.Count > 0 Then
                                If IsDBNull(Tabla.Rows(0).Item(0)) = False Then
                                    Datos_JOR.idJor = Tabla.Rows(0).Item(0)
                                End If
                            End If

                            Tabla = Nothing

                            If Datos_JOR.idJor = 0 Then
                                Datos_JOR.idJor = 1
                            End If
                        Case Else
                            Datos_JOR.idJor = 1
                    End Select
                End If
            Case Else

                ' With no phase given, the lowest phase present in Clasificacion is used. The
                ' latest matchday in that phase follows; if that phase has no rows, idJor keeps
                ' its earlier value.
                If Datos_JOR.idFas = 0 Then
                    sql = "SELECT MIN(CodFase) FROM Clasificacion"
                    sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)

                    Tabla = New DataTable

                    Try
                        odbcDatos = New OdbcDataAdapter(sql, odbcMysql)
                        odbcDatos.Fill(Tabla)
                        odbcDatos.Dispose()

                    Catch ex As Exception
                        Call WriteLog(ex.ToString)
                        CSF_Sacar_datos_Jornada = -1
                        GoTo Salida
                    End Try

                    odbcDatos = Nothing

                    If Tabla.Rows.Count > 0 Then
                        If IsDBNull(Tabla.Rows(0).Item(0)) = False Then
                            Datos_JOR.idFas = Tabla.Rows(0).Item(0)
                        End If
                    End If

                    Tabla = Nothing
                End If

                sql = "SELECT MAX(Jornada) FROM Clasificacion"
                sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
                sql = sql & "   AND codFase = " & Trim(Datos_JOR.idFas)

                Tabla = New DataTable

                Try
                    odbcDatos = New OdbcDataAdapter(sql, odbcMysql)
                    odbcDatos.Fill(Tabla)
                    odbcDatos.Dispose()

                Catch ex As Exception
                    Call WriteLog(ex.ToString)
                    CSF_Sacar_datos_Jornada = -1
                    GoTo Salida
                End Try

                odbcDatos = Nothing

                If Tabla.Rows.Count > 0 Then
                    If IsDBNull(Tabla.Rows(0).Item(0)) = False Then
                        Datos_JOR.idJor = Tabla.Rows(0).Item(0)
                    End If

                End If

                Tabla = Nothing

        End Select

        ' The date is looked up again here because the phase or matchday may have changed above.
        Datos_JOR.sFec = CSF_Sacar_Fecha_Jornada()

        If Datos_JOR.idFas > 0 Then
            ' This is the only step in this module after the reset that can change idTipoFas,
            ' which CSF_Generar then checks against 0 and 3.
            Call Get_Sacar_Tipo_de_Fase(Datos_JOR.idFas)
        End If


Salida:
    End Function


    ''' <summary>
    ''' Returns the latest calendar date of the current competition, phase and matchday, converted
    ''' by Formatear_Fechas from "AMD" to "D-M-A". With no row, or a failed query, Datos_JOR.sFec is
    ''' returned unchanged.
    ''' </summary>
    Function CSF_Sacar_Fecha_Jornada() As String
        'Sacar la fecha de una jornada pasada por parametro

        Dim Tabla As DataTable
        Dim odbcDatos As OdbcDataAdapter

        CSF_Sacar_Fecha_Jornada = Datos_JOR.sFec

        sql = "SELECT * FROM Calendario"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND codFase = " & Trim(Datos_JOR.idFas)
        sql = sql & "   AND Jornada = " & Trim(Datos_JOR.idJor)

        sql = sql & " ORDER BY Fecha DESC"

        Tabla = New DataTable

        Try
            odbcDatos = New OdbcDataAdapter(sql, odbcMysql)
            odbcDatos.Fill(Tabla)
            odbcDatos.Dispose()

        Catch ex As Exception
            Call WriteLog(ex.ToString)
            GoTo Salida
        End Try

        odbcDatos = Nothing

        'Devuelve en formato Español dd-mm-yyyy
        If Tabla.Rows.Count > 0 Then
            CSF_Sacar_Fecha_Jornada = Formatear_Fechas(Tabla.Rows(0).Item("Fecha"), "AMD", "D-M-A")
        End If

        Tabla = Nothing

        '-------------------------------------------------------------------------

Salida:
    End Function

    ''' <summary>
    ''' Walks the team's finished matches (idEstado 7) up to the current date, newest first, and
    ''' counts at most iNroPar of them, draws included. It counts consecutive wins or consecutive
    ''' losses and stops at the first opposite result. Draws neither extend nor break the run.
    ''' Example, newest first: L, D, L, W gives "-2"; W, W, L gives "2". Unlike
    ''' CSF_Sacar_Ultimos_Partidos, it is not limited to the current phase.
    ''' </summary>
    Function CSF_Sacar_Racha(ByVal iNroPar As Short, ByVal iEqu As Integer) As String
        'Racha activa de un equipo, por cuantas jornadas van ganando o perdiendo el equipo

        Dim Tabla As DataTable
        Dim odbcDatos As OdbcDataAdapter

        Dim iGanados As Short
        Dim iPerdidos As Short
        Dim iEmpatados As Short


        CSF_Sacar_Racha = ""

        iGanados = 0
        iPerdidos = 0
        iEmpatados = 0

        sql = "SELECT * FROM Calendario"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND ( idLoc = " & Trim(iEqu) & " OR idVis =" & Trim(iEqu) & ")"
        sql = sql & "   AND idEstado = 7"
        ' sFec is converted back to the "AMD" form so it can be compared with the stored Fecha.
        sql = sql & "   AND Fecha <= """ & Formatear_Fechas(Datos_JOR.sFec, "D-M-A", "AMD") & """"

        sql = sql & " ORDER BY Fecha DESC"

        Tabla = New DataTable

        Try
            odbcDatos = New OdbcDataAdapter(sql, odbcMysql)
            odbcDatos.Fill(Tabla)
            odbcDatos.Dispose()

        Catch ex As Exception
            Call WriteLog(ex.ToString)
            GoTo Salida
        End Try

        odbcDatos = Nothing

        Dim Jor As Short
        Dim Win As Short
        Dim iGan As Short
        Dim iPer As Short

        Jor = 0
        Win = 0
        iGan = 0
        iPer = 0

        Dim iFila As Integer

        For iFila = 0 To Tabla.Rows.Count - 1

            Jor = Jor + 1
            If Jor > iNroPar Then
                'Ya se han contado N partidos (Jornadas)
                Exit For
            End If

            'Obtener el resultado, en casa o fuera y sumarlo a la racha active

            If iEqu = Tabla.Rows(iFila).Item("idLoc") Then
                'Partido jugado en casa
                If Tabla.Rows(iFila).Item("ResLoc") > Tabla.Rows(iFila).Item("ResVis") Then
                    'He ganado
                    If iPer > 0 Then
                        Exit For
                    Else
                        Win = Win + 1
                    End If
                End If
                If Tabla.Rows(iFila).Item("ResLoc") < Tabla.Rows(iFila).Item("ResVis") Then
                    'He perdido
                    If Win > 0 Then
                        Exit For
                    Else
                        iPer = iPer + 1
                    End If
                End If
            Else
                'Partido jugado fuera
                If Tabla.Rows(iFila).Item("ResLoc") > Tabla.Rows(iFila).Item("ResVis") Then
                    'He ganado el equipo visistante, por tanto he perdido fuera
                    If Win > 0 Then
                        Exit For
                    Else
                        iPer = iPer + 1
                    End If
                End If
                If Tabla.Rows(iFila).Item("ResLoc") < Tabla.Rows(iFila).Item("ResVis") Then
                    'He perdido el equipo visitante, y yo he ganado fuera
                    If iPer > 0 Then
                        Exit For
                    Else
                        Win = Win + 1
                    End If
                End If
            End If

        Next

        Tabla = Nothing

        ' Losses are returned negative and wins positive, and no decided result gives "0". Only
        ' one of the two counters can be non-zero because the first opposite result ends the loop.
        If iPer > 0 Then
            CSF_Sacar_Racha = Trim(iPer * -1)
        Else
            CSF_Sacar_Racha = Trim(Win)
        End If

Salida:
    End Function

    ''' <summary>
    ''' Counts wins and losses over the team's last iNroPar finished matches in the current phase,
    ''' at or before the current matchday and date, and returns them as "wins-losses". Example: 6
    ''' wins, 3 losses and 1 draw in the last 10 give "6-3". Draws use up one of the iNroPar slots
    ''' but are not shown.
    ''' </summary>
    Function CSF_Sacar_Ultimos_Partidos(ByVal iNroPar As Short, ByVal iEqu As Integer) As String
        'Ultimos Partidos 3-1 --> Partidos ganados - Perdidos
        Dim Tabla As DataTable
        Dim odbcDatos As OdbcDataAdapter

        Dim iGanados As Short
        Dim iPerdidos As Short
        Dim iEmpatados As Short


        CSF_Sacar_Ultimos_Partidos = ""

        iGanados = 0
        iPerdidos = 0
        iEmpatados = 0

        sql = "SELECT * FROM Calendario"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND ( idLoc = " & Trim(iEqu) & " OR idVis =" & Trim(iEqu) & ")"
        sql = sql & "   AND idEstado = 7"
        sql = sql & "   AND codFase = " & Trim(Datos_JOR.idFas)

        sql = sql & "   AND Jornada <= " & Trim(Datos_JOR.idJor)

        sql = sql & "   AND Fecha <= """ & Formatear_Fechas(Datos_JOR.sFec, "D-M-A", "AMD") & """"


        sql = sql & " ORDER BY Fecha DESC"

        Tabla = New DataTable

        Try
            odbcDatos = New OdbcDataAdapter(sql, odbcMysql)
            odbcDatos.Fill(Tabla)
            odbcDatos.Dispose()

        Catch ex As Exception
            Call WriteLog(ex.ToString)
            GoTo Salida
        End Try

        odbcDatos = Nothing

        Dim Jor As Short
        Dim Win As Short
        Dim iGan As Short
        Dim iPer As Short

        Jor = 0
        Win = 0
        iGan = 0
        iPer = 0

        Dim iFila As Integer

        For iFila = 0 To Tabla.Rows.Count - 1

            Jor = Jor + 1
            If Jor > iNroPar Then
                'Ya se han contado N partidos (Jornadas)
                Exit For
            End If

            'Obtener el resultado, en casa o fuera y sumarlo a la racha active

            If iEqu = Tabla.Rows(iFila).Item("idLoc") Then
                'Partido jugado en casa
                If Tabla.Rows(iFila).Item("ResLoc") > Tabla.Rows(iFila).Item("ResVis") Then
                    'He ganado
                    iGan = iGan + 1
                End If
                If Tabla.Rows(iFila).Item("ResLoc") < Tabla.Rows(iFila).Item("ResVis") Then
                    'He perdido
                    iPer = iPer + 1
                End If
            Else
                'Partido jugado fuera
                If Tabla.Rows(iFila).Item("ResLoc") > Tabla.Rows(iFila).Item("ResVis") Then
                    'He ganado el equipo visistante, por tanto he perdido fuera
                    iPer = iPer + 1
                End If
                If Tabla.Rows(iFila).Item("ResLoc") < Tabla.Rows(iFila).Item("ResVis") Then
                    'He perdido el equipo visitante, y yo he ganado fuera
                    iGan = iGan + 1
                End If
            End If

        Next

        Tabla = Nothing

        CSF_Sacar_Ultimos_Partidos = Trim(iGan) & "-" & Trim(iPer)

Salida:
    End Function

End Module
