' Generates the quiniela XML file for one competition from ODBC queries, then either registers it
' for remote sending or copies it into the online directory. QUI_Preparar finds the competition id
' and loads competition and jornada data into shared structures. It then calls QUI_Generar, which
' names the file, opens the shared streamWriter and calls the section writers in document order:
' general data first, then each jornada with its prize counts and its matches nested inside. The
' section writers share the module-level sLinea, sql and streamWriter, so they work only while
' QUI_Generar holds the writer open. Datos_DLL.TipoXml chooses the layout: "QUC" covers every
' jornada, while "QUJ" covers only Datos_QUI.idJorFin and also produces a second copy named with
' "QU1".
Imports System.IO
Imports System.Text

Module Mdl_Xml_QUI

    ''' <summary>
    ''' Returns 0 or another code from QUI_Generar, -2007 when no competition id can be found, and
    ''' -1000 when any step throws; sMensaje carries the text for the caller. A Datos_Param.iCom of
    ''' 0 means the id is not yet known, so it is looked up and stored back, and later calls skip
    ''' the lookup.
    ''' </summary>
    Public Function QUI_Preparar(ByRef sMensaje As String) As Short

        Try
            If Datos_Param.iCom = 0 Then
                Datos_Param.iCom = QUI_Sacar_id_Competicion()
                If Datos_Param.iCom = -1 Then
                    sMensaje = "ERROR. NO SE PUEDE IDENTIFICAR EL ID DE LA COMPETICIÓN DE QUINIELA"
                    Return -2007
                End If
            End If

            ' Both loads must come before QUI_Generar; the second fills Datos_QUI (idJorFin,
            ' idJorIni, sFecFin), which QUI_Generar reads for the file name and the DG element.
            Sacar_Datos_Competicion(Datos_Param.iCom)
            Sacar_Datos_Competicion_Quiniela()

            Return QUI_Generar(sMensaje)

        Catch ex As Exception
            sMensaje = "ERROR " & ex.ToString()
            Return -1000
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 on success, -9999 when the node check fails, -2003 when a copy fails, -3000 for
    ''' any other exception inside the Try, or the nonzero code from SalvarFicheroAEnviar. After a
    ''' local copy, sMensaje holds the target directory instead of an error.
    ''' </summary>
    Public Function QUI_Generar(ByRef sMensaje As String) As Short

        Dim iRespuesta As Integer
        Dim iError As Short = 0

        ' The base name is the type plus the competition id padded to five digits, e.g. TipoXml
        ' "QUJ" with iCom 42 gives "QUJ_00042".
        sFichero_XML = "" & Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)

        Select Case Datos_DLL.TipoXml

            Case "QUC"

                ' For QUC both names are the same, e.g. "QUC_00042.Xml".
                sFichero_XML_FG = sFichero_XML

            Case "QUJ"

                ' For QUJ the FG name swaps the prefix to "QU1" and has no jornada, while the main
                ' name gains a two-digit jornada: with idJorFin 7 the names become
                ' "QUJ_00042_07.Xml" and "QU1_00042.Xml".
                sFichero_XML_FG = Replace(sFichero_XML, "QUJ", "QU1")
                sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_QUI.idJorFin)

        End Select

        sFichero_XML = sFichero_XML & ".Xml"
        sFichero_XML_FG = sFichero_XML_FG & ".Xml"


        ' Files go into a per-competition subfolder named by the same five-digit id, e.g.
        ' Directorio_Almacen & "00042\".
        Dim sDirectorio As String = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

        ' The file is opened outside the Try, so a failure to create it is not handled here and
        ' reaches QUI_Preparar, which turns it into -1000. False means any earlier file of the
        ' same name is overwritten.
        streamWriter = New StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML), False, Encoding.UTF8)

        Try

            streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")

            Select Case Datos_DLL.TipoXml

                Case "QUC"

                    streamWriter.WriteLine("<Quiniela>")

                Case "QUJ"

                    streamWriter.WriteLine("<JornadaQuiniela>")

            End Select

            ' Section order matters: DG comes first because it also resets and fills
            ' strDatosEnvio, which the remote save below uses.
            QUI_Seccion_Datos_Generales()

            Select Case Datos_DLL.TipoXml
                Case "QUC"
                    ' An argument of 0 makes QUI_Seccion_Jornadas take every jornada of the
                    ' competition; QUJ passes the single jornada from Datos_QUI.
                    QUI_Seccion_Jornadas(0)

                Case "QUJ"

                    QUI_Seccion_Jornadas(Datos_QUI.idJorFin)
            End Select

            Select Case Datos_DLL.TipoXml

                Case "QUC"

                    streamWriter.WriteLine("</Quiniela>")

                Case "QUJ"

                    streamWriter.WriteLine("</JornadaQuiniela>")

            End Select

            ' The writer is closed before the check so the whole content is on disk when the file
            ' is checked by its path.
            streamWriter.Flush()
            streamWriter.Close()
            streamWriter = Nothing

            Select Case Datos_DLL.TipoXml

                Case "QUC"

                    ' Comprobar_Nodos_Xml receives the expected node openings as a comma list. Any
                    ' non-empty reply counts as a malformed file, and the message is replaced with
                    ' the file path.
                    sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, "<Quiniela>,<DG,<Jor,<Par")

                Case "QUJ"
                    sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, "<JornadaQuiniela>,<DG,<Jor,<Par")
            End Select
            If sMensaje <> "" Then
                sMensaje = "ERROR. Xml mal formado " & vbCr &
                    vbCr &
                    Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML

                Return -9999
            End If

            ' A Directorio_OnLine that contains "REMOTO", in any letter case, selects registering
            ' the file for remote sending instead of copying it.
            If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then

                ' This first save uses strDatosEnvio exactly as QUI_Seccion_Datos_Generales filled
                ' it, with FN and FG both set to the main file name.
                iRespuesta = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, sMensaje)
                If iRespuesta <> 0 Then
                    sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                    Return iRespuesta
                End If
                bErrorGenerando = False

                Select Case Datos_DLL.TipoXml

                    Case "QUC"

                    Case "QUJ"

                        ' For QUJ the same local file is saved a second time, with the send data
                        ' rewritten to the "QU1" service and the FG name, so a second entry is
                        ' registered under that name.
                        strDatosEnvio.SiglasServicio = "QU1"
                        strDatosEnvio.nbServicio = sFichero_XML_FG
                        strDatosEnvio.SiglasServicioEnHeader = "QU1"
                        strDatosEnvio.idCompe = Datos_Compe.idCompe
                        strDatosEnvio.idCompeUnico = Datos_Compe.idCompeUnico
                        strDatosEnvio.idTemp = Datos_Compe.Temporada
                        strDatosEnvio.idDep = Datos_Compe.idDeporte
                        strDatosEnvio.idLoc = 0
                        strDatosEnvio.idVis = 0
                        strDatosEnvio.FG = sFichero_XML_FG
                        strDatosEnvio.FN = sFichero_XML

                        iRespuesta = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, sMensaje)
                        If iRespuesta <> 0 Then
                            sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML_FG & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                            Return iRespuesta
                        End If
                        bErrorGenerando = False

                End Select


            Else

                Try

                    FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML),
                             RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML))

                    bErrorGenerando = False

                    Select Case Datos_DLL.TipoXml

                        Case "QUC"

                        Case "QUJ"

                            Try

                                ' QUJ also puts a second copy under the FG name in the same online
                                ' directory.
                                FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML),
                                         RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML_FG))

                                bErrorGenerando = False

                            Catch ex As Exception
                                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                                Return -2003
                            End Try

                    End Select

                    ' On success the message tells the caller where the files went, so it is not
                    ' left empty.
                    sMensaje = "FICHEROS GENERADOS EN" + vbCr +
                               vbCr +
                               Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine

                Catch ex As Exception
                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                    Return -2003
                End Try

            End If


        Catch ex As Exception
            ' Any other failure, including a rethrown query error from the section writers, ends
            ' up here. The writer is closed if it is still open, which releases the file.
            iError = -3000
            sMensaje = ex.ToString()
            If streamWriter IsNot Nothing Then
                streamWriter.Close()
                streamWriter = Nothing
            End If
        End Try

        ' This is 0 unless the catch above set -3000.
        Return iError
    End Function

    ''' <summary>
    ''' Writes the single DG element from Datos_Compe, Datos_QUI and the current file names, then
    ''' prepares strDatosEnvio for the send step. It relies on QUI_Generar having already set
    ''' sFichero_XML and sFichero_XML_FG and opened streamWriter.
    ''' </summary>
    Public Sub QUI_Seccion_Datos_Generales()

        ' The ID is padded to four digits, e.g. idCompe 37 gives "0037".
        sLinea = "<DG ID=" & Chr(34) & String.Format("{0:0000}", Datos_Compe.idCompe) & Chr(34)
        sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8("Quiniela") & Chr(34)

        Select Case Datos_DLL.TipoXml

            Case "QUC"

                ' QUC writes ULT from idJorFin and ULC from idJorIni; QUJ instead writes JOR and
                ' the jornada date.
                sLinea = sLinea & " ULT=" & Chr(34) & Trim(Datos_QUI.idJorFin) & Chr(34)
                sLinea = sLinea & " ULC=" & Chr(34) & Trim(Datos_QUI.idJorIni) & Chr(34)

            Case "QUJ"

                sLinea = sLinea & " JOR=" & Chr(34) & Trim(Datos_QUI.idJorFin) & Chr(34)
                ' sFecFin arrives in AMD order and Formatear_Fechas rewrites it as D-M-A.
                sLinea = sLinea & " FEC=" & Chr(34) & Formatear_Fechas(Datos_QUI.sFecFin, "AMD", "D-M-A") & Chr(34)

        End Select
        sLinea = sLinea & " FN=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
        sLinea = sLinea & " FG=" & Chr(34) & Trim(sFichero_XML_FG) & Chr(34)
        ' TS is local time as 14 digits: a four-digit year, then a two-digit month, day, hour
        ' (0–23), minute and second.
        Dim dAhora As DateTime = My.Computer.Clock.LocalTime
        sLinea = sLinea & " TS=" & Chr(34) _
                                 & String.Format("{0:0000}", dAhora.Year) _
                                 & String.Format("{0:00}", dAhora.Month) _
                                 & String.Format("{0:00}", dAhora.Day) _
                                 & String.Format("{0:00}", dAhora.Hour) _
                                 & String.Format("{0:00}", dAhora.Minute) _
                                 & String.Format("{0:00}", dAhora.Second) & Chr(34)
        sLinea = sLinea & " IDUNICO=" & Chr(34) & Trim(Datos_Compe.idCompeUnico) & Chr(34)
        sLinea = sLinea & " TEMP=" & Chr(34) & Trim(Datos_Compe.Temporada) & Chr(34)
        sLinea = sLinea & " DEP=" & Chr(34) & Trim(Datos_Compe.idDeporte) & Chr(34)
        sLinea = sLinea & "></DG>"

        streamWriter.WriteLine(vbTab & sLinea)

        ' The send data is reset and rebuilt on every generation, so each run starts from the same
        ' defaults; QUI_Generar may overwrite some fields for the second QUJ save.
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
        strDatosEnvio.idTabla = 0
        strDatosEnvio.FG = sFichero_XML
        strDatosEnvio.FN = sFichero_XML
        strDatosEnvio.ValdeGameId = ""
        strDatosEnvio.ValdeMatchDay = ""

    End Sub

    ''' <summary>
    ''' Writes one Jor element per jornada row, each wrapping its Par elements, so the prize and
    ''' match queries run once per jornada. iJor 0 selects every jornada of the competition and a
    ''' positive value selects only that one; rows come in ascending order.
    ''' </summary>
    Public Sub QUI_Seccion_Jornadas(ByVal iJor As Short)

        sql = "SELECT * FROM Quiniela_Jornadas"
        sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Param.iCom)

        If iJor > 0 Then
            sql = sql & " AND JornadaQuiniela = " & Trim(iJor)
        End If
        sql &= " ORDER BY JornadaQuiniela"

        Dim dtDatos As DataTable = New DataTable

        Try

            Dim da1 = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            da1.Fill(dtDatos)
            da1.Dispose()

        Catch ex As Exception
            ' A failed query is only logged: the method returns without writing any Jor element,
            ' and generation carries on.
            WriteLog(ex.ToString())
            Exit Sub
        End Try

        For i = 0 To dtDatos.Rows.Count - 1

            sLinea = "<Jor ID=" & Chr(34) & Trim(dtDatos.Rows(i).Item("JornadaQuiniela")) & Chr(34)
            sLinea = sLinea & " FEC=" & Chr(34) & Trim(Formatear_Fechas(dtDatos.Rows(i).Item("Fecha"), "AMD", "D-M-A")) & Chr(34)
            sLinea = sLinea & " AAC=" & Chr(34) & Trim(dtDatos.Rows(i).Item("ApuestasActivas")) & Chr(34)
            sLinea = sLinea & " A0=" & Chr(34) & Trim(dtDatos.Rows(i).Item("Recaudacion")) & Chr(34)
            sLinea = sLinea & " P0=" & Chr(34) & Trim(dtDatos.Rows(i).Item("Premios")) & Chr(34)

            ' QUI_Sacar_Premiados inserts the A1–P6 attributes between P0 and A7. It rethrows a
            ' query failure, which makes QUI_Generar end with -3000.
            sLinea = sLinea & QUI_Sacar_Premiados(dtDatos.Rows(i).Item("JornadaQuiniela"))

            ' A7 is always written empty, while P7 carries the Bote value.
            sLinea = sLinea & " A7=" & Chr(34) & "" & Chr(34)
            sLinea = sLinea & " P7=" & Chr(34) & Trim(dtDatos.Rows(i).Item("Bote")) & Chr(34)
            sLinea = sLinea & ">"

            ' The opening Jor line is written before its matches so the Par lines nest inside it;
            ' the closing tag follows them.
            streamWriter.WriteLine(vbTab & sLinea)

            QUI_Seccion_Partidos(dtDatos.Rows(i).Item("JornadaQuiniela"))

            sLinea = "</Jor>"

            streamWriter.WriteLine(vbTab & sLinea)

        Next i

        dtDatos = Nothing

    End Sub

    ''' <summary>
    ''' Builds the A1–A6 and P1–P6 attribute string for one jornada. It first makes a template of
    ''' placeholders, then fills two arrays from the Quiniela_Cantidades rows, then replaces each
    ''' placeholder with its value.
    ''' </summary>
    Public Function QUI_Sacar_Premiados(ByVal iJor As Short) As String

        Dim sAciertos As String = ""
        Dim arrAciertos() As String
        Dim arrNumeros() As String
        Dim iAcierto As Short
        Dim i As Integer

        ' Index 0 is unused and slots 1 to 6 hold the categories; a category with no row keeps
        ' "0".
        ReDim arrAciertos(6)
        ReDim arrNumeros(6)

        iAcierto = 0
        QUI_Sacar_Premiados = ""

        sql = "SELECT * FROM Quiniela_Cantidades"
        sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Param.iCom)
        sql = sql & "   AND JornadaQuiniela = " & Trim(iJor)
        sql &= " ORDER BY idAciertos"

        sAciertos = ""
        For j As Short = 1 To 6
            ' For j = 1 this appends  A1="@A1@" P1="@P1@" to the template.
            sAciertos = sAciertos & " A" & Trim(j) & "=" & Chr(34) & "@A" & Trim(j) & "@" & Chr(34)
            sAciertos = sAciertos & " P" & Trim(j) & "=" & Chr(34) & "@P" & Trim(j) & "@" & Chr(34)
            arrAciertos(j) = 0
            arrNumeros(j) = 0
        Next
        ' This table maps idAciertos to a slot by position: 10 gives 5, 11 gives 4, 12 gives 3, 13
        ' gives 2, 14 gives 1 and 15 gives 6, and every other index up to 16 holds "-".
        Dim ValoresDelPremio As Object = New Object() {"-", "-", "-", "-", "-", "-", "-", "-", "-", "-",
                                              "5", "4", "3", "2", "1", "6", "-"}

        Dim dtCantidades As DataTable = New DataTable

        Try

            Dim da1 = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            da1.Fill(dtCantidades)
            da1.Dispose()

        Catch ex As Exception
            WriteLog(ex.ToString())
            ' If the query fails, the error is passed on to the caller.
            Throw
        End Try

        For i = 0 To dtCantidades.Rows.Count - 1

            ' A row whose idAciertos maps to "-" cannot be converted to Short, and a value above
            ' 16 is out of range; either case throws, and nothing here catches it.
            iAcierto = ValoresDelPremio(dtCantidades.Rows(i).Item("idAciertos"))
            ' If two rows land in the same slot, the later row in idAciertos order overwrites the
            ' earlier one.
            arrAciertos(iAcierto) = Trim(dtCantidades.Rows(i).Item("Acertantes"))
            ' Any decimal point in the amount text becomes a comma, e.g. "1234.50" becomes
            ' "1234,50".
            arrNumeros(iAcierto) = Replace(Trim(dtCantidades.Rows(i).Item("Cantidad")), ".", ",")

        Next i

        dtCantidades = Nothing

        For j As Short = 1 To 6
            ' The @ delimiters make each placeholder unique, so each Replace changes only its own
            ' attribute.
            sAciertos = Replace(sAciertos, "@A" & Trim(j) & "@", Trim(arrAciertos(j)))
            sAciertos = Replace(sAciertos, "@P" & Trim(j) & "@", Trim(arrNumeros(j)))
        Next

        QUI_Sacar_Premiados = sAciertos

    End Function

    ''' <summary>
    ''' Writes one Par element per match of the jornada in Orden order, joining the competition and
    ''' the home and away teams so that names and team_id values come from Quiniela_Equipos. Unlike
    ''' QUI_Seccion_Jornadas, it logs and rethrows a failed query, so QUI_Generar ends with -3000.
    ''' </summary>
    Public Sub QUI_Seccion_Partidos(ByVal iJor As Short)

        sql = "SELECT QUI.* "
        sql = sql & ", LOC.nbEquipo as nbLoc"
        sql = sql & ", LOC.team_id as team_id_loc"
        sql = sql & ", VIS.nbEquipo as nbVis"
        sql = sql & ", VIS.team_id as team_id_vis"
        sql = sql & ", CodFase"
        sql = sql & ", Jornada"
        sql = sql & ", COM.nbCompe"
        sql = sql & " FROM Quiniela_Calendario QUI"
        sql = sql & " LEFT OUTER JOIN Competiciones COM ON COM.idCompe = QUI.idCompe"
        sql = sql & " LEFT OUTER JOIN Quiniela_Equipos LOC ON LOC.idEquipo = QUI.idLoc"
        sql = sql & " LEFT OUTER JOIN Quiniela_Equipos VIS ON VIS.idEquipo = QUI.idVis"
        sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Param.iCom)
        sql = sql & "   AND JornadaQuiniela = " & Trim(iJor)
        sql = sql & " ORDER BY QUI.Orden"

        Dim dtPartidos As DataTable = New DataTable

        Try

            Dim da1 = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            da1.Fill(dtPartidos)
            da1.Dispose()

        Catch ex As Exception
            WriteLog(ex.ToString())
            Throw
        End Try

        For i = 0 To dtPartidos.Rows.Count - 1

            sLinea = "<Par ID=" & Chr(34) & Trim(dtPartidos.Rows(i).Item("Orden")) & Chr(34)
            ' Team names pass through ANSI_To_UTF8 before they are written, as the DES text does;
            ' ids and signs are written unchanged.
            sLinea = sLinea & " EL=" & Chr(34) & ANSI_To_UTF8(Trim(dtPartidos.Rows(i).Item("nbLoc"))) & Chr(34)
            sLinea = sLinea & " EV=" & Chr(34) & ANSI_To_UTF8(Trim(dtPartidos.Rows(i).Item("nbVis"))) & Chr(34)
            sLinea = sLinea & " CEL=" & Chr(34) & Trim(dtPartidos.Rows(i).Item("idLoc")) & Chr(34)
            sLinea = sLinea & " CEV=" & Chr(34) & Trim(dtPartidos.Rows(i).Item("idVis")) & Chr(34)
            sLinea = sLinea & " SG=" & Chr(34) & Trim(dtPartidos.Rows(i).Item("Signo")) & Chr(34)
            sLinea = sLinea & " CO=" & Chr(34) & Trim(dtPartidos.Rows(i).Item("idCompe")) & Chr(34)
            sLinea = sLinea & " CF=" & Chr(34) & Trim(dtPartidos.Rows(i).Item("CodFase")) & Chr(34)
            sLinea = sLinea & " JO=" & Chr(34) & Trim(dtPartidos.Rows(i).Item("Jornada")) & Chr(34)
            sLinea = sLinea & " SGP=" & Chr(34) & Trim(dtPartidos.Rows(i).Item("SignoP")) & Chr(34)
            sLinea = sLinea & " WIDEQL=" & Chr(34) & Trim(dtPartidos.Rows(i).Item("team_id_loc")) & Chr(34)
            sLinea = sLinea & " WIDEQV=" & Chr(34) & Trim(dtPartidos.Rows(i).Item("team_id_vis")) & Chr(34)

            sLinea = sLinea & "></Par>"

            ' Two tabs indent each match under its Jor line.
            streamWriter.WriteLine(vbTab & vbTab & sLinea)

        Next i

        dtPartidos = Nothing

    End Sub

    ''' <summary>
    ''' A variant of QUI_Seccion_Partidos that also joins Calendario on idCompe and idCal, with
    ''' IFNULL giving '' or 0 when no calendar row matches. It writes no WIDEQL or WIDEQV
    ''' attributes, and on a query failure it logs and returns without writing.
    ''' </summary>
    Public Sub QUI_Seccion_Partidos_Con_Calendario(ByVal iJor As Short)

        sql = "SELECT QUI.* "
        sql = sql & ", LOC.nbEquipo as nbLoc"
        sql = sql & ", VIS.nbEquipo as nbVis"
        sql = sql & ", IFNULL(CAL.Fecha,'') as FechaCAL"
        sql = sql & ", IFNULL(CAL.CodFase,0) as CodFase"
        sql = sql & ", IFNULL(CAL.Jornada,0) as Jornada"
        sql = sql & ", COM.nbCompe"
        sql = sql & " FROM Quiniela_Calendario QUI"
        sql = sql & " LEFT OUTER JOIN Competiciones COM ON COM.idCompe = QUI.idCompe"
        sql = sql & " LEFT OUTER JOIN Calendario    CAL ON CAL.idCompe = QUI.idCompe"
        sql = sql & "                                  AND CAL.idCal   = QUI.idCal"
        sql = sql & " LEFT OUTER JOIN Quiniela_Equipos LOC ON LOC.idEquipo = QUI.idLoc"
        sql = sql & " LEFT OUTER JOIN Quiniela_Equipos VIS ON VIS.idEquipo = QUI.idVis"
        sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Param.iCom)
        sql = sql & "   AND JornadaQuiniela = " & Trim(iJor)
        sql = sql & " ORDER BY QUI.Orden"

        Dim dtPartidos As DataTable = New DataTable

        Try

            Dim da1 = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            da1.Fill(dtPartidos)
            da1.Dispose()

        Catch ex As Exception
            WriteLog(ex.ToString())
            Exit Sub
        End Try

        For i = 0 To dtPartidos.Rows.Count - 1

            sLinea = "<Par ID=" & Chr(34) & Trim(dtPartidos.Rows(i).Item("Orden")) & Chr(34)
            sLinea = sLinea & " EL=" & Chr(34) & ANSI_To_UTF8(Trim(dtPartidos.Rows(i).Item("nbLoc"))) & Chr(34)
            sLinea = sLinea & " EV=" & Chr(34) & ANSI_To_UTF8(Trim(dtPartidos.Rows(i).Item("nbVis"))) & Chr(34)
            sLinea = sLinea & " CEL=" & Chr(34) & Trim(dtPartidos.Rows(i).Item("idLoc")) & Chr(34)
            sLinea = sLinea & " CEV=" & Chr(34) & Trim(dtPartidos.Rows(i).Item("idVis")) & Chr(34)
            sLinea = sLinea & " SG=" & Chr(34) & Trim(dtPartidos.Rows(i).Item("Signo")) & Chr(34)
            sLinea = sLinea & " CO=" & Chr(34) & Trim(dtPartidos.Rows(i).Item("idCompe")) & Chr(34)
            sLinea = sLinea & " CF=" & Chr(34) & Trim(dtPartidos.Rows(i).Item("CodFase")) & Chr(34)
            sLinea = sLinea & " JO=" & Chr(34) & Trim(dtPartidos.Rows(i).Item("Jornada")) & Chr(34)
            sLinea = sLinea & " SGP=" & Chr(34) & Trim(dtPartidos.Rows(i).Item("SignoP")) & Chr(34)

            sLinea = sLinea & "></Par>"

            streamWriter.WriteLine(vbTab & vbTab & sLinea)
        Next
        dtPartidos = Nothing

    End Sub

    ''' <summary>
    ''' Both jornada fields default to 1 and the dates to "", and these defaults remain if a query
    ''' finds nothing or the second query fails. A failed jornada lookup is passed on.
    ''' </summary>
    Public Sub Sacar_Datos_Competicion_Quiniela()

        Datos_QUI.idJorFin = 1
        Datos_QUI.idJorIni = 1
        Datos_QUI.sFecFin = ""
        Datos_QUI.sFecIni = ""

        sql = "SELECT * FROM Quiniela_Jornadas"
        sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Param.iCom)

        ' With idJor 0, every jornada whose idEstado is not 0 qualifies; the descending order puts
        ' the highest one first, and it becomes idJorFin. A specific idJor selects only that
        ' jornada.
        Select Case Datos_Param.idJor
            Case 0
                sql = sql & "   AND idEstado <> 0"
            Case Else
                sql = sql & "   AND JornadaQuiniela = " & Datos_Param.idJor.ToString()
        End Select
        sql &= " ORDER BY JornadaQuiniela DESC"

        Dim dtDatos As DataTable = New DataTable

        Try

            Dim da1 = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            da1.Fill(dtDatos)
            da1.Dispose()

        Catch ex As Exception
            WriteLog(ex.ToString())
            Throw
        End Try

        If dtDatos.Rows.Count > 0 Then

            ' Only row 0 is read, e.g. if jornadas 1 to 8 qualify, it takes jornada 8 and its
            ' date.
            Datos_QUI.idJorFin = dtDatos.Rows(0).Item("JornadaQuiniela")
            Datos_QUI.sFecFin = dtDatos.Rows(0).Item("Fecha")

        End If

        dtDatos = Nothing

        ' idJorIni becomes the highest jornada that has any SignoP other than empty or a single
        ' space, e.g. 6 if signs are filled up to jornada 6; for QUC it is written as ULC.
        sql = "SELECT MAX(JornadaQuiniela) FROM Quiniela_Calendario"
        sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Param.iCom)
        sql = sql & "   AND SignoP NOT IN(' ', '')"

        dtDatos = New DataTable

        Try

            Dim da1 = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            da1.Fill(dtDatos)
            da1.Dispose()

        Catch ex As Exception
            WriteLog(ex.ToString())
            Exit Sub
        End Try

        If dtDatos.Rows.Count > 0 Then
            ' MAX yields a single NULL row when no calendar line qualifies, and this check skips
            ' that row.
            If Not IsDBNull(dtDatos.Rows(0).Item(0)) Then
                Datos_QUI.idJorIni = dtDatos.Rows(0).Item(0)
            End If

        End If

        dtDatos = Nothing

    End Sub

End Module
