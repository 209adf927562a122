' Builds an XML reference file for the current competition, containing a header, countries,
' television entries, agency categories and time zones. It then checks that the main nodes are
' present and publishes the file, either through a remote send queue or by copying it to the
' online directory. TPA_Preparar only delegates to TPA_Generar. TPA_Generar writes every line as
' raw text through the module-level streamWriter and sLinea, and runs its queries over the shared
' odbcMysql connection. Every failure sets a negative code and a message, then jumps to one exit
' that closes any writer still open.
Imports System.Text
Imports System.IO
Imports System.Data.Odbc
Imports System.Xml
Imports System.Xml.XPath
Module Mdl_Xml_TPA

    ''' <summary>
    ''' Returns exactly what TPA_Generar returns, and sMensaje passes through by reference, so the
    ''' caller sees the same error text.
    ''' </summary>
    Function TPA_Preparar(ByRef sMensaje As String) As Short
        TPA_Preparar = TPA_Generar(sMensaje)
    End Function


    ''' <summary>
    ''' Nothing assigns the function value on the success path, so a Short defaults to 0. Failures
    ''' give -3000 for query or unexpected exceptions, -9999 for a failed node check, -2003 for a
    ''' failed local copy, or the nonzero code from SalvarFicheroAEnviar.
    ''' </summary>
    Function TPA_Generar(ByRef sMensaje As String) As Short
        Dim iReturn As Integer

        Dim j As Integer
        Dim dtP As DataTable

        Dim odbcDat As OdbcDataAdapter

        Dim sDirectorio As String

        ' The competition number is padded to five digits, so with TipoXml "TPA" and iCom 42 the
        ' name is "TPA_00042.Xml".
        Sfichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom) & ".Xml"

        ' Each competition gets its own folder under the storage directory, named with the same
        ' padded number and ending in a backslash, e.g. "00042\".
        sDirectorio = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

        ' The writer is opened before the Try, so a path that cannot be opened raises out of the
        ' function instead of producing -3000. It overwrites any earlier file with UTF-8 text.
        streamWriter = New StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & Sfichero_XML), False, System.Text.Encoding.UTF8)
        Try

            ' The document is assembled as plain text, so every opening tag written here needs its
            ' matching closing line further down.
            streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
            streamWriter.WriteLine("<MIRARIX>")
            '***********************************************************************************
            '* Crear cabecera del fichero XML
            '***********************************************************************************
            sLinea = "<DG ID=""1"" "
            ' FN and FG both carry the same generated file name; DES is fixed text passed through
            ' ANSI_To_UTF8.
            sLinea = sLinea & "DES=""" & ANSI_To_UTF8("Listado de paises, siglas Mirarix, siglas ISO 3166 y código númerico MiraRix") & """"
            sLinea = sLinea & " FN=""" & Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom) & ".Xml"""
            sLinea = sLinea & " FG=""" & Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom) & ".Xml"""
            sLinea = sLinea & " TS="""
            ' TS is built as year, month, day, hour, minute and second, each zero-padded, giving
            ' 14 digits; month 3 and hour 7 become "03" and "07".
            sLinea = sLinea & String.Format("{0:0000}", Year(Today))
            sLinea = sLinea & String.Format("{0:00}", Month(Today))
            sLinea = sLinea & String.Format("{0:00}", Microsoft.VisualBasic.DateAndTime.Day(Today))
            sLinea = sLinea & String.Format("{0:00}", Microsoft.VisualBasic.Hour(TimeOfDay))
            sLinea = sLinea & String.Format("{0:00}", Microsoft.VisualBasic.Minute(TimeOfDay))
            sLinea = sLinea & String.Format("{0:00}", Second(TimeOfDay))
            sLinea = sLinea & """"
            sLinea = sLinea & " DEP=""" & Trim(Datos_Compe.idDeporte) & """"
            sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
            sLinea = sLinea & " TEMP=""" & Trim(Datos_Compe.Temporada) & """"
            sLinea = sLinea & "></DG>"
            streamWriter.WriteLine(vbTab & sLinea)

            '--------------------------------------------------
            ' Inicializar matriz para enviar el fichero
            ' a los diferentes servicios que interesen
            '--------------------------------------------------
            ResetStrArchivoEnviar()
            ' These fields are filled after ResetStrArchivoEnviar so the reset does not wipe them.
            ' Local, visitor and table ids are zero and the game fields are empty for this file.
            strDatosEnvio.SiglasServicio = Datos_DLL.TipoXml
            strDatosEnvio.nbServicio = Sfichero_XML
            strDatosEnvio.SiglasServicioEnHeader = Datos_DLL.TipoXml
            strDatosEnvio.idCompe = Datos_Compe.idCompe
            strDatosEnvio.idCompeUnico = Datos_Compe.idCompeUnico
            strDatosEnvio.idTemp = Datos_Compe.Temporada
            strDatosEnvio.idDep = Datos_Compe.idDeporte
            strDatosEnvio.idLoc = 0
            strDatosEnvio.idVis = 0
            strDatosEnvio.idTabla = 0
            strDatosEnvio.FG = Sfichero_XML
            strDatosEnvio.FN = Sfichero_XML
            strDatosEnvio.ValdeGameId = ""
            strDatosEnvio.ValdeMatchDay = ""

            '*******************************************************************************
            '* Sacamos lista de paises GECA sport
            '*******************************************************************************
            sql = " SELECT idPais"
            ' The countries are ordered by nbPais, so the PAIS elements come out alphabetically by
            ' name.
            sql = sql & ", Pais"
            sql = sql & ", nbPais"
            sql = sql & ", PaisINT"
            sql = sql & ", nbPaisINT"
            sql = sql & ", idPaisISO"
            sql = sql & ", AlfaISO3"
            sql = sql & ", nbPaisPOR"
            sql = sql & " FROM Paises"
            sql = sql & " ORDER BY nbPais"
            dtP = New DataTable

            Try
                ' If Fill throws, Dispose is skipped, and the catch logs the error, returns -3000
                ' and leaves a partial file on disk that is never checked.
                odbcDat = New OdbcDataAdapter(sql, odbcMysql)
                odbcDat.Fill(dtP)
                odbcDat.Dispose()

            Catch ex As Exception

                WriteLog(ex.ToString)
                TPA_Generar = -3000
                sMensaje = ex.ToString
                GoTo fin_del_programa
            End Try
            odbcDat = Nothing

            streamWriter.WriteLine(vbTab & "<Paises>")

            ' An empty table writes only the <Paises> wrapper; the later node check then misses
            ' <PAIS and the function returns -9999.
            For j = 0 To dtP.Rows.Count - 1
                sLinea = "<PAIS IDGS=""" & Trim(dtP.Rows(j)("idPais")) & """ "
                ' NB is the upper-cased name while NBGS keeps the stored case of the same column.
                sLinea = sLinea & "NB=""" & ANSI_To_UTF8(Trim(UCase(dtP.Rows(j)("nbPais")))) & """ "
                sLinea = sLinea & "NBGS=""" & ANSI_To_UTF8(Trim(dtP.Rows(j)("nbPais"))) & """ "
                sLinea = sLinea & "NBCOI=""" & ANSI_To_UTF8(Trim(dtP.Rows(j)("nbPaisINT"))) & """ "
                sLinea = sLinea & "SIGLASGS=""" & ANSI_To_UTF8(Trim(dtP.Rows(j)("Pais"))) & """ "
                sLinea = sLinea & "SIGLASCOI=""" & ANSI_To_UTF8(Trim(dtP.Rows(j)("PaisINT"))) & """ "
                ' The code asks for IdpaisISO while the query selects idPaisISO. DataTable falls
                ' back to a case-insensitive column match, so this still resolves. Numeric ids
                ' here and in IDGS skip ANSI_To_UTF8.
                sLinea = sLinea & "IDISO3166=""" & Trim(dtP.Rows(j)("IdpaisISO")) & """ "
                sLinea = sLinea & "SISO3166=""" & ANSI_To_UTF8(Trim(dtP.Rows(j)("AlfaISO3"))) & """ "

                sLinea = sLinea & "NBPOR=""" & ANSI_To_UTF8(Trim(dtP.Rows(j)("nbPaisPOR"))) & """ "


                ' The trailing space left after the last attribute produces `NBPOR="x" ></PAIS>`,
                ' which XML accepts.
                sLinea = sLinea & "></PAIS>"
                streamWriter.WriteLine(vbTab & vbTab & sLinea)
            Next j

            dtP = Nothing

            ' The node check expects <Teles and <TELE after this section, so those must come from
            ' the Sacar_Televisones call that follows.
            streamWriter.WriteLine(vbTab & "</Paises>")

            '*******************************************************************************
            '* Sacamos lista de televisones
            '*******************************************************************************
            Sacar_Televisones()

            '*******************************************************************************
            '* Sacamos listado de categorias de las agencias
            '*******************************************************************************
            sql = "SELECT idConcepto"
            sql = sql & ", nbConcepto"
            sql = sql & ", abrConcepto"
            sql = sql & " FROM Conceptos "
            ' Only rows of this single concept type are exported, ordered by id.
            sql = sql & " WHERE idTipo = 12"
            sql = sql & " ORDER BY idConcepto"
            dtP = New DataTable

            Try
                odbcDat = New OdbcDataAdapter(sql, odbcMysql)
                odbcDat.Fill(dtP)
                odbcDat.Dispose()

            Catch ex As Exception

                WriteLog(ex.ToString)
                TPA_Generar = -3000
                sMensaje = ex.ToString
                GoTo fin_del_programa
            End Try
            odbcDat = Nothing

            streamWriter.WriteLine(vbTab & "<CatAgencia>")

            For j = 0 To dtP.Rows.Count - 1
                ' IdConcepto differs in case from the selected idConcepto and resolves through the
                ' same case-insensitive column lookup.
                sLinea = "<CAT ID=""" & Trim(dtP.Rows(j)("IdConcepto")) & """"
                sLinea = sLinea & " NB=""" & ANSI_To_UTF8(Trim(dtP.Rows(j)("nbConcepto"))) & """"
                sLinea = sLinea & " NC=""" & ANSI_To_UTF8(Trim(dtP.Rows(j)("abrConcepto"))) & """"
                sLinea = sLinea & "></CAT>"
                streamWriter.WriteLine(vbTab & vbTab & sLinea)
            Next j

            dtP = Nothing

            streamWriter.WriteLine(vbTab & "</CatAgencia>")
            '*******************************************************************************
            '* Sacamos listado de TImeZones
            '*******************************************************************************
            sql = "SELECT idZona"
            ' Time zones come out ordered by idZona.
            sql = sql & ", Pais_Zona"
            sql = sql & ", idPaisISO"
            sql = sql & ", LatLong"
            sql = sql & " FROM TimeZones "
            sql = sql & " ORDER BY idZona"
            dtP = New DataTable

            Try
                odbcDat = New OdbcDataAdapter(sql, odbcMysql)
                odbcDat.Fill(dtP)
                odbcDat.Dispose()

            Catch ex As Exception

                WriteLog(ex.ToString)
                TPA_Generar = -3000
                sMensaje = ex.ToString
                GoTo fin_del_programa
            End Try
            odbcDat = Nothing

            sLinea = "<TimeZones>"
            streamWriter.WriteLine(vbTab & sLinea)
            For j = 0 To dtP.Rows.Count - 1
                sLinea = "<TZ IDTZ=""" & Trim(dtP.Rows(j)("idZona")) & """"
                sLinea = sLinea & " NB=""" & ANSI_To_UTF8(Trim(dtP.Rows(j)("Pais_Zona"))) & """"
                sLinea = sLinea & " IDISO3166=""" & Trim(dtP.Rows(j)("idPaisISO")) & """"
                ' IDTZ, IDISO3166 and LL are written as stored, without ANSI_To_UTF8; only the
                ' zone name is converted.
                sLinea = sLinea & " LL=""" & Trim(dtP.Rows(j)("LatLong")) & """"
                sLinea = sLinea & "></TZ>"
                streamWriter.WriteLine(vbTab & vbTab & sLinea)
            Next j

            dtP = Nothing
            sLinea = "</TimeZones>"
            streamWriter.WriteLine(vbTab & sLinea)

            streamWriter.WriteLine("</MIRARIX>")

            ' The writer is flushed and closed before the check reads the file, so the check sees
            ' complete content. Setting it to Nothing makes the exit block skip a second close.
            streamWriter.Flush()
            streamWriter.Close()
            streamWriter = Nothing

            '*******************************************************************************
            '* Comprobar el fichero generado para ver que se han generado los 
            '* nodos principales
            '*******************************************************************************
            sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorio & Sfichero_XML, "<MIRARIX>,<DG,<Paises,<PAIS,<Teles,<TELE,<CatAgencia,<CAT,<TimeZones,<TZ")
            ' Comprobar_Nodos_Xml is given comma-separated tag starts without ">", so tags with
            ' attributes still match. Any non-empty result counts as failure and becomes the
            ' returned message.
            If sMensaje <> "" Then
                TPA_Generar = -9999
                GoTo fin_del_programa
            End If

            '******************************************************************************************
            'Detectar si hay que salvar al servidor o no
            '******************************************************************************************
            If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then

                '*********************************************************************************************
                '* SE HA DE ENVIAR AL DIRECTORIO REMOTO
                '*********************************************************************************************
                iReturn = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sDirectorio & Sfichero_XML, sMensaje)

                ' This branch runs when Directorio_OnLine contains "REMOTO" in any case. A nonzero
                ' code from SalvarFicheroAEnviar is returned unchanged, and its message is wrapped
                ' with the file path.
                If iReturn <> 0 Then

                    sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & sDirectorio & Sfichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje

                    TPA_Generar = iReturn
                    GoTo fin_del_programa

                End If

                ' bErrorGenerando is cleared only on the two success paths; every failure leaves
                ' it as it was.
                bErrorGenerando = False

            Else

                '*********************************************************************************************
                '* COPIA DE FICHERO EN LOCAL, NO ES REMOTO
                '*********************************************************************************************
                Try
                    ' The local branch copies from the storage path to Unidad_OnLine plus
                    ' Directorio_OnLine under the same file name, with both paths passed through
                    ' RutaLocal.
                    FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & Sfichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & Sfichero_XML))
                    bErrorGenerando = False

                Catch ex As Exception


                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & Sfichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & Sfichero_XML

                    ' Unlike the query failures, this path does not call WriteLog, and the
                    ' exception text is not kept in sMensaje.
                    TPA_Generar = -2003
                    GoTo fin_del_programa
                End Try

            End If

        Catch ex As Exception
            ' Anything not caught earlier lands here, such as a missing column while writing rows
            ' or an exception from Sacar_Televisones.
            WriteLog(ex.ToString)
            TPA_Generar = -3000
            sMensaje = ex.ToString
        End Try

fin_del_programa:
        ' Both the GoTo jumps and normal completion reach this block. The writer is still open
        ' only when the run failed before the close above, and closing it here releases the
        ' partial file.
        If streamWriter IsNot Nothing Then
            streamWriter.Close()
            streamWriter = Nothing
        End If
    End Function

End Module
