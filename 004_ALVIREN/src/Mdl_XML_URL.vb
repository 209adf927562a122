''' <summary>
''' Writes one XML file for a competition and delivers it, using state shared across the module
''' rather than parameters. URL_Generar builds the file name in sFichero_XML and opens the shared
''' streamWriter. It writes the root element, then the DG section, then one URLS list chosen by
''' Datos_Param.iITEM. It then closes the file, validates it on disk with Comprobar_Nodos_Xml, and
''' either registers it through SalvarFicheroAEnviar or copies it to the online folder. The section
''' writers append through streamWriter and sLinea, so they only work between the open and the close
''' in URL_Generar. URL_Get_Alias_Competicion is a separate alias lookup that keeps none of this
''' state.
''' </summary>
Module Mdl_Xml_URL
    ''' <summary>
    ''' Passes the message by reference to URL_Generar and returns its code unchanged.
    ''' </summary>
    Public Function URL_Preparar(ByRef sMensaje As String) As Short
        Return URL_Generar(sMensaje)
    End Function
    ''' <summary>
    ''' Returns 0 on success, -9999 when validation fails, -2003 when the copy fails, or the nonzero
    ''' code from SalvarFicheroAEnviar. sMensaje carries the matching text back to the caller.
    ''' </summary>
    Public Function URL_Generar(ByRef sMensaje As String) As Short

        URL_Generar = 0

        Dim i_Resultado As Integer
        Dim sDirectorioFinal As String = ""


        'PREPARAR EL NOMBRE DEL FICHERO XML -----------------------------------------------------------------------------------------------------
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        ' With TipoXml "ABC", iCom 123 and iURL 4, the name becomes "ABC_00123_04.Xml". Both
        ' numbers are zero-padded, so values longer than the padding still print all their digits.
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", Datos_Param.iURL)
        sFichero_XML = sFichero_XML & ".Xml"


        'CREAR FICHERO
        sDirectorioFinal = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
        ' False overwrites any earlier file of the same name, and the UTF8 encoding matches the
        ' declaration written below.
        streamWriter = New System.IO.StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorioFinal & sFichero_XML), False, System.Text.Encoding.UTF8)
        ' If any write fails, the Catch closes the writer and clears the shared reference before
        ' rethrowing, so no validation or delivery happens.
        Try


        streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
        streamWriter.WriteLine("<" & "Competicion" & ">")


        'DATOS GENERALES -----------------------------------------
        URL_Seccion_Datos_Generales()

        'BLOQUE PRINCIPAL -1----------------------------------------
        Select Case Datos_Param.iITEM
            ' Value 7 lists rows from JugadoresTemporadas and 6 lists rows from EquiposTemporadas.
            ' Any other value leaves only the DG element inside the root.
            Case 7
                URL_Seccion_Urls_Pilotos()
            Case 6
                URL_Seccion_Urls_Equipos()
        End Select


        streamWriter.WriteLine("</" & "Competicion" & ">")
        Catch
            streamWriter.Close()
            streamWriter = Nothing
            Throw
        End Try
        ' The file must be flushed and closed before Comprobar_Nodos_Xml reads it back from disk.
        streamWriter.Flush()
        streamWriter.Close()
        streamWriter = Nothing

        'validarlo!!!!!!!!
        sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sDirectorioFinal & sFichero_XML, "<CRR>," &
                                                                                                   "<DG," &
                                                                                                   "<RES>," &
                                                                                                   "<RE," &
                                                                                                   "<GOL," &
                                                                                                   "<TAR," &
                                                                                                   "<RCTOS>," &
                                                                                                   "<RC")
        ' A non-empty message means validation failed, so the file stays only in the storage
        ' folder and is neither registered nor copied.
        If sMensaje <> "" Then
            Return (-9999) 'ERROR de validación del XML
        End If


        ' The check ignores case: any Directorio_OnLine containing "REMOTO" selects registration
        ' instead of a direct copy.
        If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then

            'Guardar este fichero en la carpeta de Envios_Ficherios /Envios_Resultados
            i_Resultado = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sDirectorioFinal & sFichero_XML, sMensaje)
            If i_Resultado <> 0 Then
                sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & sDirectorioFinal & sFichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                Return CShort(i_Resultado)
            Else
                ' bErrorGenerando is cleared only on the two success paths. In this branch the
                ' return value stays at the initial 0, and sMensaje keeps whatever
                ' SalvarFicheroAEnviar left in it.
                bErrorGenerando = False 'dado de alta en la base de datos
            End If


        Else

            'NO Estamos en la opcion REMOTA--------------------------------------------
            Try
                'Copiar ese fichero al path OnLine

                FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorioFinal & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML))

                ' The copy goes from the storage path to Unidad_OnLine plus Directorio_OnLine
                ' under the same file name.
                bErrorGenerando = False
                sMensaje = "FICHEROS GENERADOS EN" & vbCr & vbCr & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine

            Catch err As Exception
                ' Any exception from the copy becomes code -2003, and the original exception text
                ' is discarded.
                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorioFinal & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                Return -2003
            End Try


        End If

    End Function
    ''' <summary>
    ''' Reads sFichero_XML for the FN and FG attributes, so URL_Generar must set the name before
    ''' calling this.
    ''' </summary>
    Public Sub URL_Seccion_Datos_Generales()

        'idCompe
        sLinea = "<DG ID=""" & String.Format("{0:0000}", Datos_Compe.idCompe) & """"
        'descripcion completa y detallada
        sLinea = sLinea & " Des=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"
        ' Des and DES carry the same trimmed name, just as CD and DEP both carry idDeporte.
        sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & """"
        sLinea = sLinea & " CD=""" & Trim(CStr(Datos_Compe.idDeporte)) & """"
        sLinea = sLinea & " DEP=""" & Trim(CStr(Datos_Compe.idDeporte)) & """"
        sLinea = sLinea & " TEQU=""" & Trim(CStr(Datos_Compe.idTipoEquipo)) & """"
        sLinea = sLinea & " FN=""" & Trim(sFichero_XML) & """"
        sLinea = sLinea & " FG=""" & Trim(sFichero_XML) & """"
        sLinea = sLinea & " DIV=""" & Trim(CStr(Datos_Compe.Division)) & """"
        Dim dtAhora As Date = My.Computer.Clock.LocalTime
        ' Local time as a 14-digit string in year, month, day, hour, minute and second order.
        sLinea = sLinea & " TS=""" & String.Format("{0:0000}", dtAhora.Year) & String.Format("{0:00}", dtAhora.Month) & String.Format("{0:00}", dtAhora.Day) & String.Format("{0:00}", dtAhora.Hour) & String.Format("{0:00}", dtAhora.Minute) & String.Format("{0:00}", dtAhora.Second) & """"
        sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
        sLinea = sLinea & " TEMP=""" & Trim(CStr(Datos_Compe.Temporada)) & """"

        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(vbTab & sLinea)

        'Resetear los datos que proceden para el envio del archivo
        Call ResetStrArchivoEnviar()
        ' ResetStrArchivoEnviar runs first, so any strDatosEnvio field not assigned below keeps
        ' its reset value.
        strDatosEnvio.SiglasServicio = Datos_DLL.TipoXml
        strDatosEnvio.nbServicio = sFichero_XML

        strDatosEnvio.SiglasServicioEnHeader = Datos_DLL.TipoXml
        strDatosEnvio.idCompe = Datos_Compe.idCompe
        strDatosEnvio.idCompeUnico = Datos_Compe.idCompeUnico
        strDatosEnvio.idTemp = Datos_Compe.Temporada
        strDatosEnvio.idDep = CInt(Datos_Compe.idDeporte)
        ' These identifiers are set to zero and the Valde fields to empty strings explicitly,
        ' rather than relying on the reset.
        strDatosEnvio.idLoc = 0
        strDatosEnvio.idVis = 0
        strDatosEnvio.idTabla = 0
        strDatosEnvio.FG = sFichero_XML
        strDatosEnvio.FN = sFichero_XML

        strDatosEnvio.ValdeGameId = ""
        strDatosEnvio.ValdeMatchDay = ""

    End Sub
    ''' <summary>
    ''' The left joins keep teams that have no name or alias row, and IFNULL turns those gaps into
    ''' empty strings so CStr never receives DBNull.
    ''' </summary>
    Public Sub URL_Seccion_Urls_Equipos()

        sql = "SELECT TEM.idEquipo as idEquipo"
        sql = sql & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sql = sql & ", IFNULL(ALI.nbAlias,'') as nbAlias"
        sql = sql & " FROM EquiposTemporadas TEM"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU  ON EQU.idEquipo = TEM.idEquipo"
        ' The alias type is the same iITEM value that chose this section, so only aliases of that
        ' type match.
        sql = sql & " LEFT OUTER JOIN Alias     ALI  ON ALI.idTipoItem = " & Datos_Param.iITEM.ToString
        sql = sql & "                               AND ALI.idItem     = TEM.idEquipo"
        sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))

        Dim tablaPrincipal As New DataTable
        Dim adaptador As Odbc.OdbcDataAdapter
        Try
            adaptador = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            adaptador.Fill(tablaPrincipal)
            adaptador.Dispose()
        Catch ex As Exception
            ' On a query failure the method logs the error and returns without writing URLS, and
            ' URL_Generar still closes and validates the file.
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        adaptador = Nothing

        'BLOQUE PRINCIPAL - 1 --------------------------------------------------
        sLinea = "<URLS>"
        streamWriter.WriteLine(vbTab & sLinea)

        ' With zero rows the output is an empty URLS element.
        For i As Integer = 0 To tablaPrincipal.Rows.Count - 1

            sLinea = "<URL ID=""" & Trim(CStr(tablaPrincipal.Rows(i)("idEquipo"))) & """"
            sLinea = sLinea & " NB=""" & ANSI_To_UTF8(Trim(CStr(tablaPrincipal.Rows(i)("nbEquipo")))) & """"
            sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(CStr(tablaPrincipal.Rows(i)("nbAlias")))) & """"
            sLinea = sLinea & "></URL>"
            streamWriter.WriteLine(vbTab & vbTab & sLinea)

        Next
        tablaPrincipal = Nothing

        sLinea = "</URLS>"
        streamWriter.WriteLine(vbTab & sLinea)

    End Sub
    ''' <summary>
    ''' Follows the same steps as the team list, but adds each row's team id as CE.
    ''' </summary>
    Public Sub URL_Seccion_Urls_Pilotos()

        sql = "SELECT TEM.idJugador as idJugador"
        sql = sql & ", TEM.idEquipo as idEquipo"
        sql = sql & ", IFNULL(JUG.nbJugador,'') as nbJugador"
        sql = sql & ", IFNULL(ALI.nbAlias,'') as nbAlias"
        sql = sql & " FROM JugadoresTemporadas TEM"
        sql = sql & " LEFT OUTER JOIN Jugadores   JUG  ON JUG.idJugador = TEM.idJugador"
        ' This alias join matches idItem against the player id instead of the team id.
        sql = sql & " LEFT OUTER JOIN Alias       ALI  ON ALI.idTipoItem = " & Datos_Param.iITEM.ToString
        sql = sql & "                               AND ALI.idItem     = TEM.idJugador"
        sql = sql & " WHERE idCompe = " & Trim(CStr(Datos_Compe.idCompe))

        Dim tablaPrincipal As New DataTable
        Dim adaptador As Odbc.OdbcDataAdapter
        Try
            adaptador = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            adaptador.Fill(tablaPrincipal)
            adaptador.Dispose()
        Catch ex As Exception
            ' As with teams, a failed query leaves the file without a URLS element.
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        adaptador = Nothing

        'BLOQUE PRINCIPAL - 1 --------------------------------------------------
        sLinea = "<URLS>"
        streamWriter.WriteLine(vbTab & sLinea)

        For i As Integer = 0 To tablaPrincipal.Rows.Count - 1

            sLinea = "<URL ID=""" & Trim(CStr(tablaPrincipal.Rows(i)("idJugador"))) & """"
            sLinea = sLinea & " CE=""" & Trim(CStr(tablaPrincipal.Rows(i)("idEquipo"))) & """"
            sLinea = sLinea & " NB=""" & ANSI_To_UTF8(Trim(CStr(tablaPrincipal.Rows(i)("nbJugador")))) & """"
            sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(CStr(tablaPrincipal.Rows(i)("nbAlias")))) & """"
            sLinea = sLinea & "></URL>"
            streamWriter.WriteLine(vbTab & vbTab & sLinea)

        Next
        tablaPrincipal = Nothing

        sLinea = "</URLS>"
        streamWriter.WriteLine(vbTab & sLinea)

    End Sub

    ''' <summary>
    ''' Looks up the alias with idTipoItem 1, idItem equal to idCom and idAlias equal to iAlias. It
    ''' returns nbCom when no row exists, and an empty string when the query throws.
    ''' </summary>
    Public Function URL_Get_Alias_Competicion(ByVal iAlias As Int16, ByVal idCom As Int32, ByVal nbCom As String) As String

        URL_Get_Alias_Competicion = ""

        sql = "SELECT * FROM Alias"
        sql = sql & " WHERE idTipoItem = " & Trim(CStr(1))
        sql = sql & "   AND idItem = " & Trim(CStr(idCom))
        sql = sql & "   AND idAlias = " & Trim(CStr(iAlias))

        Dim tablaAlias As New DataTable
        Dim adaptador As Odbc.OdbcDataAdapter
        Try
            adaptador = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            adaptador.Fill(tablaAlias)
            adaptador.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        adaptador = Nothing

        If tablaAlias.Rows.Count > 0 Then
            ' If several rows match, the first row returned is used.
            URL_Get_Alias_Competicion = tablaAlias.Rows(0).Item("nbAlias")
        Else
            URL_Get_Alias_Competicion = nbCom
        End If

        tablaAlias = Nothing

    End Function


End Module
