''' <summary>
''' Builds signed download URLs for the stats API and copies what the API and the MySQL tables
''' return into the shared records strParSDAPI and strCompeSDAPI. StatsCrearURLDescarga fills the
''' URL template from StatsAccess and hashes its key and secret together with the current Unix
''' second from SecondsFrom1970. The phase table arrFasesStats is cleared by ResetArrayFasesStats
''' and then searched by GetStatsFase. The database lookups read the ids already held in the shared
''' records. Failures are written with WriteLog and leave the target fields as they were.
''' </summary>
Module Mdl_Stats2

    '/// Borra el contenido de los resultados por jornadas
    Sub ResetArrayFasesStats()

        ' Each slot gets "-1" ids, which GetStatsFase reads as empty because CDbl("-1") is not
        ' greater than -1.
        For q As Int16 = 0 To 24

            arrFasesStats(q).idFaseGeca = -1
            arrFasesStats(q).nbParteStats = ""
            arrFasesStats(q).idParteStats = "-1"
            arrFasesStats(q).idRoundStats = "-1"
            arrFasesStats(q).nbParteStats = ""

            arrFasesStats(q).PuestoEnJuego = "0"
            arrFasesStats(q).Grupo = ""

        Next

    End Sub

    Function StatsCrearURLDescarga(ByVal idDeporte As String, ByVal idCompeStats As String, ByVal idApi As String, ByVal sParam As String) As String

        Dim CriptoSecret As String
        ' The hash takes the whole-second timestamp, so the secret and the URL change every
        ' second.
        CriptoSecret = SHA.GenerateSHA256String(StatsAccess.key & StatsAccess.secret & SecondsFrom1970)

        Dim compeAux As String
        Dim url As String = StatsAccess.url

        ' The start of 1 and count of -1 replace every occurrence, and the binary compare matches
        ' only the exact upper-case placeholder.
        url = Replace(url, "DEPORTE", idDeporte, 1, -1, CompareMethod.Binary)

        ' For example, idCompeStats "12" with idApi "events" gives "12/events", while an empty
        ' idCompeStats gives just "events".
        If idCompeStats <> "" Then
            compeAux = idCompeStats & "/" & idApi
        Else
            compeAux = idApi
        End If
        url = Replace(url, "COMPE", compeAux, 1, -1, CompareMethod.Binary)

        url = Replace(url, "STATSKEY", StatsAccess.key, 1, -1, CompareMethod.Binary)

        url = Replace(url, "CRIPTOSECRET", CriptoSecret, 1, -1, CompareMethod.Binary)

        ' sParam is appended after "&", so it must not start with a separator of its own.
        If sParam <> "" Then
            url = url & "&" & sParam
        End If

        StatsCrearURLDescarga = url

    End Function

    Function SecondsFrom1970() As String

        Dim DateUnitEpoch As DateTime
        Dim DateUnitNow As DateTime
        Dim TimeSpanUnitEpoch As TimeSpan

        DateUnitEpoch = New DateTime(1970, 1, 1, 0, 0, 0)
        DateUnitNow = DateTime.UtcNow
        TimeSpanUnitEpoch = DateUnitNow - DateUnitEpoch

        ' The \ operator rounds TotalMilliseconds to a whole number and then does integer
        ' division, so 1500.4 ms becomes 1500 and then 1. Trim turns the result into a string.
        SecondsFrom1970 = Trim(TimeSpanUnitEpoch.TotalMilliseconds \ 1000)

    End Function

    Sub GetStatsFase(ByVal StatsRoundId As String)

        Try

            ' The first entry whose trimmed round id matches is copied into strParSDAPI. If none
            ' matches, strParSDAPI keeps its earlier phase values.
            For i As Int16 = 0 To 25

                ' An id that is not numeric throws here, and the exception is logged and ends the
                ' search.
                If CDbl(arrFasesStats(i).idParteStats) > -1 Then

                    If Trim(arrFasesStats(i).idRoundStats) = StatsRoundId Then

                        strParSDAPI.CodFase = arrFasesStats(i).idFaseGeca
                        strParSDAPI.Grupo = arrFasesStats(i).Grupo
                        Try
                            ' A PuestoEnJuego that is not numeric falls back to 0 instead of
                            ' ending the search.
                            strParSDAPI.PuestoEnJuego = CInt(arrFasesStats(i).PuestoEnJuego)
                        Catch ex As Exception
                            strParSDAPI.PuestoEnJuego = 0
                        End Try
                        Exit For

                    End If
                End If

            Next

        Catch ex As Exception

            WriteLog("GetStatsFase, Error: " & ex.ToString)

        End Try

    End Sub

    Sub CheckIfTipoFasePlayOff()

        Dim SQL As String

        SQL = "SELECT * FROM CompeticionesFases" & _
        " WHERE idCompe = " & Trim(strCompeSDAPI.idCompe) & " AND CodFase = " & Trim(strCompeSDAPI.CodFase)

        Dim DtTemp As New DataTable

        Try

            Dim odbcData As New Odbc.OdbcDataAdapter(SQL, odbcMySQL)
            odbcData.Fill(DtTemp)
            odbcData.Dispose()

        Catch ex As Exception
            WriteLog("CheckIfTipoFasePlayOff: SQL sentence " & SQL & ". ERR: " & ex.ToString)
            Exit Sub
        End Try

        ' Only the first matching row is read. With no rows, nVictorias and bPlayoff keep their
        ' earlier values.
        If DtTemp.Rows.Count > 0 Then

            strCompeSDAPI.nVictorias = DtTemp.Rows(0).Item("NVictorias")

            If DtTemp.Rows(0).Item("TFases") = 6 Then
                strCompeSDAPI.bPlayoff = True
            Else
                strCompeSDAPI.bPlayoff = False
            End If


        End If

        DtTemp = Nothing

    End Sub

    Function STATSCogerResultadoSegunDeporte(ByVal xmlItemRes As Xml.XmlNode, ByVal iLocVis As Integer) As String

        STATSCogerResultadoSegunDeporte = ""

        Select Case strSTATS.idDeporte

            ' These sport ids and the Case Else branch all return the node's score text unchanged.
            Case 3, 103, 51

                STATSCogerResultadoSegunDeporte = xmlItemRes.SelectSingleNode("score").InnerText

            Case 50, 151

                STATSCogerResultadoSegunDeporte = xmlItemRes.SelectSingleNode("score").InnerText

                Try

                    Dim isWinner As String = xmlItemRes.SelectSingleNode("isWinner").InnerText

                    ' A loser with Period above 3 sets the eps flags for the other side: iLocVis 1
                    ' gives eps_A "0" and eps_B "1". A missing isWinner node or a non-numeric
                    ' Period is silently ignored.
                    If UCase(isWinner) = "FALSE" And CInt(strParSDAPI.Period) > 3 Then

                        If iLocVis = 1 Then
                            strParSDAPI.eps_A = "0"
                            strParSDAPI.eps_B = "1"
                        Else
                            strParSDAPI.eps_B = "0"
                            strParSDAPI.eps_A = "1"
                        End If

                    End If

                Catch ex As Exception

                End Try

            Case 20

                Dim nlLinescoreTotals As Xml.XmlNodeList
                nlLinescoreTotals = xmlItemRes.SelectNodes("linescoreTotals")
                ' The first linescoreTotals node gives the runs total.
                STATSCogerResultadoSegunDeporte = nlLinescoreTotals(0).SelectSingleNode("runs").InnerText

            Case Else

                STATSCogerResultadoSegunDeporte = xmlItemRes.SelectSingleNode("score").InnerText

        End Select


    End Function

    Sub Stats_GetCodigosGsEquipos()

        Try


            Dim SQL As String
            SQL = "SELECT idEquipo, nbEquipo, Pais, Grupo, idEquipoElvitra, idEstadio FROM Equipos WHERE idDeporte = " & Trim(strSTATS.idDeporte)

            ' ODBC binds the ? markers by position, so the home parameter must be added before the
            ' away parameter.
            SQL = SQL & " AND (idEquipoElvitra = ? Or idEquipoElvitra = ?)"
            SQL = SQL & " AND idEquipoElvitra > 0"

            Dim DtTemp As New DataTable

            Try

                Dim odbcData As New Odbc.OdbcDataAdapter(SQL, odbcMySQL)
                odbcData.SelectCommand.Parameters.AddWithValue("home_team_id", Trim(strParSDAPI.home_team_id))
                odbcData.SelectCommand.Parameters.AddWithValue("away_team_id", Trim(strParSDAPI.away_team_id))
                odbcData.Fill(DtTemp)
                odbcData.Dispose()

            Catch ex As Exception

                WriteLog("Stats_GetCodigosGsEquipos: SQL sentence " & SQL & ". ERR: " & ex.ToString)
                Exit Sub

            End Try


            For i As Integer = 0 To DtTemp.Rows.Count - 1

                ' Each row whose trimmed idEquipoElvitra equals the home id fills the local
                ' fields, and every other row fills the visitor fields.
                If Trim(DtTemp.Rows(i).Item("idEquipoElvitra")) = Trim(strParSDAPI.home_team_id) Then

                    strParSDAPI.idLoc = DtTemp.Rows(i).Item("idEquipo")
                    strParSDAPI.nbLoc = DtTemp.Rows(i).Item("nbEquipo")
                    strParSDAPI.paisL = DtTemp.Rows(i).Item("Pais")
                    strParSDAPI.idEstadioLoc = DtTemp.Rows(i).Item("idEstadio")

                Else

                    strParSDAPI.idVis = DtTemp.Rows(i).Item("idEquipo")
                    strParSDAPI.nbVis = DtTemp.Rows(i).Item("nbEquipo")
                    strParSDAPI.paisV = DtTemp.Rows(i).Item("Pais")
                    strParSDAPI.idEstadioVis = DtTemp.Rows(i).Item("idEstadio")

                End If

            Next

        Catch ex As Exception

            WriteLog("Stats_GetCodigosGsEquipos, error: " & ex.ToString)

        End Try

    End Sub

End Module
