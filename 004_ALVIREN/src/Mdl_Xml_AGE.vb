' Builds agenda XML files for one client or for every client subscribed to the AGE product, writes
' them to the local store, and then either copies them to an online folder or queues them for
' remote sending. AGE_Preparar picks the single-client or the all-clients path. Each path loads
' auxiliary tables, downloads calendars for a range from two days back to 360 days ahead, and
' registers competitions. It then calls Xml_AGE_Generar twelve times, once for each consecutive
' date window. These methods pass data to each other through the shared Datos_Param fields
' (client, alias, COM, send number, start and end dates), so those fields must be set before
' Xml_AGE_Generar runs.
Imports System.Xml

Partial Module Mdl_Xml_AGE
    '------------------------------------------------------------------------------------------
    ' Declaraciones Generales de las Utilidades XML_AGENDA
    '------------------------------------------------------------------------------------------
    '--> Datos a enviar a los WebServices
    Public dsBaseAgenda As New DataSet
    Dim tabla As DataTable

    Dim FechaDesde As String
    Dim FechaHasta As String

    Dim XmlFileEv As System.Xml.XmlDocument

    Dim XmlEvents As XmlNodeList
    Dim XmlPar As XmlNodeList
    Public Const F1_NAME As String = "srml-CCC-SSSS-results.xml"
    Public Const F45_NAME As String = "f45-CCC-SSSS-venues.xml"
    Dim xmlItem As XmlNodeList

    Public strOMO As STR_OMO
    Public strF1 As STR_FUTBOL_F1
    Public strFechasCompe As STR_FECHAS_F1

    ''' <summary>
    ''' The result is whatever the chosen generator returns: 0 when every file was produced, -100
    ''' after an unexpected exception, or the last nonzero code from Xml_AGE_Generar.
    ''' </summary>
    Public Function AGE_Preparar(ByRef sMensaje As String) As Short
        Select Case Datos_DLL.TipoXml
            Case "AGE"
                ' When iCliMaster is 0, every subscribed client is generated. Any TipoXml other
                ' than "AGE" returns 0 without doing anything.
                If Datos_Param.iCliMaster = 0 Then
                    AGE_Preparar = AGE_Generar_Todos_De_Servicios(sMensaje)
                Else
                    AGE_Preparar = AGE_Generar_SoloUnServicio(sMensaje)
                End If
        End Select
    End Function

    ''' <summary>
    ''' Uses the client, alias and COM already held in Datos_Param, so callers must set them first.
    ''' The return value is assigned only on failure, so it stays 0 when all twelve sends succeed.
    ''' If several sends fail, the last code is returned while sMensaje collects every error. Any
    ''' exception replaces the collected text with the exception and returns -100.
    ''' </summary>
    Public Function AGE_Generar_SoloUnServicio(ByRef sMensaje As Object) As Short
        ' ------------------------------------------------------------------------
        ' Genera un solo servicio
        ' ------------------------------------------------------------------------
        Dim nResultado As Integer
        Dim nEnvio As Integer

        Dim sFecIni As String
        Dim sFecFin As String
        Dim FechaIni As Date
        Dim dFechaGen As Date
        Dim dFecha As Date

        Dim x As System.Exception

        Dim nDiaSemana As Integer
        Dim nInicioEventos As Integer
        Dim nFinEventos As Integer

        Try
            sMensaje = ""
            dFecha = My.Computer.Clock.LocalTime
            nDiaSemana = Weekday(dFecha, FirstDayOfWeek.Monday)

            nInicioEventos = -2     ' Eventos que empiezan desde hace ... días
            nFinEventos = 30        ' Eventos que empiezan hasta dentro de ... días

            AnadirTablasAuxiliares()
            RellenarTablasAuxiliares(Datos_Param.iAlias)

            ' DateSerial rolls a day below 1 into the previous month, so on GMT day 1 the start
            ' becomes the second-to-last day of the previous month. The date is written as
            ' yyyy-MM-dd because the loop below parses it back with Mid at fixed positions 1, 6
            ' and 9.
            dFechaGen = DateSerial(My.Computer.Clock.GmtTime.Year, My.Computer.Clock.GmtTime.Month, My.Computer.Clock.GmtTime.Day - 2)
            sFecIni = String.Format("{0:0000}", dFechaGen.Year) & "-" & String.Format("{0:00}", dFechaGen.Month) & "-" & String.Format("{0:00}", dFechaGen.Day)
            Datos_Param.sFecIni = sFecIni

            ' This end date is only the upper bound for the calendar download; each send below
            ' overwrites sFecFin with the end of its own window.
            dFechaGen = DateSerial(My.Computer.Clock.GmtTime.Year, My.Computer.Clock.GmtTime.Month, My.Computer.Clock.GmtTime.Day + 360)
            sFecFin = String.Format("{0:0000}", dFechaGen.Year) & "-" & String.Format("{0:00}", dFechaGen.Month) & "-" & String.Format("{0:00}", dFechaGen.Day)
            Datos_Param.sFecFin = sFecFin

            ' Calendars are downloaded once for the whole range before the twelve sends, and each
            ' send reads only a slice of that range.
            BajarCalendariosElvitra(odbcMysql, Datos_Param.iCliMaster, Datos_Param.sFecIni, Datos_Param.sFecFin, 1)
            ' Primero, damos de alta las competiciones en la Agenda
            Call IncluirIncioFinCompeticiones(Datos_Param.iCliMaster)

            For nEnvio = 1 To 12

                ' Each window starts two days before the previous window's end and spans 32 days.
                ' With today's GMT day as D, send 1 covers D-4 to D+28 and send 2 covers D+26 to
                ' D+58, so consecutive files overlap by two days and send 12 ends at D+358.
                FechaIni = DateSerial(CInt(Mid(Datos_Param.sFecIni, 1, 4)), CInt(Mid(Datos_Param.sFecIni, 6, 2)), CInt(Mid(Datos_Param.sFecIni, 9, 2)) + nInicioEventos)
                sFecIni = String.Format("{0:0000}", FechaIni.Year) & "-" & String.Format("{0:00}", FechaIni.Month) & "-" & String.Format("{0:00}", FechaIni.Day)
                Datos_Param.sFecIni = sFecIni
                FechaIni = DateSerial(CInt(Mid(Datos_Param.sFecIni, 1, 4)), CInt(Mid(Datos_Param.sFecIni, 6, 2)), CInt(Mid(Datos_Param.sFecIni, 9, 2)) + 32)
                sFecFin = String.Format("{0:0000}", FechaIni.Year) & "-" & String.Format("{0:00}", FechaIni.Month) & "-" & String.Format("{0:00}", FechaIni.Day)
                Datos_Param.sFecFin = sFecFin

                ' Xml_AGE_Generar tests its nEnvio argument but builds the file name from
                ' Datos_Param.nEnvio, so both must hold the same number.
                Datos_Param.nEnvio = nEnvio

                Dim sError As String = ""
                nResultado = Xml_AGE_Generar(sError, nEnvio)
                If nResultado <> 0 Then
                    sMensaje += sError & vbCr & vbLf
                    AGE_Generar_SoloUnServicio = nResultado
                    sMensaje += vbCr & vbLf
                End If

                ' Carries this window's end forward; the -2 applied at the top of the next pass
                ' then creates the two-day overlap.
                Datos_Param.sFecIni = Datos_Param.sFecFin
            Next nEnvio

        Catch ex As Exception
            x = ex
            sMensaje = x.ToString
            AGE_Generar_SoloUnServicio = -100
        End Try
    End Function

    ''' <summary>
    ''' Runs the single-client sequence for each distinct idTabla and idEquipo pair subscribed to
    ''' AGE. Datos_Param is overwritten for every pair, so after the call those fields keep the
    ''' values of the last row. With no rows, no files are written and the result is 0; otherwise
    ''' the result stays 0 unless a send fails.
    ''' </summary>
    Public Function AGE_Generar_Todos_De_Servicios(ByRef sMensaje As Object) As Short
        ' ------------------------------------------------------------------------
        ' Genera todos los servicios a la vez 
        ' ------------------------------------------------------------------------
        Dim nResultado As Integer
        Dim nEnvio As Integer

        Dim sFecIni As String
        Dim sFecFin As String
        Dim FechaIni As Date
        Dim dFechaGen As Date
        Dim dFecha As Date

        Dim x As System.Exception

        Dim nDiaSemana As Integer
        Dim nInicioEventos As Integer
        Dim nFinEventos As Integer

        Dim odbcConsulta As Odbc.OdbcDataAdapter
        Dim tblServicios As DataTable

        Try
            tblServicios = New DataTable
            Dim sSelect As String = "SELECT DISTINCT idTabla, idEquipo FROM Servicios " & _
                                    " WHERE siglasProducto ='" & "AGE" & "'"

            ' If the subscription query fails, the error is only logged, and the jump to NO_SE
            ' returns 0 with sMensaje left as it was.
            Try
                odbcConsulta = New Odbc.OdbcDataAdapter(sSelect, Variables_Globales.odbcMysql)
                odbcConsulta.Fill(tblServicios)
                odbcConsulta.Dispose()

            Catch ex As Exception
                WriteLog(ex.ToString)
                GoTo NO_SE
            End Try
            odbcConsulta = Nothing
            sMensaje = ""
            For i As Integer = 0 To tblServicios.Rows.Count - 1
                ' idTabla becomes the client and idEquipo the alias that Xml_AGE_Generar passes to
                ' CrearAgendaCliente and puts in the file name.
                Datos_Param.iCliMaster = tblServicios.Rows(i).Item("idTabla")
                Datos_Param.iAlias = tblServicios.Rows(i).Item("idEquipo")
                ' In this run the fixed 9999 becomes "09999" in both the file name and the store
                ' subdirectory, which is created here whatever COM the call gave.
                Datos_Param.iCom = 9999
                Crear_Directorios(Datos_DLL.Unidad_Almacen, Datos_DLL.Directorio_Almacen & "09999\")
                dFecha = My.Computer.Clock.LocalTime
                nDiaSemana = Weekday(dFecha, FirstDayOfWeek.Monday)

                nInicioEventos = -2     ' Eventos que empiezan desde hace ... días
                nFinEventos = 30        ' Eventos que empiezan hasta dentro de ... días

                AnadirTablasAuxiliares()
                ' The auxiliary tables are refilled for each row so their contents match that
                ' row's alias.
                RellenarTablasAuxiliares(Datos_Param.iAlias)

                dFechaGen = DateSerial(My.Computer.Clock.GmtTime.Year, My.Computer.Clock.GmtTime.Month, My.Computer.Clock.GmtTime.Day - 2)
                sFecIni = String.Format("{0:0000}", dFechaGen.Year) & "-" & String.Format("{0:00}", dFechaGen.Month) & "-" & String.Format("{0:00}", dFechaGen.Day)
                Datos_Param.sFecIni = sFecIni

                dFechaGen = DateSerial(My.Computer.Clock.GmtTime.Year, My.Computer.Clock.GmtTime.Month, My.Computer.Clock.GmtTime.Day + 360)
                sFecFin = String.Format("{0:0000}", dFechaGen.Year) & "-" & String.Format("{0:00}", dFechaGen.Month) & "-" & String.Format("{0:00}", dFechaGen.Day)
                Datos_Param.sFecFin = sFecFin

                BajarCalendariosElvitra(odbcMysql, Datos_Param.iCliMaster, Datos_Param.sFecIni, Datos_Param.sFecFin, 1)
                ' Primero, damos de alta las competiciones en la Agenda
                Call IncluirIncioFinCompeticiones(Datos_Param.iCliMaster)

                For nEnvio = 1 To 12

                    FechaIni = DateSerial(CInt(Mid(Datos_Param.sFecIni, 1, 4)), CInt(Mid(Datos_Param.sFecIni, 6, 2)), CInt(Mid(Datos_Param.sFecIni, 9, 2)) + nInicioEventos)
                    sFecIni = String.Format("{0:0000}", FechaIni.Year) & "-" & String.Format("{0:00}", FechaIni.Month) & "-" & String.Format("{0:00}", FechaIni.Day)
                    Datos_Param.sFecIni = sFecIni
                    FechaIni = DateSerial(CInt(Mid(Datos_Param.sFecIni, 1, 4)), CInt(Mid(Datos_Param.sFecIni, 6, 2)), CInt(Mid(Datos_Param.sFecIni, 9, 2)) + 32)
                    sFecFin = String.Format("{0:0000}", FechaIni.Year) & "-" & String.Format("{0:00}", FechaIni.Month) & "-" & String.Format("{0:00}", FechaIni.Day)
                    Datos_Param.sFecFin = sFecFin

                    Datos_Param.nEnvio = nEnvio

                    Dim sError As String = ""
                    nResultado = Xml_AGE_Generar(sError, nEnvio)
                    If nResultado <> 0 Then
                        sMensaje += sError & vbCr & vbLf
                        AGE_Generar_Todos_De_Servicios = nResultado
                        sMensaje += vbCr & vbLf
                    End If

                    Datos_Param.sFecIni = Datos_Param.sFecFin
                Next nEnvio
            Next i

            tblServicios = Nothing
            ' Exit Function skips the NO_SE label, which is reached only after a query failure.
            Exit Function

        Catch ex As Exception
            x = ex
            sMensaje = x.ToString
            AGE_Generar_Todos_De_Servicios = -100
        End Try

NO_SE:

    End Function
    ''' <summary>
    ''' Returns 0 on success, the code from SalvarFicheroAEnviar when remote queuing fails, or -2003
    ''' when the local copy fails; sMensaje carries the matching text.
    ''' </summary>
    Public Function Xml_AGE_Generar(ByRef sMensaje As String, ByVal nEnvio As Integer) As Short
        Dim nResultado As Integer

        ' Borra la tabla Agenda en la BBDD
        dsBaseAgenda.Tables("Agenda").Clear()

        ' Crea todo el XML en la tabla Agenda
        CrearAgendaCliente(Datos_Param.iCliMaster, Datos_Param.iAlias, Datos_Param.nDias, Datos_Param.sFecIni, Datos_Param.sFecFin, nEnvio)

        ' The name is TipoXml followed by zero-padded five-digit numbers. For example, AGE with
        ' COM 9999, client 12, alias 345 and send 3 gives AGE_09999_00012_00345_00003.Xml. Values
        ' above 99999 simply print with more digits.
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom)  'Construcción de nombre de XML según tipo (AGE)
        sFichero_XML &= "_" & String.Format("{0:00000}", Datos_Param.iCliMaster)
        sFichero_XML &= "_" & String.Format("{0:00000}", Datos_Param.iAlias)
        ' A send number of 0 leaves the last part off the name.
        If nEnvio <> 0 Then
            sFichero_XML &= "_" & String.Format("{0:00000}", Datos_Param.nEnvio)
        End If
        sFichero_XML &= ".Xml"

        ' Capturamos el directorio destino del archivo.
        Dim sDirectorio As String = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"
        ' Creamos fichero de salida
        streamWriter = New System.IO.StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML), False, System.Text.Encoding.UTF8)
        ' Cabecera del archivo
        streamWriter.WriteLine("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")

        ' The general data section and the event list are written between these tags by the calls
        ' below, which run while streamWriter is open. The writer was opened with append off, so
        ' it replaces any earlier file of the same name.
        streamWriter.WriteLine("<AGENDA>")

        ' Creamos las secciones básicas
        AGE_Seccion_Datos_Generales(Datos_Param.iCliMaster, Datos_Param.iAlias)
        ' Ahora con los eventos
        streamWriter.WriteLine(vbTab & "<EVENTOS>")
        AGE_ListarAgenda()
        streamWriter.WriteLine(vbTab & "</EVENTOS>")
        streamWriter.WriteLine("</AGENDA>")
        ' The writer is flushed and closed before delivery so the file on disk is complete when it
        ' is copied or queued.
        streamWriter.Flush()
        streamWriter.Close()
        streamWriter = Nothing
        ' Copiamos el archivo al directorio correspondiente.
        If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") > 0 Then
            ' When the online folder name contains REMOTO in any letter case, the file is queued
            ' for remote sending instead of copied.
            nResultado = SalvarFicheroAEnviar(Datos_DLL.Unidad_OnLine, Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML, sMensaje)
            If nResultado <> 0 Then
                sMensaje = "ERROR al guardar en Envios Remotos el archivo " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & _
                           " en la base de datos (Envios_resultados, Envios_Ficheros). Error: " & sMensaje
                Xml_AGE_Generar = nResultado
                Exit Function
            End If
            ' bErrorGenerando is cleared only after a successful hand-off; both failure exits
            ' leave it unchanged.
            bErrorGenerando = False
        Else
            Try
                ' Local delivery copies the store file to the online drive and folder under the
                ' same name, and the store copy stays in place.
                FileCopy(RutaLocal(Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML))
                bErrorGenerando = False
            Catch x As Exception
                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML
                Xml_AGE_Generar = -2003
                Exit Function
            End Try
        End If
    End Function
End Module
