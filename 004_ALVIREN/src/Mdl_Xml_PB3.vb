''' <summary>
''' Builds one XML file describing a single match and then publishes it. PB3_Generar reads the match
''' row for Datos_Param.iCom and Datos_Param.idCal. It then calls PB3_Sacar_Campos_Estadisticas to
''' fill the shared arrays t_Columnas_Equipos, t_Columnas_Jugadores and t_Columnas_Leyenda, and
''' writes a DG header, a local and a visiting team element each holding its players, optional
''' partial scores and a legend. After the file is closed and passes Comprobar_Nodos_Xml, it is
''' either registered through SalvarFicheroAEnviar or copied to the online folder, depending on
''' whether Directorio_OnLine contains REMOTO. The writer, SQL text, file name and line buffer are
''' module-level variables shared by these steps, and failures come back as negative Int16 codes
''' with text in sMensaje.
''' </summary>
Module Mdl_Xml_PB3

    ''' <summary>
    ''' Passes sMensaje through by reference and returns PB3_Generar's code unchanged, so 0 means
    ''' the file was written, checked and published.
    ''' </summary>
    Public Function PB3_Preparar(ByRef sMensaje As String) As Int16

        PB3_Preparar = PB3_Generar(sMensaje)

    End Function

    ''' <summary>
    ''' Returns 0 on success, -2005 when the match is not in Calendario, -9999 when the node check
    ''' fails, -2003 when the copy fails, -3000 for any exception while reading or writing, or the code from
    ''' SalvarFicheroAEnviar. sMensaje holds the matching text.
    ''' </summary>
    Public Function PB3_Generar(ByRef sMensaje As String) As Int16

        Dim RsMysql As System.Data.DataTable
        Dim RsMysqlDet As System.Data.DataTable
        Dim RsMysqlPla As System.Data.DataTable
        Dim i As Int16
        Dim j As Integer
        Dim OdpMysql As System.Data.Odbc.OdbcDataAdapter
        Dim Resultado As Decimal
        Dim Err_Number As Integer
        Dim sDirectorio As String
        Dim iLinea_Nodo As Integer

        ' ---
        PB3_Generar = 0

        ' --- Dame el partido del calendario ---
        sql = "SELECT CAL.*"
        ' IFNULL turns a stadium missing from the LEFT OUTER JOIN into an empty name, so the Trim
        ' on the Est attribute still gets a string; the Calendario row itself is still required.
        sql += ", IFNULL(nbEstadio,'') as nbEstadio"
        sql += " FROM Calendario CAL"
        sql += " LEFT OUTER JOIN Estadios     EST ON EST.idEstadio = CAL.idEstadio"
        sql += " WHERE idCompe = " & Datos_Param.iCom.ToString
        sql += "   AND idCal = " & Datos_Param.idCal.ToString

        RsMysql = New System.Data.DataTable
        Try
            OdpMysql = New System.Data.Odbc.OdbcDataAdapter(sql, odbcMysql)
            OdpMysql.Fill(RsMysql)
            OdpMysql.Dispose()
            OdpMysql = Nothing

        Catch ex As Exception
            ' A failed query is logged and returns -3000 with the exception text, jumping straight
            ' to Salida before this call has opened any file.
            WriteLog(ex.ToString)
            PB3_Generar = -3000
            sMensaje = ex.ToString
            GoTo Salida

        End Try

        ' ---
        If RsMysql.Rows.Count = 0 Then
            sMensaje = "NO EXISTE PARTIDO EN CALENDARIO ID=" & Datos_Param.idCal.ToString
            PB3_Generar = -2005
            GoTo Salida

        End If

        ' ---
        str_Datos_Equipo_Loc = Mdl_Generales.Get_Datos_Equipos(RsMysql.Rows(0)("idLoc"))
        ' Both team records are loaded before the file is opened; their abbreviation and coach
        ' fields feed the CORL/CORV and EnL/EnV/CEnL/CEnV attributes.
        str_Datos_Equipo_Vis = Mdl_Generales.Get_Datos_Equipos(RsMysql.Rows(0)("idVis"))

        ' --- Formar el nombre del Fichero .XML
        sFichero_XML = Datos_DLL.TipoXml & "_"
        ' The name joins six parts with underscores: TipoXml, five-digit competition, two-digit
        ' phase, two-digit matchday, five-digit local id and five-digit visiting id. For numeric
        ' values, iCom 42, CodFase 3, Jornada 7, idLoc 15 and idVis 208 give
        ' _00042_03_07_00015_00208.Xml after the prefix. Wider numbers are written in full.
        sFichero_XML += String.Format("{0:00000}", Datos_Param.iCom) & "_"
        sFichero_XML += String.Format("{0:00}", RsMysql.Rows(0)("CodFase")) & "_"
        sFichero_XML += String.Format("{0:00}", RsMysql.Rows(0)("Jornada")) & "_"
        sFichero_XML += String.Format("{0:00000}", RsMysql.Rows(0)("idLoc")) & "_"
        sFichero_XML += String.Format("{0:00000}", RsMysql.Rows(0)("idVis"))
        sFichero_XML += ".Xml"

        ' --- Crear Xml ====================================================
        sDirectorio = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
        ' The file goes under Unidad_Almacen plus Directorio_Almacen plus a five-digit competition
        ' folder, and an existing file of the same name is overwritten because append is False.
        ' Encoding.UTF8 writes a byte-order mark first. The writer is created before the Try, so
        ' on an early exit only Salida closes it.
        streamWriter = New IO.StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML), False, System.Text.Encoding.UTF8)
        Try

            streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")

            streamWriter.WriteLine("<Partido>")

            ' --- DG .........................................................
            sLinea = "<DG ID=""" + String.Format("{0:00000}", Datos_Param.iCom) & """"
            ' Free-text values such as names pass through ANSI_To_UTF8, while codes and ids are
            ' written as they are.
            sLinea += " DES=""" + Mdl_Generales.ANSI_To_UTF8(Datos_Compe.nbCompe) & """"
            sLinea += " DEP=""" + Trim(CStr(Datos_Compe.idDeporte)) + """"
            sLinea += " TCOM=""" + Trim(CStr(Datos_Compe.idTipoCompe)) + """"
            sLinea += " IDPAR=""" + Trim(RsMysql.Rows(0)("idCal")) & """"
            sLinea += " EL=""" & Mdl_Generales.ANSI_To_UTF8(Trim(RsMysql.Rows(0)("nbLoc"))) & """"
            sLinea += " CL=""" & String.Format("{0:00000}", RsMysql.Rows(0)("idLoc")) & """"
            sLinea += " EV=""" & Mdl_Generales.ANSI_To_UTF8(Trim(RsMysql.Rows(0)("nbVis"))) & """"
            sLinea += " CV=""" & String.Format("{0:00000}", RsMysql.Rows(0)("idVis")) & """"

            ' The phase attributes depend on the competition type. Type 1 writes Jn, an empty Fa
            ' and a single-space Gr. Types 2, 6 and 11 write Jn, a two-digit Fa, and Grupo in
            ' upper case, or a single space when Grupo is NULL. Any other type writes none of the
            ' three.
            Select Case Datos_Compe.idTipoCompe
                ' --- Ida - Vuelta
                Case 1
                    sLinea += " Jn=""" + Trim(RsMysql.Rows(0)("Jornada")) + """"
                    sLinea += " Fa=""""" & ""
                    sLinea += " Gr="" """

                    ' --- Eliminatoria Simple - Liguilla
                Case 2, 6, 11
                    sLinea += " Jn=""" + Trim(RsMysql.Rows(0)("Jornada")) + """"
                    sLinea += " Fa=""" + Format(RsMysql.Rows(0)("CodFase"), "00") + """"
                    If IsDBNull(RsMysql.Rows(0)("Grupo")) Then
                        sLinea += " Gr="" """
                    Else
                        sLinea += " Gr=""" + UCase(Trim(RsMysql.Rows(0)("Grupo"))) + """"
                    End If

            End Select

            ' Fecha is read as eight characters, and characters 1-4, 5-6 and 7-8 are joined with
            ' slashes. Hora is read as four characters, so 2045 becomes 20:45.
            sLinea += " Fch=""" & Mid(RsMysql.Rows(0)("Fecha"), 1, 4) & "/" & Mid(RsMysql.Rows(0)("Fecha"), 5, 2) & "/" & Mid(RsMysql.Rows(0)("Fecha"), 7, 2) & """"
            sLinea += "  HO=""" & Mid(RsMysql.Rows(0)("Hora"), 1, 2) & ":" & Mid(RsMysql.Rows(0)("Hora"), 3, 2) & """"
            sLinea += " EP=""7"""
            sLinea += " GL=""" + Trim(RsMysql.Rows(0)("ResLoc")) + """"
            sLinea += " GV=""" + Trim(RsMysql.Rows(0)("ResVis")) + """"


            ' Sports 3 and 103 leave out the PL and PV attributes; every other sport writes them
            ' from PenLoc and PenVis.
            Select Case Datos_Compe.idDeporte

                Case 3, 103

                Case Else
                    sLinea += " PL=""" + Trim(RsMysql.Rows(0)("PenLoc")) + """"
                    sLinea += " PV=""" + Trim(RsMysql.Rows(0)("PenVis")) + """"
            End Select

            sLinea += " TEQU=""" + Trim(CStr(Datos_Compe.idTipoEquipo)) + """"
            sLinea += " CORL=""" + Trim(str_Datos_Equipo_Loc.abrEquipo) + """"
            sLinea += " CORV=""" + Trim(str_Datos_Equipo_Vis.abrEquipo) + """"
            sLinea += " Est=""" + Mdl_Generales.ANSI_To_UTF8(Trim(RsMysql.Rows(0)("nbEstadio"))) & """"
            sLinea += " NES=""" & Trim(RsMysql.Rows(0)("idEstadio")) & """"
            sLinea += " EnL=""" + Mdl_Generales.ANSI_To_UTF8(str_Datos_Equipo_Loc.nbEntrenador) & """"
            sLinea += " EnV=""" + Mdl_Generales.ANSI_To_UTF8(str_Datos_Equipo_Vis.nbEntrenador) & """"
            sLinea += " CEnL=""" & Trim(str_Datos_Equipo_Loc.idEntrenador) & """"
            sLinea += " CEnV=""" & Trim(str_Datos_Equipo_Vis.idEntrenador) & """"
            sLinea += " FN=""" & sFichero_XML & """"
            sLinea += " FG=""" & sFichero_XML & """"
            ' Local generation time as yyyyMMddHHmmss, from one clock read.
            Dim dtAhora As Date = Now
            sLinea += " TS="""
            sLinea += String.Format("{0:0000}", Year(dtAhora))
            sLinea += String.Format("{0:00}", Month(dtAhora))
            sLinea += String.Format("{0:00}", Day(dtAhora))
            sLinea += String.Format("{0:00}", Hour(dtAhora))
            sLinea += String.Format("{0:00}", Minute(dtAhora))
            sLinea += String.Format("{0:00}", Second(dtAhora))
            sLinea += """"

            ' DG is written as an element with no content and an explicit closing tag, all on one
            ' tab-indented line.
            sLinea += "></DG>"

            streamWriter.WriteLine(vbTab & sLinea)

            ' ---
            Mdl_Envios.ResetStrArchivoEnviar()
            ' strDatosEnvio is reset through ResetStrArchivoEnviar and then filled with this
            ' match's identifiers. ValdeGameId joins the trimmed idCompe and idCal as text, so 12
            ' and 345 give 12345.
            strDatosEnvio.SiglasServicio = Datos_DLL.TipoXml
            strDatosEnvio.nbServicio = sFichero_XML
            strDatosEnvio.SiglasServicioEnHeader = Datos_DLL.TipoXml
            strDatosEnvio.idCompe = Datos_Compe.idCompe
            strDatosEnvio.idCompeUnico = Datos_Compe.idCompeUnico
            strDatosEnvio.idTemp = Datos_Compe.Temporada
            strDatosEnvio.idDep = Datos_Compe.idDeporte
            strDatosEnvio.idLoc = RsMysql.Rows(0)("idLoc")
            strDatosEnvio.idVis = RsMysql.Rows(0)("idVis")
            strDatosEnvio.idTabla = 0
            strDatosEnvio.FG = sFichero_XML
            strDatosEnvio.FN = sFichero_XML
            strDatosEnvio.ValdeGameId = Trim(Datos_Compe.idCompe) & Trim(RsMysql.Rows(0)("idCal"))
            strDatosEnvio.ValdeMatchDay = Trim(RsMysql.Rows(0)("Jornada"))

            ' --- Sacar los campos Estadisticas ----------------------------------------------------------------
            PB3_Sacar_Campos_Estadisticas()

            ' PB3_Sacar_Campos_Estadisticas must run before this loop, because both passes and the
            ' later legend read the arrays it fills, and its rethrown query errors land in the
            ' outer Catch as -3000. Pass 1 handles the local team and pass 2 the visitor, each
            ' building its tag, its statistics query and then its player lines.
            For i = 1 To 2

                Select Case i

                    Case 1
                        sLinea = "<EquipoLocal "
                        sLinea += " Nb=""" + Mdl_Generales.ANSI_To_UTF8(Trim(RsMysql.Rows(0)("nbLoc"))) & """"
                        sLinea += " CE=""" + String.Format("{0:00000}", RsMysql.Rows(0)("idLoc")) & """"

                        sql = "SELECT idEquipo "
                        ' Each configured column is selected inside IFNULL(...,0) and aliased to
                        ' its attrPB3 name, so the row is later read by attribute name. The scan
                        ' stops at the first blank Columna slot, and slot 0 is never used.
                        For j = 1 To 99
                            If Trim(t_Columnas_Equipos(j).Columna) = "" Then Exit For
                            sql += ",  IFNULL(" & Trim(t_Columnas_Equipos(j).Columna) & ", 0) as " & Trim(t_Columnas_Equipos(j).attrPB3)
                        Next j
                        sql += " FROM Estadisticas_OD_Equipos_Partidos"
                        sql += " WHERE idCompe  = " & Datos_Param.iCom.ToString
                        sql += "   AND idCal    = " & Datos_Param.idCal.ToString
                        sql += "   AND idEquipo = " & RsMysql.Rows(0)("idLoc").ToString

                    Case 2
                        sLinea = "<EquipoVisitante "
                        sLinea += " Nb=""" + Mdl_Generales.ANSI_To_UTF8(Trim(RsMysql.Rows(0)("nbVis"))) & """"
                        sLinea += " CE=""" + String.Format("{0:00000}", RsMysql.Rows(0)("idVis")) & """"

                        sql = "SELECT idEquipo "
                        For j = 1 To 99
                            If Trim(t_Columnas_Equipos(j).Columna) = "" Then Exit For
                            sql += ",  IFNULL(" & Trim(t_Columnas_Equipos(j).Columna) & ", 0) as " & Trim(t_Columnas_Equipos(j).attrPB3)
                        Next j
                        sql += " FROM Estadisticas_OD_Equipos_Partidos"
                        sql += " WHERE idCompe  = " & Datos_Param.iCom.ToString
                        sql += "   AND idCal    = " & Datos_Param.idCal.ToString
                        sql += "   AND idEquipo = " & RsMysql.Rows(0)("idVis").ToString


                End Select


                RsMysqlDet = New System.Data.DataTable
                Try
                    OdpMysql = New System.Data.Odbc.OdbcDataAdapter(sql, odbcMysql)
                    OdpMysql.Fill(RsMysqlDet)
                    OdpMysql.Dispose()
                    OdpMysql = Nothing

                Catch ex As Exception
                    WriteLog(ex.ToString)
                    PB3_Generar = -3000
                    sMensaje = ex.ToString
                    GoTo Salida

                End Try

                ' ---
                If RsMysqlDet.Rows.Count > 0 Then

                    ' With no statistics row, the opening tag carries only Nb and CE. Otherwise
                    ' each attribute goes through Math.Round, which rounds half to even by
                    ' default, so 2.5 gives 2 and 3.5 gives 4.
                    For j = 1 To 99
                        If Trim(t_Columnas_Equipos(j).Columna) = "" Then Exit For
                        Resultado = Math.Round(RsMysqlDet.Rows(0)(t_Columnas_Equipos(j).attrPB3))
                        sLinea += " " & Trim(t_Columnas_Equipos(j).attrPB3) & "="""
                        sLinea += Trim(Resultado)
                        sLinea += """"
                    Next j

                End If

                ' The team tag is left open so the player lines can nest inside it; the matching
                ' closing tag is written after the player loop.
                sLinea += ">"
                streamWriter.WriteLine(vbTab & sLinea)


                ' ==== Jugadores =======
                ' --- Dame los Jugadores ---
                sql = "SELECT EST.idJugador "
                sql += ", nbJugador"

                ' For sports 3 and 103 the position comes from idDemarcacion, aliased to
                ' idTipoJugador so that Pst reads the same column name for every sport.
                Select Case Datos_Compe.idDeporte

                    Case 3, 103
                        sql += ", idDemarcacion as idTipoJugador"
                    Case Else
                        sql += ", idTipoJugador"

                End Select

                For j = 1 To 99
                    If Trim(t_Columnas_Jugadores(j).Columna) = "" Then Exit For
                    sql += ",  IFNULL(" & Trim(t_Columnas_Jugadores(j).Columna) & ", 0) as " & Trim(t_Columnas_Jugadores(j).attrPB3)
                Next j

                sql += " FROM Estadisticas_OD_Jugadores_Partidos EST"
                ' The LEFT OUTER JOIN keeps statistics rows whose player is absent from Jugadores.
                ' The idJugador > 0 filter drops rows with a zero or negative player id.
                sql += " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador = EST.idJugador"
                sql += " WHERE EST.idCompe  = " & Datos_Param.iCom.ToString
                sql += "   AND EST.idCal    = " & Datos_Param.idCal.ToString
                ' Takes idEquipo from the match row, so a team with no statistics row still gets
                ' its players.
                sql += "   AND EST.idEquipo = " & Trim(If(i = 1, RsMysql.Rows(0)("idLoc"), RsMysql.Rows(0)("idVis")))
                sql += "   AND EST.idJugador > 0 "

                RsMysqlPla = New System.Data.DataTable
                Try
                    OdpMysql = New System.Data.Odbc.OdbcDataAdapter(sql, odbcMysql)
                    OdpMysql.Fill(RsMysqlPla)
                    OdpMysql.Dispose()
                    OdpMysql = Nothing

                Catch ex As Exception
                    WriteLog(ex.ToString)
                    PB3_Generar = -3000
                    sMensaje = ex.ToString
                    GoTo Salida

                End Try

                ' ---
                For iLinea_Nodo = 0 To RsMysqlPla.Rows.Count - 1

                    ' Writes one Jugador line per returned row, indented two tabs under its team.
                    ' With no ORDER BY, the rows come in whatever order the database returns them.
                    sLinea = "<Jugador NID=""" + Trim(RsMysqlPla.Rows(iLinea_Nodo)("idJugador")) & """"
                    sLinea += " Nb=""" + Mdl_Generales.ANSI_To_UTF8(Trim(RsMysqlPla.Rows(iLinea_Nodo)("nbJugador"))) & """"
                    sLinea += " Pst=""" + Trim(RsMysqlPla.Rows(iLinea_Nodo)("idTipoJugador")) & """"

                    For j = 1 To 99
                        If Trim(t_Columnas_Jugadores(j).Columna) = "" Then Exit For
                        sLinea += " " & Trim(t_Columnas_Jugadores(j).attrPB3) & "="""

                        ' Every player column is wrapped in IFNULL(...,0) in the query, so a
                        ' missing statistic arrives as 0 and is written as 0.
                        Resultado = Math.Round(RsMysqlPla.Rows(iLinea_Nodo)(t_Columnas_Jugadores(j).attrPB3))
                        If Not IsDBNull(RsMysqlPla.Rows(iLinea_Nodo)(t_Columnas_Jugadores(j).attrPB3)) Then
                            sLinea += Trim(Resultado)
                        Else
                            sLinea += ""
                        End If

                        sLinea += """"
                    Next j

                    sLinea += "></Jugador>"

                    streamWriter.WriteLine(vbTab & vbTab & sLinea)

                Next iLinea_Nodo


                RsMysqlPla = Nothing
                ' --- cerrar los equipos local y visitante
                Select Case i

                    Case 1
                        sLinea = "</EquipoLocal>"

                    Case 2
                        sLinea = "</EquipoVisitante>"

                End Select

                streamWriter.WriteLine(vbTab & sLinea)

                RsMysqlDet = Nothing

            Next i

            ' ===============================================================================================================
            ' --- Resultados parciales
            ' ===============================================================================================================
            Select Case Datos_Compe.idDeporte

                Case 3, 103

                    sLinea = "<RCTOS>"
                    streamWriter.WriteLine(vbTab & sLinea)

                    ' The first scan sets nUltima to the last of periods 1 to 9 where either ResL
                    ' or ResV is non-zero. With ResL 1,0,2,0 and ResV 0,0,0,1 and the rest zero,
                    ' nUltima is 4, so periods 1 to 4 are written, including the 0-0 period 2.
                    ' When all nine are zero, RCTOS is written with no RC lines.
                    Dim nUltima As Short = 0
                    For i = 1 To 9
                        If RsMysql.Rows(0)("ResL" & Trim(i)) <> 0 Or RsMysql.Rows(0)("ResV" & Trim(i)) <> 0 Then nUltima = i
                    Next i

                    For i = 1 To 9
                        ' Writes up to 9 periods, up to the last where either side scored.
                        If i > nUltima Then Exit For
                        sLinea = "<RC ID=""" + Trim(i) + """"
                        sLinea += " MLC=""" + Trim(RsMysql.Rows(0)("ResL" & Trim(i))) + """"
                        sLinea += " MVC=""" + Trim(RsMysql.Rows(0)("ResV" & Trim(i))) + """"
                        sLinea += "></RC>"
                        streamWriter.WriteLine(vbTab & vbTab & sLinea)
                    Next i

                    sLinea = "</RCTOS>"
                    streamWriter.WriteLine(vbTab & sLinea)


            End Select

            ' The match row is not needed after the team and period blocks; the legend comes only
            ' from t_Columnas_Leyenda.
            RsMysql = Nothing

            streamWriter.WriteLine(vbTab & "<Leyenda>")
            ' Writes one ATTR line per legend entry, stopping at the first blank attrPB3, so each
            ' statistic attribute used above gets its description.
            For j = 1 To 99
                If Trim(t_Columnas_Leyenda(j).attrPB3) = "" Then Exit For
                sLinea = "<ATTR NOM=""" + Trim(t_Columnas_Leyenda(j).attrPB3) & """"
                sLinea += " DES=""" + Mdl_Generales.ANSI_To_UTF8(Trim(t_Columnas_Leyenda(j).Descripcion)) & """"
                sLinea += "></ATTR>"

                streamWriter.WriteLine(vbTab & vbTab & sLinea)
            Next j
            streamWriter.WriteLine(vbTab & "</Leyenda>")

            streamWriter.WriteLine("</Partido>")

            ' --- Cerrar el fichero ---------------------------------------------------------------
            streamWriter.Flush()
            ' The file must be closed before the node check and the copy below, because both reach
            ' it by path. Clearing streamWriter stops Salida from closing it a second time.
            streamWriter.Close()
            streamWriter = Nothing

            ' --- Comprobaciones ---------------------
            sMensaje = Mdl_Generales.Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, "<GECASPORT>,<DG,<Paises,<PAIS,<Teles,<TELE,<CatAgencia,<CAT,<TimeZones,<TZ")
            ' The result of Comprobar_Nodos_Xml replaces sMensaje. Any non-empty text counts as a
            ' failed check and returns -9999, leaving the file in the store folder without
            ' publishing it.
            If sMensaje <> "" Then
                PB3_Generar = -9999
                GoTo Salida

            End If

            ' --- Actualizar tablas para el Envio Servidor ON-LINE -------------------------------------------------
            If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
                ' A Directorio_OnLine containing REMOTO, in any letter case, selects registration
                ' through SalvarFicheroAEnviar instead of a file copy. A non-zero code is returned
                ' as it is, with the path put in front of the text that call left in sMensaje.
                Err_Number = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, sMensaje)
                If Err_Number <> 0 Then
                    sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                    PB3_Generar = Err_Number
                    GoTo Salida

                End If
                bErrorGenerando = False

            Else
                ' --- Copiar el .XML ON-LINE
                Try
                    ' Otherwise the file is copied under the same name from the store path to
                    ' Unidad_OnLine plus Directorio_OnLine. bErrorGenerando is cleared only after
                    ' one of the two publish steps succeeds.
                    FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML))
                    bErrorGenerando = False

                Catch ex As Exception
                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                    PB3_Generar = -2003
                    GoTo Salida

                End Try

            End If

        Catch ex As Exception
            ' This handler catches write errors and the rethrown configuration-query errors and
            ' returns -3000. Unlike the query handlers, it does not call WriteLog.
            PB3_Generar = -3000
            sMensaje = ex.ToString
            GoTo Salida

        End Try

Salida:
        ' Every exit passes through here, success included. Because streamWriter is module-level,
        ' it is closed and cleared when an early GoTo left it open; whatever was already written
        ' stays on disk.
        If streamWriter IsNot Nothing Then
            streamWriter.Close()
            streamWriter = Nothing
        End If

    End Function

    ''' <summary>
    ''' Loads the attribute lists PB3_Generar writes for the current Datos_Compe.idDeporte: team
    ''' columns where idTipoProtagonista is 2, player columns where it is 6, and a legend of
    ''' name/description pairs drawn from both. Each list fills slots from 1 upward in attrPB3
    ''' order, so attributes appear in that order in the XML.
    ''' </summary>
    Public Sub PB3_Sacar_Campos_Estadisticas()
        ' *****************************************************************
        ' * Leer los campos de la tabla Equipos, dados de alta en PB3     *
        ' *****************************************************************
        Dim RsDetalle As DataTable
        Dim OdpDetalle As System.Data.Odbc.OdbcDataAdapter
        Dim iFila As Integer
        Dim j As Int16

        ' --- Leer los campos de la tabla segun la Clasificación
        sql = "SELECT * FROM ClasificacionesXmlCampos"
        sql += " WHERE idDeporte = " & Datos_Compe.idDeporte.ToString
        sql += "   AND idTipoProtagonista = 2"
        ' NOT IN('') drops rows with an empty attrPB3, and under SQL comparison rules a NULL
        ' attrPB3 is dropped too. Column C001 is never exported.
        sql += "   AND attrPB3 NOT IN('')"
        sql += "   AND Columna NOT IN ('C001')"
        sql += " ORDER BY attrPB3 "

        ' --- Leer los campos de la tabla (Equipos)
        RsDetalle = New DataTable
        Try
            OdpDetalle = New System.Data.Odbc.OdbcDataAdapter(sql, odbcMysql)
            OdpDetalle.Fill(RsDetalle)
            OdpDetalle.Dispose()
            OdpDetalle = Nothing

        Catch ex As Exception
            WriteLog(ex.ToString)
            Throw

        End Try

        ' ---
        Dim i As Int16
        i = 0
        ' With no rows the array is reset to empty. A failed query is
        ' logged and rethrown, and the later lists are not loaded.
        If RsDetalle.Rows.Count > 0 Then
            ' All 100 slots are blanked so the reading loops find a blank Columna right after the
            ' last entry. The array holds at most 99 entries, because a 100th row would index past
            ' slot 99 and the exception would leave this Sub.
            ReDim t_Columnas_Equipos(99)
            For j = 0 To 99
                t_Columnas_Equipos(j).Columna = ""
            Next

            For iFila = 0 To RsDetalle.Rows.Count - 1
                i += 1
                t_Columnas_Equipos(i).Columna = RsDetalle.Rows(iFila)("Columna")
                t_Columnas_Equipos(i).attrPB3 = RsDetalle.Rows(iFila)("attrPB3")
            Next
        Else
            ReDim t_Columnas_Equipos(99)
        End If

        RsDetalle = Nothing

        '************** Sacar Campos Jugador ****************************************************
        sql = "SELECT * FROM ClasificacionesXmlCampos"
        sql += " WHERE idDeporte = " & Datos_Compe.idDeporte.ToString
        sql += "   AND idTipoProtagonista = 6"
        sql += "   AND attrPB3 NOT IN('')"
        sql += "   AND Columna NOT IN ('C001')"
        sql += " ORDER BY attrPB3 "

        ' --- Leer los campos de la tabla (Jugadores)
        i = 0
        RsDetalle = New DataTable
        Try
            OdpDetalle = New System.Data.Odbc.OdbcDataAdapter(sql, odbcMysql)
            OdpDetalle.Fill(RsDetalle)
            OdpDetalle.Dispose()
            OdpDetalle = Nothing

        Catch ex As Exception
            WriteLog(ex.ToString)
            Throw

        End Try

        ' ---
        If RsDetalle.Rows.Count > 0 Then
            ' --- Leer los campos de la tabla (Jugadores)
            ReDim t_Columnas_Jugadores(99)
            ' Same layout as the team list: slots are blanked first, entries start at slot 1, and
            ' at most 99 fit.
            For j = 0 To 99
                t_Columnas_Jugadores(j).Columna = ""
            Next

            For iFila = 0 To RsDetalle.Rows.Count - 1
                i += 1
                t_Columnas_Jugadores(i).Columna = RsDetalle.Rows(iFila)("Columna")
                t_Columnas_Jugadores(i).attrPB3 = RsDetalle.Rows(iFila)("attrPB3")
            Next
        Else
            ReDim t_Columnas_Jugadores(99)
        End If

        RsDetalle = Nothing


        '****************** Sacar los atributos para la leyenda ***************************
        ' --- Leer los campos de la tabla segun la Clasificación
        sql = "SELECT DISTINCT attrPB3, nbDescri FROM ClasificacionesXmlCampos"
        sql += " WHERE idDeporte = " & Datos_Compe.idDeporte.ToString
        ' DISTINCT applies to the pair. An attrPB3 shared by team and player rows therefore
        ' appears once when its nbDescri matches and once per description otherwise. ORDER BY 1
        ' sorts by attrPB3.
        sql += "   AND idTipoProtagonista IN(2, 6)"
        sql += "   AND attrPB3 NOT IN('')"
        sql += "   AND Columna NOT IN ('C001')"
        sql += " ORDER BY 1 "

        ' --- Leer los campos de la tabla (Leyenda)
        RsDetalle = New DataTable
        Try
            OdpDetalle = New System.Data.Odbc.OdbcDataAdapter(sql, odbcMysql)
            OdpDetalle.Fill(RsDetalle)
            OdpDetalle.Dispose()
            OdpDetalle = Nothing

        Catch ex As Exception
            WriteLog(ex.ToString)
            Throw

        End Try

        ' ---
        i = 0
        If RsDetalle.Rows.Count > 0 Then
            ' --- Leer los campos de la tabla (Leyenda)
            ReDim t_Columnas_Leyenda(99)

            ' The end marker here is a blank attrPB3, which is what the legend loop in PB3_Generar
            ' tests.
            For j = 0 To 99
                t_Columnas_Leyenda(j).attrPB3 = ""
            Next

            For iFila = 0 To RsDetalle.Rows.Count - 1
                i += 1
                t_Columnas_Leyenda(i).attrPB3 = RsDetalle.Rows(iFila)("attrPB3")
                t_Columnas_Leyenda(i).Descripcion = RsDetalle.Rows(iFila)("nbDescri")

            Next

        Else
            ReDim t_Columnas_Leyenda(99)
        End If

        RsDetalle = Nothing

    End Sub

End Module
