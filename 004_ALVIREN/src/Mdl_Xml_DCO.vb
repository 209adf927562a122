''' <summary>
''' Builds one ranking XML file for a competition and round from the ClasificacionTenis table, then
''' delivers it either by registering it for remote sending or by copying it to the OnLine folder.
''' DCO_Generar drives the sequence. It first resolves the round and its calendar date into
''' Datos_JOR and names the file from the competition id and sport. Through the shared streamWriter
''' it writes the header, the DG element and one JUG element per ranked player, then checks the
''' nodes and delivers the file. The helpers share module-level state (streamWriter, sLinea, sql,
''' sFichero_XML, Datos_JOR), so they must run in that order and only while the writer is open.
''' Results come back as a Short code plus a message in sMensaje.
''' </summary>
Module Mdl_Xml_DCO

    Function DCO_Preparar(ByRef sMensaje As String) As Short

        ' Thin entry point that returns DCO_Generar's code unchanged and shares its sMensaje.
        DCO_Preparar = DCO_Generar(sMensaje)

    End Function

    Function DCO_Generar(ByRef sMensaje As String) As Short

        ' Return codes are 0 for success, -1 when the round lookup query fails, -9999 when the
        ' node check fails, -2003 when the copy fails, and -3000 for any other exception while
        ' writing or delivering; otherwise it is the nonzero code from SalvarFicheroAEnviar.
        DCO_Generar = 0

        Dim i As Short
        Dim sDirectorio As String

        '*********************************************************
        ' Calcular datos de la jornada
        '*********************************************************

        i = DCO_Sacar_datos_Jornada()
        ' Only a failed MAX(Jornada) query gives a negative value here; a missing calendar row
        ' just leaves the date empty.
        If i < 0 Then

            sMensaje = "NO EXISTE CALENDARIO EN LA COMPETICIÓN CON ID=" & Datos_Param.iCom.ToString

            DCO_Generar = i

        Else

            ' For example, competition 42 with idDeporte 12 gives TipoXml & "_00042_02_0164.Xml",
            ' while sports not listed get no suffix and end as TipoXml & "_00042.Xml".
            sFichero_XML = (Datos_DLL.TipoXml & "_" & Format(Datos_Param.iCom, "00000"))

            Select Case Datos_Compe.idDeporte
                Case 12
                    sFichero_XML = (sFichero_XML & "_02_0164")
                Case 112 ' Con jugador de paralimpicos
                    sFichero_XML = (sFichero_XML & "_02_0165")
                Case 9
                    sFichero_XML = (sFichero_XML & "_02_0300")
                Case 109 ' Con jugador de paralimpicos
                    sFichero_XML = (sFichero_XML & "_02_0301")
            End Select

            sFichero_XML = sFichero_XML & ".Xml"
            sFichero_XML_FG = "CGF_" & Format(Datos_Param.iCom, "00000")
            sFichero_XML_FG = sFichero_XML_FG & ".Xml"

            ' The storage folder is the competition id padded to five digits with a trailing
            ' backslash, under Directorio_Almacen on Unidad_Almacen.
            sDirectorio = Datos_DLL.Directorio_Almacen & Format(Datos_Param.iCom, "00000") & "\"

            ' Opened with append False, so an existing file of the same name is overwritten; UTF-8
            ' matches the declaration written next.
            streamWriter = New System.IO.StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML), False, System.Text.Encoding.UTF8)
            Try

                streamWriter.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " standalone=" & Chr(34) & "yes" & Chr(34) & "?>")
                ' DG must be written before Jugadores, because besides the DG element it resets
                ' and fills strDatosEnvio and reads Datos_JOR.sFec set earlier by
                ' DCO_Sacar_datos_Jornada.
                streamWriter.WriteLine("<CLF>")

                ' Volcar Datos Generales
                DCO_Seccion_Datos_Generales()

                ' Volcar Jugadores
                DCO_Seccion_Jugadores()

                streamWriter.WriteLine("</CLF>")

                ' The writer is closed before the node check and the copy, so the file is complete
                ' on disk when it is read back.
                streamWriter.Flush()
                streamWriter.Close()
                streamWriter = Nothing

                '********************************************************************
                ' Comprobación de nodos del XML. Si hay error nos salimos
                '********************************************************************

                sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, "<CLF>,<DG,<Jugadores>,<CON,<JUG")
                ' Comprobar_Nodos_Xml gets the file path and a comma-separated list of expected
                ' node openings, and any non-empty text it returns is treated as failure and kept
                ' as the message.
                If sMensaje <> "" Then
                    DCO_Generar = -9999
                    Exit Function
                End If


                ' Comprobar si se manda por servidor remoto
                If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then

                    ' Remote mode is chosen when Directorio_OnLine contains REMOTO in any letter
                    ' case, and the file is then handed to SalvarFicheroAEnviar instead of being
                    ' copied.
                    DCO_Generar = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, sMensaje)
                    ' A nonzero code from SalvarFicheroAEnviar is returned as is, with its message
                    ' wrapped together with the storage path.
                    If DCO_Generar <> 0 Then
                        sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                        GoTo salir
                    Else
                        bErrorGenerando = False
                    End If

                Else
                    ' This inner Try catches only copy errors, so they return -2003 rather than
                    ' the outer -3000.
                    Try

                        ' Copia del fichero al directorio OnLine
                        FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML))

                        ' bErrorGenerando is cleared only on the two successful delivery paths.
                        bErrorGenerando = False
                        sMensaje = "FICHEROS GENERADOS EN" & vbCr & vbCr & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine

                    Catch Exc As Exception

                        sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML

                        DCO_Generar = -2003
                        Exit Function

                    End Try
                End If

            Catch Exc As Exception

                ' The writer is already closed and set to Nothing if the failure came after
                ' writing, so it is closed here only when still set.
                If streamWriter IsNot Nothing Then
                    streamWriter.Close()
                    streamWriter = Nothing
                End If
                ' -3000 covers exceptions from writing, the node check or SalvarFicheroAEnviar,
                ' and sMensaje then carries the full exception text.
                DCO_Generar = -3000
                sMensaje = Exc.ToString
                Exit Function

            End Try

        End If

salir:

    End Function

    ''' <summary>
    ''' Writes the Jugadores block with a single CON group whose ID is Puntos, holding one JUG line
    ''' per ranking row of the current competition and round in Puesto order.
    ''' </summary>
    Sub DCO_Seccion_Jugadores()

        Dim dtblData As New DataTable
        Dim iFila As Integer
        Dim da As Odbc.OdbcDataAdapter

        ' REALIZAR CONSULTA , OBTENER DATOS
        streamWriter.WriteLine(vbTab & "<Jugadores>")
        streamWriter.WriteLine(vbTab & vbTab & "<CON ID=" & Chr(34) & "Puntos" & Chr(34) & ">")

        ' Left outer joins keep every ranking row even when the player, country or team is
        ' missing, and IFNULL turns those gaps into empty strings so the detail writers get text
        ' for these columns.
        sql = "SELECT CLF.*"
        sql = sql & ", IFNULL(ncJugador,'') as ncJugador"
        sql = sql & ", IFNULL(JUG.Pais, '') as Pais"
        sql = sql & ", IFNULL(PAI.PaisINT,'') as PaisCoi"
        sql = sql & ", IFNULL(EQU.idEquipo,'') as idEquipo"
        sql = sql & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sql = sql & ", IFNULL(EQU.abrEquipo,'') as abrEquipo"
        sql = sql & " FROM ClasificacionTenis CLF"
        sql = sql & " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador= CLF.idJugador"
        sql = sql & " LEFT OUTER JOIN Paises    PAI ON PAI.Pais     = JUG.Pais"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU ON EQU.idEquipo = JUG.idEquipo"

        ' Datos_JOR.idJor must already be resolved by DCO_Sacar_datos_Jornada; if it stayed 0, the
        ' query asks for round 0.
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND Jornada = " & Trim(Datos_JOR.idJor)

        sql = sql & " ORDER BY Puesto"

        Try

            da = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            da.Fill(dtblData)
            da.Dispose()

        Catch exc As Exception

            ' On query failure the error is only logged and the sub returns at once, before the
            ' row loop.
            WriteLog(exc.ToString)
            Exit Sub

        End Try
        da = Nothing

        ' Recorrido por filas
        For iFila = 0 To dtblData.Rows.Count - 1

            ' Sección del detalle
            Select Case Datos_Compe.idDeporte

                ' Cycling (9, and 109 with paralympic riders) uses the team-aware layout, and
                ' every other sport uses the generic one.
                Case 9, 109

                    DCO_Seccion_Jugadores_Detalle_Ciclismo(dtblData.Rows(iFila))

                Case Else

                    DCO_Seccion_Jugadores_Detalle(dtblData.Rows(iFila))

            End Select

        Next

        ' Eliminar el dtblData
        dtblData = Nothing

        streamWriter.WriteLine(vbTab & vbTab & "</CON>")
        streamWriter.WriteLine(vbTab & "</Jugadores>")

    End Sub

    ''' <summary>
    ''' The generic player line writes position as ID, then player id and name, points and
    ''' difference as CON1 and CON2, country as CON3 with its international code as PACOI, and
    ''' tournaments as CON4.
    ''' </summary>
    Sub DCO_Seccion_Jugadores_Detalle(ByVal aRow As DataRow)

        ' Seccion Jugador
        sLinea = "<JUG ID=" & Chr(34) & Trim(aRow("Puesto")) & Chr(34)
        sLinea = sLinea & " CJ=" & Chr(34) & Trim(aRow("idJugador")) & Chr(34)
        ' Only the name goes through ANSI_To_UTF8; the other fields are written as trimmed text.
        sLinea = sLinea & " NJ=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("ncJugador"))) & Chr(34)
        sLinea = sLinea & " CON1=" & Chr(34) & Trim(aRow("Puntos")) & Chr(34)
        sLinea = sLinea & " CON2=" & Chr(34) & Trim(aRow("Diferencia")) & Chr(34)
        sLinea = sLinea & " CON3=" & Chr(34) & Trim(aRow("Pais")) & Chr(34)
        sLinea = sLinea & " PACOI=" & Chr(34) & Trim(aRow("PaisCoi")) & Chr(34)
        sLinea = sLinea & " CON4=" & Chr(34) & Trim(aRow("Torneos")) & Chr(34)
        sLinea = sLinea & "></JUG>"
        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

    End Sub

    ''' <summary>
    ''' Writes the DG element describing the competition and fills strDatosEnvio for the send
    ''' control, so it must run after the round data and file name are set.
    ''' </summary>
    Sub DCO_Seccion_Datos_Generales()

        ' cabecera Datos_generales
        sLinea = "<DG ID=" & Chr(34) & Format(Datos_Compe.idCompe, "0000") & Chr(34)
        sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & Chr(34)
        sLinea = sLinea & " ULT=" & Chr(34) & Datos_JOR.sFec & Chr(34)
        sLinea = sLinea & " TCOM=" & Chr(34) & Trim(Datos_Compe.idTipoCompe) & Chr(34)
        sLinea = sLinea & " DEP=" & Chr(34) & Trim(Datos_Compe.idDeporte) & Chr(34)
        ' FN and FG both carry the main file name.
        sLinea = sLinea & " FN=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
        sLinea = sLinea & " FG=" & Chr(34) & Trim(sFichero_XML) & Chr(34)

        Dim dAhora As Date = My.Computer.Clock.LocalTime
        ' The timestamp is 14 digits, from the year down to the seconds; a local time of 9:05:03
        ' ends in 090503.
        sLinea = sLinea & " TS=" & Chr(34) & Format(dAhora.Year, "0000") & Format(dAhora.Month, "00") & Format(dAhora.Day, "00") & Format(dAhora.Hour, "00") & Format(dAhora.Minute, "00") & Format(dAhora.Second, "00") & Chr(34)

        sLinea = sLinea & " IDUNICO=" & Chr(34) & Trim(Datos_Compe.idCompeUnico) & Chr(34)

        sLinea = sLinea & " TEMP=" & Chr(34) & Trim(Datos_Compe.Temporada) & Chr(34)
        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(vbTab & sLinea)

        ' Para el control de envios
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

            ' idTabla follows the same sport mapping as the file-name suffix, and other sports
            ' keep whatever value ResetStrArchivoEnviar left.
            Select Case Datos_Compe.idDeporte
                Case 12
                    .idTabla = 164
                Case 112 ' Tiro con Arco y jugador paralimpico
                    .idTabla = 165
                Case 9
                    .idTabla = 300
                Case 109 ' Ciclismo MASCULINO con jugador paralimpico
                    .idTabla = 301
            End Select

            .FG = sFichero_XML
            .FN = sFichero_XML

        End With

    End Sub

    ''' <summary>
    ''' Resolves the round into Datos_JOR.idJor and its date into Datos_JOR.sFec, returning -1 only
    ''' if the MAX query throws, in which case the date is not looked up.
    ''' </summary>
    Function DCO_Sacar_datos_Jornada() As Short

        Dim dt As DataTable
        Dim da As Odbc.OdbcDataAdapter
        Dim iNumRows As Integer

        DCO_Sacar_datos_Jornada = 0

        ' Ultima jornada
        Datos_JOR.idJor = Datos_Param.idJor
        ' Round 0 in the parameters means the latest round that has ranking rows for this
        ' competition.
        If Datos_JOR.idJor = 0 Then
            sql = "SELECT MAX(Jornada) FROM ClasificacionTenis"
            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)

            dt = New DataTable
            Try

                da = New Odbc.OdbcDataAdapter(sql, odbcMysql)
                da.Fill(dt)
                da.Dispose()

            Catch exc As Exception

                WriteLog(exc.ToString)
                DCO_Sacar_datos_Jornada = -1
                GoTo salir

            End Try
            da = Nothing

            iNumRows = dt.Rows.Count
            If iNumRows > 0 Then
                ' MAX over no matching rows yields one NULL row, so idJor then stays 0.
                If Not IsDBNull(dt.Rows(0).Item(0)) Then
                    Datos_JOR.idJor = (dt.Rows(0).Item(0))
                End If

            End If
            dt = Nothing
        End If

        ' Datos del Calendario
        Datos_JOR.sFec = DCO_Sacar_Fecha_Jornada()

Salir:

    End Function

    ''' <summary>
    ''' Returns the round's calendar date passed through Formatear_Fechas with the codes AMD and
    ''' D-M-A, using only the first row, or an empty string when no Calendario row exists or the
    ''' query fails.
    ''' </summary>
    Function DCO_Sacar_Fecha_Jornada() As String

        Dim dt As DataTable
        Dim da As Odbc.OdbcDataAdapter

        DCO_Sacar_Fecha_Jornada = ""

        sql = "SELECT * FROM Calendario"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND Jornada = " & Trim(Datos_JOR.idJor)

        dt = New DataTable
        Try

            da = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            da.Fill(dt)
            da.Dispose()

        Catch exc As Exception

            WriteLog(exc.ToString)
            GoTo salir

        End Try
        da = Nothing

        If dt.Rows.Count > 0 Then
            DCO_Sacar_Fecha_Jornada = Formatear_Fechas(dt.Rows(0).Item("Fecha"), "AMD", "D-M-A")
        End If
        dt = Nothing

salir:

    End Function

    ''' <summary>
    ''' The cycling player line adds the team name, id and abbreviation, and omits CON2 and CON4.
    ''' </summary>
    Sub DCO_Seccion_Jugadores_Detalle_Ciclismo(ByVal aRow As DataRow)

        ' Seccion Jugador
        sLinea = "<JUG ID=" & Chr(34) & Trim(aRow("Puesto")) & Chr(34)
        sLinea = sLinea & " CJ=" & Chr(34) & Trim(aRow("idJugador")) & Chr(34)
        sLinea = sLinea & " NJ=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("ncJugador"))) & Chr(34)
        sLinea = sLinea & " EQ=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbEquipo"))) & Chr(34)
        sLinea = sLinea & " IDEQ=" & Chr(34) & Trim(aRow("idEquipo")) & Chr(34)
        sLinea = sLinea & " ABREQ=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("abrEquipo"))) & Chr(34)
        ' Tournaments are folded into CON1 only when nonzero: Puntos 120 with Torneos 3 gives
        ' CON1="120,3", and with Torneos 0 just "120".
        If aRow("Torneos") = 0 Then
            sLinea = sLinea & " CON1=" & Chr(34) & Trim(aRow("Puntos")) & Chr(34)
        Else
            sLinea = sLinea & " CON1=" & Chr(34) & Trim(aRow("Puntos")) & "," & Trim(aRow("Torneos")) & Chr(34)
        End If
        sLinea = sLinea & " CON3=" & Chr(34) & Trim(aRow("Pais")) & Chr(34)
        sLinea = sLinea & " PACOI=" & Chr(34) & Trim(aRow("PaisCoi")) & Chr(34)
        sLinea = sLinea & "></JUG>"
        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)

    End Sub

End Module
