''' <summary>
''' Writes one competition's XML file and then either registers it for remote sending or copies it
''' to the online folder. The file lists up to 30 players, ranked by how many active Carrusel rows
''' they have with action 1 or 4. DCG_Generar opens the module-wide streamWriter and calls two
''' writers. DCG_Seccion_Datos_Generales writes the DG element and fills strDatosEnvio.
''' DCG_Seccion_Jugadores writes one JUG element per player and runs Sacar_Atributo_Goles_Penalti
''' once per row. The writers share sFichero_XML, sLinea, sql and streamWriter, so sFichero_XML must
''' be set and the stream opened before either writer runs.
''' </summary>
Module Mdl_Xml_DCG

    ''' <summary>
    ''' Returns DCG_Generar's code unchanged, and sMensaje comes back through the same ByRef
    ''' argument.
    ''' </summary>
    Function DCG_Preparar(ByRef sMensaje As String) As Short
        'Llamada desde Mdl_Xml() pero se deja con "DCG_Preparar()" si se quiere llamar directamente desde un programa
        DCG_Preparar = DCG_Generar(sMensaje)
    End Function
    ''' <summary>
    ''' Returns 0 on success, -9999 when Comprobar_Nodos_Xml returns a message,
    ''' SalvarFicheroAEnviar's nonzero code when saving fails, -2003 when the copy fails, or -3000
    ''' on any other exception, with the exception text added to sMensaje. bErrorGenerando is set
    ''' False only on the two success paths.
    ''' </summary>
    Function DCG_Generar(ByRef sMensaje As String) As Short
        Dim Err_Codigo As Short = 0
        Dim intError As Short
        Dim Directorio_Work As String

        ' With TipoXml "X" and iCom 7, the name is "X_00007.Xml", and it is kept in the module
        ' variable so the DG writer can reuse it.
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        sFichero_XML = sFichero_XML & ".Xml"
        ' Each competition number gets its own subfolder, for example Directorio_Almacen &
        ' "00007\".
        Directorio_Work = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

        'CREA EL ARCHIVO
        streamWriter = New System.IO.StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & Directorio_Work & sFichero_XML), False, System.Text.Encoding.UTF8)
        ' The writer was opened with append set to False, so an earlier file of the same name is
        ' overwritten, and it writes UTF-8 to match the declaration on the next line.
        Try
            streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
            streamWriter.WriteLine("<CLF>")

            '****************************************************************
            '*************** SECCIÓN DATOS GENERALES ************************
            '****************************************************************
            DCG_Seccion_Datos_Generales()

            '****************************************************************
            '*************** SECCIÓN LISTADO JUGADORES **********************
            '****************************************************************
            streamWriter.WriteLine(vbTab & "<Jugadores>")
            ' Cleared before the players section so that the node check can set it fresh.
            sMensaje = ""
            intError = DCG_Seccion_Jugadores(sMensaje)
            streamWriter.WriteLine(vbTab & "</Jugadores>")

            '****************************************************************
            '*************** CIERRE DEL ARCHIVO *****************************
            '****************************************************************
            streamWriter.WriteLine("</CLF>")

            ' The file must be flushed and closed before Comprobar_Nodos_Xml reopens it from disk,
            ' or the check could see a partial file.
            streamWriter.Flush()
            streamWriter.Close()
            streamWriter = Nothing

            ' The check receives the path and a comma-separated list of node markers, and any
            ' non-empty message it returns is treated as a failure.
            sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & Directorio_Work & sFichero_XML, "<CLF>,<DG,<Jugadores,<JUG")

            If sMensaje <> "" Then
                DCG_Generar = -9999
                Exit Function
            End If

            ' A Directorio_OnLine containing "REMOTO", in any letter case, sends the file through
            ' the database instead of copying it to a folder.
            If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
                'Guardar en envios_ficheros
                intError = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, _
                                                Datos_DLL.Unidad_Almacen & Directorio_Work & sFichero_XML, sMensaje)
                If intError <> 0 Then
                    sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & Directorio_Work & sFichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                    DCG_Generar = intError
                    Exit Function
                Else
                    bErrorGenerando = False
                End If
            Else
                'Pasar a carpeta exportar
                Try
                    ' Both paths go through RutaLocal, and the copy keeps the same file name in
                    ' the online directory.
                    FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & Directorio_Work & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML))
                    bErrorGenerando = False
                    sMensaje = "FICHEROS GENERADOS EN" & vbCr & vbCr & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine
                Catch ex As Exception
                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & Directorio_Work & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                    DCG_Generar = -2003
                    Exit Function
                End Try
            End If
        Catch ex As Exception
            ' Closes the writer here as well, so that a failure in mid-write does not leave the
            ' file held open.
            Err_Codigo = -3000
            If streamWriter IsNot Nothing Then
                streamWriter.Close()
                streamWriter = Nothing
            End If
            sMensaje = sMensaje & vbCr & vbCr & ex.ToString
        End Try

        DCG_Generar = Err_Codigo
    End Function
    ''' <summary>
    ''' Reads sFichero_XML, which DCG_Generar must have set already, and writes the same timestamp
    ''' data into both the XML and strDatosEnvio.
    ''' </summary>
    Sub DCG_Seccion_Datos_Generales()
        'Seccion datos generales
        sLinea = "<DG ID=""" & Trim(Datos_Compe.idCompe) & """"
        ' Only the free-text name goes through ANSI_To_UTF8, while the ids are trimmed and written
        ' as they are.
        sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"
        ' FCH is yyyyMMdd and HOR is HHmm. TS is the 14-digit yyyyMMddHHmmss. All parts come from
        ' one clock read.
        Dim dtAhora As Date = My.Computer.Clock.LocalTime
        ' A time of 9:07:02 gives HOR "0907" and ends TS with "090702", and because every part
        ' comes from dtAhora, FCH, HOR and TS always agree.
        sLinea = sLinea & " FCH=""" & String.Format("{0:0000}", dtAhora.Year) & _
                          String.Format("{0:00}", dtAhora.Month) & _
                          String.Format("{0:00}", dtAhora.Day) & """"
        sLinea = sLinea & " HOR=""" & String.Format("{0:00}", dtAhora.Hour) & _
                          String.Format("{0:00}", dtAhora.Minute) & """"
        ' FN and FG carry the same value, the file name without its directory.
        sLinea = sLinea & " FN=""" & Trim(sFichero_XML) & """"
        sLinea = sLinea & " FG=""" & Trim(sFichero_XML) & """"
        sLinea = sLinea & " TS=""" & String.Format("{0:0000}", dtAhora.Year) & _
                          String.Format("{0:00}", dtAhora.Month) & _
                          String.Format("{0:00}", dtAhora.Day) & _
                          String.Format("{0:00}", dtAhora.Hour) & _
                          String.Format("{0:00}", dtAhora.Minute) & _
                          String.Format("{0:00}", dtAhora.Second) & """"
        sLinea = sLinea & " DEP=""" & Trim(Datos_Compe.idDeporte) & """"
        sLinea = sLinea & " WIDSEASON=""" & Trim(Datos_Compe.idSeasonElvitra) & """"
        sLinea = sLinea & " WIDCOMP=""" & Trim(Datos_Compe.idCompeElvitra) & """"
        sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
        sLinea = sLinea & " TEMP=""" & Trim(Datos_Compe.Temporada) & """"
        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(vbTab & sLinea)

        'Pasar al array para enviar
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
    End Sub
    ''' <summary>
    ''' Builds one MySQL query over ODBC that counts active Carrusel rows with action 1 or 4 per
    ''' player and team in this competition.
    ''' </summary>
    Function DCG_Seccion_Jugadores(ByRef sMensaje As String) As Short
        Dim i As Integer
        Dim Err_Codigo As Short
        Dim iPto As Short = 0
        Dim odbcAdaptador As Odbc.OdbcDataAdapter
        Dim datatableTemp As DataTable

        Err_Codigo = 0

        sql = "SELECT  CRR.idJugador"
        sql = sql & ", JUG.nbJugador"
        sql = sql & ", EQU.idEquipo"
        sql = sql & ", EQU.nbEquipo"
        sql = sql & ", Count(*) as Total"
        sql = sql & " FROM Carrusel CRR"
        sql = sql & " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador = CRR.idJugador"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU ON EQU.idEquipo  = CRR.idEquipo"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        ' TO counts actions 1 and 4 together, while GP, computed further down, counts only action
        ' 4.
        sql = sql & "   AND idAccion IN(" & Trim(1) & "," & Trim(4) & ")"
        sql = sql & "   AND idEstado = 0"
        sql = sql & "   AND CRR.idJugador > 0"
        sql = sql & " GROUP BY CRR.idJugador, JUG.nbJugador, EQU.idEquipo, EQU.nbEquipo"
        ' Ties on Total are broken by player name, and LIMIT 0, 30 keeps the first 30 rows.
        sql = sql & " ORDER BY Total DESC, nbJugador"
        sql = sql & " LIMIT 0, 30"

        datatableTemp = New DataTable
        Try
            odbcAdaptador = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            odbcAdaptador.Fill(datatableTemp) : odbcAdaptador.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            ' On a query error the error is logged and the function returns 0 without writing JUG
            ' rows, so the caller still writes an empty Jugadores element.
            Exit Function
        End Try

        odbcAdaptador = Nothing

        For i = 0 To datatableTemp.Rows.Count - 1
            ' PTO is a 1-based running position, so tied players still get different numbers.
            iPto = iPto + 1
            sLinea = "<JUG PTO=""" & Trim(iPto) & """"
            sLinea = sLinea & " NID=""" & Trim(CStr(datatableTemp.Rows(i).Item("idJugador"))) & """"
            sLinea = sLinea & " NB=""" & ANSI_To_UTF8(Trim(CStr(datatableTemp.Rows(i).Item("nbJugador")))) & """"
            sLinea = sLinea & " CE=""" & Trim(CStr(datatableTemp.Rows(i).Item("idEquipo"))) & """"
            sLinea = sLinea & " NE=""" & ANSI_To_UTF8(Trim(CStr(datatableTemp.Rows(i).Item("nbEquipo")))) & """"
            sLinea = sLinea & " TO=""" & Trim(CStr(datatableTemp.Rows(i).Item("Total"))) & """"
            ' Runs one extra query per row, so up to 30 more queries per file.
            sLinea = sLinea & " GP=""" & Trim(Sacar_Atributo_Goles_Penalti(CLng(datatableTemp.Rows(i).Item("idJugador")))) & """"
            sLinea = sLinea & "></JUG>"
            streamWriter.WriteLine(vbTab & vbTab & sLinea)

        Next i

        datatableTemp = Nothing

    End Function
    ''' <summary>
    ''' Counts active action-4 rows for one player in this competition across all teams, and returns
    ''' 0 if the query fails.
    ''' </summary>
    Function Sacar_Atributo_Goles_Penalti(ByVal iJug As Long) As Short
        Dim datatableTemp As DataTable
        Dim Err_Codigo As Short = 0
        Dim odbcAdaptador As Odbc.OdbcDataAdapter

        sql = "SELECT  count(*) as Total"
        sql = sql & " FROM Carrusel CRR"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND idAccion IN(" & Trim(4) & ")"
        sql = sql & "   AND idEstado = 0"
        sql = sql & "   AND idJugador =" & Trim(iJug)

        datatableTemp = New DataTable
        Try
            odbcAdaptador = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            odbcAdaptador.Fill(datatableTemp) : odbcAdaptador.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try

        odbcAdaptador = Nothing

        ' A count query returns one row, so this guard matters only when Fill leaves the table
        ' empty, and CShort fails if the count exceeds 32767.
        If datatableTemp.Rows.Count > 0 Then
            Sacar_Atributo_Goles_Penalti = CShort(datatableTemp.Rows(0).Item("Total"))
        End If

        datatableTemp = Nothing
    End Function
End Module
