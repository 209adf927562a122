' Builds a client's agenda in the shared dataset table "Agenda" from three sources in turn:
' scheduled matches read over the odbcMysql connection, individual-sport events read the same way,
' and rows already held in the in-memory "PartidosElvitra" table. The date window is computed
' first into FechaDesde and FechaHasta, which both queries bind as parameters and the final
' in-memory filter reuses. The agenda is cleared only after the match query has filled, and the
' two later sections append to it. Names come from the GetAlias helpers, and TV and live data come
' from GetidsTelevisiones and GetCodigosDirecto.
Imports System.Data.Odbc


Partial Module Mdl_Xml_AGE



#Region "Agenda"

    ''' <summary>
    ''' Fills the "Agenda" table with matches, individual events and in-memory Elvitra matches for the
    ''' client's competitions. Empty fechaIni or fechaFin fall back to a UTC window built from
    ''' nDiasAgenda.
    ''' </summary>
    Public Sub CrearAgendaCliente(ByVal idClientemaster As Integer, ByVal idAliasCliente As Integer, ByVal nDiasAgenda As Short, ByVal fechaIni As String, ByVal fechaFin As String, ByVal nEnvio As Integer)
        ' dt is reused for both queries and is set to Nothing after each loop.
        Dim dt As DataTable
        Dim i As Short
        Dim j As Integer
        Dim k As Short
        Dim w As Integer
        Dim MiOdbcAGE As OdbcDataAdapter
        Dim Resultados() As DataRow
        Dim SQL As String
        Dim diaStr As String


        '------------------------------------
        ' Fecha
        '------------------------------------
        If fechaIni = "" Then
            ' DateSerial rolls an out-of-range day into the previous month or year. On the 1st,
            ' day 1 - 2 = -1 becomes the second-to-last day of the previous month, so the window
            ' always starts two days before the current UTC day.
            FechaDesde = DateSerial(My.Computer.Clock.GmtTime.Year, My.Computer.Clock.GmtTime.Month, My.Computer.Clock.GmtTime.Day - 2)
            ' Mid takes characters 7-10 as the year, 4-5 as the month and 1-2 as the day. The date
            ' text must therefore read dd/mm/yyyy with two-digit day and month to come out as
            ' yyyy-mm-dd.
            FechaDesde = Mid(FechaDesde, 7, 4) & "-" & Mid(FechaDesde, 4, 2) & "-" & Mid(FechaDesde, 1, 2)
            FechaDesde = FechaDesde & "T00:00:00"
        Else
            ' A caller-supplied fechaIni is used as given, so it must already be yyyy-mm-dd for
            ' both the UTC comparison and the later Fecha filter.
            FechaDesde = fechaIni & "T00:00:00"
        End If
        If fechaFin = "" Then
            ' The window ends nDiasAgenda days after the current UTC day. With 0 it ends at the
            ' end of today, and a negative value moves the end before today.
            FechaHasta = DateSerial(My.Computer.Clock.GmtTime.Year, My.Computer.Clock.GmtTime.Month, My.Computer.Clock.GmtTime.Day + nDiasAgenda)
            FechaHasta = Mid(FechaHasta, 7, 4) & "-" & Mid(FechaHasta, 4, 2) & "-" & Mid(FechaHasta, 1, 2)
            FechaHasta = FechaHasta & "T23:59:59"
        Else
            FechaHasta = fechaFin & "T23:59:59"
        End If


        ' dtAgenda refers to the table inside dsBaseAgenda, so every row added here is visible
        ' through that dataset.
        Dim dtAgenda As DataTable = dsBaseAgenda.Tables("Agenda")

        '------------------------------------
        ' Partidos
        '------------------------------------
        SQL = "SELECT CAL.idCompe, CAL.idCal, IFNULL(CAL.idLoc, 0) AS idLoc, CAL.nbLoc, IFNULL(CAL.idVis, 0) as idVis, CAL.nbVis, CAL.idEstado, CAL.Fecha, CAL.Hora, CAL.FechaUTC, CAL.idCalElvitra, CAL.Jornada, CAL.CodFase, CAL.Grupo, CAL.idTV, CAL.GSDirecto, CAL.idEstadio, "
        SQL = SQL & " COM.nbCompe, COM.idCompeElvitra, COM.idSeasonElvitra, COM.Temporada, COM.idTemporada, COM.idCompeUnico,  EST.nbEstadio, EST.Coordenadas, EST.Localidad, EST.idEstadioElvitra, PAI.AlfaIso3, PAI.idPaisIso, CON.nbConcepto as nbDeporte, CON.idConcepto as idDeporte, "
        ' A team with no Elvitra id gets -1 and no abbreviation gets "", so the rows below never read
        ' a null.
        SQL = SQL & " IFNULL(EQU.abrEquipo, '') AS abrLoc, IFNULL(EQ1.abrEquipo, '') AS abrVis, IFNULL(EQU.idEquipoElvitra, -1) AS idLocElvitra, IFNULL(EQ1.idEquipoElvitra, -1) as idVisElvitra, "
        ' Team names come from the Alias row for the client's alias id with idTipoItem 2. When no
        ' such row exists, the name stored in the calendar is used.
        SQL = SQL & " IFNULL(ALI.nbAlias, CAL.nbLoc) AS nbAliasLoc, "
        SQL = SQL & " IFNULL(AL1.nbAlias, CAL.nbVis) AS nbAliasVis"
        ' Competiciones, Conceptos, Estadios and Paises are joined through the WHERE clause, so a
        ' match whose stadium or country has no matching row is left out.
        SQL = SQL & " FROM Competiciones COM, Conceptos CON, Estadios EST, Paises PAI, Calendario CAL"
        SQL = SQL & " LEFT OUTER JOIN Equipos EQU ON CAL.idLoc = EQU.idEquipo"
        SQL = SQL & " LEFT OUTER JOIN Equipos EQ1 ON CAL.idVis = EQ1.idEquipo"
        SQL = SQL & " LEFT OUTER JOIN Alias ALI ON CAL.idLoc = ALI.idItem " & " AND ALI.idTipoItem = 2" & " AND ALI.idAlias = " & Trim(idAliasCliente)
        SQL = SQL & " LEFT OUTER JOIN Alias AL1 ON CAL.idVis = AL1.idItem " & " AND AL1.idTipoItem = 2" & " AND AL1.idAlias = " & Trim(idAliasCliente)
        ' ODBC parameters are positional. The two ? markers take FechaDesde and then FechaHasta in
        ' the order they are added below, and the @ names play no part in matching.
        SQL = SQL & " WHERE CAL.FechaUTC BETWEEN ? AND ?"
        SQL = SQL & " AND CAL.idEstado < 100"
        SQL = SQL & " AND CAL.idCompe IN("
        ' A competition qualifies when any client under the master id has a 'CNC' service for it.
        ' Because of IN, a competition served to several such clients still yields each match only
        ' once.
        SQL = SQL & "SELECT DISTINCT idCompe FROM Servicios WHERE idCliente IN (SELECT idCliente FROM Clientes WHERE idClienteMaster = " & Trim(idClientemaster) & ") AND SiglasProducto = 'CNC'"
        SQL = SQL & ")"
        SQL = SQL & " AND COM.idEstado = 0"
        SQL = SQL & " AND COM.idCompe = CAL.idCompe"
        ' Sports 10, 11, 111 and 211 are excluded here and read by the individual-event query
        ' instead, so no competition appears in both sections.
        SQL = SQL & " AND COM.idDeporte NOT IN (10, 11, 111, 211)"
        SQL = SQL & " AND CAL.idEstadio = EST.idEstadio"
        SQL = SQL & " AND PAI.Pais = EST.Pais"
        SQL = SQL & " AND CON.idTipo = 4 "
        SQL = SQL & " AND CON.idConcepto = COM.idDeporte"
        SQL = SQL & " ORDER BY FechaUtc"

        ' Any error while building rows ends this section and is logged. Rows added before the
        ' error stay in the agenda.
        Try
            dt = New DataTable
            Try
                MiOdbcAGE = New OdbcDataAdapter(SQL, odbcMysql)
                MiOdbcAGE.SelectCommand.Parameters.AddWithValue("@FechaDesde", FechaDesde)
                MiOdbcAGE.SelectCommand.Parameters.AddWithValue("@FechaHasta", FechaHasta)
                MiOdbcAGE.Fill(dt)
                MiOdbcAGE.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString())
                ' A fill failure leaves the method before the agenda is cleared. The table keeps
                ' its previous rows, and neither later section runs.
                Exit Sub
            End Try
            MiOdbcAGE = Nothing

            ' This is the only Clear in the method; the individual-event and Elvitra sections add
            ' to what this section builds.
            dtAgenda.Clear()

            For j = 0 To dt.Rows.Count - 1
                Dim nuevo As DataRow
                nuevo = dtAgenda.NewRow
                InicializarRow(nuevo)

                ' Example: idCompe 42 and idCal 1234 give "G" & "00042" & "0001234" =
                ' "G000420001234".
                nuevo("idAgenda") = "G" & String.Format("{0:00000}", dt.Rows(j)("idcompe")) & String.Format("{0:0000000}", dt.Rows(j)("idCal"))
                nuevo("idTipoEvento") = "3"    ' partido
                nuevo("idDeporte") = dt.Rows(j)("idDeporte")
                nuevo("nbDeporte") = GetAliasDeporte(dt.Rows(j)("idDeporte"))
                nuevo("idCompe") = dt.Rows(j)("idCompe")
                nuevo("idCompeUnico") = dt.Rows(j)("idCompeUnico")
                nuevo("idCompeElvitra") = Trim(dt.Rows(j)("idCompeElvitra"))
                nuevo("nbCompe") = GetAliasCompeticion(dt.Rows(j)("idCompeUnico"))
                ' For sports 9 and 109 the event name is the local name alone. The same sports
                ' also get blank location fields below.
                If dt.Rows(j)("idDeporte") = 9 Or dt.Rows(j)("idDeporte") = 109 Then
                    nuevo("nbEvento") = Trim(dt.Rows(j)("nbLoc"))
                Else
                    nuevo("nbEvento") = Trim(dt.Rows(j)("nbLoc")) & " - " & Trim(dt.Rows(j)("nbVis"))
                End If
                nuevo("idCal") = dt.Rows(j)("idCal")
                nuevo("idCalElvitra") = Trim(dt.Rows(j)("idCalElvitra"))
                nuevo("idLoc") = dt.Rows(j)("idLoc")
                nuevo("nbEquipoLoc") = Trim(dt.Rows(j)("nbAliasLoc"))
                nuevo("abrEquipoLoc") = Trim(dt.Rows(j)("abrLoc"))
                nuevo("idVis") = dt.Rows(j)("idVis")
                nuevo("nbEquipoVis") = Trim(dt.Rows(j)("nbAliasVis"))
                nuevo("abrEquipoVis") = Trim(dt.Rows(j)("abrVis"))
                nuevo("Jornada") = Trim(dt.Rows(j)("Jornada"))
                nuevo("CodFase") = Trim(dt.Rows(j)("CodFase"))
                nuevo("nbFase") = GetAliasFase(dt.Rows(j)("CodFase"))
                nuevo("Grupo") = Trim(dt.Rows(j)("Grupo"))
                nuevo("idEstado") = Trim(dt.Rows(j)("idEstado"))
                ' The stored Fecha is read as yyyymmdd text and rewritten as yyyy-mm-dd.
                nuevo("Fecha") = Mid(Trim(dt.Rows(j)("Fecha")), 1, 4) & "-" &
                    Mid(Trim(dt.Rows(j)("Fecha")), 5, 2) & "-" &
                    Mid(Trim(dt.Rows(j)("Fecha")), 7, 2)
                ' When idTemporada has nine characters, characters 5-8 are compared with
                ' Temporada. For example, "123456789" gives "5678", so Temporada "1234" becomes
                ' "1234/5678", while Temporada "5678" stays "5678".
                If Len(Trim(dt.Rows(j)("idTemporada"))) = 9 Then
                    diaStr = Mid(Trim(dt.Rows(j)("idTemporada")), 5, 4)
                    If diaStr = Trim(dt.Rows(j)("Temporada")) Then
                        nuevo("nbTemporada") = Trim(dt.Rows(j)("Temporada"))
                    Else
                        nuevo("nbTemporada") = Trim(dt.Rows(j)("Temporada")) & "/" & diaStr
                    End If
                Else
                    nuevo("nbTemporada") = Trim(dt.Rows(j)("Temporada"))
                End If
                nuevo("Temporada") = Trim(dt.Rows(j)("Temporada"))
                ' Hora is read as hhmm text, so "2045" becomes "20:45". An empty value stays
                ' empty.
                If Trim(dt.Rows(j)("Hora")) <> "" Then
                    nuevo("Hora") = Mid(Trim(dt.Rows(j)("Hora")), 1, 2) & ":" & Mid(Trim(dt.Rows(j)("Hora")), 3, 2)
                Else
                    nuevo("Hora") = Trim(dt.Rows(j)("Hora"))
                End If
                nuevo("FechaUtc") = Trim(dt.Rows(j)("FechaUTC"))
                ' A zero stadium id, or sport 9 or 109, blanks every location field and sets
                ' idPaisIso to 0.
                If dt.Rows(j)("idEstadio") = 0 Or dt.Rows(j)("idDeporte") = 9 Or dt.Rows(j)("idDeporte") = 109 Then
                    nuevo("idEstadio") = 0
                    nuevo("nbEstadio") = ""
                    nuevo("Ciudad") = ""
                    nuevo("PaisIso") = ""
                    nuevo("idPaisIso") = 0
                    nuevo("Coordenadas") = ""
                Else
                    nuevo("idEstadio") = Trim(dt.Rows(j)("idEstadio"))
                    nuevo("nbEstadio") = Trim(dt.Rows(j)("nbEstadio"))
                    nuevo("Ciudad") = Trim(dt.Rows(j)("Localidad"))
                    nuevo("PaisIso") = Trim(dt.Rows(j)("AlfaIso3"))
                    nuevo("idPaisIso") = Trim(dt.Rows(j)("idPaisIso"))
                    nuevo("Coordenadas") = Trim(dt.Rows(j)("Coordenadas"))
                End If

                nuevo("idDirecto") = Trim(dt.Rows(j)("GsDirecto"))
                Dim strTv As String = ""
                ' GetidsTelevisiones returns the ids, and nbTelevisiones takes whatever strTv
                ' holds after the call.
                nuevo("idsTelevisiones") = GetidsTelevisiones(dt.Rows(j)("idTv"), strTv)
                nuevo("nbTelevisiones") = strTv
                ' Team Elvitra ids reach this call as -1 when the team has none, because of the
                ' IFNULL in the query.
                nuevo("CodigosDirecto") = GetCodigosDirecto(dt.Rows(j)("idDeporte"), dt.Rows(j)("idCompe"), dt.Rows(j)("idCompeElvitra"), dt.Rows(j)("idSeasonElvitra"), dt.Rows(j)("idLoc"), dt.Rows(j)("idVis"), dt.Rows(j)("idLocElvitra"), dt.Rows(j)("idVisElvitra"), dt.Rows(j)("idCal"), dt.Rows(j)("idCalElvitra"), dt.Rows(j)("CodFase"), dt.Rows(j)("Jornada"), dt.Rows(j)("GsDirecto"))
                dtAgenda.Rows.Add(nuevo)
            Next
            dt = Nothing
        Catch ex As Exception
            ' An error while building rows is logged here, and execution continues with the
            ' individual-event section.
            WriteLog(ex.ToString())

        End Try

        '------------------------------------
        ' Pruebas
        '------------------------------------
        SQL = "SELECT CAP.idCompe, CAP.idCal, CAP.idPrueba, CAP.nbPrueba, CAP.idEstado, CAP.Fecha, CAP.Hora, CAP.FechaUTC, CAP.Jornada, CAP.idPruebaUnico, "
        SQL = SQL & " CAL.idTV, CAL.GSDirecto, CAL.idEstadio, "
        SQL = SQL & " COM.nbCompe, COM.idCompeElvitra, COM.idCompeUnico, COM.Temporada, COM.idTemporada, EST.nbEstadio, EST.Coordenadas, EST.Localidad, EST.idEstadioElvitra, PAI.AlfaIso3, PAI.idPaisIso, CON.nbConcepto as nbDeporte, CON.idConcepto as idDeporte"
        SQL = SQL & " FROM CalendarioPruebas CAP, Calendario CAL, Competiciones COM, Conceptos CON, Estadios EST, Paises PAI"
        SQL = SQL & " WHERE CAP.FechaUTC BETWEEN ? AND ?"
        ' Only events with idPruebaUnico above -100 and a status below 100 are read.
        SQL = SQL & " AND CAP.idPruebaUnico > -100"
        SQL = SQL & " AND CAP.idEstado < 100"
        ' This uses the same client competition set as the match query.
        SQL = SQL & " AND CAP.idCompe IN("
        SQL = SQL & "SELECT DISTINCT idCompe FROM Servicios WHERE idCliente IN (SELECT idCliente FROM Clientes WHERE idClienteMaster = " & Trim(idClientemaster) & ") AND SiglasProducto = 'CNC'"
        SQL = SQL & ")"
        SQL = SQL & " AND COM.idEstado = 0"
        SQL = SQL & " AND COM.idCompe = CAP.idCompe"
        SQL = SQL & " AND COM.idDeporte IN (10, 11, 111, 211)"
        ' Each event is tied to its calendar row by idCompe and idCal, and takes its TV, live and
        ' stadium values from that row.
        SQL = SQL & " AND CAP.idCompe = CAL.idCompe"
        SQL = SQL & " AND CAP.idCal = CAL.idCal"
        SQL = SQL & " AND CAL.idEstadio = EST.idEstadio"
        SQL = SQL & " AND PAI.Pais = EST.Pais"
        SQL = SQL & " AND CON.idTipo = 4 "
        SQL = SQL & " AND CON.idConcepto = COM.idDeporte"
        SQL = SQL & " ORDER BY FechaUtc"

        Try
            dt = New DataTable
            Try
                MiOdbcAGE = New OdbcDataAdapter(SQL, odbcMysql)
                MiOdbcAGE.SelectCommand.Parameters.AddWithValue("@FechaDesde", FechaDesde)
                MiOdbcAGE.SelectCommand.Parameters.AddWithValue("@FechaHasta", FechaHasta)
                MiOdbcAGE.Fill(dt)
                MiOdbcAGE.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString())
                ' A fill failure here exits before the Elvitra section runs, but the match rows
                ' already added stay in the agenda.
                Exit Sub
            End Try
            MiOdbcAGE = Nothing

            For j = 0 To dt.Rows.Count - 1
                Dim nuevo As DataRow
                nuevo = dtAgenda.NewRow
                InicializarRow(nuevo)

                ' Example: idCompe 42 and idPrueba 7 give "P000420000007".
                nuevo("idAgenda") = "P" & String.Format("{0:00000}", dt.Rows(j)("idcompe")) & String.Format("{0:0000000}", dt.Rows(j)("idPrueba"))
                nuevo("idTipoEvento") = "3"    ' partido
                nuevo("idDeporte") = dt.Rows(j)("idDeporte")
                nuevo("nbDeporte") = GetAliasDeporte(dt.Rows(j)("idDeporte"))
                nuevo("idCompe") = dt.Rows(j)("idCompe")
                nuevo("idCompeUnico") = dt.Rows(j)("idCompeUnico")
                ' Individual events have no teams, Elvitra ids, phase or group, so these fields get
                ' fixed zero or empty values.
                nuevo("idCompeElvitra") = 0
                nuevo("nbCompe") = GetAliasCompeticion(dt.Rows(j)("idCompeUnico"))
                ' The event name comes from GetAliasPrueba, which receives the sport, the unique
                ' event id and the raw event name.
                nuevo("nbEvento") = GetAliasPrueba(dt.Rows(j)("idDeporte"), dt.Rows(j)("idPruebaUnico"), dt.Rows(j)("nbPrueba"))
                nuevo("idCal") = dt.Rows(j)("idCal")
                nuevo("idCalElvitra") = 0
                nuevo("idLoc") = 0
                nuevo("nbEquipoLoc") = ""
                nuevo("abrEquipoLoc") = ""
                nuevo("idVis") = 0
                nuevo("nbEquipoVis") = ""
                nuevo("abrEquipoVis") = ""
                nuevo("Jornada") = Trim(dt.Rows(j)("Jornada"))
                nuevo("CodFase") = 0
                nuevo("nbFase") = ""
                nuevo("Grupo") = ""
                nuevo("idEstado") = Trim(dt.Rows(j)("idEstado"))   ' Estado 0 = Oficial,  1 = Provisional
                nuevo("Fecha") = Mid(Trim(dt.Rows(j)("Fecha")), 1, 4) & "-" &
                    Mid(Trim(dt.Rows(j)("Fecha")), 5, 2) & "-" &
                    Mid(Trim(dt.Rows(j)("Fecha")), 7, 2)
                If Trim(dt.Rows(j)("Hora")) <> "" Then
                    nuevo("Hora") = Mid(Trim(dt.Rows(j)("Hora")), 1, 2) & ":" & Mid(Trim(dt.Rows(j)("Hora")), 3, 2)
                Else
                    nuevo("Hora") = Trim(dt.Rows(j)("Hora"))
                End If
                nuevo("FechaUtc") = Trim(dt.Rows(j)("FechaUTC"))
                nuevo("idEstadio") = Trim(dt.Rows(j)("idEstadio"))
                ' A zero stadium id blanks only the stadium name. Unlike matches, city, country
                ' and coordinates are still copied below.
                If dt.Rows(j)("idEstadio") = 0 Then
                    nuevo("idEstadio") = 0
                    nuevo("nbEstadio") = ""
                Else
                    nuevo("idEstadio") = Trim(dt.Rows(j)("idEstadio"))
                    nuevo("nbEstadio") = Trim(dt.Rows(j)("nbEstadio"))
                End If
                If Len(Trim(dt.Rows(j)("idTemporada"))) = 9 Then
                    diaStr = Mid(Trim(dt.Rows(j)("idTemporada")), 5, 4)
                    If diaStr = Trim(dt.Rows(j)("Temporada")) Then
                        nuevo("nbTemporada") = Trim(dt.Rows(j)("Temporada"))
                    Else
                        nuevo("nbTemporada") = Trim(dt.Rows(j)("Temporada")) & "/" & diaStr
                    End If
                Else
                    nuevo("nbTemporada") = Trim(dt.Rows(j)("Temporada"))
                End If
                nuevo("Temporada") = Trim(dt.Rows(j)("Temporada"))
                nuevo("Ciudad") = Trim(dt.Rows(j)("Localidad"))
                nuevo("PaisIso") = Trim(dt.Rows(j)("AlfaIso3"))
                nuevo("idPaisIso") = Trim(dt.Rows(j)("idPaisIso"))
                nuevo("Coordenadas") = Trim(dt.Rows(j)("Coordenadas"))

                nuevo("idDirecto") = Trim(dt.Rows(j)("GsDirecto"))
                Dim strTv As String = ""
                nuevo("idsTelevisiones") = GetidsTelevisiones(dt.Rows(j)("idTv"), strTv)
                nuevo("nbTelevisiones") = strTv
                ' -1 and 0 stand in for the team, Elvitra and phase arguments that only matches
                ' carry.
                nuevo("CodigosDirecto") = GetCodigosDirecto(dt.Rows(j)("idDeporte"), dt.Rows(j)("idCompe"), -1, -1, -1, -1, -1, -1, dt.Rows(j)("idCal"), -1, 0, dt.Rows(j)("Jornada"), dt.Rows(j)("GsDirecto"))
                dtAgenda.Rows.Add(nuevo)
            Next
            dt = Nothing
        Catch ex As Exception
            WriteLog(ex.ToString())

        End Try
   

        ' monto el select
        SQL = "Fecha >= '" & If(fechaIni = "", Mid(FechaDesde, 1, 10), fechaIni) & "' AND Fecha <= '" & If(fechaFin = "", Mid(FechaHasta, 1, 10), fechaFin) & "'"
        ' Montamos la coleccion resultados
        Dim dtPartidosElvitra As DataTable = dsBaseAgenda.Tables("PartidosElvitra")
        ' This filter uses fechaIni and fechaFin as the caller passed them, or the date part of the
        ' FechaDesde and FechaHasta defaults worked out above when they are empty.
        Resultados = dtPartidosElvitra.Select(SQL)
        ' With no results, Count - 1 is -1 and the loop is skipped. i is a Short, so CShort throws
        ' for more than 32767 rows. This section has no Try, so any exception here reaches the
        ' caller.
        For i = 0 To CShort(Resultados.Count - 1)
            w = Resultados.Count
            Dim nuevo As DataRow
            Dim strS As String
            nuevo = dtAgenda.NewRow
            InicializarRow(nuevo)
            ' Columns are copied by position for every column of the agenda table, so PartidosElvitra
            ' must have at least as many columns, in the same order.
            For k = 0 To CShort(nuevo.Table.Columns.Count - 1)
                w = nuevo.Table.Columns.Count
                strS = Resultados(i)(k)
                ' Each value is copied unchanged by position, so column types must be compatible
                ' between the two tables or the assignment fails.
                nuevo(k) = Resultados(i)(k)
            Next
            dtAgenda.Rows.Add(nuevo)
        Next
    End Sub

#End Region


End Module
