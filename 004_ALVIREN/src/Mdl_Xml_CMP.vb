' Builds a competition XML document from MySQL data read over the shared ODBC connection, checks
' it, and publishes copies of it. CMP_Generar opens the shared streamWriter, writes the root and
' section wrappers, and calls one section routine per wrapper. Each section routine builds a query
' in the shared sql string, fills a DataTable and passes every row to a matching _Detalle routine,
' which assembles one element in the shared sLinea and writes it. Sport and competition codes in
' Datos_Compe decide which sections get rows and which attributes each element carries. Section
' routines write only while CMP_Generar holds streamWriter open, and a query failure is logged and
' leaves that section empty instead of stopping generation. After the file is closed its nodes are
' checked and it is copied to the online location and to the Drasara folder, with failures
' reported as negative codes and a message in sMensaje.
Imports System.Xml
Imports System.IO
Imports System.Data.Odbc

Module Mdl_Xml_CMP

    ''' <summary>
    ''' Forwards to CMP_Generar and returns its code unchanged. The code is 0 when the file was
    ''' written, checked and copied, -9999 when the node check fails, -2003 when a copy fails, or
    ''' the non-zero code from SalvarFicheroAEnviar. Exceptions raised while writing are not turned
    ''' into a code; they reach the caller of this function. sMensaje is passed by reference so the
    ''' caller receives the error text.
    ''' </summary>
    Public Function CMP_Preparar(ByRef sMensaje As String) As Short
        Dim iRes As Short = 0
        iRes = CMP_Generar(sMensaje)
        CMP_Preparar = iRes
    End Function

    ''' <summary>
    ''' Generates the file for the competition in Datos_Param.iCom and then publishes it. Writing
    ''' and checking come first, and publishing runs only when the check message is empty. Each
    ''' failure sets iRes and jumps to CMP_Generar_Salir, so every later step is skipped.
    ''' </summary>
    Public Function CMP_Generar(ByRef sMensaje As String) As Short
        Dim iRes As Short = 0
        Dim sDir As String
        Dim iResult As Integer
        Dim sDirAlmacen As String

        ' The competition number is zero-padded to five digits, so TipoXml "CMP" with iCom 42
        ' gives "CMP_00042.Xml". CMP_Seccion_Datos_Generales reads this shared name for its FN and
        ' FG attributes, so it must be set before any section is written.
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom) & ".Xml"
        ' Each competition gets its own storage subfolder named by the same padded number, for
        ' example Directorio_Almacen & "00042\". The parts are concatenated directly, so
        ' Directorio_Almacen has to carry its own separators.
        sDirAlmacen = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
        ' Append is False, so an existing file with the same name is overwritten. Encoding.UTF8
        ' makes the writer emit a UTF-8 byte order mark before the declaration line.
        streamWriter = New System.IO.StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & sDirAlmacen & sFichero_XML), False, System.Text.Encoding.UTF8)
        ' Only the writing stage is inside this Try. An exception from any section routine closes
        ' the writer, clears the shared reference and rethrows. The partially written file stays
        ' on disk, and the check and publishing are skipped.
        Try

        'Version
        streamWriter.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) & "?>")
        ' Section order is fixed: general data, teams, players, the optional CMJ ranking players,
        ' referees, coaches, presidents, stadiums and kits. Every wrapper pair is written even
        ' when its routine exits early or its query fails, so these elements are present, possibly
        ' empty.
        streamWriter.WriteLine("<Competicion>")
             CMP_Seccion_Datos_Generales()

             streamWriter.WriteLine(vbTab & "<Equipos>")
               CMP_Seccion_Equipos()
             streamWriter.WriteLine(vbTab & "</Equipos>")

             streamWriter.WriteLine(vbTab & "<Jugadores>")
               CMP_Seccion_Jugadores()
             streamWriter.WriteLine(vbTab & "</Jugadores>")

             ' Only the CMJ variant adds the JugadoresMun section, filled from classification
             ' rows. This wrapper is not among the tags passed to Comprobar_Nodos_Xml below.
             Select Case Datos_DLL.TipoXml
                 Case "CMJ"
                     streamWriter.WriteLine(vbTab & "<JugadoresMun>")
                       CMP_Seccion_Jugadores_Clasificaciones()
                     streamWriter.WriteLine(vbTab & "</JugadoresMun>")
             End Select
             streamWriter.WriteLine(vbTab & "<Arbitros>")
               CMP_Seccion_Arbitros()
             streamWriter.WriteLine(vbTab & "</Arbitros>")

             streamWriter.WriteLine(vbTab & "<Entrenadores>")
               CMP_Seccion_Entrenadores()
             streamWriter.WriteLine(vbTab & "</Entrenadores>")

             streamWriter.WriteLine(vbTab & "<Presidentes>")
               CMP_Seccion_Presidentes()
             streamWriter.WriteLine(vbTab & "</Presidentes>")

             streamWriter.WriteLine(vbTab & "<Estadios>")
               CMP_Seccion_Estadios()
             streamWriter.WriteLine(vbTab & "</Estadios>")

             streamWriter.WriteLine(vbTab & "<Equipaciones>")
                CMP_Seccion_Equipaciones()
             streamWriter.WriteLine(vbTab & "</Equipaciones>")

        streamWriter.WriteLine("</Competicion>")
        Catch
            streamWriter.Close()
            streamWriter = Nothing
            Throw
        End Try

        ' Flush and Close must come before the node check and the copies, because those steps read
        ' the file from disk and need every buffered line written.
        streamWriter.Flush()
        streamWriter.Close()
        streamWriter = Nothing

        ' The second argument is a comma-separated list of tag openings expected in the file. It
        ' holds the root, DG, and for each section both its wrapper and its child prefix, such as
        ' "<Jugadores" and "<Jg". Any non-empty returned message counts as a failed check.
        sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirAlmacen & sFichero_XML, "<Competicion>" &
                                                                                              ",<DG" &
                                                                                              ",<Equipos" & ",<Eq" &
                                                                                              ",<Jugadores" & ",<Jg" &
                                                                                              ",<Arbitros" & ",<Ar" &
                                                                                              ",<Entrenadores" & ",<En" &
                                                                                              ",<Presidentes" & ",<Pr" &
                                                                                              ",<Estadios" & ",<Es" &
                                                                                              ",<Equipaciones" & ",<Eqp")

        ' A failed check returns -9999 and skips both publishing steps, so the file stays only in
        ' the storage folder.
        If sMensaje <> "" Then
            iRes = -9999
            GoTo CMP_Generar_Salir
        End If

        'Publicar en Web_OnLine
        If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
            ' sMensaje is passed by reference, so on failure it holds the callee's text, which is
            ' then wrapped into the fuller message below. A non-zero return becomes this
            ' function's result.
            iResult = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sDirAlmacen & sFichero_XML, sMensaje)
            If iResult <> 0 Then
                sMensaje = "ERROR al guardar en Envios_Resultados " &
                           Datos_DLL.Unidad_Almacen & sDirAlmacen & sFichero_XML &
                           " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                iRes = iResult
                GoTo CMP_Generar_Salir
            End If
            'BBDD
            bErrorGenerando = False
        Else
            ' The online copy keeps the same file name. If it fails, the result is -2003 and the
            ' Drasara copy is not attempted. bErrorGenerando is cleared only when a publish step
            ' succeeds, so on the failure paths it keeps its previous value.
            Try
                FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirAlmacen & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML))
                bErrorGenerando = False
            Catch ex As Exception
                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirAlmacen & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                iRes = -2003
                GoTo CMP_Generar_Salir
            End Try
        End If

        'Publicar en Web_DrasaRa
        Try
            ' The second copy goes to a fixed Drasara\CMP folder on the storage drive, and
            ' Crear_Directorios runs first so the folder exists before FileCopy. This step runs
            ' only after the online publish succeeded, and its failure also returns -2003.
            sDir = "\Drasara\CMP\"
            Crear_Directorios(Datos_DLL.Unidad_Almacen, sDir)
            FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirAlmacen & sFichero_XML), RutaLocal(Datos_DLL.Unidad_Almacen & sDir & sFichero_XML))
        Catch ex As Exception
            sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirAlmacen & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_Almacen & Datos_DLL.Directorio_OnLine & sFichero_XML
            iRes = -2003
            GoTo CMP_Generar_Salir
        End Try

' All exits meet here; iRes stays 0 unless a step above set an error code.
CMP_Generar_Salir:

        CMP_Generar = iRes
    End Function


    '_____________________________________________________ XML _____________________________________________________

    Public Sub CMP_Seccion_Datos_Generales()
        '--------------------------------------------------------------------------------------------
        sLinea = "<DG ID=" & Chr(34) & Trim(Datos_Compe.idCompe) & Chr(34)
        ' Writes the single DG element with the competition's general data, then resets and fills
        ' strDatosEnvio. Des and DES carry the same competition name, and CD and DEP the same
        ' sport code. Text fields go through ANSI_To_UTF8, while ids and numbers are only trimmed.
        sLinea = sLinea & " Des=" & Chr(34) & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & Chr(34)
        sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & Chr(34)
        sLinea = sLinea & " CD=" & Chr(34) & Trim(Datos_Compe.idDeporte) & Chr(34)
        sLinea = sLinea & " DEP=" & Chr(34) & Trim(Datos_Compe.idDeporte) & Chr(34)
        sLinea = sLinea & " PG=" & Chr(34) & Trim(Datos_Compe.PuntosGanar) & Chr(34)
        sLinea = sLinea & " PE=" & Chr(34) & Trim(Datos_Compe.PuntosEmpatar) & Chr(34)
        sLinea = sLinea & " PP=" & Chr(34) & Trim(Datos_Compe.PuntosPerder) & Chr(34)
        sLinea = sLinea & " TEQU=" & Chr(34) & Trim(Datos_Compe.idTipoEquipo) & Chr(34)
        ' For CMJ, FN and FG pass through a Replace of "CMP_" by "CMJ_". CMP_Generar builds the
        ' name from TipoXml, so a CMJ run already yields "CMJ_00042.Xml", which the Replace leaves
        ' unchanged. Only a name carrying "CMP_" would change, and then only in these attributes,
        ' not on disk.
        Select Case Datos_DLL.TipoXml
            Case "CMJ"
                sLinea = sLinea & " FN=" & Chr(34) & Trim(Replace(sFichero_XML, "CMP_", "CMJ_")) & Chr(34)
                sLinea = sLinea & " FG=" & Chr(34) & Trim(Replace(sFichero_XML, "CMP_", "CMJ_")) & Chr(34)
                ' Competition type 7 also needs a round number. Get_Proxima_Jornada must run
                ' first, because FA, JOR, NES and EST read the CMJ_ values it sets. JOR is padded
                ' to two digits, so round 3 is written as "03". If no round is found the values
                ' stay at zero or empty, and JOR becomes "00".
                Select Case Datos_Compe.idTipoCompe
                    Case 7
                        Get_Proxima_Jornada()
                        sLinea = sLinea & " FA=" & Chr(34) & "0" & Chr(34)
                        sLinea = sLinea & " JOR=" & Chr(34) & String.Format("{0:00}", CMJ_Jornada) & Chr(34)
                        sLinea = sLinea & " NES=" & Chr(34) & Trim(CMJ_idEstadio) & Chr(34)
                        sLinea = sLinea & " EST=" & Chr(34) & ANSI_To_UTF8(Trim(CMJ_nbEstadio)) & Chr(34)
                End Select
            Case Else
                sLinea = sLinea & " FN=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
                sLinea = sLinea & " FG=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
        End Select

        sLinea = sLinea & " DIV=" & Chr(34) & Trim(Datos_Compe.Division) & Chr(34)
        ' TS is the local time at write time as a 14-digit yyyyMMddHHmmss string. Each part is
        ' zero-padded, so 9 h 5 min 3 s contributes "090503".
        Dim dAhora As Date = My.Computer.Clock.LocalTime
        sLinea = sLinea & " TS=" & Chr(34) & String.Format("{0:0000}", dAhora.Year) &
                                             String.Format("{0:00}", dAhora.Month) &
                                             String.Format("{0:00}", dAhora.Day) &
                                             String.Format("{0:00}", dAhora.Hour) &
                                             String.Format("{0:00}", dAhora.Minute) &
                                             String.Format("{0:00}", dAhora.Second) & Chr(34)
        sLinea = sLinea & " WIDSEASON=" & Chr(34) & Trim(Datos_Compe.idSeasonElvitra) & Chr(34)
        If Datos_Compe.idCompeElvitra = -1 Then
            sLinea = sLinea & " WIDCOMP=" & Chr(34) & "-1" & Chr(34)
        Else
            sLinea = sLinea & " WIDCOMP=" & Chr(34) & Trim(Datos_Compe.idCompeElvitra) & Chr(34)
        End If
        sLinea = sLinea & " IDUNICO=" & Chr(34) & Trim(Datos_Compe.idCompeUnico) & Chr(34)
        sLinea = sLinea & " TEMP=" & Chr(34) & Trim(Datos_Compe.Temporada) & Chr(34)


        ' The element is closed with an explicit end tag rather than self-closed, the same pattern
        ' every _Detalle routine uses. One tab indents it under Competicion.
        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(vbTab & sLinea)
        ' ResetStrArchivoEnviar clears the shared send record before it is filled, so no field
        ' from an earlier file remains. Because this runs inside the writing stage, the record
        ' describes this file before CMP_Generar reaches publishing. idLoc and idVis are set to 0
        ' for this competition-level file.
        ResetStrArchivoEnviar()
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
            .FG = sFichero_XML
            .FN = sFichero_XML
        End With
    End Sub


    '______________________________________ EQUIPOS _______________________________________


    Public Sub CMP_Seccion_Equipos()
        ' Tennis-group sports write team rows only for competition type 11, taken from the Davis
        ' calendar; any other tennis competition leaves Equipos empty. Every other sport lists the
        ' teams registered for the season.
        Select Case Datos_Compe.idDeporte
            Case 12, 112, 212,
                 19, 119, 219,
                 72, 172, 272 'Tenis
                Select Case Datos_Compe.idTipoCompe
                    Case 11 'Campeonato modo davis
                        CMP_Seccion_Equipos_Calendario()
                    Case Else
                        Exit Sub
                End Select
            Case Else
                CMP_Seccion_Equipos_Temporadas()
        End Select
    End Sub

    ''' <summary>
    ''' Lists each team in EquiposTemporadas for competition iCom, joined to Equipos for its data
    ''' and to Paises for the international country code. IFNULL turns missing values into empty
    ''' strings or '0', so the detail routine can Trim them without meeting DBNull. A season row
    ''' with no Equipos record still arrives with a DBNull idEquipo, which the detail routine skips.
    ''' </summary>
    Public Sub CMP_Seccion_Equipos_Temporadas()
        Dim idx As Integer
        Dim aTable As DataTable
        '---------------------------------------------------------
        sql = "SELECT EQU.idEquipo"
        sql = sql & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sql = sql & ", IFNULL(EQU.Pais,'')     as Pais"
        sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sql = sql & ", IFNULL(Provincia,'')    as Provincia"
        sql = sql & ", IFNULL(Localidad,'')    as Localidad"
        sql = sql & ", IFNULL(idEstadio,'0')   as idEstadio"
        sql = sql & ", IFNULL(abrEquipo,'')    as abrEquipo"
        sql = sql & ", IFNULL(InternacionalRkg,'0')    as InternacionalRkg"
        sql = sql & ", IFNULL(PaginaWeb,'')    as PaginaWeb"
        sql = sql & ", IFNULL(idEquipoElviTra,'') as idEquipoElvitra"
        sql = sql & ", IFNULL(idEquipoSDAPI,'') as idEquipoSDAPI"
        sql = sql & ", IFNULL(Fundacion,'')    as Fundacion"

        sql = sql & " FROM EquiposTemporadas TEM"
        sql = sql & " LEFT OUTER JOIN Equipos EQU    ON EQU.idEquipo = TEM.idEquipo"
        sql = sql & " LEFT OUTER JOIN Paises PAI     ON PAI.Pais = EQU.Pais"


        sql = sql & " WHERE idCompe = " & Datos_Param.iCom.ToString
        sql = sql & " ORDER BY idEquipo"

        '---------------------------------------------------------
        aTable = New DataTable
        ' This fill pattern repeats in every query routine. On any exception the error is logged
        ' and the routine returns without writing rows, so the section stays empty and generation
        ' continues.
        Try
            Dim dataAdapter As New Odbc.OdbcDataAdapter(sql, odbcMysql)
            dataAdapter.Fill(aTable)
            dataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Return
        End Try
        '---------------------------------------------------------
        For idx = 0 To aTable.Rows.Count - 1
            CMP_Seccion_Equipos_Detalle(aTable.Rows(idx))
        Next
        aTable = Nothing

    End Sub

    ''' <summary>
    ''' Variant that takes teams from ClasificacionPruebas rows with idClf 1 and a positive team id,
    ''' filtered by Datos_Compe.idCompe rather than Datos_Param.iCom. Every selected column depends
    ''' only on the team, so DISTINCT collapses a team that appears in several classification rows
    ''' into one element.
    ''' </summary>
    Public Sub CMP_Seccion_Equipos_Clasificacion()
        Dim idx As Integer
        Dim aTable As DataTable
        '---------------------------------------------------------
        sql = ""
        sql = "SELECT DISTINCT CLF.idEquipo"
        sql = sql & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sql = sql & ", IFNULL(EQU.Pais,'')     as Pais"
        sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sql = sql & ", IFNULL(Provincia,'')    as Provincia"
        sql = sql & ", IFNULL(Localidad,'')    as Localidad"
        sql = sql & ", IFNULL(idEstadio,'0')   as idEstadio"
        sql = sql & ", IFNULL(abrEquipo,'')    as abrEquipo"
        sql = sql & ", IFNULL(InternacionalRkg,'0')    as InternacionalRkg"
        sql = sql & ", IFNULL(PaginaWeb,'')    as PaginaWeb"
        sql = sql & ", IFNULL(idEquipoElviTra,'') as idEquipoElvitra"
        sql = sql & ", IFNULL(idEquipoSDAPI,'') as idEquipoSDAPI"
        sql = sql & ", IFNULL(Fundacion,'')    as Fundacion"

        sql = sql & " FROM ClasificacionPruebas CLF"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU     ON EQU.idEquipo  = CLF.idEquipo"
        sql = sql & " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = EQU.Pais"
        sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
        sql = sql & "   AND idClf = 1"
        sql = sql & "   AND CLF.idEquipo > 0"
        sql = sql & " ORDER BY idEquipo"
        '---------------------------------------------------------
        aTable = New DataTable
        Try
            Dim dataAdapter As New Odbc.OdbcDataAdapter(sql, odbcMysql)
            dataAdapter.Fill(aTable)
            dataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Return
        End Try
        '---------------------------------------------------------
        For idx = 0 To aTable.Rows.Count - 1
            CMP_Seccion_Equipos_Detalle(aTable.Rows(idx))
        Next
        aTable = Nothing

    End Sub

    ''' <summary>
    ''' Variant that derives teams from the players table. It takes the distinct teams of players
    ''' whose sport matches and whose idDemarcacion equals the competition's Division, excluding
    ''' team ids 0 and 9999. It selects no idEquipoSDAPI column, which CMP_Seccion_Equipos_Detalle
    ''' does not read.
    ''' </summary>
    Public Sub CMP_Seccion_Equipos_Jugadores()
        Dim idx As Integer
        Dim aTable As DataTable
        '---------------------------------------------------------

        ' 20130127
        ' No vamos a sacar los equipos que estan en la temporada, dado que 
        ' es nuestra fuente de datos y puede ser erroneo.

        sql = ""
        sql = "SELECT DISTINCT JUG.idEquipo"
        sql = sql & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sql = sql & ", IFNULL(EQU.Pais,'')     as Pais"
        sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sql = sql & ", IFNULL(Provincia,'')    as Provincia"
        sql = sql & ", IFNULL(Localidad,'')    as Localidad"
        sql = sql & ", IFNULL(idEstadio,'0')   as idEstadio"
        sql = sql & ", IFNULL(abrEquipo,'')    as abrEquipo"
        sql = sql & ", IFNULL(InternacionalRkg,'0')    as InternacionalRkg"
        sql = sql & ", IFNULL(PaginaWeb,'')    as PaginaWeb"
        sql = sql & ", IFNULL(idEquipoElviTra,'') as idEquipoElvitra"
        sql = sql & ", IFNULL(Fundacion,'')    as Fundacion"

        sql = sql & " FROM Jugadores JUG"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU     ON EQU.idEquipo  = JUG.idEquipo"
        sql = sql & " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = EQU.Pais"
        sql = sql & " WHERE JUG.idDeporte = " & Datos_Compe.idDeporte.ToString
        sql = sql & "   AND idDemarcacion = " & Datos_Compe.Division.ToString
        sql = sql & "   AND JUG.idEquipo > 0"
        sql = sql & "   AND JUG.idEquipo <> 9999"
        sql = sql & " ORDER BY idEquipo"
        '---------------------------------------------------------
        aTable = New DataTable
        Try
            Dim dataAdapter As New Odbc.OdbcDataAdapter(sql, odbcMysql)
            dataAdapter.Fill(aTable)
            dataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Return
        End Try
        '---------------------------------------------------------
        For idx = 0 To aTable.Rows.Count - 1
            CMP_Seccion_Equipos_Detalle(aTable.Rows(idx))
        Next
        aTable = Nothing


    End Sub


    ''' <summary>
    ''' Builds one SELECT per calendar column in aFld and joins them with UNION DISTINCT, so a team
    ''' appears once whether it plays as idLoc, idVis or both. The text reads SELECT … ON … =
    ''' CAL.idLoc … UNION DISTINCT SELECT … ON … = CAL.idVis …. The single ORDER BY added after the
    ''' loop sorts the combined result.
    ''' </summary>
    Public Sub CMP_Seccion_Equipos_Calendario()
        Dim iFld As Short
        Dim idx As Integer
        Dim aFld As Object
        Dim aTable As DataTable
        '---------------------------------------------------------
        aFld = {"idLoc", "idVis"}
        sql = ""

        For iFld = 0 To UBound(aFld)

            If iFld > 0 Then sql = sql & " UNION DISTINCT"

            sql = sql & " SELECT DISTINCT EQU.idEquipo"
            sql = sql & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
            sql = sql & ", IFNULL(EQU.Pais,'')     as Pais"
            sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
            sql = sql & ", IFNULL(Provincia,'')    as Provincia"
            sql = sql & ", IFNULL(Localidad,'')    as Localidad"
            ' idEstadio is a fixed empty string here. It is never written for these sports,
            ' because CMP_Seccion_Equipos_Detalle skips NES for the tennis group.
            sql = sql & ", ''   as idEstadio"
            sql = sql & ", IFNULL(abrEquipo,'')    as abrEquipo"
            sql = sql & ", IFNULL(InternacionalRkg,'0')    as InternacionalRkg"
            sql = sql & ", IFNULL(PaginaWeb,'')    as PaginaWeb"
            sql = sql & ", IFNULL(idEquipoElviTra,'') as idEquipoElvitra"
            sql = sql & ", IFNULL(idEquipoSDAPI,'') as idEquipoSDAPI"
            sql = sql & ", IFNULL(Fundacion,'')    as Fundacion"

            sql = sql & " FROM CalendarioDavis CAL"
            sql = sql & " LEFT OUTER JOIN Equipos   EQU     ON EQU.idEquipo  = CAL." & aFld(iFld)
            sql = sql & " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = EQU.Pais"
            sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
            ' Only rows with a positive id in the current column are kept, so empty player or team
            ' slots in the calendar produce no rows.
            sql = sql & "   AND " & aFld(iFld) & " > 0"

        Next
        sql = sql & " ORDER BY idEquipo"

        '---------------------------------------------------------
        aTable = New DataTable
        Try
            Dim dataAdapter As New Odbc.OdbcDataAdapter(sql, odbcMysql)
            dataAdapter.Fill(aTable)
            dataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Return
        End Try
        '---------------------------------------------------------

        For idx = 0 To aTable.Rows.Count - 1
            CMP_Seccion_Equipos_Detalle(aTable.Rows(idx))
        Next
        aTable = Nothing

    End Sub

    ''' <summary>
    ''' Writes one Eq element per row and skips any row whose idEquipo is DBNull. Tennis-group
    ''' sports and sports 11, 10, 111, 211, 9 and 109 get no PR, LO, NES or RFF attributes; every
    ''' other sport gets all four.
    ''' </summary>
    Public Sub CMP_Seccion_Equipos_Detalle(arow As DataRow)
        Dim sUrl As String
        Dim IdDeporte As Short
        Dim IdDeporte2 As Short

        '--------------------------------------------------------------------------------------------
        If Not IsDBNull(arow("idEquipo")) Then

            sLinea = ""
            sLinea = sLinea & "<Eq ID=" & Chr(34) & Trim(arow("idEquipo")) & Chr(34)

            sLinea = sLinea & " NB=" & Chr(34) & ANSI_To_UTF8(Trim(arow("nbEquipo"))) & Chr(34)
            sLinea = sLinea & " PA=" & Chr(34) & Trim(arow("Pais")) & Chr(34)
            sLinea = sLinea & " PACOI=" & Chr(34) & Trim(arow("PaisCOI")) & Chr(34)
            sLinea = sLinea & " COR=" & Chr(34) & ANSI_To_UTF8(Trim(arow("abrEquipo"))) & Chr(34)
            IdDeporte = Datos_Compe.idDeporte
            ' VB Select Case runs only the first matching Case and never falls through. The empty
            ' tennis Cases and the inner empty Cases therefore just leave the Select, and only the
            ' innermost Case Else adds attributes.
            Select Case IdDeporte
                Case 12, 112, 212
                Case 19, 119, 219
                Case 72, 172, 272 'Tenis

                    Exit Select
                Case Else
                    Select Case IdDeporte
                        Case 11, 10
                        Case 111, 211
                        Case 9, 109
                        Case Else
                            sLinea = sLinea & " PR=" & Chr(34) & ANSI_To_UTF8(Trim(arow("Provincia"))) & Chr(34)
                            sLinea = sLinea & " LO=" & Chr(34) & ANSI_To_UTF8(Trim(arow("Localidad"))) & Chr(34)
                            sLinea = sLinea & " NES=" & Chr(34) & Trim(arow("idEstadio")) & Chr(34)
                            sLinea = sLinea & " RFF=" & Chr(34) & Trim(arow("InternacionalRkg")) & Chr(34)
                    End Select
            End Select
            sUrl = ANSI_To_UTF8(Trim(Replace(arow("PaginaWeb"), vbCr, "")))

            If Trim(sUrl) <> "" Then
                If InStr(LCase(sUrl), "http://") = 0 AndAlso InStr(LCase(sUrl), "https://") = 0 Then
                    sUrl = "http://" & sUrl
                End If
            End If


            sLinea = sLinea & " URL=" & Chr(34) & sUrl & Chr(34)
            IdDeporte2 = Datos_Compe.idDeporte
            ' DataRow lookup by name falls back to a case-insensitive match, so "idEquipoElviTra"
            ' finds the idEquipoElvitra alias. Sports 11, 10, 111 and 211 get neither WIDEQ nor FUND.
            ' Sports 1 and 101 get the stored id, and every other sport gets the fixed "-1".
            Select Case IdDeporte2
                Case 11, 10
                Case 111, 211
                Case 1, 101
                    sLinea = sLinea & " WIDEQ=" & Chr(34) & Trim(arow("idEquipoElviTra")) & Chr(34)
                    sLinea = sLinea & " FUND=" & Chr(34) & Trim(arow("Fundacion")) & Chr(34)
                Case Else
                    sLinea = sLinea & " WIDEQ=" & Chr(34) & "-1" & Chr(34)
                    sLinea = sLinea & " FUND=" & Chr(34) & Trim(arow("Fundacion")) & Chr(34)
            End Select

            sLinea = sLinea & "></Eq>"
            ' Two tabs nest the element under the Equipos wrapper line, which CMP_Generar writes
            ' with one tab.
            streamWriter.WriteLine(vbTab & vbTab & sLinea)

        End If
    End Sub

    '______________________________________ ARBITROS _______________________________________
    Public Sub CMP_Seccion_Arbitros()

        ' Referees are skipped for sports 11, 10, 111, 211, 9, 109 and the tennis group, leaving
        ' Arbitros empty. For the other sports, the query unions referees in CalendarioArbitros
        ' with those in ArbitrosTemporadas for competition iCom. UNION DISTINCT drops rows that
        ' come out identical from both tables, and the final ORDER BY sorts the whole union.
        Select Case Datos_Compe.idDeporte
            Case 11, 10, 111, 211, 9, 109 'Voley, futsal, balonmano , Futbol Sala femenino
                Exit Sub
            Case 12, 112, 212,
                 19, 119, 219,
                 72, 172, 272 'Tenis
                Exit Sub
            Case Else
                Dim iNro As Short

                '--------------------------------------------------------------------------------------------
                sql = ""
                sql = sql & " SELECT CAL.idArbitro"
                sql = sql & ", IFNULL(ARB.nbArbitro,'') as nbArbitro"
                sql = sql & ", IFNULL(ARB.Pais,'')     as Pais"
                sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                ' A FechaNac of 9999 is written as an empty string, and NULL also becomes empty;
                ' any other stored value passes through.
                sql = sql & ", CASE FechaNac"
                sql = sql & "    WHEN 9999 THEN ''"
                sql = sql & "    ELSE IFNULL(FechaNac,'')"
                sql = sql & "  END as FechaNac"
                sql = sql & ", IFNULL(Profesion,'')    as Profesion"
                sql = sql & ", IFNULL(InternacionalNro,'0')   as InternacionalNro"
                sql = sql & ", IFNULL(Colegio,'')    as Colegio"

                sql = sql & " FROM CalendarioArbitros CAL"
                sql = sql & " LEFT OUTER JOIN Arbitros ARB     ON ARB.idArbitro = CAL.idArbitro"
                sql = sql & " LEFT OUTER JOIN Paises   PAI     ON PAI.Pais = ARB.Pais"
                ' The IS NOT NULL filter drops rows whose referee id has no Arbitros record. This
                ' turns the left join into a match-only one, so every row has referee data to
                ' write.
                sql = sql & " WHERE ARB.idArbitro IS NOT NULL"
                sql = sql & "   AND idCompe = " & Datos_Param.iCom.ToString

                sql = sql & " UNION DISTINCT"

                sql = sql & " SELECT ARB.idArbitro"
                sql = sql & ", IFNULL(ARB.nbArbitro,'') as nbArbitro"
                sql = sql & ", IFNULL(ARB.Pais,'')     as Pais"
                sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                sql = sql & ", CASE FechaNac"
                sql = sql & "    WHEN 9999 THEN ''"
                sql = sql & "    ELSE IFNULL(FechaNac,'')"
                sql = sql & "  END as FechaNac"
                sql = sql & ", IFNULL(Profesion,'')    as Profesion"
                sql = sql & ", IFNULL(InternacionalNro,'0')   as InternacionalNro"
                sql = sql & ", IFNULL(Colegio,'')    as Colegio"

                sql = sql & " FROM ArbitrosTemporadas TEM"
                sql = sql & " LEFT OUTER JOIN Arbitros ARB     ON ARB.idArbitro = TEM.idArbitro"
                sql = sql & " LEFT OUTER JOIN Paises   PAI     ON PAI.Pais = ARB.Pais"
                sql = sql & " WHERE ARB.idArbitro IS NOT NULL"
                sql = sql & "   AND idCompe = " & Datos_Param.iCom.ToString
                sql = sql & " ORDER BY idArbitro"

                '---------------------------------------------------------
                Dim idx As Integer
                Dim aTable As DataTable
                aTable = New DataTable
                Try
                    Dim dataAdapter As New Odbc.OdbcDataAdapter(sql, odbcMysql)
                    dataAdapter.Fill(aTable)
                    dataAdapter.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Return
                End Try
                '---------------------------------------------------------
                For idx = 0 To aTable.Rows.Count - 1
                    CMP_Seccion_Arbitros_Detalle(aTable.Rows(idx), iNro)
                Next
                aTable = Nothing

        End Select
    End Sub

    ''' <summary>
    ''' Builds one Ar element. Name, profession and school pass through ANSI_To_UTF8, while ids,
    ''' country codes, birth date and international number are written trimmed. The extra space
    ''' after some attributes gives double spaces between them, which XML attribute syntax allows.
    ''' </summary>
    Public Sub CMP_Seccion_Arbitros_Detalle(aRow As DataRow, inro As Short)

        sLinea = "<Ar ID=" & Chr(34) & Trim(aRow("idArbitro")) & Chr(34)
        sLinea = sLinea & " NB=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbArbitro"))) & Chr(34)
        sLinea = sLinea & " PA=" & Chr(34) & Trim(aRow("Pais")) & Chr(34)
        sLinea = sLinea & " PACOI=" & Chr(34) & Trim(aRow("PaisCOI")) & Chr(34)
        sLinea = sLinea & " FCH=" & Chr(34) & Trim(aRow("FechaNac")) & Chr(34) & " "
        sLinea = sLinea & " PRF=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("Profesion"))) & Chr(34) & " "
        sLinea = sLinea & " AIN=" & Chr(34) & Trim(aRow("InternacionalNro")) & Chr(34) & " "
        sLinea = sLinea & " CLG=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("Colegio"))) & Chr(34) & " "

        sLinea = sLinea & "></Ar>"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)

    End Sub

    '______________________________________ ENTRENADORES _______________________________________
    Public Sub CMP_Seccion_Entrenadores()

        ' Coaches are skipped for sports 10, 111, 211 and the tennis group. This list differs from
        ' the referee one, so sports 11, 9 and 109 do get coaches. Rows come from
        ' EntrenadoresTemporadas for competition iCom, only where the coach exists in
        ' Entrenadores, and are sorted by team.
        Select Case Datos_Compe.idDeporte
            Case 10, 111, 211 'Futsal, balonmano
                Exit Sub
            Case 12, 112, 212,
                 19, 119, 219,
                 72, 172, 272 'Tenis
                Exit Sub
            Case Else
                '--------------------------------------------------------------------------------------------
                Dim idx As Integer
                Dim aTable As DataTable
                '---------------------------------------------------------
                sql = "SELECT TEM.idEntrenador as idEntrenador"
                sql = sql & ", IFNULL(ENT.nbEntrenador,'') as nbEntrenador"
                sql = sql & ", IFNULL(ENT.Pais,'')     as Pais"
                sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                sql = sql & ", IFNULL(FechaNac,'')    as FechaNac"
                sql = sql & ", idEquipo"
                sql = sql & ", idTipoEntrenador"

                sql = sql & " FROM EntrenadoresTemporadas TEM"
                sql = sql & " LEFT OUTER JOIN Entrenadores ENT     ON ENT.idEntrenador = TEM.idEntrenador"
                sql = sql & " LEFT OUTER JOIN Paises       PAI     ON PAI.Pais = ENT.Pais"
                sql = sql & " WHERE ENT.idEntrenador IS NOT NULL"
                sql = sql & "   AND idCompe = " & Datos_Param.iCom.ToString
                sql = "SELECT TEM.idEntrenador as idEntrenador"
                sql = sql & ", IFNULL(ENT.nbEntrenador,'') as nbEntrenador"
                sql = sql & ", IFNULL(ENT.Pais,'')     as Pais"
                sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                sql = sql & ", IFNULL(FechaNac,'')    as FechaNac"
                sql = sql & ", idEquipo"
                sql = sql & ", idTipoEntrenador"

                sql = sql & " FROM EntrenadoresTemporadas TEM"
                sql = sql & " LEFT OUTER JOIN Entrenadores ENT     ON ENT.idEntrenador = TEM.idEntrenador"
                sql = sql & " LEFT OUTER JOIN Paises       PAI     ON PAI.Pais = ENT.Pais"
                sql = sql & " WHERE ENT.idEntrenador IS NOT NULL"
                sql = sql & "   AND idCompe = " & Datos_Param.iCom.ToString
                sql = sql & " ORDER BY idEquipo"

                '---------------------------------------------------------
                aTable = New DataTable
                Try
                    Dim dataAdapter As New Odbc.OdbcDataAdapter(sql, odbcMysql)
                    dataAdapter.Fill(aTable)
                    dataAdapter.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Return
                End Try
                '---------------------------------------------------------
                For idx = 0 To aTable.Rows.Count - 1
                    CMP_Seccion_Entrenadores_Detalle(aTable.Rows(idx))
                Next
                aTable = Nothing

        End Select
    End Sub

    ''' <summary>
    ''' Writes one En element per coach, with the team in CE and the coach type in TIPO. Only the
    ''' name goes through ANSI_To_UTF8.
    ''' </summary>
    Public Sub CMP_Seccion_Entrenadores_Detalle(aRow As DataRow)

        sLinea = "<En ID=" & Chr(34) & Trim(aRow("idEntrenador")) & Chr(34)
        sLinea = sLinea & " NB=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbEntrenador"))) & Chr(34)
        sLinea = sLinea & " CE=" & Chr(34) & Trim(aRow("idEquipo")) & Chr(34) & " "
        sLinea = sLinea & " PA=" & Chr(34) & Trim(aRow("Pais")) & Chr(34)
        sLinea = sLinea & " PACOI=" & Chr(34) & Trim(aRow("PaisCOI")) & Chr(34)
        sLinea = sLinea & " FCH=" & Chr(34) & Trim(aRow("FechaNac")) & Chr(34)
        sLinea = sLinea & " TIPO=" & Chr(34) & Trim(aRow("idTipoEntrenador")) & Chr(34)

        sLinea = sLinea & "></En>"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)

    End Sub

    '______________________________________ PRESIDENTES _______________________________________


    Public Sub CMP_Seccion_Presidentes()
        ' Presidents are skipped for sports 10, 111, 211, 9, 109 and the tennis group; sport 11 is
        ' not in this list. The query goes from season team to team to president and keeps only
        ' teams whose idPresidente is positive. A president linked from two teams appears once per
        ' team, each row with its own CE.
        Select Case Datos_Compe.idDeporte
            Case 10, 111, 211, 9, 109 'Futsal, balonmano , Futbol Sala femenino, Balonmano femenino
                Exit Sub
            Case 12, 112, 212,
                 19, 119, 219,
                 72, 172, 272 'Tenis
                Exit Sub
            Case Else
                '--------------------------------------------------------------------------------------------
                Dim aTable As DataTable
                Dim idx As Integer
                '-------------------------------------------------------------------------------

                sql = "SELECT TEM.idEquipo"
                sql = sql & ", IFNULL(PRE.nbPresidente,'') as nbPresidente"
                sql = sql & ", IFNULL(PRE.idPresidente,0)  as idPresidente"
                sql = sql & " FROM EquiposTemporadas TEM"
                sql = sql & " LEFT OUTER JOIN Equipos     EQU     ON EQU.idEquipo = TEM.idEquipo"
                sql = sql & " LEFT OUTER JOIN Presidentes PRE     ON PRE.idPresidente = EQU.idPresidente"
                sql = sql & " WHERE idCompe = " & Datos_Param.iCom.ToString
                sql = sql & "   AND EQU.idPresidente > 0"
                sql = sql & " ORDER BY idEquipo"

                '---------------------------------------------------------
                aTable = New DataTable
                Try
                    Dim dataAdapter As New Odbc.OdbcDataAdapter(sql, odbcMysql)
                    dataAdapter.Fill(aTable)
                    dataAdapter.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Return
                End Try
                '---------------------------------------------------------
                For idx = 0 To aTable.Rows.Count - 1
                    CMP_Seccion_Presidentes_Detalle(aTable.Rows(idx))
                Next
                aTable = Nothing
        End Select
    End Sub

    ''' <summary>
    ''' Builds one Pr element. If a team's positive idPresidente has no Presidentes row, the left
    ''' join gives NULL, which IFNULL turns into ID "0" with an empty name.
    ''' </summary>
    Public Sub CMP_Seccion_Presidentes_Detalle(aRow As DataRow)

        sLinea = "<Pr ID=" & Chr(34) & Trim(aRow("idPresidente")) & Chr(34)
        sLinea = sLinea & " NB=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbPresidente"))) & Chr(34)
        sLinea = sLinea & " CE=" & Chr(34) & Trim(aRow("idEquipo")) & Chr(34) & " "

        sLinea = sLinea & "></Pr>"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)

    End Sub

    '______________________________________ JUGADORES _______________________________________

    Public Sub CMP_Seccion_Jugadores()
        ' Tennis-group sports take their players from the match calendar; every other sport uses
        ' the season roster in JugadoresTemporadas.
        Select Case Datos_Compe.idDeporte
            Case 12, 112, 212,
                 19, 119, 219,
                 72, 172, 272 'Tenis
                CMP_Seccion_Jugadores_Tenis()
            Case Else
                CMP_Seccion_Jugadores_Temporada()
        End Select
    End Sub

    ''' <summary>
    ''' Lists each player on the season roster of Datos_Compe.idCompe. CE comes from the roster's
    ''' idEquipo (0 when missing), while nbEquipo, abrEquipo and idEquipoJugador come from the team
    ''' stored on the player record, so the two can differ. Paises is joined three times under
    ''' different aliases: for the player's country, the team's country and the country of birth.
    ''' </summary>
    Public Sub CMP_Seccion_Jugadores_Temporada()
        '----------------------------------------------------------------------
        Dim idx As Integer
        Dim aTable As DataTable
        '---------------------------------------------------------
        sql = ""
        sql = sql & " SELECT TEM.idJugador"
        sql = sql & ", IFNULL(TEM.idEquipo,0) as idEquipo"

        ' 20130127
        ' No vamos a sacar los equipos que estan en la temporada, dado que 
        ' es nuestra fuente de datos y puede ser erroneo.
        sql = sql & ", IFNULL(EQU.idEquipo,'') as idEquipoJugador"

        sql = sql & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sql = sql & ", IFNULL(EQU.abrEquipo,'') as abrEquipo"
        sql = sql & ", IFNULL(JUG.nbJugador,'') as nbJugador "
        sql = sql & ", IFNULL(JUG.ncJugador,'') as ncJugador"
        sql = sql & ", IFNULL(JUG.abrJugador,'') as abrJugador"
        sql = sql & ", IFNULL(PAI.Pais,'')  as Pais"
        sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sql = sql & ", CASE FechaNac"
        sql = sql & "    WHEN 9999 THEN ''"
        sql = sql & "    ELSE IFNULL(FechaNac,'')"
        sql = sql & "  END as FechaNac"
        ' A missing position is written as 3, and missing height, weight and shirt number as 0,
        ' rather than as empty values.
        sql = sql & ", IFNULL(idDemarcacion,'3')  as idDemarcacion"
        sql = sql & ", IFNULL(idDemarcacionDet,'') as idDemarcacionDet"
        sql = sql & ", IFNULL(Altura,'0') as Altura"
        sql = sql & ", IFNULL(Peso,'0') as Peso"
        sql = sql & ", IFNULL(TEM.Dorsal,'0') as Dorsal"
        sql = sql & ", IFNULL(idConcepto5,'') as idConcepto5"
        sql = sql & ", IFNULL(idConcepto6,'') as idConcepto6"
        sql = sql & ", IFNULL(idJugadorElvitra,'-1') as idJugadorElvitra"
        sql = sql & ", IFNULL(InternacionalNro,'') as InternacionalNro"
        sql = sql & ", IFNULL(PAIEQ.PaisINT,'')  as PaisCOIEquipo"
        sql = sql & ", IFNULL(PAINAC.PaisINT,'')  as PaisNacCOI"
        sql = sql & ", IFNULL(PAINAC.Pais,'')  as PaisNac"

        sql = sql & " FROM JugadoresTemporadas TEM"
        sql = sql & " LEFT OUTER JOIN Jugadores JUG     ON JUG.idJugador = TEM.idJugador"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU     ON EQU.idEquipo  = JUG.idEquipo"
        sql = sql & " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = JUG.Pais"
        sql = sql & " LEFT OUTER JOIN Paises    PAIEQ   ON PAIEQ.Pais = EQU.Pais"
        sql = sql & " LEFT OUTER JOIN Paises    PAINAC   ON PAINAC.Pais = JUG.PaisNac"
        sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
        ' Sorting by team and then player keeps each team's players together in the file.
        sql = sql & " ORDER BY idEquipo, idJugador"

        '---------------------------------------------------------
        aTable = New DataTable
        Try
            Dim dataAdapter As New Odbc.OdbcDataAdapter(sql, odbcMysql)
            dataAdapter.Fill(aTable)
            dataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Return
        End Try
        '---------------------------------------------------------
        For idx = 0 To aTable.Rows.Count - 1
            CMP_Seccion_Jugadores_Detalle(aTable.Rows(idx))
        Next
        aTable = Nothing

    End Sub

    ''' <summary>
    ''' Variant that lists players directly from Jugadores by sport and by idDemarcacion equal to
    ''' the competition Division, excluding team 9999. Unlike the team variant it does not exclude
    ''' team 0. CE here is the player's own team, and rows are sorted by player id only.
    ''' </summary>
    Public Sub CMP_Seccion_Jugadores_Motor()
        Dim idx As Integer
        Dim aTable As DataTable
        '---------------------------------------------------------
        sql = ""
        sql = sql & " SELECT idJugador"
        sql = sql & ", IFNULL(JUG.idEquipo,0) as idEquipo"

        ' 20130127
        ' No vamos a sacar los equipos que estan en la temporada, dado que 
        ' es nuestra fuente de datos y puede ser erroneo.
        sql = sql & ", IFNULL(EQU.idEquipo,'') as idEquipoJugador"

        sql = sql & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sql = sql & ", IFNULL(EQU.abrEquipo,'') as abrEquipo"
        sql = sql & ", IFNULL(nbJugador,'') as nbJugador "
        sql = sql & ", IFNULL(ncJugador,'') as ncJugador"
        sql = sql & ", IFNULL(abrJugador,'') as abrJugador"
        sql = sql & ", IFNULL(PAI.Pais,'')  as Pais"
        sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sql = sql & ", CASE FechaNac"
        sql = sql & "    WHEN 9999 THEN ''"
        sql = sql & "    ELSE IFNULL(FechaNac,'')"
        sql = sql & "  END as FechaNac"
        sql = sql & ", IFNULL(idDemarcacion,'3')  as idDemarcacion"
        sql = sql & ", IFNULL(idDemarcacionDet,'') as idDemarcacionDet"
        sql = sql & ", IFNULL(Altura,'0') as Altura"
        sql = sql & ", IFNULL(Peso,'0') as Peso"
        sql = sql & ", IFNULL(JUG.Dorsal,'0') as Dorsal"
        sql = sql & ", IFNULL(idConcepto5,'') as idConcepto5"
        sql = sql & ", IFNULL(idConcepto6,'') as idConcepto6"
        sql = sql & ", IFNULL(idJugadorElvitra,'-1') as idJugadorElvitra"
        sql = sql & ", IFNULL(InternacionalNro,'') as InternacionalNro"
        sql = sql & ", IFNULL(PAIEQ.PaisINT,'')  as PaisCOIEquipo"
        sql = sql & ", IFNULL(PAINAC.PaisINT,'')  as PaisNacCOI"
        sql = sql & ", IFNULL(PAINAC.Pais,'')  as PaisNac"

        sql = sql & " FROM Jugadores JUG"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU     ON EQU.idEquipo  = JUG.idEquipo"
        sql = sql & " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = JUG.Pais"
        sql = sql & " LEFT OUTER JOIN Paises    PAIEQ   ON PAIEQ.Pais = EQU.Pais"
        sql = sql & " LEFT OUTER JOIN Paises    PAINAC   ON PAINAC.Pais = JUG.PaisNac"

        sql = sql & " WHERE JUG.idDeporte = " & Datos_Compe.idDeporte.ToString
        sql = sql & "   AND idDemarcacion = " & Datos_Compe.Division.ToString
        sql = sql & "   AND JUG.idEquipo <> 9999"
        sql = sql & " ORDER BY idJugador"

        '---------------------------------------------------------
        aTable = New DataTable
        Try
            Dim dataAdapter As New Odbc.OdbcDataAdapter(sql, odbcMysql)
            dataAdapter.Fill(aTable)
            dataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Return
        End Try
        '---------------------------------------------------------
        For idx = 0 To aTable.Rows.Count - 1
            CMP_Seccion_Jugadores_Detalle(aTable.Rows(idx))
        Next
        aTable = Nothing

    End Sub


    ''' <summary>
    ''' Called from CMP_Generar only for CMJ files, to fill JugadoresMun. It takes the distinct
    ''' players with a positive id in ClasificacionPruebas rows with idClf 1 for the competition.
    ''' Unlike the roster query, FechaNac is not mapped from 9999 to empty, so a stored 9999 is
    ''' written as is.
    ''' </summary>
    Public Sub CMP_Seccion_Jugadores_Clasificaciones()
        Dim idx As Integer
        Dim aTable As DataTable
        '---------------------------------------------------------
        sql = ""
        sql = sql & " SELECT DISTINCT CLF.idJugador"
        sql = sql & ", IFNULL(JUG.idEquipo,0) as idEquipo"

        ' 20130127
        ' No vamos a sacar los equipos que estan en la temporada, dado que 
        ' es nuestra fuente de datos y puede ser erroneo.
        sql = sql & ", IFNULL(EQU.idEquipo,'') as idEquipoJugador"

        sql = sql & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sql = sql & ", IFNULL(EQU.abrEquipo,'') as abrEquipo"
        sql = sql & ", IFNULL(JUG.nbJugador,'') as nbJugador "
        sql = sql & ", IFNULL(JUG.ncJugador,'') as ncJugador"
        sql = sql & ", IFNULL(JUG.abrJugador,'') as abrJugador"
        sql = sql & ", IFNULL(PAI.Pais,'')  as Pais"
        sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
        sql = sql & ", IFNULL(FechaNac,'') as FechaNac"
        sql = sql & ", IFNULL(idDemarcacion,'3')  as idDemarcacion"
        sql = sql & ", IFNULL(idDemarcacionDet,'') as idDemarcacionDet"
        sql = sql & ", IFNULL(Altura,'0') as Altura"
        sql = sql & ", IFNULL(Peso,'0') as Peso"
        sql = sql & ", IFNULL(JUG.Dorsal,'0') as Dorsal"
        sql = sql & ", IFNULL(idConcepto5,'') as idConcepto5"
        sql = sql & ", IFNULL(idConcepto6,'') as idConcepto6"
        sql = sql & ", IFNULL(idJugadorElvitra,'-1') as idJugadorElvitra"
        sql = sql & ", IFNULL(InternacionalNro,'') as InternacionalNro"
        sql = sql & ", IFNULL(PAIEQ.PaisINT,'')  as PaisCOIEquipo"
        sql = sql & ", IFNULL(PAINAC.PaisINT,'')  as PaisNacCOI"
        sql = sql & ", IFNULL(PAINAC.Pais,'')  as PaisNac"

        sql = sql & " FROM ClasificacionPruebas CLF"
        sql = sql & " LEFT OUTER JOIN Jugadores JUG     ON JUG.idJugador = CLF.idJugador"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU     ON EQU.idEquipo  = JUG.idEquipo"
        sql = sql & " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = JUG.Pais"
        sql = sql & " LEFT OUTER JOIN Paises    PAIEQ   ON PAIEQ.Pais = EQU.Pais"
        sql = sql & " LEFT OUTER JOIN Paises    PAINAC   ON PAINAC.Pais = JUG.PaisNac"
        sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
        sql = sql & "   AND idClf = 1"
        sql = sql & "   AND CLF.idJugador > 0"
        sql = sql & " ORDER BY idJugador"

        '---------------------------------------------------------
        aTable = New DataTable
        Try
            Dim dataAdapter As New Odbc.OdbcDataAdapter(sql, odbcMysql)
            dataAdapter.Fill(aTable)
            dataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Return
        End Try
        '---------------------------------------------------------
        For idx = 0 To aTable.Rows.Count - 1
            CMP_Seccion_Jugadores_Detalle(aTable.Rows(idx))
        Next
        aTable = Nothing

    End Sub

    ''' <summary>
    ''' Collects tennis players from the four Calendario player columns in aFld, one SELECT per
    ''' column joined by UNION DISTINCT. A player who appears in several matches or slots is
    ''' therefore listed once, and the ORDER BY after the loop sorts the whole union. Team and
    ''' position columns are fixed empty strings. The query omits idEquipoJugador, InternacionalNro
    ''' and PaisCOIEquipo, which the detail routine reads only for non-tennis sports.
    ''' </summary>
    Public Sub CMP_Seccion_Jugadores_Tenis()
        Dim iFld As Short
        Dim idx As Integer
        Dim aFld As Object
        Dim aTable As DataTable
        '---------------------------------------------------------
        aFld = {"idLoc", "idLoc2", "idVis", "idVis2"}
        sql = ""

        For iFld = 0 To UBound(aFld)

            If iFld > 0 Then sql = sql & " UNION DISTINCT"
            sql = sql & " SELECT idJugador"

            sql = sql & ", '' as idEquipo"
            sql = sql & ", '' as nbEquipo"
            sql = sql & ", '' as abrEquipo"

            sql = sql & ", IFNULL(JUG.nbJugador,'') as nbJugador "
            sql = sql & ", IFNULL(JUG.ncJugador,'') as ncJugador"
            sql = sql & ", IFNULL(JUG.abrJugador,'') as abrJugador"
            sql = sql & ", IFNULL(PAI.Pais,'')  as Pais"
            sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
            sql = sql & ", IFNULL(PAINAC.PaisINT,'')  as PaisNacCOI"
            sql = sql & ", IFNULL(PAINAC.Pais,'')  as PaisNac"
            sql = sql & ", CASE FechaNac"
            sql = sql & "    WHEN 9999 THEN ''"
            sql = sql & "    ELSE IFNULL(FechaNac,'')"
            sql = sql & "  END as FechaNac"

            sql = sql & ", '' as idDemarcacion"
            sql = sql & ", '' as idDemarcacionDet"
            sql = sql & ", IFNULL(Altura,'0') as Altura"
            sql = sql & ", IFNULL(Peso,'0') as Peso"
            sql = sql & ", '' as Dorsal"

            sql = sql & ", idConcepto5"
            sql = sql & ", idConcepto6"
            sql = sql & ", IFNULL(idJugadorElvitra,'-1') as idJugadorElvitra"

            sql = sql & " FROM Calendario CAL"
            sql = sql & " LEFT OUTER JOIN Jugadores JUG     ON JUG.idJugador = CAL." & aFld(iFld)
            sql = sql & " LEFT OUTER JOIN Paises    PAI     ON PAI.Pais = JUG.Pais"
            sql = sql & " LEFT OUTER JOIN Paises    PAINAC   ON PAINAC.Pais = JUG.PaisNac"
            sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
            sql = sql & "   AND " & aFld(iFld) & " > 0"

        Next
        sql = sql & " ORDER BY idJugador"
        '---------------------------------------------------------
        aTable = New DataTable
        Try
            Dim dataAdapter As New Odbc.OdbcDataAdapter(sql, odbcMysql)
            dataAdapter.Fill(aTable)
            dataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Return
        End Try
        '---------------------------------------------------------
        For idx = 0 To aTable.Rows.Count - 1
            CMP_Seccion_Jugadores_Detalle(aTable.Rows(idx))
        Next
        aTable = Nothing
    End Sub

    ''' <summary>
    ''' Builds one Jg element. The first block of attributes is written for every sport, so every
    ''' player query must supply those columns; the sport-specific blocks read the remaining ones.
    ''' Tennis gets no team attributes. Sports 11, 10, 111 and 211 get Eq with the team name, and 9
    ''' and 109 get Eq with the short name. Other sports add CL, CodCL, NIN and PAE only when the
    ''' competition's idTipoEquipo is 2.
    ''' </summary>
    Public Sub CMP_Seccion_Jugadores_Detalle(aRow As DataRow)
        Dim idDeporte As Short
        Dim idTipoEquipo As Short
        Dim idDeporte2 As Short
        Dim idDeporte3 As Short
        '---------------------------------------------------------
        sLinea = "<Jg ID=" & Chr(34) & Trim(aRow("idJugador")) & Chr(34)

        ' CE is whatever idEquipo the query supplied: the roster team for season rows, the
        ' player's own team in the Jugadores and classification variants, and empty for tennis.
        sLinea = sLinea & " CE=" & Chr(34) & Trim(aRow("idEquipo")) & Chr(34)
        sLinea = sLinea & " NB=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbJugador"))) & Chr(34)
        sLinea = sLinea & " NC=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("ncJugador"))) & Chr(34)
        sLinea = sLinea & " PA=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("Pais"))) & Chr(34)
        sLinea = sLinea & " PACOI=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("PaisCOI"))) & Chr(34)
        sLinea = sLinea & " FCH=" & Chr(34) & Trim(aRow("FechaNac")) & Chr(34)
        sLinea = sLinea & " DE=" & Chr(34) & Trim(aRow("idDemarcacion")) & Chr(34)
        sLinea = sLinea & " AL=" & Chr(34) & Trim(aRow("Altura")) & Chr(34)
        sLinea = sLinea & " PE=" & Chr(34) & Trim(aRow("Peso")) & Chr(34)
        sLinea = sLinea & " DO=" & Chr(34) & Trim(aRow("Dorsal")) & Chr(34)
        sLinea = sLinea & " DD=" & Chr(34) & Trim(aRow("idDemarcacionDet")) & Chr(34)
        sLinea = sLinea & " SK=" & Chr(34) & Trim(aRow("IdConcepto5")) & Chr(34)
        sLinea = sLinea & " HA=" & Chr(34) & Trim(aRow("IdConcepto6")) & Chr(34)
        idDeporte = Datos_Compe.idDeporte

        Select Case idDeporte
            Case 12, 112, 212,
                 19, 119, 219,
                 72, 172, 272

            Case Else
                Select Case idDeporte
                    Case 11, 10, 111, 211
                        sLinea = sLinea & " Eq=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbEquipo"))) & Chr(34)

                    Case 9, 109
                        sLinea = sLinea & " Eq=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("abrEquipo"))) & Chr(34)

                        ' For sports 9 and 109 the club attributes follow the same idTipoEquipo 2
                        ' rule as the branch below, but without NIN or PAE.
                        idTipoEquipo = Datos_Compe.idTipoEquipo
                        If idTipoEquipo = 2 Then
                            sLinea = sLinea & " CL=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbEquipo"))) & Chr(34)
                            sLinea = sLinea & " CodCL=" & Chr(34) & Trim(aRow("idEquipoJugador")) & Chr(34)
                        End If
                    Case Else
                        idTipoEquipo = Datos_Compe.idTipoEquipo
                        If idTipoEquipo = 2 Then
                            sLinea = sLinea & " CL=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbEquipo"))) & Chr(34)
                            sLinea = sLinea & " CodCL=" & Chr(34) & Trim(aRow("idEquipoJugador")) & Chr(34)

                            ' For sport 1, NIN is the NPJ sum from GetSumEstadisticaJugador. That
                            ' value is -1 when the player has no qualifying palmares rows or any
                            ' row holds -1, and 0 after a query error. Other sports use the stored
                            ' InternacionalNro.
                            idDeporte2 = Datos_Compe.idDeporte
                            If idDeporte2 = 1 Then ' Futbol 11
                                sLinea = sLinea & " NIN=" & Chr(34) & Trim(GetSumEstadisticaJugador(aRow("idJugador"), "NPJ")) & Chr(34)
                            Else
                                sLinea = sLinea & " NIN=" & Chr(34) & Trim(aRow("InternacionalNro")) & Chr(34)
                            End If
                            sLinea = sLinea & " PAE=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("PaisCOIEquipo"))) & Chr(34)
                        End If
                End Select
        End Select

        ' Sports 12 and 112 add two ranking positions: type 1 into RAP and type 2 into RWR. Sport
        ' 212 is in the tennis group but gets neither. Each call runs two queries per player.
        Select Case Datos_Compe.idDeporte
            Case 12, 112
                sLinea = sLinea & " RAP=" & Chr(34) & Get_Ranking_Tenis(aRow("IdJugador"), 1) & Chr(34)
                sLinea = sLinea & " RWR=" & Chr(34) & Get_Ranking_Tenis(aRow("IdJugador"), 2) & Chr(34)
        End Select
        sLinea = sLinea & " WIDJG=" & Chr(34) & Trim(aRow("idJugadorElvitra")) & Chr(34)

        idDeporte3 = Datos_Compe.idDeporte
        ' The short player name COR is written only for sports 11, 10 and 111.
        Select Case idDeporte3
            Case 11, 10, 111
                sLinea = sLinea & " COR=" & Chr(34) & Trim(aRow("abrJugador")) & Chr(34)
        End Select
        sLinea = sLinea & " PANAC=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("PaisNac"))) & Chr(34)
        sLinea = sLinea & " PANACCOI=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("PaisNacCOI"))) & Chr(34)

        sLinea = sLinea & "></Jg>"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)

    End Sub

    ''' <summary>
    ''' Returns the player's ranking position as text. idTipo picks the ranking competition for the
    ''' sport; for any sport other than 12 or 112, idCompe stays 0. The first query finds the latest
    ''' Fecha in that ranking whose text starts with the season, and the second reads the player's
    ''' row on that date. The result is Puesto trimmed, "+200" when the player has no row that date,
    ''' or an empty string when no date exists or a query fails.
    ''' </summary>
    Public Function Get_Ranking_Tenis(idJug As Integer, idTipo As Short) As String
        Dim idCompe As Integer

        Dim ult_fch As String = ""

        Dim aDT As DataTable
        Dim sRanking As String = ""
        '----------------------------------------------------------------

        Select Case idTipo
            Case 1
                Select Case Datos_Compe.idDeporte
                    Case 12 : idCompe = 7400 'ATP
                    Case 112 : idCompe = 7401 'WTA
                End Select
            Case 2
                Select Case Datos_Compe.idDeporte
                    Case 12 : idCompe = 7453 'AtpRaceLondon
                    Case 112 : idCompe = 7454
                End Select
        End Select

        ' MAX(Fecha) returns one row even when nothing matches, holding NULL, so the DBNull check
        ' below is what leaves ult_fch empty in that case.
        sql = "SELECT MAX(Fecha) FROM ClasificacionTenis"
        sql = sql & " WHERE idCompe = " & Trim(idCompe)
        sql = sql & "   AND Fecha LIKE '" & Trim(Datos_Compe.Temporada) & "%'"

        '---------------------------------------------------------
        aDT = New DataTable
        Try
            Dim dataAdapter As New Odbc.OdbcDataAdapter(sql, odbcMysql)
            dataAdapter.Fill(aDT)
            dataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            GoTo Get_Ranking_Tenis_Salir
        End Try
        '---------------------------------------------------------
        If aDT.Rows.Count > 0 Then
            If Not IsDBNull(aDT.Rows(0)(0)) Then
                ult_fch = aDT.Rows(0)(0)
            End If
        End If
        aDT = Nothing

        '-------------------------------------------------------------
        If ult_fch = "" Then GoTo Get_Ranking_Tenis_Salir
        '------------------------------------------------------------------
        sql = "SELECT * FROM ClasificacionTenis"
        sql = sql & " WHERE idCompe = " & Trim(idCompe)
        sql = sql & "   AND idJugador = " & Trim(idJug)
        ' The date is bound through ODBC's positional ? placeholder. The parameter name "@Fecha"
        ' plays no part in matching; only its position does.
        sql = sql & "   AND Fecha = ?"

        '---------------------------------------------------------
        aDT = New DataTable
        Try
            Dim dataAdapter As New Odbc.OdbcDataAdapter(sql, odbcMysql)
            dataAdapter.SelectCommand.Parameters.AddWithValue("@Fecha", ult_fch)
            dataAdapter.Fill(aDT)
            dataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            GoTo Get_Ranking_Tenis_Salir
        End Try
        '---------------------------------------------------------
        If aDT.Rows.Count > 0 Then
            ' Only the first returned row is read, so if several rows exist for the same player
            ' and date, the first one wins.
            sRanking = Trim(aDT.Rows(0)("Puesto"))
        Else
            sRanking = "+200"
        End If
        aDT = Nothing

Get_Ranking_Tenis_Salir:

        Return sRanking
    End Function


    '______________________________________ EQUIPACIONES _______________________________________

    Public Sub CMP_Seccion_Equipaciones()

        ' Kits are written only for sports outside the tennis group and outside 11, 10, 111, 211,
        ' 9 and 109. The tennis Case is empty, so those sports leave the Select without a query
        ' and Equipaciones stays empty.
        Select Case Datos_Compe.idDeporte
            Case 12, 112, 212,
                 19, 119, 219,
                 72, 172, 272 'Tenis

            Case Else

                Select Case Datos_Compe.idDeporte
                    Case 11, 10, 111, 211, 9, 109
                        Exit Sub
                End Select

                Dim aTable As DataTable
                Dim idx As Integer

                ' 20130128
                ' Equipacion a traves del equipo, pero directamente de la tabla de 
                ' equipaciones

                sql = "SELECT TEM.idEquipo"
                ' Each row is one garment of one kit of a team, sorted by team, kit and garment so
                ' a team's kit lines stay together. The idCompe filter on the season table removes
                ' rows where that table has no match. Only kits of teams registered in competition
                ' iCom reach the file.
                sql = sql & ", IFNULL(EQP.idEquipacion,'') as idEquipacion"
                sql = sql & ", IFNULL(idPrenda,'')  as idPrenda"
                sql = sql & ", IFNULL(codColorHtml,'')  as codColorHtml"
                sql = sql & " FROM EquiposTemporadas TEM"
                sql = sql & " RIGHT OUTER JOIN Equipos      EQU     ON EQU.idEquipo = TEM.idEquipo"
                sql = sql & " RIGHT OUTER JOIN Equipaciones EQP     ON EQP.idEquipo = EQU.idEquipo"

                sql = sql & " WHERE idCompe = " & Datos_Param.iCom.ToString
                sql = sql & " ORDER BY idEquipo, EQP.idEquipacion, idPrenda"


                '---------------------------------------------------------
                aTable = New DataTable
                Try
                    Dim dataAdapter As New Odbc.OdbcDataAdapter(sql, odbcMysql)
                    dataAdapter.Fill(aTable)
                    dataAdapter.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Return
                End Try
                '---------------------------------------------------------
                For idx = 0 To aTable.Rows.Count - 1
                    CMP_Seccion_Equipaciones_Detalle(aTable.Rows(idx))
                Next
                aTable = Nothing
        End Select
    End Sub

    ''' <summary>
    ''' Writes one Eqp element per garment row. The HTML colour code is upper-cased, so "#a0b1c2"
    ''' becomes "#A0B1C2".
    ''' </summary>
    Public Sub CMP_Seccion_Equipaciones_Detalle(aRow As DataRow)
        sLinea = ""
        sLinea = sLinea & "<Eqp CE=" & Chr(34) & Trim(aRow("idEquipo")) & Chr(34)
        sLinea = sLinea & " IDEqp=" & Chr(34) & Trim(aRow("idEquipacion")) & Chr(34)
        sLinea = sLinea & " CodPrd=" & Chr(34) & Trim(aRow("idPrenda")) & Chr(34)
        sLinea = sLinea & " CodColor=" & Chr(34) & UCase(Trim(aRow("codColorHtml"))) & Chr(34)

        sLinea = sLinea & "></Eqp>"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)
    End Sub

    '______________________________________ ESTADIOS _______________________________________
    Public Sub CMP_Seccion_Estadios()

        ' Stadiums are skipped entirely when idTipoEstadio is 4. Otherwise the query starts with
        ' stadiums used in the competition's calendar. Unless idTipoEstadio is 3, it adds the
        ' stadiums of the season's teams. Unless the sport is in the tennis group or is 11, 10,
        ' 111, 211, 9 or 109, it also adds the stadiums in EstadiosTemporadas. The parts are
        ' joined by UNION DISTINCT and sorted once by idEstadio.
        Select Case Datos_Compe.idTipoEstadio
            Case 4
                Exit Sub
            Case Else
                Dim idLoc, idCont As Short

                Dim aTable As DataTable
                Dim idx As Integer
                '----------------------------------------------------------
                sql = ""

                sql = sql & " SELECT DISTINCT CAL.idEstadio as idEstadio"
                sql = sql & ", IFNULL(EST.nbEstadio,'') as nbEstadio"
                sql = sql & ", IFNULL(EST.Pais,'')     as Pais"
                sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                sql = sql & ", IFNULL(Localidad,'')    as Localidad"
                sql = sql & ", IFNULL(Provincia,'')    as Provincia"
                sql = sql & ", IFNULL(Capacidad,'')    as Capacidad"
                sql = sql & ", IFNULL(Largo,'')        as Largo"
                sql = sql & ", IFNULL(Ancho,'')        as Ancho"
                sql = sql & ", IFNULL(idZonaHoraria,'') as idZonaHoraria"
                sql = sql & ", IFNULL(Direccion,'')    as Direccion"
                sql = sql & ", IFNULL(Coordenadas,'')  as Coordenadas"
                sql = sql & ", IFNULL(Fundacion,'')  as Fundacion"
                sql = sql & ", IFNULL(FechaUltModif,'')  as FechaUltModif"

                sql = sql & " FROM Calendario CAL"
                sql = sql & " LEFT OUTER JOIN Estadios EST     ON EST.idEstadio = CAL.idEstadio"
                sql = sql & " LEFT OUTER JOIN Paises   PAI     ON PAI.Pais = EST.Pais"
                sql = sql & " WHERE idCompe = " & Datos_Param.iCom.ToString
                sql = sql & "   AND CAL.idEstadio > 0"

                idLoc = Datos_Compe.idTipoEstadio
                ' The jump skips only the team-stadium part of the union; the sport-based part at
                ' the label is still evaluated.
                If idLoc = 3 Then GoTo Buscar_Estadios_Sin_Ver_Equipos
                sql = sql & " UNION DISTINCT"

                sql = sql & " SELECT EST.idEstadio as idEstadio"
                sql = sql & ", IFNULL(EST.nbEstadio,'') as nbEstadio"
                sql = sql & ", IFNULL(EST.Pais,'')     as Pais"
                sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                sql = sql & ", IFNULL(EST.Localidad,'')    as Localidad"
                sql = sql & ", IFNULL(EST.Provincia,'')    as Provincia"
                sql = sql & ", IFNULL(Capacidad,'')    as Capacidad"
                sql = sql & ", IFNULL(Largo,'')        as Largo"
                sql = sql & ", IFNULL(Ancho,'')        as Ancho"
                sql = sql & ", IFNULL(idZonaHoraria,'') as idZonaHoraria"
                sql = sql & ", IFNULL(Direccion,'')    as Direccion"
                sql = sql & ", IFNULL(Coordenadas,'')  as Coordenadas"
                sql = sql & ", IFNULL(EST.Fundacion,'')  as Fundacion"
                sql = sql & ", IFNULL(FechaUltModif,'')  as FechaUltModif"

                sql = sql & " FROM EquiposTemporadas TEM"
                sql = sql & " LEFT OUTER JOIN Equipos  EQU     ON EQU.idEquipo = TEM.idEquipo"
                sql = sql & " LEFT OUTER JOIN Estadios EST     ON EST.idEstadio = EQU.idEstadio"
                sql = sql & " LEFT OUTER JOIN Paises   PAI     ON PAI.Pais = EST.Pais"
                sql = sql & " WHERE idCompe = " & Datos_Param.iCom.ToString
                sql = sql & "   AND EQU.idEstadio > 0"

Buscar_Estadios_Sin_Ver_Equipos:

                idLoc = Datos_Compe.idDeporte
                ' Only Case 9, 109 jumps explicitly. The empty Cases above it also leave the
                ' Select without adding SQL, so every listed sport reaches Ordenar_Estadios
                ' without a third part. Only Case Else appends the EstadiosTemporadas query.
                Select Case idLoc
                    Case 12, 112, 212,
                         19, 119, 219,
                         72, 172, 272 'Tenis
                    Case 11, 10
                    Case 111, 211
                    Case 9, 109
                        GoTo Ordenar_Estadios
                    Case Else
                        sql = sql & " UNION DISTINCT"

                        sql = sql & " SELECT TEM.idEstadio as idEstadio"
                        sql = sql & ", IFNULL(nbEstadio,'') as nbEstadio"
                        sql = sql & ", IFNULL(EST.Pais,'')     as Pais"
                        sql = sql & ", IFNULL(PAI.PaisINT,'')  as PaisCOI"
                        sql = sql & ", IFNULL(Localidad,'')    as Localidad"
                        sql = sql & ", IFNULL(Provincia,'')    as Provincia"
                        sql = sql & ", IFNULL(Capacidad,'')    as Capacidad"
                        sql = sql & ", IFNULL(Largo,'')        as Largo"
                        sql = sql & ", IFNULL(Ancho,'')        as Ancho"
                        sql = sql & ", IFNULL(idZonaHoraria,'') as idZonaHoraria"
                        sql = sql & ", IFNULL(Direccion,'')    as Direccion"
                        sql = sql & ", IFNULL(Coordenadas,'')  as Coordenadas"
                        sql = sql & ", IFNULL(EST.Fundacion,'')  as Fundacion"
                        sql = sql & ", IFNULL(FechaUltModif,'')  as FechaUltModif"

                        sql = sql & " FROM EstadiosTemporadas TEM"
                        sql = sql & " LEFT OUTER JOIN Estadios EST     ON EST.idEstadio = TEM.idEstadio"
                        sql = sql & " LEFT OUTER JOIN Paises   PAI     ON PAI.Pais = EST.Pais"
                        sql = sql & " WHERE idCompe = " & Datos_Param.iCom.ToString
                        sql = sql & "   AND TEM.idEstadio > 0"

                End Select
Ordenar_Estadios:
                sql = sql & " ORDER BY idEstadio"

                '---------------------------------------------------------
                aTable = New DataTable
                Try
                    Dim dataAdapter As New Odbc.OdbcDataAdapter(sql, odbcMysql)
                    dataAdapter.Fill(aTable)
                    dataAdapter.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Return
                End Try
                '---------------------------------------------------------
                idCont = 0
                For idx = 0 To aTable.Rows.Count - 1
                    idCont = idCont + 1
                    CMP_Seccion_Estadios_Detalle(aTable.Rows(idx))
                Next
                aTable = Nothing
        End Select

    End Sub

    ''' <summary>
    ''' Writes one Es element per stadium. Coordenadas is read as "(lat,lon)": the parentheses are
    ''' stripped and the text is split on the comma, so "(1.5,-2.25)" gives latitude "1.5" and
    ''' longitude "-2.25". An empty value splits into one empty element, and a value without a comma
    ''' leaves the longitude empty. Any parts after the second comma are ignored.
    ''' </summary>
    Public Sub CMP_Seccion_Estadios_Detalle(aRow As DataRow)
        Dim idSport As Short
        Dim sAux As String
        Dim sLat As String = ""
        Dim sLon As String = ""

        Dim Cadenas() As String

        '------------------------------------------------------------
        sAux = Replace(aRow("Coordenadas"), "(", "")
        sAux = Replace(sAux, ")", "")
        Cadenas = Split(sAux, ",")
        sLat = Cadenas(0)
        If Cadenas.Length > 1 Then sLon = Cadenas(1)

        sLinea = "<Es ID=" & Chr(34) & Trim(aRow("idEstadio")) & Chr(34)
        sLinea = sLinea & " NB=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbEstadio"))) & Chr(34)
        sLinea = sLinea & " PA=" & Chr(34) & Trim(aRow("Pais")) & Chr(34)
        sLinea = sLinea & " PACOI=" & Chr(34) & Trim(aRow("PaisCOI")) & Chr(34)
        sLinea = sLinea & " LO=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("Localidad"))) & Chr(34) & " "
        sLinea = sLinea & " PR=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("Provincia"))) & Chr(34) & " "
        sLinea = sLinea & " LG=" & Chr(34) & Trim(aRow("Largo")) & Chr(34) & " "
        sLinea = sLinea & " AN=" & Chr(34) & Trim(aRow("Ancho")) & Chr(34) & " "
        sLinea = sLinea & " CP=" & Chr(34) & Trim(aRow("Capacidad")) & Chr(34) & " "
        sLinea = sLinea & " IDTZ=" & Chr(34) & Trim(aRow("idZonaHoraria")) & Chr(34) & " "
        sLinea = sLinea & " CGLA=" & Chr(34) & Trim(sLat) & Chr(34) & " "
        sLinea = sLinea & " CGLO=" & Chr(34) & Trim(sLon) & Chr(34) & " "
        sLinea = sLinea & " ADD=" & Chr(34) & Trim(aRow("Direccion")) & Chr(34) & " "
        ' Construction year (ACONST) and last-change date (AMODIF) are added only for sports 10
        ' and 11. Sports 20 and 120 match the empty outer Case and get neither.
        idSport = Datos_Compe.idDeporte

        Select Case idSport
            Case 20, 120, 20
            Case Else
                Select Case idSport
                    Case 10, 11
                        sLinea = sLinea & " ACONST=" & Chr(34) & Trim(aRow("Fundacion")) & Chr(34) & " "
                        sLinea = sLinea & " AMODIF=" & Chr(34) & Trim(aRow("FechaUltModif")) & Chr(34) & " "
                End Select
        End Select

        sLinea = sLinea & "></Es>"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)
    End Sub

    ''' <summary>
    ''' Sums column sEst over the player's palmares rows (idTipoProtagonista 6, NPJ &gt; 0) in
    ''' competitions whose idTipoEquipo is 2, joined on idCompeUnico. It returns 0 if the query
    ''' fails, -1 if no row matches, and -1 as soon as any row holds -1; otherwise it returns the
    ''' total. Rows of 3, 5 and 2 give 10, while rows of 3 and -1 give -1. sEst is inserted as a
    ''' column name, so it must name a real column of Palmares_Jugadores.
    ''' </summary>
    Public Function GetSumEstadisticaJugador(idJugador As Integer, sEst As String) As Integer
        GetSumEstadisticaJugador = 0
        '----------------------
        Dim idx As Integer
        Dim sSql As String
        '-------------------------------------------
        Dim aTable As System.Data.DataTable
        '-------------------------------------------
        sSql = "SELECT Palmares_Jugadores." & sEst
        sSql = sSql & ", Palmares_Jugadores.idEquipo "
        sSql = sSql & ", Palmares_Jugadores.idCompeUnico "
        sSql = sSql & ", Palmares_Jugadores.Year "
        sSql = sSql & " FROM Palmares_Jugadores, CompeticionesUID"
        sSql = sSql & " WHERE idTipoProtagonista = 6"
        sSql = sSql & "   AND idProtagonista = " & Trim(idJugador)
        sSql = sSql & "   AND NPJ > 0"
        sSql = sSql & "   AND Palmares_Jugadores.idCompeUnico = CompeticionesUID.idCompeUnico "
        sSql = sSql & "   AND idTipoEquipo = " & Trim(2)
        '-------------------------------------------------------
        aTable = New System.Data.DataTable
        Try
            Dim dataAdapter As New Odbc.OdbcDataAdapter(sSql, odbcMysql)
            dataAdapter.Fill(aTable)
            dataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            GoTo GetSumEstadisticaJugador_Salir
        End Try
        '-------------------------------------------------------
        If aTable.Rows.Count = 0 Then
            GetSumEstadisticaJugador = -1
        Else

            For idx = 0 To aTable.Rows.Count - 1
                ' The -1 test runs before the addition, so a -1 in any row ends the sum with -1
                ' instead of subtracting one.
                If aTable.Rows(idx)(sEst) = -1 Then
                    GetSumEstadisticaJugador = -1
                    GoTo GetSumEstadisticaJugador_Salir
                Else
                    GetSumEstadisticaJugador = GetSumEstadisticaJugador + aTable.Rows(idx)(sEst)
                End If
            Next
            aTable = Nothing
        End If

GetSumEstadisticaJugador_Salir:
        Return GetSumEstadisticaJugador
    End Function

    ''' <summary>
    ''' Returns True when at least one round-1 match of the competition in Calendario has idEstado
    ''' 7. Returns False when none does or the query fails.
    ''' </summary>
    Public Function CMP_Comprobar_si_Primera_Jornada_Fin() As Boolean
        CMP_Comprobar_si_Primera_Jornada_Fin = False
        '-------------------------------------------
        Dim aTable As DataTable
        '-----------------------------------------------------
        sql = "SELECT * FROM Calendario"
        sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
        sql = sql & "   AND Jornada = 1"
        sql = sql & "   AND idEstado = 7"

        '-------------------------------------------------------
        aTable = New DataTable
        Try
            Dim dataAdapter As New Odbc.OdbcDataAdapter(sql, odbcMysql)
            dataAdapter.Fill(aTable)
            dataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            GoTo CMP_Comprobar_si_Primera_Jornada_Fin_Salir
        End Try
        '------------------------------------------------------

        If aTable.Rows.Count > 0 Then CMP_Comprobar_si_Primera_Jornada_Fin = True
        aTable = Nothing


CMP_Comprobar_si_Primera_Jornada_Fin_Salir:

    End Function

    ''' <summary>
    ''' Finds the round for the CMJ general-data header and stores it, with its stadium, in the
    ''' shared CMJ_Jornada, CMJ_idEstadio and CMJ_nbEstadio. The first pass takes the lowest round
    ''' among matches with idEstado below 7. Only if that finds nothing, or a round of 0, does the
    ''' second pass take the highest round with idEstado 7. The values are reset first, so a query
    ''' error or an empty calendar leaves 0, 0 and an empty name.
    ''' </summary>
    Public Sub Get_Proxima_Jornada()
        Dim idx As Short
        '-------------------------------------------
        Dim aTable As DataTable
        '-----------------------------------------------------
        Dim dataAdapter As Odbc.OdbcDataAdapter

        ' The two arrays are read in step: pass 0 uses "<7" with ascending order, and pass 1 uses
        ' "=7" with DESC, so the first row of each result is the round wanted.
        Dim aMinores As Object = {"<7", "=7"}
        Dim aOrder As Object = {"", "DESC"}
        '-----------------------------------------------------
        CMJ_Jornada = 0
        CMJ_idEstadio = 0
        CMJ_nbEstadio = ""
        '-----------------------------------------------------
        For idx = 0 To UBound(aMinores)

            sql = "SELECT Jornada "
            sql = sql & ", IFNULL(CAL.idEstadio,'0') as idEstadio"
            sql = sql & ", IFNULL(nbEstadio,'') as nbEstadio"
            sql = sql & " FROM Calendario CAL"
            sql = sql & " LEFT OUTER JOIN Estadios EST    ON EST.idEstadio = CAL.idEstadio"
            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            sql = sql & "   AND idEstado " & aMinores(idx)

            sql = sql & " ORDER BY Jornada " & aOrder(idx)
            '-------------------------------------------------------
            aTable = New DataTable
            Try
                dataAdapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
                dataAdapter.Fill(aTable)
                dataAdapter.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                GoTo Get_Proxima_Jornada_Salir
            End Try
            '------------------------------------------------------

            If aTable.Rows.Count > 0 Then
                ' Only the first row of the ordered result is used. Its stadium comes from the
                ' calendar row, with name lookup through Estadios.
                CMJ_Jornada = aTable.Rows(0)("Jornada")
                CMJ_idEstadio = aTable.Rows(0)("idEstadio")
                CMJ_nbEstadio = aTable.Rows(0)("nbEstadio")
            End If
            aTable = Nothing
            ' Stopping on a non-zero round makes the second pass a fallback only. For example,
            ' with rounds 4 and 5 below state 7 and rounds 1 to 3 at state 7, the result is round
            ' 4. With every round at state 7, it is the highest one.
            If CMJ_Jornada <> 0 Then Exit For
        Next

Get_Proxima_Jornada_Salir:

    End Sub


End Module
