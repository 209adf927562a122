' Writes one match as an XML file from MySQL tables read over odbcMysql, checks its nodes, then
' registers it for remote sending or copies it to the online folder. PB3_Generar reads the
' Calendario row chosen by Datos_Param and writes a DG header. For the home team and then the away
' team it writes a stats element with one child per player, then inning scores for sports 3 and
' 103, then a legend. PB3_Sacar_Campos_Estadisticas refills the module-wide tables
' t_Columnas_Equipos, t_Columnas_Jugadores and t_Columnas_Leyenda, which decide the queried
' columns and written attributes. Datos_Param, Datos_Compe, Datos_DLL and the connection must be
' ready first.
Imports System.IO
Imports System.Text
Imports System
Module Mdl_Xml_PB3

    ''' <summary>
    ''' Forwards to PB3_Generar, passing sMensaje by reference so the caller gets the same error
    ''' text and the same Short status code.
    ''' </summary>
    Public Function PB3_Preparar(ByRef sMensaje As String) As Short
        Return PB3_Generar(sMensaje)
    End Function

    ''' <summary>
    ''' Builds one match XML file, checks it and publishes or queues it. Returns 0 on success, -2005
    ''' when the match is not in Calendario, -9999 when the node check fails, -2003 when the copy
    ''' fails, -3000 on any other exception, or the non-zero result of
    ''' SalvarFicheroAEnviar. sMensaje carries the error text.
    ''' </summary>
    Public Function PB3_Generar(ByRef sMensaje As String) As Short
        ' Err_No stays 0 unless a failure path sets it; every GoTo salida returns its current
        ' value.
        Dim Err_No As Short = 0
        Dim sSQL As String

        Dim adoPartidos As Data.DataTable
        Dim adoJugadores As Data.DataTable
        Dim adoRound As Data.DataTable

        Dim adoAux As Data.Odbc.OdbcDataAdapter

        ' IFNULL gives nbEstadio an empty string when the LEFT OUTER JOIN finds no stadium, so the
        ' Est attribute later trims a string rather than DBNull. Only row 0 of the result is used
        ' below.
        sSQL = "SELECT CAL.*"
        sSQL = sSQL & ", IFNULL(nbEstadio,'') as nbEstadio"
        sSQL = sSQL & " FROM Calendario CAL"
        sSQL = sSQL & " LEFT OUTER JOIN Estadios     EST ON EST.idEstadio = CAL.idEstadio"
        sSQL = sSQL & " WHERE idCompe = " & Datos_Param.iCom.ToString
        sSQL = sSQL & "   AND idCal = " & Datos_Param.idCal.ToString


        adoPartidos = New Data.DataTable
        ' A failure of this first query returns -3000 directly, before any file is opened.
        Try
            adoAux = New Data.Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            adoAux.Fill(adoPartidos)
            adoAux.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            sMensaje = ex.ToString
            Return -3000
        End Try

        adoAux = Nothing

        ' No calendar row means no file is created at all.
        If adoPartidos.Rows.Count = 0 Then
            sMensaje = "NO EXISTE PARTIDO EN CALENDARIO ID=" & Datos_Param.idCal.ToString
            Err_No = -2005
            GoTo salida
        End If

        ' Team data for both sides is kept in module-level fields; the coach names, coach ids and
        ' abbreviations written in the DG element come from them.
        str_Datos_Equipo_Loc = Get_Datos_Equipos(adoPartidos.Rows(0).Item("idLoc"))
        str_Datos_Equipo_Vis = Get_Datos_Equipos(adoPartidos.Rows(0).Item("idVis"))

        ' The name is TipoXml, then the zero-padded competition, phase, matchday, home id and away
        ' id joined by underscores. Example: TipoXml X, iCom 7, CodFase 1, Jornada 12, idLoc 45
        ' and idVis 301 give X_00007_01_12_00045_00301.Xml. Padding only widens, so Jornada 123
        ' stays 123.
        sFichero_XML = Datos_DLL.TipoXml & "_"
        sFichero_XML = sFichero_XML & String.Format("{0:00000}", Datos_Param.iCom) & "_"
        sFichero_XML = sFichero_XML & String.Format("{0:00}", adoPartidos.Rows(0).Item("CodFase")) & "_"
        sFichero_XML = sFichero_XML & String.Format("{0:00}", adoPartidos.Rows(0).Item("Jornada")) & "_"
        sFichero_XML = sFichero_XML & String.Format("{0:00000}", adoPartidos.Rows(0).Item("idLoc")) & "_"
        sFichero_XML = sFichero_XML & String.Format("{0:00000}", adoPartidos.Rows(0).Item("idVis"))

        Dim Directorio_Fecha As String

        sFichero_XML = sFichero_XML & ".Xml"

        ' Files go into one subfolder per competition, named by the five-digit iCom followed by a
        ' backslash.
        Directorio_Fecha = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

        ' Append is False, so a rerun for the same match overwrites the earlier file. StreamWriter
        ' does not create folders, so Unidad_Almacen plus Directorio_Fecha must already exist.
        streamWriter = New System.IO.StreamWriter(Datos_DLL.Unidad_Almacen & Directorio_Fecha & sFichero_XML, False, System.Text.Encoding.UTF8)

        Try

            streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
            streamWriter.WriteLine("<Partido>")

            ' DATOS DE COMPETICION + PARTIDO

            sLinea = "<DG ID=""" & String.Format("{0:00000}", Datos_Param.iCom) & """"

            ' Free-text values such as names pass through ANSI_To_UTF8 before being placed between
            ' quotes; numeric ids and codes are only trimmed.
            sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Datos_Compe.nbCompe) & """"

            sLinea = sLinea & " DEP=""" & Trim(Datos_Compe.idDeporte) & """"
            sLinea = sLinea & " TCOM=""" & Trim(Datos_Compe.idTipoCompe) & """"

            sLinea = sLinea & " IDPAR=""" & Trim(adoPartidos.Rows(0).Item("idCal")) & """"
            sLinea = sLinea & " EL=""" & ANSI_To_UTF8(Trim(adoPartidos.Rows(0).Item("nbLoc"))) & """"
            sLinea = sLinea & " CL=""" & String.Format("{0:00000}", adoPartidos.Rows(0).Item("idLoc")) & """"
            sLinea = sLinea & " EV=""" & ANSI_To_UTF8(Trim(adoPartidos.Rows(0).Item("nbVis"))) & """"
            sLinea = sLinea & " CV=""" & String.Format("{0:00000}", adoPartidos.Rows(0).Item("idVis")) & """"

            ' The competition type decides the round attributes. Type 1 writes Jn with an empty Fa
            ' and a single-space Gr. Types 2, 6 and 11 add the two-digit CodFase and the
            ' upper-cased group, or a single space when Grupo is NULL. Any other type writes none
            ' of Jn, Fa or Gr.
            Select Case Datos_Compe.idTipoCompe
                Case 1
                    sLinea = sLinea & " Jn=""" & Trim(adoPartidos.Rows(0).Item("Jornada")) & """"
                    sLinea = sLinea & " Fa="""""
                    sLinea = sLinea & " Gr="" """
                Case 2, 6, 11
                    sLinea = sLinea & " Jn=""" & Trim(adoPartidos.Rows(0).Item("Jornada")) & """"
                    sLinea = sLinea & " Fa=""" & Format(adoPartidos.Rows(0).Item("CodFase"), "00") & """"

                    If IsDBNull(adoPartidos.Rows(0).Item("Grupo")) Then
                        sLinea = sLinea & " Gr="" """
                    Else
                        sLinea = sLinea & " Gr=""" & (UCase(Trim(adoPartidos.Rows(0).Item("Grupo")))) & """"
                    End If

            End Select


            ' Fecha is read as eight characters in yyyymmdd order and Hora as hhmm. Mid slices
            ' them, so Hora 2045 becomes 20:45 and Fecha 12345678 becomes 1234/56/78.
            sLinea = sLinea & " Fch=""" & Mid(adoPartidos.Rows(0).Item("Fecha"), 1, 4) & "/" & Mid(adoPartidos.Rows(0).Item("Fecha"), 5, 2) & "/" & Mid(adoPartidos.Rows(0).Item("Fecha"), 7, 2) & """"
            sLinea = sLinea & "  HO=""" & Mid(adoPartidos.Rows(0).Item("Hora"), 1, 2) & ":" & Mid(adoPartidos.Rows(0).Item("Hora"), 3, 2) & """"
            sLinea = sLinea & " EP=""7"""

            sLinea = sLinea & " GL=""" & Trim(adoPartidos.Rows(0).Item("ResLoc")) & """"
            sLinea = sLinea & " GV=""" & Trim(adoPartidos.Rows(0).Item("ResVis")) & """"

            ' Sports 3 and 103 carry no PL or PV attributes; every other sport writes the PenLoc
            ' and PenVis columns.
            Select Case Datos_Compe.idDeporte
                Case 3, 103

                Case Else
                    sLinea = sLinea & " PL=""" & Trim(adoPartidos.Rows(0).Item("PenLoc")) & """"
                    sLinea = sLinea & " PV=""" & Trim(adoPartidos.Rows(0).Item("PenVis")) & """"
            End Select

            sLinea = sLinea & " TEQU=""" & Trim(Datos_Compe.idTipoEquipo) & """"
            sLinea = sLinea & " CORL=""" & Trim(str_Datos_Equipo_Loc.abrEquipo) & """"
            sLinea = sLinea & " CORV=""" & Trim(str_Datos_Equipo_Vis.abrEquipo) & """"
            sLinea = sLinea & " Est=""" & ANSI_To_UTF8(Trim(adoPartidos.Rows(0).Item("nbEstadio"))) & """"
            sLinea = sLinea & " NES=""" & Trim(adoPartidos.Rows(0).Item("idEstadio")) & """"

            sLinea = sLinea & " EnL=""" & ANSI_To_UTF8(str_Datos_Equipo_Loc.nbEntrenador) & """"
            sLinea = sLinea & " EnV=""" & ANSI_To_UTF8(str_Datos_Equipo_Vis.nbEntrenador) & """"
            sLinea = sLinea & " CEnL=""" & Trim(str_Datos_Equipo_Loc.idEntrenador) & """"
            sLinea = sLinea & " CEnV=""" & Trim(str_Datos_Equipo_Vis.idEntrenador) & """"

            sLinea = sLinea & " FN=""" & sFichero_XML & """"
            sLinea = sLinea & " FG=""" & sFichero_XML & """"
            ' TS is the local clock at writing time as yyyyMMddHHmmss; the date and the time of
            ' day are read separately from Today and TimeOfDay.
            sLinea = sLinea & " TS="""

            sLinea = sLinea & String.Format("{0:0000}", Year(Today))
            sLinea = sLinea & String.Format("{0:00}", Month(Today))
            sLinea = sLinea & String.Format("{0:00}", Day(Today))

            sLinea = sLinea & String.Format("{0:00}", Hour(TimeOfDay))
            sLinea = sLinea & String.Format("{0:00}", Minute(TimeOfDay))
            sLinea = sLinea & String.Format("{0:00}", Second(TimeOfDay))

            sLinea = sLinea & """"

            sLinea = sLinea & "></DG>"
            streamWriter.WriteLine(vbTab & sLinea)


            ' strDatosEnvio is cleared before being refilled, so no field from an earlier match
            ' carries over into this one.
            ResetStrArchivoEnviar()
            strDatosEnvio.SiglasServicio = Datos_DLL.TipoXml
            strDatosEnvio.nbServicio = sFichero_XML

            strDatosEnvio.SiglasServicioEnHeader = Datos_DLL.TipoXml
            strDatosEnvio.idCompe = Datos_Compe.idCompe
            strDatosEnvio.idCompeUnico = Datos_Compe.idCompeUnico
            strDatosEnvio.idTemp = Datos_Compe.Temporada
            strDatosEnvio.idDep = Datos_Compe.idDeporte
            strDatosEnvio.idLoc = adoPartidos.Rows(0).Item("idLoc")
            strDatosEnvio.idVis = adoPartidos.Rows(0).Item("idVis")
            strDatosEnvio.idTabla = 0
            strDatosEnvio.FG = sFichero_XML
            strDatosEnvio.FN = sFichero_XML

            ' ValdeGameId joins the trimmed idCompe and idCal with no separator, so idCompe 12
            ' with idCal 345 gives 12345.
            strDatosEnvio.ValdeGameId = Trim(Datos_Compe.idCompe) & Trim(adoPartidos.Rows(0).Item("idCal"))
            strDatosEnvio.ValdeMatchDay = Trim(adoPartidos.Rows(0).Item("Jornada"))


            ' DATOS DE LOS DOS EQUIPOS

            PB3_Sacar_Campos_Estadisticas()


            ' Pass 1 writes EquipoLocal and pass 2 writes EquipoVisitante; both rely on the column
            ' tables that PB3_Sacar_Campos_Estadisticas has just refilled for the current sport.
            For v As Short = 1 To 2

                Select Case v

                    Case 1

                        sLinea = "<EquipoLocal "

                        sLinea = sLinea & " Nb=""" & ANSI_To_UTF8(Trim(adoPartidos.Rows(0).Item("nbLoc"))) & """"
                        sLinea = sLinea & " CE=""" & String.Format("{0:00000}", adoPartidos.Rows(0).Item("idLoc")) & """"

                        sSQL = "SELECT idEquipo "

                        ' Each configured stats column becomes IFNULL(column, 0) aliased to its
                        ' attrPB3 name, so values are read back by attribute name and NULL
                        ' statistics come out as 0. The loop stops at the first blank Columna.
                        For i = 1 To 99
                            If Trim(t_Columnas_Equipos(i).Columna) = "" Then Exit For
                            sSQL = sSQL & ",  IFNULL(" & Trim(t_Columnas_Equipos(i).Columna) & ", 0) as " & Trim(t_Columnas_Equipos(i).attrPB3)
                        Next

                        sSQL = sSQL & " FROM Estadisticas_OD_Equipos_Partidos"

                        sSQL = sSQL & " WHERE idCompe  = " & Datos_Param.iCom.ToString
                        sSQL = sSQL & "   AND idCal    = " & Datos_Param.idCal.ToString
                        sSQL = sSQL & "   AND idEquipo = " & adoPartidos.Rows(0).Item("idLoc").ToString

                    Case 2

                        sLinea = "<EquipoVisitante "

                        sLinea = sLinea & " Nb=""" & ANSI_To_UTF8(Trim(adoPartidos.Rows(0).Item("nbVis"))) & """"
                        sLinea = sLinea & " CE=""" & String.Format("{0:00000}", adoPartidos.Rows(0).Item("idVis")) & """"

                        sSQL = "SELECT idEquipo "

                        For i = 1 To 99
                            If Trim(t_Columnas_Equipos(i).Columna) = "" Then Exit For
                            sSQL = sSQL & ",  IFNULL(" & Trim(t_Columnas_Equipos(i).Columna) & ", 0) as " & Trim(t_Columnas_Equipos(i).attrPB3)
                        Next

                        sSQL = sSQL & " FROM Estadisticas_OD_Equipos_Partidos"

                        sSQL = sSQL & " WHERE idCompe  = " & Datos_Param.iCom.ToString
                        sSQL = sSQL & "   AND idCal    = " & Datos_Param.idCal.ToString
                        ' Identical to the home-team query except for the team id.
                        sSQL = sSQL & "   AND idEquipo = " & adoPartidos.Rows(0).Item("idVis").ToString

                End Select


                ' A failure of this query is logged and rethrown; the outer Catch then closes the
                ' writer and returns -3000.
                adoRound = New Data.DataTable
                Try
                    adoAux = New Data.Odbc.OdbcDataAdapter(sSQL, odbcMysql)
                    adoAux.Fill(adoRound)
                    adoAux.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Throw
                End Try

                adoAux = Nothing

                ' With no stats row the team element is still written, carrying only Nb and CE.
                If adoRound.Rows.Count > 0 Then

                    For i As Integer = 1 To 99
                        If Trim(t_Columnas_Equipos(i).Columna) = "" Then Exit For
                        ' Math.Round with no digit count rounds to a whole number and sends halves
                        ' to the even neighbour, so 2.5 is written as 2 and 3.5 as 4.
                        Dim dValor As Decimal = Math.Round(adoRound.Rows(0).Item(t_Columnas_Equipos(i).attrPB3))
                        sLinea = sLinea & " " & Trim(t_Columnas_Equipos(i).attrPB3) & "="""
                        sLinea = sLinea & Trim(dValor)
                        sLinea = sLinea & """"
                    Next

                End If

                sLinea = sLinea & ">"
                streamWriter.WriteLine(vbTab & sLinea)

                ' Miro los Incidencias de Equipo
                '---------------------------------

                sSQL = "SELECT EST.idJugador "
                sSQL = sSQL & ", nbJugador"

                ' For sports 3 and 103 the position comes from idDemarcacion, aliased to
                ' idTipoJugador so that the Pst attribute below reads one column name for every
                ' sport.
                Select Case Datos_Compe.idDeporte
                    Case 3, 103
                        sSQL = sSQL & ", idDemarcacion as idTipoJugador"
                    Case Else
                        sSQL = sSQL & ", idTipoJugador"
                End Select

                For i As Integer = 1 To 99
                    If Trim(t_Columnas_Jugadores(i).Columna) = "" Then Exit For
                    sSQL = sSQL & ",  IFNULL(" & Trim(t_Columnas_Jugadores(i).Columna) & ", 0) as " & Trim(t_Columnas_Jugadores(i).attrPB3)
                Next

                sSQL = sSQL & " FROM Estadisticas_OD_Jugadores_Partidos EST"
                sSQL = sSQL & " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador = EST.idJugador"

                sSQL = sSQL & " WHERE EST.idCompe  = " & Datos_Param.iCom.ToString
                sSQL = sSQL & "   AND EST.idCal    = " & Datos_Param.idCal.ToString
                ' Players are looked up by the id of the team written in this pass, whether or not
                ' it has a row in Estadisticas_OD_Equipos_Partidos.
                sSQL = sSQL & "   AND EST.idEquipo = " & Trim(If(v = 1, adoPartidos.Rows(0).Item("idLoc"), adoPartidos.Rows(0).Item("idVis")))


                ' Rows whose idJugador is zero or negative are left out of the player list.
                sSQL = sSQL & "   AND EST.idJugador > 0 "
                ' EN PARTIDOS PB3 SACO TODOS LOS JUGADORES QUE HAYAN REGISTRADO ALGO EN CADA PARTIDO, PASE LO QUE PASE


                adoJugadores = New Data.DataTable
                Try
                    adoAux = New Data.Odbc.OdbcDataAdapter(sSQL, odbcMysql)
                    adoAux.Fill(adoJugadores)
                    adoAux.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Throw
                End Try

                adoAux = Nothing

                ' Players are written in the order the database returns them, since the query has
                ' no ORDER BY; an empty result leaves the team element with no Jugador children.
                For z = 0 To adoJugadores.Rows.Count - 1

                    sLinea = "<Jugador NID=""" & Trim(adoJugadores.Rows(z).Item("idJugador")) & """"
                    sLinea = sLinea & " Nb=""" & ANSI_To_UTF8(Trim(adoJugadores.Rows(z).Item("nbJugador"))) & """"
                    sLinea = sLinea & " Pst=""" & Trim(adoJugadores.Rows(z).Item("idTipoJugador")) & """"

                    For i As Integer = 1 To 99
                        If Trim(t_Columnas_Jugadores(i).Columna) = "" Then Exit For
                        sLinea = sLinea & " " & Trim(t_Columnas_Jugadores(i).attrPB3) & "="""
                        ' The query wraps each column in IFNULL(..., 0), so every value arrives as
                        ' a number and is rounded the same way as the team values.
                        Dim dValor As Decimal = Math.Round(adoJugadores.Rows(z).Item(t_Columnas_Jugadores(i).attrPB3))
                        If Not IsDBNull(adoJugadores.Rows(z).Item(t_Columnas_Jugadores(i).attrPB3)) Then
                            sLinea = sLinea & Trim(dValor)
                        Else
                            sLinea = sLinea & ""
                        End If
                        sLinea = sLinea & """"
                    Next

                    sLinea = sLinea & "></Jugador>"
                    streamWriter.WriteLine(vbTab & vbTab & sLinea)

                Next z

                adoJugadores = Nothing

                ' The closing tag is chosen by the same pass number as the opening tag, so each
                ' team element is closed by its matching tag.
                Select Case v

                    Case 1
                        sLinea = "</EquipoLocal>"

                    Case 2
                        sLinea = "</EquipoVisitante>"

                End Select
                streamWriter.WriteLine(vbTab & sLinea)

                adoRound = Nothing

            Next v


            ' RCTOS

            Select Case Datos_Compe.idDeporte
                Case 3, 103

                    sLinea = "<RCTOS>"
                    streamWriter.WriteLine(vbTab & sLinea)

                    ' nUltima ends as the highest inning from 1 to 9 in which either side's score
                    ' is non-zero. Example: ResL3 = 2 and ResV5 = 1, with all other innings 0,
                    ' give nUltima 5, so innings 1 to 5 are written. If all scores are 0, RCTOS is
                    ' written empty.
                    Dim nUltima As Short = 0
                    For z As Short = 1 To 9
                        If adoPartidos.Rows(0).Item("ResL" & Trim(z)) <> 0 Or adoPartidos.Rows(0).Item("ResV" & Trim(z)) <> 0 Then nUltima = z
                    Next

                    For z As Short = 1 To 9
                        ' Innings ResL1..ResL9 / ResV1..ResV9 are written in order, up to the last
                        ' inning where either side scored. Any later innings are not
                        ' written.
                        If z > nUltima Then Exit For
                        sLinea = "<RC ID=""" & Trim(z) & """"
                        sLinea = sLinea & " MLC=""" & Trim(adoPartidos.Rows(0).Item("ResL" & Trim(z))) & """"
                        sLinea = sLinea & " MVC=""" & Trim(adoPartidos.Rows(0).Item("ResV" & Trim(z))) & """"
                        sLinea = sLinea & "></RC>"
                        streamWriter.WriteLine(vbTab & vbTab & sLinea)
                    Next

                    sLinea = "</RCTOS>"
                    streamWriter.WriteLine(vbTab & sLinea)

            End Select

            adoPartidos = Nothing


            streamWriter.WriteLine(vbTab & "<Leyenda>")

            ' The legend pairs each attribute name with its description and stops at the first
            ' blank attrPB3 left by PB3_Sacar_Campos_Estadisticas.
            For i As Integer = 1 To 99
                If Trim(t_Columnas_Leyenda(i).attrPB3) = "" Then Exit For
                sLinea = "<ATTR NOM=""" & Trim(t_Columnas_Leyenda(i).attrPB3) & """"
                sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(t_Columnas_Leyenda(i).Descripcion)) & """"
                sLinea = sLinea & "></ATTR>"
                streamWriter.WriteLine(vbTab & vbTab & sLinea)
            Next

            streamWriter.WriteLine(vbTab & "</Leyenda>")

            streamWriter.WriteLine("</Partido>")

            ' The writer is flushed, closed and cleared before the node check, so
            ' Comprobar_Nodos_Xml reads the complete file from disk.
            streamWriter.Flush()
            streamWriter.Close()
            streamWriter = Nothing

            ' A non-empty returned message counts as a failed check and becomes -9999; the written
            ' file is left in the storage folder.
            sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & Directorio_Fecha & sFichero_XML, "<MIRARIX>,<DG,<Paises,<PAIS,<Teles,<TELE,<CatAgencia,<CAT,<TimeZones,<TZ")

            If sMensaje <> "" Then
                Err_No = -9999
                GoTo salida
            End If


            ' When Directorio_OnLine contains REMOTO in any letter case, the file is registered
            ' through SalvarFicheroAEnviar instead of being copied.
            If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then

                Dim nResultado As Integer = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & Directorio_Fecha & sFichero_XML, sMensaje)

                If nResultado <> 0 Then
                    sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & Directorio_Fecha & sFichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                    ' CShort throws if the result lies outside the Short range; that exception is
                    ' caught below and turned into -3000.
                    Err_No = CShort(nResultado)
                    GoTo salida
                End If

                ' bErrorGenerando is set False only after a successful register or copy; nothing
                ' in this routine sets it True.
                bErrorGenerando = False

            Else

                Try
                    ' A copy failure returns -2003 and keeps the generated file in the storage
                    ' folder.
                    FileCopy(Datos_DLL.Unidad_Almacen & Directorio_Fecha & sFichero_XML, Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML)
                    bErrorGenerando = False
                Catch ex As Exception
                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & Directorio_Fecha & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                    Err_No = -2003
                    GoTo salida
                End Try

            End If


        Catch ex As Exception
            ' Exceptions rethrown by the inner queries and by PB3_Sacar_Campos_Estadisticas end
            ' here. The writer is closed if it is still open, and any partly written file stays on
            ' disk.
            Err_No = -3000
            sMensaje = ex.ToString
            If streamWriter IsNot Nothing Then
                streamWriter.Close()
                streamWriter = Nothing
            End If
        End Try


salida:
        Return Err_No

    End Function

    ''' <summary>
    ''' Loads three tables from ClasificacionesXmlCampos for the current sport: team columns
    ''' (idTipoProtagonista 2), player columns (6) and a legend covering both. Each query skips a
    ''' blank attrPB3 and column C001.
    ''' </summary>
    Public Sub PB3_Sacar_Campos_Estadisticas()

        Dim adoEstadisticas As Data.DataTable
        Dim i As Short

        Dim sSQL As String

        ' ORDER BY attrPB3 fixes the order in which the statistic attributes appear in each team
        ' element.
        sSQL = "SELECT * FROM ClasificacionesXmlCampos"

        sSQL = sSQL & " WHERE idDeporte = " & Datos_Compe.idDeporte.ToString
        sSQL = sSQL & "   AND idTipoProtagonista = 2"
        sSQL = sSQL & "   AND attrPB3 NOT IN('')"
        sSQL = sSQL & "   AND Columna NOT IN ('C001')"

        sSQL = sSQL & " ORDER BY attrPB3 "

        Dim adoAux As Data.Odbc.OdbcDataAdapter

        adoEstadisticas = New Data.DataTable
        Try
            adoAux = New Data.Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            adoAux.Fill(adoEstadisticas)
            adoAux.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Throw
        End Try

        adoAux = Nothing

        ' Entries are filled from index 1, and index 0 is never used. With at most 99 rows, the
        ' first unused slot keeps its blank Columna and ends the readers' loops. A 100th row would
        ' index past the upper bound of 99 and throw.
        i = 0

        ' When the query returns no rows the table is reset to empty.
        If adoEstadisticas.Rows.Count > 0 Then
            ' ReDim without Preserve discards whatever an earlier call stored, so columns from a
            ' previous sport never remain.
            ReDim t_Columnas_Equipos(99)

            For z As Short = 0 To 99
                t_Columnas_Equipos(z).Columna = ""
            Next

            For z = 0 To adoEstadisticas.Rows.Count - 1
                i = i + 1
                t_Columnas_Equipos(i).Columna = adoEstadisticas.Rows(z).Item("Columna")
                t_Columnas_Equipos(i).attrPB3 = adoEstadisticas.Rows(z).Item("attrPB3")
            Next z

        Else
            ' Here the Columna fields are not set to an empty string. The readers still stop at
            ' once, because Strings.Trim turns Nothing into an empty string.
            ReDim t_Columnas_Equipos(99)
        End If

        adoEstadisticas = Nothing

        sSQL = "SELECT * FROM ClasificacionesXmlCampos"

        sSQL = sSQL & " WHERE idDeporte = " & Datos_Compe.idDeporte.ToString
        ' Same query for player columns (idTipoProtagonista 6), filling t_Columnas_Jugadores by
        ' the same rules as the team table.
        sSQL = sSQL & "   AND idTipoProtagonista = 6"
        sSQL = sSQL & "   AND attrPB3 NOT IN('')"
        sSQL = sSQL & "   AND Columna NOT IN ('C001')"

        sSQL = sSQL & " ORDER BY attrPB3 "

        i = 0

        adoEstadisticas = New Data.DataTable
        Try
            adoAux = New Data.Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            adoAux.Fill(adoEstadisticas)
            adoAux.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Throw
        End Try

        adoAux = Nothing

        If adoEstadisticas.Rows.Count > 0 Then
            ReDim t_Columnas_Jugadores(99)

            For z As Short = 0 To 99
                t_Columnas_Jugadores(z).Columna = ""
            Next

            For z = 0 To adoEstadisticas.Rows.Count - 1
                i = i + 1
                t_Columnas_Jugadores(i).Columna = adoEstadisticas.Rows(z).Item("Columna")
                t_Columnas_Jugadores(i).attrPB3 = adoEstadisticas.Rows(z).Item("attrPB3")
            Next z

        Else
            ReDim t_Columnas_Jugadores(99)
        End If

        adoEstadisticas = Nothing


        ' DISTINCT applies to the attrPB3 and nbDescri pair. An attribute shared by teams and
        ' players therefore appears once when both rows carry the same description, and once per
        ' description otherwise.
        sSQL = "SELECT DISTINCT attrPB3, nbDescri FROM ClasificacionesXmlCampos"

        sSQL = sSQL & " WHERE idDeporte = " & Datos_Compe.idDeporte.ToString
        sSQL = sSQL & "   AND idTipoProtagonista IN(2, 6)"
        sSQL = sSQL & "   AND attrPB3 NOT IN('')"
        sSQL = sSQL & "   AND Columna NOT IN ('C001')"

        sSQL = sSQL & " ORDER BY 1 "

        adoEstadisticas = New Data.DataTable
        Try
            adoAux = New Data.Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            adoAux.Fill(adoEstadisticas)
            adoAux.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Throw
        End Try

        adoAux = Nothing

        i = 0

        ' Filled like the column tables, but the terminator here is a blank attrPB3, which is the
        ' field the legend loop in PB3_Generar checks.
        If adoEstadisticas.Rows.Count > 0 Then
            ReDim t_Columnas_Leyenda(99)

            For z As Short = 0 To 99
                t_Columnas_Leyenda(z).attrPB3 = ""
            Next

            For z = 0 To adoEstadisticas.Rows.Count - 1
                i = i + 1
                t_Columnas_Leyenda(i).attrPB3 = adoEstadisticas.Rows(z).Item("attrPB3")
                t_Columnas_Leyenda(i).Descripcion = adoEstadisticas.Rows(z).Item("nbDescri")
            Next z

        Else
            ReDim t_Columnas_Leyenda(99)
        End If

        adoEstadisticas = Nothing

    End Sub

End Module
