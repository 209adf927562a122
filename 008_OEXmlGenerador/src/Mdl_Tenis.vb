' Imports tennis match XML files from a local folder into a MySQL calendar over ODBC.
' ImportarFicherosTenis passes each tenis_partido*.xml file to CargarFicheroPartido. That method
' parses the file's first match into the module-wide strPartido, strJugador and strSets records
' and links it to a Calendario row with CheckIfPartidoCasadoMySql. CasarJugadoresMySql then writes
' players and start time, and ActualizarEstadoPartidoMySql writes state and set scores. strCompe
' is read throughout but filled only by GetCompeticionGecaMySql, and TenisTipoFeed picks the XML
' root name and player id column; changed competitions collect in two comma lists that every
' second run hands to GenerarCalendarios.
Imports System.IO
Imports System.Xml
Imports System.Data.Odbc

Module Mdl_Tenis

    ''' <summary>
    ''' Document loaded by CargarFicheroPartido or by AdivinarTipoFeed. Each load replaces it, so
    ''' the two methods must not run interleaved.
    ''' </summary>
    Private XmlFileEv As XmlDocument
    ''' <summary>
    ''' Holds the competition nodes while a match file is parsed and the tournament nodes in
    ''' AdivinarTipoFeed. CargarFicheroPartido sets it to Nothing on its 20, 30 and normal exits.
    ''' </summary>
    Private XmlEvents As XmlNodeList
    ''' <summary>
    ''' Match nodes of the first competition; only the first match, at index 0, is ever read.
    ''' </summary>
    Private XmlTor As XmlNodeList
    ''' <summary>
    ''' Reused first for the player nodes of each entry and then for the set nodes of the score.
    ''' </summary>
    Private XmlJug As XmlNodeList
    ''' <summary>
    ''' Children of the first competition; only the first child's number attribute is read, as the
    ''' round.
    ''' </summary>
    Private XmlRound As XmlNodeList
    ''' <summary>
    ''' Children of the first match node, scanned for first_entry, second_entry and score.
    ''' </summary>
    Private XmlEntry As XmlNodeList


    '------------------------------------------------------------------------------------------------------------------
    '       CARGA DOCUMENTOS  LOADFIXTURES
    '------------------------------------------------------------------------------------------------------------------
    Public Sub ImportarFicherosTenis(ByVal odbcMysqlTmp As OdbcConnection)
        Dim I As Integer
        Dim a_Files() As String
        Dim sFechaFichero As String
        Dim InicormLocalTime As Date
        Dim lFinicormLocalTime As Date

        Try
            ' Counts the files in this run whose set scores reached ActualizarEstadoPartidoMySql;
            ' in this module only CargarFicheroPartido increments it.
            NProcesados = 0

            WriteLogTenis("Inicio proceso ImportarFicherosTenis")
            ' Only the top folder is searched, so match files in subfolders are never picked up.
            ' GetFiles returns an empty array when nothing matches, and UBound of an empty array
            ' is -1, so the loop below then runs zero times.
            a_Files = Directory.GetFiles(RutaLocal("c:\drasara\tenis\"), "tenis_partido*.xml", System.IO.SearchOption.TopDirectoryOnly)

            For I = 0 To UBound(a_Files)
                sFechaFichero = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) + "_" + String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) + "_" + String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
                sFechaFichero = sFechaFichero + "_" + String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) + "_" + String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) + "_" + String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)
                ' The return code of CargarFicheroPartido is not checked: 0 on success, 10 to 50
                ' on the various failures. The file is deleted on the next line whatever the
                ' outcome.
                CargarFicheroPartido(odbcMysqlTmp, a_Files(I))
                ' A failed delete is swallowed, so that file stays in the folder and is parsed
                ' again on the next run.
                Try : My.Computer.FileSystem.DeleteFile(RutaLocal(a_Files(I))) : Catch ex As Exception : End Try
            Next
            ' After each reset it takes sixteen calls to trigger the check, because only a value
            ' above 15 runs it and sets the counter back to 0. The counter sits inside the Try, so
            ' a run that throws earlier does not advance it.
            ContadorResultados = ContadorResultados + 1
            If ContadorResultados > 15 Then
                ComprobarSiPartidosMuchoTiempoSinActualizarResultadosMySql(odbcMysqlTmp)
                ContadorResultados = 0
            End If
        Catch ex As Exception
            ' Any exception from listing, parsing or the periodic check ends here. It is logged
            ' and mailed under a database-opening message whatever its real cause.
            WriteLogTenis("Error abriendo base. Err: " & ex.ToString)
            GuardarComoCorreoTenis("Tenis Importer: Error Abriendo base de datos", " Comprueba todo. Si se repite continuamente avisa y trata de actualizar resultados manualmente.  Error Abriendo base de datos: " & ex.ToString, 50001)
        End Try


        ' The counter is reset to 0 each time it reaches 2, so generation runs on every second
        ' call after a reset. It sits outside the Try, so it still happens after an import error.
        ContadorTiempo = ContadorTiempo + 1
        If ContadorTiempo = 2 Then
            ContadorTiempo = 0
            ' The "CND" list is passed and cleared only when bGenerarCR3 is set.
            ' CargarFicheroPartido sets that flag whenever a match's sets reached
            ' ActualizarEstadoPartidoMySql since the last generation; until then
            ' sGenerarCalendarioDirecto keeps accumulating ids.
            If bGenerarCR3 = True Then
                bGenerarCR3 = False
                GenerarCalendarios(odbcMysqlTmp, sGenerarCalendarioDirecto, "CND")
                sGenerarCalendarioDirecto = ""

            End If

            ' The "CAL" list is handed over on every second call, empty or not, and cleared
            ' afterwards. AnadirCompeticionGenerarCalendario refills it as rows change.
            GenerarCalendarios(odbcMysqlTmp, sGenerarCalendario, "CAL")
            sGenerarCalendario = ""
        End If

        WriteLogTenis("Fin proceso ImportarFicherosTenis")

    End Sub


    '----------------------------------------------------------------------------------------
    '   carga el fichero XML de los partidos y actualiza los resultados que corresponde
    '----------------------------------------------------------------------------------------
    Public Function CargarFicheroPartido(ByVal odbcMysqlTmp As OdbcConnection, ByVal szFileXmlPartido As String) As Integer
        ' Returns 0 when the match was processed, including when no phase was found for its round
        ' or when the sets failed to parse. Failures return 10 if the XML cannot be loaded, 20
        ' when neither side has players, 30 when no calendar row could be linked, 40 when strCompe
        ' has no competition id, and 50 on any other exception.
        Dim fReturn, NumeroEventos, Y, cNRonda, cSetJuego, cNJugador As Short
        Dim X As Integer
        Dim rEventos As DataRow
        Dim Evento, sz As String
        Dim Mensaje As String = ""
        Dim i As Integer = 0
        Dim szAux As String

        ' FechaHora is a module-wide local-time stamp in the form yyyyMMdd-HHmmss, taken at the
        ' start of each file; a time of 09:05:03 ends in "-090503".
        FechaHora = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) + String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) + String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
        FechaHora = FechaHora + "-" + String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) + _
                                          String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) + _
                                          String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)

        Maquina = My.Computer.Name
        ' usrTenis tags the rows this file writes. AnadirJugadorMySql stores it as usrAlta and
        ' usrModif of new players, and CasarJugadoresMySql stores it as UsrModif when a start time
        ' changes. Each file gets a fresh stamp.
        usrTenis = My.Computer.Name + "-IMP-TENIS-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
        ' Must run before parsing. Many fields below are assigned only when their attribute is
        ' present, so without the reset, values from the previous file would survive into this
        ' one.
        ResetStrPartido()

        Mensaje = "Va procesar el archivo: " + Trim(szFileXmlPartido)

        Try
            XmlFileEv = New XmlDocument
            ' On a load error the method returns 10 and leaves the error text in MensajeError;
            ' nothing has been written to the database yet.
            XmlFileEv.Load(RutaLocal(szFileXmlPartido))
        Catch ex As Exception
            Mensaje = "Error cargando el archivo: " & szFileXmlPartido & ". Err: " & ex.ToString
            WriteLogTenis("Error, CargarFicheroPartido, Err: " + ex.ToString())
            Mensaje = "Error cargando el archivo: " & szFileXmlPartido & ". Err: " & Err.Description
            Mensaje = "Error, no procesado. Error en la carga"
            MensajeError = "It is not possible to download the file: " & szFileXmlPartido & ". Err: " & ex.ToString
            Return 10
        End Try


        Try

            Select Case TenisTipoFeed
                Case 1
                    XmlEvents = XmlFileEv.SelectNodes("abelsoninfo_feed/tournament")
                Case 2
                    XmlEvents = XmlFileEv.SelectNodes("statsperform_feed/tournament")
            End Select


        Catch ex As Exception

        End Try

        Dim Estado As String

        Try

            ' TenisTipoFeed picks the root element name, and type 1 and type 2 files share the
            ' same tree below it.
            Select Case TenisTipoFeed
                Case 1
                    XmlEvents = XmlFileEv.SelectNodes("abelsoninfo_feed/tournament/competition")
                Case 2
                    XmlEvents = XmlFileEv.SelectNodes("statsperform_feed/tournament/competition")
            End Select

            NumeroEventos = XmlEvents.Count
            ' Single / Doubles / Team /null
            Dim sTmp As String = Trim(XmlEvents.Item(0).SelectSingleNode("@type").Value)
            ' SINGLES gives category 1. DOUBLES, team and any other value fall into category 2,
            ' the doubles path in CasarEquipoJugador and CasarJugadoresMySql.
            Select Case UCase(sTmp)
                Case "SINGLES" : strPartido.iCat = 1
                Case "DOUBLES" : strPartido.iCat = 2
                Case Else : strPartido.iCat = 2
            End Select




            ' The match is handled only when strCompe already holds a positive competition id.
            ' Otherwise nothing beyond the type is read and the method returns 40.
            If strCompe.idCmpGeca > 0 Then
                ' ChildNodes returns every child node, so the round number is read from the first
                ' child of the competition, expected to be its first round element. CShort throws
                ' on a non-numeric value.
                XmlRound = XmlEvents(0).ChildNodes
                NumeroEventos = XmlRound.Count
                If NumeroEventos <> 0 Then
                    strPartido.iRound = CShort(Trim(XmlRound.Item(0).SelectSingleNode("@number").Value))
                Else

                End If
                XmlRound = Nothing

                ' The XPath searches every round of the first competition, but only item 0 is
                ' used, so each file is handled as one match. With no match node, Item(0) is
                ' Nothing and the next line throws, ending in 50.
                XmlTor = XmlEvents(0).SelectNodes("round/match")
                NumeroEventos = XmlTor.Count
                ' Status text maps onto End_Partido values 0, 1, 7 and 8: not started, in play,
                ' finished and stopped. Any other status keeps the reset value NoComenzado_0, so
                ' an unknown status reads as a match not yet started.
                Estado = Trim(XmlTor.Item(0).SelectSingleNode("@status").Value)
                ' Not Started / In Play /ended/ destopped
                Select Case UCase(Estado)
                    Case "NOT STARTED" : strPartido.Estado = 0
                    Case "IN PLAY" : strPartido.Estado = 1
                    Case "FINISHED" : strPartido.Estado = 7
                    Case "STOPPED" : strPartido.Estado = 8
                End Select


                ' Kept as raw attribute text. FechaEspanola and GetFechaUTC parse it later with
                ' CDate, so an unparseable value only fails there.
                strPartido.StartTime = Trim(XmlTor.Item(0).SelectSingleNode("@start_time").Value)
                ' The feed match id is the key stamped into Calendario.idCalElvitra;
                ' CheckIfPartidoCasadoMySql finds the row by it on later files.
                strPartido.idPartidoElvitra = CInt(Trim(XmlTor.Item(0).SelectSingleNode("@id").Value))

                Try
                    XmlEntry = XmlTor(0).ChildNodes
                    NumeroEventos = XmlEntry.Count
                    For X = 0 To NumeroEventos - 1
                        If XmlEntry.Item(X).Name = "first_entry" Then
                            ' Each id and draw position has its own handler. A missing or
                            ' non-numeric one is stored as Nothing (0) without stopping the scan,
                            ' and a draw position of 0 is what
                            ' GetOrdenPartidoUtilizandoIdsJugadores treats as absent.
                            Try : strPartido.IdEntryJ1 = CInt(Trim(XmlEntry.Item(X).SelectSingleNode("@id").Value)) : Catch ex As Exception : strPartido.IdEntryJ1 = Nothing : End Try
                            Try
                                strPartido.iDrawPosition1 = CShort(Trim(XmlEntry.Item(X).SelectSingleNode("@draw_position").Value))
                            Catch ex As Exception
                                strPartido.iDrawPosition1 = Nothing
                            End Try

                        End If
                        If XmlEntry.Item(X).Name = "second_entry" Then
                            Try : strPartido.IdEntryJ2 = CInt(Trim(XmlEntry.Item(X).SelectSingleNode("@id").Value)) : Catch ex As Exception : strPartido.IdEntryJ2 = Nothing : End Try
                            Try
                                strPartido.iDrawPosition2 = CShort(Trim(XmlEntry.Item(X).SelectSingleNode("@draw_position").Value))
                            Catch ex As Exception
                                strPartido.iDrawPosition2 = Nothing
                            End Try
                        End If


                        If XmlEntry.Item(X).Name = "score" Then
                            ' Server and result type are read without guards. A score node lacking
                            ' either attribute throws, and the catch below ends the child scan, so
                            ' idWin and NSets keep their reset values.
                            strPartido.idSirviendo = Trim(XmlEntry.Item(X).SelectSingleNode("@current_server_id").Value)
                            strPartido.TipoResul = Trim(XmlEntry.Item(X).SelectSingleNode("@result_type").Value)
                            szAux = Trim(XmlEntry.Item(X).SelectSingleNode("@winning_entry_id").Value)
                            ' Winner and set count are stored only when numeric, so an empty
                            ' attribute leaves idWin and NSets at Nothing (0).
                            If IsNumeric(szAux) Then strPartido.idWin = CInt(szAux)

                            szAux = Trim(XmlEntry.Item(X).SelectSingleNode("@number_of_sets").Value)
                            If IsNumeric(szAux) Then strPartido.NSets = CShort(szAux)

                        End If


                    Next X

                    XmlEntry = Nothing
                Catch ex As Exception
                    Mensaje = "Error procesando los primeros nodos, first_entry, second_entry, score. Err: " & ex.ToString
                    WriteLogTenis(Mensaje)
                End Try

                Try
                    ' Players of the first entry fill strJugador slots 0 and 1, and those of the
                    ' second entry fill slots 2 and 3; singles use only slots 0 and 2. The slot
                    ' number is the player node's position inside its entry.
                    XmlJug = XmlTor(0).SelectNodes("first_entry/player")
                    NumeroEventos = XmlJug.Count
                    If NumeroEventos <> 0 Then
                        For X = 0 To NumeroEventos - 1
                            strJugador(X).NidElvitra = CInt(Trim(XmlJug.Item(X).SelectSingleNode("@id").Value))
                            strJugador(X).NbCElvitra = Trim(XmlJug.Item(X).SelectSingleNode("@display_name").Value)
                            strJugador(X).NbElviTra = Trim(XmlJug.Item(X).SelectSingleNode("@first_name").Value)
                            strJugador(X).ApllElvitra = Trim(XmlJug.Item(X).SelectSingleNode("@last_name").Value)
                        Next

                        ' UN JUGADOR
                        If strPartido.iCat = 1 Then
                            ' A side's feed id is the player id for singles and the entry id for
                            ' any other category.
                            strPartido.idEq1Elvitra = strJugador(0).NidElvitra
                        Else
                            ' DOBLE
                            strPartido.idEq1Elvitra = strPartido.IdEntryJ1
                        End If
                    Else
                        ' -1000 marks a side with no player node; the test further down looks for
                        ' negative ids on both sides.
                        strPartido.idEq1Elvitra = -1000
                    End If
                    XmlJug = Nothing
                Catch ex As Exception
                    Mensaje = "No Existe nodo de 1º jugador, archivo:" & szFileXmlPartido
                    strPartido.idEq1Elvitra = -1000
                End Try

                Try
                    XmlJug = XmlTor(0).SelectNodes("second_entry/player")
                    NumeroEventos = XmlJug.Count
                    If NumeroEventos <> 0 Then
                        For X = 0 To NumeroEventos - 1
                            strJugador(X + 2).NidElvitra = CInt(Trim(XmlJug.Item(X).SelectSingleNode("@id").Value))
                            strJugador(X + 2).NbCElvitra = Trim(XmlJug.Item(X).SelectSingleNode("@display_name").Value)
                            strJugador(X + 2).NbElviTra = Trim(XmlJug.Item(X).SelectSingleNode("@first_name").Value)
                            strJugador(X + 2).ApllElvitra = Trim(XmlJug.Item(X).SelectSingleNode("@last_name").Value)
                        Next

                        ' UN JUGADOR
                        If strPartido.iCat = 1 Then
                            strPartido.idEq2Elvitra = strJugador(2).NidElvitra
                        Else
                            ' DOBLE
                            strPartido.idEq2Elvitra = strPartido.IdEntryJ2
                        End If
                    Else
                        strPartido.idEq2Elvitra = -1000
                    End If

                    XmlJug = Nothing
                Catch ex As Exception
                    Mensaje = "No Existe nodo de 2º jugador, archivo:" & szFileXmlPartido
                    strPartido.idEq2Elvitra = -1000
                End Try

                ' Both sides must be missing for the method to stop with 20. A match with one
                ' known side goes on, which is how byes reach CasarJugadoresMySql.
                If strPartido.idEq1Elvitra < 0 And strPartido.idEq2Elvitra < 0 Then
                    Mensaje = "No hay jugadores aun y no puedo casar el partido, archivo:" & szFileXmlPartido
                    XmlJug = Nothing
                    XmlTor = Nothing
                    XmlEvents = Nothing
                    Return 20
                End If


                ' Comprobar si el partido ya esta casado 
                strPartido.idPartidoGS = CheckIfPartidoCasadoMySql(odbcMysqlTmp, strCompe.idCmpGeca, strPartido.idPartidoElvitra, strPartido.iDrawPosition1, strPartido.iDrawPosition2, strPartido.iRound)

                ' With -1 no players were resolved. Control still falls through to the set parsing
                ' below, which calls ActualizarEstadoPartidoMySql with idPartidoGS = -1.
                If strPartido.idPartidoGS = -1 Then ' partido sin fase conocida en Geca
                    WriteLogTenis("partido sin fase conocida en Geca")

                Else

                    ' CasarJugadoresMySql writes the players and start time into the linked row
                    ' before the scores are applied, using the internal ids just resolved.
                    If strPartido.idPartidoGS <> 0 Then
                        CasarJugadoresMySql(odbcMysqlTmp)
                    Else
                        Mensaje = "No se ha podido casar el partido: CompeticionGS = " & Trim(CStr(strCompe.idCmpGeca)) & " - " & strCompe.Competicion + ", IdPartidoElvitra = " & Trim(CStr(strPartido.idPartidoElvitra)) + " Draw1 = " & Trim(CStr(strPartido.iDrawPosition1)) + ", Draw2 = " & Trim(CStr(strPartido.iDrawPosition2)) + ", Ronda = " + Trim(CStr(strPartido.iRound))
                        Mensaje = Mensaje + ", Jugador-1: " + strJugador(0).NbCElvitra
                        If Trim(strJugador(1).NbCElvitra) <> "" Then Mensaje = Mensaje + " - " + strJugador(1).NbCElvitra
                        Mensaje = Mensaje + ", Jugador-2: " + strJugador(2).NbCElvitra
                        If Trim(strJugador(3).NbCElvitra) <> "" Then Mensaje = Mensaje + " - " + strJugador(3).NbCElvitra
                        Mensaje = Mensaje + vbCrLf + vbCrLf + "Casa el partido en nuestro calendario el partido correspondiente utilizando el IdPartidoElvitra proporcionado."
                        Mensaje = Mensaje + vbCrLf + vbCrLf + "Posiblemante el CUADRO DEL TORNEO NO ESTE GENERADO o ESTA MAL HECHO."
                        XmlJug = Nothing
                        XmlTor = Nothing
                        XmlEvents = Nothing
                        ' No scores are written for an unlinked match.
                        Return 30
                    End If

                    XmlJug = Nothing
                End If

                Try
                    ' Set numbers are 1-based and map to strSets(number - 1), so a number of 0 or
                    ' one beyond the array's upper bound throws. A missing games or tie-break
                    ' attribute also throws, and either case skips ActualizarEstadoPartidoMySql
                    ' for this file.
                    XmlJug = XmlTor(0).SelectNodes("score/set")
                    NumeroEventos = XmlJug.Count
                    For X = 0 To NumeroEventos - 1
                        cSetJuego = CShort(Trim(XmlJug.Item(X).SelectSingleNode("@number").Value))


                        ' A set counts as finished (state 7) only when it names a winning entry.
                        ' ActualizaResultado_y_Mas_MySql counts set wins from these.
                        strSets((cSetJuego - 1)).sEntryWin = Trim(XmlJug.Item(X).SelectSingleNode("@winning_entry_id").Value)
                        If strSets((cSetJuego - 1)).sEntryWin <> "" Then strSets((cSetJuego - 1)).Estado = 7

                        strSets((cSetJuego - 1)).TB2 = Trim(XmlJug.Item(X).SelectSingleNode("@second_entry_tie_break_score").Value)
                        strSets((cSetJuego - 1)).TB1 = Trim(XmlJug.Item(X).SelectSingleNode("@first_entry_tie_break_score").Value)
                        strSets((cSetJuego - 1)).M2 = Trim(XmlJug.Item(X).SelectSingleNode("@second_entry_games").Value)
                        strSets((cSetJuego - 1)).M1 = Trim(XmlJug.Item(X).SelectSingleNode("@first_entry_games").Value)

                    Next
                    ' Reached only when every set parsed. NProcesados and bGenerarCR3 then record
                    ' that scores were handled, and the flag enables "CND" generation on the next
                    ' even run.
                    ActualizarEstadoPartidoMySql(odbcMysqlTmp)
                    NProcesados = NProcesados + 1
                    bGenerarCR3 = True
                Catch ex As Exception
                    Mensaje = "ERROR: No tiene nodo score/set. " & szFileXmlPartido
                    ' A set-parsing failure is not reported upward; the method still returns 0.
                    strPartido.idEq1Elvitra = Nothing
                End Try
                Mensaje = "Fin de proceso del archivo: " & szFileXmlPartido
            Else
                ' Assigning the function name makes 40 the value returned when the method ends.
                CargarFicheroPartido = 40

            End If


            XmlEvents = Nothing
            XmlFileEv = Nothing

        Catch ex As Exception

            WriteLogTenis("Error, CargarFicheroPartido, Fichero: " + szFileXmlPartido + ". Err: " + ex.ToString())
            ' Any other exception, such as a missing node or attribute, ends here with 50. The XML
            ' fields keep whatever they held.
            Return 50
        End Try


    End Function

    ''' <summary>
    ''' Clears all per-match state before a file is parsed. Ids that later code tests with &gt; 0
    ''' get -100 so they read as unresolved, and name and set fields get empty strings, which the
    ''' set and result code treats as absent. It covers set slots 0 to 4 and player slots 0 to 3,
    ''' the ranges the parser and writers use.
    ''' </summary>
    Public Sub ResetStrPartido()
        Dim I As Short

        strPartido.Estado = End_Partido.NoComenzado_0
        ' The string "0" converts to category 0, which is neither singles (1) nor doubles (2).
        strPartido.iCat = "0"
        strPartido.idEq1Elvitra = Nothing
        strPartido.idEq2Elvitra = Nothing
        ' idPartidoGS stays -100 if the file stops before a row is linked.
        strPartido.idPartidoGS = -100
        strPartido.idPartidoElvitra = -100
        strPartido.iDrawPosition1 = Nothing
        strPartido.iDrawPosition2 = Nothing
        strPartido.iRound = Nothing
        strPartido.NbJug1 = ""
        strPartido.NbJug2 = ""
        strPartido.StartTime = ""
        strPartido.idEq1Gs = -100
        strPartido.idEq2Gs = -100
        strPartido.PaisJ1 = ""
        strPartido.PaisJ2 = ""
        strPartido.NSets = Nothing
        strPartido.idSirviendo = ""
        strPartido.TipoResul = ""
        strPartido.idWin = Nothing
        strPartido.IdEntryJ1 = Nothing
        strPartido.IdEntryJ2 = Nothing
        strPartido.codFase = Nothing
        strPartido.Jornada = Nothing

        For I = 0 To 4
            strSets(I).sEntryWin = ""
            strSets(I).M1 = ""
            strSets(I).M2 = ""
            strSets(I).TB1 = ""
            strSets(I).TB2 = ""
            strSets(I).Estado = Nothing
        Next


        For I = 0 To 3
            strJugador(I).NbCElvitra = ""
            strJugador(I).NbElviTra = ""
            strJugador(I).ApllElvitra = ""
            ' -100 in NidElvitra and NidGs marks a slot with no feed player and no internal
            ' player. The > 0 tests in CasarJugadoresMySql and the digit joining in
            ' FormarIdDeDobles rely on it.
            strJugador(I).NidElvitra = -100
            strJugador(I).NidGs = -100
            strJugador(I).NbGs = ""
            strJugador(I).Pais = ""
        Next

    End Sub

    ''' <summary>
    ''' Keeps the date part before the first "T" and strips its hyphens, so "yyyy-mm-ddThh:mm:ss"
    ''' gives "yyyymmdd". Without a "T" the result is an empty string.
    ''' </summary>
    Public Function GetFecha(ByVal szTime As String) As String
        Dim iPos As Short
        Dim szFinal As String = ""

        iPos = CShort(InStr(szTime, "T"))
        If iPos > 0 Then
            szFinal = Mid(szTime, 1, iPos - 1)
        End If
        szFinal = Replace(szFinal, "-", "")
        Return szFinal
    End Function

    ''' <summary>
    ''' Takes the text after the first "T". When a "+" offset follows, it keeps only the first five
    ''' characters, hh:mm, and then drops the colons. "…Thh:mm:ss+hh:mm" gives "hhmm", while
    ''' "…Thh:mm:ssZ" or a "-" offset keeps the rest, as in "hhmmssZ". No "T" gives "".
    ''' </summary>
    Public Function GetHora(ByVal szTime As String) As String
        Dim iPos, iPos2 As Short
        Dim szFinal As String = ""

        iPos = CShort(InStr(szTime, "T"))
        If iPos > 0 Then
            szFinal = Mid(szTime, iPos + 1)
            iPos2 = CShort(InStr(szFinal, "+"))
            If iPos2 <> 0 Then szFinal = Mid(szFinal, 1, 5)

        End If
        szFinal = Replace(szFinal, ":", "")
        Return szFinal
    End Function

    ''' <summary>
    ''' Parses with CDate, so the accepted format follows the current culture and a bad string
    ''' throws. ToUniversalTime treats a value of unspecified kind as local time, and the result is
    ''' formatted yyyy-MM-ddTHH:mm:ss. CasarJugadoresMySql compares this text with the row's
    ''' FechaUTC.
    ''' </summary>
    Public Function GetFechaUTC(ByVal szTime As String) As String
        Dim dateValue As Date = CDate(szTime)
        Dim lyyyy, lMonth, lDay, lHora, lMin, lSec As Short
        Dim Salida, szFecha As String

        lyyyy = dateValue.ToUniversalTime.Year
        lMonth = dateValue.ToUniversalTime.Month
        lDay = dateValue.ToUniversalTime.Day
        lHora = dateValue.ToUniversalTime.Hour
        lMin = dateValue.ToUniversalTime.Minute
        lSec = dateValue.ToUniversalTime.Second


        szFecha = String.Format("{0:0000}", lyyyy) + "-" + String.Format("{0:00}", lMonth) + "-" + String.Format("{0:00}", lDay)
        Salida = szFecha + "T" + String.Format("{0:00}", lHora) + ":" + String.Format("{0:00}", lMin) + ":" + String.Format("{0:00}", lSec)
        Return Salida

    End Function

    ''' <summary>
    ''' Keeps a comma-separated list of competition ids, each followed by a comma. An id is added
    ''' only when the list does not already hold that whole id.
    ''' </summary>
    Public Sub AnadirCompeticionGenerarCalendario(ByVal lCodC As Integer)
        Dim sz As String

        sz = Trim(CStr(lCodC))

        ' Both sides are wrapped in commas so only whole ids match. With the list "12,345,",
        ' adding 45 searches ",12,345," for ",45," and appends, giving "12,345,45,"; adding 345
        ' finds ",345," and changes nothing.
        If InStr("," & sGenerarCalendario, "," & sz & ",") = 0 Then
            sGenerarCalendario = sGenerarCalendario + sz + ","
        End If
    End Sub

    ''' <summary>
    ''' Same rule as AnadirCompeticionGenerarCalendario, for the list that ImportarFicherosTenis
    ''' passes with "CND".
    ''' </summary>
    Public Sub AnadirCompeticionGenerarCalendarioDirecto(ByVal lCodC As Integer)
        Dim sz As String

        sz = Trim(CStr(lCodC))

        If InStr("," & sGenerarCalendarioDirecto, "," & sz & ",") = 0 Then
            sGenerarCalendarioDirecto = sGenerarCalendarioDirecto + sz + ","
        End If
    End Sub
    ''' <summary>
    ''' Converts the start time to this machine's local time; ToLocalTime treats a value of
    ''' unspecified kind as UTC. FechaEspanola receives yyyyMMdd and HoraEspanola HHmm with seconds
    ''' dropped, so 18:30 local gives "1830". A string CDate cannot parse throws to the caller.
    ''' </summary>
    Public Sub FechaEspanola(ByVal FechaUTC As String, ByRef FechaEspanola As String, ByRef HoraEspanola As String)
        Dim dateValue As Date = CDate(FechaUTC)
        Dim lyyyy, lMonth, lDay, lHora, lMin, lSec As Short

        lyyyy = dateValue.ToLocalTime.Year
        lMonth = dateValue.ToLocalTime.Month
        lDay = dateValue.ToLocalTime.Day
        lHora = dateValue.ToLocalTime.Hour
        lMin = dateValue.ToLocalTime.Minute
        lSec = dateValue.ToLocalTime.Second

        FechaEspanola = String.Format("{0:0000}", lyyyy) + String.Format("{0:00}", lMonth) & String.Format("{0:00}", lDay)
        HoraEspanola = String.Format("{0:00}", lHora) + String.Format("{0:00}", lMin)

    End Sub
    ''' <summary>
    ''' Resolves one side's players to internal ids and copies the side's id, name, country and feed
    ''' id into strPartido. iCodLV 1 is the first entry (slots 0 and 1) and 2 the second (slots 2
    ''' and 3). Each player is first looked up by stored feed id, then by name, and only then
    ''' created. Exceptions are swallowed, so a failure leaves the side with its -100 reset values.
    ''' </summary>
    Public Sub CasarEquipoJugador(ByVal odbcMysqlTmp As OdbcConnection, ByVal iCodLV As Short)
        Dim idJugadorCasado As Short
        Dim nIdJugador, iIndice As Integer
        Dim szMensaje As String
        Dim szResto As String

        ' (1 - 1) * 2 = 0 and (2 - 1) * 2 = 2 give the first slot of each side.
        idJugadorCasado = (iCodLV - 1) * 2

        Try

            If strPartido.iCat = 2 Then
                ' Juegan dobles
                For I As Short = 0 To 1

                    If CheckIfJugadorCasadoMysql(odbcMysqlTmp, idJugadorCasado + I) = False Then
                        If CheckIfPosibleCasarloMySql(odbcMysqlTmp, idJugadorCasado + I) = False Then
                            ' For sport 212 an unknown doubles player is not created. A mail asks
                            ' for manual linking, and the slot keeps NidGs -100, so
                            ' FormarIdDeDobles then yields a team id that is not positive.
                            If strCompe.idDep <> 212 Then
                                nIdJugador = GetNidJugadorNuevoMySql(odbcMysqlTmp, strCompe.idDep)
                                AnadirJugadorMySql(odbcMysqlTmp, nIdJugador, idJugadorCasado + I)
                            Else
                                szResto = "Jugador IdElvitra = " & Trim(CStr(strJugador(idJugadorCasado + I).NidElvitra)) + ", Nombre: " & Trim(strJugador(idJugadorCasado + I).NbCElvitra) & "." & vbCrLf
                                szMensaje = szResto
                                szMensaje = szMensaje + "¡¡¡¡IMPORTANTE!!!!   Casa el correspondiente jugador(a) de Geca con el id de Elvitra y revisa que el partido este bien en el calendario."

                                GuardarComoCorreoTenis("OE_IMP_TENIS Tenis Mixto. No es posible casar un jugador/jugadora", szMensaje, 50001)
                            End If
                        End If
                    End If
                Next
                ' formar idEquipos de dobles
                If iCodLV = 1 Then
                    ' The team id is built from both players' internal ids, and the name joins the
                    ' two short names with " # ".
                    strPartido.idEq1Gs = FormarIdDeDobles(1)
                    strPartido.NbJug1 = strJugador(0).NbGs + " # " + strJugador(1).NbGs
                    ' A country code shorter than three characters gets exactly one trailing
                    ' space, so "ITA" and "ES" give "ITAES ". An empty code becomes a single
                    ' space.
                    If Len(strJugador(0).Pais) < 3 Then strJugador(0).Pais = strJugador(0).Pais + " "
                    If Len(strJugador(1).Pais) < 3 Then strJugador(1).Pais = strJugador(1).Pais + " "
                    strPartido.PaisJ1 = strJugador(0).Pais + strJugador(1).Pais
                    strPartido.idEq1Elvitra = strPartido.IdEntryJ1
                Else
                    strPartido.idEq2Gs = FormarIdDeDobles(2)
                    strPartido.NbJug2 = strJugador(2).NbGs + " # " + strJugador(3).NbGs
                    If Len(strJugador(2).Pais) < 3 Then strJugador(2).Pais = strJugador(2).Pais + " "
                    If Len(strJugador(3).Pais) < 3 Then strJugador(3).Pais = strJugador(3).Pais + " "
                    strPartido.PaisJ2 = strJugador(2).Pais + strJugador(3).Pais
                    strPartido.idEq2Elvitra = strPartido.IdEntryJ2
                End If


            Else

                ' Singles resolve only slot 0 or slot 2. An unknown player is created here for any
                ' sport, without the sport 212 exception of the doubles branch.
                If CheckIfJugadorCasadoMysql(odbcMysqlTmp, idJugadorCasado) = False Then


                    If CheckIfPosibleCasarloMySql(odbcMysqlTmp, idJugadorCasado) = False Then
                        nIdJugador = GetNidJugadorNuevoMySql(odbcMysqlTmp, strCompe.idDep)
                        AnadirJugadorMySql(odbcMysqlTmp, nIdJugador, idJugadorCasado)
                    End If

                End If
                ' For singles the side id is the player's internal id, and the side's feed id is
                ' reset to the player's feed id.
                If iCodLV = 1 Then
                    strPartido.idEq1Gs = strJugador(0).NidGs
                    strPartido.NbJug1 = strJugador(0).NbGs
                    strPartido.PaisJ1 = strJugador(0).Pais
                    strPartido.idEq1Elvitra = strJugador(0).NidElvitra
                Else
                    strPartido.idEq2Gs = strJugador(2).NidGs
                    strPartido.NbJug2 = strJugador(2).NbGs
                    strPartido.PaisJ2 = strJugador(2).Pais
                    strPartido.idEq2Elvitra = strJugador(2).NidElvitra
                End If
            End If



        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Builds a doubles team id by joining the last five digits or fewer of each player's NidGs.
    ''' For example, 1234 and 567890 give "1234" &amp; "67890" = 123467890. Text that is not numeric
    ''' gives 0, and a ten-digit result above Integer.MaxValue makes CInt throw into
    ''' CasarEquipoJugador's handler.
    ''' </summary>
    Public Function FormarIdDeDobles(ByVal iCodLV As Short) As Integer
        Dim i, iJ, iIndice As Short
        Dim szSalida, sz As String
        Dim iResul As Integer

        If iCodLV = 1 Then iIndice = 0 Else iIndice = 2
        szSalida = ""
        For i = 0 To 1
            sz = Trim(CStr(strJugador(iIndice + i).NidGs))
            iJ = Len(sz)
            If iJ > 5 Then iJ = 5
            szSalida = szSalida & Mid(sz, Len(sz) - iJ + 1)
        Next
        ' An unresolved player keeps NidGs -100, whose minus sign enters the text. -100 with 2345
        ' gives "-1002345", which is numeric and negative, while two unresolved players give
        ' "-100-100", which is not numeric and so 0; either way the id is not positive.
        If IsNumeric(szSalida) Then
            iResul = CInt(szSalida)
        Else
            iResul = 0
        End If

        Return iResul

    End Function


    ''' <summary>
    ''' Reports whether the feed's set scores differ from the Calendario row for any of sets 1 to 5,
    ''' comparing games (RESL, RESV) and tie-breaks (RtbL, RtbV). Only feed values that are present
    ''' are compared: a present value against a NULL column counts as a change, while an empty feed
    ''' value never does. A non-numeric feed value makes CShort throw to the caller.
    ''' </summary>
    Public Function CheckIfResultadoHaCambiado(ByVal rRow As DataRow) As Boolean

        Dim bHaCambiado As Boolean = False

        For I As Short = 1 To 5

            If Trim(strSets(I - 1).M1) <> "" Then

                If IsDBNull(rRow.Item("RESL" + Trim(CStr(I)))) = False Then
                    ' The column value is compared late-bound with the Short, so a stored 6 and a
                    ' feed "6" are equal.
                    If rRow.Item("RESL" + Trim(CStr(I))) <> CShort(strSets(I - 1).M1) Then
                        bHaCambiado = True
                    End If
                Else
                    bHaCambiado = True
                End If
            End If

            If Trim(strSets(I - 1).M2) <> "" Then
                If IsDBNull(rRow.Item("RESV" + Trim(CStr(I)))) = False Then
                    If rRow.Item("RESV" + Trim(CStr(I))) <> CShort(strSets(I - 1).M2) Then
                        bHaCambiado = True
                    End If
                Else
                    bHaCambiado = True
                End If

            End If

            If Trim(strSets(I - 1).TB1) <> "" Then

                If IsDBNull(rRow.Item("RtbL" + Trim(CStr(I)))) = False Then
                    If rRow.Item("RtbL" + Trim(CStr(I))) <> CShort(strSets(I - 1).TB1) Then
                        bHaCambiado = True
                    End If
                Else
                    bHaCambiado = True
                End If
            Else

            End If

            If Trim(strSets(I - 1).TB2) <> "" Then

                If IsDBNull(rRow.Item("RtbV" + Trim(CStr(I)))) = False Then
                    If rRow.Item("RtbV" + Trim(CStr(I))) <> CShort(strSets(I - 1).TB2) Then
                        bHaCambiado = True
                    End If
                Else
                    bHaCambiado = True
                End If
            Else

            End If

        Next I


        Return bHaCambiado
    End Function

    ''' <summary>
    ''' Inserts a player with id idJugadorNuevo for the competition's sport, built from slot indice
    ''' of strJugador, and copies the new id and name back into that slot. If a row with that id
    ''' already exists, nothing is inserted, the slot is not updated and False is returned. True
    ''' means a row was added and a mail was requested to complete its data.
    ''' </summary>
    Public Function AnadirJugadorMySql(ByVal odbcMysqlTmp As OdbcConnection, ByVal idJugadorNuevo As Integer, ByVal indice As Short) As Boolean
        Dim sqlConsulta As String
        Dim mySqlCommand As System.Data.Odbc.OdbcCommand
        Dim mySqldata_Adapter As OdbcDataAdapter
        Dim data_Table As DataTable
        Dim idEquipo As Integer
        Dim AltaBajaWeb, Apll, szFinal As String

        Dim bAnadidoJugador As Boolean = False

        ' The id comes from GetNidJugadorNuevoMySql as MAX + 1; this check stops the insert if a
        ' row already holds it.
        sqlConsulta = "SELECT * FROM Jugadores WHERE idJugador = " + Trim(CStr(idJugadorNuevo)) + " AND idDeporte = " + Trim(CStr(strCompe.idDep))


        data_Table = New DataTable()
        Try
            mySqldata_Adapter = New OdbcDataAdapter(sqlConsulta, odbcMysqlTmp)
            mySqldata_Adapter.Fill(data_Table)
            mySqldata_Adapter.Dispose()
        Catch ex As Exception
            WriteLogTenis("Error, AnadirJugadorMySql, Err: " + ex.ToString)
            Return bAnadidoJugador
        End Try
        mySqldata_Adapter = Nothing
        If data_Table.Rows.Count = 0 Then
            sqlConsulta = "INSERT INTO Jugadores ("
            sqlConsulta = sqlConsulta + "idJugador"
            sqlConsulta = sqlConsulta + ",idDeporte"
            sqlConsulta = sqlConsulta + ",idEquipo"
            sqlConsulta = sqlConsulta + ",nbJugador"
            sqlConsulta = sqlConsulta + ",ncJugador"
            sqlConsulta = sqlConsulta + ",abrJugador"
            sqlConsulta = sqlConsulta + ",FechaNac"
            sqlConsulta = sqlConsulta + ",Dorsal"
            sqlConsulta = sqlConsulta + ",Pais"
            sqlConsulta = sqlConsulta + ",Altura"
            sqlConsulta = sqlConsulta + ",Peso"
            sqlConsulta = sqlConsulta + ",Comunitario"
            sqlConsulta = sqlConsulta + ",usrAlta"
            sqlConsulta = sqlConsulta + ",usrModif"
            sqlConsulta = sqlConsulta + ",idJugadorWeb"
            sqlConsulta = sqlConsulta + ",PaisNac"
            sqlConsulta = sqlConsulta + ",IdConcepto5"
            sqlConsulta = sqlConsulta + ",IdConcepto6"
            sqlConsulta = sqlConsulta + ",usrBaja"

            ' The feed player id goes into idJugadorElvitra for type 1 and idJugadorGsm for type
            ' 2. These are the columns CheckIfJugadorCasadoMysql searches, so the next file finds
            ' this player directly.
            Select Case TenisTipoFeed
                Case 1
                    sqlConsulta = sqlConsulta + ",idJugadorElvitra"
                Case 2
                    sqlConsulta = sqlConsulta + ",idJugadorGsm"
            End Select

            sqlConsulta = sqlConsulta + ")  VALUES ("
            sqlConsulta = sqlConsulta + Trim(CStr(idJugadorNuevo))
            sqlConsulta = sqlConsulta + "," + Trim(CStr(strCompe.idDep))
            sqlConsulta = sqlConsulta + ",0"
            ' The display name fills both name columns, with single quotes doubled for the SQL
            ' literal. The short name below is the first three characters of the last name.
            sqlConsulta = sqlConsulta + ",'" + Replace(Trim(strJugador(indice).NbCElvitra), "'", "''") + "'"
            sqlConsulta = sqlConsulta + ",'" + Replace(Trim(strJugador(indice).NbCElvitra), "'", "''") + "'"
            Try
                szFinal = Replace(Trim(Mid(strJugador(indice).ApllElvitra, 1, 3)), "'", "''")
            Catch ex As Exception
                szFinal = ""
            End Try

            sqlConsulta = sqlConsulta + ",'" + szFinal + "'"


            ' Placeholder values fill the remaining columns; the mail below asks for the player's
            ' data to be completed.
            sqlConsulta = sqlConsulta + ",'9999'" 'fECHAnac
            sqlConsulta = sqlConsulta + ",0" 'Dorsal
            sqlConsulta = sqlConsulta + ",'ZZZ'" 'Pais
            sqlConsulta = sqlConsulta + ",0" 'Altura
            sqlConsulta = sqlConsulta + ",0" 'Peso
            sqlConsulta = sqlConsulta + ",0" 'Comunitario
            sqlConsulta = sqlConsulta + ",'" + Trim(usrTenis) + "'" 'usrAlta
            sqlConsulta = sqlConsulta + ",'" + Trim(usrTenis) + "'" 'usrModif
            sqlConsulta = sqlConsulta + ",''" 'idjugadorWeb
            sqlConsulta = sqlConsulta + ",''" 'PaisNac
            sqlConsulta = sqlConsulta + ",0" 'Concepto5
            sqlConsulta = sqlConsulta + ",0" 'Concepto6
            sqlConsulta = sqlConsulta + ",''" 'usrBaja
            sqlConsulta = sqlConsulta + "," + Trim(CStr(strJugador(indice).NidElvitra))
            sqlConsulta = sqlConsulta + ")"

            Try
                mySqlCommand = New OdbcCommand(sqlConsulta, odbcMysqlTmp)
                mySqlCommand.ExecuteNonQuery()
            Catch ex As Exception
                WriteLogTenis("Error, AnadirJugadorMySql, Err: " + ex.ToString)
                Return bAnadidoJugador
            End Try
            mySqlCommand = Nothing
            ' hay que hacer el update
            strJugador(indice).NidGs = idJugadorNuevo
            strJugador(indice).NbGs = Trim(strJugador(indice).NbCElvitra)
            strJugador(indice).Pais = ""
            WriteLogTenis("Jugador Dado de alta (Mysql): NIDJugador = " + Trim(CStr(idJugadorNuevo)) + ", Jugador = " & Trim(strJugador(indice).NbCElvitra) & ", idElvitra = " & Trim(CStr(strJugador(indice).NidElvitra)))

            AltaBajaWeb = ""
            Select Case TenisTipoFeed
                Case 1
                    AltaBajaWeb = "Jugador alta: IdGeca = " & Trim(CStr(idJugadorNuevo)) + ", IdElvitra = " & Trim(CStr(strJugador(indice).NidElvitra)) + ", Nombre: " & Trim(strJugador(indice).NbCElvitra) + ", abrNombre: " & Trim(strJugador(indice).ApllElvitra)
                Case 2
                    AltaBajaWeb = "Jugador alta: IdGeca = " & Trim(CStr(idJugadorNuevo)) + ", IdGsm = " & Trim(CStr(strJugador(indice).NidElvitra)) + ", Nombre: " & Trim(strJugador(indice).NbCElvitra) + ", abrNombre: " & Trim(strJugador(indice).ApllElvitra)
            End Select


            GuardarComoCorreoTenis("Tenis Importer: Alta de jugador/jugadora (MySql)", "Completa sus datos y comprueba, en el calendario del torneo que se esta  jugando, que el jugador(a) tiene el Pais correcto. : " & AltaBajaWeb, 50001)

            bAnadidoJugador = True
        End If
        data_Table = Nothing

        Return bAnadidoJugador
    End Function

    ''' <summary>
    ''' Loads the linked Calendario row. The row's previous state and CheckIfResultadoHaCambiado
    ''' decide whether ActualizaResultado_y_Mas_MySql rewrites state and scores. A state change then
    ''' queues the competition on both generation lists, and a score change queues it on the direct
    ''' list. If the row is not found nothing happens, and errors are logged, not thrown.
    ''' </summary>
    Public Sub ActualizarEstadoPartidoMySql(ByVal odbcMysqlTmp As OdbcConnection)
        Dim sqlResul, sqlConsulta As String
        Dim mySqlCommand As System.Data.Odbc.OdbcCommand
        Dim mySqldata_Adapter As OdbcDataAdapter
        Dim data_Table As DataTable
        Dim sTextoWEb, sHoraActual As String
        Dim HoraUTC, Resul1, Resul2 As String
        Dim bResultadoHaCambiado As Boolean

        ' hay que hacer el update en calendario
        Dim sNumJugLocWeb, sClfWeb, sTextoEstado, sNumSetWeb, sNumJugVisWeb, sSirviendoWeb As String
        Dim EstadoAnt As Short
        Dim sAltaBajaWeb, sTmp1, sTmp As String
        Dim FechaFinUTC As String
        Dim actualizado As Short

        Try

            sqlConsulta = "SELECT * FROM Calendario"
            sqlConsulta = sqlConsulta + "   WHERE idCompe = " + Trim(CStr(strCompe.idCmpGeca))
            sqlConsulta = sqlConsulta + "   AND idCal  = " + Trim(CStr(strPartido.idPartidoGS))

            data_Table = New DataTable()

            Try
                mySqldata_Adapter = New OdbcDataAdapter(sqlConsulta, odbcMysqlTmp)
                mySqldata_Adapter.Fill(data_Table)
                mySqldata_Adapter.Dispose()
            Catch ex As Exception
                WriteLogTenis("ActualizarEstadoPartidoMySql: SQL sentence " & sqlConsulta & ". ERR: " & ex.ToString)
                Exit Sub
            End Try
            mySqldata_Adapter = Nothing
            If data_Table.Rows.Count > 0 Then
                ' The stored idEstado is the previous state; a NULL there throws and is logged by
                ' the outer handler.
                EstadoAnt = data_Table.Rows(0).Item("idEstado")


                sHoraActual = String.Format("{0:0000}", My.Computer.Clock.GmtTime.Year) + "-" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Month) + "-" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Day)

                ' Actualizar resultados en Calendario 
                sTextoWEb = sHoraActual + "T" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Hour) + ":" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Minute) + ":00"
                sTextoWEb = sTextoWEb & " Est. Ant.: " + Trim(CStr(data_Table.Rows(0).Item("idEstado"))) + ", Resul. Ant: " + GetResultadoAnt(data_Table.Rows(0))
                sTextoWEb = sTextoWEb & ". Estado = " + Trim(CStr(strPartido.Estado)) & ", Resultado: " + ResultadoEnString()

                bResultadoHaCambiado = CheckIfResultadoHaCambiado(data_Table.Rows(0))

                ' The branch depends on the previous state. 0 updates on any start and stamps
                ' UsrAltaResul; 1 updates on a changed score or state; 7 only on a changed score;
                ' 8 on a changed score or a finished feed; 100 always, also stamping UsrAltaResul;
                ' any other value only on a changed score. For example, stored 1 with a finished
                ' feed and the same games rewrites the row because the state differs.
                Select Case EstadoAnt
                    Case End_Partido.NoComenzado_0
                        If data_Table.Rows(0).Item("idEstado") = 0 And strPartido.Estado <> 0 Then
                            ActualizaResultado_y_Mas_MySql(odbcMysqlTmp, strCompe.idCmpGeca, strPartido.idPartidoGS, True)
                            sTextoWEb = sTextoWEb & ". Se actualiza estado y resultado."
                        Else
                            sTextoWEb = sTextoWEb & ". NO Se actualiza estado ni resultado."
                        End If
                    Case End_Partido.EnJuego_1
                        If bResultadoHaCambiado = True Or EstadoAnt <> strPartido.Estado Then
                            ActualizaResultado_y_Mas_MySql(odbcMysqlTmp, strCompe.idCmpGeca, strPartido.idPartidoGS, False)
                            sTextoWEb = sTextoWEb & ". Se actualiza estado y resultado."
                        Else
                            sTextoWEb = sTextoWEb & ". NO Se actualiza estado ni resultado."
                        End If

                    Case End_Partido.Final_7
                        If EstadoAnt = 7 Then
                            If bResultadoHaCambiado = True Then
                                ActualizaResultado_y_Mas_MySql(odbcMysqlTmp, strCompe.idCmpGeca, strPartido.idPartidoGS, False)
                                sTextoWEb = sTextoWEb & ". Se actualiza estado y resultado."
                            Else
                                sTextoWEb = sTextoWEb & ". NO Se actualiza estado ni resultado."
                            End If
                        End If
                    Case End_Partido.Detenido_8

                        If bResultadoHaCambiado = True Or strPartido.Estado = 7 Then
                            ActualizaResultado_y_Mas_MySql(odbcMysqlTmp, strCompe.idCmpGeca, strPartido.idPartidoGS, False)
                            sTextoWEb = sTextoWEb & ". Se actualiza estado y resultado."
                        Else
                            sTextoWEb = sTextoWEb & ". NO Se actualiza estado ni resultado."
                        End If

                    Case 100
                        ActualizaResultado_y_Mas_MySql(odbcMysqlTmp, strCompe.idCmpGeca, strPartido.idPartidoGS, True)
                        sTextoWEb = sTextoWEb & ". Se actualiza estado y resultado."
                    Case Else
                        If bResultadoHaCambiado = True Then
                            ActualizaResultado_y_Mas_MySql(odbcMysqlTmp, strCompe.idCmpGeca, strPartido.idPartidoGS, False)

                        Else
                            sTextoWEb = sTextoWEb & ". No Se actualiza estado ni resultado."
                        End If

                End Select

                ' Queuing compares the previous and new state only, so it happens even when no row
                ' was rewritten above, e.g. stored 7 and a feed in play with unchanged scores.
                If EstadoAnt <> strPartido.Estado Then
                    Call AnadirCompeticionGenerarCalendario(strCompe.idCmpGeca)
                    Call AnadirCompeticionGenerarCalendarioDirecto(strCompe.idCmpGeca)
                End If

                If bResultadoHaCambiado = True Then Call AnadirCompeticionGenerarCalendarioDirecto(strCompe.idCmpGeca)

            Else

            End If
            data_Table = Nothing

        Catch ex As Exception
            WriteLogTenis("Error, ActualizarResultado, Err: " + ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the current match into the Calendario row idCompe/idCal: state, set counts, per-set
    ''' games and tie-breaks, result type, server, winning side and finish time. bAltaRes adds
    ''' UsrAltaResul for a first result. A failed UPDATE is only logged.
    ''' </summary>
    Public Sub ActualizaResultado_y_Mas_MySql(ByVal odbcMysqlTmp As OdbcConnection, ByVal idCompe As Integer, ByVal idCal As Integer, ByVal bAltaRes As Boolean)
        Dim resLoc, resVis, Servicio, clfTexto, NumJugLoc, numJugVis, NSets, UsrAlta, UsrModif As String
        Dim mySqlCommand As System.Data.Odbc.OdbcCommand
        Dim sqlConsulta, estado As String
        Dim ResL(6), ResV(6), RtbL(6), RtbV(6) As String
        Dim Ganador As Integer
        Dim i, j As Short
        Dim Res1, Res2 As Short
        Dim sServicio, sTextoEstado As String

        UsrModif = My.Computer.Name + "-IMP-TENIS-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")

        Res1 = 0
        Res2 = 0
        i = 0
        j = 0
        sTextoEstado = ""


        ' Inicializo las variables

        numJugVis = "0"

        ' Each set defaults to 0 and takes the feed value when present. j counts sets with games
        ' for the first side, i counts sets with a winner, and Res1 and Res2 count sets won by
        ' each entry. Sets 6-4 and 3-6 won one each, plus 7-6 (tie-break 7-5) won by the first
        ' entry, give ResLoc 2, ResVis 1, RESL 6, 3, 7, RtbL3 7 and RtbV3 5.
        estado = Trim(CStr(strPartido.Estado))
        For Ganador = 1 To 5
            ResL(Ganador) = "0"
            ResV(Ganador) = "0"
            RtbL(Ganador) = "0"
            RtbV(Ganador) = "0"

            If Trim(strSets(Ganador - 1).M1) <> "" Then
                ResL(Ganador) = Trim(CStr(CShort(strSets(Ganador - 1).M1)))
                j = j + 1
            End If

            If Trim(strSets(Ganador - 1).M2) <> "" Then ResV(Ganador) = Trim(CStr(CShort(strSets(Ganador - 1).M2)))

            If Trim(strSets(Ganador - 1).TB1) <> "" Then RtbL(Ganador) = Trim(CStr(CShort(strSets(Ganador - 1).TB1)))
            If Trim(strSets(Ganador - 1).TB2) <> "" Then RtbV(Ganador) = Trim(CStr(CShort(strSets(Ganador - 1).TB2)))

            If strSets(Ganador - 1).Estado = End_Partido.Final_7 Then
                i = i + 1
                If strSets(Ganador - 1).sEntryWin = Trim(CStr(strPartido.IdEntryJ1)) Then Res1 = Res1 + 1
                If strSets(Ganador - 1).sEntryWin = Trim(CStr(strPartido.IdEntryJ2)) Then Res2 = Res2 + 1
            End If

        Next


        resLoc = Trim(CStr(Res1))
        resVis = Trim(CStr(Res2))
        clfTexto = CStr(0)
        Select Case UCase(strPartido.TipoResul)
            ' The result-type code is written to Abandono (Servicio gets the player serving); for
            ' any other result type Abandono is written as 0.
            Case "RETIRED" : Servicio = Trim(CStr(GanadorServicio.Retired_1))
            Case "WALKOVER" : Servicio = Trim(CStr(GanadorServicio.Walkover_2))
            Case "DEFAULTED" : Servicio = Trim(CStr(GanadorServicio.Defaulted_3))
            Case Else

                ' For an ordinary finished match, PenLoc is written as 1 when some set has games
                ' but no winner (i <> j), for example three sets with games and only two with
                ' winners; otherwise PenLoc stays 0.
                If strPartido.Estado = End_Partido.Final_7 Then
                    If i <> j Then
                        sTextoEstado = strPartido.NbJug1 + " - " + strPartido.NbJug2
                        clfTexto = "1"
                    End If
                End If

                Servicio = "0"
        End Select


        ' Servicio gives the serving side, 1 or 2, or 0 when no server is named. Singles compare
        ' the server id with both entry ids and then with the player ids in slots 0 and 2. Doubles
        ' test only the first side's two players and treat any other id as side 2.
        If Trim(strPartido.idSirviendo) <> "" Then
            If strPartido.iCat = 1 Then
                Select Case strPartido.idSirviendo
                    Case CStr(strPartido.IdEntryJ1) : sServicio = "1"
                    Case CStr(strPartido.IdEntryJ2) : sServicio = "2"
                    Case CStr(strJugador(0).NidElvitra) : sServicio = "1"
                    Case CStr(strJugador(2).NidElvitra) : sServicio = "2"
                End Select
            Else
                If strPartido.idSirviendo = strJugador(0).NidElvitra Or strPartido.idSirviendo = strJugador(1).NidElvitra Then
                    sServicio = "1"
                Else
                    sServicio = "2"
                End If
            End If
        Else
            sServicio = "0"
        End If


        NumJugLoc = ""
        UsrAlta = ""
        ' Only a finished match gets Clf 'L' or 'V' by winning entry and a FechaFinUTC of the
        ' current GMT minute. Otherwise both are written as empty strings.
        If strPartido.Estado = End_Partido.Final_7 Then
            If strPartido.idWin = strPartido.IdEntryJ1 Then NumJugLoc = "L"
            If strPartido.idWin = strPartido.IdEntryJ2 Then NumJugLoc = "V"
            sTextoEstado = String.Format("{0:0000}", My.Computer.Clock.GmtTime.Year) + "-" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Month) + "-" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Day)

            sTextoEstado = sTextoEstado + "T" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Hour) + ":" + String.Format("{0:00}", My.Computer.Clock.GmtTime.Minute) + ":00"
            UsrAlta = sTextoEstado
        End If

        ' NSets is the feed's number_of_sets, or 0 when it was absent or not numeric.
        NSets = Trim(CStr(strPartido.NSets))

        sTextoEstado = sTextoEstado + ". Estado = " + Trim(CStr(strPartido.Estado)) & ", Resultado: " + ResultadoEnString()

        ' PenVis is always written as 0, and the five sets are written in full even when the feed
        ' had fewer.
        sqlConsulta = "UPDATE Calendario SET "
        sqlConsulta = sqlConsulta + "idEstado = " + Trim(estado)
        sqlConsulta = sqlConsulta + ", ResLoc = " + Trim(resLoc)
        sqlConsulta = sqlConsulta + ", ResVis = " + Trim(resVis)
        sqlConsulta = sqlConsulta + ", PenLoc = " + Trim(clfTexto)
        sqlConsulta = sqlConsulta + ", PenVis =" + Trim(numJugVis)
        sqlConsulta = sqlConsulta + ", Abandono =  " + Trim(Servicio)
        sqlConsulta = sqlConsulta + ", Servicio = " + Trim(sServicio)
        sqlConsulta = sqlConsulta + ", Clf = '" + Trim(NumJugLoc) + "'"
        sqlConsulta = sqlConsulta + ", FechaFinUTC ='" + Trim(UsrAlta) + "'"
        sqlConsulta = sqlConsulta + ", NSets = " + Trim(NSets)
        sqlConsulta = sqlConsulta + ", UsrModifResul = '" + Trim(UsrModif) + "'"

        For Ganador = 1 To 5
            sqlConsulta = sqlConsulta + ", RESL" + Trim(CStr(Ganador)) + " = " + Trim(ResL(Ganador))
            sqlConsulta = sqlConsulta + ", RESV" + Trim(CStr(Ganador)) + " = " + Trim(ResV(Ganador))
            sqlConsulta = sqlConsulta + ", RtbL" + Trim(CStr(Ganador)) + " = " + Trim(RtbL(Ganador))
            sqlConsulta = sqlConsulta + ", RtbV" + Trim(CStr(Ganador)) + " = " + Trim(RtbV(Ganador))
        Next
        ' Only a first write of a result, from previous state 0 or 100, records UsrAltaResul;
        ' later writes touch only UsrModifResul.
        If bAltaRes = True Then
            sqlConsulta = sqlConsulta + ", UsrAltaResul = '" + Trim(UsrModif) + "'"
        End If
        sqlConsulta = sqlConsulta + " WHERE idCompe = " + Trim(CStr(idCompe)) + " AND idCal = " + Trim(CStr(idCal))


        mySqlCommand = New OdbcCommand(sqlConsulta, odbcMysqlTmp)

        Try
            mySqlCommand.ExecuteNonQuery()
        Catch ex As Exception
            WriteLogTenis("ActualizarResultado_y_mas_Mysql. Err: " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Looks a player slot up by the feed id stored in the player table (idJugadorElvitra or
    ''' idJugadorGsm, per feed type), within the competition's sport; sport 212 searches sports 12
    ''' and 112 instead. On a hit, the first row's id, short name and country are copied into the
    ''' slot and True is returned. No row, a query error or any other exception gives False. A feed
    ''' type other than 1 or 2 leaves the query empty, so Fill fails and the error is logged.
    ''' </summary>
    Public Function CheckIfJugadorCasadoMysql(ByVal odbcMysqlTmp As OdbcConnection, ByVal indice As Short) As Boolean
        Dim CasadoOk As Boolean = False
        Dim sConsulta, szAux2 As String
        Dim data_Table As DataTable
        Dim mySqldata_Adapter As OdbcDataAdapter
        Dim Apll, Mensaje As String

        Try
            sConsulta = ""
            szAux2 = ""


            Select Case TenisTipoFeed
                Case 1
                    If strCompe.idDep = 212 Then
                        sConsulta = "SELECT idJugador, ncJugador, Pais FROM Jugadores WHERE (idDeporte = 12 OR idDeporte = 112) AND idJugadorElvitra = " & Trim(CStr(strJugador(indice).NidElvitra))
                    Else
                        sConsulta = "SELECT idJugador, ncJugador, Pais FROM Jugadores WHERE idDeporte = " & Trim(CStr(strCompe.idDep)) & " AND idJugadorElvitra = " & Trim(CStr(strJugador(indice).NidElvitra))
                    End If

                Case 2

                    If strCompe.idDep = 212 Then
                        sConsulta = "SELECT idJugador, ncJugador, Pais FROM Jugadores WHERE (idDeporte = 12 OR idDeporte = 112) AND idJugadorGsm = " & Trim(CStr(strJugador(indice).NidElvitra))
                    Else
                        sConsulta = "SELECT idJugador, ncJugador, Pais FROM Jugadores WHERE idDeporte = " & Trim(CStr(strCompe.idDep)) & " AND idJugadorGsm = " & Trim(CStr(strJugador(indice).NidElvitra))
                    End If

            End Select

            data_Table = New DataTable()

            Try
                mySqldata_Adapter = New OdbcDataAdapter(sConsulta, odbcMysqlTmp)
                mySqldata_Adapter.Fill(data_Table)
                mySqldata_Adapter.Dispose()
            Catch ex As Exception
                WriteLogTenis("CheckIfJugadorCasadoMysql: SQL sentence " & sConsulta & ". ERR: " & ex.ToString)
                Return CasadoOk
            End Try
            mySqldata_Adapter = Nothing

            If data_Table.Rows.Count > 0 Then

                strJugador(indice).NidGs = data_Table.Rows(0).Item("idJugador")
                strJugador(indice).NbGs = Trim(data_Table.Rows(0).Item("ncJugador"))
                strJugador(indice).Pais = Trim(data_Table.Rows(0).Item("Pais"))
                CasadoOk = True
            Else
                Mensaje = "CheckIfJugadorCasadoMysql. El jugador: " + Trim(CStr(strJugador(indice).NidElvitra)) & ", Nb = " & Trim(strJugador(indice).NbElviTra) & " no esta casado aun."
                CasadoOk = False
            End If

            data_Table = Nothing
        Catch ex As Exception
            CasadoOk = False
            WriteLogTenis("Error:CheckIfJugadorCasadoMysql. Err: " & ex.ToString)
            Mensaje = "Error:CheckIfJugadorCasadoMysql. Err: " & ex.ToString
        End Try

        Return CasadoOk
    End Function

    ''' <summary>
    ''' Fallback lookup by name under the same sport rule. A player matches when first and last name
    ''' both equal the feed's, or when ncJugador equals the feed's display name. On a hit the slot
    ''' gets the first row's data and the feed id is stamped into that player, so
    ''' CheckIfJugadorCasadoMysql finds it next time; True is returned even if the stamp fails.
    ''' </summary>
    Public Function CheckIfPosibleCasarloMySql(ByVal odbcMysqlTmp As OdbcConnection, ByVal indice As Short) As Boolean
        Dim CasadoOk As Boolean = False
        Dim sConsulta As String
        Dim data_Table As DataTable
        Dim mySqldata_Adapter As OdbcDataAdapter
        Dim Mensaje As String
        Dim mySqlCommand As System.Data.Odbc.OdbcCommand
        Dim selectCommand As System.Data.Odbc.OdbcCommand
        Dim Apll As String

        Try

            ' busco entre los jugadores dados de alta en Geca si existe el jugador con el nombre y el apellido pasado por ELVITRA
            sConsulta = "SELECT * FROM Jugadores "
            sConsulta = sConsulta + " WHERE "
            If strCompe.idDep = 212 Then
                sConsulta = sConsulta + " (idDeporte = 12 OR idDeporte = 112)"
            Else
                sConsulta = sConsulta + " idDeporte = " + Trim(CStr(strCompe.idDep))
            End If

            sConsulta = sConsulta + " AND ((Nombre = ? AND Apellidos = ?) OR (ncJugador = ?))"



            data_Table = New DataTable()

            Try
                selectCommand = New OdbcCommand(sConsulta, odbcMysqlTmp)
                ' ODBC binds "?" markers by position, not by name, so these three calls must stay
                ' in marker order: first name, last name, display name.
                selectCommand.Parameters.AddWithValue("@Nombre", Trim(strJugador(indice).NbElviTra))
                selectCommand.Parameters.AddWithValue("@Apellidos", Trim(strJugador(indice).ApllElvitra))
                selectCommand.Parameters.AddWithValue("@ncJugador", Trim(strJugador(indice).NbCElvitra))
                mySqldata_Adapter = New OdbcDataAdapter(selectCommand)
                mySqldata_Adapter.Fill(data_Table)
                mySqldata_Adapter.Dispose()
            Catch ex As Exception
                WriteLogTenis("CheckIfPosibleCasarloMySql: SQL sentence " & sConsulta & ". ERR: " & ex.ToString)
                Return CasadoOk
            End Try
            mySqldata_Adapter = Nothing
            If data_Table.Rows.Count > 0 Then
                strJugador(indice).NidGs = data_Table.Rows(0).Item("idJugador")
                strJugador(indice).NbGs = Trim(data_Table.Rows(0).Item("ncJugador"))
                strJugador(indice).Pais = Trim(data_Table.Rows(0).Item("Pais"))

                Mensaje = "CheckIfPosibleCasarloMysql, Jugador casado: IdGeca = " & Trim(strJugador(indice).NbGs) + ", IdElvitra = " & Trim(CStr(strJugador(indice).NidElvitra)) + ", NombreGS: " & Trim(CStr(data_Table.Rows(0).Item("ncJugador"))) + ", Nombre Elvitra = " + Trim(strJugador(indice).NbCElvitra)

                Select Case TenisTipoFeed
                    Case 1
                        sConsulta = "UPDATE Jugadores SET idJugadorElvitra = " + Trim(CStr(strJugador(indice).NidElvitra))
                    Case 2
                        sConsulta = "UPDATE Jugadores SET idJugadorGsm = " + Trim(CStr(strJugador(indice).NidElvitra))
                End Select

                sConsulta = sConsulta + " WHERE "
                If strCompe.idDep = 212 Then
                    sConsulta = sConsulta + " (idDeporte = 12 OR idDeporte = 112)"
                Else
                    sConsulta = sConsulta + " idDeporte = " + Trim(CStr(strCompe.idDep))
                End If
                sConsulta = sConsulta + " AND  idJugador = " + Trim(CStr(strJugador(indice).NidGs))

                mySqlCommand = New OdbcCommand(sConsulta, odbcMysqlTmp)

                Try
                    mySqlCommand.ExecuteNonQuery()
                Catch ex As Exception
                    WriteLogTenis("CheckIfPosibleCasarloMySql: SQL sentence " & sConsulta & ". ERR: " & ex.ToString)
                End Try

                CasadoOk = True
            Else

                Mensaje = "CheckIfPosibleCasarloMySql. No se ha podido casasr por nombre y apellido, IdElvitra =: " & Trim(CStr(strJugador(indice).NidElvitra)) & ", Nb = " & Trim(strJugador(indice).NbElviTra)
                CasadoOk = False
            End If

            data_Table = Nothing

        Catch ex As Exception
            CasadoOk = False
            WriteLogTenis("Error:CheckIfPosibleCasarloMySql. Err: " & ex.ToString)
            Mensaje = "Error:CheckIfPosibleCasarloMySql. Err: " & ex.ToString
        End Try

        Return CasadoOk
    End Function

    ''' <summary>
    ''' Finds the Calendario row for the feed match, linking one if needed. AdivinarCodFaseMySql
    ''' maps the round to a phase, and no phase gives -1. Otherwise both sides are resolved first,
    ''' and a row already stamped with the feed match id is returned; failing that, a row is chosen
    ''' by phase and order. Returns idCal, or 0 when nothing could be linked or a query failed.
    ''' </summary>
    Public Function CheckIfPartidoCasadoMySql(ByVal odbcMysqlTmp As OdbcConnection, ByVal idCompGeca As Integer, ByVal idPartidoElvitra As Integer, ByVal iDraw1 As Short, ByVal iDraw2 As Short, ByVal iFase As Short) As Integer
        Dim data_Table As DataTable
        Dim mySqldata_Adapter As OdbcDataAdapter
        Dim sConsulta, szTexto As String
        Dim mySqlCommand As System.Data.Odbc.OdbcCommand
        Dim iReturn As Integer = 0
        Dim rRowPartido As DataRow
        Dim bValor As Boolean
        Dim iCodFase As Short
        Dim sNombreCompeticonWEb As String
        Dim Orden As Short = 0
        Dim actualizado As Integer

        ' primero comprobar si partido esta casado.
        ' cuando casar tengo que seguir un orden: 1º Codfase,  1º genero de la competicon y 3º jornada

        iCodFase = AdivinarCodFaseMySql(odbcMysqlTmp, iFase)
        ' Phase and a fixed Jornada of 1 are stored in strPartido, where
        ' InsertarPartidoTenisEnCalendario reads them.
        strPartido.codFase = iCodFase
        strPartido.Jornada = 1

        ' busco primero en la tabla calendario si existe el campo idCalElvitra con el valor idPartidoElvitra
        If iCodFase = 0 Then
            iReturn = -1
        Else
            ' casar los equipos y jugadores 
            For i As Short = 1 To 2
                ' Must come before the lookups. GetOrdenPartidoAnterior searches by
                ' strPartido.idEq1Gs and idEq2Gs, which only this step fills.
                CasarEquipoJugador(odbcMysqlTmp, i)
            Next
            Try
                sConsulta = "SELECT idCal FROM Calendario WHERE idCalElvitra = " + Trim(CStr(idPartidoElvitra)) + " AND idCompe = " & Trim(CStr(idCompGeca))

                data_Table = New DataTable()

                Try
                    mySqldata_Adapter = New OdbcDataAdapter(sConsulta, odbcMysqlTmp)
                    mySqldata_Adapter.Fill(data_Table)
                    mySqldata_Adapter.Dispose()
                Catch ex As Exception
                    ' A failing first query returns 0 without logging.
                    Return iReturn
                End Try
                mySqldata_Adapter = Nothing
                If data_Table.Rows.Count > 0 Then
                    ' el partido ya esta casado
                    iReturn = data_Table.Rows(0).Item("idCal")
                    data_Table = Nothing


                Else
                    ' buscar dentro de la tabla el partido
                    Orden = GetOrdenPartidoUtilizandoIdsJugadores(odbcMysqlTmp, iCodFase)
                    ' An order of 0 means neither a previous-round row nor a draw position placed
                    ' the match, and 0 is returned.
                    If Orden <> 0 Then
                        ' Links the calendar row at this phase and order to the feed match by
                        ' stamping idCalElvitra, so later files for the same match are found by the
                        ' first query. The row is then read back by idCalElvitra to get its idCal.
                        sConsulta = "UPDATE Calendario SET idCalElvitra = " + Trim(CStr(idPartidoElvitra)) + " WHERE idCompe = " + Trim(CStr(strCompe.idCmpGeca)) + " AND CodFase = " + Trim(CStr(iCodFase)) + " AND Orden = " + Trim(CStr(Orden))
                        Try
                            mySqlCommand = New OdbcCommand(sConsulta, odbcMysqlTmp)
                            actualizado = mySqlCommand.ExecuteNonQuery()
                            ' If the UPDATE touched no row, the phase has no match at that order
                            ' and 0 is returned. An exception in the update also leaves 0.
                            If actualizado > 0 Then
                                data_Table = Nothing
                                sConsulta = "SELECT idCal FROM Calendario WHERE idCompe = " & Trim(CStr(strCompe.idCmpGeca)) & " AND idCalElvitra = " + Trim(CStr(idPartidoElvitra))
                                data_Table = New DataTable()

                                Try
                                    mySqldata_Adapter = New OdbcDataAdapter(sConsulta, odbcMysqlTmp)
                                    mySqldata_Adapter.Fill(data_Table)
                                    mySqldata_Adapter.Dispose()
                                Catch ex As Exception
                                    WriteLogTenis("CheckIfPartidoCasado, sql = " & sConsulta & ". ERR: " & ex.ToString)
                                    Return iReturn
                                End Try
                                mySqldata_Adapter = Nothing
                                If data_Table.Rows.Count > 0 Then
                                    iReturn = data_Table.Rows(0).Item("idCal")
                                    szTexto = "Partido casado, idElvitra = " + Trim(CStr(idPartidoElvitra))
                                Else
                                    szTexto = "Partido NO casado, error en el update"
                                    iReturn = -1
                                End If
                                data_Table = Nothing
                            Else
                                data_Table = Nothing
                                szTexto = "No existe el partido con CodFase = " + Trim(CStr(iCodFase)) + " y Orden = " + Trim(CStr(Orden))
                                WriteLogTenis("CheckIfPartidoCasado, No existe el partido con CodFase = " + Trim(CStr(iCodFase)) + " y Orden = " + Trim(CStr(Orden)))
                                WriteLogTenis("CheckIfPartidoCasado, No se puede casar el partido" + Trim(CStr(idPartidoElvitra)))
                                iReturn = 0
                            End If
                        Catch ex As Exception
                            WriteLogTenis("CheckIfPartidoCasadoMySql, Err: " & ex.ToString)
                        End Try

                    Else
                        szTexto = "No se puede casar el partido, Orden = 0. idCompGeca = " & Trim(CStr(idCompGeca)) + ", idPartidoElvitra = " & Trim(CStr(idPartidoElvitra)) + ", Draw1 = " & Trim(CStr(iDraw1)) + ", Draw2 = " & Trim(CStr(iDraw2)) + ", Fase = " + Trim(CStr(iFase))

                    End If
                End If
            Catch ex As Exception
                iReturn = 0
                WriteLogTenis("Error, CheckIfPartidoCasadoMySql. Err: " & ex.ToString)

            End Try
        End If

        Return iReturn
    End Function

    ''' <summary>
    ''' Maps a feed competition id to the internal competition via idCompeElvitra (type 1) or
    ''' idCompeGsmUnico (type 2). Exactly one match fills strCompe and returns its idCompe. Several
    ''' matches give a mail listing them and return 0, and none gives 0. A found competition whose
    ''' calendar has no phases also returns 0, though strCompe keeps its id.
    ''' </summary>
    Public Function GetCompeticionGecaMySql(ByVal odbcMysqlTmp As OdbcConnection, ByVal idCmpElvitra As Integer) As Integer
        Dim data_Table As DataTable
        Dim mySqldata_Adapter As OdbcDataAdapter
        Dim sConsulta, szTexto, szAux As String
        Dim iReturn As Integer = 0
        Dim rRowPartido As DataRow
        Dim bValor As Boolean
        Dim iCodFase As Short
        Dim idCompeGs As Integer
        Dim nRondasGeca As Short
        Dim sTextoCorreo As String
        Dim I As Short
        Dim Sql As String
        Dim mySqlCommand As System.Data.Odbc.OdbcCommand


        sConsulta = ""
        Select Case TenisTipoFeed
            Case 1
                sConsulta = "SELECT idCompe, nbCompe, NTarjetasCiclo as numeroRondasStats, idDeporte, NVersionCal FROM Competiciones WHERE idCompeElvitra = " + Trim(CStr(idCmpElvitra))
            Case 2
                sConsulta = "SELECT idCompe, nbCompe, NTarjetasCiclo as numeroRondasStats, idDeporte, NVersionCal FROM Competiciones WHERE idCompeGsmUnico = " + Trim(CStr(idCmpElvitra))
        End Select


        data_Table = New DataTable()

        Try
            mySqldata_Adapter = New OdbcDataAdapter(sConsulta, odbcMysqlTmp)
            mySqldata_Adapter.Fill(data_Table)
            mySqldata_Adapter.Dispose()

        Catch ex As Exception
            WriteLogTenis("GetCompeticionGecaMySql, Sentencia SQL: " & sConsulta & ".  Err: " & ex.ToString)
            Return iReturn
        End Try
        mySqldata_Adapter = Nothing


        If data_Table.Rows.Count > 0 Then
            If data_Table.Rows.Count = 1 Then
                iReturn = data_Table.Rows(0).Item("idCompe")
                strCompe.idCmpGeca = data_Table.Rows(0).Item("idCompe")
                strCompe.Competicion = Trim(data_Table.Rows(0).Item("nbCompe"))
                ' nRondasStats comes from NTarjetasCiclo, aliased as numeroRondasStats.
                ' AdivinarCodFaseMySql and GetOrdenPartidoUtilizandoIdsJugadores use it as the
                ' feed's round count.
                strCompe.nRondasStats = CShort(Trim(data_Table.Rows(0).Item("numeroRondasStats")))
                strCompe.idDep = CShort(Trim(data_Table.Rows(0).Item("idDeporte")))
            Else
                sTextoCorreo = "Competicion de ELVITRA,  id = " + Trim(CStr(idCmpElvitra)) + " nb: " + Trim(strCompe.nbCompeElvitra) + ", ESTA CASADA CON MAS DE UNA COMPETICION GS: "
                For I = 0 To data_Table.Rows.Count - 1
                    sTextoCorreo = sTextoCorreo + Trim(data_Table.Rows(I).Item("nbCompe")) + ", idGeca = " + Trim(CStr(data_Table.Rows(I).Item("idCompe"))) + ", "
                Next

                GuardarComoCorreoTenis("ERROR: IMPORTAR RESULTADOS TENIS, TORNEO MAL CASADO.", sTextoCorreo, 1)
            End If

        Else
            ' no esta casado aun
            sTextoCorreo = "No esta casado este torneo. idCompeticionElvitra = " + Trim(CStr(idCmpElvitra))
        End If


        If iReturn > 0 Then

            ' nRondasGeca is the count of distinct CodFase values. 0 means the draw has no phases
            ' yet, and AdivinarCodFaseMySql then returns 0 for every round.
            strCompe.nRondasGeca = GetNumeroFasesGeca(odbcMysqlTmp, iReturn)

            If strCompe.nRondasGeca = 0 Then
                iReturn = 0

                ' The missing-draw mail is sent while NVersionCal is below 5, and each mail adds
                ' 1. From a start of 0 this gives at most five mails.
                If data_Table.Rows(0).Item("NVersionCal") < 5 Then
                    sTextoCorreo = "La competicion " + strCompe.Competicion + ", id = " & Trim(CStr(strCompe.idCmpGeca)) + " no tiene cuadro creado."
                    GuardarComoCorreoTenis(Trim(strCompe.Competicion) + " NO TIENE CUADRO CREADO.", sTextoCorreo, 50001)
                    Sql = "UPDATE Competiciones SET NVersionCal = NVersionCal + 1 WHERE idCompe = " + Trim(CStr(data_Table.Rows(0).Item("idCompe")))
                    mySqlCommand = New OdbcCommand(Sql, odbcMysqlTmp)

                    Try
                        mySqlCommand.ExecuteNonQuery()
                    Catch ex As Exception
                        WriteLogTenis("GetCompeticionGecaMySql, sql = " & Sql & ". Err = " & ex.ToString)
                    End Try

                End If
            End If
        End If
        data_Table = Nothing
        Return iReturn
    End Function

    ''' <summary>
    ''' Maps a feed round number to a CodFase by lining up the calendar's phases with the last feed
    ''' rounds. Phases are read highest CodFase first, and the first of them stands for round
    ''' nRondasStats - phases + 1. With 7 feed rounds and phases 40, 30, 20, 10, round 4 gives 40,
    ''' round 5 gives 30 and round 7 gives 10; round 3 gives 0.
    ''' </summary>
    Public Function AdivinarCodFaseMySql(ByVal odbcMysqlTmp As OdbcConnection, ByVal iRound As Short) As Short
        Dim iReturn As Short = 0
        Dim FasesStats, FasesCuadro, i, j As Short
        Dim data_Table As DataTable
        Dim mySqldata_Adapter As OdbcDataAdapter
        Dim sConsulta As String

        Try


            ' miro el numero de fases que hay en nuestra compticion (las pasadas y las futuras) y comparo con el numero de fases que tiene la competicion en stats.
            ' Casarlo por el orden
            If strCompe.nRondasGeca = 0 Then
                iReturn = 0
                Return iReturn
            End If

            ' Nothing for a Short is 0, the "no phase" result kept when no round matches.
            iReturn = Nothing

            sConsulta = "SELECT DISTINCT CodFase FROM  Calendario"
            sConsulta = sConsulta + " WHERE idCompe = " + Trim(CStr(strCompe.idCmpGeca))
            sConsulta = sConsulta + " ORDER by CodFase Desc"
            data_Table = New DataTable()

            Try
                mySqldata_Adapter = New OdbcDataAdapter(sConsulta, odbcMysqlTmp)
                mySqldata_Adapter.Fill(data_Table)
                mySqldata_Adapter.Dispose()
            Catch ex As Exception
                WriteLogTenis("Error: AdivinarCodFase. Err: " + ex.ToString)
                Return iReturn
            End Try
            mySqldata_Adapter = Nothing
            FasesCuadro = strCompe.nRondasStats - data_Table.Rows.Count + 1 'Numero de fases que tiene el cuadro 

            For i = 0 To data_Table.Rows.Count - 1
                If FasesCuadro = iRound Then
                    iReturn = data_Table.Rows(i).Item("CodFase")
                    Exit For
                End If
                FasesCuadro = FasesCuadro + 1
            Next

            data_Table = Nothing

        Catch ex As Exception
            WriteLogTenis("Error: AdivinarCodFase. Err: " + ex.ToString)

        End Try

        Return iReturn
    End Function

    ''' <summary>
    ''' Returns the smallest CodFase above the given one, which under the ordering in
    ''' AdivinarCodFaseMySql is the previous round; from 20 it gives 30. -1 means there is none, the
    ''' calendar has no phases, or a query failed.
    ''' </summary>
    Public Function GetCodFaseAnterior(ByVal odbcMysqlTmp As OdbcConnection, ByVal iCodFase As Short) As Short
        Dim data_Table As DataTable
        Dim mySqldata_Adapter As OdbcDataAdapter
        Dim sConsulta As String
        Dim iReturn As Short = -1

        Try


            ' miro el numero de fases que hay en nuestra compticion (las pasadas y las futuras) y comparo con el numero de fases que tiene la competicion en stats.
            ' Casarlo por el orden
            If strCompe.nRondasGeca = 0 Then
                Return iReturn
            End If
            sConsulta = "SELECT DISTINCT CodFase FROM  Calendario"
            sConsulta = sConsulta + " WHERE idCompe = " + Trim(CStr(strCompe.idCmpGeca))
            sConsulta = sConsulta + " AND CodFase > " + Trim(CStr(iCodFase))
            sConsulta = sConsulta + " ORDER by CodFase ASC"
            data_Table = New DataTable()

            Try
                mySqldata_Adapter = New OdbcDataAdapter(sConsulta, odbcMysqlTmp)
                mySqldata_Adapter.Fill(data_Table)
                mySqldata_Adapter.Dispose()
            Catch ex As Exception
                WriteLogTenis("Error: GetCodFaseAnterior. Err: " + ex.ToString)
                Return iReturn
            End Try
            mySqldata_Adapter = Nothing

            If data_Table.Rows.Count > 0 Then
                iReturn = data_Table.Rows(0).Item("CodFase")
            End If
            data_Table = Nothing

        Catch ex As Exception
            WriteLogTenis("Error: GetCodFaseAnterior. Err: " + ex.ToString)

        End Try

        Return iReturn
    End Function

    ''' <summary>
    ''' Reads the date from fixed positions of a "yyyy-mm-dd..." string, adds iDias (a negative
    ''' value goes back) and formats the result as yyyy-MM-dd. The built value is midnight of
    ''' unspecified kind, which ToLocalTime treats as UTC, so the printed day is the local date at
    ''' that instant. Non-digits in those positions make CInt throw.
    ''' </summary>
    Public Function GetFechaUTC_MasDias(ByVal szFechaUTC As String, ByVal iDias As Short) As String
        Dim yyy, mm, dd As Short
        Dim PrimerFebrero As Short
        Dim aa, mes As Short
        Dim dateValue As Date
        Dim lyyyy, lMonth, lDay, lHora, lMin, lSec As Short

        yyy = CInt(Mid(szFechaUTC, 1, 4))
        mm = CInt(Mid(szFechaUTC, 6, 2))
        dd = CInt(Mid(szFechaUTC, 9, 2))
        dateValue = New Date(yyy, mm, dd, 0, 0, 0)
        dateValue = dateValue.AddDays(iDias)
        lyyyy = dateValue.ToLocalTime.Year
        lMonth = dateValue.ToLocalTime.Month
        lDay = dateValue.ToLocalTime.Day
        lHora = dateValue.ToLocalTime.Hour
        lMin = dateValue.ToLocalTime.Minute
        lSec = dateValue.ToLocalTime.Second

        Return String.Format("{0:0000}", lyyyy) + "-" + String.Format("{0:00}", lMonth) + "-" + String.Format("{0:00}", lDay)

    End Function

    ''' <summary>
    ''' The new player id is MAX(idJugador) + 1 within the sport. A sport with no players gives NULL
    ''' and thus 1, and any error gives -1.
    ''' </summary>
    Public Function GetNidJugadorNuevoMySql(ByVal odbcMysqlTmp As OdbcConnection, ByVal iDep As Short) As Integer
        Dim iReturn As Integer = -1
        Dim sConsulta As String
        Dim mySqldata_Adapter As OdbcDataAdapter
        Dim data_Table As DataTable

        Try

            sConsulta = "SELECT MAX(idJugador) FROM Jugadores WHERE idDeporte = " + Trim(CStr(iDep))
            data_Table = New DataTable()

            Try
                mySqldata_Adapter = New OdbcDataAdapter(sConsulta, odbcMysqlTmp)
                mySqldata_Adapter.Fill(data_Table)
                mySqldata_Adapter.Dispose()
            Catch ex As Exception
                WriteLogTenis("Error: GetNidJugadorNuevoMySql. Err: " + ex.ToString)
                Return iReturn
            End Try
            mySqldata_Adapter = Nothing

            If data_Table.Rows.Count > 0 Then
                If IsDBNull(data_Table.Rows(0).Item(0)) = False Then
                    iReturn = data_Table.Rows(0).Item(0) + 1

                Else
                    iReturn = 1
                End If
            Else
                iReturn = 1
            End If
            data_Table = Nothing

        Catch ex As Exception
            iReturn = -1
            WriteLogTenis("Error:GetNidJugadorNuevoMySql. Err: " + ex.ToString)
        End Try

        Return iReturn

    End Function

    ''' <summary>
    ''' Same rule as GetNidJugadorNuevoMySql, applied to the Equipos table.
    ''' </summary>
    Public Function GetNidEquipoNuevoMySql(ByVal odbcMysqlTmp As OdbcConnection, ByVal iDep As Short) As Integer
        Dim iReturn As Integer = -1
        Dim sConsulta As String
        Dim mySqldata_Adapter As OdbcDataAdapter
        Dim data_Table As DataTable


        Try

            sConsulta = "SELECT MAX(idEquipo) FROM Equipos WHERE idDeporte = " + Trim(CStr(iDep))
            data_Table = New DataTable()

            Try
                mySqldata_Adapter = New OdbcDataAdapter(sConsulta, odbcMysqlTmp)
                mySqldata_Adapter.Fill(data_Table)
                mySqldata_Adapter.Dispose()
            Catch ex As Exception
                WriteLogTenis("Error: GetNidEquipoNuevoMySql. Err: " + ex.ToString)
                Return iReturn
            End Try
            mySqldata_Adapter = Nothing

            If data_Table.Rows.Count > 0 Then
                If IsDBNull(data_Table.Rows(0).Item(0)) = False Then
                    iReturn = data_Table.Rows(0).Item(0) + 1

                Else
                    iReturn = 1
                End If
            Else
                iReturn = 1
            End If
            data_Table = Nothing

        Catch ex As Exception
            iReturn = -1
            WriteLogTenis("Error:GetNidEquipoNuevoMySql. Err: " + ex.ToString)


        End Try

        Return iReturn
    End Function


    ''' <summary>
    ''' Updates the linked Calendario row with the players resolved for each side and with the start
    ''' time. For a side whose stored feed id is unset or different, it writes the internal player,
    ''' name and country (plus the second player and team for doubles), or marks a finished bye. For
    ''' a side whose stored id matches, the row's values are read back into strPartido instead. The
    ''' UPDATE runs only when bAuxModif was set, and then queues the competition for generation.
    ''' </summary>
    Public Sub CasarJugadoresMySql(ByVal odbcMysqlTmp As OdbcConnection)
        Dim data_Table As DataTable
        Dim mySqldata_Adapter As OdbcDataAdapter
        Dim sConsulta, szTexto, szAux As String
        Dim mySqlCommand As System.Data.Odbc.OdbcCommand
        Dim rPartido As DataRow
        Dim Estado, iResul1, iResul2, iResul3, iResul4 As Integer
        Dim bAuxModif As Boolean = False
        Dim Mensaje As String = ""
        Dim sSql, szFechaUTC, szHora, szFecha As String

        ' busco en la web el partido a ver si esta casado
        sConsulta = "SELECT * FROM Calendario"
        sConsulta = sConsulta + " WHERE idCompe = " + Trim(CStr(strCompe.idCmpGeca))
        sConsulta = sConsulta + " AND idCal = " + Trim(CStr(strPartido.idPartidoGS))

        data_Table = New DataTable()

        Try
            mySqldata_Adapter = New OdbcDataAdapter(sConsulta, odbcMysqlTmp)
            mySqldata_Adapter.Fill(data_Table)
            mySqldata_Adapter.Dispose()

        Catch ex As Exception
            WriteLogTenis("CasarJugadoresMySql, Sql = " & sConsulta & ". Err: " & ex.ToString)
            Exit Sub
        End Try
        mySqldata_Adapter = Nothing

        Try
            ' The UPDATE begins by setting idCal to its own value, a no-op that lets every later
            ' column be appended with a leading comma.
            If data_Table.Rows.Count > 0 Then
                ' comprobar si son los jugadores iguales

                sSql = "UPDATE Calendario SET idCal = " + Trim(CStr(strPartido.idPartidoGS))

                ' For example, a row with idEquipoLocElvitra 0 and a feed side 555 whose player
                ' resolved to 1200 gets idLoc 1200 with its name and country, and then
                ' idEquipoLocElvitra 555.
                If data_Table.Rows(0).Item("idEquipoLocElvitra") <= 0 Or strPartido.idEq1Elvitra <> data_Table.Rows(0).Item("idEquipoLocElvitra") Then
                    ' A side with no feed player (NidElvitra still -100) goes to the bye branch.
                    If strJugador(0).NidElvitra > 0 Then
                        If data_Table.Rows(0).Item("idLoc") < 0 Or data_Table.Rows(0).Item("idEquipoLocElvitra") <> strPartido.idEq1Elvitra Then
                            If data_Table.Rows(0).Item("idEquipoLocElvitra") <> strPartido.idEq1Elvitra And data_Table.Rows(0).Item("idLoc") > 0 Then
                                ' warning sustitucion de jugador
                                Mensaje = "Partido: Fase=" + Trim(CStr(data_Table.Rows(0).Item("CodFase"))) + ", Jornada=" + Trim(CStr(data_Table.Rows(0).Item("Jornada"))) + ", nbLoc = " + Trim(CStr(data_Table.Rows(0).Item("nbLoc"))) + ", nbVis = " + Trim(CStr(data_Table.Rows(0).Item("nbVis")))
                                Mensaje = Mensaje + ". Ha cambiado el jugador que actua como local, era: id = " + Trim(CStr(data_Table.Rows(0).Item("idLoc"))) + ", Nb= " + data_Table.Rows(0).Item("nbLoc")
                                Mensaje = Mensaje + ". Ahora es: id= " + Trim(CStr(strJugador(0).NidGs)) & ", Nb= " & strJugador(0).NbGs
                            End If

                            ' A positive team id means the side resolved: for singles it is the
                            ' player's id, for doubles the FormarIdDeDobles value.
                            If strPartido.idEq1Gs > 0 Then
                                ' hay que actualizar los datos de los equipos y jugadores

                                bAuxModif = True
                                sSql = sSql + ", idLoc = " + Trim(CStr(strJugador(0).NidGs))
                                sSql = sSql + ", nbLoc = '" + FormatMysqlText(Trim(strJugador(0).NbGs)) + "'"
                                sSql = sSql + ", PaisLoc = '" + Trim(strJugador(0).Pais) + "'"

                                If strPartido.iCat = 1 Then
                                    sSql = sSql + ", idEquipoLoc = 0"
                                    sSql = sSql + ", idLoc2 = 0"
                                    sSql = sSql + ", nbLoc2 = ''"
                                    sSql = sSql + ", PaisLoc2 = ''"
                                Else
                                    sSql = sSql + ", idEquipoLoc = " + Trim(CStr(strPartido.idEq1Gs))
                                    sSql = sSql + ", idLoc2 = " + Trim(CStr(strJugador(1).NidGs))
                                    sSql = sSql + ", nbLoc2 = '" + FormatMysqlText(Trim(strJugador(1).NbGs)) + "'"
                                    sSql = sSql + ", PaisLoc2 = '" + Trim(strJugador(1).Pais) + "'"
                                End If
                                ' si hay que actualizar el partido en la web hay que marcar en el BBDD que hay nuevos partidos
                                Call AnadirCompeticionGenerarCalendario(strCompe.idCmpGeca)
                                Mensaje = "Equipo local de partido casado, idPartido =" + Trim(CStr(strPartido.idPartidoGS)) + ", idLocal = " + Trim(CStr(strPartido.idEq1Gs)) + ", Nombre: " + Trim(strPartido.NbJug1)
                            Else
                                ' An unresolved side is written as a bye only when the match is
                                ' finished, the other side has a feed id and result_type is BYE;
                                ' nbLoc then holds the result type text.
                                If strPartido.Estado = End_Partido.Final_7 And strPartido.idEq2Elvitra > 0 And UCase(strPartido.TipoResul) = "BYE" Then  'Copa Davis
                                    bAuxModif = True
                                    sSql = sSql + ", nbLoc = '" + Trim(strPartido.TipoResul) + "'"
                                    sSql = sSql + ", idEquipoLoc = 0"
                                    sSql = sSql + ", PaisLoc = ''"
                                    sSql = sSql + ", idLoc2 = 0"
                                    sSql = sSql + ", nbLoc2 = ''"
                                    sSql = sSql + ", PaisLoc2 = ''"
                                End If
                            End If
                        End If
                        ' idEquipoLocElvitra does not set bAuxModif, so it is saved only when another
                        ' column of the row changes too.
                        sSql = sSql + ", idEquipoLocElvitra = " + Trim(CStr(strPartido.idEq1Elvitra))
                    Else
                        'partido con bye
                        If strPartido.Estado = End_Partido.Final_7 And strPartido.idEq2Elvitra > 0 And UCase(strPartido.TipoResul) = "BYE" Then  'Copa Davis
                            bAuxModif = True
                            sSql = sSql + ", nbLoc = '" + Trim(strPartido.TipoResul) + "'"
                            sSql = sSql + ", idLoc = -1"
                            sSql = sSql + ", idEquipoLoc = 0"
                            sSql = sSql + ", PaisLoc = ''"
                            sSql = sSql + ", idLoc2 = 0"
                            sSql = sSql + ", nbLoc2 = ''"
                            sSql = sSql + ", PaisLoc2 = ''"
                        End If

                    End If
                Else
                    ' The stored feed side already matches, so the row's player, name and country
                    ' become the side's data.
                    strPartido.idEq1Gs = CInt(data_Table.Rows(0).Item("idLoc"))
                    strPartido.NbJug1 = CStr(data_Table.Rows(0).Item("nbLoc"))
                    strPartido.PaisJ1 = CStr(data_Table.Rows(0).Item("PaisLoc"))
                End If


                ' The visitor side follows the same rules as the local side above, using slot 2
                ' for the player and idEq2Gs for the resolved id.
                If data_Table.Rows(0).Item("idEquipoVisElvitra") <= 0 Or strPartido.idEq2Elvitra <> data_Table.Rows(0).Item("idEquipoVisElvitra") Then
                    If strJugador(2).NidElvitra > 0 Then
                        If data_Table.Rows(0).Item("idVis") < 0 Or data_Table.Rows(0).Item("idEquipoVisElvitra") <> strPartido.idEq2Elvitra Then

                            If data_Table.Rows(0).Item("idEquipoVisElvitra") <> strPartido.idEq2Elvitra And data_Table.Rows(0).Item("idVis") > 0 Then
                                ' warning sustitucion de jugador
                                Mensaje = "Partido: Fase=" + Trim(CStr(data_Table.Rows(0).Item("CodFase"))) + ", Jornada=" + Trim(CStr(data_Table.Rows(0).Item("Jornada"))) + ", nbLoc = " + Trim(CStr(data_Table.Rows(0).Item("nbLoc"))) + ", nbVis = " + Trim(CStr(data_Table.Rows(0).Item("nbVis")))
                                Mensaje = Mensaje + ". Ha cambiado el jugador que actua como visitante, era: id = " + Trim(CStr(data_Table.Rows(0).Item("idVis"))) + ", Nb= " + data_Table.Rows(0).Item("nbVis")
                                Mensaje = Mensaje + ". Ahora es: id= " + Trim(CStr(strJugador(2).NidGs)) & ", Nb= " & strJugador(2).NbGs

                            End If

                            If strPartido.idEq2Gs > 0 Then
                                ' hay que actualizar los datos de los equipos y jugadores
                                bAuxModif = True
                                sSql = sSql + ", idVis = " + Trim(CStr(strJugador(2).NidGs))
                                sSql = sSql + ", nbVis = '" + FormatMysqlText(Trim(strJugador(2).NbGs)) + "'"
                                sSql = sSql + ", PaisVis = '" + Trim(strJugador(2).Pais) + "'"
                                If strPartido.iCat = 1 Then
                                    ' These assignments change only the in-memory DataTable; the
                                    ' database change comes from the SQL text built alongside.
                                    data_Table.Rows(0).Item("idEquipoVis") = 0
                                    data_Table.Rows(0).Item("idVis2") = 0
                                    data_Table.Rows(0).Item("nbVis2") = ""
                                    data_Table.Rows(0).Item("PaisVis2") = ""


                                    sSql = sSql + ", idEquipoVis = 0"
                                    sSql = sSql + ", idVis2 = 0"
                                    sSql = sSql + ", nbVis2 = ''"
                                    sSql = sSql + ", PaisVis2 = ''"
                                Else

                                    data_Table.Rows(0).Item("idEquipoVis") = strPartido.idEq2Gs
                                    data_Table.Rows(0).Item("idVis2") = strJugador(3).NidGs
                                    data_Table.Rows(0).Item("nbVis2") = FormatMysqlText(strJugador(3).NbGs)
                                    data_Table.Rows(0).Item("PaisVis2") = strJugador(3).Pais


                                    sSql = sSql + ", idEquipoVis = " + Trim(CStr(strPartido.idEq2Gs))
                                    sSql = sSql + ", idVis2 = " + Trim(CStr(strJugador(3).NidGs))
                                    sSql = sSql + ", nbVis2 = '" + FormatMysqlText(Trim(strJugador(3).NbGs)) + "'"
                                    sSql = sSql + ", PaisVis2 = '" + Trim(strJugador(3).Pais) + "'"


                                End If
                                Call AnadirCompeticionGenerarCalendario(strCompe.idCmpGeca)
                                Mensaje = "Equipo visitante de partido casado, idPartido =" + Trim(CStr(strPartido.idPartidoGS)) + ", idVisitante = " + Trim(CStr(strPartido.idEq2Gs)) + ", Nombre: " + Trim(strPartido.NbJug2)
                            Else
                                If strPartido.Estado = End_Partido.Final_7 And strPartido.idEq1Elvitra > 0 And UCase(strPartido.TipoResul) = "BYE" Then  'Copa Davis
                                    bAuxModif = True
                                    sSql = sSql + ", nbVis = '" + Trim(strPartido.TipoResul) + "'"
                                    sSql = sSql + ", idVis = -1"
                                    sSql = sSql + ", idEquipoVis = 0"
                                    sSql = sSql + ", PaisVis = ''"
                                    sSql = sSql + ", idVis2 = 0"
                                    sSql = sSql + ", nbVis2 = ''"
                                    sSql = sSql + ", PaisVis2 = ''"

                                End If
                            End If

                        End If
                        sSql = sSql + ", idEquipoVisElvitra = '" + Trim(CStr(strPartido.idEq2Elvitra)) + "'"
                    Else
                        If strPartido.Estado = End_Partido.Final_7 And strPartido.idEq1Elvitra > 0 And UCase(strPartido.TipoResul) = "BYE" Then 'Copa Davis
                            bAuxModif = True
                            sSql = sSql + ", nbVis = '" + Trim(strPartido.TipoResul) + "'"
                            sSql = sSql + ", idEquipoVis = 0"
                            sSql = sSql + ", PaisVis = ''"
                            sSql = sSql + ", idVis2 = 0"
                            sSql = sSql + ", nbVis2 = ''"
                            sSql = sSql + ", PaisVis2 = ''"


                        End If

                    End If
                Else
                    ' el partido ya esta casado
                    strPartido.idEq2Gs = CInt(data_Table.Rows(0).Item("idVis"))
                    strPartido.NbJug2 = CStr(data_Table.Rows(0).Item("nbVis"))
                    strPartido.PaisJ2 = CStr(data_Table.Rows(0).Item("PaisVis"))
                End If

                szFechaUTC = ""
                szHora = ""
                ' FechaEspanola gives the local date and time, and GetFechaUTC gives the UTC
                ' stamp. The three date columns are rewritten only when the UTC stamp differs from
                ' the row's FechaUTC text, and that alone is enough to run the UPDATE.
                Call FechaEspanola(strPartido.StartTime, szFechaUTC, szHora)
                szFecha = GetFechaUTC(strPartido.StartTime)
                If szFecha <> Trim(CStr(data_Table.Rows(0).Item("FechaUTC"))) Then
                    bAuxModif = True

                    sSql = sSql + ", UsrModif ='" + usrTenis + "'"
                    sSql = sSql + ", Fecha = '" + szFechaUTC + "'"
                    sSql = sSql + ", Hora = '" + szHora + "'"
                    sSql = sSql + ", FechaUtc ='" + szFecha + "'"
                End If


                ' The WHERE clause is appended only here, after all the optional columns.
                If bAuxModif = True Then
                    sSql = sSql + " WHERE idCompe = " + Trim(CStr(strCompe.idCmpGeca)) + " AND idCal = " + Trim(CStr(strPartido.idPartidoGS))
                    mySqlCommand = New OdbcCommand(sSql, odbcMysqlTmp)
                    Try
                        mySqlCommand.ExecuteNonQuery()
                    Catch ex As Exception
                        WriteLogTenis(ex.ToString)
                    End Try

                    Call AnadirCompeticionGenerarCalendario(strCompe.idCmpGeca)
                End If
            End If
            data_Table = Nothing

        Catch ex As Exception
            WriteLogTenis(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Loads a tournaments file and scans season/tournament for the first tournament whose
    ''' tournament_class equals the literal below, ignoring case. Its tournament_class_id decides
    ''' the result: "1" gives 1, "66" gives 2 and anything else 0. No such tournament, or a file
    ''' that cannot be loaded, also gives 0. The load replaces XmlFileEv and XmlEvents, which are
    ''' shared with CargarFicheroPartido.
    ''' </summary>
    Public Function AdivinarTipoFeed(ByVal szNombreXmlTorneos As String)
        Dim i, lNumeroEventos As Integer
        Dim idClase, TTClase As String
        Dim ret As Object = 0

        Try
            XmlFileEv = New XmlDocument
            XmlFileEv.Load(RutaLocal(szNombreXmlTorneos))
        Catch ex As Exception
            WriteLogTenis("AdivinarTipoFeed: No se ha podido cargar el archivo: " + szNombreXmlTorneos + " Err:" + ex.ToString())
            Return ret
        End Try
        Try
            XmlEvents = XmlFileEv.SelectNodes("season/tournament")
            lNumeroEventos = XmlEvents.Count
            For i = 0 To lNumeroEventos - 1
                Try
                    idClase = Trim(XmlEvents.Item(i).SelectSingleNode("@tournament_class_id").Value)
                    TTClase = Trim(XmlEvents.Item(i).SelectSingleNode("@tournament_class").Value)
                    ' The first tournament of that class ends the scan, whatever its id; a
                    ' tournament missing either attribute is logged and skipped.
                    If UCase(TTClase) = "WIMBLEDON" Then
                        If Trim(idClase) = "1" Then
                            ret = 1
                        Else
                            If Trim(idClase) = "66" Then
                                ret = 2
                            Else
                                ret = 0
                            End If
                        End If
                        Exit For
                    End If

                Catch ex As Exception : WriteLog("AdivinarTipoFeed:  Err: " & ex.ToString()) : End Try
            Next
        Catch ex As Exception
            WriteLog("AdivinarTipoFeed:  " + szNombreXmlTorneos + " Err:" + ex.ToString())

        End Try
        Return ret

    End Function

    ''' <summary>
    ''' Counts the distinct CodFase values in a competition's calendar, or returns 0 on a query
    ''' error. The result is an Object holding an Integer.
    ''' </summary>
    Public Function GetNumeroFasesGeca(ByVal odbcMysqlTmp As OdbcConnection, ByVal idCompe As Integer) As Object
        Dim iReturn As Object = 0
        Dim Sql As String
        Dim data_Table As DataTable
        Dim mySqldata_Adapter As OdbcDataAdapter

        Try


            Sql = "SELECT DISTINCT CodFase FROM  Calendario"
            Sql = Sql + " WHERE idCompe = " + Trim(CStr(idCompe))

            data_Table = New DataTable()

            Try
                mySqldata_Adapter = New OdbcDataAdapter(Sql, odbcMysqlTmp)
                mySqldata_Adapter.Fill(data_Table)
                mySqldata_Adapter.Dispose()
            Catch ex As Exception
                WriteLogTenis(" GetNumeroFasesGeca, Sql = " + Sql + ". Err: " + ex.ToString)
                Return iReturn
            End Try
            mySqldata_Adapter = Nothing
            iReturn = data_Table.Rows.Count


            data_Table = Nothing
        Catch ex As Exception
            WriteLog(ex.ToString)

        End Try

        Return iReturn
    End Function

    ''' <summary>
    ''' Works out the match's Orden within its phase. When a previous round exists, the match fed by
    ''' previous-round order n is n / 2 rounded up, so orders 5 and 6 both lead to 3. In the
    ''' calendar's first phase the draw position is used instead, with 2 ^ k positions per match,
    ''' where k is the round's index among the calendar's phases. Returns 0 when neither method
    ''' gives an order.
    ''' </summary>
    Public Function GetOrdenPartidoUtilizandoIdsJugadores(ByVal odbcMysqlTmp As OdbcConnection, ByVal codFase As Integer) As Integer
        Dim Return_Value As Integer = 0
        Dim idJugador1, idJugador2, idCompeticion As Integer
        Dim RoundBefore, QFs, OrdenAnterior, mod1, mod2 As Integer
        Dim tipJor, nJugador As Short
        Dim nRonda As Integer
        Dim bFinOk As Boolean
        Dim Semifinales As Short

        RoundBefore = GetCodFaseAnterior(odbcMysqlTmp, CShort(codFase))
        If RoundBefore > 0 Then
            ' An order of 0 from GetOrdenPartidoAnterior, when no previous match was found, gives
            ' 0 \ 2 = 0, and CheckIfPartidoCasadoMySql then gives up.
            OrdenAnterior = GetOrdenPartidoAnterior(odbcMysqlTmp, RoundBefore)

            QFs = OrdenAnterior \ 2
            mod1 = OrdenAnterior Mod 2
            If mod1 > 0 Then QFs = QFs + 1
            Return_Value = QFs
        Else

            ' se utliza el drawPosiotion
            ' lo primero que hay que hacer es pasarlo a nuestro codigo


            nRonda = strPartido.iRound - CShort(strCompe.nRondasStats - strCompe.nRondasGeca)
            ' k is the feed round minus the rounds the calendar lacks. With 7 feed rounds and 7
            ' phases, round 1 gives k = 1 and a block of 2, so draw position 5 gives 5 \ 2 = 2
            ' with remainder 1, thus order 3. A k of 0 makes the block 1 and the order equal to
            ' the draw position.
            If strPartido.iDrawPosition1 <> 0 Then
                nRonda = CInt(2 ^ nRonda)
                QFs = strPartido.iDrawPosition1 \ nRonda
                mod1 = strPartido.iDrawPosition1 Mod nRonda
                If mod1 <> 0 Then QFs = QFs + 1
                Return_Value = QFs
            Else
                ' The second side's draw position is used only when the first side's is 0.
                If strPartido.iDrawPosition2 <> 0 Then
                    nRonda = CInt(2 ^ nRonda)
                    QFs = strPartido.iDrawPosition2 \ nRonda
                    mod1 = strPartido.iDrawPosition2 Mod nRonda
                    If mod1 <> 0 Then QFs = QFs + 1
                    Return_Value = QFs
                Else
                    Return_Value = 0
                    QFs = 0
                End If
            End If

        End If

        Return Return_Value

    End Function
    ''' <summary>
    ''' Returns the Orden, in the given previous phase, of a match that includes either resolved
    ''' side of the current match. Returns 0 when none is found or neither side is resolved.
    ''' </summary>
    Public Function GetOrdenPartidoAnterior(ByVal odbcMysqlTmp As OdbcConnection, ByVal iCodFase As Integer) As Integer
        Dim sConsulta As String = Nothing
        Dim data_Table As DataTable
        Dim mySqldata_Adapter As OdbcDataAdapter
        Dim iReturn As Integer = 0

        Try
            ' Doubles search the team columns and singles the player columns. With both sides
            ' resolved, the two selects are joined by UNION and the first row decides; two
            ' previous orders that feed the same match, such as 5 and 6, halve to the same value
            ' anyway. With no side resolved the SQL is empty, Fill throws, and the error is logged
            ' and 0 returned.
            sConsulta = ""

            ' busco en el codigo de fase ya casado los idEquipoLocGs y idEquipoGsVis
            If strPartido.idEq1Gs > 0 Then
                ' equpos locales
                sConsulta = "SELECT Orden FROM Calendario WHERE idCompe = " + Trim(CStr(strCompe.idCmpGeca))
                sConsulta = sConsulta + " AND CodFase = " + Trim(CStr(iCodFase))
                If strPartido.iCat = 2 Then
                    sConsulta = sConsulta + " AND (idEquipoLoc = " + Trim(CStr(strPartido.idEq1Gs)) + " OR  idEquipoVis = " + Trim(CStr(strPartido.idEq1Gs)) + ")"
                Else
                    sConsulta = sConsulta + " AND (idLoc = " + Trim(CStr(strPartido.idEq1Gs)) + " OR  idVis = " + Trim(CStr(strPartido.idEq1Gs)) + ")"
                End If

            End If
            If strPartido.idEq2Gs > 0 Then
                If sConsulta <> "" Then sConsulta = sConsulta + " UNION "
                sConsulta = sConsulta + " SELECT Orden FROM Calendario WHERE idCompe = " + Trim(CStr(strCompe.idCmpGeca))
                sConsulta = sConsulta + " AND CodFase = " + Trim(CStr(iCodFase))
                If strPartido.iCat = 2 Then
                    sConsulta = sConsulta + " AND (idEquipoLoc = " + Trim(CStr(strPartido.idEq2Gs)) + " OR  idEquipoVis = " + Trim(CStr(strPartido.idEq2Gs)) + ")"
                Else
                    sConsulta = sConsulta + " AND (idLoc = " + Trim(CStr(strPartido.idEq2Gs)) + " OR  idVis = " + Trim(CStr(strPartido.idEq2Gs)) + ")"
                End If
            End If
            data_Table = New DataTable()
            Try
                mySqldata_Adapter = New OdbcDataAdapter(sConsulta, odbcMysqlTmp)
                mySqldata_Adapter.Fill(data_Table)
                mySqldata_Adapter.Dispose()
            Catch ex As Exception
                WriteLogTenis("GetOrdenpartidoAnterior, Sql = " + sConsulta + ". Err: " + ex.ToString)

                Return iReturn
            End Try
            mySqldata_Adapter = Nothing

            If data_Table.Rows.Count > 0 Then
                iReturn = data_Table.Rows(0).Item("Orden")
            End If
            data_Table = Nothing

        Catch ex As Exception
            WriteLogTenis("GetOrdenpartidoAnterior, Sql = " + sConsulta + ". Err: " + ex.ToString)
        End Try

        Return iReturn
    End Function


    ''' <summary>
    ''' Adds a minimal calendar row for the current match with idCal = MAX(idCal) + 1 within the
    ''' competition, taking CodFase, Jornada and idCalElvitra from strPartido. Returns the new idCal,
    ''' or -1 on any error.
    ''' </summary>
    Public Function InsertarPartidoTenisEnCalendario(ByVal odbcMysqlTmp As OdbcConnection) As Integer
        Dim sConsulta As String
        Dim data_Table As DataTable
        Dim mySqldata_Adapter As OdbcDataAdapter
        Dim mySqlCommand As System.Data.Odbc.OdbcCommand
        Dim iReturn As Integer = -1

        Try


            sConsulta = "SELECT MAX(idCal) FROM Calendario WHERE idCompe = " + Trim(CStr(strCompe.idCmpGeca))
            data_Table = New DataTable()

            Try
                mySqldata_Adapter = New OdbcDataAdapter(sConsulta, odbcMysqlTmp)
                mySqldata_Adapter.Fill(data_Table)
                mySqldata_Adapter.Dispose()
            Catch ex As Exception
                WriteLogTenis(" InsertarPartidoTenisEnCalendario, sql = " + sConsulta + ". ERR: " + ex.ToString)
                Return iReturn
            End Try
            mySqldata_Adapter = Nothing
            If data_Table.Rows.Count > 0 Then
                ' MAX over a competition with no rows is NULL, and adding 1 to it throws, so the
                ' outer handler returns -1. The new id is stored in strPartido.idPartidoGS before
                ' the insert, so a failed insert leaves that field holding an id with no row.
                strPartido.idPartidoGS = data_Table.Rows(0).Item(0) + 1
            Else
                Return iReturn
            End If
            data_Table = Nothing

            sConsulta = "INSERT INTO Calendario ("
            sConsulta = sConsulta + "idCompe"
            sConsulta = sConsulta + ",idCal"
            sConsulta = sConsulta + ",CodFase"
            sConsulta = sConsulta + ",Jornada"
            sConsulta = sConsulta + ",idCalElvitra"
            sConsulta = sConsulta + ")  VALUES ("
            sConsulta = sConsulta + Trim(CStr(strCompe.idCmpGeca))
            sConsulta = sConsulta + "," + Trim(CStr(strPartido.idPartidoGS))
            sConsulta = sConsulta + "," + Trim(CStr(strPartido.codFase))
            sConsulta = sConsulta + "," + Trim(CStr(strPartido.Jornada))
            sConsulta = sConsulta + "," + Trim(CStr(strPartido.idPartidoElvitra))
            sConsulta = sConsulta + ")"

            Try
                mySqlCommand = New OdbcCommand(sConsulta, odbcMysqlTmp)
                mySqlCommand.ExecuteNonQuery()
            Catch ex As Exception
                WriteLogTenis(" InsertarPartidoTenisEnCalendario, sql = " + Trim(sConsulta) + ", Err: " + ex.ToString)
                Return iReturn
            End Try
            mySqlCommand = Nothing

            ' On success the function result and strPartido.idPartidoGS carry the same new idCal.
            iReturn = strPartido.idPartidoGS
        Catch ex As Exception
            WriteLogTenis(" InsertarPartidoTenisEnCalendario, Err: " + ex.ToString)
        End Try

        Return iReturn
    End Function

End Module
