' Keeps a competition's stored start and end dates in step with its calendar, and turns season ids
' into display labels. ActualizarFechaIniFinCompe reads the earliest and latest Fecha for one
' competition from Calendario over the shared odbcMysql connection. When the calendar reaches
' outside the caller's range, it widens Competiciones.FechaInicio and FechaFin. The resulting
' dates go back to the caller through its ByRef arguments. The structures group the fields for a
' competition season's date range and for a single fixture.
Imports System.Data
Imports System.Data.Odbc
Partial Module Mdl_Xml_AGE

#Region "Estructuras"

    Structure STR_OMO
        Dim OMO_User As String
        Dim OMO_Password As String
        Dim OMO_URL As String
        Dim OMO_COMPE As String
    End Structure

    ''' <summary>
    ''' Holds one competition season with its date range, kept as strings in the same way
    ''' ActualizarFechaIniFinCompe handles FechaIni and FechaFin.
    ''' </summary>
    Structure STR_FECHAS_F1
        Dim idDeporte As Integer
        Dim idCompe As Integer
        Dim idCompeElvitra As Integer
        Dim idCompeUnico As Integer
        Dim Temporada As Integer
        Dim FechaIni As String
        Dim FechaFin As String
        Dim idTemporada As String
    End Structure

    ''' <summary>
    ''' Holds one fixture row: competition and season ids, date and time strings, ids and names for
    ''' both sides under two sets of field names, venue and group.
    ''' </summary>
    Structure STR_FUTBOL_F1
        Dim idDeporte As Integer
        Dim idTemporada As Integer
        Dim TipoFixture As Int16
        Dim CodFase As Int16
        Dim Jornada As Int16

        Dim idCompeElvitra As Integer
        Dim idSeasonElvitra As Integer
        Dim idCompe As Integer
        Dim idCompeUnico As Integer
        Dim Competition As String
        Dim nbCompe As String
        Dim idTipoCompe As Int16

        Dim game_id As Integer
        Dim detail_id As Int16
        Dim szFecha As String
        Dim szHora As String
        Dim szFecaUtc As String

        Dim away_team_id As Integer
        Dim home_team_id As Integer
        Dim away_team As String
        Dim home_team As String

        Dim estado As Int16

        Dim sdate As String
        Dim TBC As String
        Dim tz As String
        Dim round_number As Int16
        Dim round_type As String
        Dim matchday As Int16

        Dim idLoc As Integer
        Dim idVis As Integer
        Dim Loc As String
        Dim Vis As String

        Dim idPartidoGs As Integer
        Dim Venue As String
        Dim Venue_id As Integer

        Dim Grupo As String

        Dim season_name As String
    End Structure

#End Region

#Region "Mis Public"

    Public Sub ActualizarFechaIniFinCompe(ByVal idCompe As Integer, ByRef FechaIni As String, ByRef FechaFin As String)
        Dim Cmd As OdbcCommand
        Dim Sql As String
        Dim Dt As DataTable
        Dim I As Integer
        Dim Da As OdbcDataAdapter
        ' idCompe is an Integer, so only digits are concatenated into the query text.
        Sql = "SELECT MIN(Fecha) FROM Calendario WHERE idCompe = " & Trim(idCompe)
        Dt = New DataTable()
        Try
            Da = New OdbcDataAdapter(Sql, odbcMysql)
            Da.Fill(Dt)
            Da.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            ' A failed MIN query leaves the whole method, so the MAX step and the reformatting are
            ' skipped and both ByRef dates return unchanged.
            Exit Sub
        End Try
        Da = Nothing
        If Dt.Rows.Count > 0 Then
            If Not IsDBNull(Dt.Rows(I).Item(0)) Then
                If Dt.Rows(I).Item(0) <> "" Then
                    Sql = Dt.Rows(I).Item(0)
                    ' This is a string comparison, so it follows date order only while both sides
                    ' share a fixed-width digit format such as yyyymmdd. For example, calendar
                    ' "20230812" against FechaIni "20230901" is smaller, so the start moves back.
                    ' An empty FechaIni always takes the calendar value.
                    If Trim(Dt.Rows(I).Item(0)) < FechaIni Or FechaIni = "" Then
                        Sql = "UPDATE Competiciones SET FechaInicio = ? WHERE idCompe = " & Trim(idCompe)
                        Try
                            Cmd = New OdbcCommand(Sql, odbcMysql)
                            Cmd.Parameters.AddWithValue("@FechaInicio", Trim(Dt.Rows(I).Item(0)))
                            Try
                                Cmd.ExecuteNonQuery()
                            Catch ex As Exception
                                WriteLog(ex.ToString)
                            End Try
                            Cmd = Nothing
                            ' This runs even when ExecuteNonQuery failed, because the inner
                            ' handler only logs that error. The caller then sees the new date
                            ' whether or not the table was updated.
                            FechaIni = Trim(Dt.Rows(I).Item(0))
                        Catch ex As Exception
                        End Try
                    End If

                End If
            End If
        End If
        Dt = Nothing

        Sql = "SELECT MAX(Fecha) FROM Calendario WHERE idCompe = " & Trim(idCompe)
        Dt = New DataTable()
        Try
            Da = New OdbcDataAdapter(Sql, odbcMysql)
            Da.Fill(Dt)
            Da.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        Da = Nothing
        If Dt.Rows.Count > 0 Then
            If Not IsDBNull(Dt.Rows(I).Item(0)) Then
                If Dt.Rows(I).Item(0) <> "" Then
                    Sql = Dt.Rows(I).Item(0)
                    ' Mirrors the start-date step: FechaFin only ever moves later, when the
                    ' calendar's latest date sorts after it or it is empty.
                    If Trim(Dt.Rows(I).Item(0)) > FechaFin Or FechaFin = "" Then
                        Sql = "UPDATE Competiciones SET FechaFin = ? WHERE idCompe = " & Trim(idCompe)
                        Try
                            Cmd = New OdbcCommand(Sql, odbcMysql)
                            Cmd.Parameters.AddWithValue("@FechaFin", Trim(Dt.Rows(I).Item(0)))
                            Try
                                Cmd.ExecuteNonQuery()
                            Catch ex As Exception
                                WriteLog(ex.ToString)
                            End Try
                            Cmd = Nothing
                            FechaFin = Trim(Dt.Rows(I).Item(0))
                        Catch ex As Exception
                        End Try
                    End If

                End If
            End If
        End If
        Dt = Nothing

        ' Only 8-character values are reformatted, e.g. "20230812" becomes "2023-08-12". Values of
        ' any other length, including ones that already contain dashes, keep their form.
        If Len(FechaIni) = 8 Then
            FechaIni = Mid(FechaIni, 1, 4) & "-" & Mid(FechaIni, 5, 2) & "-" & Mid(FechaIni, 7, 2)
        End If
        If Len(FechaFin) = 8 Then
            FechaFin = Mid(FechaFin, 1, 4) & "-" & Mid(FechaFin, 5, 2) & "-" & Mid(FechaFin, 7, 2)
        End If

    End Sub

    ''' <summary>
    ''' A 9-character id yields "2023/2024" from characters 1-4 and 6-9, or "2023" when both years
    ''' match. Any other length yields its first four characters.
    ''' </summary>
    Function GetnbTemporada(ByVal idTemporada As String) As String
        Dim Ano1 As String, Ano2 As String
        GetnbTemporada = ""
        If Len(idTemporada) = 9 Then
            Ano1 = Mid(idTemporada, 1, 4)
            Ano2 = Mid(idTemporada, 6, 4)
            If Ano1 = Ano2 Then
                GetnbTemporada = Trim(Ano1)
            Else
                GetnbTemporada = Trim(Ano1) & "/" & Trim(Ano2)
            End If
        Else
            ' Ids shorter than four characters come back whole, and an empty id gives an empty
            ' label.
            GetnbTemporada = Mid(idTemporada, 1, 4)
        End If
    End Function

#End Region

End Module
