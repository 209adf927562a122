' Downloads per-competition XML feeds from a remote service and drives the calendar import for
' every competition a client group subscribes to. BajarCalendariosElvitra reads the subscribed
' competitions from the database. It calls BajarArchivoTipoCompeticion twice per competition to
' save the F1 and F45 files, passes those files to the team and stadium imports, and appends a row
' to the shared CompeticionesElvitra table. A second pass over that table imports match calendars
' and records each competition's date range, then TV listings are loaded. The download function
' leaves the last loaded document in the module-level XmlFileEv.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Xml
Imports System.IO
Imports System.Xml.XPath

Partial Module Mdl_Xml_AGE


    ''' <summary>
    ''' Returns the full path of the saved XML file, or an empty string if either loading or saving
    ''' fails; callers store this value as-is.
    ''' </summary>
    Public Function BajarArchivoTipoCompeticion(ByVal lidCElvitra As Integer, ByVal idSeason As Integer, ByVal sTipo As String) As String
        Dim lres As String
        Dim nAno As String
        Dim sFecha, sHora As String
        Dim sFicheroDestinoXML As String
        Dim strGet, strFicheroXML As String
        Dim carpetaRecibidos As String
        Dim ex As Exception

        lres = ""
        nAno = Format(My.Computer.Clock.LocalTime.Year, "0000")
        ' Builds stamps that go into the file name: the date as yyyyMMdd and the time as HHmmss,
        ' so 9:05:07 becomes 090507.
        sFecha = nAno & Format(My.Computer.Clock.LocalTime.Month, "00") & Format(My.Computer.Clock.LocalTime.Day, "00")
        sHora = Format(My.Computer.Clock.LocalTime.Hour, "00") & Format(My.Computer.Clock.LocalTime.Minute, "00") & Format(My.Computer.Clock.LocalTime.Second, "00")

        ' Ensures the received folder exists before Save writes into it.
        My.Computer.FileSystem.CreateDirectory(RutaLocal(Unidad_Servidor & "\Drasara\elvitra\recibidos"))
        carpetaRecibidos = Unidad_Servidor & "\Drasara\elvitra\recibidos\"


        ' Fills the URL template's placeholders. The leading "=" confines each replacement to a
        ' query value, so an id of 23 turns "=CCC" into "=23".
        strGet = strOMO.OMO_URL & strOMO.OMO_COMPE
        strGet = Replace(strGet, "=CCC", "=" & Trim(lidCElvitra))
        strGet = Replace(strGet, "=SSSS", "=" & Trim(idSeason))
        strGet = Replace(strGet, "=TT", "=" & Trim(sTipo))
        strGet = Replace(strGet, "OMO_USER", strOMO.OMO_User)
        strGet = Replace(strGet, "OMO_PASSWORD", strOMO.OMO_Password)

        strFicheroXML = ""
        ' Only F1 and F45 select a name template; any other type leaves the file name empty.
        Select Case UCase(sTipo)
            Case "F1"
                strFicheroXML = F1_NAME

            Case "F45"
                strFicheroXML = F45_NAME

        End Select
        ' The file-name placeholders carry a leading hyphen instead, so season 5 turns "-SSSS"
        ' into "-5".
        strFicheroXML = Replace(strFicheroXML, "-CCC", "-" & Trim(lidCElvitra))
        strFicheroXML = Replace(strFicheroXML, "-SSSS", "-" & Trim(idSeason))
        strFicheroXML = Replace(strFicheroXML, "-TT", "-" & Trim(sTipo))
        strFicheroXML = Replace(strFicheroXML, "-FFFF", "-" & Trim(sFecha))
        strFicheroXML = Replace(strFicheroXML, "-HH", "-" & Trim(sHora))

        sFicheroDestinoXML = carpetaRecibidos & strFicheroXML

        Try
            XmlFileEv = New XmlDocument
            ' If the load fails, the function returns the empty result at once and no file is
            ' written.
            XmlFileEv.Load(RutaLocal(strGet))
        Catch ex
            Return lres
        End Try

        Try
            XmlFileEv.Save(RutaLocal(sFicheroDestinoXML))
            ' The path is recorded only after Save succeeds, so a failed save still returns an
            ' empty string.
            lres = sFicheroDestinoXML
        Catch ex
        End Try

        Return lres
    End Function


    Public Sub BajarCalendariosElvitra(ByVal odbcMysqlTmp As OdbcConnection, _
                ByVal idClienteMaster As Integer, _
                ByVal fechaIni As String, _
                ByVal fechaFin As String, _
                ByVal nEnvio As Integer)
        Dim sSQL As String
        Dim dtF1F45 As DataTable
        Dim i As Integer
        Dim da As OdbcDataAdapter
        Dim foundRows() As DataRow
        Dim dtCompeticionesElvitra As DataTable
        Dim row As DataRow

        dtCompeticionesElvitra = dsBaseAgenda.Tables("CompeticionesElvitra")
        ' Only nEnvio values 0 and 1 do any work; any other value returns before configuration is
        ' read.
        If nEnvio <> 1 And nEnvio <> 0 Then
            Exit Sub
        End If
        ' Runs before any download, because the download URL is built from strOMO fields.
        OMO_Sacar_Configuracion()
        ' The WHERE condition SER.idCompe = COM.idCompe discards rows without a matching
        ' competition, so only CNO services joined to active competitions in sports 1, 101 or 16
        ' with a positive external id are returned.
        sSQL = "SELECT DISTINCT(SER.idCompe), COM.idCompeElvitra, COM.idSeasonElvitra, COM.Temporada, COM.idCompeUnico," & _
                " COM.idDeporte, COM.nbCompe,  " & _
                "COM.idTemporada FROM Servicios SER "
        sSQL = sSQL & " LEFT OUTER JOIN "
        sSQL = sSQL & " Competiciones COM " & _
                " ON COM.idDeporte IN (1, 101, 16) AND COM.idEstado = 0 AND COM.idCompeElvitra > 0 "

        sSQL = sSQL & " WHERE SER.siglasProducto = 'CNO' AND SER.idCompe = COM.idCompe"
        sSQL = sSQL & " AND SER.idCliente IN("
        ' Restricts services to clients belonging to the given master client.
        sSQL = sSQL & " SELECT idCliente FROM Clientes WHERE idClienteMaster = " & Trim(idClienteMaster)
        sSQL = sSQL & ")"

        Try
            dtF1F45 = New DataTable()
            Try
                da = New OdbcDataAdapter(sSQL, odbcMysqlTmp)
                da.Fill(dtF1F45)
                da.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                ' A failed query is logged and ends the routine before any row or download.
                Exit Sub
            End Try
            da = Nothing

            For i = 0 To dtF1F45.Rows.Count - 1
              Try
                row = dtCompeticionesElvitra.NewRow
                InicializarRow(row)
                row("idDeporte") = dtF1F45.Rows(i)("idDeporte")
                row("nbCompe") = dtF1F45.Rows(i)("nbCompe")
                row("idCompe") = dtF1F45.Rows(i)("idCompe")
                row("idCompeElvitra") = dtF1F45.Rows(i)("idCompeElvitra")
                row("idSeasonElvitra") = dtF1F45.Rows(i)("idSeasonElvitra")
                row("Temporada") = dtF1F45.Rows(i)("Temporada")
                row("idCompeUnico") = dtF1F45.Rows(i)("idCompeUnico")
                row("idTemporada") = Trim(dtF1F45.Rows(i)("idTemporada"))
                ' Both downloads run even if one fails; an empty name is stored and passed on to
                ' the imports.
                row("nbF1") = BajarArchivoTipoCompeticion(dtF1F45.Rows(i)("idCompeElvitra"), dtF1F45.Rows(i)("idSeasonElvitra"), "F1")
                row("nbF45") = BajarArchivoTipoCompeticion(dtF1F45.Rows(i)("idCompeElvitra"), dtF1F45.Rows(i)("idSeasonElvitra"), "F45")
                GetEquiposFromF1(row("nbF1"))
                GetEstadiosFromF45(row("nbF45"))
                ' The row is added only after both downloads and imports finish. An exception
                ' is logged and skips only this competition.
                dtCompeticionesElvitra.Rows.Add(row)
              Catch ex As Exception
                WriteLog(ex.ToString)
              End Try
            Next
            dtF1F45 = Nothing
        Catch ex As Exception
            WriteLog(ex.ToString)
        End Try

        Try
            ' Selects every row in the shared table with a positive idCompe, not only the rows
            ' added above.
            sSQL = "idCompe > 0"
            foundRows = dtCompeticionesElvitra.Select(sSQL)

            For i = 0 To foundRows.Count - 1
              Try
                ' The end starts at the lowest and the start at the highest string, so any real
                ' yyyy-mm-dd date compares as earlier than the start and later than the end.
                strFechasCompe.FechaFin = "0000-00-00"
                strFechasCompe.FechaIni = "9999-99-99"
                strFechasCompe.idDeporte = Trim(foundRows(i)("idDeporte"))
                strFechasCompe.idCompe = Trim(foundRows(i)("idCompe"))
                strFechasCompe.idCompeElvitra = Trim(foundRows(i)("idCompeElvitra"))
                strFechasCompe.idCompeUnico = Trim(foundRows(i)("idCompeUnico"))
                strFechasCompe.Temporada = Trim(foundRows(i)("Temporada"))
                strFechasCompe.idTemporada = Trim(foundRows(i)("idTemporada"))
                ImportarPartidosCalendarioFutbol(foundRows(i)("nbF1"), fechaIni, fechaFin, foundRows(i)("idDeporte"), foundRows(i)("idCompe"), foundRows(i)("idCompeUnico"), foundRows(i)("Temporada"), foundRows(i)("idCompeElvitra"), foundRows(i)("idSeasonElvitra"), foundRows(i)("nbCompe"))
                ' Runs after the calendar import so it uses the strFechasCompe values that the
                ' import leaves behind.
                MeterEnAgendaFechaIniFinCompeticion()
              Catch ex As Exception
                WriteLog(ex.ToString)
              End Try
            Next
            ' TV listings load once, after all competitions. A failed import is logged and
            ' skips only that competition.
            CargarTelevisionesElvitra()
        Catch ex As Exception
            WriteLog(ex.ToString)
        End Try

    End Sub


End Module
