' Helpers for building competition standings: they produce tie-break filter conditions, look up
' team names, total tennis games for and against, and return comma-separated lists of playoff or
' phase rivals. Some also fold previous-phase points into a team's standings row, or detect
' whether a phase's pairings meet more than once. They share the current competition, phase and
' classification type held in DatosGenerales.strCompe and DatosGenerales.strClf, tables in
' DsClasificacion, and the ODBC connection DatosGenerales.odbcMySQL. TenisGetJuegos drives
' GetNJuegosGanadosPerdidos, which totals each match row through SumarSets. Query failures do not
' throw: they end in an empty string, zero or False, mostly after WriteLog.
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.VisualBasic
Imports DRANEVIK
Imports System.Data.Odbc

Partial Module Mdl_Calculos

    ''' <summary>
    ''' Returns a filter condition matching the other teams of the same competition and group whose
    ''' tie-break values equal those of wRow. Which values must match depends on the classification
    ''' type. sOrder is returned as "Puesto" in every branch.
    ''' </summary>
    Public Function GetSentenciaSqlDeEmpate(TableName As String, wRow As DataRow, ByRef sOrder As String) As String
        Dim sSql As String = ""
        sOrder = ""
        ' Branches by tie-break rule: 11 and 8/9/14 match Puntos, goal difference and GF; 10
        ' matches Puntos and goal difference; 18 matches PG and PJ without Puntos; 22 matches
        ' Puntos, PG and PJ; 17/39 match Puntos and PJ; every other type matches Puntos only.
        Select Case DatosGenerales.strClf.iTipoClf
            Case 11
                sSql = "idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
                sSql = sSql & " AND Puntos = " & Trim(wRow("Puntos"))
                ' Goal difference is computed from the row and compared with the GF_GC column,
                ' e.g. GF 15 and GC 9 give "AND GF_GC = 6".
                sSql = sSql & " AND GF_GC = " & Trim(wRow("GF") - wRow("GC"))
                sSql = sSql & " AND GF = " & Trim(wRow("GF"))
                sSql = sSql & " AND idEquipo <> " & Trim(wRow("idEquipo"))
                ' Grupo is the only quoted value; the other values are inserted as bare numbers.
                sSql = sSql & " AND Grupo = '" & Trim(wRow("Grupo")) & "'"
                sOrder = "Puesto"

            Case 10
                sSql = "idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
                sSql = sSql & " AND Puntos = " & Trim(wRow("Puntos"))
                sSql = sSql & " AND GF_GC = " & Trim(wRow("GF") - wRow("GC"))
                sSql = sSql & " AND idEquipo <> " & Trim(wRow("idEquipo"))
                sSql = sSql & " AND Grupo = '" & Trim(wRow("Grupo")) & "'"
                sOrder = "Puesto"

            Case 8, 9, 14
                sSql = "idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
                sSql = sSql & " AND Puntos = " & Trim(wRow("Puntos"))
                sSql = sSql & " AND idEquipo <> " & Trim(wRow("idEquipo"))
                sSql = sSql & " AND Grupo = '" & Trim(wRow("Grupo")) & "'"
                sSql = sSql & " AND GF_GC  = " & Trim(wRow("GF") - wRow("GC"))
                sSql = sSql & " AND GF  = " & Trim(wRow("GF"))
                sOrder = "Puesto"

            Case 12, 15, 19, 23, 27, 31, 32, 45
                sSql = "idCompe = " & Trim(DatosGenerales.strCompe.idCompe) &
                    " AND Puntos = " & Trim(wRow("Puntos"))
                sSql = sSql & " AND idEquipo <> " & Trim(wRow("idEquipo"))
                sSql = sSql & " AND Grupo = '" & Trim(wRow("Grupo")) & "'"
                sOrder = "Puesto"

            Case 18
                sSql = "idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
                sSql = sSql & " AND PG = " & Trim(wRow("PG"))
                sSql = sSql & " AND PJ = " & Trim(wRow("PJ"))
                sSql = sSql & " AND idEquipo <> " & Trim(wRow("idEquipo"))
                sSql = sSql & " AND Grupo = '" & Trim(wRow("Grupo")) & "'"
                sOrder = "Puesto"

            Case 22
                sSql = "idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
                sSql = sSql & " AND Puntos = " & Trim(wRow("Puntos"))
                sSql = sSql & " AND PG = " & Trim(wRow("PG"))
                sSql = sSql & " AND PJ = " & Trim(wRow("PJ"))
                sSql = sSql & " AND idEquipo <> " & Trim(wRow("idEquipo"))
                sSql = sSql & " AND Grupo = '" & Trim(wRow("Grupo")) & "'"
                sOrder = "Puesto"

            Case 17, 39
                sSql = "idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
                sSql = sSql & " AND Puntos = " & Trim(wRow("Puntos"))
                sSql = sSql & " AND PJ = " & Trim(wRow("PJ"))
                sSql = sSql & " AND idEquipo <> " & Trim(wRow("idEquipo"))
                sSql = sSql & " AND Grupo = '" & Trim(wRow("Grupo")) & "'"
                sOrder = "Puesto"

            Case Else
                sSql = "idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
                sSql = sSql & " AND Puntos = " & Trim(wRow("Puntos"))
                sSql = sSql & " AND idEquipo <> " & Trim(wRow("idEquipo"))
                sSql = sSql & " AND Grupo = '" & Trim(wRow("Grupo")) & "'"
                sOrder = "Puesto"

        End Select

        Return sSql

    End Function

    Public Function GetNbEquipo(idEquipo As String) As String

        Dim rsTmp As DataTable
        Dim sSql As String
        Dim oDta As OdbcDataAdapter

        ' Sports 12, 112 and 212 always get an empty name without querying.
        If DatosGenerales.strCompe.idDeporte = 12 Or DatosGenerales.strCompe.idDeporte = 112 Or DatosGenerales.strCompe.idDeporte = 212 Then
            GetNbEquipo = ""
            Exit Function
        End If

        GetNbEquipo = ""

        ' The id is bound as an ODBC positional parameter rather than concatenated into the text.
        sSql = "SELECT nbEquipo FROM Equipos WHERE idEquipo = ?"

        oDta = New OdbcDataAdapter(sSql, DatosGenerales.odbcMySQL)
        oDta.SelectCommand.Parameters.AddWithValue("idEquipo", Trim(idEquipo))

        rsTmp = New DataTable

        Try
            oDta.Fill(rsTmp)
            oDta.Dispose()
        Catch ex As Exception
            ' A failed query is logged and the name stays empty.
            WriteLog(ex.ToString)
            Exit Function
        End Try
        oDta = Nothing

        ' An unknown id also yields an empty string.
        If rsTmp.Rows.Count > 0 Then
            GetNbEquipo = Trim(rsTmp.Rows(0).Item("nbEquipo"))
        End If

        rsTmp = Nothing

    End Function

    ''' <summary>
    ''' For every row of the named standings table in the current competition, stores games won in
    ''' GTF and games lost in GTC for the current phase.
    ''' </summary>
    Public Sub TenisGetJuegos(ByVal szTabla As String)

        Dim rsAux() As DataRow
        Dim i As Int16
        Dim wTable As DataTable
        Dim sSql As String

        wTable = DsClasificacion.Tables(szTabla)

        sSql = "idCompe = " & Trim(DatosGenerales.strCompe.idCompe)

        rsAux = wTable.Select(sSql)

        ' An empty Select result has UBound -1, so the loop does not run.
        For i = 0 To UBound(rsAux)
            rsAux(i)("GTF") = GetNJuegosGanadosPerdidos(rsAux(i)("idEquipo"), DatosGenerales.strClf.iCodFase, 1)
            rsAux(i)("GTC") = GetNJuegosGanadosPerdidos(rsAux(i)("idEquipo"), DatosGenerales.strClf.iCodFase, 0)
        Next

    End Sub

    ''' <summary>
    ''' Sums games across all of a team's matches in a phase, home and away. With idFavorContra = 1
    ''' it counts the team's own games, with 0 the opponent's. For example, a home match with ResL
    ''' 6,4 and an away match with ResV 3,6,7 give 10 + 16 = 26 games won. The total is accumulated
    ''' in the String return value.
    ''' </summary>
    Public Function GetNJuegosGanadosPerdidos(idEquipo As Integer, idFase As Short, idFavorContra As Short) As String
        Dim sSQl As String
        Dim rsAux As DataTable
        Dim oDta As OdbcDataAdapter

        Try

            GetNJuegosGanadosPerdidos = 0

            ' As home team the team's own results are the ResL columns; aliasing both sides to
            ' RES1..RES5 lets SumarSets read either.
            If idFavorContra = 1 Then
                sSQl = "SELECT ResL1  as RES1, ResL2  as RES2, ResL3   as RES3, ResL4   as RES4, ResL5 as RES5 FROM Calendario"
            Else
                sSQl = "SELECT ResV1 as RES1, ResV2  as RES2, ResV3  as RES3, ResV4  as RES4, ResV5  as RES5 FROM Calendario"
            End If

            sSQl = sSQl & " WHERE idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
            sSQl = sSQl & " AND idLoc = " & Trim(idEquipo)
            sSQl = sSQl & " AND  CodFase = " & Trim(idFase)

            oDta = New OdbcDataAdapter(sSQl, DatosGenerales.odbcMySQL)

            rsAux = New DataTable
            Try
                oDta.Fill(rsAux)
                oDta.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                ' If the home query fails, the result stays 0.
                Exit Function
            End Try
            oDta = Nothing

            For i As Integer = 0 To rsAux.Rows.Count - 1
                GetNJuegosGanadosPerdidos = GetNJuegosGanadosPerdidos + SumarSets(rsAux.Rows(i))
            Next

            rsAux = Nothing

            ' As visitor the sides swap: the team's own games are in ResV.
            If idFavorContra = 1 Then
                sSQl = "SELECT ResV1 as RES1, ResV2  as RES2, ResV3  as RES3, ResV4  as RES4, ResV5  as RES5 FROM Calendario"
            Else
                sSQl = "SELECT ResL1  as RES1, ResL2  as RES2, ResL3   as RES3, ResL4   as RES4, ResL5 as RES5 FROM Calendario"
            End If

            sSQl = sSQl & " WHERE idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
            sSQl = sSQl & " AND idVis = " & Trim(idEquipo)
            sSQl = sSQl & " AND  CodFase = " & Trim(idFase)

            oDta = New OdbcDataAdapter(sSQl, DatosGenerales.odbcMySQL)

            rsAux = New DataTable
            Try
                oDta.Fill(rsAux)
                oDta.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                ' If the away query fails, the home total already summed is returned.
                Exit Function
            End Try
            oDta = Nothing

            For i As Integer = 0 To rsAux.Rows.Count - 1
                ' A null set result counts as 0 games.
                GetNJuegosGanadosPerdidos = GetNJuegosGanadosPerdidos + SumarSets(rsAux.Rows(i))
            Next
            rsAux = Nothing

        Catch ex As Exception
            ' Any other error, such as a non-numeric set value in SumarSets, resets the result to
            ' 0.
            WriteLog(ex.ToString)
            GetNJuegosGanadosPerdidos = 0
        End Try
    End Function

    ''' <summary>
    ''' Adds the five set columns of one match row, skipping nulls, e.g. 6, 4, null, null, null give
    ''' 10.
    ''' </summary>
    Private Function SumarSets(wRow As DataRow) As Integer
        Dim nTotal As Integer = 0
        For Each sCol As String In {"RES1", "RES2", "RES3", "RES4", "RES5"}
            If Not IsDBNull(wRow(sCol)) Then nTotal = nTotal + CInt(wRow(sCol))
        Next
        Return nTotal
    End Function

    ''' <summary>
    ''' Returns the ids of the teams ranked 1 to 8 by PuestoC in the given conference, as a
    ''' comma-separated list ordered by PuestoC. The list excludes idEquipo and is read from the
    ''' standings of the previous Jornada. It is empty on failure or when no rows match.
    ''' </summary>
    Public Function NBA_GetRivalesPlayOff(ByVal Jornada As Short, ByVal idEquipo As Integer, ByVal sConferencia As String) As String

        Dim rsTmp As DataTable
        Dim i As Integer
        Dim sEquipos As String = ""
        Dim sSql As String
        Dim sGrupos As String
        Dim oDta As OdbcDataAdapter

        NBA_GetRivalesPlayOff = ""

        ' Only "E" selects groups 11 to 19; any other value, including an empty one, selects
        ' groups 21 to 29.
        If sConferencia = "E" Then
            sGrupos = "'11', '12', '13', '14','15', '16', '17', '18', '19'"
        Else
            sGrupos = "'21', '22', '23', '24','25', '26', '27', '28', '29'"
        End If

        sSql = "SELECT idEquipo FROM Clasificacion "

        sSql = sSql & " WHERE idCompe = " & Trim(DatosGenerales.strCompe.idCompe) & " AND Grupo IN (" & sGrupos & ")"

        ' Standings come from the round before the requested one, e.g. Jornada 30 reads Jornada
        ' 29.
        sSql = sSql & " AND Jornada = " & Trim(Jornada - 1)
        sSql = sSql & " AND PuestoC < 9 AND idEquipo <>  " & Trim(idEquipo)

        sSql = sSql & " ORDER By PuestoC"

        oDta = New OdbcDataAdapter(sSql, DatosGenerales.odbcMySQL)

        rsTmp = New DataTable
        Try
            oDta.Fill(rsTmp)
            oDta.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        oDta = Nothing

        ' Ids are joined with commas and no spaces, e.g. "4,17,9".
        For i = 0 To rsTmp.Rows.Count - 1
            If sEquipos = "" Then
                sEquipos = Trim(rsTmp.Rows(i).Item("idEquipo"))
            Else
                sEquipos = sEquipos & "," & Trim(rsTmp.Rows(i).Item("idEquipo"))
            End If
        Next

        rsTmp = Nothing

        NBA_GetRivalesPlayOff = sEquipos

    End Function

    ''' <summary>
    ''' Turns a team's points in ClasificacionTmp into a combined value: current points times 100
    ''' plus the value from GetPuntosCocienteFaseAnterior, e.g. 12 points and 57 give 1257. Current
    ''' points therefore dominate the ordering.
    ''' </summary>
    Public Sub SumarPuntosCocienteFaseAnterior(idCompe As Integer, idEquipo As Integer, idFase As Short)

        Dim sFiltro As String
        Dim rsAux() As DataRow

        Dim wTable As DataTable = DsClasificacion.Tables("ClasificacionTmp")

        ' The row is found through the competition in DatosGenerales; the idCompe argument is only
        ' passed on to GetPuntosCocienteFaseAnterior.
        sFiltro = "idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
        sFiltro = sFiltro & " AND idEquipo = " & Trim(idEquipo)


        rsAux = wTable.Select(sFiltro)
        If rsAux.Count > 0 Then
            ' Only the first matching row changes. A second call for the same team multiplies by
            ' 100 again, so the sub must run once per fresh row.
            rsAux(0)("Puntos") = rsAux(0)("Puntos") * 100 + GetPuntosCocienteFaseAnterior(idCompe, idFase, idEquipo, rsAux(0))
        End If

    End Sub

    ''' <summary>
    ''' Returns the comma-separated ids of the teams placed at or above MaxClf in the group where
    ''' idEquipo last played in the given phase. Positions are taken at that group's last Jornada
    ''' for the team, and idEquipo itself is left out.
    ''' </summary>
    Public Function GetRivalesDeUnaFaseUsandoClasificacion(idCompe As Integer, idEquipo As Integer, idFase As Short, MaxClf As Short) As String
        Dim rsTmp As DataTable
        Dim i As Integer
        Dim sSql As String
        Dim sGrupo As String
        Dim Jornada As Integer
        Dim oDta As OdbcDataAdapter
        Dim sEquipo As String

        GetRivalesDeUnaFaseUsandoClasificacion = ""

        ' One row per group ordered by its highest Jornada, so the first row holds the last group
        ' and its highest Jornada. No rows when the team has none in the phase.
        sSql = "SELECT Grupo, MAX(Jornada) as Jornada FROM Clasificacion "

        sSql = sSql & " WHERE idCompe =" & Trim(idCompe)
        sSql = sSql & " AND idEquipo =  " & Trim(idEquipo)
        sSql = sSql & " AND CodFase = " & Trim(idFase)
        sSql = sSql & " GROUP BY Grupo ORDER BY MAX(Jornada) DESC"

        rsTmp = New DataTable

        oDta = New OdbcDataAdapter(sSql, DatosGenerales.odbcMySQL)
        Try
            oDta.Fill(rsTmp)
            oDta.Dispose()
        Catch ex As Exception
            ' Query failures here return an empty string without being logged.
            Exit Function
        End Try
        oDta = Nothing

        If rsTmp.Rows.Count > 0 Then ' Tomamos el último grupo.
            sGrupo = rsTmp.Rows(0).Item("Grupo")
            Jornada = rsTmp.Rows(0).Item("Jornada")
        Else
            ' With no standings for the team, the group "zz" is used and Jornada keeps its default
            ' of 0.
            sGrupo = "zz"
        End If

        sSql = "SELECT idEquipo FROM Clasificacion "

        sSql = sSql & " WHERE idCompe =" & Trim(idCompe)
        ' Puesto <= MaxClf keeps the top places, e.g. MaxClf 2 keeps first and second.
        sSql = sSql & " AND Puesto <=  " & Trim(MaxClf)
        sSql = sSql & " AND Grupo =  ?"
        sSql = sSql & " AND CodFase = " & Trim(idFase)
        sSql = sSql & " AND idEquipo <> " & Trim(idEquipo)
        sSql = sSql & " AND Jornada = " & Trim(Jornada)

        rsTmp = New DataTable

        oDta = New OdbcDataAdapter(sSql, DatosGenerales.odbcMySQL)
        oDta.SelectCommand.Parameters.AddWithValue("Grupo", Trim(sGrupo))
        Try
            oDta.Fill(rsTmp)
            oDta.Dispose()
        Catch ex As Exception
            Exit Function
        End Try
        oDta = Nothing

        sEquipo = ""
        For i = 0 To rsTmp.Rows.Count - 1
            If sEquipo = "" Then
                sEquipo = Trim(rsTmp.Rows(i).Item("idEquipo"))
            Else
                sEquipo = sEquipo & "," & Trim(rsTmp.Rows(i).Item("idEquipo"))
            End If
        Next

        rsTmp = Nothing

        GetRivalesDeUnaFaseUsandoClasificacion = sEquipo

    End Function
    ''' <summary>
    ''' Reports whether the phase's matches outnumber its distinct pairings, i.e. whether some
    ''' pairings are played more than once.
    ''' </summary>
    Public Function CheckIfHayIdaYVuelta(idCompe As Integer, idFase As Integer) As Boolean
        Dim sSql As String
        Dim wTable As DataTable
        Dim oDta As OdbcDataAdapter

        CheckIfHayIdaYVuelta = False

        ' LEAST and GREATEST order each pair, so A against B and B against A count as one pairing
        ' in nLoc, while nPar counts every match.
        sSql = "SELECT COUNT(DISTINCT LEAST(idLoc, idVis), GREATEST(idLoc, idVis)) as nLoc, COUNT(idCal) as nPar "
        sSql = sSql & " FROM Calendario WHERE idCompe = " & Trim(idCompe)
        sSql = sSql & " AND CodFase =" & Trim(idFase)

        Try
            wTable = New DataTable
            oDta = New OdbcDataAdapter(sSql, DatosGenerales.odbcMySQL)
            oDta.Fill(wTable)
            oDta.Dispose()
        Catch ex As Exception
            ' A failed query is logged and treated as single-leg.
            CheckIfHayIdaYVuelta = False
            WriteLog(ex.ToString)
            Exit Function
        End Try
        oDta = Nothing

        If wTable.Rows.Count > 0 Then
            ' Each pairing appearing once means one leg per pairing, e.g. 6 matches and 6 pairings
            ' give False, while 12 matches and 6 pairings give True. An empty phase gives 0 = 0 and
            ' so False.
            If wTable.Rows(0).Item("nLoc") = wTable.Rows(0).Item("nPar") Then
                ' Any difference gives True, even when only one pairing is repeated.
                CheckIfHayIdaYVuelta = False
            Else
                CheckIfHayIdaYVuelta = True
            End If
        Else
            CheckIfHayIdaYVuelta = False
        End If
        wTable = Nothing

    End Function
End Module
