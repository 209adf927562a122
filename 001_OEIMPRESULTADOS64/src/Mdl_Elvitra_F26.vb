''' <summary>
''' Imports football result XML files from a local receive folder and writes each result's state and
''' scores into the Calendario table. CargarArchivosF26 lists the matching files and, for each one,
''' moves it into the F26 processed folder, imports it with ImportarF26, then moves it into a
''' subfolder named after the competition id read from that file. ImportarF26 fills the shared strF1
''' record once per result and passes it to ActualizarResultadoEnCalendario, which finds the local
''' match id and calls ActualizarResultadoPartido to run the UPDATE. Because strF1, DiscoLocal and
''' the XML fields are module or global state, files must be handled one at a time, in this order.
''' </summary>
Module Mdl_Elvitra_F26
    ''' <summary>
    ''' Loaded by ImportarF26 and set to Nothing at its end, so it holds a document only while a
    ''' file is being imported.
    ''' </summary>
    Dim XmlFileEv As XML.XmlDocument
    ''' <summary>
    ''' Node lists reused within ImportarF26; each is cleared or reassigned before its next use.
    ''' </summary>
    Dim XmlEvents, xmlPar, xmlItem As XML.XmlNodeList

    Public Sub CargarArchivosF26()
        Dim i As Short
        Dim nLineas As Integer
        Dim szRuta As String
        Dim myFileSearchOption As FileIO.SearchOption = Nothing

        ' DiscoLocal is set here and read by the rename and move routines, so those build paths on
        ' this drive only after CargarArchivosF26 has run.
        DiscoLocal = "c:"
        szRuta = DiscoLocal & "\Drasara\Elvitra\recibidos\"
        Dim myFiles() As String
        Dim szFileNameMv As String
        Try
            ' Obtenemos el listado de archivos con el subdirectorio
            myFiles = System.IO.Directory.GetFiles(RutaLocal(szRuta), "football_results*.xml", IO.SearchOption.TopDirectoryOnly)

            ' When no file matches, GetFiles returns an empty array and UBound gives -1, so the
            ' loop body never runs.
            For i = 0 To UBound(myFiles)
                ' If the move fails, the original path comes back and the import reads the file
                ' where it was found.
                szFileNameMv = RenombrarMoverArchivoF26(myFiles(i))
                ' The return code (0, 100 or 1000) is stored but not checked, so a failed import
                ' still moves the file on.
                nLineas = ImportarF26(szFileNameMv)
                ' This must run after ImportarF26, because the target folder comes from the
                ' strF1.idCompeElvitra value the import left behind.
                MoverArchivoDirectorioProcesadosF26(szFileNameMv)
            Next

        Catch ex As Exception
            ' Any exception that escapes the loop stops the remaining files; they stay in the
            ' receive folder for the next call.
            WriteLog("Error Intentando acceder a " & szRuta & ".  Err:" & ex.ToString)
            EnviarCorreo(odbcMySQL, "", "IMP-RES,: Error accediendo a máquina donde buscar archivos", "Comprueba si esta accesible : " & szRuta & ". Error: " & ex.ToString, 50002)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the file into the F26 processed folder under its own name, overwriting a file of the
    ''' same name. Returns the new path on success, otherwise the path it was given, so the caller
    ''' always gets a readable location.
    ''' </summary>
    Public Function RenombrarMoverArchivoF26(ByVal szFile) As String
        Dim nPos As Short
        Dim szDir As String
        Dim szNombreArchivo As String
        Dim szFileNewName As String

        ' Slashes are normalised only for the search; Replace keeps the length, so the position
        ' found is valid in the original string. For example, with
        ' ".../recibidos/football_results_1.xml" the name taken is football_results_1.xml.
        nPos = InStrRev(Replace(szFile, "/", "\"), "\")
        If nPos <> 0 Then
            szNombreArchivo = Mid(szFile, nPos + 1)
            szDir = Mid(szFile, 1, nPos)
        Else
            szNombreArchivo = szFile
            szDir = ""
        End If
        szFileNewName = szFile
        szFileNewName = DiscoLocal & "\Drasara\Elvitra\Procesados\F26\" & szNombreArchivo

        Try
            My.Computer.FileSystem.MoveFile(RutaLocal(szFile), RutaLocal(szFileNewName), True)
            RenombrarMoverArchivoF26 = szFileNewName
        Catch ex As Exception
            WriteLog("RenombrarMoverArchivoF26, err: " & ex.ToString)
            RenombrarMoverArchivoF26 = szFile
        End Try

    End Function

    ''' <summary>
    ''' Moves the imported file into a subfolder named after the trimmed strF1.idCompeElvitra,
    ''' whatever value that field holds at call time. A move error is logged and the file stays
    ''' where it is.
    ''' </summary>
    Public Sub MoverArchivoDirectorioProcesadosF26(ByVal szFile As String)
        Dim nPos As Short
        Dim szNombreArchivo As String
        Dim newFile As String

        nPos = InStrRev(Replace(szFile, "/", "\"), "\")
        If nPos <> 0 Then
            szNombreArchivo = Mid(szFile, nPos + 1)
        Else
            szNombreArchivo = szFile
        End If
        ' Creates the competition folder first, because MoveFile does not create a missing
        ' destination directory.
        CrearDirectoriosNecesarios(DiscoLocal, "\Drasara\Elvitra\Procesados\F26\" & Trim(strF1.idCompeElvitra))
        newFile = DiscoLocal & "\Drasara\Elvitra\Procesados\F26\" & Trim(strF1.idCompeElvitra) & "\"
        Try
            My.Computer.FileSystem.MoveFile(RutaLocal(szFile), RutaLocal(newFile & szNombreArchivo), True)
        Catch ex As Exception
            WriteLog(" MoverArchivoDirectorioProcesadosF26, err: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 1000 when the file cannot be loaded or lacks the expected structure, 100 when the
    ''' competition is not updatable, and 0 after all results are processed. Competition id and name
    ''' are read from the first results node only.
    ''' </summary>
    Public Function ImportarF26(ByVal szElvitraF26 As String) As Short
        Dim i, x As Short
        Dim encajado As Boolean

        Try
            XmlFileEv = New Xml.XmlDocument
            ' With no resolver, Load does not fetch external resources such as DTDs referenced by
            ' the file.
            XmlFileEv.XmlResolver = Nothing
            XmlFileEv.Load(RutaLocal(szElvitraF26))
        Catch ex As Exception
            WriteLog("Error, ImportarF26, Err: " & ex.ToString)
            ImportarF26 = 1000
            Exit Function
        End Try
        Try
            ResetDatosPartido()
            XmlEvents = XmlFileEv.SelectNodes("feed/content.item/content.body/results")
            i = XmlEvents.Count
            ' With no results node or a missing comp-id attribute, Item(0) or the attribute is
            ' Nothing. The resulting exception reaches the outer handler, which returns 1000.
            strF1.idCompeElvitra = Trim(XmlEvents.Item(0).SelectSingleNode("@comp-id").Value)
            strF1.Competition = Trim(XmlEvents.Item(0).SelectSingleNode("@comp-name").Value)
            XmlEvents = Nothing

            ' The decision is made once per file; when it is false, no result is written and 100
            ' is returned.
            If CheckIFCompeticionActualizable(odbcMySQL, bConexionMySql) Then
                encajado = False
                Try
                    XmlEvents = XmlFileEv.SelectNodes("feed/content.item/content.body/results/result")
                    ' A result lacking period, match-status or game-id throws here, which ends the
                    ' loop with 1000. Results written before it stay in the table.
                    For x = 0 To XmlEvents.Count - 1

                        ' Each result starts from clean match data, so nothing of the previous
                        ' result (state, previous state, result user) is written to this fixture.
                        ResetDatosPartido()
                        strF1.game_period = XmlEvents.Item(x).SelectSingleNode("@period").Value
                        ' Status is upper-cased so the cases below match regardless of case, but
                        ' the period is compared exactly as written in the file.
                        strF1.match_status = UCase(XmlEvents.Item(x).SelectSingleNode("@match-status").Value)
                        ' States map as 0 pre-match, 1 first half, 2 half time, 3 second half, 4
                        ' extra time first part, 5 extra second half, 6 penalties, 7 finished, 8
                        ' abandoned and 9 postponed. Any other value leaves estado at -1, and the
                        ' fixture keeps its stored state.
                        Select Case strF1.match_status
                            Case "FULL"
                                strF1.estado = 7
                            Case "LIVE"
                                ' For example, LIVE with "Second Half" gives 3. LIVE with a period
                                ' not listed leaves estado as ResetDatosPartido set it.
                                Select Case strF1.game_period
                                    Case "PreMatch"
                                        strF1.estado = 0
                                    Case "First Half"
                                        strF1.estado = 1
                                    Case "Half Time"
                                        strF1.estado = 2
                                    Case "Second Half"
                                        strF1.estado = 3
                                    Case "Extra Time"
                                        strF1.estado = 4
                                    Case "Extra First Half"
                                        strF1.estado = 4
                                    Case "Extra Half Time"
                                        strF1.estado = 4
                                    Case "Extra Second Half"
                                        strF1.estado = 5
                                    Case "Full Time"
                                        strF1.estado = 3
                                    Case "Penalty Shootout"
                                        strF1.estado = 6
                                    Case "PostMatch"
                                        strF1.estado = 7
                                    Case "Abandoned"
                                        strF1.estado = 8
                                End Select
                            Case "HALF-TIME"
                                strF1.estado = 2
                            Case "PRE-MATCH"
                                strF1.estado = 0
                            Case "POSTPONED"
                                strF1.estado = 9
                            Case "ABANDONED"
                                strF1.estado = 8
                        End Select
                        strF1.game_id = Trim(XmlEvents.Item(x).SelectSingleNode("@game-id").Value)
                        ' A missing score element makes Item(0) Nothing; the exception that
                        ' follows is caught and the score becomes 0. For example, a game without
                        ' pen_score writes 0 penalties for that side.
                        xmlPar = XmlEvents.Item(x).SelectNodes("home-team/score")
                        Try
                            strF1.home_score = Trim(xmlPar.Item(0).InnerText)
                        Catch ex As Exception
                            strF1.home_score = 0
                        End Try
                        xmlPar = Nothing

                        Try
                            xmlPar = XmlEvents.Item(x).SelectNodes("home-team/pen_score")
                            strF1.home_penalty_score = Trim(xmlPar.Item(0).InnerText)
                        Catch ex As Exception
                            strF1.home_penalty_score = 0
                        End Try
                        xmlPar = Nothing

                        xmlPar = XmlEvents.Item(x).SelectNodes("away-team/score")
                        Try
                            strF1.away_score = Trim(xmlPar.Item(0).InnerText)
                        Catch ex As Exception
                            strF1.away_score = 0
                        End Try
                        xmlPar = Nothing

                        Try
                            xmlPar = XmlEvents.Item(x).SelectNodes("away-team/pen_score")
                            strF1.away_penalty_score = Trim(xmlPar.Item(0).InnerText)
                        Catch ex As Exception
                            strF1.away_penalty_score = 0
                        End Try
                        xmlPar = Nothing

                        ' One UPDATE is attempted per result, using strF1 exactly as filled above.
                        ActualizarResultadoEnCalendario(odbcMySQL, bConexionMySql)

                    Next
                    ImportarF26 = 0
                Catch ex As Exception
                    WriteLog("ImportarF26: El archivo xml: " & Trim(szElvitraF26) & " No tiene la estructura esperada. ERR: " & ex.ToString)
                    ImportarF26 = 1000
                End Try
            Else
                ImportarF26 = 100
            End If
        Catch ex As Exception
            WriteLog("Importarf26: El archivo xml: " & Trim(szElvitraF26) & " No tiene la estructura esperada. ERR: " & ex.ToString)
            ImportarF26 = 1000
        End Try
        ' Cleared on every path that reaches here, including the 100 and 1000 outcomes.
        XmlFileEv = Nothing
    End Function

    ''' <summary>
    ''' Looks up the local match id with AdivinarIdPartidoGsMySql, and only an id above 0 leads to a
    ''' database write.
    ''' </summary>
    Public Sub ActualizarResultadoEnCalendario(ByVal odbcMySqlTmp As Odbc.OdbcConnection, ByRef bConexionMySqlTmp As Boolean)
        Dim szResultado As String
        Try
            strF1.idPartidoGs = AdivinarIdPartidoGsMySql(odbcMySqlTmp, bConexionMySql)
            If strF1.idPartidoGs > 0 Then
                ' The substitution happens after a successful lookup, so
                ' ActualizarResultadoPartido never receives the -1 marker.
                If strF1.estado = -1 Then strF1.estado = strF1.iEstadoPrevio
                'Se actualiza resultado, las fases no necesitan actualización de resultado
                ActualizarResultadoPartido(odbcMySqlTmp, bConexionMySql)
            Else
                szResultado = "Elvitra game_id = " & Trim(strF1.game_id) & ", Round_Type: " & Trim(strF1.round_type) & _
                ", Matchday: " & Trim(CStr(strF1.matchday)) & ", Round_Number: " & Trim(CStr(strF1.round_number)) & vbNewLine
            End If
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Builds one UPDATE for the matched fixture. State and scores are concatenated as text, while
    ''' user stamps are sent as positional ODBC parameters in the order they are added. Also raises
    ''' the global bGenerarQuiniela flag under the conditions below.
    ''' </summary>
    Public Sub ActualizarResultadoPartido(ByVal odbcMySqlTmp As Odbc.OdbcConnection, ByRef bConexionMySqlTmp As Boolean)
        Dim cmd As Odbc.OdbcCommand
        Dim strSql, usrAltaResul, usrModifResul As String
        Dim usrTmp As String
        Dim parametros As New List(Of String)
        ' Without a connection nothing is written and bGenerarQuiniela is left untouched.
        If Not bConexionMySqlTmp Then
            Exit Sub
        End If
        usrTmp = usrModif + "ELVITRA-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
        usrModifResul = usrModifResult + "ELVITRA-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
        ' Each stamp is the configured prefix, the marker and the current timestamp, so every
        ' update records when it ran.
        usrAltaResul = usrAltaResult + "ELVITRA-AUTO#" + GetFechaHoy_yyyy_mm_dd_hh_mm_ss("")
        strSql = "UPDATE Calendario SET idCal = " & Trim(CStr(strF1.idPartidoGs))
        strSql = strSql & ", idEstado = " & Trim(CStr(strF1.estado))
        ' Records the entry user only when a fixture first leaves state 0. For example, previous 0
        ' and new 1 adds it, but previous 1 and new 3 does not.
        If strF1.iEstadoPrevio = 0 And strF1.estado > 0 Then
            strSql = strSql & ", usrAltaResul= ?"
            parametros.Add(usrAltaResul)
            'Se marca de generación de la quiniela o no, según la variable: opcQuiniela
            If strF1.opcQuiniela > 0 Then
                bGenerarQuiniela = True
            End If
        End If
        strSql = strSql & ", ResLoc = " & Trim(CStr(strF1.home_score))
        strSql = strSql & ", ResVis = " & Trim(CStr(strF1.away_score))
        strSql = strSql & ", PenLoc = " & Trim(CStr(strF1.home_penalty_score))
        strSql = strSql & ", PenVis = " & Trim(CStr(strF1.away_penalty_score))
        ' This placeholder always follows usrAltaResul, matching the order of the parametros list,
        ' because ODBC binds by position.
        If strF1.usrModifResul <> "" Then
            'usr Modif result = "XML-BEE,DF"
            strSql = strSql & ", usrModifResul = ?"
            parametros.Add(Trim(strF1.usrModifResul))
            'Es de las competiciones que tiene generar quiniela
            bGenerarQuiniela = True
        End If

        ' The WHERE clause filters by competition and match id; idCal is set to the same value, so
        ' that column does not change.
        strSql = strSql & " WHERE idCompe = " & Trim(CStr(strF1.idCompe)) & " AND idCal = " & Trim(CStr(strF1.idPartidoGs))

        ' Any state change raises the flag when opcQuiniela is positive, for example previous 3
        ' and new 7.
        If strF1.iEstadoPrevio <> strF1.estado Then
            'Se marca de generación de la quiniela o no, según la variable: opcQuiniela
            If strF1.opcQuiniela > 0 Then
                bGenerarQuiniela = True
            End If
        End If
        Try
            cmd = New Odbc.OdbcCommand(strSql, odbcMySQL)
            For Each valor As String In parametros
                ' The "?" name is ignored by ODBC, so the order in the list is what matches each
                ' value to its placeholder.
                cmd.Parameters.AddWithValue("?", valor)
            Next
            ' A failed UPDATE is only logged, and ImportarF26 moves on to the next result.
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            WriteLog("ActualizarResultadoPartido: " & ex.ToString)
        End Try
    End Sub

End Module
