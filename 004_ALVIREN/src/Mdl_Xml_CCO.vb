' Builds an XML competition calendar for the list in Datos_Param.idLista and stores it under a
' per-client folder of the storage unit; it then checks its required nodes and either records it
' for remote sending or copies it to the online directory. CCO_Generar drives the work: it takes
' sport and season from GetDeporteTemporadaDeLista, opens the module-level streamWriter, and has
' CCO_Seccion_Datos_Generales and CCO_ListaCompeticiones write their elements into it. The file
' name sits in the shared sFichero_XML, and elements are assembled in the shared sLinea. The
' writer must be open before the section routines run and closed before the file is checked or
' copied.
Imports System.Data.Odbc
Imports System.Xml
Imports System.IO

Module Mdl_Xml_CCO

    ''' <summary>
    ''' Does all its work through CCO_Generar and returns that status unchanged; sMensaje passes
    ''' through by reference and carries any error text back to the caller.
    ''' </summary>
    Public Function CCO_Preparar(ByRef sMensaje As String) As Short
        Dim Estado As Short
        '*******************************************************************
        'Estra función hace las siguentes tareas:
        '   1- Llamar a la función correcta para generar el fichero
        '   2- Salvar al directorio que toca en Almacen
        '   3- Si Directorio_OnLine está informado con la palabra REMOTO, 
        '           enviará el fichero a Envios_Remotos
        '       En otro caso, lo mandará a Directorio_OnLine
        '*******************************************************************

        'CALL THE CORRECT FUNCTION TO GENERATE THE FILE
        Estado = CCO_Generar(sMensaje)
        '*******************************************************************
        Return Estado

    End Function


    ''' <summary>
    ''' Returns 0 on success, -9999 when a required node is missing or empty, -2003 when the online
    ''' copy fails, or the nonzero code from SalvarFicheroAEnviar. bErrorGenerando is cleared only
    ''' on the two success paths.
    ''' </summary>
    Public Function CCO_Generar(ByRef sMensaje As String) As Short

        Dim Estado As Short = 0
        Dim idDeporteSelecc As Short
        Dim idTemporada As Integer

        Dim vResultado As Integer
        Dim sSubDirectorio As String
        '/**********************************************************************
        '   Obtener el deporte y la temporada de la lista de parametrización
        '***********************************************************************/
        idDeporteSelecc = GetDeporteTemporadaDeLista(Datos_Param.idLista, idTemporada)

        '****************************************************************************
        '*** PREPARAR STRING CON EL NOMBRE DEL FICHERO
        '** Asignar nombre al Fichero XML
        '****************************************************************************
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)
        ' Name parts are zero-padded, so with TipoXml "CCO", iCom 12, sport 3 and season 17 the
        ' name is CCO_00012_03_00017.Xml. When the list yields no competition both ids are -1,
        ' giving "_-01_-00001".
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00}", idDeporteSelecc)
        sFichero_XML = sFichero_XML & "_" & String.Format("{0:00000}", idTemporada)
        sFichero_XML = sFichero_XML & ".Xml"
        '****************************************************************************
        '** Open output file
        '****************************************************************************
        sSubDirectorio = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
        ' The folder Directorio_Almacen plus the five-digit iCom must already exist, because the
        ' constructor throws and nothing here catches it. Append is False, so an earlier file with
        ' the same name is overwritten, and Encoding.UTF8 writes a byte-order mark.
        streamWriter = New IO.StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML), False, System.Text.Encoding.UTF8)

        '****************************************************************************
        '*** GENERAR EL CONTENIDO DEL FICHERO
        '****************************************************************************
        streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
        streamWriter.WriteLine("<CalendarioCompeticiones>")


        '****************************************************************************
        '*** Seccion DATOS GENERALES
        '****************************************************************************
        CCO_Seccion_Datos_Generales(Datos_Param.idLista, idDeporteSelecc, idTemporada)

        '****************************************************************************
        '*** Seccion Competiciones
        '****************************************************************************
        streamWriter.WriteLine("" & Chr(9) & "<ListaCompeticiones>")
        ' Writes one Competicion element per competition in the list, nested inside the
        ' ListaCompeticiones tags written around this call.
        CCO_ListaCompeticiones(Datos_Param.idLista)
        streamWriter.WriteLine("" & Chr(9) & "</ListaCompeticiones>")

        '****************************************************************************
        streamWriter.WriteLine("</CalendarioCompeticiones>")

        '****************************************************************************
        '** Cerrar el fichero
        '****************************************************************************
        streamWriter.Flush()
        ' The file must be closed before Comprobar_Nodos_Xml reads it and before it is copied or
        ' queued; clearing streamWriter leaves no stale writer behind for the next run.
        streamWriter.Close()
        streamWriter = Nothing


        '****************************************************************************
        '** Comprobar los Nodos obligatorios existen y contienen datos
        '****************************************************************************
        sMensaje = Comprobar_Nodos_Xml(Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML, _
                                       "<Competiciones>,<DG,<Deportes,<Deporte,<Idiomas,<IDM,<ListaCompeticiones,<Competicion,<FASE")
        ' Any text returned names nodes that are missing or empty; the file then stays only in the
        ' storage folder and nothing is sent.
        If sMensaje <> "" Then
            Estado = -9999
        Else
            '****************************************************************************
            '   Si Directorio_OnLine es remoto, salvar el fichero en Envios_server
            '   En otro caso, Copiar el fichero en el directorio OnLine
            '****************************************************************************
            If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
                ' Reached when Directorio_OnLine contains REMOTO in any letter case; the stored
                ' file is then handed to SalvarFicheroAEnviar instead of being copied to a folder.
                vResultado = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML, sMensaje)
                If vResultado <> 0 Then
                    ' The detail text SalvarFicheroAEnviar returned in sMensaje is appended to the
                    ' new message rather than lost.
                    sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML & " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                    Estado = vResultado
                Else
                bErrorGenerando = False
                End If
            Else
                Try
                    ' The online copy goes to Unidad_OnLine plus Directorio_OnLine under the same
                    ' file name; both paths go through RutaLocal.
                    FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML))
                    bErrorGenerando = False
                Catch ex As Exception
                    sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                    Estado = -2003
                End Try
            End If
        End If


        Return Estado

    End Function

    ''' <summary>
    ''' Writes the DG header element and fills the shared send record strDatosEnvio. ID and IDUNICO
    ''' come from Datos_Compe, while DEP and TEMP come from the arguments; FN and FG both carry the
    ''' file name.
    ''' </summary>
    Public Sub CCO_Seccion_Datos_Generales(ByVal idLista As Integer, ByVal idDeporte As Short, ByVal idTemporada As Integer)

        sLinea = "<DG ID=""" & Trim(Datos_Compe.idCompe) & """ "
        sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Datos_Param.sDes) & """"
        sLinea = sLinea & " DEP=""" & Trim(idDeporte) & """"
        sLinea = sLinea & " FN=""" & sFichero_XML & """"
        sLinea = sLinea & " FG=""" & sFichero_XML & """"

        ' TS is fourteen digits of local time: four for the year, then two each for month, day,
        ' hour, minute and second.
        Dim dtAhora As Date = My.Computer.Clock.LocalTime
        sLinea = sLinea & " TS=""" & String.Format("{0:0000}", dtAhora.Year)
        sLinea = sLinea & String.Format("{0:00}", dtAhora.Month)
        sLinea = sLinea & String.Format("{0:00}", dtAhora.Day)
        sLinea = sLinea & String.Format("{0:00}", dtAhora.Hour)
        sLinea = sLinea & String.Format("{0:00}", dtAhora.Minute)
        sLinea = sLinea & String.Format("{0:00}", dtAhora.Second)
        sLinea = sLinea & """"
        sLinea = sLinea & " IDUNICO=""" & Trim(Datos_Compe.idCompeUnico) & """"
        sLinea = sLinea & " TEMP=""" & Trim(idTemporada) & """"
        sLinea = sLinea & "></DG>"
        streamWriter.WriteLine(Chr(9) & sLinea)

        '***************************************************
        'salvar Datos de cabecera
        '***************************************************
        Call ResetStrArchivoEnviar()
        ' ResetStrArchivoEnviar runs first and the fields are then set for this file. The season
        ' here is Datos_Compe.Temporada, not the idTemporada argument used for the TEMP attribute.
        strDatosEnvio.SiglasServicio = Datos_DLL.TipoXml
        strDatosEnvio.nbServicio = sFichero_XML
        strDatosEnvio.SiglasServicioEnHeader = Datos_DLL.TipoXml
        strDatosEnvio.idCompe = Datos_Compe.idCompe
        strDatosEnvio.idCompeUnico = Datos_Compe.idCompeUnico
        strDatosEnvio.idTemp = Datos_Compe.Temporada
        strDatosEnvio.idDep = idDeporte
        strDatosEnvio.idLoc = 0
        strDatosEnvio.idVis = 0
        strDatosEnvio.FG = sFichero_XML
        strDatosEnvio.FN = sFichero_XML


    End Sub


    ''' <summary>
    ''' A first query lists the list's items, joined to Competiciones and ordered by FechaInicio, so
    ''' elements come out in start-date order. The inner join drops items with no matching
    ''' competition. If either query fails the error is logged and the routine stops, leaving only
    ''' the elements written so far.
    ''' </summary>
    Public Sub CCO_ListaCompeticiones(ByVal idLista As Short)

        '*****************************************************************************************
        '   Para cada una de las competiciones que se preseleccionaron para la generación
        '   obtener los Datos de BBDD
        '*****************************************************************************************


        Dim sSQL As String = "SELECT LIS.*, COM.FechaInicio FROM Listas_Items LIS, Competiciones COM WHERE LIS.idLista = ?" + _
                        " AND COM.idCompe = LIS.idItem ORDER BY COM.FechaInicio"

        Dim Tabla_Ficheros As New DataTable
        Try
            Dim Datos1 As OdbcDataAdapter = New OdbcDataAdapter(sSQL, odbcMysql)
            ' ODBC binds ? placeholders by position, so the parameter name does not matter.
            Datos1.SelectCommand.Parameters.AddWithValue("idLista", Trim(idLista))
            Datos1.Fill(Tabla_Ficheros)
            Datos1.Dispose()
            Datos1 = Nothing
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try

        For i As Integer = 0 To Tabla_Ficheros.Rows.Count - 1

            ' The left joins keep the competition when no sport concept (idTipo 4) or country
            ' matches. IFNULL then gives PaisINT the value ZZZ.
            sSQL = "SELECT COM.*, DEP.*, IFNULL(PaisINT,'ZZZ') as PaisINT, idPaisISO FROM Competiciones COM"
            sSQL = sSQL + " LEFT OUTER JOIN Conceptos DEP     ON DEP.idConcepto  = COM.idDeporte"
            sSQL = sSQL + "                                  AND DEP.idTipo      = 4"
            sSQL = sSQL + " LEFT OUTER JOIN Paises PAIS     ON PAIS.Pais  = COM.Pais"
            sSQL = sSQL + " WHERE idCompe = ?"

            Dim Tabla_datos As New DataTable
            Try
                Dim Datos1 As OdbcDataAdapter = New OdbcDataAdapter(sSQL, odbcMysql)
                Datos1.SelectCommand.Parameters.AddWithValue("idCompe", Trim(Tabla_Ficheros.Rows(i).Item("idItem")))
                Datos1.Fill(Tabla_datos)
                Datos1.Dispose()
                Datos1 = Nothing
            Catch ex As Exception
                WriteLog(ex.ToString)
                Exit Sub
            End Try

            ' Normally one row per idCompe, but if Paises holds several rows for the same Pais,
            ' one Competicion element is written for each.
            For j As Integer = 0 To Tabla_datos.Rows.Count - 1
                sLinea = "<Competicion ID=""" & Trim(Tabla_datos.Rows(j).Item("idCompe")) & """"
                sLinea = sLinea & " DES=""" & ANSI_To_UTF8(Trim(Tabla_datos.Rows(j).Item("nbCompe"))) & """"
                sLinea = sLinea & " DEP=""" & Trim(Tabla_datos.Rows(j).Item("idDeporte")) & """"
                sLinea = sLinea & " TEQU=""" & Trim(Tabla_datos.Rows(j).Item("idTipoEquipo")) & """"
                sLinea = sLinea & " IDUNICO=""" & Trim(Tabla_datos.Rows(j).Item("idCompeUnico")) & """"
                sLinea = sLinea & " TEMP=""" & Trim(Tabla_datos.Rows(j).Item("Temporada")) & """"
                ' A NULL start or end date becomes an empty attribute instead of being left out,
                ' so the attribute is always present.
                If Not (IsDBNull(Tabla_datos.Rows(j).Item("FechaInicio"))) Then
                    sLinea = sLinea & " FINICIO=""" & Trim(Tabla_datos.Rows(j).Item("FechaInicio")) & """"
                Else
                    sLinea = sLinea & " FINICIO="""""
                End If

                If Not (IsDBNull(Tabla_datos.Rows(j).Item("FechaFin"))) Then
                    sLinea = sLinea & " FFIN=""" & Trim(Tabla_datos.Rows(j).Item("FechaFin")) & """"
                Else
                    sLinea = sLinea & " FFIN="""""
                End If

                ' Convert.ToString turns a NULL into an empty string, so these columns may be
                ' NULL; the others are passed straight to Trim.
                sLinea = sLinea & " DIV=""" & Trim(Convert.ToString(Tabla_datos.Rows(j).Item("Division"))) & """"
                sLinea = sLinea & " WIDCOMP=""" & Trim(Convert.ToString(Tabla_datos.Rows(j).Item("idCompeElvitra"))) & """"
                sLinea = sLinea & " WIDSEASON=""" & Trim(Convert.ToString(Tabla_datos.Rows(j).Item("idSeasonElvitra"))) & """"
                sLinea = sLinea & " PACOI=""" & ANSI_To_UTF8(Trim(Tabla_datos.Rows(j).Item("PaisINT"))) & """"
                sLinea = sLinea & " IDPAISISO=""" & Trim(Convert.ToString(Tabla_datos.Rows(j).Item("idPaisIso"))) & """"
                sLinea = sLinea & " IDESTADO=""" & Trim(Tabla_datos.Rows(j).Item("idEstado")) & """"
                sLinea = sLinea & ">"
                ' Each Competicion is opened and closed at once with no child elements, indented
                ' two tabs under ListaCompeticiones.
                streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)

                '********************************************************
                '   Cerrar Competicion
                '********************************************************
                sLinea = "</Competicion>"
                streamWriter.WriteLine(Chr(9) & Chr(9) & sLinea)
            Next
            Tabla_datos = Nothing
        Next
        Tabla_Ficheros = Nothing

    End Sub


    ''' <summary>
    ''' Returns the sport id as an Object and sets idTemporada through the reference argument. Both
    ''' stay -1 when the list is empty, a query fails, or the competition row is not found.
    ''' </summary>
    Public Function GetDeporteTemporadaDeLista(ByVal idLista As Integer, ByRef idTemporada As Integer) As Object

        '***********************************************************************************************
        '   Obtener el deporte y la temporada de la primera competición encontrada en
        '   la lista pasada como parametro
        '***********************************************************************************************

        GetDeporteTemporadaDeLista = -1
        idTemporada = -1

        ' The items are sorted by idItem descending and only row 0 is used, so sport and season
        ' come from the item with the highest idItem.
        Dim sSQL As String = "SELECT * FROM " & _
                             "Listas_Items " & _
                             "WHERE idLista = ?" & _
                             " ORDER BY idItem DESC  LIMIT 10"
        'Para evitar que no salga la temporada correcta
        Dim Tabla_Listas_Items As New DataTable
        Try
            Dim Datos1 As OdbcDataAdapter = New OdbcDataAdapter(sSQL, odbcMysql)
            Datos1.SelectCommand.Parameters.AddWithValue("idLista", Trim(idLista))
            Datos1.Fill(Tabla_Listas_Items)
            Datos1.Dispose()
            Datos1 = Nothing
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try


        If Tabla_Listas_Items.Rows.Count > 0 Then

            '   Buscar datos en la tabla correspondiente
            sSQL = "SELECT * FROM " & _
                    "Competiciones " & _
                   "WHERE idCompe = ?"

            Dim Tabla_Competiciones As New DataTable
            Try
                Dim Datos1 As OdbcDataAdapter = New OdbcDataAdapter(sSQL, odbcMysql)
                Datos1.SelectCommand.Parameters.AddWithValue("idCompe", Trim(Tabla_Listas_Items.Rows(0).Item("idItem")))
                Datos1.Fill(Tabla_Competiciones)
                Datos1.Dispose()
                Datos1 = Nothing
            Catch ex As Exception
                WriteLog(ex.ToString)
                Exit Function
            End Try

            If Tabla_Competiciones.Rows.Count > 0 Then
                ' The Object result is converted to Short by the caller in CCO_Generar.
                GetDeporteTemporadaDeLista = Tabla_Competiciones.Rows(0).Item("idDeporte")
                idTemporada = Tabla_Competiciones.Rows(0).Item("Temporada")
            End If
            Tabla_Competiciones = Nothing

        End If

    End Function


End Module
