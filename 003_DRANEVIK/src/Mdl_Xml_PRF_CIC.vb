' Builds one XML preview file for a competition under the store directory, checks its nodes, then
' either hands it to remote sending or copies it to the online directory. PRF_CIC_Generar opens
' the writer and calls the section writers in a fixed order: general data (DG), past results of
' the competition (PalmaresCompe), then one JUG element per rider, each with its own Palmares
' block. Every section method writes through the same shared writer and line buffer, so it must
' run only while PRF_CIC_Generar has that writer open. Each rider's honours come from one database
' query and are then classified in memory with DataTable.Select against the ids held in
' strIdsCompeUnico. Most query failures are logged and only cut a section short; they do not abort
' the file.
Imports System.Text
Imports System.IO

Module Mdl_Xml_PRF_CIC

    ''' <summary>
    ''' Rider rows loaded by PRF_CIC_Seccion_Jugadores. A new table replaces it on each call, and
    ''' the rider loop reads it row by row.
    ''' </summary>
    Private dtJugadores As DataTable

    ''' <summary>
    ''' Competition-unique ids used to sort honours rows into categories. Each field is turned into
    ''' text with Trim when it is put into a DataTable.Select filter or compared with a row's
    ''' idCompeUnico.
    ''' </summary>
    Public Structure STR_IDS_COMPE_UNICO
        Public idTour As String
        Public idGiro As Integer
        Public idVuelta As Integer
        Public idMundial As Integer
        Public idJO As Integer
    End Structure

    ''' <summary>
    ''' Module-level copy of the ids. It is filled at the start of PRF_CIC_Generar and again on
    ''' every call to PRF_CIC_Seccion_Jugadores_Palmares, so the two palmares writers see the same
    ''' values even if they are reached without PRF_CIC_Generar.
    ''' </summary>
    Private strIdsCompeUnico As STR_IDS_COMPE_UNICO

    ''' <summary>
    ''' Returns 0 on success and 2 to 3 other results on failure, with sMensaje (ByRef) holding the
    ''' text. A non-empty node-check message gives -9999. A nonzero result from remote saving is
    ''' returned as is. A failed copy gives -2003. Any other exception inside the main Try gives
    ''' -3000 with the exception text. On success sMensaje holds either the copy confirmation or
    ''' whatever remote saving left in it.
    ''' </summary>
    Public Function PRF_CIC_Generar(ByRef sMensaje As String) As Short

        Dim iResultado As Short
        Dim iRetorno As Short
        Dim sDirEnvio As String

        'ASIGNAR LOS ID CONOCIDOS
        strIdsCompeUnico.idTour = 7100
        strIdsCompeUnico.idGiro = 7101
        strIdsCompeUnico.idVuelta = 7102
        strIdsCompeUnico.idMundial = 7107
        strIdsCompeUnico.idJO = 90005

        iResultado = 0
        iRetorno = 0

        ' File name is the XML type, an underscore and iCom padded to five digits, and then ".Xml"
        ' is appended. For example, type "ABC" and iCom 42 give "ABC_00042.Xml".
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)

        sFichero_XML = sFichero_XML & ".Xml"

        ' Store subdirectory per iCom, ending in a backslash, so the file name can be appended
        ' directly. With iCom 42 it is Directorio_Almacen followed by "00042\". Unidad_Almacen is
        ' put in front of it each time the full path is built.
        sDirEnvio = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

        'GENERAR FICHERO XML
        'PASOS
        '1.- GENERAR FICHERO XML
        streamWriter = New StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & sDirEnvio & sFichero_XML), False, System.Text.Encoding.UTF8)

        ' The writer is created before this Try, so an error while opening the file goes to the
        ' caller and not to the -3000 handler. Everything from the first write to the end of
        ' delivery is covered by this Try.
        Try

            ' The declaration says UTF-8, which matches the encoding the writer was opened with.
            ' That writer was opened with append set to False, so an earlier file with the same
            ' name is overwritten.
            streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")

            streamWriter.WriteLine("<Previas>")

            ' Writes the DG element and also fills strDatosEnvio, which remote sending may read
            ' later in this method.
            PRF_CIC_Seccion_Datos_Generales()

            streamWriter.WriteLine(Chr(9) & "<PalmaresCompe>")
            ' For competition type 8, PalmaresCompe is written empty. Every other type gets up to
            ' twenty past seasons from DatosHisCompe. Type 8 is also handled specially in
            ' PRF_CIC_Seccion_Jugadores and GetidCompeRanking, so these three places have to agree
            ' on it.
            If Datos_Compe.idTipoCompe <> 8 Then
                DatosHisCompe(Datos_Compe.idCompeUnico)
            End If

            streamWriter.WriteLine(Chr(9) & "</PalmaresCompe>")

            streamWriter.WriteLine(Chr(9) & "<Jugadores>")
            ' Each rider's JUG element, including its Palmares, is written inside this Jugadores
            ' element.
            Call PRF_CIC_Seccion_Jugadores()
            streamWriter.WriteLine(Chr(9) & "</Jugadores>")

            streamWriter.WriteLine("</Previas>")

            ' The file has to be flushed and closed before the node check, because that check
            ' reads the finished file back from disk by path.
            streamWriter.Flush()
            streamWriter.Close()
            streamWriter = Nothing

            ' Comprobar_Nodos_Xml gets the full stored path and a comma-separated list of tag
            ' prefixes. Any non-empty text it returns is treated as failure: the function returns
            ' -9999 and that text, and no delivery step runs.
            sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirEnvio & sFichero_XML, "<CRR>,<DG,<RES>,<RE,<GOL,<TAR,<RCTOS>,<RC")

            If sMensaje <> "" Then

                PRF_CIC_Generar = -9999

                Exit Function

            End If

            ' The test is case-insensitive and matches anywhere in the online directory string, so
            ' "\remoto\" counts. A match sends the file through SalvarFicheroAEnviar; any other
            ' value copies the file into the online directory.
            If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then

                iResultado = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sDirEnvio & sFichero_XML, sMensaje)

                ' On a nonzero result, the message wraps the text returned by
                ' SalvarFicheroAEnviar, and the function returns that same code. On zero, sMensaje
                ' keeps whatever SalvarFicheroAEnviar put in it.
                If iResultado <> 0 Then sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & sDirEnvio & sFichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje : PRF_CIC_Generar = iResultado : Exit Function

                ' bErrorGenerando is cleared only on the two success paths. Every failure exit
                ' leaves it as it was.
                bErrorGenerando = False

            Else

                'COPIAR EL FICHERO AL DIRECTORIO ONLINE
                Try
                    ' Both paths go through RutaLocal. The target keeps the same file name, placed
                    ' under Unidad_OnLine and Directorio_OnLine.
                    FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirEnvio & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML))
                    bErrorGenerando = False
                    sMensaje = "FICHEROS GENERADOS EN" & vbCr & vbCr & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine
                Catch ex As Exception
                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirEnvio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                    ' The inner Catch returns its own code, so a copy failure is not reported as
                    ' the generic -3000.
                    PRF_CIC_Generar = -2003
                    Exit Function
                End Try

            End If

        Catch ex As Exception

            ' After a successful close the writer is already Nothing, so this check keeps a
            ' failure in the delivery steps from closing it a second time.
            If streamWriter IsNot Nothing Then streamWriter.Close() : streamWriter = Nothing
            PRF_CIC_Generar = -3000
            sMensaje = ex.ToString

        End Try

    End Function

    ''' <summary>
    ''' Writes the single DG line and then refills strDatosEnvio from scratch. ResetStrArchivoEnviar
    ''' runs first, so fields not set here keep their reset values. FN and FG both carry the file
    ''' name, both in the XML and in strDatosEnvio.
    ''' </summary>
    Private Sub PRF_CIC_Seccion_Datos_Generales()

        ' ID is padded to four digits and JOR to two. For example, idCompe 37 and idJor 5 give
        ' ID="0037" and JOR="05". The other numeric values are only trimmed, so they keep their
        ' natural width.
        sLinea = "<DG ID=""" & String.Format("{0:0000}", Datos_Compe.idCompe) & """"
        sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"
        sLinea = sLinea & " JOR=""" & String.Format("{0:00}", Datos_JOR.idJor) & """"
        sLinea = sLinea & " TCOM=""" & Trim(Datos_Compe.idTipoCompe) & """"
        sLinea = sLinea & " DEP=""" & Trim(Datos_Compe.idDeporte) & """"
        sLinea = sLinea & " FN=""" & Trim(sFichero_XML) & """"
        sLinea = sLinea & " FG=""" & Trim(sFichero_XML) & """"
        ' TS is 14 digits in year, month, day, hour, minute, second order. For example, 09:07:05
        ' ends the value with "090705". All parts come from one clock read.
        Dim dtAhora As Date = My.Computer.Clock.LocalTime
        sLinea = sLinea & " TS=""" & String.Format("{0:0000}", dtAhora.Year) & String.Format("{0:00}", dtAhora.Month) & String.Format("{0:00}", dtAhora.Day) & _
                                        String.Format("{0:00}", dtAhora.Hour) & String.Format("{0:00}", dtAhora.Minute) & String.Format("{0:00}", dtAhora.Second) & """"
        sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
        sLinea = sLinea & " TEMP=""" & Trim(Datos_Compe.Temporada) & """"
        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(Chr(9) & sLinea)

        ResetStrArchivoEnviar()

        strDatosEnvio.SiglasServicio = Datos_DLL.TipoXml
        strDatosEnvio.nbServicio = sFichero_XML
        strDatosEnvio.SiglasServicioEnHeader = Datos_DLL.TipoXml
        strDatosEnvio.idCompe = Datos_Compe.idCompe
        strDatosEnvio.idCompeUnico = Datos_Compe.idCompeUnico
        strDatosEnvio.idTemp = Datos_Compe.Temporada
        strDatosEnvio.idDep = Datos_Compe.idDeporte
        ' The local, visitor and table ids are fixed at 0, and the two Valde fields are left
        ' empty, for this kind of file.
        strDatosEnvio.idLoc = 0
        strDatosEnvio.idVis = 0
        strDatosEnvio.idTabla = 0
        strDatosEnvio.FG = sFichero_XML
        strDatosEnvio.FN = sFichero_XML
        strDatosEnvio.ValdeGameId = ""
        strDatosEnvio.ValdeMatchDay = ""

    End Sub

#Region "Datos Globales"

    ''' <summary>
    ''' Returns the lowest idCompe of the sport's type-8 competitions. If there are none, or the
    ''' query fails, it returns 0. The failure is logged and the function leaves with the 0 set at
    ''' its start. The result type is Object, so callers convert the value themselves.
    ''' </summary>
    Function GetidCompeRanking(idDeporte) As Object

        Dim dt1 As DataTable
        Dim daMysql As Odbc.OdbcDataAdapter
        Dim strSelect As String

        GetidCompeRanking = 0

        ' The sport id is put directly into the SQL text. ORDER BY makes Rows(0) the smallest
        ' matching idCompe.
        strSelect = "SELECT idCompe FROM Competiciones " & _
                    "WHERE idDeporte = " & Trim(idDeporte) & _
                    " AND idTipoCompe = 8" & " ORDER By idCompe"

        dt1 = New DataTable

        Try
            daMysql = New Odbc.OdbcDataAdapter(strSelect, odbcMysql)
            daMysql.Fill(dt1)
            daMysql.Dispose()

        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try

        daMysql = Nothing

        Try
            ' Errors while reading the row are swallowed here, and the result stays 0.
            If dt1.Rows.Count > 0 Then
                GetidCompeRanking = dt1.Rows(0).Item("idCompe")
            End If

            dt1 = Nothing

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Loads the riders for the current competition and writes, for each one, the opening JUG line,
    ''' its Palmares block and the closing tag. The SQL differs by competition type. Both versions
    ''' return the same column names, because PRF_CIC_Seccion_Jugadores_JUG reads them by name.
    ''' </summary>
    Public Sub PRF_CIC_Seccion_Jugadores()

        Dim i As Integer
        Dim strSelect As String
        Dim dt1 As DataTable
        Dim idCompe As Integer
        Dim daMysql As Odbc.OdbcDataAdapter

        Select Case Datos_Compe.idTipoCompe

            ' For type 8 the competition has ClasificacionTenis rows of its own. Riders are only
            ' those in its latest Jornada, and Puesto and Puntos are taken straight from that
            ' ranking.
            Case 8

                strSelect = "SELECT CLT.idJugador, JUG.idEquipo, JUG.nbJugador, JUG.FechaNac, JUG.Altura, JUG.Peso, EQU.nbEquipo, CLT.Puesto, CLT.Puntos"
                strSelect = strSelect & ", JUG.Pais, PAI.PaisINT as PaisCOI, PAI.AlfaIso3 as PaisISO, PAI.idPaisISO as idPaisISO"
                strSelect = strSelect & " FROM ClasificacionTenis CLT, Jugadores JUG, Equipos EQU, Paises PAI"
                strSelect = strSelect & " WHERE CLT.idCompe = " & Trim(Datos_Compe.idCompe)
                strSelect = strSelect & " AND CLT.Jornada = (SELECT MAX(Jornada) FROM ClasificacionTenis WHERE idCompe = " & Trim(Datos_Compe.idCompe) & ")"
                strSelect = strSelect & " AND CLT.idJUgador = JUG.idJugador"
                strSelect = strSelect & " AND JUG.idEquipo = EQU.idEquipo"
                strSelect = strSelect & " AND JUG.Pais = PAI.Pais"

            Case Else

                ' For other types, riders come from JugadoresTemporadas for this competition, and
                ' their ranking comes from the sport's type-8 competition. If GetidCompeRanking
                ' returns 0, the join finds no ranking rows, and IFNULL turns Puesto and Puntos
                ' into -1 for every rider.
                idCompe = GetidCompeRanking(Datos_Compe.idDeporte)

                strSelect = "SELECT JUT.idJugador, JUT.idEquipo, JUG.nbJugador, JUG.FechaNac, JUG.Altura, JUG.Peso, EQU.nbEquipo, IFNULL(CLT.Puesto,-1) as Puesto , IFNULL(CLT.Puntos,-1) as Puntos"
                strSelect = strSelect & ", JUG.Pais, PAI.PaisINT as PaisCOI, PAI.AlfaIso3 as PaisISO, PAI.idPaisISO as idPaisISO"
                strSelect = strSelect & " FROM Jugadores JUG, Equipos EQU, Paises PAI, JugadoresTemporadas JUT "
                ' All ranking conditions sit in the ON clause, so riders without a ranking row are
                ' kept with NULL values. JUT is listed last in FROM. In MySQL, comma joins bind
                ' more loosely than LEFT JOIN, so only the table directly to its left is visible
                ' to ON, and the ON clause refers only to JUT and CLT.
                strSelect = strSelect & " LEFT OUTER JOIN ClasificacionTenis CLT ON CLT.Jornada = (SELECT MAX(Jornada) FROM ClasificacionTenis WHERE idCompe = " & Trim(idCompe) & ")"
                strSelect = strSelect & " AND CLT.idCompe = " & Trim(idCompe)
                strSelect = strSelect & " AND CLT.idJugador = JUT.idJugador"
                strSelect = strSelect & " WHERE JUT.idCompe = " & Trim(Datos_Compe.idCompe)
                strSelect = strSelect & " AND JUT.idJUgador = JUG.idJugador"
                strSelect = strSelect & " AND JUT.idEquipo = EQU.idEquipo"
                strSelect = strSelect & " AND JUG.Pais = PAI.Pais"

        End Select

        Try
            ' A new table on each call, so rows from a previous call never carry over.
            dtJugadores = New DataTable

            daMysql = New Odbc.OdbcDataAdapter(strSelect, odbcMysql)

            ' If the fill fails, the error is logged and the method returns before any JUG line,
            ' which leaves the Jugadores element empty.
            daMysql.Fill(dtJugadores)

            daMysql.Dispose()

        Catch ex As Exception

            WriteLog(ex.ToString)

            Exit Sub

        End Try

        daMysql = Nothing

        Try

            ' An error in a rider is logged and only that rider is skipped.
            ' Jugadores is still closed by PRF_CIC_Generar.
            For i = 0 To dtJugadores.Rows.Count - 1

                Try

                    ' PRF_CIC_Seccion_Jugadores_JUG builds its whole line before writing it. An
                    ' exception there therefore writes nothing, and the Palmares block and closing
                    ' tag for that rider are skipped as well.
                    Call PRF_CIC_Seccion_Jugadores_JUG(dtJugadores.Rows(i))

                    ' The column value is converted implicitly to the Integer parameter. It is
                    ' then put into the honours query as text.
                    Call PRF_CIC_Seccion_Jugadores_Palmares(dtJugadores.Rows(i).Item("idJugador"))

                    streamWriter.WriteLine(Chr(9) & Chr(9) & "</JUG>")

                Catch ex As Exception
                    WriteLog(ex.ToString)
                End Try

            Next i

            dt1 = Nothing

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Writes only the opening JUG tag; the caller writes the closing tag. Trim converts each value
    ''' to String, so a NULL in any column throws. The caller logs it and skips that rider.
    ''' </summary>
    Private Sub PRF_CIC_Seccion_Jugadores_JUG(ByVal aRowJug As DataRow)

        ' Values are written as Trim gives them, with no zero padding. Names of the rider, team
        ' and country go through ANSI_To_UTF8, while ids and codes are written as they are.
        sLinea = "<JUG ID=""" & Trim(aRowJug.Item("idJugador")) & """"
        sLinea = sLinea & " NOM=""" & ANSI_To_UTF8(Trim(aRowJug.Item("nbJugador"))) & """"
        sLinea = sLinea & " CE=""" & Trim(aRowJug.Item("idEquipo")) & """"
        sLinea = sLinea & " NBEQUIPO=""" & ANSI_To_UTF8(Trim(aRowJug.Item("nbEquipo"))) & """"
        sLinea = sLinea & " FEC=""" & Trim(aRowJug.Item("FechaNac")) & """"
        sLinea = sLinea & " ALT=""" & Trim(aRowJug.Item("Altura")) & """"
        sLinea = sLinea & " PES=""" & Trim(aRowJug.Item("Peso")) & """"
        sLinea = sLinea & " PAI=""" & ANSI_To_UTF8(Trim(aRowJug.Item("Pais"))) & """"
        sLinea = sLinea & " PACOI=""" & Trim(aRowJug.Item("PaisCOI")) & """"
        sLinea = sLinea & " PAISO=""" & Trim(aRowJug.Item("PaisISO")) & """"
        sLinea = sLinea & " idPaisISO=""" & Trim(aRowJug.Item("idPaisISO")) & """"
        ' In the non-type-8 query these hold -1 for riders who have no ranking row, so the
        ' attributes read "-1".
        sLinea = sLinea & " UCIPto=""" & Trim(aRowJug.Item("Puesto")) & """"
        sLinea = sLinea & " UCIPnts=""" & Trim(aRowJug.Item("Puntos")) & """"

        sLinea = sLinea & ">"

        streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)

    End Sub

    ''' <summary>
    ''' Gets all honours rows for one rider with a single query of three UNION parts. It then writes
    ''' a Palmares element holding the overall counts (Acumulado) followed by per-season TEMP
    ''' blocks. Both writers filter this one table in memory instead of querying again.
    ''' </summary>
    Public Sub PRF_CIC_Seccion_Jugadores_Palmares(ByVal idJugador As Integer)

        Dim strSelect As String
        Dim tablaMysql1 As DataTable
        Dim daMysql As Odbc.OdbcDataAdapter

        'seccion para PRUEBAS.....como los JO o MNUDIALES 
        'ASIGNAR LOS ID CONOCIDOS
        strIdsCompeUnico.idTour = 7100
        strIdsCompeUnico.idGiro = 7101
        strIdsCompeUnico.idVuelta = 7102
        strIdsCompeUnico.idMundial = 7107
        strIdsCompeUnico.idJO = 90005

        'GRANDES VUELTAS DE PUESTO 1
        strSelect = "SELECT  CLP.Puesto, CLP.Jornada, CLP.idPruebaUnico, CLP.idCompe, CLP.idJugador, CLP.idEquipo, JUG.nbJugador, EQU.nbEquipo, EQU.idTipoEquipo, COM.nbCompe, COM.Temporada, COM.NJornadas, COM.idCompeUnico, " & _
                    " COU.nbCompe as nbCompeUnico, CAL.idEstadio as TipoEtapa, EQT.nbEquipoTem as nbEquipoTem"
        strSelect = strSelect & " FROM ClasificacionPruebas CLP, Jugadores JUG, Equipos EQU, Competiciones COM, CompeticionesUID COU, Calendario CAL, EquiposTemporadas EQT"
        ' First part: first places with idPruebaUnico 1, excluding competitions whose idCompeUnico
        ' is 7107 or 90005. These literals equal idMundial and idJO, but they are written into the
        ' SQL text, so changing the struct fields alone leaves these filters unchanged.
        strSelect = strSelect & " WHERE CLP.idJugador = " & Trim(idJugador)
        strSelect = strSelect & " AND CLP.Puesto = 1"
        strSelect = strSelect & " AND CLP.idPruebaUnico = 1"
        strSelect = strSelect & " AND CLP.idJUgador = JUG.idJugador"
        strSelect = strSelect & " AND CLP.idEquipo = EQU.idEquipo"
        strSelect = strSelect & " AND CLP.idCompe = COM.idCompe"
        strSelect = strSelect & " AND COM.idCompeUnico = COU.idCompeUnico"
        ' The Calendario join by competition and Jornada provides TipoEtapa (its idEstadio). A
        ' result row with no Calendario row for its Jornada is dropped.
        strSelect = strSelect & " AND CAL.idCompe = CLP.idCompe"
        strSelect = strSelect & " AND CAL.Jornada = CLP.Jornada"
        strSelect = strSelect & " AND CLP.idCompe NOT IN (SELECT idCompe FROM Competiciones WHERE (idCompeUnico = 7107 OR idCompeUnico = 90005))"
        ' The EquiposTemporadas join provides nbEquipoTem. A result row whose team has no season
        ' entry for that competition is dropped as well.
        strSelect = strSelect & " AND CLP.idEquipo = EQT.idEquipo"
        strSelect = strSelect & " AND CLP.idCompe = EQT.idCompe"

        ' All three parts select the same columns in the same order, which UNION requires. Parts
        ' one and two are split by NOT IN and IN, and part three uses idPruebaUnico 101, so they
        ' never overlap. UNION only removes duplicates inside a part.
        strSelect = strSelect & " UNION "
        'mundiales y JO de puestos < 4
        strSelect = strSelect & "SELECT  CLP.Puesto, CLP.Jornada, CLP.idPruebaUnico, CLP.idCompe, CLP.idJugador, CLP.idEquipo, JUG.nbJugador, EQU.nbEquipo, EQU.idTipoEquipo, COM.nbCompe, COM.Temporada, COM.NJornadas, COM.idCompeUnico,  COU.nbCompe as nbCompeUnico, CAL.idEstadio as TipoEtapa,  EQT.nbEquipoTem as nbEquipoTem"
        strSelect = strSelect & " FROM ClasificacionPruebas CLP, Jugadores JUG, Equipos EQU, Competiciones COM, CompeticionesUID COU, Calendario CAL, EquiposTemporadas EQT"
        strSelect = strSelect & " WHERE CLP.idJugador = " & Trim(idJugador)
        ' Second part: places 1 to 3 with idPruebaUnico 1, only in competitions whose idCompeUnico
        ' is 7107 or 90005.
        strSelect = strSelect & " AND CLP.Puesto < 4"
        strSelect = strSelect & " AND CLP.idPruebaUnico = 1"
        strSelect = strSelect & " AND CLP.idJUgador = JUG.idJugador"
        strSelect = strSelect & " AND CLP.idEquipo = EQU.idEquipo"
        strSelect = strSelect & " AND CLP.idCompe = COM.idCompe"
        strSelect = strSelect & " AND COM.idCompeUnico = COU.idCompeUnico"
        strSelect = strSelect & " AND CAL.idCompe = CLP.idCompe"
        strSelect = strSelect & " AND CAL.Jornada = CLP.Jornada"
        strSelect = strSelect & " AND CLP.idCompe IN (SELECT idCompe FROM Competiciones WHERE (idCompeUnico = 7107 OR idCompeUnico = 90005))"
        strSelect = strSelect & " AND CLP.idEquipo = EQT.idEquipo"
        strSelect = strSelect & " AND CLP.idCompe = EQT.idCompe"

        strSelect = strSelect & " UNION "
        'ETAPAS
        strSelect = strSelect & "SELECT  CLP.Puesto, CLP.Jornada, CLP.idPruebaUnico, CLP.idCompe, CLP.idJugador, CLP.idEquipo, JUG.nbJugador, EQU.nbEquipo, EQU.idTipoEquipo, COM.nbCompe, COM.Temporada, COM.NJornadas, COM.idCompeUnico,  COU.nbCompe as nbCompeUnico, CAL.idEstadio as TipoEtapa, EQT.nbEquipoTem as nbEquipoTem"
        strSelect = strSelect & " FROM ClasificacionPruebas CLP, Jugadores JUG, Equipos EQU, Competiciones COM, CompeticionesUID COU, Calendario CAL, EquiposTemporadas EQT"
        strSelect = strSelect & " WHERE CLP.idJugador = " & Trim(idJugador)
        ' Third part: places 1 to 10 with idPruebaUnico 101 in any competition, on every Jornada.
        ' The palmares writers then pick out final-day rows or count leader days from these.
        strSelect = strSelect & " AND CLP.Puesto < 11"
        strSelect = strSelect & " AND CLP.idPruebaUnico = 101"
        strSelect = strSelect & " AND CLP.idJUgador = JUG.idJugador"
        strSelect = strSelect & " AND CLP.idEquipo = EQU.idEquipo"
        strSelect = strSelect & " AND CLP.idCompe = COM.idCompe"
        strSelect = strSelect & " AND COM.idCompeUnico = COU.idCompeUnico"
        strSelect = strSelect & " AND CAL.idCompe = CLP.idCompe"
        strSelect = strSelect & " AND CAL.Jornada = CLP.Jornada"
        strSelect = strSelect & " AND CLP.idEquipo = EQT.idEquipo"
        strSelect = strSelect & " AND CLP.idCompe = EQT.idCompe"

        Try

            tablaMysql1 = New DataTable

            daMysql = New Odbc.OdbcDataAdapter(strSelect, odbcMysql)

            ' If the fill fails, the error is logged and the method returns before writing
            ' Palmares. The caller still writes the closing JUG tag.
            daMysql.Fill(tablaMysql1)

            daMysql.Dispose()

        Catch ex As Exception

            WriteLog(ex.ToString)

            Exit Sub

        End Try

        daMysql = Nothing

        Try

            ' An exception in either writer shows a message box and skips the closing Palmares
            ' tag, and it does not reach the caller.
            streamWriter.WriteLine(Chr(9) & Chr(9) & "<Palmares>")

            Call PRF_CIC_Seccion_Jugadores_PalmaresAcumulado(tablaMysql1)

            Call PRF_CIC_Seccion_Jugadores_PalmaresPorTemporadas(idJugador, tablaMysql1)

            streamWriter.WriteLine(Chr(9) & Chr(9) & "</Palmares>")

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.OkOnly)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one Acumulado element whose attributes are counts of matching rows. Each count comes
    ''' from its own DataTable.Select filter over the rider's honours rows. With an empty table
    ''' nothing is written. The attribute order is fixed by the order of the statements below.
    ''' </summary>
    Public Sub PRF_CIC_Seccion_Jugadores_PalmaresAcumulado(ByVal dt1 As DataTable)

        Dim darrRows() As DataRow
        Dim strSelect As String
        Dim iTotal As Integer
        Dim iPtos As Short

        sLinea = "<Acumulado "

        ' A rider with no honours rows gets no Acumulado element at all.
        If dt1.Rows.Count > 0 Then

            iTotal = 0

            'Victorias en Grandes Vueltas por Etapas
            strSelect = "idCompeUnico = " & Trim(strIdsCompeUnico.idTour) & " AND Puesto = 1 AND idPruebaUnico = 101 AND Jornada = Njornadas"
            darrRows = dt1.Select(strSelect)
            sLinea = sLinea & " TOURS=""" & Trim(darrRows.Count) & """"
            iTotal = iTotal + darrRows.Count

            'Victorias en Grandes Vueltas por Etapas
            strSelect = "idCompeUnico = " & Trim(strIdsCompeUnico.idGiro) & " AND Puesto = 1 AND idPruebaUnico = 101 AND Jornada = Njornadas"
            darrRows = dt1.Select(strSelect)
            sLinea = sLinea & " GIROS=""" & Trim(darrRows.Count) & """"
            iTotal = iTotal + darrRows.Count

            'Victorias en Grandes Vueltas por Etapas
            strSelect = "idCompeUnico = " & Trim(strIdsCompeUnico.idVuelta) & " AND Puesto = 1 AND idPruebaUnico = 101 AND Jornada = Njornadas"
            darrRows = dt1.Select(strSelect)
            sLinea = sLinea & " VUELTAS=""" & Trim(darrRows.Count) & """"
            iTotal = iTotal + darrRows.Count

            'Victorias en Grandes Vueltas
            strSelect = "idCompeUnico =" & Trim(strIdsCompeUnico.idTour) & " AND Puesto = 1 AND idPruebaUnico = 1"
            darrRows = dt1.Select(strSelect)
            sLinea = sLinea & " E-TOUR=""" & Trim(darrRows.Count) & """"
            iTotal = iTotal + darrRows.Count

            'Victorias en Grandes Vueltas
            strSelect = "idCompeUnico =" & Trim(strIdsCompeUnico.idGiro) & " AND Puesto = 1 AND idPruebaUnico = 1"
            darrRows = dt1.Select(strSelect)
            sLinea = sLinea & " E-GIRO=""" & Trim(darrRows.Count) & """"
            iTotal = iTotal + darrRows.Count

            'Victorias en Grandes Vueltas
            strSelect = "idCompeUnico =" & Trim(strIdsCompeUnico.idVuelta) & " AND Puesto = 1 AND idPruebaUnico = 1"
            darrRows = dt1.Select(strSelect)
            sLinea = sLinea & " E-VUELTA=""" & Trim(darrRows.Count) & """"
            iTotal = iTotal + darrRows.Count

            'Victorias en otras competiciones (Etapas de vueltas pequeñas o de medianas...)
            strSelect = "idCompeUnico NOT IN(" & Trim(strIdsCompeUnico.idTour) & "," & Trim(strIdsCompeUnico.idVuelta) & "," & Trim(strIdsCompeUnico.idGiro) & "," & Trim(strIdsCompeUnico.idMundial) & "," & Trim(strIdsCompeUnico.idJO) & ")" & _
                      " AND Puesto = 1 AND idPruebaUnico = 1 AND Njornadas > 1"
            ' E-OTRAS covers first places with idPruebaUnico 1 in competitions that are none of
            ' the five ids and have more than one Jornada.
            darrRows = dt1.Select(strSelect)
            sLinea = sLinea & " E-OTRAS=""" & Trim(darrRows.Count) & """"
            iTotal = iTotal + darrRows.Count

            strSelect = "idCompeUnico NOT IN(" & Trim(strIdsCompeUnico.idTour) & "," & Trim(strIdsCompeUnico.idVuelta) & "," & Trim(strIdsCompeUnico.idGiro) & "," & Trim(strIdsCompeUnico.idMundial) & "," & Trim(strIdsCompeUnico.idJO) & ")" & _
                      " AND Puesto = 1 AND idPruebaUnico = 101 AND Jornada = NJornadas AND Njornadas > 1"
            ' C-ETAPAS counts final-day first places with idPruebaUnico 101 in multi-day
            ' competitions that are none of the five ids.
            darrRows = dt1.Select(strSelect)
            sLinea = sLinea & " C-ETAPAS=""" & Trim(darrRows.Count) & """"
            iTotal = iTotal + darrRows.Count

            strSelect = "idCompeUnico NOT IN(" & Trim(strIdsCompeUnico.idTour) & "," & Trim(strIdsCompeUnico.idVuelta) & "," & Trim(strIdsCompeUnico.idGiro) & "," & Trim(strIdsCompeUnico.idMundial) & "," & Trim(strIdsCompeUnico.idJO) & ")" & _
                       " AND Puesto = 1 AND idPruebaUnico = 1 AND Jornada = Njornadas AND Njornadas = 1"
            ' CLASICAS counts first places in one-day competitions that are none of the five ids.
            ' Because NJornadas is 1, the check Jornada = Njornadas means Jornada 1.
            darrRows = dt1.Select(strSelect)
            sLinea = sLinea & " CLASICAS=""" & Trim(darrRows.Count) & """"
            iTotal = iTotal + darrRows.Count

            ' Each pass writes two attributes, split by TipoEtapa: 1 gives the CR name and any
            ' value above 1 gives the RU name. For example, iPtos 2 gives MUNDIAL-CR-2 and
            ' MUNDIAL-RU-2. A row whose TipoEtapa is 0 or NULL matches neither.
            For iPtos = 1 To 3

                'Victorias en Mundiales por Etapas
                strSelect = "idCompeUnico = " & Trim(strIdsCompeUnico.idMundial) & " AND Puesto = " & Trim(iPtos) & " AND idPruebaUnico = 1 AND TipoEtapa = 1"
                darrRows = dt1.Select(strSelect)
                sLinea = sLinea & " MUNDIAL-CR-" & Trim(iPtos) & "=""" & Trim(darrRows.Count) & """"
                iTotal = iTotal + darrRows.Count

                'Victorias en Mundiales por Etapas
                strSelect = "idCompeUnico = " & Trim(strIdsCompeUnico.idMundial) & " AND Puesto = " & Trim(iPtos) & " AND idPruebaUnico = 1 AND  TipoEtapa > 1"
                darrRows = dt1.Select(strSelect)
                sLinea = sLinea & " MUNDIAL-RU-" & Trim(iPtos) & "=""" & Trim(darrRows.Count) & """"
                iTotal = iTotal + darrRows.Count

            Next iPtos

            ' Same pattern for idJO, with the JO- prefix, again for places 1 to 3.
            For iPtos = 1 To 3

                strSelect = "idCompeUnico = " & Trim(strIdsCompeUnico.idJO) & " AND Puesto = " & Trim(iPtos) & " AND idPruebaUnico = 1 AND TipoEtapa = 1"
                darrRows = dt1.Select(strSelect)
                sLinea = sLinea & " JO-CR-" & Trim(iPtos) & "=""" & Trim(darrRows.Count) & """"
                iTotal = iTotal + darrRows.Count

                strSelect = "idCompeUnico = " & Trim(strIdsCompeUnico.idJO) & " AND Puesto = " & Trim(iPtos) & " AND idPruebaUnico = 1 AND  TipoEtapa > 1"
                darrRows = dt1.Select(strSelect)
                sLinea = sLinea & " JO-RU-" & Trim(iPtos) & "=""" & Trim(darrRows.Count) & """"
                iTotal = iTotal + darrRows.Count

            Next iPtos

            ' The L- counts take every first place with idPruebaUnico 101, on any Jornada. A
            ' final-day first place of the Tour is therefore counted both in TOURS and in L-TOUR.
            strSelect = "idCompeUnico =" & Trim(strIdsCompeUnico.idTour) & " AND Puesto = 1 AND idPruebaUnico = 101"
            darrRows = dt1.Select(strSelect)
            sLinea = sLinea & " L-TOUR=""" & Trim(darrRows.Count) & """"
            iTotal = iTotal + darrRows.Count

            strSelect = "idCompeUnico =" & Trim(strIdsCompeUnico.idGiro) & " AND Puesto = 1 AND idPruebaUnico = 101"
            darrRows = dt1.Select(strSelect)
            sLinea = sLinea & " L-GIRO=""" & Trim(darrRows.Count) & """"
            iTotal = iTotal + darrRows.Count

            strSelect = "idCompeUnico =" & Trim(strIdsCompeUnico.idVuelta) & " AND Puesto = 1 AND idPruebaUnico = 101"
            darrRows = dt1.Select(strSelect)
            sLinea = sLinea & " L-VUELTA=""" & Trim(darrRows.Count) & """"
            iTotal = iTotal + darrRows.Count

            ' L-OTRAS counts the same kind of rows for multi-day competitions that are none of the
            ' five ids.
            strSelect = "idCompeUnico NOT IN(" & Trim(strIdsCompeUnico.idTour) & "," & Trim(strIdsCompeUnico.idVuelta) & "," & Trim(strIdsCompeUnico.idGiro) & "," & Trim(strIdsCompeUnico.idMundial) & "," & Trim(strIdsCompeUnico.idJO) & ")" & _
                      " AND Puesto = 1 AND idPruebaUnico = 101 AND Njornadas > 1"
            darrRows = dt1.Select(strSelect)
            sLinea = sLinea & " L-OTRAS=""" & Trim(darrRows.Count) & """"
            iTotal = iTotal + darrRows.Count

            ' The counts are attributes only, so the element has no content between its tags.
            streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & sLinea & "></Acumulado>")

        End If

    End Sub

    ''' <summary>
    ''' A first pass finds the newest and the oldest season among the rider's rows and collects the
    ''' other competition ids. A second pass writes one TEMP block per season, from newest to
    ''' oldest. Each block holds ITEM lines for every category that has rows in that season. TPAL 1
    ''' marks final placings, TPAL 2 single-day wins listed with ETAPA, and TPAL 3 leader-day
    ''' counts. A season with no items writes nothing.
    ''' </summary>
    Public Sub PRF_CIC_Seccion_Jugadores_PalmaresPorTemporadas(ByVal idJugador As Integer, ByVal dt1 As DataTable)

        Dim iDEtapas As Integer
        Dim ii As Short
        Dim darrRows() As DataRow
        Dim sRows() As Object
        Dim strSelect As String
        Dim StrSort As String
        Dim etiquetaCab As String
        Dim strNbEquipo As String = ""
        Dim idEquipo As Integer = 0
        ' The start values make the first row set both bounds. With an empty table they stay 0 and
        ' 10000, and the season loop from 0 down to 10000 runs no times.
        Dim iTemp0 As Short = 0
        Dim iTemp00 As Short = 10000
        Dim iTemp As Short
        Dim ini As Short
        Dim grabar As Boolean
        Dim idCompeUnico As String = ""

        For ini = 0 To dt1.Rows.Count - 1

            'PALMARES
            If CInt(dt1.Rows(ini).Item("Temporada")) > iTemp0 Then
                iTemp0 = CInt(dt1.Rows(ini).Item("Temporada"))
            End If

            If CInt(dt1.Rows(ini).Item("Temporada")) < iTemp00 Then
                iTemp00 = CInt(dt1.Rows(ini).Item("Temporada"))
            End If

            ' The late-bound comparison matches the row's idCompeUnico against each of the five
            ' ids as text. Rows outside all five add their id to a comma list, once each. For
            ' example, rows with 300, 300 and 412 give "300,412".
            If dt1.Rows(ini).Item("idCompeUnico") <> Trim(strIdsCompeUnico.idTour) And _
                dt1.Rows(ini).Item("idCompeUnico") <> Trim(strIdsCompeUnico.idGiro) And _
                dt1.Rows(ini).Item("idCompeUnico") <> Trim(strIdsCompeUnico.idVuelta) And _
                dt1.Rows(ini).Item("idCompeUnico") <> Trim(strIdsCompeUnico.idMundial) And _
                dt1.Rows(ini).Item("idCompeUnico") <> Trim(strIdsCompeUnico.idJO) Then
                If idCompeUnico = "" Then
                    idCompeUnico = Trim(dt1.Rows(ini).Item("idCompeUnico"))
                Else
                    ' A value is added only if it is not already an entry of the list.
                    If InStr("," & idCompeUnico & ",", "," & Trim(dt1.Rows(ini).Item("idCompeUnico")) & ",") = 0 Then
                        ' Wrapping both sides in commas limits the test to whole entries.
                        ' Searching ",12," inside ",312,412," finds nothing, so 12 is still added.
                        idCompeUnico = idCompeUnico & "," & Trim(dt1.Rows(ini).Item("idCompeUnico"))
                    End If
                End If
            End If

            ' The team is taken from the last row in table order whose team has idTipoEquipo 1.
            ' The season loop below replaces it with the team of each season.
            If dt1.Rows(ini).Item("idTipoEquipo") = 1 Then
                strNbEquipo = dt1.Rows(ini).Item("nbEquipoTem")
                idEquipo = dt1.Rows(ini).Item("idEquipo")
            End If

        Next ini

        ' Each season runs in its own Try. An error shows a message box and the loop goes on with
        ' the next, older season.
        For iTemp = iTemp0 To iTemp00 Step -1

            Try

                strSelect = "Temporada =" & Trim(iTemp)
                StrSort = "nbEquipo DESC"

                ' The team shown for a season is the one in the last matching row of idTipoEquipo
                ' 1, in table order. A season with no such row shows an empty name and CE 0.
                darrRows = dt1.Select(strSelect & " AND idTipoEquipo = 1")
                If darrRows.Count > 0 Then
                    strNbEquipo = darrRows(darrRows.Count - 1).Item("nbEquipoTem")
                    idEquipo = darrRows(darrRows.Count - 1).Item("idEquipo")
                Else
                    strNbEquipo = ""
                    idEquipo = 0
                End If

                ' The TEMP header is only prepared here. It is written just before the first ITEM
                ' of the season, using the grabar flag, and grabar also decides whether the
                ' closing tag is written.
                etiquetaCab = "<TEMP ID=""" & Trim(iTemp) & """ NBEQUIPO=""" & ANSI_To_UTF8(strNbEquipo) & """ CE=""" & Trim(idEquipo) & """>"
                grabar = False

                'Victorias en Grandes Vueltas por Etapas
                strSelect = "idCompeUnico = " & Trim(strIdsCompeUnico.idTour) & " AND Puesto <= 10 AND idPruebaUnico = 101 AND Jornada = Njornadas AND Temporada =" & Trim(iTemp)
                ' Final standings, places 1 to 10, on the final Jornada. Only darrRows(0) is
                ' written, so each of these competitions gives at most one ITEM per season. Its
                ' text is the name followed by the place, for example ": 3".
                darrRows = dt1.Select(strSelect)
                If darrRows.Count > 0 Then
                    sLinea = "<ITEM TPAL=""1"" NOM=""" & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & """ IDCOMPEUNICO=""" & Trim(darrRows(0).Item("idCompeUnico")) & """ PTO=""" & Trim(darrRows(0).Item("Puesto")) & """ TIPO=""0"">"
                    sLinea = sLinea & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & ": " & Trim(darrRows(0).Item("Puesto")) & "</ITEM>"
                    If grabar = False Then streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & etiquetaCab) : grabar = True
                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea)
                    iDEtapas = iDEtapas + darrRows.Count
                End If

                'Victorias en Grandes Vueltas por Etapas
                strSelect = "idCompeUnico = " & Trim(strIdsCompeUnico.idGiro) & " AND Puesto <= 10 AND idPruebaUnico = 101 AND Jornada = Njornadas AND Temporada =" & Trim(iTemp)
                darrRows = dt1.Select(strSelect)

                If darrRows.Count > 0 Then
                    sLinea = "<ITEM TPAL=""1"" NOM=""" & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & """ IDCOMPEUNICO=""" & Trim(darrRows(0).Item("idCompeUnico")) & """ PTO=""" & Trim(darrRows(0).Item("Puesto")) & """ TIPO=""0"">"
                    sLinea = sLinea & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & ": " & Trim(darrRows(0).Item("Puesto")) & "</ITEM>"
                    If grabar = False Then streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & etiquetaCab) : grabar = True
                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea) : sLinea = ""
                    iDEtapas = iDEtapas + darrRows.Count
                End If

                'Victorias en Grandes Vueltas por Etapas
                strSelect = "idCompeUnico= " & Trim(strIdsCompeUnico.idVuelta) & " AND Puesto <= 10 AND idPruebaUnico = 101 AND Jornada = Njornadas AND Temporada =" & Trim(iTemp)
                darrRows = dt1.Select(strSelect)

                If darrRows.Count > 0 Then
                    sLinea = "<ITEM TPAL=""1"" NOM=""" & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & """ IDCOMPEUNICO=""" & Trim(darrRows(0).Item("idCompeUnico")) & """ PTO=""" & Trim(darrRows(0).Item("Puesto")) & """ TIPO=""0"">"
                    sLinea = sLinea & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & ": " & Trim(darrRows(0).Item("Puesto")) & "</ITEM>"
                    If grabar = False Then streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & etiquetaCab) : grabar = True
                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea) : sLinea = ""
                    iDEtapas = iDEtapas + darrRows.Count
                End If

                'MUNDIALES individuales
                strSelect = "idCompeUnico = " & Trim(strIdsCompeUnico.idMundial) & " AND Puesto <=3 AND idPruebaUnico = 1 AND TipoEtapa = 1 AND Temporada =" & Trim(iTemp)
                ' Rows with TipoEtapa 1 give TIPO="1" and the text prefix "CR-". The next filter
                ' takes TipoEtapa above 1 and writes TIPO="0" with "RU-". Each gives only the
                ' first matching row.
                darrRows = dt1.Select(strSelect)

                If darrRows.Count > 0 Then
                    sLinea = "<ITEM TPAL=""1"" NOM=""" & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & """ IDCOMPEUNICO=""" & Trim(darrRows(0).Item("idCompeUnico")) & """ PTO=""" & Trim(darrRows(0).Item("Puesto")) & """ TIPO=""1"">"
                    sLinea = sLinea & "CR-" & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & ": " & Trim(darrRows(0).Item("Puesto")) & "</ITEM>"
                    If grabar = False Then streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & etiquetaCab) : grabar = True
                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea) : sLinea = ""
                    iDEtapas = iDEtapas + darrRows.Count
                End If
                strSelect = "idCompeUnico = " & Trim(strIdsCompeUnico.idMundial) & " AND Puesto <=3 AND idPruebaUnico = 1 AND TipoEtapa > 1 AND Temporada =" & Trim(iTemp)
                darrRows = dt1.Select(strSelect)

                If darrRows.Count > 0 Then
                    sLinea = "<ITEM TPAL=""1"" NOM=""" & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & """ IDCOMPEUNICO=""" & Trim(darrRows(0).Item("idCompeUnico")) & """ PTO=""" & Trim(darrRows(0).Item("Puesto")) & """ TIPO=""0"">"
                    sLinea = sLinea & "RU-" & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & ": " & Trim(darrRows(0).Item("Puesto")) & "</ITEM>"
                    If grabar = False Then streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & etiquetaCab) : grabar = True
                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea) : sLinea = ""
                    iDEtapas = iDEtapas + darrRows.Count
                End If

                ' Same CR/RU split for idJO, with TIPO="1" for CR rows and "0" for RU rows.
                strSelect = "idCompeUnico = " & Trim(strIdsCompeUnico.idJO) & " AND Puesto <=3 AND idPruebaUnico = 1 AND TipoEtapa = 1 AND Temporada =" & Trim(iTemp)
                darrRows = dt1.Select(strSelect)

                If darrRows.Count > 0 Then
                    sLinea = "<ITEM TPAL=""1"" NOM=""" & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & """ IDCOMPEUNICO=""" & Trim(darrRows(0).Item("idCompeUnico")) & """ PTO=""" & Trim(darrRows(0).Item("Puesto")) & """ TIPO=""1"">"
                    sLinea = sLinea & "CR-" & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & ": " & Trim(darrRows(0).Item("Puesto")) & "</ITEM>"
                    If grabar = False Then streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & etiquetaCab) : grabar = True
                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea) : sLinea = ""
                    iDEtapas = iDEtapas + darrRows.Count
                End If

                strSelect = "idCompeUnico = " & Trim(strIdsCompeUnico.idJO) & " AND Puesto <=3 AND idPruebaUnico = 1 AND TipoEtapa > 1 AND Temporada =" & Trim(iTemp)
                darrRows = dt1.Select(strSelect)

                If darrRows.Count > 0 Then
                    sLinea = "<ITEM TPAL=""1"" NOM=""" & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & """ IDCOMPEUNICO=""" & Trim(darrRows(0).Item("idCompeUnico")) & """ PTO=""" & Trim(darrRows(0).Item("Puesto")) & """ TIPO=""0"">"
                    sLinea = sLinea & "RU-" & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & ": " & Trim(darrRows(0).Item("Puesto")) & "</ITEM>"
                    If grabar = False Then streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & etiquetaCab) : grabar = True
                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea) : sLinea = ""
                    iDEtapas = iDEtapas + darrRows.Count
                End If
                'Victorias en otras competiciones (Etapas de vueltas pequeñas o de medianas...)
                strSelect = "idCompeUnico  NOT IN(" & Trim(strIdsCompeUnico.idJO) & "," & Trim(strIdsCompeUnico.idMundial) & "," & Trim(strIdsCompeUnico.idTour) & "," & Trim(strIdsCompeUnico.idVuelta) & "," & Trim(strIdsCompeUnico.idGiro) & ")" & _
                          " AND Puesto <=3 AND idPruebaUnico = 1 AND nJornadas=1 AND Temporada =" & Trim(iTemp)
                StrSort = "Puesto"
                ' Unlike the filters above, every matching row is written, sorted by Puesto in
                ' ascending order. UBound of an empty result is -1, so the loop does not run.
                darrRows = dt1.Select(strSelect, StrSort)
                For ii = 0 To UBound(darrRows)
                    sLinea = "<ITEM TPAL=""1"" NOM=""" & ANSI_To_UTF8(Trim(darrRows(ii).Item("nbCompeUnico"))) & """ IDCOMPEUNICO=""" & Trim(darrRows(ii).Item("idCompeUnico")) & """ PTO=""" & Trim(darrRows(ii).Item("Puesto")) & """ TIPO=""0"">"
                    sLinea = sLinea & ANSI_To_UTF8(Trim(darrRows(ii).Item("nbCompeUnico"))) & ": " & Trim(darrRows(ii).Item("Puesto")) & "</ITEM>"
                    If grabar = False Then streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & etiquetaCab) : grabar = True
                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea) : sLinea = ""
                    iDEtapas = iDEtapas + darrRows.Count
                Next ii
                'Victorias en otras competiciones (Etapas de vueltas pequeñas o de medianas...)
                strSelect = "idCompeUnico  NOT IN(" & Trim(strIdsCompeUnico.idJO) & "," & Trim(strIdsCompeUnico.idMundial) & "," & Trim(strIdsCompeUnico.idTour) & "," & Trim(strIdsCompeUnico.idVuelta) & "," & Trim(strIdsCompeUnico.idGiro) & ")" & _
                          " AND Puesto <=3 AND idPruebaUnico = 101 AND nJornadas > 1 AND Jornada = nJornadas AND Temporada =" & Trim(iTemp)
                StrSort = "Puesto"
                ' Final standings, places 1 to 3, of multi-day competitions outside the five ids,
                ' on the final Jornada, sorted by Puesto.
                darrRows = dt1.Select(strSelect, StrSort)
                For ii = 0 To UBound(darrRows)
                    sLinea = "<ITEM TPAL=""1"" NOM=""" & ANSI_To_UTF8(Trim(darrRows(ii).Item("nbCompeUnico"))) & """ IDCOMPEUNICO=""" & Trim(darrRows(ii).Item("idCompeUnico")) & """ PTO=""" & Trim(darrRows(ii).Item("Puesto")) & """ TIPO=""0"">"
                    sLinea = sLinea & ANSI_To_UTF8(Trim(darrRows(ii).Item("nbCompeUnico"))) & ": " & Trim(darrRows(ii).Item("Puesto")) & "</ITEM>"
                    If grabar = False Then streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & etiquetaCab) : grabar = True
                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea) : sLinea = ""
                    iDEtapas = iDEtapas + darrRows.Count
                Next ii
                strSelect = "idCompeUnico  = " & Trim(strIdsCompeUnico.idTour) & " AND Puesto = 1 AND idPruebaUnico = 1 AND Temporada =" & Trim(iTemp)
                StrSort = "Jornada, Puesto"
                ' One TPAL 2 ITEM for each first place with idPruebaUnico 1 in that season, sorted
                ' by Jornada. ETAPA holds the Jornada, and the text reads "Etapa 5 " followed by
                ' the name and ": 1".
                darrRows = dt1.Select(strSelect, StrSort)
                For ii = 0 To UBound(darrRows)
                    sLinea = "<ITEM TPAL=""2"" NOM=""" & ANSI_To_UTF8(Trim(darrRows(ii).Item("nbCompeUnico"))) & """ IDCOMPEUNICO=""" & Trim(darrRows(ii).Item("idCompeUnico")) & """ PTO=""" & Trim(darrRows(ii).Item("Puesto")) & """ ETAPA=""" & Trim(darrRows(ii).Item("Jornada")) & """ TIPO=""0"">"
                    sLinea = sLinea & "Etapa " & Trim(darrRows(ii).Item("Jornada")) & " " & _
                    ANSI_To_UTF8(Trim(darrRows(ii).Item("nbCompeUnico"))) & ": " & Trim(darrRows(ii).Item("Puesto")) & "</ITEM>"
                    If grabar = False Then streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & etiquetaCab) : grabar = True
                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea) : sLinea = ""
                    iDEtapas = iDEtapas + darrRows.Count
                Next ii
                strSelect = "idCompeUnico  = " & Trim(strIdsCompeUnico.idGiro) & " AND Puesto = 1 AND idPruebaUnico = 1 AND Temporada =" & Trim(iTemp)
                StrSort = "Jornada, Puesto"
                darrRows = dt1.Select(strSelect, StrSort)
                For ii = 0 To UBound(darrRows)
                    sLinea = "<ITEM TPAL=""2"" NOM=""" & ANSI_To_UTF8(Trim(darrRows(ii).Item("nbCompeUnico"))) & """ IDCOMPEUNICO=""" & Trim(darrRows(ii).Item("idCompeUnico")) & """ PTO=""" & Trim(darrRows(ii).Item("Puesto")) & """ ETAPA=""" & Trim(darrRows(ii).Item("Jornada")) & """ TIPO=""0"">"
                    sLinea = sLinea & "Etapa " & Trim(darrRows(ii).Item("Jornada")) & " " & ANSI_To_UTF8(Trim(darrRows(ii).Item("nbCompeUnico"))) & ": " & Trim(darrRows(ii).Item("Puesto")) & "</ITEM>"
                    If grabar = False Then streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & etiquetaCab) : grabar = True
                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea) : sLinea = ""
                    iDEtapas = iDEtapas + darrRows.Count
                Next ii
                strSelect = "idCompeUnico  = " & Trim(strIdsCompeUnico.idVuelta) & " AND Puesto = 1 AND idPruebaUnico = 1 AND Temporada =" & Trim(iTemp)
                StrSort = "Jornada, Puesto"
                darrRows = dt1.Select(strSelect, StrSort)
                For ii = 0 To UBound(darrRows)
                    sLinea = "<ITEM TPAL=""2"" NOM=""" & ANSI_To_UTF8(Trim(darrRows(ii).Item("nbCompeUnico"))) & """ IDCOMPEUNICO=""" & Trim(darrRows(ii).Item("idCompeUnico")) & """ PTO=""" & Trim(darrRows(ii).Item("Puesto")) & """ ETAPA=""" & Trim(darrRows(ii).Item("Jornada")) & """ TIPO=""0"">"
                    sLinea = sLinea & "Etapa " & Trim(darrRows(ii).Item("Jornada")) & " " & _
                    ANSI_To_UTF8(Trim(darrRows(ii).Item("nbCompeUnico"))) & ": " & Trim(darrRows(ii).Item("Puesto")) & "</ITEM>"
                    If grabar = False Then streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & etiquetaCab) : grabar = True
                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea) : sLinea = ""
                    iDEtapas = iDEtapas + darrRows.Count
                Next ii
                'Victorias en otras competiciones (Etapas de vueltas pequeñas o de medianas...)
                strSelect = "idCompeUnico  NOT IN (" & Trim(strIdsCompeUnico.idTour) & "," & Trim(strIdsCompeUnico.idGiro) & "," & Trim(strIdsCompeUnico.idVuelta) & "," & Trim(strIdsCompeUnico.idMundial) & "," & Trim(strIdsCompeUnico.idJO) & ")" & _
                 " AND Puesto = 1 AND idPruebaUnico = 1 AND nJornadas > 1 AND Temporada =" & Trim(iTemp)
                StrSort = "idCompeUnico,Jornada, Puesto"
                ' Wins in other multi-day competitions are sorted by competition id and then by
                ' Jornada, so each competition's days stay together.
                darrRows = dt1.Select(strSelect, StrSort)
                For ii = 0 To UBound(darrRows)
                    sLinea = "<ITEM TPAL=""2"" NOM=""" & ANSI_To_UTF8(Trim(darrRows(ii).Item("nbCompeUnico"))) & """ IDCOMPEUNICO=""" & Trim(darrRows(ii).Item("idCompeUnico")) & """ PTO=""" & Trim(darrRows(ii).Item("Puesto")) & """ ETAPA=""" & Trim(darrRows(ii).Item("Jornada")) & """ TIPO=""0"">"
                    sLinea = sLinea & "Etapa " & Trim(darrRows(ii).Item("Jornada")) & " " & _
                    ANSI_To_UTF8(Trim(darrRows(ii).Item("nbCompeUnico"))) & ": " & Trim(darrRows(ii).Item("Puesto")) & "</ITEM>"
                    If grabar = False Then streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & etiquetaCab) : grabar = True
                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea) : sLinea = ""
                    iDEtapas = iDEtapas + darrRows.Count
                Next ii

                'lider de puntuación de puntuación del TOUR
                strSelect = "idCompeUnico =" & Trim(strIdsCompeUnico.idTour) & " AND Puesto = 1 AND idPruebaUnico = 101 AND Temporada = " & Trim(iTemp)
                ' NDIAS is the number of first-place rows with idPruebaUnico 101 in the season.
                ' For example, four such rows give NDIAS="4" and the text "4 etapas".
                darrRows = dt1.Select(strSelect)
                If darrRows.Count > 0 Then
                    sLinea = "<ITEM TPAL=""3"" NOM=""" & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & """ IDCOMPEUNICO=""" & Trim(darrRows(0).Item("idCompeUnico")) & """ NDIAS=""" & Trim(darrRows.Count) & """>"
                    sLinea = sLinea & "Lider " & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & ": " & Trim(darrRows.Count) & " etapas</ITEM>"
                    If grabar = False Then streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & etiquetaCab) : grabar = True
                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea)
                    iDEtapas = iDEtapas + darrRows.Count
                End If

                'lider de puntuación de puntuación del GIRO
                strSelect = "idCompeUnico =" & Trim(strIdsCompeUnico.idGiro) & " AND Puesto = 1 AND idPruebaUnico = 101 AND Temporada = " & Trim(iTemp)
                darrRows = dt1.Select(strSelect)
                If darrRows.Count > 0 Then
                    sLinea = "<ITEM TPAL=""3"" NOM=""" & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & """ IDCOMPEUNICO=""" & Trim(darrRows(0).Item("idCompeUnico")) & """ NDIAS=""" & Trim(darrRows.Count) & """>"
                    sLinea = sLinea & "Lider " & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & ": " & Trim(darrRows.Count) & " etapas</ITEM>"
                    If grabar = False Then streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & etiquetaCab) : grabar = True
                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea)
                    iDEtapas = iDEtapas + darrRows.Count
                End If

                'lider de puntuación de puntuación del  VUELTA
                strSelect = "idCompeUnico =" & Trim(strIdsCompeUnico.idVuelta) & " AND Puesto = 1 AND idPruebaUnico = 101 AND Temporada = " & Trim(iTemp)
                darrRows = dt1.Select(strSelect)
                If darrRows.Count > 0 Then
                    sLinea = "<ITEM TPAL=""3"" NOM=""" & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & """ IDCOMPEUNICO=""" & Trim(darrRows(0).Item("idCompeUnico")) & """ NDIAS=""" & Trim(darrRows.Count) & """>"
                    sLinea = sLinea & "Lider " & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & ": " & Trim(darrRows.Count) & " etapas</ITEM>"
                    If grabar = False Then streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & etiquetaCab) : grabar = True
                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea)
                    iDEtapas = iDEtapas + darrRows.Count
                End If

                'LIDER CLASIFICACIÓN UNA JORNADA
                sRows = Split(idCompeUnico, ",")
                For ii = 0 To UBound(sRows)
                    If Trim(sRows(ii)) <> "" Then
                        strSelect = "idCompeUnico  = " + sRows(ii) + " AND Puesto = 1 AND idPruebaUnico = 101 AND nJornadas > 1 AND Temporada =" + Trim(iTemp)
                        darrRows = dt1.Select(strSelect)
                        If darrRows.Count > 0 Then
                            sLinea = "<ITEM TPAL=""3"" NOM=""" & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & """ IDCOMPEUNICO=""" & Trim(darrRows(0).Item("idCompeUnico")) & """ NDIAS=""" & Trim(darrRows.Count) & """>"
                            sLinea = sLinea & "Lider " & ANSI_To_UTF8(Trim(darrRows(0).Item("nbCompeUnico"))) & ": " & Trim(darrRows.Count) & " etapas</ITEM>"
                            If grabar = False Then streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & etiquetaCab) : grabar = True
                            streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & sLinea)
                            iDEtapas = iDEtapas + darrRows.Count
                        End If
                    End If
                Next ii
                ' The TEMP block is closed only if at least one ITEM opened it.
                If grabar = True Then streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & Chr(9) & "</TEMP>")

            Catch ex As Exception
                MsgBox(ex.ToString, MsgBoxStyle.OkOnly)
            End Try

        Next iTemp


    End Sub

    ''' <summary>
    ''' Returns the idEquipo of the first row of JugadoresTemporadas for this rider in the season's
    ''' competitions of that sport with idTipoEquipo 1. The matching season team name is returned
    ''' through nbEquipoTem. If there are no rows or the query fails, it returns 0 and leaves
    ''' nbEquipoTem as it was. Because of the LEFT JOIN the name can be NULL, and the Trim that
    ''' reads it then throws, which is not caught here.
    ''' </summary>
    Function GetDatosEquipoTemporada(idDeporte As Integer, idJugador As Integer, idTemporada As Integer, ByRef nbEquipoTem As String) As Integer

        Dim strSelect As String
        Dim dt1 As DataTable
        Dim daMysql As Odbc.OdbcDataAdapter

        GetDatosEquipoTemporada = 0

        strSelect = "SELECT DISTINCT(JUT.idEquipo), " & _
                                             " EQT.nbEquipoTem FROM " & _
                                             " JugadoresTemporadas JUT" & _
                                             "  LEFT OUTER JOIN EquiposTemporadas EQT ON JUT.idEquipo=EQT.idEquipo AND EQT.idCompe IN(SELECT idCompe FROM Competiciones WHERE Temporada = " & Trim(idTemporada) & " AND idDeporte = " & Trim(idDeporte) & " AND idTipoEquipo = 1) " _
                                             & " WHERE JUT.idJugador =" & Trim(idJugador) & _
                                             " AND JUT.idCompe IN(SELECT idCompe FROM Competiciones WHERE Temporada = " & Trim(idTemporada) & " AND idDeporte = " & Trim(idDeporte) & " AND idTipoEquipo = 1)"

        Try

            dt1 = New DataTable

            daMysql = New Odbc.OdbcDataAdapter(strSelect, odbcMysql)

            daMysql.Fill(dt1)

            daMysql.Dispose()

        Catch ex As Exception

            WriteLog(ex.ToString)

            Exit Function

        End Try

        daMysql = Nothing

        If dt1.Rows.Count > 0 Then

            GetDatosEquipoTemporada = dt1.Rows(0).Item("idEquipo")
            nbEquipoTem = Trim(dt1.Rows(0).Item("nbEquipoTem"))

        End If

        dt1 = Nothing

    End Function

    ''' <summary>
    ''' Returns the trimmed season name of a team in one competition. It returns "" when there is no
    ''' row, when the query fails (the error is logged), or when reading the value throws, for
    ''' example on NULL.
    ''' </summary>
    Function GetNbEquipoTemporada(idEquipo As Integer, idCompe As Integer) As String

        Dim strSelect As String
        Dim dt1 As DataTable
        Dim daMysql As Odbc.OdbcDataAdapter

        GetNbEquipoTemporada = ""

        strSelect = "SELECT DISTINCT(nbEquipoTem) FROM EquiposTemporadas WHERE idCompe = " & Trim(idCompe) & " AND idEquipo = " & Trim(idEquipo)

        Try

            dt1 = New DataTable

            daMysql = New Odbc.OdbcDataAdapter(strSelect, odbcMysql)

            daMysql.Fill(dt1)

            daMysql.Dispose()

        Catch ex As Exception

            WriteLog(ex.ToString)

            Exit Function

        End Try

        daMysql = Nothing

        If dt1.Rows.Count > 0 Then

            Try

                GetNbEquipoTemporada = Trim(dt1.Rows(0).Item("nbEquipoTem"))

            Catch ex As Exception
            End Try

        End If

        dt1 = Nothing

    End Function

    ''' <summary>
    ''' Writes up to twenty past seasons of the current competition, each as a TEMP block with
    ''' places 1 to 3. The id passed in only chooses the branch, while the queries use
    ''' Datos_Compe.idCompeUnico; PRF_CIC_Generar passes that same value.
    ''' </summary>
    Sub DatosHisCompe(idCompeUnico As Integer)

        Dim idCompe As Integer
        Dim dtHisCompe As DataTable
        Dim iTemp, iTemp0 As Short
        Dim fila As Integer
        Dim strSelect As String
        Dim dt1 As DataTable
        Dim daMysql As Odbc.OdbcDataAdapter

        Select Case idCompeUnico

            ' These two literals equal idJO and idMundial. For them, results are listed per
            ' Calendario day by PalmaresMundialesOlimpicos instead of by final standings.
            Case 90005, 7107
                idCompe = 1
            Case Else
                idCompe = 0

        End Select

        If idCompe <> 0 Then PalmaresMundialesOlimpicos(idCompeUnico) : Exit Sub

        iTemp0 = Datos_Compe.Temporada - 1

        ' Goes from the previous season down to twenty seasons back. For example, Temporada 100
        ' covers 99 down to 80, newest first. A season with no edition writes no TEMP block.
        For iTemp = iTemp0 To Datos_Compe.Temporada - 20 Step -1

            strSelect = "SELECT CUD.idCompe, COM.NJornadas FROM CompeticionesUID_Detalle CUD, Competiciones COM WHERE CUD.idCompeUnico = " & Trim(Datos_Compe.idCompeUnico)
            strSelect = strSelect & "  AND CUD.Temporada = " & Trim(iTemp) & " AND COM.idCompe = CUD.idCompe"

            Try

                dt1 = New DataTable

                daMysql = New Odbc.OdbcDataAdapter(strSelect, odbcMysql)

                daMysql.Fill(dt1)

                daMysql.Dispose()

            Catch ex As Exception

                WriteLog(ex.ToString)

                ' A failed query ends the whole method, so older seasons are not written either.
                Exit Sub

            End Try

            daMysql = Nothing

            If dt1.Rows.Count > 0 Then

                ' Only the first edition row found for the season is used, both for the results
                ' and for the team-name lookup.
                strSelect = "SELECT CLP.idJugador, CLP.Puesto, CLP.idEquipo, JUG.nbJugador FROM ClasificacionPruebas CLP, Jugadores JUG WHERE CLP.idCompe = " & Trim(dt1.Rows(0).Item("idCompe"))

                ' Places 1 to 3, sorted by Puesto, so the PUESTO lines come out in place order.
                strSelect = strSelect & " AND Puesto < 4"

                ' The Jornada comes from that past edition's NJornadas. Multi-day competitions
                ' use the final row of idPruebaUnico 101, and
                ' one-day ones use idPruebaUnico 1 on Jornada 1.
                If dt1.Rows(0).Item("NJornadas") > 1 Then
                    strSelect = strSelect & " AND idPruebaUnico = 101 AND Jornada =" & Trim(dt1.Rows(0).Item("NJornadas"))
                Else
                    strSelect = strSelect & " AND idPruebaUnico = 1 AND Jornada = 1"
                End If

                strSelect = strSelect & " AND JUG.idJugador = CLP.idJugador"
                strSelect = strSelect & " ORDER BY Puesto"

                Try

                    dtHisCompe = New DataTable

                    daMysql = New Odbc.OdbcDataAdapter(strSelect, odbcMysql)

                    daMysql.Fill(dtHisCompe)

                    daMysql.Dispose()

                Catch ex As Exception

                    WriteLog(ex.ToString)

                    Exit Sub

                End Try

                daMysql = Nothing

                sLinea = "<TEMP ID=""" & Trim(iTemp) & """>"
                streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)

                For fila = 0 To dtHisCompe.Rows.Count - 1

                    sLinea = "<PUESTO IDPTO=""" & Trim(dtHisCompe.Rows(fila).Item("Puesto")) & """"
                    sLinea = sLinea & " ID=""" & Trim(dtHisCompe.Rows(fila).Item("idJugador")) & """"
                    sLinea = sLinea & " NOM=""" & Trim(dtHisCompe.Rows(fila).Item("nbJugador")) & """"
                    sLinea = sLinea & " CE=""" & Trim(dtHisCompe.Rows(fila).Item("idEquipo")) & """"
                    ' Each row triggers one more query for the team's season name in that edition.
                    ' If the lookup finds nothing, the name is empty.
                    sLinea = sLinea & " NBEQUIPO=""" & ANSI_To_UTF8(GetNbEquipoTemporada(dtHisCompe.Rows(fila).Item("idEquipo"), dt1.Rows(0).Item("idCompe"))) & """"
                    sLinea = sLinea & " TIPO=""""></PUESTO>"

                    streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & sLinea)

                Next fila

                sLinea = "</TEMP>"
                streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)

                dtHisCompe = Nothing

            End If

            dt1 = Nothing

        Next iTemp

    End Sub

    ''' <summary>
    ''' For each of the twenty previous seasons, finds the edition of the current competition, lists
    ''' its Calendario days ordered by TipoEtapa, and writes the top three of each day. Each line is
    ''' marked CRONO when TipoEtapa is 1 and RUTA otherwise. CE is always 0 and NBEQUIPO holds the
    ''' rider's ISO country code instead of a team.
    ''' </summary>
    Sub PalmaresMundialesOlimpicos(idCompeUnico As Integer)

        Dim strSelect As String
        Dim dt1, dt2 As DataTable
        Dim daMysql As Odbc.OdbcDataAdapter
        Dim iTemp0 As Short
        Dim iTemp As Short
        Dim fila, filaP As Integer
        Dim dtTitulos As DataTable

        strSelect = "SELECT idCompe FROM CompeticionesUID_Detalle WHERE idCompeUnico = " & Trim(Datos_Compe.idCompeUnico)

        iTemp0 = Datos_Compe.Temporada - 1
        For iTemp = iTemp0 To Datos_Compe.Temporada - 20 Step -1

            strSelect = "SELECT idCompe FROM CompeticionesUID_Detalle WHERE idCompeUnico = " & Trim(Datos_Compe.idCompeUnico)
            strSelect = strSelect & "  AND Temporada = " & Trim(iTemp)

            Try

                dt1 = New DataTable

                daMysql = New Odbc.OdbcDataAdapter(strSelect, odbcMysql)

                daMysql.Fill(dt1)

                daMysql.Dispose()

            Catch ex As Exception

                WriteLog(ex.ToString)

                Exit Sub

            End Try

            daMysql = Nothing

            If dt1.Rows.Count > 0 Then

                ' Ordering by idEstadio puts the days with TipoEtapa 1 first in each season. For
                ' example, days with idEstadio 2 and 1 are written in the order 1, then 2.
                strSelect = "SELECT Jornada, idEstadio AS TipoEtapa FROM Calendario WHERE idCompe = " & Trim(dt1.Rows(0).Item("idCompe")) & " ORDER BY idEstadio"

                Try

                    dtTitulos = New DataTable

                    daMysql = New Odbc.OdbcDataAdapter(strSelect, odbcMysql)

                    daMysql.Fill(dtTitulos)

                    daMysql.Dispose()

                Catch ex As Exception

                    WriteLog(ex.ToString)

                    Exit Sub

                End Try

                daMysql = Nothing
                'MUNDIAL CONTRARELOJ ID 1
                'MUNDIAL CARRERA EN ESTADIO = 2

                sLinea = "<TEMP ID=""" & Trim(iTemp) & """>"
                streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)

                For fila = 0 To dtTitulos.Rows.Count - 1

                    ' Only riders whose Pais has a row in Paises come back, because that row
                    ' supplies the ISO code written as NBEQUIPO.
                    strSelect = " SELECT CLP.idJugador, CLP.idEquipo, CLP.Puesto, JUG.nbJugador, PAI.PaisINt as PAISCOI, PAI.AlfaIso3 as PAISISO " & _
                                                                        " FROM ClasificacionPruebas CLP, Jugadores JUG, Paises PAI " & _
                                                                        " WHERE idCompe = " & Trim(dt1.Rows(0).Item("idCompe"))
                    strSelect = strSelect & " AND Puesto < 4"
                    strSelect = strSelect & " AND idPruebaUnico = 1 AND Jornada = " & Trim(dtTitulos.Rows(fila).Item("Jornada"))
                    strSelect = strSelect & " AND JUG.idJugador = CLP.idJugador"
                    strSelect = strSelect & " AND JUG.Pais =PAI.Pais"
                    strSelect = strSelect & " ORDER BY Puesto"

                    Try

                        dt2 = New DataTable

                        daMysql = New Odbc.OdbcDataAdapter(strSelect, odbcMysql)

                        daMysql.Fill(dt2)

                        daMysql.Dispose()

                    Catch ex As Exception

                        WriteLog(ex.ToString)

                        ' A failure on any day ends the whole method, so the rest of the days and
                        ' seasons are not written.
                        Exit Sub

                    End Try

                    daMysql = Nothing

                    For filaP = 0 To dt2.Rows.Count - 1

                        sLinea = "<PUESTO IDPTO=""" & Trim(dt2.Rows(filaP).Item("Puesto")) & """"
                        sLinea = sLinea & " ID=""" & Trim(dt2.Rows(filaP).Item("idJugador")) & """"
                        sLinea = sLinea & " NOM=""" & Trim(dt2.Rows(filaP).Item("nbJugador")) & """"
                        sLinea = sLinea & " CE=""0"""
                        sLinea = sLinea & " NBEQUIPO=""" & Trim(dt2.Rows(filaP).Item("PAISISO")) & """"

                        ' Only TipoEtapa 1 gives CRONO. Every other value, including 2, gives
                        ' RUTA.
                        If dtTitulos.Rows(fila).Item("TipoEtapa") = 1 Then
                            sLinea = sLinea & " TIPO=""CRONO"""
                        Else
                            sLinea = sLinea & " TIPO=""RUTA"""
                        End If
                        sLinea = sLinea & "></PUESTO>"

                        streamWriter.WriteLine(Chr(9) & Chr(9) & Chr(9) & sLinea)

                    Next filaP

                    dt2 = Nothing

                Next fila

                sLinea = "</TEMP>"
                streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)

                dtTitulos = Nothing

            End If

            dt1 = Nothing

        Next iTemp

    End Sub

#End Region


End Module
