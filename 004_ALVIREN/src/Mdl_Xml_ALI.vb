''' <summary>
''' Builds one XML file for a competition containing its general data plus either its team list or
''' its calendar rounds, each tagged with alias names, then checks the file's nodes and hands it on
''' for sending. ALI_Preparar delegates to ALI_Generar, which opens the module-level streamWriter,
''' writes the root element and calls the section writers in order. Each section writer appends to
''' that same writer, so it must be open before they run, and it is closed only after they return.
''' Alias ids come from ALI_Sacar_Lista_de_idAlias as a comma-separated string that each section
''' splits; id n becomes an attribute ALIASn, and id 2 is renamed to plain ALIAS. All reads go
''' through the shared odbcMysql connection, with query text built in the shared sql variable.
''' </summary>
Module Mdl_Xml_ALI


    ''' <summary>
    ''' Passes sMensaje by reference so the text set by ALI_Generar reaches the caller, and returns
    ''' its code unchanged.
    ''' </summary>
    Public Function ALI_Preparar(ByRef sMensaje As String) As Short
        '---------------------------------------------------------------------------------------------------
        ' Generar el fichero XML para enviar 
        '----------------------------------------------------------------------------------------------------
        '
        ALI_Preparar = ALI_Generar(sMensaje)
        '
    End Function
    ''' <summary>
    ''' Returns 0 on success, -9999 when node checking reports a problem, -2003 when the copy fails,
    ''' or the nonzero code from SalvarFicheroAEnviar; sMensaje carries back either the error text
    ''' or the success message.
    ''' </summary>
    Public Function ALI_Generar(ByRef sMensaje As String) As Short
        '---------------------------------------------------------------------------------------------------
        ' Generar el fichero XML para enviar 
        '----------------------------------------------------------------------------------------------------
        '
        Dim sCarpetaCompeticion As String
        Dim nReturn As Integer
        Dim bOk As Boolean

        ALI_Generar = 0
        '
        ' Crear el archivo en disco duro: TipoXml_00020.Xml
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        sFichero_XML = sFichero_XML & ".Xml"
        '
        sCarpetaCompeticion = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
        ' Append = False overwrites any earlier file with the same name. The writer is the shared
        ' field that the section subs write into.
        streamWriter = New System.IO.StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & sCarpetaCompeticion & sFichero_XML), False, System.Text.Encoding.UTF8)
        streamWriter.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " standalone=""yes""" & "?>")
        streamWriter.WriteLine("<Competicion>")
        '
        '---------------------------------------------------------------------------------------------------
        ' Seccion Datos Generales
        '----------------------------------------------------------------------------------------------------
        '
        ALI_Seccion_Datos_Generales()
        '
        '---------------------------------------------------------------------------------------------------
        ' Seccion Equipos, de Motor
        '----------------------------------------------------------------------------------------------------
        '
        Select Case Datos_Compe.idDeporte
            Case Is = 11 : bOk = True  ' TENIS
            Case Is = 10 : bOk = True  ' TENIS Exchange
            Case Is = 111 : bOk = True  ' PADEL
            Case Else : bOk = False
        End Select
        ' Only sports 11, 10 and 111 get the calendar-based ALI_Seccion_Motor; every other sport
        ' gets the Equipos team list.
        If bOk Then
            ALI_Seccion_Motor()
        Else
            ALI_Seccion_Equipos()
        End If
        '
        '---------------------------------------------------------------------------------------------------
        '
        streamWriter.WriteLine("</Competicion>")
        ' Flushing and closing must come before Comprobar_Nodos_Xml reads the file back from disk.
        ' Clearing the field means the next call opens a fresh writer.
        streamWriter.Flush()
        streamWriter.Close()
        streamWriter = Nothing
        '
        sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sCarpetaCompeticion & sFichero_XML, "<CRR>,<DG," & "<RES>,<RE,<GOL,<TAR,<RCTOS>,<RC")
        If Not sMensaje = "" Then
            Return -9999
        End If
        '
        If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
            ' sMensaje is handed in and may be rewritten by the call; on a nonzero result, its
            ' text is wrapped into the longer message and the code is returned as Short.
            nReturn = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sCarpetaCompeticion & sFichero_XML, sMensaje)
            If nReturn <> 0 Then
                sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & sCarpetaCompeticion & sFichero_XML & _
                    " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                Return CShort(nReturn)
            End If
            ' bErrorGenerando is cleared only on the two success paths; every failure return
            ' leaves it as it was.
            bErrorGenerando = False
        Else
            Try
                ' Both paths go through RutaLocal. Any exception from the copy becomes code -2003,
                ' with a message naming the source and the target.
                FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & sCarpetaCompeticion & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML))
                bErrorGenerando = False
                sMensaje = "FICHEROS GENERADOS EN" & vbCr & vbCr & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine
            Catch ex As Exception
                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sCarpetaCompeticion & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                Return -2003
            End Try
        End If
        '
    End Function
    '
    Public Sub ALI_Seccion_Datos_Generales()
        ' Writes the single DG element and then fills strDatosEnvio; it must run first because it
        ' sets fields that later steps rely on.
        Dim sLstAlias As String
        Dim lstAlias() As String
        '
        sLinea = "<DG ID=" & Chr(34) & String.Format("{0:0000}", Datos_Compe.idCompe) & Chr(34)
        ' XML attribute names are case-sensitive, so Des/DES are two separate attributes carrying
        ' the same name. Likewise, CD/DEP both carry the sport and FN/FG both carry the file name.
        sLinea = sLinea & " Des=" & Chr(34) & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & Chr(34)
        sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) & Chr(34)
        sLinea = sLinea & " CD=" & Chr(34) & Trim(Datos_Compe.idDeporte) & Chr(34)
        sLinea = sLinea & " DEP=" & Chr(34) & Trim(Datos_Compe.idDeporte) & Chr(34)
        sLinea = sLinea & " TEQU=" & Chr(34) & Trim(Datos_Compe.idTipoEquipo) & Chr(34)
        sLinea = sLinea & " FN=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
        sLinea = sLinea & " FG=" & Chr(34) & Trim(sFichero_XML) & Chr(34)
        '
        ' Pasamos todos los alias
        sLstAlias = ALI_Sacar_Lista_de_idAlias()
        ' For an empty list, Split returns one empty element; CInt("") then throws, the Catch
        ' swallows it, and no competition alias attribute is written. Any id that cannot be
        ' converted is skipped the same way.
        lstAlias = Split(sLstAlias, ",")
        For iCont As Integer = 0 To UBound(lstAlias)
            Try
                sLinea = sLinea & " ALIAS" & Trim(lstAlias(iCont)) & "=" & Chr(34) & ANSI_To_UTF8(ALI_Get_Alias_Competicion(CInt(Trim(lstAlias(iCont))), Datos_Compe.idCompe, Datos_Compe.nbCompe)) & Chr(34)
            Catch ex As Exception

            End Try
        Next
        '
        sLinea = Replace(sLinea, "ALIAS2=", "ALIAS=")
        ' TS is local time as fourteen digits: a four-digit year, then two digits each for month,
        ' day, hour (0–23), minute and second.
        Dim dtAhora As Date = My.Computer.Clock.LocalTime
        sLinea = sLinea & " TS=" & Chr(34) & String.Format("{0:0000}", dtAhora.Year) & _
                                             String.Format("{0:00}", dtAhora.Month) & _
                                             String.Format("{0:00}", dtAhora.Day) & _
                                             String.Format("{0:00}", dtAhora.Hour) & _
                                             String.Format("{0:00}", dtAhora.Minute) & _
                                             String.Format("{0:00}", dtAhora.Second) & _
                                Chr(34)
        sLinea = sLinea & " IDUNICO=" & Chr(34) & Trim(Datos_Compe.idCompeUnico) & Chr(34)
        sLinea = sLinea & " TEMP=" & Chr(34) & Trim(Datos_Compe.Temporada) & Chr(34)
        '
        sLinea = sLinea & "></DG>"
        ' One tab nests DG directly under Competicion.
        streamWriter.WriteLine(vbTab & sLinea)
        '
        '----------------------------------------------------------'
        ' Datos para grabar log de envio
        '----------------------------------------------------------'
        '
        ResetStrArchivoEnviar()
        ' ResetStrArchivoEnviar clears the record just before it is refilled. The file name goes
        ' into both FG and FN to match the attributes above, and idLoc/idVis are set to 0.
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
        '
    End Sub
    ''' <summary>
    ''' Writes the Equipos block with one Eq element per team. It runs one Alias query per team per
    ''' alias id, so 3 ids and 20 teams mean 60 queries.
    ''' </summary>
    Public Sub ALI_Seccion_Equipos()
        Dim sLstAlias As String
        Dim lstAlias() As String
        Dim sQueryEquipos As String
        Dim sLineaAlias As String
        Dim dtEquipos As DataTable
        Dim dtAlias As DataTable
        Dim odbcDataAdapter As Odbc.OdbcDataAdapter
        '
        sLstAlias = ALI_Sacar_Lista_de_idAlias()
        lstAlias = Split(sLstAlias, ",")
        '
        Select Case Datos_Compe.idTipoCompe
            ' Type 10 takes team ids from the quiniela calendar; every other type takes the teams
            ' linked to the competition in EquiposTemporadas.
            Case 10
                '----------------------------------------------------------------------------------
                ' Quinielas, sacar los equipos de los partidos en concreto
                '----------------------------------------------------------------------------------
                '
                sQueryEquipos = ALI_Sacar_Where_Equipos_Quiniela()
                sql = "SELECT idEquipo, nbEquipo"
                sql = sql & " FROM Equipos"
                ' The IN list is the comma-joined id string returned by
                ' ALI_Sacar_Where_Equipos_Quiniela, pasted into the SQL text.
                sql = sql & " WHERE idEquipo IN (" & Trim(sQueryEquipos) & ")"
                '
            Case Else
                '----------------------------------------------------------------------------------
                ' NO Quinielas
                '----------------------------------------------------------------------------------
                '
                sql = "SELECT TEM.idEquipo as idEquipo"
                ' The LEFT JOIN keeps teams that have no Equipos row, and IFNULL gives them an
                ' empty name, so the fallback below never hands DBNull to Trim.
                sql = sql & ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
                sql = sql & " FROM EquiposTemporadas TEM"
                sql = sql & " LEFT OUTER JOIN Equipos   EQU  ON TEM.idEquipo = EQU.idEquipo"
                sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        End Select
        '
        dtEquipos = New DataTable
        ' If this query throws, the error is logged and the sub returns before writing anything,
        ' so the file has no Equipos element.
        Try
            odbcDataAdapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            odbcDataAdapter.Fill(dtEquipos)
            odbcDataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        odbcDataAdapter = Nothing
        '
        sLinea = "<Equipos>"
        streamWriter.WriteLine(vbTab & sLinea)
        '
        For i As Integer = 0 To dtEquipos.Rows.Count - 1
            '
            sLineaAlias = ""
            '
            sLinea = "<Eq ID=" & Chr(34) & Trim(dtEquipos.Rows(i)("idEquipo")) & Chr(34)
            '
            ' Alias
            '
            For k As Int16 = 0 To UBound(lstAlias)
                '
                ' Leemos su alias
                sql = "SELECT * FROM Alias"
                ' The item type and team id are pasted into the text, while the alias id is bound
                ' to the ? placeholder. ODBC binds parameters by position, so "@idAlias" is only a
                ' label.
                sql = sql & " WHERE idTipoItem = " & Trim(eTipoAlias.Equipo)
                sql = sql & "   AND idItem = " & Trim(dtEquipos.Rows(i)("idEquipo"))
                sql = sql & "   AND idAlias = ?"
                sql = sql & " ORDER BY idAlias"
                '
                dtAlias = New DataTable
                Try
                    odbcDataAdapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
                    odbcDataAdapter.SelectCommand.Parameters.AddWithValue("@idAlias", lstAlias(k))
                    odbcDataAdapter.Fill(dtAlias)
                    odbcDataAdapter.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Exit Sub
                End Try
                odbcDataAdapter = Nothing
                '
                sLineaAlias = sLineaAlias & " ALIAS" & lstAlias(k) & "="
                If dtAlias.Rows.Count > 0 Then
                    sLineaAlias = sLineaAlias & Chr(34) & ANSI_To_UTF8(Trim(dtAlias.Rows(0)("nbAlias"))) & Chr(34)
                Else
                    sLineaAlias = sLineaAlias & Chr(34) & ANSI_To_UTF8(Trim(dtEquipos.Rows(i)("nbEquipo"))) & Chr(34)
                End If
                dtAlias = Nothing
                '
            Next
            '
            sLinea = sLinea & Replace(sLineaAlias, "ALIAS2=", "ALIAS=")
            '
            sLinea = sLinea & "></Eq>"
            ' Two tabs nest each Eq inside Equipos.
            streamWriter.WriteLine(vbTab & vbTab & sLinea)
        Next
        dtEquipos = Nothing
        '
        sLinea = "</Equipos>"
        streamWriter.WriteLine(vbTab & sLinea)
        '
    End Sub
    ''' <summary>
    ''' Returns the distinct team ids from the quiniela calendar, home ids first and then away ids
    ''' not already listed; e.g. home 5,7 and away 7,9 give "5,7,9". If either query fails, the
    ''' function returns "", because the result is assigned only at the end.
    ''' </summary>
    Public Function ALI_Sacar_Where_Equipos_Quiniela() As String
        Dim sLista As String
        Dim dtCalendario As DataTable
        Dim odbcDataAdapter As Odbc.OdbcDataAdapter
        '
        ALI_Sacar_Where_Equipos_Quiniela = ""
        sLista = ""
        '
        ' Sacar equipos locales
        sql = "SELECT DISTINCT idLoc"
        sql = sql & " FROM Quiniela_Calendario"
        sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Compe.idCompe)
        dtCalendario = New DataTable
        Try
            odbcDataAdapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            odbcDataAdapter.Fill(dtCalendario)
            odbcDataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        odbcDataAdapter = Nothing
        '
        For i As Integer = 0 To dtCalendario.Rows.Count - 1
            ' A comma is added only before the second and later ids.
            If Trim(sLista) <> "" Then sLista = sLista & ","
            sLista = sLista & Trim(dtCalendario.Rows(i)("idLoc"))
            '
        Next
        dtCalendario = Nothing
        '
        ' Sacar equipos visitantes
        sql = "SELECT DISTINCT idVis"
        sql = sql & " FROM Quiniela_Calendario"
        sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Compe.idCompe)
        ' NOT IN skips away ids already collected as home ids, so a team that appears on both
        ' sides is listed once.
        sql = sql & "   AND idVis NOT IN (" & sLista & ")"
        dtCalendario = New DataTable
        Try
            odbcDataAdapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            odbcDataAdapter.Fill(dtCalendario)
            odbcDataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        odbcDataAdapter = Nothing
        '
        For i As Integer = 0 To dtCalendario.Rows.Count - 1
            If Trim(sLista) <> "" Then sLista = sLista & ","
            sLista = sLista & Trim(dtCalendario.Rows(i)("idVis"))
            '
        Next
        dtCalendario = Nothing
        '
        ALI_Sacar_Where_Equipos_Quiniela = sLista
    End Function
    ''' <summary>
    ''' Writes one GP element per Calendario row of the competition, in Jornada order, with no
    ''' wrapping parent element. ID is the Jornada, DES is nbLoc, and the alias lookups use idLoc
    ''' with item type Equipo_Torneo_Liga, falling back to nbLoc.
    ''' </summary>
    Public Sub ALI_Seccion_Motor()
        ' lstAlias is declared without a type, so it is an Object that holds the String array from
        ' Split.
        Dim sLstAlias As String, lstAlias()
        Dim sLineaAlias As String
        Dim dtEquipos As DataTable
        Dim dtAlias As DataTable
        Dim odbcDataAdapter As Odbc.OdbcDataAdapter
        '
        sLstAlias = ALI_Sacar_Lista_de_idAlias()
        lstAlias = Split(sLstAlias, ",")
        '
        ' Equipos participantes en el calendario
        sql = "SELECT CAL.* FROM Calendario CAL"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & " ORDER BY Jornada"
        '
        dtEquipos = New DataTable
        Try
            odbcDataAdapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            odbcDataAdapter.Fill(dtEquipos)
            odbcDataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        odbcDataAdapter = Nothing
        '
        For i As Integer = 0 To dtEquipos.Rows.Count - 1
            '
            sLineaAlias = ""
            '
            sLinea = "<GP ID=" & Chr(34) & Trim(dtEquipos.Rows(i)("Jornada")) & Chr(34)
            sLinea = sLinea & " DES=" & Chr(34) & ANSI_To_UTF8(Trim(dtEquipos.Rows(i)("nbLoc"))) & Chr(34)
            '
            ' Alias
            '
            For k As Int16 = 0 To UBound(lstAlias)
                '
                ' Leemos su alias
                sql = "SELECT * FROM Alias"
                sql = sql & " WHERE idTipoItem = " & Trim(eTipoAlias.Equipo_Torneo_Liga)
                sql = sql & "   AND idItem = " & Trim(dtEquipos.Rows(i)("idLoc"))
                sql = sql & "   AND idAlias = ?"
                sql = sql & " ORDER BY idAlias"
                '
                dtAlias = New DataTable
                Try
                    odbcDataAdapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
                    odbcDataAdapter.SelectCommand.Parameters.AddWithValue("@idAlias", lstAlias(k))
                    odbcDataAdapter.Fill(dtAlias)
                    odbcDataAdapter.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Exit Sub
                End Try
                odbcDataAdapter = Nothing
                '
                sLineaAlias = sLineaAlias & " " & "ALIAS" & lstAlias(k) & "="
                ' The first alias row wins; with no row, nbLoc is written, so each alias id always
                ' produces an attribute.
                If dtAlias.Rows.Count > 0 Then
                    sLineaAlias = sLineaAlias & Chr(34) & ANSI_To_UTF8(Trim(dtAlias.Rows(0)("nbAlias"))) & Chr(34)
                Else
                    sLineaAlias = sLineaAlias & Chr(34) & ANSI_To_UTF8(Trim(dtEquipos.Rows(i)("nbLoc"))) & Chr(34)
                End If
                dtAlias = Nothing
                '
            Next
            '
            sLinea = sLinea & Replace(sLineaAlias, "ALIAS2=", "ALIAS=")
            '
            sLinea = sLinea & "></GP>"
            ' Two tabs place GP at the same depth that Eq has inside Equipos, even though no
            ' parent element is written here.
            streamWriter.WriteLine(vbTab & vbTab & sLinea)
            '
        Next
        dtEquipos = Nothing
    End Sub
    ''' <summary>
    ''' Returns the competition's alias for alias id iAlias, or nbCom when no row exists. It returns
    ''' "" if the query throws, because the initial value is still in place at Exit Function.
    ''' </summary>
    Public Function ALI_Get_Alias_Competicion(ByVal iAlias As Short, ByVal idCom As Integer, ByVal nbCom As String) As String
        Dim dtAlias As DataTable
        Dim odbcDataAdapter As Odbc.OdbcDataAdapter
        '
        ALI_Get_Alias_Competicion = ""
        '
        sql = "SELECT * FROM Alias"
        sql = sql & " WHERE idTipoItem = " & Trim(eTipoAlias.Competicion)
        sql = sql & "   AND idItem = " & Trim(idCom)
        sql = sql & "   AND idAlias = " & Trim(iAlias)
        '
        dtAlias = New DataTable
        Try
            odbcDataAdapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            odbcDataAdapter.Fill(dtAlias)
            odbcDataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        odbcDataAdapter = Nothing
        '
        If dtAlias.Rows.Count > 0 Then
            ' Only the first matching row is used.
            ALI_Get_Alias_Competicion = Trim(dtAlias.Rows(0)("nbAlias"))
        Else
            ALI_Get_Alias_Competicion = nbCom
        End If
        dtAlias = Nothing
        '
    End Function
    ''' <summary>
    ''' Returns the lstAlias text configured for the competition's sport, or the idDeporte = 0 row
    ''' when the sport has none. It returns "" when neither row exists or either query throws;
    ''' callers then split "" into one empty id.
    ''' </summary>
    Public Function ALI_Sacar_Lista_de_idAlias() As String
        Dim dtAlias As DataTable
        Dim odbcDataAdapter As Odbc.OdbcDataAdapter
        '
        ALI_Sacar_Lista_de_idAlias = ""
        '
        ' Lista de alias configurada para el deporte
        sql = "SELECT * FROM AliasConfig"
        sql = sql & " WHERE idDeporte = " & Trim(Datos_Compe.idDeporte)
        '
        dtAlias = New DataTable
        Try
            odbcDataAdapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            odbcDataAdapter.Fill(dtAlias)
            odbcDataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        odbcDataAdapter = Nothing
        '
        If dtAlias.Rows.Count > 0 Then
            ' The column value is converted implicitly to the String result.
            ALI_Sacar_Lista_de_idAlias = dtAlias.Rows(0)("lstAlias")
        Else
            dtAlias = Nothing
            '
            ' Lista de alias por defecto
            sql = "SELECT * FROM AliasConfig"
            sql = sql & " WHERE idDeporte = 0"
            '
            dtAlias = New DataTable
            Try
                odbcDataAdapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
                odbcDataAdapter.Fill(dtAlias)
                odbcDataAdapter.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                Exit Function
            End Try
            odbcDataAdapter = Nothing
            '
            If dtAlias.Rows.Count > 0 Then ALI_Sacar_Lista_de_idAlias = dtAlias.Rows(0)("lstAlias")
            dtAlias = Nothing
        End If
        '
    End Function
    '
End Module
