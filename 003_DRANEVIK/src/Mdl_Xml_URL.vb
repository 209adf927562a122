' Writes a UTF-8 XML file describing one competition and, depending on the item type, a list of
' its teams or players with their names and aliases, then checks and publishes it. URL_Generar
' opens the module-level streamWriter, and the section routines append lines to it through the
' shared sLinea. The file is closed before its path and a list of node markers go to
' Comprobar_Nodos_Xml. A file that passes the check is handed to SalvarFicheroAEnviar or copied to
' the online directory, depending on whether the online directory name contains REMOTO. The
' section routines read Datos_DLL, Datos_Param, Datos_Compe and odbcMysql, which must already be
' set, and they write to streamWriter without opening it, so they can only run between its
' creation and its close in URL_Generar.
Option Strict On
Option Explicit On
Option Infer Off

Module Mdl_Xml_URL

    Public Function URL_Preparar(ByRef sMensaje As String) As Short
        URL_Preparar = URL_Generar(sMensaje)
    End Function

    ''' <summary>
    ''' Returns 0 on success, -9999 when the node check fails, -2003 when the copy fails, or the
    ''' nonzero code from SalvarFicheroAEnviar. Errors opening or writing the file are passed on
    ''' to the caller.
    ''' </summary>
    Public Function URL_Generar(ByRef sMensaje As String) As Short

        Dim iRetorno As Integer
        Dim sDirectorio_Almacen_Completo As String
        Dim sCod_NODOS_Obligatorios As String

        URL_Generar = 0

        ' With TipoXml "X", iCom 42 and iURL 3 the name becomes X_00042_03.Xml; the formats pad to
        ' five and two digits, but longer numbers are kept whole.
        sFichero_XML = Datos_DLL.TipoXml + "_" + String.Format("{0:00000}", Datos_Param.iCom)
        sFichero_XML = sFichero_XML + "_" + String.Format("{0:00}", Datos_Param.iURL)
        sFichero_XML = sFichero_XML + ".Xml"

        ' The competition number, padded to five digits and ending in a backslash, is appended
        ' straight onto Directorio_Almacen, so that setting must end in a separator itself, e.g.
        ' Datos\ gives Datos\00042\.
        sDirectorio_Almacen_Completo = Datos_DLL.Directorio_Almacen + String.Format("{0:00000}", Datos_Param.iCom) + "\"

        ' False overwrites any earlier file of the same name; the constructor sits outside the
        ' Try, so if the path cannot be opened the exception reaches the caller before anything is
        ' written.
        streamWriter = New IO.StreamWriter(Datos_DLL.Unidad_Almacen + sDirectorio_Almacen_Completo + sFichero_XML, False, System.Text.Encoding.UTF8)
        Try

        streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
        streamWriter.WriteLine("<Competicion>")

        Call URL_Seccion_Datos_Generales()

        ' Only item types 7 (player query) and 6 (team query) add a URLS list; any other value
        ' yields a file holding just the DG line.
        Select Case CShort(Datos_Param.iITEM)
            Case 7
                Call URL_Seccion_Urls_Pilotos()
            Case 6
                Call URL_Seccion_Urls_Equipos()
        End Select

        streamWriter.WriteLine("</Competicion>")
        Catch
            ' The handle is released before rethrowing, so a partly written file is left on disk
            ' and the caller receives the original exception.
            streamWriter.Close()
            streamWriter = Nothing
            Throw
        End Try

        streamWriter.Flush()
        streamWriter.Close()

        streamWriter = Nothing

        '                               00000000001111111111222222222233333333334444444444
        '                               01234567890123456789012345678901234567890123456789
        sCod_NODOS_Obligatorios = "<CRR>,<DG,<RES>,<RE,<GOL,<TAR,<RCTOS>,<RC"
        ' The file must already be closed here because it is read back by path; any non-empty
        ' message counts as failure and gives -9999 without publishing.
        sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen + sDirectorio_Almacen_Completo + sFichero_XML, sCod_NODOS_Obligatorios)
        If sMensaje <> "" Then
            URL_Generar = -9999
        Else
            ' The test is case-insensitive, so a Directorio_OnLine such as \remoto\ routes the
            ' file through SalvarFicheroAEnviar, with Unidad_OnLine as its first argument, instead
            ' of copying it.
            If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
                iRetorno = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen + sDirectorio_Almacen_Completo + sFichero_XML, sMensaje)
                If iRetorno <> 0 Then
                    ' The text returned by SalvarFicheroAEnviar is kept after the path, and its
                    ' nonzero Integer code is passed on through CShort.
                    sMensaje = "ERROR al guardar en Envios Remotos el archivo " + Datos_DLL.Unidad_Almacen + sDirectorio_Almacen_Completo + sFichero_XML + " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " + sMensaje
                    URL_Generar = CShort(iRetorno)
                    Exit Function
                Else
                    ' bErrorGenerando is cleared only on the two success paths; every failure
                    ' leaves it as it was.
                    bErrorGenerando = False
                End If
            Else
                Try
                    ' Directorio_OnLine is joined directly to the file name, so it must end in a
                    ' separator for the copy to land inside that directory.
                    FileCopy(Datos_DLL.Unidad_Almacen + sDirectorio_Almacen_Completo + sFichero_XML, Datos_DLL.Unidad_OnLine + Datos_DLL.Directorio_OnLine + sFichero_XML)
                    bErrorGenerando = False

                    sMensaje = "FICHEROS GENERADOS EN" + Chr(13) + Chr(13) + Datos_DLL.Unidad_OnLine + Datos_DLL.Directorio_OnLine
                Catch ex As Exception
                    sMensaje = "ERROR al copiar " + Datos_DLL.Unidad_Almacen + sDirectorio_Almacen_Completo + sFichero_XML + " en el directorio " + Datos_DLL.Unidad_OnLine + Datos_DLL.Directorio_OnLine + sFichero_XML
                    ' Any exception from the copy gives -2003; the message names source and
                    ' destination but not the exception text.
                    URL_Generar = -2003
                    Exit Function
                End Try
            End If
        End If

    End Function

    Public Sub URL_Seccion_Datos_Generales()

        ' The competition id is padded to four digits; the name, sport id and file name are each
        ' written twice under two attribute names (Des/DES, CD/DEP, FN/FG), and only the name
        ' passes through ANSI_To_UTF8.
        sLinea = "<DG ID=" + Chr(34) + String.Format("{0:0000}", Datos_Compe.idCompe) + Chr(34)
        sLinea = sLinea + " Des=" + Chr(34) + Mdl_Generales.ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) + Chr(34)
        sLinea = sLinea + " DES=" + Chr(34) + Mdl_Generales.ANSI_To_UTF8(Trim(Datos_Compe.nbCompe)) + Chr(34)
        sLinea = sLinea + " CD=" + Chr(34) + Trim(CStr(Datos_Compe.idDeporte)) + Chr(34)
        sLinea = sLinea + " DEP=" + Chr(34) + Trim(CStr(Datos_Compe.idDeporte)) + Chr(34)
        sLinea = sLinea + " TEQU=" + Chr(34) + Trim(CStr(Datos_Compe.idTipoEquipo)) + Chr(34)
        sLinea = sLinea + " FN=" + Chr(34) + Trim(sFichero_XML) + Chr(34)
        sLinea = sLinea + " FG=" + Chr(34) + Trim(sFichero_XML) + Chr(34)
        sLinea = sLinea + " DIV=" + Chr(34) + Trim(CStr(Datos_Compe.Division)) + Chr(34)
        Dim dtAhora As Date = My.Computer.Clock.LocalTime
        ' TS is fourteen digits from the local clock: four-digit year, then month, day, hour (0 to
        ' 23), minute and second, each padded to two.
        sLinea = sLinea + " TS=" + Chr(34) + String.Format("{0:0000}", dtAhora.Year) + String.Format("{0:00}", dtAhora.Month) + String.Format("{0:00}", dtAhora.Day) + String.Format("{0:00}", dtAhora.Hour) + String.Format("{0:00}", dtAhora.Minute) + String.Format("{0:00}", dtAhora.Second) + Chr(34)
        sLinea = sLinea + " IDUNICO=" + Chr(34) + Trim(CStr(Datos_Compe.idCompeUnico)) + Chr(34)
        sLinea = sLinea + " TEMP=" + Chr(34) + Trim(CStr(Datos_Compe.Temporada)) + Chr(34)
        sLinea = sLinea + "></DG>"

        streamWriter.WriteLine(Chr(9) + sLinea)

        '*************** Preparar Variables para Envio en Red ***************
        Call ResetStrArchivoEnviar()
        ' The send descriptor is filled while the file is still being written, before URL_Generar
        ' chooses remote sending; local, visitor and table ids are set to zero and the two Valde
        ' fields left empty.
        strDatosEnvio.SiglasServicio = Datos_DLL.TipoXml
        strDatosEnvio.nbServicio = sFichero_XML
        ' El Nombre del Servicio se pone ya en el Process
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

    Public Sub URL_Seccion_Urls_Equipos()

        Dim sSQL As String
        Dim TablaQueryCruces As DataTable
        Dim iPos As Integer

        Dim MiComandoAdaptador As Odbc.OdbcDataAdapter

        ' Every season row of the competition is returned; the left joins keep teams lacking an
        ' Equipos row or alias, and IFNULL turns those gaps into empty strings so CStr below never
        ' meets DBNull. A team with several aliases of type iITEM appears once per alias.
        sSQL = "SELECT TEM.idEquipo as idEquipo"
        sSQL = sSQL + ", IFNULL(EQU.nbEquipo,'') as nbEquipo"
        sSQL = sSQL + ", IFNULL(ALI.nbAlias,'') as nbAlias"
        sSQL = sSQL + " FROM EquiposTemporadas TEM"
        sSQL = sSQL + " LEFT OUTER JOIN Equipos   EQU  ON EQU.idEquipo = TEM.idEquipo"
        sSQL = sSQL + " LEFT OUTER JOIN Alias     ALI  ON ALI.idTipoItem = " + Datos_Param.iITEM.ToString
        sSQL = sSQL + "                               AND ALI.idItem     = TEM.idEquipo"
        sSQL = sSQL + " WHERE idCompe = " + Trim(CStr(Datos_Compe.idCompe))

        TablaQueryCruces = New DataTable
        ' A failed query is only logged and the sub returns before writing URLS, so the file is
        ' closed without the list and URL_Generar still checks it.
        Try
            MiComandoAdaptador = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            MiComandoAdaptador.Fill(TablaQueryCruces)
            MiComandoAdaptador.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try

        MiComandoAdaptador = Nothing

        sLinea = "<URLS>"

        streamWriter.WriteLine(Chr(9) + sLinea)

        ' An empty result still writes the opening and closing URLS lines with nothing between
        ' them.
        For iPos = 0 To TablaQueryCruces.Rows.Count - 1

            ' Each row becomes one line indented by two tabs, with the team id as ID, its name as
            ' NB and its alias as DES.
            sLinea = "<URL ID=" + Chr(34) + Trim(CStr(TablaQueryCruces.Rows(iPos).Item("idEquipo"))) + Chr(34)
            sLinea = sLinea + " NB=" + Chr(34) + Mdl_Generales.ANSI_To_UTF8(Trim(CStr(TablaQueryCruces.Rows(iPos).Item("nbEquipo")))) + Chr(34)
            sLinea = sLinea + " DES=" + Chr(34) + Mdl_Generales.ANSI_To_UTF8(Trim(CStr(TablaQueryCruces.Rows(iPos).Item("nbAlias")))) + Chr(34)
            sLinea = sLinea + "></URL>"

            streamWriter.WriteLine(Chr(9) + Chr(9) + sLinea)

        Next iPos

        TablaQueryCruces = Nothing

        sLinea = "</URLS>"

        streamWriter.WriteLine(Chr(9) + sLinea)

    End Sub

    Public Sub URL_Seccion_Urls_Pilotos()

        Dim sSQL As String
        Dim TablaQueryCruces As DataTable
        Dim iPos As Integer

        Dim MiComandoAdaptador As Odbc.OdbcDataAdapter

        ' Same shape as the team list plus CE, the team id from JugadoresTemporadas; a player
        ' listed under two teams of the competition gives two URL lines.
        sSQL = "SELECT TEM.idJugador as idJugador"
        sSQL = sSQL + ", TEM.idEquipo as idEquipo"
        sSQL = sSQL + ", IFNULL(JUG.nbJugador,'') as nbJugador"
        sSQL = sSQL + ", IFNULL(ALI.nbAlias,'') as nbAlias"
        sSQL = sSQL + " FROM JugadoresTemporadas TEM"
        sSQL = sSQL + " LEFT OUTER JOIN Jugadores   JUG  ON JUG.idJugador = TEM.idJugador"
        sSQL = sSQL + " LEFT OUTER JOIN Alias       ALI  ON ALI.idTipoItem = " + Datos_Param.iITEM.ToString
        sSQL = sSQL + "                               AND ALI.idItem     = TEM.idJugador"
        sSQL = sSQL + " WHERE idCompe = " + Trim(CStr(Datos_Compe.idCompe))

        TablaQueryCruces = New DataTable
        Try
            MiComandoAdaptador = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            MiComandoAdaptador.Fill(TablaQueryCruces)
            MiComandoAdaptador.Dispose()
        Catch ex As Exception
            ' As with the team list, the error is logged and the file goes on without URLS.
            WriteLog(ex.ToString)
            Exit Sub
        End Try

        MiComandoAdaptador = Nothing

        sLinea = "<URLS>"

        streamWriter.WriteLine(Chr(9) + sLinea)

        For iPos = 0 To TablaQueryCruces.Rows.Count - 1

            sLinea = "<URL ID=" + Chr(34) + Trim(CStr(TablaQueryCruces.Rows(iPos).Item("idJugador"))) + Chr(34)
            sLinea = sLinea + " CE=" + Chr(34) + Trim(CStr(TablaQueryCruces.Rows(iPos).Item("idEquipo"))) + Chr(34)
            sLinea = sLinea + " NB=" + Chr(34) + Mdl_Generales.ANSI_To_UTF8(Trim(CStr(TablaQueryCruces.Rows(iPos).Item("nbJugador")))) + Chr(34)
            sLinea = sLinea + " DES=" + Chr(34) + Mdl_Generales.ANSI_To_UTF8(Trim(CStr(TablaQueryCruces.Rows(iPos).Item("nbAlias")))) + Chr(34)
            sLinea = sLinea + "></URL>"

            streamWriter.WriteLine(Chr(9) + Chr(9) + sLinea)

        Next iPos

        TablaQueryCruces = Nothing

        sLinea = "</URLS>"

        streamWriter.WriteLine(Chr(9) + sLinea)

    End Sub

    ''' <summary>
    ''' Looks up the alias of type iAlias for competition idCom among Alias rows of item type 1,
    ''' returning nbCom when none is found; on a query error it returns the empty string set at the
    ''' start, not nbCom.
    ''' </summary>
    Public Function URL_Get_Alias_Competicion(iAlias As Short, idCom As Integer, nbCom As String) As String

        Dim sSQL As String
        Dim TablaAlias As DataTable
        Dim MiComandoAdaptador As Odbc.OdbcDataAdapter

        URL_Get_Alias_Competicion = ""

        sSQL = "SELECT * FROM Alias"
        sSQL = sSQL + " WHERE idTipoItem = " + Trim(CStr(1))
        'La 1 = Tipo Competicion
        sSQL = sSQL + "   AND idItem = " + Trim(CStr(idCom))
        sSQL = sSQL + "   AND idAlias = " + Trim(CStr(iAlias))
        TablaAlias = New DataTable
        Try
            MiComandoAdaptador = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            MiComandoAdaptador.Fill(TablaAlias)
            MiComandoAdaptador.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try

        MiComandoAdaptador = Nothing

        If TablaAlias.Rows.Count > 0 Then
            ' With several matching rows, whichever row the query returns first is used.
            URL_Get_Alias_Competicion = CStr(TablaAlias.Rows(0).Item("nbAlias"))
        Else
            URL_Get_Alias_Competicion = nbCom
        End If

        TablaAlias = Nothing

    End Function

End Module
