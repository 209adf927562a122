' Builds an XML listing of TV channels for the current competition in a per-competition storage
' folder, checks that the expected nodes are present, and then either registers the file for
' remote sending or copies it to the online folder. TTV_Preparar only delegates to TTV_Generar.
' TTV_Generar opens the module-level streamWriter and writes the root and DG header, then calls
' Sacar_Televisones, which appends the Teles block through that same shared writer.
' Sacar_Televisones therefore has to run while the writer is open, between the header and the
' closing root tag. A return of 0 means success; a non-zero return comes with text in sMensaje.
Imports System.IO
Imports System.Data.Odbc
Imports System.Text

Module Mdl_Xml_TTV


    Public Function TTV_Preparar(ByRef sMensaje As String) As Short

        TTV_Preparar = TTV_Generar(sMensaje)

    End Function

    Public Function TTV_Generar(ByRef sMensaje As String) As Short

        Dim sDirectorio As String
        Dim RetVal As Integer

        TTV_Generar = 0

        ' With iCom 42, the name is TipoXml followed by "_00042.Xml". The same name is also used
        ' for the FN and FG attributes and for the send record.
        sFichero_XML = Datos_DLL.TipoXml & "_" & Format(Datos_Param.iCom, "00000") & ".Xml"

        sDirectorio = Datos_DLL.Directorio_Almacen & Format(Datos_Param.iCom, "00000") & "\"

        ' Passing False for append overwrites any earlier file. The writer is created before the
        ' Try, so a failure to open it reaches the caller rather than returning -3000.
        streamWriter = New StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML), False, Encoding.UTF8)

        Try
            streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
            streamWriter.WriteLine("<MIRARIX>")

            sLinea = "<DG ID=""1"" "

            sLinea = sLinea & "DES=""" & ANSI_To_UTF8("Listado de TV's que aparecen en los calendariso de las competiciones") & """"
            sLinea = sLinea & " FN=""" & Datos_DLL.TipoXml & "_" & Format(Datos_Param.iCom, "00000") & ".Xml"""
            sLinea = sLinea & " FG=""" & Datos_DLL.TipoXml & "_" & Format(Datos_Param.iCom, "00000") & ".Xml"""

            ' TS is a 14-digit local timestamp, zero-padded, ordered from year down to second.
            sLinea = sLinea & " TS="""
            sLinea = sLinea & Format(Year(Today), "0000")
            sLinea = sLinea & Format(Month(Today), "00")
            sLinea = sLinea & Format(Day(Today), "00")
            sLinea = sLinea & Format(Hour(TimeOfDay), "00")
            sLinea = sLinea & Format(Minute(TimeOfDay), "00")
            sLinea = sLinea & Format(Second(TimeOfDay), "00")
            sLinea = sLinea & """"

            sLinea = sLinea & " DEP=""" & Trim(Datos_Compe.idDeporte) & """"
            sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
            sLinea = sLinea & " TEMP=""" & Trim(Datos_Compe.Temporada) & """"
            sLinea = sLinea & "></DG>"
            streamWriter.WriteLine(Chr(9) & sLinea)


            ' Clears and refills the shared strDatosEnvio record for this file. The match and
            ' table fields are set to zero or empty.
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


            Sacar_Televisones()

            streamWriter.WriteLine("</MIRARIX>")

            streamWriter.Flush()
            streamWriter.Close()
            streamWriter = Nothing


            ' A non-empty message means one of the listed node markers is missing from the written
            ' file. For example, if Sacar_Televisones returns early, there is no "<Teles" and the
            ' result is -9999.
            sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, "<MIRARIX>,<DG,<Teles,<TELE")

            If sMensaje <> "" Then
                TTV_Generar = -9999
                Exit Function
            End If


            ' The route is chosen by a case-insensitive search for "REMOTO" in the online
            ' directory setting.
            If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
                RetVal = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, sMensaje)

                If RetVal <> 0 Then
                    sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML _
                        & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                    ' CShort throws if RetVal lies outside the Short range, and the outer Catch
                    ' then turns that into -3000.
                    TTV_Generar = CShort(RetVal)
                    Exit Function
                Else
                    bErrorGenerando = False
                End If

            Else

                Try
                    FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML))
                    bErrorGenerando = False

                Catch ex As Exception
                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML _
                        & " en el directorio " & Datos_DLL.Unidad_OnLine & sFichero_XML
                    TTV_Generar = -2003
                    Exit Function
                End Try
            End If

        Catch ex As Exception
            ' Any unexpected exception inside the Try returns -3000, with the full exception text
            ' placed in sMensaje.
            TTV_Generar = -3000
            sMensaje = ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' Reads the class-1 channels ordered by idTV and writes one TELE element per row inside a
    ''' Teles element, using the already-open streamWriter.
    ''' </summary>
    Public Sub Sacar_Televisones()

        sql = "SELECT idTV"
        sql = sql & ", nbTV"
        sql = sql & ", abrTV"
        sql = sql & ", idTipo"
        sql = sql & ", idsTelevisiones"
        sql = sql & " FROM Televisiones "
        sql = sql & " WHERE idClase = 1"
        sql = sql & " ORDER BY idTV"

        Dim RsRecordset As New DataTable
        Dim adapter As OdbcDataAdapter

        Try
            adapter = New OdbcDataAdapter(sql, odbcMysql)
            adapter.Fill(RsRecordset)
            adapter.Dispose()
        Catch ex As Exception
            ' If the query fails, the error is logged and nothing is written, not even the Teles
            ' tags.
            WriteLog(ex.ToString)
            Exit Sub
        End Try

        adapter = Nothing

        sLinea = "<Teles>"
        streamWriter.WriteLine(Chr(9) & sLinea)

        For k As Integer = 0 To RsRecordset.Rows.Count - 1
            ' Each row has its own Try, so a bad row is logged and skipped while the other rows
            ' are still written. A half-built line is never written, because WriteLine comes last.
            Try
                sLinea = "<TELE ID=""" & Trim(RsRecordset.Rows(k)("idTV")) & """"
                sLinea = sLinea & " NB=""" & ANSI_To_UTF8(Trim(RsRecordset.Rows(k)("nbTV"))) & """"
                sLinea = sLinea & " NC=""" & ANSI_To_UTF8(Trim(RsRecordset.Rows(k)("abrTV"))) & """"

                ' For idTipo 1, CTVS is empty. For 2, the first and last characters of
                ' idsTelevisiones are dropped, so ",3,7," becomes "3,7". Any other idTipo leaves
                ' out CTVS entirely. A value shorter than 2 characters gives Mid a negative
                ' length, which throws, so that row is skipped.
                Select Case RsRecordset.Rows(k)("idTipo")
                    Case 1
                        sLinea = sLinea & " CTVS="""""
                    Case 2
                        sLinea = sLinea & " CTVS=""" & Mid(RsRecordset.Rows(k)("idsTelevisiones"), 2, Len(RsRecordset.Rows(k)("idsTelevisiones")) - 2) & """"
                End Select


                sLinea = sLinea & "></TELE>"

                streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)

            Catch ex As Exception
                WriteLog(ex.ToString)
            End Try

        Next

        RsRecordset = Nothing

        sLinea = "</Teles>"
        streamWriter.WriteLine(Chr(9) & sLinea)


    End Sub

End Module
