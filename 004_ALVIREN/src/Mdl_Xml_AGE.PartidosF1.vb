' Reads a soccer fixtures XML feed and turns it into in-memory rows of the dsBaseAgenda dataset.
' ImportarPartidosCalendarioFutbol loads the feed into the shared XmlFileEv and reads competition
' and season data once from the first SoccerDocument. For each MatchData it calls
' ResetDatosPartido, fills the shared strF1 structure, and builds a UTC kickoff string to filter
' against FechaIni. Matches that pass go to ActualizarDatosPartidoElvitraEnAgenda, which reads
' strF1 to build one PartidosElvitra row, so strF1 must be fully filled before that call.
' GetEquiposFromF1 reads the same kind of feed separately and adds unknown teams to
' EquiposElvitra.
Imports System.Xml
Partial Module Mdl_Xml_AGE


    ''' <summary>
    ''' Adds a PartidosElvitra row for each match whose UTC kickoff is at or after FechaIni. The result
    ''' is "" on every path, including when the file cannot be loaded.
    ''' </summary>
    Function ImportarPartidosCalendarioFutbol(ByVal szElvitraF1 As String, ByVal FechaIni As String, ByVal fechaFin As String, ByVal idDeporte As Integer, _
                                            ByVal idCompe As Integer, ByVal idCompeUnico As Integer, ByVal Temporada As Integer, _
                                            ByVal idCompeElvitra As Integer, ByVal idSeasonElvitra As Integer, nbCompe As String) As String

        ' Set for each match by comparing its UTC kickoff with FechaIni; only when True are teams
        ' and venue read and a row added.
        Dim bFechaValida As Boolean
        Dim szFeca1, szfeca2 As String
        Dim xi As Int16
        Dim nI_Local As Int16
        Dim nI_Conj As Int16
        Dim szGameId As String
        ' Nothing in this function assigns another result, so callers always get "".
        ImportarPartidosCalendarioFutbol = ""

        Try
            XmlFileEv = New XmlDocument()
            ' Any load or parse failure leaves through the catch below before strF1 is touched, so
            ' no rows are added.
            XmlFileEv.Load(RutaLocal(szElvitraF1))

        Catch ex As Exception
            Exit Function
        End Try
        ' ResetDatosPartido does not clear idDeporte or the competition fields set below, so these
        ' values set once per file carry into every match row.
        strF1.idDeporte = idDeporte
        Try

            XmlEvents = XmlFileEv.SelectNodes("SoccerFeed/SoccerDocument")
            nI_Conj = CInt(XmlEvents.Count)
            ' Item(0) is Nothing when the feed has no SoccerDocument. The resulting exception is
            ' caught by the outermost Catch, so the whole file is skipped silently. Every match
            ' takes its competition and season ids from this first document.
            strF1.idCompeElvitra = CInt(Trim(XmlEvents.Item(0).SelectSingleNode("@competition_id").Value))
            strF1.idSeasonElvitra = CInt(Trim(XmlEvents.Item(0).SelectSingleNode("@season_id").Value))

            strF1.season_name = Trim(XmlEvents.Item(0).SelectSingleNode("@season_name").Value)

            ' Removes the word "Season" and trims, so a name like "Season X" is stored as "X".
            strF1.season_name = Trim(Replace(strF1.season_name, "Season", ""))

            strF1.Competition = Trim(XmlEvents.Item(0).SelectSingleNode("@competition_name").Value)
            Try
                ' A missing attribute makes SelectSingleNode return Nothing, and reading .Value
                ' throws. That is how each optional attribute in this method falls back to its
                ' default, here 4.
                strF1.TipoFixture = CInt(Trim(XmlEvents.Item(0).SelectSingleNode("@game_system_id ").Value))
            Catch ex As Exception
                strF1.TipoFixture = 4
            End Try
            XmlEvents = Nothing

            Try
                'Aqui se coge la id del partido.
                XmlEvents = XmlFileEv.SelectNodes("SoccerFeed/SoccerDocument/MatchData")

                ' An exception while reading one match skips only that match; the loop continues
                ' with the rest of the feed.
                For nI_Local = 0 To XmlEvents.Count - 1
                  Try
                    'se limpia la estructura donde se van metiendo los datos.
                    ResetDatosPartido()

                    ' These caller values are copied into strF1 on every match because
                    ' ActualizarDatosPartidoElvitraEnAgenda reads idCompe from the structure.
                    strF1.idCompe = idCompe
                    strF1.idCompeUnico = idCompeUnico
                    strF1.idTemporada = Temporada
                    strF1.nbCompe = nbCompe
                    szGameId = Trim(XmlEvents.Item(nI_Local).SelectSingleNode("@uID").Value)
                    ' Strips every "g" from the id, so "g12345" becomes "12345". A value that is
                    ' still not numeric makes CInt throw, and the match is logged and skipped.
                    szGameId = Replace(szGameId, "g", "")

                    strF1.game_id = CInt(szGameId)
                    Try
                        strF1.detail_id = CInt(Trim(XmlEvents.Item(nI_Local).SelectSingleNode("@detail_id").Value))
                    Catch ex As Exception
                        strF1.detail_id = 1
                    End Try


                    ' Only the first MatchInfo element of the match is read below.
                    XmlPar = XmlEvents(nI_Local).SelectNodes("MatchInfo")

                    Try
                        strF1.matchday = CShort(Trim(XmlPar.Item(0).SelectSingleNode("@MatchDay").Value))

                    Catch ex As Exception
                        strF1.matchday = 0
                    End Try

                    Try
                        strF1.Venue_id = CInt(Trim(XmlPar.Item(0).SelectSingleNode("@Venue_id").Value))

                    Catch ex As Exception
                        strF1.Venue_id = 0
                    End Try

                    Try
                        strF1.Grupo = Trim(XmlPar.Item(0).SelectSingleNode("@GroupName").Value)
                    Catch ex As Exception
                        strF1.Grupo = ""
                    End Try
                    strF1.round_number = 0
                    strF1.round_type = ""

                    Try
                        strF1.round_type = Trim(XmlPar.Item(0).SelectSingleNode("@RoundType").Value)
                    Catch ex As Exception
                        strF1.round_type = ""
                    End Try
                    Try
                        ' The attribute text is converted implicitly. Non-numeric text throws and
                        ' falls back to 0.
                        strF1.round_number = Trim(XmlPar.Item(0).SelectSingleNode("@RoundNumber").Value)
                    Catch ex As Exception
                        strF1.round_number = 0
                    End Try

                    ' szGameId is reused here to hold the Period text and no longer holds the game
                    ' id.
                    szGameId = Trim(XmlPar.Item(0).SelectSingleNode("@Period").Value)


                    ' Matching is case-insensitive. Any period not listed, including live ones,
                    ' gets estado 0, the same as prematch.
                    Select Case LCase(szGameId)
                        Case "prematch" : strF1.estado = 0
                        Case "fulltime" : strF1.estado = 7
                        Case "postponed" : strF1.estado = 9
                        Case "abandoned" : strF1.estado = 8
                        Case "cancelled" : strF1.estado = 100
                        Case Else : strF1.estado = 0
                    End Select

                    xmlItem = XmlPar(0).SelectNodes("Date")
                    ' Date is required: without it xmlItem(0) is Nothing, and the match is logged
                    ' and skipped.
                    strF1.sdate = Trim(xmlItem(0).InnerText)

                    Try
                        ' The attribute value is read only to force an exception when it is
                        ' absent. Any TBC attribute, whatever its value, sets TBC to "1".
                        strF1.TBC = Trim(xmlItem(0).SelectSingleNode("@TBC").Value)
                        strF1.TBC = "1"
                    Catch ex As Exception
                        strF1.TBC = "0"
                    End Try
                    xmlItem = Nothing


                    xmlItem = XmlPar(0).SelectNodes("TZ")
                    ' TZ is required in the same way as Date.
                    strF1.tz = Trim(xmlItem(0).InnerText)
                    xmlItem = Nothing
                    XmlPar = Nothing
                    ActualizarFechaIniFin(strF1.sdate)
                    szFeca1 = Replace(fechaFin, "T", " ")
                    ' Turns FechaIni from "yyyy-MM-ddTHH:mm:ss" into "yyyy-MM-dd HH:mm:ss" so it
                    ' can be compared as text with szFechaHoraComprueba below.
                    szfeca2 = Replace(FechaIni, "T", " ")


                    Dim fechaHoraComprueba As DateTime
                    Dim szFechaHoraComprueba As String

                    ' TBC is a string compared with 0 by implicit conversion: "0" takes the first
                    ' branch and "1" takes Case Else.
                    Select Case strF1.TBC
                        Case 0
                            ' Reads fixed positions of sdate: characters 1-4 year, 6-7 month, 9-10
                            ' day, 12-13 hour, 15-16 minute. sdate must therefore have separators
                            ' at positions 5, 8, 11 and 14, or the match fails and is skipped.
                            fechaHoraComprueba = New DateTime(Trim(Mid(strF1.sdate, 1, 4)), Trim(Mid(strF1.sdate, 6, 2)), Trim(Mid(strF1.sdate, 9, 2)), Trim(Mid(strF1.sdate, 12, 2)), Trim(Mid(strF1.sdate, 15, 2)), 0)
                            Select Case strF1.tz
                                Case "BST"
                                    ' BST is one hour ahead of UTC, so a BST 18:30 becomes 17:30
                                    ' UTC. Every other zone is taken as already UTC.
                                    fechaHoraComprueba = DateAdd(DateInterval.Hour, -1, fechaHoraComprueba)
                                Case Else

                            End Select

                        Case Else
                            ' A TBC date longer than 15 characters still carries a time and is
                            ' parsed like a confirmed one.
                            If Len(strF1.sdate) > 15 Then
                                fechaHoraComprueba = New DateTime(Trim(Mid(strF1.sdate, 1, 4)), Trim(Mid(strF1.sdate, 6, 2)), Trim(Mid(strF1.sdate, 9, 2)), Trim(Mid(strF1.sdate, 12, 2)), Trim(Mid(strF1.sdate, 15, 2)), 0)
                                Select Case strF1.tz
                                    Case "BST"
                                        fechaHoraComprueba = DateAdd(DateInterval.Hour, -1, fechaHoraComprueba)
                                    Case Else

                                End Select

                            Else
                                If Len(strF1.sdate) > 10 Then
                                    ' A date-only value gets 00:00, which the display step below
                                    ' treats as "time unknown".
                                    fechaHoraComprueba = New DateTime(Trim(Mid(strF1.sdate, 1, 4)), Trim(Mid(strF1.sdate, 6, 2)), Trim(Mid(strF1.sdate, 9, 2)), 0, 0, 0)
                                Else
                                    ' With no usable date, the match is placed 365 days after the
                                    ' current GMT time, so it passes the FechaIni filter unless
                                    ' FechaIni is further ahead.
                                    fechaHoraComprueba = DateAdd(DateInterval.Day, 365, My.Computer.Clock.GmtTime)
                                End If
                            End If
                    End Select

                    ' Zero-padding every part to "yyyy-MM-dd HH:mm:00" makes text order match time
                    ' order, which the comparison below depends on.
                    szFechaHoraComprueba = String.Format("{0:0000}", fechaHoraComprueba.Year) & "-" & String.Format("{0:00}", fechaHoraComprueba.Month) & "-" & String.Format("{0:00}", fechaHoraComprueba.Day) & _
                                 " " & String.Format("{0:00}", fechaHoraComprueba.Hour) & ":" & String.Format("{0:00}", fechaHoraComprueba.Minute) & ":00"

                    ' An equal time counts as valid: kickoff "… 18:00:00" against FechaIni "…
                    ' 18:00:00" passes.
                    If szFechaHoraComprueba >= szfeca2 Then
                        bFechaValida = True
                    Else
                        bFechaValida = False
                    End If
                    ' Setting this non-empty is what lets ActualizarDatosPartidoElvitraEnAgenda
                    ' add the row.
                    strF1.szFecaUtc = szFechaHoraComprueba

                    Select Case CDbl(strF1.TBC)

                        Case 0 ' la hora del feed es GMT: se suma 2 con BST y 1 en otro caso.

                            Select Case strF1.tz

                                Case "BST"
                                    ' The value here is already UTC, so BST 18:30 gives 17:30 UTC
                                    ' and then Hora 19:30. A non-BST 18:30 also gives 19:30.
                                    fechaHoraComprueba = DateAdd(DateInterval.Hour, 2, fechaHoraComprueba)
                                Case Else
                                    fechaHoraComprueba = DateAdd(DateInterval.Hour, 1, fechaHoraComprueba)

                            End Select

                            strF1.szFecha = String.Format("{0:0000}", fechaHoraComprueba.Year) & "-" & String.Format("{0:00}", fechaHoraComprueba.Month) & "-" & String.Format("{0:00}", fechaHoraComprueba.Day)
                            strF1.szHora = String.Format("{0:00}", fechaHoraComprueba.Hour) & ":" & String.Format("{0:00}", fechaHoraComprueba.Minute)

                        Case Else
                            ' A TBC match at midnight keeps its date unshifted and gets an empty
                            ' Hora. A real 00:00 kickoff marked TBC is shown the same way.
                            If fechaHoraComprueba.Hour = 0 And fechaHoraComprueba.Minute = 0 Then
                                strF1.szFecha = String.Format("{0:0000}", fechaHoraComprueba.Year) & "-" & String.Format("{0:00}", fechaHoraComprueba.Month) & "-" & String.Format("{0:00}", fechaHoraComprueba.Day)
                                strF1.szHora = ""
                            Else

                                Select Case strF1.tz

                                    Case "BST"
                                        fechaHoraComprueba = DateAdd(DateInterval.Hour, 2, fechaHoraComprueba)
                                    Case Else
                                        fechaHoraComprueba = DateAdd(DateInterval.Hour, 1, fechaHoraComprueba)
                                End Select

                                strF1.szFecha = String.Format("{0:0000}", fechaHoraComprueba.Year) & "-" & String.Format("{0:00}", fechaHoraComprueba.Month) & "-" & String.Format("{0:00}", fechaHoraComprueba.Day)
                                strF1.szHora = String.Format("{0:00}", fechaHoraComprueba.Hour) & ":" & String.Format("{0:00}", fechaHoraComprueba.Minute)
                            End If
                    End Select
                    If bFechaValida = True Then

                        XmlPar = XmlEvents(nI_Local).SelectNodes("TeamData")
                        For xi = 0 To XmlPar.Count - 1
                            ' TeamRef drops its first character, so "t45" becomes "45". A side
                            ' that is absent leaves its id at the -1 set by ResetDatosPartido.
                            Select Case Trim(XmlPar(xi).SelectSingleNode("@Side").Value)
                                Case "Home"
                                    strF1.home_team_id = Mid(Trim(XmlPar(xi).SelectSingleNode("@TeamRef").Value), 2)
                                Case "Away"
                                    strF1.away_team_id = Mid(Trim(XmlPar(xi).SelectSingleNode("@TeamRef").Value), 2)
                            End Select
                        Next
                        XmlPar = Nothing
                        XmlPar = XmlEvents(nI_Local).SelectNodes("Stat")
                        For xi = 0 To XmlPar.Count - 1
                            ' The Type match is case-insensitive. When several Stat elements are
                            ' of type VENUE, the last one wins.
                            If UCase(Trim(XmlPar(xi).SelectSingleNode("@Type").Value)) = "VENUE" Then
                                strF1.Venue = Trim(XmlPar(xi).InnerText)
                            End If

                        Next
                        XmlPar = Nothing

                        ActualizarDatosPartidoElvitraEnAgenda(strF1.idDeporte, strF1.idCompe, strF1.idCompeUnico, strF1.idTemporada)

                    End If
                  Catch ex As Exception
                    ' Logging here keeps one bad match from stopping the feed. Exceptions outside
                    ' the per-match block are swallowed without a log.
                    WriteLog(ex.ToString)
                  End Try
                Next
            Catch ex As Exception

            End Try

        Catch ex As Exception

        End Try
        ' Releases the shared document, but only on paths that got past the load; an early Exit
        ' Function skips this line.
        XmlFileEv = Nothing

    End Function
    ''' <summary>
    ''' Clears per-match fields to -1, 0 or "" before each match is read, so nothing from the
    ''' previous match leaks into them. Competition-level fields and Venue_id are not touched here;
    ''' the import sets Venue_id on every match.
    ''' </summary>
    Sub ResetDatosPartido()
        strF1.detail_id = -1
        strF1.estado = -1
        strF1.away_team_id = -1
        strF1.home_team_id = -1
        strF1.CodFase = 0
        strF1.game_id = 0
        strF1.Jornada = 0
        strF1.matchday = 0
        strF1.round_number = 0
        strF1.round_type = ""
        strF1.sdate = ""
        strF1.TBC = ""
        strF1.szFecaUtc = ""
        strF1.szFecha = ""
        strF1.szHora = ""
        strF1.tz = ""

        strF1.idLoc = -1
        strF1.idVis = -1
        strF1.Loc = ""
        strF1.Vis = ""
        strF1.Grupo = ""


    End Sub
    ''' <summary>
    ''' Builds one PartidosElvitra row entirely from the current strF1 plus lookups of teams,
    ''' competition, phase and venue. It adds nothing when szFecaUtc is empty, and it does not check
    ''' for an existing row, so importing the same feed twice adds each match twice.
    ''' </summary>
    Sub ActualizarDatosPartidoElvitraEnAgenda(ByVal idDeporte As Integer, ByVal idCompe As Integer, ByVal idCompeUnico As Integer, Temporada As Integer)
        Dim dr As DataRow
        Dim dt As DataTable
        Dim lBuscar, lResult As String
        If strF1.szFecaUtc <> "" Then
            dt = dsBaseAgenda.Tables("PartidosElvitra")
            dr = dt.NewRow
            InicializarRow(dr)
            ' The competition id is padded to four digits, but the game id is passed as a string,
            ' so its numeric format has no effect. idCompeElvitra 8 with game_id 12345 gives
            ' "O000812345".
            dr.Item("idAgenda") = "O" & String.Format("{0:0000}", strF1.idCompeElvitra) & String.Format("{0:00000000}", CStr(Trim(strF1.game_id)))
            dr.Item("idTipoEvento") = "3"
            dr.Item("idDeporte") = idDeporte
            dr.Item("nbDeporte") = GetAliasDeporte(idDeporte)
            dr.Item("idCompe") = idCompe
            dr.Item("idCompeUnico") = idCompeUnico

            dr.Item("idCompeElvitra") = strF1.idCompeElvitra
            dr.Item("nbCompe") = GetAliasCompeticion(idCompeUnico)

            ' The event name is "home alias - away alias", looked up with the feed team ids.
            dr.Item("nbEvento") = GetAliasEquipo(strF1.home_team_id) & " - " & GetAliasEquipo(strF1.away_team_id)

            dr.Item("idCal") = 0

            dr.Item("idCalElvitra") = CStr(Trim(strF1.game_id))
            dr.Item("idLoc") = GetIdEquipo(strF1.home_team_id)
            dr.Item("nbEquipoLoc") = GetAliasEquipo(strF1.home_team_id)
            dr.Item("abrEquipoLoc") = GetAbrEquipo(strF1.home_team_id)


            dr.Item("idVis") = GetIdEquipo(strF1.away_team_id)
            dr.Item("nbEquipoVis") = GetAliasEquipo(strF1.away_team_id)
            dr.Item("abrEquipoVis") = GetAbrEquipo(strF1.away_team_id)

            dr.Item("Jornada") = CStr(Trim(strF1.matchday))
            ' nbFase is read from this column on the next line, so CodFase must be assigned first.
            dr.Item("CodFase") = GetidFaseElvitra(strF1.round_number, strF1.round_type)

            dr.Item("nbFase") = GetAliasFase(dr.Item("CodFase"))
            dr.Item("Grupo") = Trim(strF1.Grupo)

            dr.Item("idEstado") = Trim(strF1.estado)

            dr.Item("Fecha") = strF1.szFecha
            dr.Item("Hora") = strF1.szHora


            dr.Item("Temporada") = CStr(Trim(Temporada))
            dr.Item("nbTemporada") = Trim(strF1.season_name)
            ' Turns the space back into "T", so the stored UTC value reads "yyyy-MM-ddTHH:mm:00".
            dr.Item("FechaUtc") = Replace(Trim(strF1.szFecaUtc), " ", "T")

            ' lBuscar holds one venue lookup result, and GetCampoResultado extracts each field
            ' from it by name. Non-numeric ids for venue and country fall back to 0.
            lBuscar = GetDatosEstadioElvitra(strF1.Venue_id)
            lResult = Mdl_Generales.GetCampoResultado(lBuscar, "idEstadio")
            If IsNumeric(lResult) Then
                dr.Item("idEstadio") = CStr(Trim(lResult))
            Else
                dr.Item("idEstadio") = 0
            End If
            dr.Item("nbEstadio") = Mdl_Generales.GetCampoResultado(lBuscar, "nbEstadio")
            dr.Item("Ciudad") = Mdl_Generales.GetCampoResultado(lBuscar, "Localidad")
            dr.Item("PaisIso") = Mdl_Generales.GetCampoResultado(lBuscar, "nbPaisIso")
            lResult = Mdl_Generales.GetCampoResultado(lBuscar, "idPaisIso")

            If IsNumeric(lResult) Then
                dr.Item("idPaisIso") = CStr(Trim(lResult))
            Else
                dr.Item("idPaisIso") = 0
            End If

            dr.Item("Coordenadas") = Mdl_Generales.GetCampoResultado(lBuscar, "Coordenadas")

            dr.Item("idDirecto") = "1"
            dr.Item("idsTelevisiones") = ""
            dr.Item("nbTelevisiones") = ""

            ' strF1.idLoc and idVis reach here as the -1 set by ResetDatosPartido, because the
            ' import fills only home_team_id and away_team_id.
            dr.Item("CodigosDirecto") = GetCodigosDirecto(idDeporte, strF1.idCompe, strF1.idCompeElvitra, strF1.idSeasonElvitra, strF1.idLoc, strF1.idVis, strF1.home_team_id, strF1.away_team_id, 0, strF1.game_id, strF1.CodFase, strF1.matchday, 1)


            ' The row goes only into the in-memory dataset table.
            dt.Rows.Add(dr)

        End If

    End Sub
    ''' <summary>
    ''' Records every team in the feed that is missing from the EquiposElvitra lookup table. A file
    ''' that cannot be loaded adds nothing.
    ''' </summary>
    Function GetEquiposFromF1(ByVal szElvitraF1 As String)

        Dim nI_Local As Short
        Dim idEquiElvitra As String
        Dim fila As DataRow()
        Dim szEquipo As String
        Dim szFindiccionario As String
        Dim szRes As String = ""
        Dim dR As DataRow
        Dim dtElvitra As DataTable
        ' This is the only result assigned, so callers get "" whether teams were added or not.
        GetEquiposFromF1 = ""
        Try
            XmlFileEv = New XmlDocument()
            XmlFileEv.Load(RutaLocal(szElvitraF1))


        Catch ex As Exception
            Exit Function
        End Try
        Try
            ' Collects Team elements from every SoccerDocument in the feed, not just the first.
            XmlEvents = XmlFileEv.SelectNodes("SoccerFeed/SoccerDocument/Team")
            For nI_Local = 0 To XmlEvents.Count - 1
                idEquiElvitra = Trim(XmlEvents.Item(nI_Local).SelectSingleNode("@uID").Value)
                ' Removes every "t", so "t45" becomes "45".
                idEquiElvitra = Replace(idEquiElvitra, "t", "")
                ' A missing uID or Name throws outside the inner Try. The outer Catch then ends
                ' the loop, and the remaining teams are skipped.
                szEquipo = Trim(XmlEvents.Item(nI_Local).SelectSingleNode("Name").InnerText)
                Try
                    dtElvitra = dsBaseAgenda.Tables("EquiposElvitra")
                    ' The id goes into the filter unquoted, as in "idEquipoElvitra = 45". A
                    ' non-numeric id makes Select fail, and the inner Catch skips only that team.
                    szFindiccionario = "idEquipoElvitra = " & Trim(idEquiElvitra)
                    fila = dtElvitra.Select(szFindiccionario)
                    ' Only feed teams not yet in EquiposElvitra are added. An idEquipo of 0 marks
                    ' them as not yet linked to a local team.
                    If fila.Count = 0 Then
                        dR = dtElvitra.NewRow
                        InicializarRow(dR)
                        dR.Item("idEquipoElvitra") = Trim(idEquiElvitra)
                        dR.Item("idEquipo") = 0
                        dR.Item("aliEquipo") = szEquipo
                        dR.Item("abrEquipo") = ""
                        dtElvitra.Rows.Add(dR)


                    End If
                Catch ex As Exception

                End Try
            Next
            XmlEvents = Nothing

        Catch ex As Exception

        End Try


    End Function


End Module
