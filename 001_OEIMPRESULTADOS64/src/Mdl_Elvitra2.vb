''' <summary>
''' Imports football fixtures and results from an XML feed file into a MySQL calendar, one match at
''' a time, through the shared strF1 record. ImportarResultadosCalendarioFutbol loads the file and
''' reads competition attributes from the first SoccerDocument. It then has
''' CheckIFCompeticionActualizable resolve the local competition, which fills idCompe, idDeporte and
''' Temporada in strF1. For each MatchData node it calls ResetDatosPartido, copies the match fields
''' into strF1 and hands over to ActualizarDatosPartidoEnCalendario. The remaining routines read and
''' write the same strF1 fields: they resolve teams, phase and round, dates and calendar rows,
''' decide knockout ties and move processed files. Because of this, strF1 must already hold the
''' competition fields, and the match fields each routine reads, before that routine is called.
''' </summary>
Module Mdl_Elvitra2
    ''' <summary>
    ''' Keeps the loaded feed document for the whole import. It is released at the end of
    ''' ImportarResultadosCalendarioFutbol, so other routines cannot rely on it afterwards.
    ''' </summary>
    Dim XmlFileEv As Xml.XmlDocument
    ''' <summary>
    ''' Reused for two different node lists in turn: first the SoccerDocument nodes, then the
    ''' MatchData nodes.
    ''' </summary>
    Dim XmlEvents As Xml.XmlNodeList
    ''' <summary>
    ''' Scratch node lists for the current match's child elements. They are set to Nothing after
    ''' each use so a stale list is never read for the next element.
    ''' </summary>
    Dim xmlPar As Xml.XmlNodeList, xmlItem As Xml.XmlNodeList
    ''' <summary>
    ''' Collects text about matches that could not be updated. It is cleared before the match loop,
    ''' and whatever it holds at the end of the loop is mailed once.
    ''' </summary>
    Dim TextoCorreo As String

    ''' <summary>
    ''' Returns 0 when the match loop finishes, 100 when the competition is not set up for this kind
    ''' of import, and 1000 when the file cannot be loaded or an element it requires is missing.
    ''' TipoAct 10 turns on a date filter that uses DiasAntes; any other value imports every match
    ''' in the file.
    ''' </summary>
    Public Function ImportarResultadosCalendarioFutbol(ByVal TipoAct As Integer, ByVal szElvitraF1 As String, ByVal DiasAntes As Short) As Object
        Dim i As Short, X As Short, z As Short
        Dim cForDateTime As Date
        Dim szFechaFiltrar As String
        Dim bImportar As Boolean
        Dim stl1 As String
        Dim ELVITRAGameId As String

        '--------------------------------------------------------------------------+
        ' Abrimos el archivo xml                                                   |
        '--------------------------------------------------------------------------+
        Try
            ' On a load failure the error is logged and mailed, and 1000 is returned at once;
            ' nothing after this point runs.
            XmlFileEv = New Xml.XmlDocument
            XmlFileEv.Load(RutaLocal(szElvitraF1))
        Catch ex As Exception
            WriteLog("Error, ImportarResultadosCalendarioFutbol, Err: " & ex.ToString)
            Call Enviarcorreo(odbcMySQL, szElvitraF1, "Importador de Resultados , Error importando calendario", "Error importando el archivo: " & szElvitraF1 & ". ERR: " & ex.ToString, 50002)
            Return 1000
        End Try

        '--------------------------------------------------------------------------+
        ' Obtenemos las competiciones a actualizar. el código                      |
        '--------------------------------------------------------------------------+
        Try
            ' Only the first SoccerDocument's attributes are used. If the list is empty, Item(0)
            ' is Nothing and the outer Catch returns 1000.
            XmlEvents = XmlFileEv.SelectNodes("SoccerFeed/SoccerDocument")
            Dim TNumPartidos As Short = XmlEvents.Count
            'Recuperamos los Ids de competicion en las variables globales
            strF1.idCompeElvitra = Trim(XmlEvents.Item(0).SelectSingleNode("@competition_id").Value)
            ' This season id is later overwritten with the value stored in Competiciones when the
            ' competition is accepted.
            strF1.idSeasonElvitra = Trim(XmlEvents.Item(0).SelectSingleNode("@season_id").Value)
            strF1.Competition = Trim(XmlEvents.Item(0).SelectSingleNode("@competition_name").Value)

            ' CALENDARIOS DE ELVITRA: leemos el tipo de sistema de Fase/jornada del caléndario de Elvitra
            ' ------------------------------------------------------------------------------------
            Try
                ' When the attribute is absent, SelectSingleNode returns Nothing and reading
                ' .Value throws, so the system type falls back to 4.
                strF1.TipoFixture = Trim(XmlEvents.Item(0).SelectSingleNode("@game_system_id ").Value)
            Catch ex As Exception
                strF1.TipoFixture = 4 ' GS_JORNADA
            End Try
            ' Cleared because the same variable is reused for the MatchData list below.
            XmlEvents = Nothing

            ' Vamos a comprobar si la competición a actualizar tiene Tipo de actualizacion de Resultados adecuada
            '----------------------------------------------------------------------------------------------------
            bImportar = CheckIFCompeticionActualizable(odbcMySQL, bConexionMySql)
            ' Only competitions accepted by CheckIFCompeticionActualizable are processed. That
            ' call also fills the idCompe, idDeporte, Temporada and Competicion fields that later
            ' lookups depend on.
            If bImportar = True Then

                ' Recorremos todos los campeonatos.
                '----------------------------------
                Try
                    ' Each MatchData node is one match; everything it needs is read from its
                    ' attributes and child elements.
                    XmlEvents = XmlFileEv.SelectNodes("SoccerFeed/SoccerDocument/MatchData")
                    TextoCorreo = ""
                    ' Any exception inside this loop that is not caught locally, for example a
                    ' missing Period or Side attribute, ends the loop for every remaining match
                    ' and makes the function return 1000.
                    For i = 0 To XmlEvents.Count - 1
                        ' Clears the previous match's values first. Fields that are not read
                        ' below, such as team ids when there is no TeamData, are then left at
                        ' their sentinels rather than carried over.
                        Call ResetDatosPartido()
                        'obtenermos el idCalElvitra y revisamos que el partido exista en el calendario de manera que pueda 
                        'identificarse si ha variado el estado del partido
                        '---------------------------------------------------------------------------------------------------------------------------------------------------------------------
                        ELVITRAGameId = Trim(XmlEvents.Item(i).SelectSingleNode("@uID").Value)
                        ' Removes every "g" from the uID, so an id written as the letter g
                        ' followed by digits is stored as digits only. game_id is later
                        ' concatenated unquoted into SQL, so the result has to be numeric.
                        ELVITRAGameId = Replace(ELVITRAGameId, "g", "")
                        strF1.game_id = ELVITRAGameId

                        '   <MatchInfo DateType="match" MatchDay="38" Period="FullTime" Blanked="no">
                        '		<Round RoundType="PlayOffQualRounds" RoundNumber="1"/>
                        '	 </MatchInfo>
                        ' Tenemos el elemento detail_id (idDetalle del calendario). Este elemento vale 1 si el partido solo se repite una vez (habitualmente).
                        ' ---------------------------------------------------------------------------------------------------------------------------------------
                        Try
                            ' A missing attribute defaults to 1, meaning the match appears once in
                            ' the calendar.
                            strF1.detail_id = Trim(XmlEvents.Item(i).SelectSingleNode("@detail_id").Value)
                        Catch ex As Exception
                            ' por si el archivo Xml de Elvitra no tiene el atributo 'Período detail_id' y otros por si es una null
                            strF1.detail_id = 1
                        End Try


                        ' Tratamiento de MatchInfo
                        '-------------------------
                        xmlPar = XmlEvents(i).SelectNodes("MatchInfo")
                        ' A missing MatchDay becomes 0. GetDatosFaseJornada later uses matchday as
                        ' the round number when no round type is present.
                        Try
                            strF1.matchday = Trim(xmlPar.Item(0).SelectSingleNode("@MatchDay").Value)
                        Catch ex As Exception
                            strF1.matchday = 0
                        End Try

                        ' Preset so that a match without round attributes is treated as a plain
                        ' matchday game by GetDatosFaseJornada.
                        strF1.round_number = 0
                        strF1.round_type = ""

                        ' Round    Round       element  RoundNumber
                        Try
                            ' The round type is read as an attribute of MatchInfo itself; when it
                            ' is absent the value stays empty.
                            strF1.round_type = Trim(xmlPar.Item(0).SelectSingleNode("@RoundType").Value)
                        Catch ex As Exception
                            strF1.round_type = ""
                        End Try
                        Try
                            ' The attribute string is converted implicitly to a number. An absent
                            ' attribute gives 0, which GetCodigoFaseFromElvitraRoundTypeNumeric
                            ' treats as "no round".
                            strF1.round_number = Trim(xmlPar.Item(0).SelectSingleNode("@RoundNumber").Value)
                        Catch ex As Exception
                            strF1.round_number = 0
                        End Try
                        ' ------------------------------------------------------------


                        stl1 = Trim(xmlPar.Item(0).SelectSingleNode("@Period").Value)
                        ' Maps the period text, compared in lower case, to the local state codes:
                        ' prematch 0, fulltime 7, abandoned 8, postponed 9, cancelled 100. Any
                        ' other period also gives 0, so it is treated like a match that has not
                        ' started.
                        Select Case LCase(stl1)
                            Case "prematch"
                                strF1.estado = 0
                            Case "fulltime"
                                strF1.estado = 7
                            Case "postponed"
                                strF1.estado = 9
                            Case "abandoned"
                                strF1.estado = 8
                            Case "cancelled"
                                strF1.estado = 100
                            Case Else
                                strF1.estado = 0
                        End Select
                        ' La fecha de CET corresponde a la fecha en Inglaterra del partido y siempre es UTC
                        '<Date CET="2006-03-11T18:00:00">2006-03-11</Date>
                        '<Date TBC="yes" Value="false">2006-06-09</Date>
                        xmlItem = xmlPar(0).SelectNodes("Date")
                        ' The date text is taken as it stands. CalcularFechaHora splits it at the
                        ' first space into date and time, and the TipoAct 10 filter compares it as
                        ' a string.
                        strF1.sdate = Trim(xmlItem(0).InnerText)

                        ' Whenever the TBC attribute is present, whatever its value, TBC ends as
                        ' "1". Only an absent attribute gives "0". CalcularFechaHora discards the
                        ' time when TBC is "1".
                        Try
                            strF1.TBC = Trim(xmlItem(0).SelectSingleNode("@TBC").Value)
                            strF1.TBC = "1"
                        Catch ex As Exception
                            strF1.TBC = "0"
                        End Try
                        xmlItem = Nothing

                        ' CalcularFechaHora only recognises the zone names "BST" and "GMT".
                        xmlItem = xmlPar(0).SelectNodes("TZ") ' GMT ó BST (+01:00)
                        strF1.tz = Trim(xmlItem(0).InnerText)
                        xmlItem = Nothing
                        xmlPar = Nothing

                        bImportar = True
                        ' In mode 10 the cutoff is the current GMT time minus DiasAntes days,
                        ' written as "yyyy-MM-dd HH:mm:ss". Both strings are zero-padded and
                        ' year-first, so a plain string comparison orders them by time. A
                        ' date-only sdate equal to the cutoff's date part compares lower than the
                        ' cutoff, because it is a shorter prefix, so that match is skipped.
                        If TipoAct = 10 Then
                            ' Vamos a ver si la fecha es 'cercana' a la actual-cierre 
                            cForDateTime = DateAdd(DateInterval.Day, -(DiasAntes), My.Computer.Clock.GmtTime)
                            ' Each part is padded separately; for example a one-digit month or
                            ' hour gets a leading zero, so every part has a fixed width for the
                            ' string comparison.
                            szFechaFiltrar = String.Format("{0:0000}", cForDateTime.Year) + "-" + String.Format("{0:00}", cForDateTime.Month) + "-" + String.Format("{0:00}", cForDateTime.Day)
                            szFechaFiltrar = szFechaFiltrar + " " + String.Format("{0:00}", cForDateTime.Hour) + ":" + String.Format("{0:00}", cForDateTime.Minute) + ":" + String.Format("{0:00}", cForDateTime.Second)

                            ' Si es mayor al día actual y el partido esta suspendido, o no se ha iniciado o se tiene qur dar por terminado, entonces lo importamos.
                            If strF1.sdate > szFechaFiltrar And strF1.estado <> 0 Then
                                ' A match is imported only if it is later than the cutoff and its
                                ' state is not 0, so prematch and unrecognised periods are always
                                ' skipped in this mode.
                                bImportar = True
                            Else
                                bImportar = False
                            End If
                        End If

                        If bImportar = True Then
                            ' Tratamiento de TeamData (Equipos participantes en el encuentro)
                            '----------------------------------------------------------------
                            xmlPar = XmlEvents(i).SelectNodes("TeamData")
                            Dim szAux1 As String
                            ' Each TeamData element is assigned to home or away by its Side
                            ' attribute; any other Side value is ignored.
                            For X = 0 To xmlPar.Count - 1
                                szAux1 = Trim(xmlPar(X).SelectSingleNode("@Side").Value)
                                Select Case szAux1
                                    Case "Home"
                                        ' Mid from position 2 drops the first character of
                                        ' TeamRef, so a reference made of one letter and digits
                                        ' keeps only the digits. These digits are later matched
                                        ' against idEquipoElvitra.
                                        strF1.home_team_id = Mid(Trim(xmlPar(X).SelectSingleNode("@TeamRef").Value), 2)
                                        Try
                                            ' A missing Score attribute counts as 0 goals.
                                            strF1.home_score = Trim(xmlPar(X).SelectSingleNode("@Score").Value)
                                        Catch ex As Exception
                                            strF1.home_score = 0
                                        End Try
                                        ' si no existe el atributo Score en equipo porque que el partido no se ha jugado toda la liga...
                                        Try
                                            ' When there is no PenaltyScore attribute, the
                                            ' shoot-out score is rebuilt by counting this team's
                                            ' Goal children whose Period is "ShootOut". For
                                            ' example, three such goals give a penalty score of 3.
                                            strF1.home_penalty_score = Trim(xmlPar(X).SelectSingleNode("@PenaltyScore").Value)
                                        Catch ex As Exception
                                            xmlItem = xmlPar(X).SelectNodes("Goal")
                                            strF1.home_penalty_score = 0
                                            For z = 0 To xmlItem.Count - 1
                                                ' A Goal with no Period attribute throws here. The
                                                ' throw is inside a Catch block, so it propagates
                                                ' out and stops the whole file.
                                                If Trim(xmlItem(z).SelectSingleNode("@Period").Value) = "ShootOut" Then
                                                    strF1.home_penalty_score = strF1.home_penalty_score + 1
                                                End If
                                            Next
                                            xmlItem = Nothing
                                        End Try
                                        ' ------------------
                                    Case "Away"
                                        ' Same rule as for the home side: the first character of
                                        ' TeamRef is dropped.
                                        strF1.away_team_id = Mid(Trim(xmlPar(X).SelectSingleNode("@TeamRef").Value), 2)
                                        Try
                                            strF1.away_score = Trim(xmlPar(X).SelectSingleNode("@Score").Value)
                                        Catch ex As Exception
                                            strF1.away_score = 0
                                        End Try
                                        ' si no existe el atributo Score en equipo porque que el partido no se ha jugado toda la liga...
                                        Try
                                            ' Same rebuild of the penalty score from ShootOut
                                            ' goals as for the home side.
                                            strF1.away_penalty_score = Trim(xmlPar(X).SelectSingleNode("@PenaltyScore").Value)
                                        Catch ex As Exception
                                            xmlItem = xmlPar(X).SelectNodes("Goal")
                                            strF1.away_penalty_score = 0
                                            For z = 0 To xmlItem.Count - 1
                                                If Trim(xmlItem(z).SelectSingleNode("@Period").Value) = "ShootOut" Then
                                                    strF1.away_penalty_score = strF1.away_penalty_score + 1
                                                End If
                                            Next
                                            xmlItem = Nothing
                                        End Try
                                        ' ------------------
                                End Select
                            Next
                            xmlPar = Nothing

                            ' ----------------------------------------------------
                            xmlPar = XmlEvents(i).SelectNodes("Stat")
                            ' The Stat whose Type is "VENUE", compared case-insensitively,
                            ' supplies the venue text; if there are several, the last one wins.
                            For X = 0 To xmlPar.Count - 1
                                If UCase(Trim(xmlPar(X).SelectSingleNode("@Type").Value)) = "VENUE" Then
                                    strF1.Venue = Trim(xmlPar(X).InnerText)
                                End If
                            Next
                            xmlPar = Nothing
                            ' ----------------------------------------------------


                            '--------------------------------------------------------------------------+
                            ' Registramos los datos del Partido en el Calendario.                          |
                            ' Actualizamos el resultado del partido correspondiente de la Jornada <> <> |
                            '--------------------------------------------------------------------------+
                            Call ActualizarDatosPartidoEnCalendario(odbcMySQL, bConexionMySql)
                            ' Once the connection flag has been cleared, the remaining matches are
                            ' skipped. The file still returns 0 because no exception was raised.
                            If bConexionMySql = False Then Exit For '29/02/2016 - Error de conexión a mysql
                        End If
                    Next
                    ' TextoCorreo is sent only if something added text to it while the matches
                    ' were processed.
                    If TextoCorreo <> "" Then
                        TextoCorreo = "Importar Calendarios de Futbol, Partidos sin casar y de los que no se han podido actualizar los datos:" & vbCrLf & vbCrLf & TextoCorreo
                        Call Enviarcorreo(odbcMySQL, "", "Importador de Resultados , ERROR Importando resultados, competicion " & strF1.Competicion, TextoCorreo, 50002)
                    End If
                    ' 0 means the loop ended without an exception; matches that were skipped or
                    ' not matched do not change this.
                    ImportarResultadosCalendarioFutbol = 0
                Catch ex As Exception
                    ' The mail includes the game_id of the match being processed when the
                    ' exception happened, to locate the bad element in the file.
                    WriteLog("ImportarResultadosCalendarioFutbol: El archivo xml: " & Trim(szElvitraF1) & " No tiene la estructura esperada. ERR: " & ex.ToString)
                    Call Enviarcorreo(odbcMySQL, szElvitraF1, "IMP-RES: Error Generando calendario", "ImportarResultadosCalendarioFutbol. Archivo " & szElvitraF1 & "  No tiene la estructura esperada. game_id = " & Trim(strF1.game_id) & "· ERR: " & ex.ToString, 50002)
                    ImportarResultadosCalendarioFutbol = 1000
                End Try
            Else
                ' 100 tells the caller the competition exists in the file but was not accepted for
                ' import.
                ImportarResultadosCalendarioFutbol = 100
            End If
        Catch ex As Exception
            ' Failures here, for example a missing competition attribute, are only logged, not
            ' mailed.
            WriteLog("ImportarResultadosCalendarioFutbol: El archivo xml: " & Trim(szElvitraF1) & " No tiene la estructura esperada. ERR: " & ex.ToString)
            ImportarResultadosCalendarioFutbol = 1000
        End Try

        'Liberamos memoria    *******************************************
        XmlFileEv = Nothing
    End Function
    ''' <summary>
    ''' Looks up the active competition (idEstado 0) by the feed's competition id and accepts it
    ''' only when opcResultados is 4. In that case it copies sport, local id, season, name and
    ''' season id into strF1 and returns True. A value other than 4 resets those fields to -1 or ""
    ''' and returns False. No matching row also gives False. A query failure returns False without
    ''' touching the connection flag; a later exception also clears the flag and sends mail.
    ''' </summary>
    Public Function CheckIFCompeticionActualizable(ByVal odbcMysqlTmp As Odbc.OdbcConnection, ByRef bConexionMySqlTmp As Boolean) As Boolean
        Dim dt As DataTable
        Dim da As Odbc.OdbcDataAdapter
        Dim szSQL As String

        '-------------------------------------------------+
        '  Revisamos si tenemos partidos en el calendario |
        '-------------------------------------------------+
        'Preguntamos si la competición esta dada de alta en el calendario de partidos
        szSQL = "SELECT opcResultados, nbCompe, idCompe, Temporada, idDeporte, idSeasonElvitra  FROM Competiciones "
        ' The id is concatenated without quotes, so a non-numeric idCompeElvitra makes the query
        ' fail and the function returns False.
        szSQL = szSQL & " WHERE idCompeElvitra = " & Trim(strF1.idCompeElvitra)
        szSQL = szSQL & " AND idEstado = 0"
        dt = New DataTable
        Try
            da = New Odbc.OdbcDataAdapter(szSQL, odbcMysqlTmp)
            da.Fill(dt)
            da.Dispose()
        Catch ex As Exception
            WriteLog("CheckIFCompeticionActualizable: SQL sentence " & szSQL & ". ERR: " & ex.ToString)
            Return False
        End Try
        Try
            ' Si la compeción no esta dada de alta o no existe, no se actualiza.
            If dt.Rows.Count > 0 Then
                ' Only the first row is checked; if the same feed id is registered more than once,
                ' later rows are ignored.
                If dt.Rows(0).Item("opcResultados") = 4 Then ' Competicion_Elvitra 
                    strF1.idDeporte = dt.Rows(0).Item("idDeporte")
                    strF1.idCompe = dt.Rows(0).Item("idCompe")
                    strF1.Temporada = dt.Rows(0).Item("Temporada")
                    strF1.Competicion = Trim(dt.Rows(0).Item("nbCompe"))
                    strF1.idSeasonElvitra = Trim(dt.Rows(0).Item("idSeasonElvitra"))
                    Return True
                Else
                    WriteLog("CheckIFCompeticionActualizable: La competición: " & Trim(strF1.Competition) & "(" & Trim(strF1.idCompeElvitra) & ") no tiene Tipo de actualización de Resultados adecuado para ser cargada desde los ficheros de Elvitra.")
                    strF1.idCompe = -1
                    strF1.Temporada = -1
                    strF1.Competicion = ""
                    strF1.idSeasonElvitra = -1
                    Return False
                End If
            End If
            ' Reached only when no row matched, in which case the function returns the default
            ' False.
            dt = Nothing
        Catch ex As Exception
            strF1.idCompe = -1
            strF1.Temporada = -1
            strF1.Competicion = ""
            WriteLog("CheckIFCompeticionActualizable: Error, sentencia SQl = " & szSQL & ". Err:" & ex.ToString)
            Call Enviarcorreo(odbcMySQL, "", "ERROR, IMP_RES, Importando resultados (F1)", "CheckIFCompeticionActualizable: Error, sentencia SQl = " & szSQL & ". Err:" & ex.ToString, 50002)
            bConexionMySqlTmp = False
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets every per-match field to its "not yet known" value: -1 for state and ids, 0 for scores
    ''' and counters, "" or "0" for text. Competition fields such as idCompe, idDeporte, Temporada
    ''' and idCompeElvitra are not touched, so they stay valid for every match of the file.
    ''' </summary>
    Public Sub ResetDatosPartido()

        strF1.home_score = 0
        strF1.home_penalty_score = 0

        strF1.away_score = 0
        strF1.away_penalty_score = 0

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
        strF1.sdate = ""   '29/02/2016
        strF1.TBC = ""     '29/02/2016
        strF1.szFecaUtc = ""
        strF1.szFecha = ""
        strF1.szHora = ""
        strF1.tz = ""
        strF1.idLoc = -1
        strF1.idVis = -1
        strF1.nbLoc = ""
        strF1.nbVis = ""
        strF1.iEstadoPrevio = 0
        strF1.paisLoc = ""
        strF1.paisVis = ""
        strF1.idEstadioLoc = "0"
        strF1.idEstadioVis = "0"
        strF1.opcQuiniela = "0"
        strF1.szFecaUtcOld = ""
        strF1.usrModifResul = ""
        strF1.home_score = 0
        strF1.game_period = ""
        strF1.match_status = ""
    End Sub
    ''' <summary>
    ''' Moves a processed file into the F1 processed folder under a name stamped with the local
    ''' time. It returns the new path, or the original path if the move fails.
    ''' </summary>
    Public Function RenombrarMoverArchivoF1(ByVal szFile As Object) As String
        Dim idxFilePath As Short
        Dim szFolderPath As String
        Dim szFileName As String
        Dim szTmp As String

        ' The search runs on a copy with "/" turned into "\", which keeps the same length, so the
        ' position is valid in the original string. For example "C:/in/f1.xml" gives position 6
        ' and the name "f1.xml".
        idxFilePath = InStrRev(Replace(CStr(szFile), "/", "\"), "\")
        If idxFilePath <> 0 Then
            szFileName = Mid(CStr(szFile), idxFilePath + 1)
            szFolderPath = Mid(CStr(szFile), 1, idxFilePath)
        Else
            szFileName = CStr(szFile)
            szFolderPath = ""
        End If

        ' The stamp has the form yyyyMMddTHHmmss; for example a time of 14:05:09 ends in
        ' "T140509".
        szTmp = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) + String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) + String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
        '20080214T13:52:12
        szTmp = szTmp & "T" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)
        ' The name is lowercased and the stamp is inserted before ".xml", so "Fixtures.XML"
        ' becomes "fixtures_<stamp>.xml". A name without ".xml" gets no stamp.
        szTmp = Replace(LCase(szFileName), ".xml", "_" + szTmp + ".xml")
        szTmp = DiscoLocal & "\Drasara\Elvitra\Procesados\F1\" & szTmp

        Try
            ' The third argument allows an existing file with the same name to be overwritten.
            My.Computer.FileSystem.MoveFile(RutaLocal(CStr(szFile)), RutaLocal(szTmp), True)
            Return szTmp
        Catch ex As Exception
            WriteLog("RenombrarMoverArchivoF13, err: " & ex.ToString)
            Return CStr(szFile)
        End Try
    End Function
    ''' <summary>
    ''' Same rename-and-move as RenombrarMoverArchivoF1, but the target is the F3 processed folder.
    ''' </summary>
    Public Function RenombrarMoverArchivoF3(ByVal szFile As Object) As String
        Dim idxFilePath As Short
        Dim szFolderPath As String
        Dim szFileName As String
        Dim szTmp As String

        ' Same slash handling as in RenombrarMoverArchivoF1.
        idxFilePath = InStrRev(Replace(CStr(szFile), "/", "\"), "\")
        If idxFilePath <> 0 Then
            szFileName = Mid(CStr(szFile), idxFilePath + 1)
            szFolderPath = Mid(CStr(szFile), 1, idxFilePath)
        Else
            szFileName = CStr(szFile)
            szFolderPath = ""
        End If

        szTmp = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) + String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) + String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
        '20080214T13:52:12
        szTmp = szTmp & "T" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)
        ' Lowercases the name and inserts the stamp before ".xml", as in the F1 version.
        szTmp = Replace(LCase(szFileName), ".xml", "_" + szTmp + ".xml")
        szTmp = DiscoLocal & "\Drasara\Elvitra\Procesados\F3\" & szTmp

        Try
            ' Overwrites any existing file of the same name; the original path is returned when
            ' the move throws.
            My.Computer.FileSystem.MoveFile(RutaLocal(CStr(szFile)), RutaLocal(szTmp), True)
            Return szTmp
        Catch ex As Exception
            WriteLog("RenombrarMoverArchivoF13, err: " & ex.ToString)
            Return CStr(szFile)
        End Try
    End Function
    ''' <summary>
    ''' Moves the file, keeping its name, into a per-competition subfolder of the F1 processed
    ''' folder. The subfolder is named after strF1.idCompeElvitra and created when missing, so
    ''' ImportarResultadosCalendarioFutbol must have read that id first. Errors are only logged.
    ''' </summary>
    Public Sub MoverArchivoDirectorioProcesadosF1(ByVal szFile As String)
        Dim idxFilePath As Short
        Dim szFileName As String
        Dim szTmp As String

        Try
            idxFilePath = InStrRev(Replace(CStr(szFile), "/", "\"), "\")
            If idxFilePath <> 0 Then
                szFileName = Mid(CStr(szFile), idxFilePath + 1)
            Else
                szFileName = CStr(szFile)
            End If

            ' CreateDirectory runs only when the folder is missing, so repeated runs for the same
            ' competition reuse the folder.
            If My.Computer.FileSystem.DirectoryExists(RutaLocal(DiscoLocal & "\Drasara\Elvitra\Procesados\F1\" & Trim(strF1.idCompeElvitra))) = False Then
                My.Computer.FileSystem.CreateDirectory(RutaLocal(DiscoLocal & "\Drasara\Elvitra\Procesados\F1\" & Trim(strF1.idCompeElvitra)))
            End If
            szTmp = DiscoLocal & "\Drasara\Elvitra\Procesados\F1\" & Trim(strF1.idCompeElvitra) & "\"
            Try
                ' An existing file with the same name is overwritten.
                My.Computer.FileSystem.MoveFile(RutaLocal(CStr(szFile)), RutaLocal(szTmp & szFileName), True)
            Catch ex As Exception
                WriteLog("MoverArchivoDirectorioProcesadosF1, err: " & ex.ToString)
            End Try
        Catch ex As Exception
            WriteLog("MoverArchivoDirectorioProcesadosF1, err: " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Same move as MoverArchivoDirectorioProcesadosF1, but the subfolder comes from
    ''' strPartidoF1_F3.idCmpElviTra. Only the move itself is inside a Try, so an error while
    ''' checking or creating the folder reaches the caller.
    ''' </summary>
    Public Sub MoverArchivoDirectorioProcesadosF3(ByVal szFile As String)
        Dim idxFilePath As Short
        Dim szFileName As String
        Dim szTmp As String

        idxFilePath = InStrRev(Replace(CStr(szFile), "/", "\"), "\")
        If idxFilePath <> 0 Then
            szFileName = Mid(CStr(szFile), idxFilePath + 1)
        Else
            szFileName = CStr(szFile)
        End If

        If My.Computer.FileSystem.DirectoryExists(RutaLocal(DiscoLocal & "\Drasara\Elvitra\Procesados\F3\" & Trim(strPartidoF1_F3.idCmpElviTra))) = False Then
            My.Computer.FileSystem.CreateDirectory(RutaLocal(DiscoLocal & "\Drasara\Elvitra\Procesados\F3\" & Trim(strPartidoF1_F3.idCmpElviTra)))
        End If
        szTmp = DiscoLocal & "\Drasara\Elvitra\Procesados\F3\" & Trim(strPartidoF1_F3.idCmpElviTra) & "\"
        Try
            ' An existing file with the same name is overwritten; a failed move is only logged.
            My.Computer.FileSystem.MoveFile(RutaLocal(CStr(szFile)), RutaLocal(szTmp & szFileName), True)
        Catch ex As Exception
            WriteLog("MoverArchivoDirectorioProcesadosF3, err: " & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when the calendar has at least one match for the competition. It returns False
    ''' when there are none, when the query fails, or when any other exception is logged.
    ''' </summary>
    Public Function ExisteCalendarioCompeticion(ByVal odbcMysqlTmp As Odbc.OdbcConnection, ByVal idCompe As Integer) As Boolean

        Dim szSQL As String = ""
        Dim dt As DataTable
        Dim da As Odbc.OdbcDataAdapter
        Dim bRc As Boolean
        Try
            szSQL = "SELECT COUNT(idCal) FROM Calendario WHERE idCompe = " & Trim(idCompe)
            dt = New DataTable
            Try
                da = New Odbc.OdbcDataAdapter(szSQL, odbcMysqlTmp)
                da.Fill(dt)
                da.Dispose()
            Catch ex As Exception
                WriteLog("ExisteCalendarioCompeticion: SQL sentence " & szSQL & ". ERR: " & ex.ToString)
                Return False
            End Try
            da = Nothing
            If dt.Rows.Count > 0 Then
                ' The single COUNT value is compared with 0 through an implicit numeric
                ' conversion.
                If dt.Rows(0)(0) > 0 Then
                    bRc = True
                Else
                    bRc = False
                End If
            End If
        Catch ex As Exception
            WriteLog("ExisteCalendarioCompeticion: SQL sentence " & szSQL & ". ERR: " & ex.ToString)
        End Try

        Return bRc
    End Function

    ''' <summary>
    ''' Resolves the local team id, name, country and stadium for both sides from the feed team ids,
    ''' limited to the competition's sport. It needs idDeporte, home_team_id and away_team_id
    ''' already in strF1. A team that is not found keeps idLoc or idVis at -1 from
    ''' ResetDatosPartido.
    ''' </summary>
    Public Sub ELVITRA_GetCodigosGsEquipos(ByVal odbcMysqlTmp As Odbc.OdbcConnection)
        Dim dtEq As DataTable
        Dim daEq As Odbc.OdbcDataAdapter
        Dim szSQL As String
        Dim i As Integer

        ' leemos la información de los equipos del partido
        '-------------------------------------------------
        szSQL = "SELECT idEquipo, nbEquipo, Pais, Grupo, idEquipoElvitra, idEstadio FROM Equipos WHERE idDeporte = " & Trim(strF1.idDeporte)
        ' Both ids are concatenated unquoted, so they must be numeric. After a reset they are -1,
        ' which still gives a valid query that matches nothing.
        szSQL = szSQL & " AND  (idEquipoElvitra = " & Trim(strF1.home_team_id) & " OR idEquipoElvitra = " & Trim(strF1.away_team_id) & ")"
        dtEq = New DataTable
        Try
            daEq = New Odbc.OdbcDataAdapter(szSQL, odbcMysqlTmp)
            daEq.Fill(dtEq)
            daEq.Dispose()
        Catch ex As Exception
            WriteLog("ELVITRA_GetCodigosGsEquipos: SQL sentence " & szSQL & ". ERR: " & ex.ToString)
            Exit Sub
        End Try
        daEq = Nothing
        Try
            For i = 0 To dtEq.Rows.Count - 1
                ' A row whose feed id equals home_team_id fills the home fields; every other
                ' returned row fills the visitor fields.
                If dtEq.Rows(i).Item("idEquipoElvitra") = strF1.home_team_id Then
                    strF1.idLoc = dtEq.Rows(i).Item("idEquipo")
                    strF1.nbLoc = Trim(dtEq.Rows(i).Item("nbEquipo"))
                    strF1.paisLoc = dtEq.Rows(i).Item("Pais")
                    strF1.idEstadioLoc = Trim(dtEq.Rows(i).Item("idEstadio"))
                Else
                    strF1.idVis = dtEq.Rows(i).Item("idEquipo")
                    strF1.nbVis = Trim(dtEq.Rows(i).Item("nbEquipo"))
                    strF1.paisVis = dtEq.Rows(i).Item("Pais")
                    strF1.idEstadioVis = Trim(dtEq.Rows(i).Item("idEstadio"))
                End If
            Next
            dtEq = Nothing
        Catch ex As Exception
            WriteLog("elvitra_GetCodigosGsEquipos: SQL sentence. ERR: " & ex.ToString)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Works out strF1.CodFase and strF1.Jornada from the round data. With no round type, the phase
    ''' is 0 and the matchday is used as the round. Otherwise the round type text is mapped to a
    ''' numeric type for GetCodigoFaseFromElvitraRoundTypeNumeric: Quarter-Finals 3, Semi-Finals 4,
    ''' third-place match 6, Final 1, anything else 0.
    ''' </summary>
    Public Sub GetDatosFaseJornada(ByVal odbcMysqlTmp As Odbc.OdbcConnection, ByRef bConexionMySqlTmp As Boolean)

        Dim Fase As Short

        'round_type	            Round_number
        'First Leg	            x
        'Second Leg	            x
        'Group	                x
        'Semi-Finals	        x
        'Quarter-Finals	        x
        'Round	                round x
        'Match	                matchday
        If strF1.round_type = "" Then
            strF1.CodFase = 0
            strF1.Jornada = strF1.matchday
        Else
            ' The comparison is case-sensitive, so for example "quarter-finals" falls into the 0
            ' branch.
            Select Case strF1.round_type
                Case "Quarter-Finals"
                    Fase = 3
                Case "Semi-Finals"
                    Fase = 4
                Case "3rd and 4th Place"
                    Fase = 6
                Case "Final"
                    Fase = 1
                Case Else
                    Fase = 0 'Playoffs Hasta 3 jugados
            End Select
            ' Jornada is passed ByRef and is set by the called function; CodFase takes its return
            ' value.
            strF1.CodFase = GetCodigoFaseFromElvitraRoundTypeNumeric(odbcMysqlTmp, bConexionMySqlTmp, strF1.idCompe, Fase, strF1.round_number, strF1.matchday, strF1.Jornada)
        End If
    End Sub
    ''' <summary>
    ''' Returns the local phase code and sets iJornada to the round inside that phase. For the fixed
    ''' round types, the round is the matchday minus the total NJornadas of the phases with a higher
    ''' CodFase than the chosen one. For the other types, the phase is found by position using
    ''' iRoundNumber. A failed query returns the phase picked so far with iJornada still -1. Any
    ''' other exception clears the connection flag.
    ''' </summary>
    Public Function GetCodigoFaseFromElvitraRoundTypeNumeric(ByVal odbcMysqlTmp As Odbc.OdbcConnection, ByRef bConexionMySqlTmp As Boolean, ByVal idCompe As Integer, ByVal iRoundType As Short, ByVal iRoundNumber As Short, ByVal iMatchDay As Short, ByRef iJornada As Short) As Short
        '------------------------------------------------------------------------------------------------------------------------------------------
        ' elvitra_RoundType
        '------------------------------------------------------------------------------------------------------------------------- '
        ' ELVITRA_ROUNDTYPE_PLAY_OFF_1 : Primera ronda de eliminación directa en ida y vuelta. El primer número de ronda es un “1”
        ' ELVITRA_ROUNDTYPE_PLAY_OFF_2 : Segunda ronda de eliminación directa en ida y vuelta. El primer número de ronda es un “2”
        ' ELVITRA_ROUNDTYPE_FINAL_1    : Final de jornalia (habitualmente) suelta.
        ' ELVITRA_ROUNDTYPE_REGULAR    : Grupos de ligas regulares
        ' ELVITRA_ROUNDTYPE_PLAY_OFF_x : (x = m, n, p, q, r ó 0) No se corresponde con ningún valor Elvitra por lo que se toma el valor 0 para tomar la fase de clasificación correspondiente a los 6 primeros partidos
        ' ELVITRA_ROUNDTYPE_NONE       : No hay tipo de ronda
        ' ELVITRA_ROUNDTYPE_REPECHAJE  : Ronda de repesca
        '------------------------------------------------------------------------------------------------------------------------- 
        ' iRoundType
        ' iRoundNumber
        ' iMatchDay
        ' iJornada
        '------------------------------------------------------------------------------------------------------------------------- 
        Dim Dt As DataTable
        Dim Da As Odbc.OdbcDataAdapter
        Dim Sql As String
        Dim Fase As Short = -1
        Dim NJornadasRonda As Short = 0
        Dim NTotalJornadas As Short
        Dim I As Integer
        ' -1 is the result left in place when no offset rows are found or the round cannot be
        ' resolved.
        iJornada = -1
        Dim iRoundNumeber_InternalCounter As Short = 0

        Try
            ' A round number of 0 means no round information, so phase 0 is used and the matchday
            ' is taken unchanged as the round.
            If iRoundNumber = 0 Then
                ' No existe ronda
                Fase = 0
                iJornada = iMatchDay
            Else
                Select Case iRoundType
                    ' Type 3 returns phase 3. For example, with phases 5 (6 rounds) and 4 (2
                    ' rounds) above it, matchday 9 gives round 9 - 8 = 1.
                    Case 3
                        Fase = 3  ' FASE_OCTAVOS_DE_FINAL
                        Sql = "SELECT CodFase, NJornadas FROM CompeticionesFases WHERE idCompe = " & Trim(idCompe) & " AND  CodFase > 3 ORDER BY CodFase DESC"
                        Dt = New DataTable
                        Try
                            Da = New Odbc.OdbcDataAdapter(Sql, odbcMysqlTmp)
                            Da.Fill(Dt)
                            Da.Dispose()
                        Catch ex As Exception
                            WriteLog("GetCodigoFaseFromElvitraRoundTypeNumeric: SQL sentence " & Sql & ". ERR: " & ex.ToString)
                            Return Fase
                        End Try
                        Da = Nothing
                        NJornadasRonda = 0
                        If Dt.Rows.Count > 0 Then
                            For I = 0 To Dt.Rows.Count - 1
                                NJornadasRonda = NJornadasRonda + Dt.Rows(I).Item("NJornadas")
                            Next
                            ' iJornada is set only when offset rows exist; with none, it stays -1
                            ' even though Fase is already set.
                            iJornada = iMatchDay - NJornadasRonda
                        End If
                        Dt = Nothing

                    ' Type 4 returns phase 2 and subtracts the rounds of every phase with CodFase
                    ' above 2.
                    Case 4
                        Fase = 2  ' FASE_CUARTOS_DE_FINAL
                        Sql = "SELECT CodFase, NJornadas FROM CompeticionesFases WHERE idCompe = " & Trim(idCompe) & " AND  CodFase > 2 ORDER BY CodFase DESC"
                        Dt = New DataTable
                        Try
                            Da = New Odbc.OdbcDataAdapter(Sql, odbcMysqlTmp)
                            Da.Fill(Dt)
                            Da.Dispose()
                        Catch ex As Exception
                            WriteLog("GetCodigoFaseFromElvitraRoundTypeNumeric: SQL sentence " & Sql & ". ERR: " & ex.ToString)
                            Return Fase
                        End Try
                        Da = Nothing
                        NJornadasRonda = 0
                        If Dt.Rows.Count > 0 Then
                            For I = 0 To Dt.Rows.Count - 1
                                NJornadasRonda = NJornadasRonda + Dt.Rows(I).Item("NJornadas")
                            Next
                            iJornada = iMatchDay - NJornadasRonda
                        End If
                        Dt = Nothing

                    ' Type 6 returns phase 1 and subtracts the rounds of every phase with CodFase
                    ' above 1.
                    Case 6
                        Fase = 1  ' FASE_REPESCA
                        Sql = "SELECT CodFase, NJornadas FROM CompeticionesFases WHERE idCompe = " & Trim(idCompe) & " AND  CodFase > 1 ORDER BY CodFase DESC"
                        Dt = New DataTable
                        Try
                            Da = New Odbc.OdbcDataAdapter(Sql, odbcMysqlTmp)
                            Da.Fill(Dt)
                            Da.Dispose()
                        Catch ex As Exception
                            WriteLog("GetCodigoFaseFromElvitraRoundTypeNumeric: SQL sentence " & Sql & ". ERR: " & ex.ToString)
                            Return Fase
                        End Try
                        Da = Nothing
                        NJornadasRonda = 0
                        If Dt.Rows.Count > 0 Then
                            For I = 0 To Dt.Rows.Count - 1
                                NJornadasRonda = NJornadasRonda + Dt.Rows(I).Item("NJornadas")
                            Next
                            iJornada = iMatchDay - NJornadasRonda
                        End If
                        Dt = Nothing

                    Case 1
                        ' En la fase regular los partidos se idetifican por el idpartido de elvitra (game_id) 100% con el idCalElvitra
                        ' de la tabla Calendario y la tabla CompeticionesFases
                        ' no recogemos la información de Estados de los partidos que conlleva la actualización de la tabla CompeticionesFases
                        ' de las fases de Regular
                        Fase = 1  ' FASE_REGULAR
                        ' The same query and offset rule as type 6.
                        Sql = "SELECT CodFase, NJornadas FROM CompeticionesFases WHERE idCompe = " & Trim(idCompe) & " AND  CodFase > 1 ORDER BY CodFase DESC"
                        NJornadasRonda = 0  ' 21-06-2016
                        Dt = New DataTable
                        Try
                            Da = New Odbc.OdbcDataAdapter(Sql, odbcMysqlTmp)
                            Da.Fill(Dt)
                            Da.Dispose()
                        Catch ex As Exception
                            WriteLog("GetCodigoFaseFromElvitraRoundTypeNumeric: SQL sentence " & Sql & ". ERR: " & ex.ToString)
                            Return Fase
                        End Try
                        Da = Nothing
                        NJornadasRonda = 0
                        If Dt.Rows.Count > 0 Then
                            For I = 0 To Dt.Rows.Count - 1
                                NJornadasRonda = NJornadasRonda + Dt.Rows(I).Item("NJornadas")
                            Next
                            iJornada = iMatchDay - NJornadasRonda
                        End If
                        Dt = Nothing

                    ' Other types (0 from GetDatosFaseJornada) walk the phases above 3 in
                    ' descending CodFase order. The first iRoundNumber - 1 phases are skipped and
                    ' their rounds added up, and the next row gives the phase.
                    Case Else
                        Fase = 0
                        Try
                            Sql = "SELECT CodFase, NJornadas FROM CompeticionesFases WHERE idCompe = " & Trim(idCompe) & " AND  CodFase > 3 ORDER BY CodFase DESC"
                            Dt = New DataTable
                            Try
                                Da = New Odbc.OdbcDataAdapter(Sql, odbcMysqlTmp)
                                Da.Fill(Dt)
                                Da.Dispose()
                            Catch ex As Exception
                                WriteLog("GetCodigoFaseFromElvitraRoundTypeNumeric: SQL sentence " & Sql & ". ERR: " & ex.ToString)
                                Return Fase
                            End Try
                            Da = Nothing
                            NJornadasRonda = 0
                            ' For example, with rows 6 (6 rounds), 5 (2) and 4 (2), round number 2
                            ' and matchday 7, the loop adds 6 and stops at I = 1. That gives phase
                            ' 5 and round 7 - 6 = 1. Round number 1 stops at I = 0, giving the
                            ' highest phase and the matchday unchanged.
                            iRoundNumeber_InternalCounter = 1
                            If Dt.Rows.Count > 0 Then
                                For I = 0 To Dt.Rows.Count - 1
                                    If iRoundNumeber_InternalCounter >= iRoundNumber Then
                                        Exit For
                                    End If
                                    NJornadasRonda = NJornadasRonda + Dt.Rows(I).Item("NJornadas")
                                    iRoundNumeber_InternalCounter = iRoundNumeber_InternalCounter + 1
                                Next
                                If I < Dt.Rows.Count Then
                                    Fase = Dt.Rows(I).Item("CodFase")
                                    iJornada = iMatchDay - NJornadasRonda
                                Else
                                    Fase = -1
                                    iJornada = -1
                                End If
                            Else
                                ' si no está definido cualquier tipo de ronda se tomará la fase de clasificación espeperada en el
                                ' calendario, es decir un 0 como FaseCodigo en los partidos.
                                Fase = 0
                                iJornada = iMatchDay
                                WriteLog("GetCodigoFaseFromElvitraRoundTypeNumeric: SQL sentence " & Sql & ". ERR: ronda no encontrada, Elvitra iRoundNumber = " & Trim(iRoundNumber) & ", iRoundType = " & Trim(iRoundType))
                            End If
                            Dt = Nothing
                        Catch ex As Exception
                            WriteLog("GetCodigoFaseFromElvitraRoundTypeNumeric, Err: " & ex.ToString)
                        End Try
                End Select
            End If
        Catch ex As Exception
            bConexionMySqlTmp = False
            WriteLog("GetCodigoFaseFromElvitraRoundTypeNumeric, Err: " & ex.ToString)
        End Try
        Return Fase

    End Function
    ''' <summary>
    ''' Fills szFecaUtc, szFecha and szHora from sdate, TBC and tz. When there is a time and the
    ''' date is valid, the zone offset is added before GetFechaUTC and FechaEspanola are called. A
    ''' date without time is copied to both date fields, and an invalid date clears all three and
    ''' logs the match.
    ''' </summary>
    Public Sub CalcularFechaHora()
        Dim i As Short
        Dim szFecha As String
        Dim szHora As String
        Dim szAux1 As String
        Dim stl1 As String

        ' Only the first space splits the value; everything after it is taken as the time.
        i = InStr(strF1.sdate, " ")
        If i <> 0 Then
            szFecha = Mid(strF1.sdate, 1, i - 1)
            szHora = Mid(strF1.sdate, i + 1)
        Else
            szFecha = Trim(strF1.sdate)
            szHora = ""
        End If

        ' A time that is still to be confirmed is discarded, so only the date is stored.
        If strF1.TBC = "1" Then
            szHora = ""
        End If

        If FechaValida(szFecha) = True Then
            If szHora <> "" Then
                stl1 = strF1.tz
                ' BST adds +01:00 and GMT +00:00, giving for example "<date>T18:00:00+01:00". Any
                ' other zone leaves szFecaUtc unchanged, and FechaEspanola still runs on that
                ' value.
                Select Case stl1
                    Case "BST"
                        strF1.szFecaUtc = GetFechaUTC(szFecha + "T" + szHora + "+01:00")
                    Case "GMT"
                        strF1.szFecaUtc = GetFechaUTC(szFecha + "T" + szHora + "+00:00")
                End Select
                Call FechaEspanola(strF1.szFecaUtc, strF1.szFecha, strF1.szHora)
            Else
                ' A date-only match keeps the same text in szFecaUtc and szFecha, and szHora is
                ' empty.
                strF1.szFecaUtc = szFecha
                strF1.szFecha = szFecha
                strF1.szHora = ""
            End If
        Else
            ' The log line names the phase, round, teams and feed id, so the bad date can be
            ' traced to its match.
            szAux1 = Trim(strF1.CodFase) + " - " + Trim(strF1.Jornada) + " - " + strF1.nbLoc + " - " + strF1.nbVis + ", idElvitra= " + Trim(strF1.game_id)
            WriteLog("Fecha erronea. Partido: " & szAux1 & ". Fecha = " & szFecha)

            strF1.szFecaUtc = ""
            strF1.szHora = ""
            strF1.szFecha = ""
        End If
    End Sub
    ''' <summary>
    ''' Finds the local calendar id for the current match, or returns -1. It first looks for a row
    ''' already linked to game_id in this competition. If there is none, it looks up the phase,
    ''' round and both local team ids and, on a match, writes game_id into that row so the next run
    ''' finds it by id. On either match it copies the previous state, the opcQuiniela value and the
    ''' old UTC date into strF1. It also sets the modification stamp when a stored score is missing
    ''' or differs.
    ''' </summary>
    Public Function AdivinarIdPartidoGsMySql(ByVal odbcMysqlTmp As Odbc.OdbcConnection, ByRef bConnectionMysql As Boolean) As Integer
        Dim cmdMysql As Odbc.OdbcCommand
        Dim Szsql As String
        Dim xmlDt As DataTable
        Dim xmlDa As Odbc.OdbcDataAdapter
        ' The stamp is the global prefix, then "ELVITRA-AUTO#", then the current date-time. It is
        ' stored in usrModifResul only when a score changes.
        Dim usrModifResult As String = Mdl_Globales.usrModifResult + "ELVITRA-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")

        ' A connection already marked as lost returns -1 without any query.
        If bConnectionMysql = False Then
            AdivinarIdPartidoGsMySql = -1
            Exit Function
        End If

        Szsql = "SELECT idCal, idEstado, opcQuiniela, FechaUtc, ResLoc, ResVis, PenLoc, PenVis FROM Calendario WHERE idCalElvitra = " & Trim(strF1.game_id)
        Szsql = Szsql & " AND idCompe = " & Trim(strF1.idCompe)
        xmlDt = New DataTable
        Try
            xmlDa = New Odbc.OdbcDataAdapter(Szsql, odbcMysqlTmp)
            xmlDa.Fill(xmlDt)
            xmlDa.Dispose()
        Catch ex As Exception
            WriteLog("AdivinarIdPartidoGsMySql: SQL sentence " & Szsql & ". ERR: " & ex.ToString)
            AdivinarIdPartidoGsMySql = -1
            Exit Function
        End Try
        xmlDa = Nothing
        If xmlDt.Rows.Count > 0 Then
            AdivinarIdPartidoGsMySql = xmlDt.Rows(0).Item("IdCal")
            strF1.iEstadoPrevio = xmlDt.Rows(0).Item("idEstado")
            strF1.opcQuiniela = xmlDt.Rows(0).Item("opcQuiniela")
            strF1.szFecaUtcOld = xmlDt.Rows(0).Item("FechaUtc")
            ' Puede ocurrir que el calendarios y las actualizaciones vengan de proveedores distintos,
            ' también puodemos tener que el alguno de los resultados, de equipo o penaltis, no se haya
            ' registrado nunca por causas de error y haya quedado a Null por lo que siempre se intentará
            ' actualizar el resultado. Para ello tendremos que pasar por esta tunción de 'Actualziar resultados' en si.
            If IsDBNull(xmlDt.Rows(0).Item("ResLoc")) OrElse strF1.home_score <> xmlDt.Rows(0).Item("ResLoc") Then
                strF1.usrModifResul = usrModifResult
            End If
            If IsDBNull(xmlDt.Rows(0).Item("ResVis")) OrElse strF1.away_score <> xmlDt.Rows(0).Item("ResVis") Then
                strF1.usrModifResul = usrModifResult
            End If
            If IsDBNull(xmlDt.Rows(0).Item("PenLoc")) OrElse strF1.home_penalty_score <> xmlDt.Rows(0).Item("PenLoc") Then
                strF1.usrModifResul = usrModifResult
            End If
            If IsDBNull(xmlDt.Rows(0).Item("PenVis")) OrElse strF1.away_penalty_score <> xmlDt.Rows(0).Item("PenVis") Then
                strF1.usrModifResul = usrModifResult
            End If
        Else

            ' No hay partidio con ese idElvitra en la tabla del calendario. Comprobamos si esta el idElvitra 0 para exactamente
            ' los mismo datos que el partido que se quiere insertar (mismo estado y línea-id) dandole las coordenadas
            ' exactas de datos de fecha, jornada y participantes.
            ' 17/05/2010: En Elvitra, para identificar completamente un partido, deberíamos poner: Temporada, Fase y Jornada y
            ' asegurarnos de que h/v designa al partido que hay entre estos dos participantes.
            xmlDt = Nothing

            ' Fills CodFase and Jornada so the fallback search can use them; idLoc and idVis must
            ' already be filled.
            GetDatosFaseJornada(odbcMysqlTmp, bConexionMySql)
            Szsql = "SELECT * FROM Calendario WHERE"
            Szsql = Szsql & " idCompe = " & Trim(strF1.idCompe)
            Szsql = Szsql & " AND CodFase = " & Trim(strF1.CodFase)
            Szsql = Szsql & " AND Jornada = " & Trim(strF1.Jornada)
            Szsql = Szsql & " AND idLoc = " & Trim(strF1.idLoc)
            Szsql = Szsql & " AND idVis = " & Trim(strF1.idVis)
            xmlDt = New DataTable
            Try
                xmlDa = New Odbc.OdbcDataAdapter(Szsql, odbcMysqlTmp)
                xmlDa.Fill(xmlDt)
                xmlDa.Dispose()
            Catch ex As Exception
                WriteLog("AdivinarIdPartidoGsMySql: SQL sentence " & Szsql & ". ERR: " & ex.ToString)
                AdivinarIdPartidoGsMySql = -1
                Exit Function
            End Try
            xmlDa = Nothing

            ' Only the first matching row is used if several rows share the same phase, round and
            ' teams.
            If xmlDt.Rows.Count > 0 Then
                AdivinarIdPartidoGsMySql = xmlDt.Rows(0).Item("idCal")
                strF1.iEstadoPrevio = xmlDt.Rows(0).Item("idEstado")
                strF1.opcQuiniela = xmlDt.Rows(0).Item("opcQuiniela")
                strF1.szFecaUtcOld = xmlDt.Rows(0).Item("FechaUtc")
                If IsDBNull(xmlDt.Rows(0).Item("ResLoc")) OrElse strF1.home_score <> xmlDt.Rows(0).Item("ResLoc") Then
                    strF1.usrModifResul = usrModifResult
                End If
                If IsDBNull(xmlDt.Rows(0).Item("ResVis")) OrElse strF1.away_score <> xmlDt.Rows(0).Item("ResVis") Then
                    strF1.usrModifResul = usrModifResult
                End If
                If IsDBNull(xmlDt.Rows(0).Item("PenLoc")) OrElse strF1.home_penalty_score <> xmlDt.Rows(0).Item("PenLoc") Then
                    strF1.usrModifResul = usrModifResult
                End If
                If IsDBNull(xmlDt.Rows(0).Item("PenVis")) OrElse strF1.away_penalty_score <> xmlDt.Rows(0).Item("PenVis") Then
                    strF1.usrModifResul = usrModifResult
                End If


                ' Lo actulizamos el calendario con el id de ELVITRA
                Try
                    ' Links the row to the feed id so the first lookup succeeds on later runs. If
                    ' this update fails, the function returns -1 even though a row was found.
                    Szsql = "UPDATE Calendario SET idCalElvitra = " & Trim(Trim(strF1.game_id)) & " WHERE idCompe = " & Trim(strF1.idCompe) & " AND idCal = " & Trim(xmlDt.Rows(0).Item("idCal"))
                    cmdMysql = New Odbc.OdbcCommand(Szsql, odbcMysqlTmp)
                    cmdMysql.ExecuteNonQuery()
                Catch ex As Exception
                    AdivinarIdPartidoGsMySql = -1
                    WriteLog("AdivinarIdPartidoGsMySql: SQL sentence " & Szsql & ". ERR: " & ex.ToString)
                End Try
            Else

                'Enviamos correo de aviso de que hay un error en el calendario de futbol
                If strF1.idLoc > 0 And strF1.idVis > 0 Then
                    Dim szMessage As String
                    Dim szAux1 As String

                    szMessage = "Competición Elvitra: " + strF1.Competition + " - idPartidoElvitra = " + Trim(strF1.game_id)
                    szMessage = szMessage & " - Matchday = " & Trim(strF1.matchday)
                    szAux1 = szMessage
                    szMessage = szAux1 & " - Equipo Local =  " & Trim(strF1.nbLoc) & " (idEqElvitra = " & Trim(strF1.home_team_id) & ", idEqGs = " & Trim(strF1.idLoc) & ")"
                    szAux1 = szMessage
                    szMessage = szAux1 & " - Equipo Visitante = " & Trim(strF1.nbVis) & "(idEqElvitra = " & Trim(strF1.away_team_id) & ", idEqGs = " & Trim(strF1.idVis) & ")"
                    szAux1 = szMessage
                    szMessage = szAux1 & " - Codigo de Fase Gs = " & Trim(strF1.CodFase) & ", Jornada = " & Trim(strF1.Jornada)
                    szAux1 = szMessage
                    If strF1.estado = 0 Then
                        Call Enviarcorreo(odbcMySQL, "", "IMP-RES  Importar Calendarios de Elvitra", "No se ha encontrado en el Calendario de Optaes el partido descrito a continuación:" & vbCrLf & szAux1, 50002)
                    End If
                End If

                ' -1 tells the caller no calendar row could be matched.
                AdivinarIdPartidoGsMySql = -1
            End If
        End If
        xmlDt = Nothing

    End Function
    ''' <summary>
    ''' Decides which team goes through a knockout tie: "L" for the home side, "V" for the away
    ''' side, "?" when it cannot yet be decided, and "" when the question does not apply. The
    ''' phase's TFases value picks the rule. 1 is a single match, 2 is a two-legged tie, and 6 is a
    ''' series handled by CalcularResultadoPlayOffMySql. Unstarted matches, phase 0, unknown phases
    ''' and errors give "". An exception also clears the connection flag.
    ''' </summary>
    Public Function ActualizarClfSiNecesarioMySql(ByVal odbcMysqlTmp As Odbc.OdbcConnection, ByRef bConnectionMysqlTmp As Boolean) As String
        Dim xmlDt As DataTable
        Dim xmlDa As Odbc.OdbcDataAdapter
        Dim Szsql As String
        Dim TFases As Short, NJornadas As Short, NVictorias As Short
        Dim szMessage As String
        Dim szAux1 As String

        ' No actualizamos las tablas quinielas si el partido no ha comenzado
        ' -------------------------------------------------------------------
        If strF1.estado = 0 Then
            ActualizarClfSiNecesarioMySql = ""
            Exit Function
        End If

        If strF1.CodFase = 0 Then
            ActualizarClfSiNecesarioMySql = ""
            Exit Function
        End If
        Try
            Szsql = "SELECT * FROM CompeticionesFases WHERE "
            Szsql = Szsql & " idCompe = " & Trim(strF1.idCompe)
            Szsql = Szsql & " AND  CodFase = " & Trim(strF1.CodFase)
            xmlDt = New DataTable
            Try
                xmlDa = New Odbc.OdbcDataAdapter(Szsql, odbcMysqlTmp)
                xmlDa.Fill(xmlDt)
                xmlDa.Dispose()
            Catch ex As Exception
                WriteLog("ActualizarClfSiNecesarioMySql: SQL sentence " & Szsql & ". ERR: " & ex.ToString)
                ActualizarClfSiNecesarioMySql = ""
                Exit Function
            End Try
            xmlDa = Nothing
            ' A phase missing from CompeticionesFases gives TFases 0, which falls into Case Else
            ' and returns "".
            If xmlDt.Rows.Count > 0 Then
                TFases = xmlDt.Rows(0).Item("TFases")
                NJornadas = xmlDt.Rows(0).Item("NJornadas")
                NVictorias = xmlDt.Rows(0).Item("NVictorias")
            Else
                TFases = 0
                NJornadas = 0
                NVictorias = 0
            End If
            xmlDt = Nothing

            Select Case TFases
                ' Goals decide first, then the penalty scores; for example 1-1 with penalties 4-3
                ' gives "L". A draw on both is logged and gives "?".
                Case 1
                    ' Es una final de Supercopa de Europa. Resolución en ida y con o sin prorroga. Sin retorno ni ida y vuelta
                    If strF1.home_score > strF1.away_score Then
                        ActualizarClfSiNecesarioMySql = "L"
                    ElseIf strF1.home_score < strF1.away_score Then
                        ActualizarClfSiNecesarioMySql = "V"
                    Else
                        ' Si es empate hay que revisar los resultados de penaltis por si hay sido esta competición la que ha decidido el ganador
                        If strF1.home_penalty_score > strF1.away_penalty_score Then
                            ActualizarClfSiNecesarioMySql = "L"
                        ElseIf strF1.home_penalty_score < strF1.away_penalty_score Then
                            ActualizarClfSiNecesarioMySql = "V"
                        Else

                            szMessage = "Competición Elvitra: " + strF1.Competition + " - idPartidoElvitra = " + Trim(strF1.game_id)
                            szMessage = szMessage & " - Matchday = " & Trim(strF1.matchday)
                            szAux1 = szMessage
                            szMessage = szAux1 & " - Equipo Local = " & Trim(strF1.nbLoc) & " (idEqElvitra = " & Trim(strF1.home_team_id) & ", idEqGs = " & Trim(strF1.idLoc) & ")"
                            szAux1 = szMessage
                            szMessage = szAux1 & " - Equipo Visitante = " & Trim(strF1.nbVis) & "(idEqElvitra = " & Trim(strF1.away_team_id) & ", idEqGs = " & Trim(strF1.idVis) & ")"
                            szAux1 = szMessage
                            szMessage = szAux1 & " - Codigo de Fase Gs = " & Trim(strF1.CodFase) & ", Jornada = " & Trim(strF1.Jornada)
                            szAux1 = szMessage
                            szMessage = szAux1 & ". Resultado: " & Trim(strF1.home_score) & " - " & Trim(strF1.away_score) & ", Serie penaltis: " & Trim(strF1.home_penalty_score) & " - " & Trim(strF1.away_penalty_score)
                            WriteLog("ERROR en resultado: " & szMessage)
                            ActualizarClfSiNecesarioMySql = "?"
                        End If
                    End If

                Case 2
                    ' Round 1 is the first leg, so no tie can be decided yet.
                    If strF1.Jornada = 1 Then
                        ActualizarClfSiNecesarioMySql = "?"
                    Else
                        ' Looks for the finished (state 7) first leg of the same phase with the
                        ' teams swapped.
                        Szsql = "SELECT * FROM Calendario WHERE idCompe = " & Trim(strF1.idCompe)
                        Szsql = Szsql & " AND CodFase = " & Trim(strF1.CodFase)
                        Szsql = Szsql & " AND idLoc = " & Trim(strF1.idVis)
                        Szsql = Szsql & " AND idVis = " & Trim(strF1.idLoc)
                        Szsql = Szsql & " AND idEstado = 7"
                        xmlDt = New DataTable
                        Try
                            xmlDa = New Odbc.OdbcDataAdapter(Szsql, odbcMysqlTmp)
                            xmlDa.Fill(xmlDt)
                            xmlDa.Dispose()
                        Catch ex As Exception
                            WriteLog("ActualizarClfSiNecesarioMySql: SQL sentence " & Szsql & ". ERR: " & ex.ToString)
                            ActualizarClfSiNecesarioMySql = ""
                            Exit Function
                        End Try
                        xmlDa = Nothing

                        If xmlDt.Rows.Count > 0 Then
                            ' The aggregate for the current home team is its goals now plus what
                            ' it scored away in the first leg (ResVis), and the same for the other
                            ' team. For example, first leg A 2-1 B and now B 1-0 A gives 2-2.
                            If strF1.home_score + xmlDt.Rows(0).Item("ResVis") > strF1.away_score + xmlDt.Rows(0).Item("ResLoc") Then
                                ActualizarClfSiNecesarioMySql = "L"
                            ElseIf strF1.home_score + xmlDt.Rows(0).Item("ResVis") < strF1.away_score + xmlDt.Rows(0).Item("ResLoc") Then
                                ActualizarClfSiNecesarioMySql = "V"
                            Else
                                ' On equal aggregate, the current away team's goals here are
                                ' compared with the current home team's away goals from the first
                                ' leg. In the example, A scored 0 away and B scored 1, so the
                                ' result is "L" (B). A further draw goes to this match's
                                ' penalties.
                                If strF1.away_score < xmlDt.Rows(0).Item("ResVis") Then
                                    ActualizarClfSiNecesarioMySql = "L"
                                ElseIf strF1.away_score > xmlDt.Rows(0).Item("ResVis") Then
                                    ActualizarClfSiNecesarioMySql = "V"
                                Else
                                    ' Si es empate hay que revisar los resultados de penaltis por si hay sido esta competición la que ha decidido el ganador
                                    If strF1.home_penalty_score > strF1.away_penalty_score Then
                                        ActualizarClfSiNecesarioMySql = "L"
                                    ElseIf strF1.home_penalty_score < strF1.away_penalty_score Then
                                        ActualizarClfSiNecesarioMySql = "V"
                                    Else

                                        szMessage = "Competición Elvitra: " + strF1.Competition + " - idPartidoElvitra = " + Trim(strF1.game_id)
                                        szMessage = szMessage & " - Matchday = " & Trim(strF1.matchday)
                                        szAux1 = szMessage
                                        szMessage = szAux1 & " - Equipo Local = " & Trim(strF1.nbLoc) & " (idEqElvitra = " & Trim(strF1.home_team_id) & ", idEqGs = " & Trim(strF1.idLoc) & ")"
                                        szAux1 = szMessage
                                        szMessage = szAux1 & " - Equipo Visitante = " & Trim(strF1.nbVis) & "(idEqElvitra = " & Trim(strF1.away_team_id) & ", idEqGs = " & Trim(strF1.idVis) & ")"
                                        szAux1 = szMessage
                                        szMessage = szAux1 & " - Codigo de Fase Gs = " & Trim(strF1.CodFase) & ", Jornada = " & Trim(strF1.Jornada)
                                        szAux1 = szMessage
                                        szMessage = szAux1 & ". Resultado: " & Trim(strF1.home_score) & " - " & Trim(strF1.away_score) & ", Serie penaltis: " & Trim(strF1.home_penalty_score) & " - " & Trim(strF1.away_penalty_score)
                                        WriteLog("ERROR en resultado: " & szMessage)
                                        ActualizarClfSiNecesarioMySql = "?"
                                    End If
                                End If
                            End If
                        Else
                            ' With no finished first leg found, the tie stays undecided.
                            ActualizarClfSiNecesarioMySql = "?"
                        End If
                        xmlDt = Nothing
                    End If
                Case 6
                    ActualizarClfSiNecesarioMySql = CalcularResultadoPlayOffMySql(odbcMysqlTmp, NVictorias)
                Case Else
                    ActualizarClfSiNecesarioMySql = ""
            End Select
        Catch ex As Exception
            bConnectionMysqlTmp = False
            ActualizarClfSiNecesarioMySql = ""
        End Try
    End Function
    ''' <summary>
    ''' Counts wins in a series between the two teams over finished matches in the current or lower
    ''' phases, up to the current round, in either home/away order. Each match's score is goals plus
    ''' penalties, with a missing penalty counted as 0. "L" or "V" is returned once a side reaches
    ''' NVictorias, and "?" otherwise. The current match counts only if its own calendar row already
    ''' has state 7.
    ''' </summary>
    Public Function CalcularResultadoPlayOffMySql(ByVal odbcMysqlTmp As Odbc.OdbcConnection, ByVal NVictorias As Short) As String
        Dim Szsql As String
        Dim cmdMysql As Odbc.OdbcCommand
        Dim xmlDt As DataTable
        Dim PenaltyScoreLoc As Short, PenaltyScoreVis As Short
        Dim ScoreLoc As Short, ScoreVis As Short
        Dim I As Integer
        Dim VictoriasVis As Short, VictoriasLoc As Short
        Dim xmlDa As Odbc.OdbcDataAdapter
        'Obtenemos los resultados
        Szsql = "SELECT * FROM Calendario "
        Szsql = Szsql & " WHERE idCompe = " & Trim(strF1.idCompe)
        Szsql = Szsql & "   AND CodFase <= " & Trim(strF1.CodFase)
        Szsql = Szsql & "   AND Jornada <= " & Trim(strF1.Jornada)
        Szsql = Szsql & "   AND idEstado = 7"
        Szsql = Szsql & "   AND ((idLoc = " & Trim(strF1.idLoc) & " AND idVis = " & Trim(strF1.idVis) & ")"
        Szsql = Szsql & "     OR (idLoc = " & Trim(strF1.idVis) & " AND idVis = " & Trim(strF1.idLoc) & "))"
        CalcularResultadoPlayOffMySql = "?"

        VictoriasLoc = 0
        VictoriasVis = 0
        xmlDt = New DataTable
        Try
            xmlDa = New Odbc.OdbcDataAdapter(Szsql, odbcMysqlTmp)
            xmlDa.Fill(xmlDt)
            xmlDa.Dispose()
        Catch ex As Exception
            WriteLog("CalcularResultadoPlayOffMySql: SQL sentence " & Szsql & ". ERR: " & ex.ToString)
            CalcularResultadoPlayOffMySql = "?"
            Exit Function
        End Try
        xmlDa = Nothing
        For I = 0 To xmlDt.Rows.Count - 1
            PenaltyScoreLoc = 0 : PenaltyScoreVis = 0
            If IsDBNull(xmlDt.Rows(I).Item("PenLoc")) = False Then PenaltyScoreLoc = xmlDt.Rows(I).Item("PenLoc")
            If IsDBNull(xmlDt.Rows(I).Item("PenVis")) = False Then PenaltyScoreVis = xmlDt.Rows(I).Item("PenVis")
            ScoreLoc = xmlDt.Rows(I).Item("ResLoc")
            ScoreVis = xmlDt.Rows(I).Item("ResVis")
            ScoreLoc = ScoreLoc + PenaltyScoreLoc
            ScoreVis = ScoreVis + PenaltyScoreVis
            ' For a row with the current home team at home, it gets the win only with a strictly
            ' higher score. In the reversed order, it gets the win unless the row's home side
            ' scored more. Any other result counts for the other team.
            If xmlDt.Rows(I).Item("idLoc") = strF1.idLoc Then
                If ScoreLoc > ScoreVis Then
                    VictoriasLoc = VictoriasLoc + 1
                Else
                    VictoriasVis = VictoriasVis + 1
                End If
            Else
                If ScoreLoc > ScoreVis Then
                    VictoriasVis = VictoriasVis + 1
                Else
                    VictoriasLoc = VictoriasLoc + 1
                End If
            End If
        Next
        xmlDt = Nothing
        CalcularResultadoPlayOffMySql = "?"
        ' "V" is checked after "L", so it takes precedence if both counts reach NVictorias.
        If VictoriasLoc >= NVictorias Then CalcularResultadoPlayOffMySql = "L"
        If VictoriasVis >= NVictorias Then CalcularResultadoPlayOffMySql = "V"

        ' -----------------
        Select Case CalcularResultadoPlayOffMySql
            ' Once the series is decided, the unplayed (state 0) later matches between the two
            ' teams in this phase are deleted. A failed delete is only logged, and the decided
            ' result is still returned.
            Case "L", "V"
                Try
                    Szsql = "DELETE FROM Calendario "
                    Szsql = Szsql & "  WHERE idCompe  = " & Trim(strF1.idCompe)
                    Szsql = Szsql & "    AND CodFase  = " & Trim(strF1.CodFase)
                    Szsql = Szsql & "    AND Jornada  > " & Trim(strF1.Jornada)
                    Szsql = Szsql & "    AND idEstado = 0"
                    Szsql = Szsql & "    AND ((idLoc = " & Trim(strF1.idLoc) & " AND idVis = " & Trim(strF1.idVis) & ")"
                    Szsql = Szsql & "    OR (idLoc = " & Trim(strF1.idVis) & " AND idvis = " & Trim(strF1.idLoc) & "))"
                    Try
                        cmdMysql = New Odbc.OdbcCommand(Szsql, odbcMysqlTmp)
                        cmdMysql.ExecuteNonQuery()
                    Catch ex As Exception
                        WriteLog("CalcularResultadoPlayOffMySql: SQL sentence " & Szsql & ". ERR: " & ex.ToString)
                    End Try
                Catch ex As Exception
                    WriteLog("CalcularResultadoPlayOffMySql: SQL sentence " & Szsql & ". ERR: " & ex.ToString)
                End Try
        End Select
    End Function
    ''' <summary>
    ''' Returns the local calendar id already linked to the current game_id, or -1 when the
    ''' connection flag is cleared, the query fails or no row matches. Unlike
    ''' AdivinarIdPartidoGsMySql, the lookup is not limited to the current competition, and only the
    ''' first match is returned.
    ''' </summary>
    Public Function CheckIfPartidoCasadoMySql(ByVal odbcMysqlTmp As Odbc.OdbcConnection, ByRef bConexionMySqlTmp As Boolean) As Integer
        Dim szSQL As String
        Dim dt As DataTable
        Dim da As Odbc.OdbcDataAdapter

        CheckIfPartidoCasadoMySql = -1
        If bConexionMySqlTmp = False Then Exit Function
        'Preguntamos si el partido esta dado de alta en el calendario de partidos
        CheckIfPartidoCasadoMySql = -1
        ' game_id is concatenated unquoted, so it must be the numeric id left after the "g"
        ' removal.
        szSQL = "SELECT idCal FROM Calendario WHERE idCalElvitra = " & Trim(strF1.game_id)
        dt = New DataTable
        Try
            da = New Odbc.OdbcDataAdapter(szSQL, odbcMysqlTmp)
            da.Fill(dt)
            da.Dispose()
        Catch ex As Exception
            WriteLog("CheckIfPartidoCasadoMySql: SQL sentence " & szSQL & ". ERR: " & ex.ToString)
            CheckIfPartidoCasadoMySql = -1
            Exit Function
        End Try
        da = Nothing
        If dt.Rows.Count > 0 Then
            CheckIfPartidoCasadoMySql = dt.Rows(0).Item("idCal")
        Else
            CheckIfPartidoCasadoMySql = -1
        End If
        dt = Nothing
    End Function

End Module
