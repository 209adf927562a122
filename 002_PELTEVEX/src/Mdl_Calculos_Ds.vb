' Builds a per-team classification work table inside a DataSet from match calendar rows read over
' ODBC. GetEquiposFromCalendarioDS clears the named table and adds one row per team found in the
' calendar for the current competition and fase, with every counter column set to zero.
' Clf_CalculosGeneralesDS then reads those rows back and adds each team's played, won, drawn and
' lost matches, points and goals, split into home and away. Both read the competition, fase and
' round range from shared DatosGenerales state, and the first function may write the chosen fase
' back into strClf.iCodFase, which the totals queries then use, so it should run first. Both share
' DatosGenerales.odbcAdapter, log errors with WriteLog and return 0 on success or a negative code.
Option Explicit On
Option Infer Off

Imports System.Data.odbc

Module Mdl_Calculos_Ds

    ''' <summary>
    ''' Obtiene los ids de los equipos que participan en el calendario
    ''' </summary>
    Public Function GetEquiposFromCalendarioDS(ByVal ds1 As DataSet, ByVal szTabla As String) As Integer
        ' Returns 0 on success and -1000 on any failure. The table szTabla in ds1 must already
        ' have the named columns written below, and it treats every column at index 6 or above as
        ' a numeric counter.
        Dim dtRdo As DataTable = Nothing
        Dim iNumEquipos As Integer = 0
        Dim iRdo As Integer = 0
        Dim iCodFase As Short
        Dim sSQL As String
        Dim drwNew As DataRow
        Dim iCol As Short
        Dim dtWrk As DataTable = ds1.Tables(szTabla)

        ' Each call rebuilds the list from scratch, so rows from an earlier competition or fase
        ' never survive; after a failure the table is left empty or partly filled.
        dtWrk.Rows.Clear()

        ' For competition type 2, CodFase 0 is replaced by the highest fase, and every later step
        ' reads that fase from strClf. For other types, CodFase 0 is queried as it stands.
        If DatosGenerales.strCompe.idTipoCompe = 2 Then
            'Comprobar si Fase > fase truncada
            If DatosGenerales.strClf.iCodFase = 0 Then
                iCodFase = GetFaseMasAlta()
                ' Because of this write-back, a second call for the same competition takes the
                ' Else branch, since strClf.iCodFase is no longer 0.
                DatosGenerales.strClf.iCodFase = iCodFase
            Else
                iCodFase = DatosGenerales.strClf.iCodFase
            End If
        Else
            iCodFase = DatosGenerales.strClf.iCodFase
        End If

        iRdo = 0

        Try
            'por competición
            Select Case DatosGenerales.strCompe.idTipoCompe
                ' Davis reads CalendarioDavis. Each half of the UNION collects one side of the
                ' match, and UNION drops duplicate rows, so a team that is home twice and away
                ' once in group A gives a single row (id, A, 0). A team listed in two groups gives
                ' two rows. Rows with idEstado 100, ids of 0 or below, and ids with no Equipos row
                ' are all left out.
                Case 11 'DAvis
                    sSQL = ""
                    sSQL = sSQL & "SELECT DISTINCT CAL.idLoc as idEq, CAL.Grupo as Gr, 0 as idDobles "
                    sSQL = sSQL & " FROM CalendarioDavis CAL, Equipos EQ"
                    sSQL = sSQL & " WHERE idCompe =" & Trim(DatosGenerales.strCompe.idCompe)
                    sSQL = sSQL & " AND idLoc > 0"
                    sSQL = sSQL & " AND CodFase = " & Trim(iCodFase)
                    sSQL = sSQL & " AND idEstado <> 100"
                    sSQL = sSQL & " AND EQ.idEquipo = CAL.idLoc"

                    sSQL = sSQL & " UNION "
                    sSQL = sSQL & "SELECT DISTINCT CAL.idVis as idEq, CAL.Grupo as Gr, 0 as idDobles "
                    sSQL = sSQL & " FROM CalendarioDavis CAL, Equipos EQ"
                    sSQL = sSQL & " WHERE idCompe =" & Trim(DatosGenerales.strCompe.idCompe)
                    sSQL = sSQL & " AND idVis > 0"
                    sSQL = sSQL & " AND CodFase = " & Trim(iCodFase)
                    sSQL = sSQL & " AND idEstado <> 100"
                    sSQL = sSQL & " AND EQ.idEquipo = CAL.idVis"

                ' Unlike the other cases, the group here comes from the team's Equipos record
                ' (EQ.Grupo), not from the calendar row.
                Case 4 'Penya
                    sSQL = "SELECT DISTINCT CAL.idLoc as idEq, EQ.Grupo as Gr, 0 as idDobles  FROM Calendario CAL, Equipos EQ"
                    sSQL = sSQL & " WHERE idCompe =" & Trim(DatosGenerales.strCompe.idCompe)
                    sSQL = sSQL & " AND idLoc > 0"
                    sSQL = sSQL & " AND idEstado <> 100"
                    sSQL = sSQL & " AND CodFase = " & Trim(iCodFase)
                    sSQL = sSQL & " AND EQ.idEquipo = CAL.idLoc"

                    sSQL = sSQL & " UNION "
                    sSQL = sSQL & "SELECT DISTINCT CAL.idVis as idEq, EQ.Grupo as Gr, 0 as idDobles  FROM Calendario CAL, Equipos EQ"
                    sSQL = sSQL & " WHERE idCompe =" & Trim(DatosGenerales.strCompe.idCompe)
                    sSQL = sSQL & " AND idVis > 0"
                    sSQL = sSQL & " AND idEstado <> 100"
                    sSQL = sSQL & " AND CodFase = " & Trim(iCodFase)
                    sSQL = sSQL & " AND EQ.idEquipo = CAL.idVis"

                Case Else 'Resto de deportes
                    Select Case DatosGenerales.strCompe.idDeporte
                        ' Table tennis has no join to Equipos, so calendar ids without an Equipos
                        ' row are kept. Because UNION compares all three columns, one idEq paired
                        ' with several idEquipoLoc/idEquipoVis values gives one row per pair.
                        Case 12, 112, 212 'TenisMesa
                            sSQL = ""
                            sSQL = sSQL & "SELECT DISTINCT idLoc as idEq, Grupo as Gr, idEquipoLoc as idDobles"
                            sSQL = sSQL & " FROM Calendario"
                            sSQL = sSQL & " WHERE idCompe =" & Trim(DatosGenerales.strCompe.idCompe)
                            sSQL = sSQL & " AND idLoc > 0"
                            sSQL = sSQL & " AND CodFase = " & Trim(iCodFase)
                            sSQL = sSQL & " AND idEstado <> 100"

                            sSQL = sSQL & " UNION "
                            sSQL = sSQL & "SELECT DISTINCT idVis as idEq, Grupo as Gr, idEquipoVis as idDobles"
                            sSQL = sSQL & " FROM Calendario"
                            sSQL = sSQL & " WHERE idCompe =" & Trim(DatosGenerales.strCompe.idCompe)
                            sSQL = sSQL & " AND idVis > 0"
                            sSQL = sSQL & " AND CodFase = " & Trim(iCodFase)
                            sSQL = sSQL & " AND idEstado <> 100"

                        Case Else
                            Select Case DatosGenerales.strClf.iTipoClf
                                ' Classification type 20 selects only the home side, so a team
                                ' that appears only as visitor in this fase gets no row.
                                Case 20

                                    sSQL = ""
                                    sSQL = sSQL & "SELECT DISTINCT CAL.idLoc as idEq, CAL.Grupo as Gr, 0 as idDobles "
                                    sSQL = sSQL & " FROM Calendario CAL, Equipos EQ"
                                    sSQL = sSQL & " WHERE idCompe =" & Trim(DatosGenerales.strCompe.idCompe)
                                    sSQL = sSQL & " AND idLoc > 0"
                                    sSQL = sSQL & " AND CodFase = " & Trim(iCodFase)
                                    sSQL = sSQL & " AND idEstado <> 100"
                                    sSQL = sSQL & " AND EQ.idEquipo = CAL.idLoc"

                                Case Else

                                    ' All other sports and classification types collect both home
                                    ' and away teams, joined to Equipos, with the group taken from
                                    ' the calendar row.
                                    sSQL = ""
                                    sSQL = sSQL & "SELECT DISTINCT CAL.idLoc as idEq, CAL.Grupo as Gr, 0 as idDobles "
                                    sSQL = sSQL & " FROM Calendario CAL, Equipos EQ"
                                    sSQL = sSQL & " WHERE idCompe =" & Trim(DatosGenerales.strCompe.idCompe)
                                    sSQL = sSQL & " AND idLoc > 0"
                                    sSQL = sSQL & " AND CodFase = " & Trim(iCodFase)
                                    sSQL = sSQL & " AND idEstado <> 100"
                                    sSQL = sSQL & " AND EQ.idEquipo = CAL.idLoc"

                                    sSQL = sSQL & " UNION "
                                    sSQL = sSQL & "SELECT DISTINCT CAL.idVis as idEq, CAL.Grupo as Gr, 0 as idDobles "
                                    sSQL = sSQL & " FROM Calendario CAL, Equipos EQ"
                                    sSQL = sSQL & " WHERE idCompe =" & Trim(DatosGenerales.strCompe.idCompe)
                                    sSQL = sSQL & " AND idVis > 0"
                                    sSQL = sSQL & " AND CodFase = " & Trim(iCodFase)
                                    sSQL = sSQL & " AND idEstado <> 100"
                                    sSQL = sSQL & " AND EQ.idEquipo = CAL.idVis"

                            End Select
                    End Select
            End Select

            'Para obtener los ID's en lugar de pasar parametros
            DatosGenerales.odbcAdapter = New OdbcDataAdapter(sSQL, DatosGenerales.odbcMySQL)
            ' The result goes into a fresh local table; only its values are copied into dtWrk
            ' below.
            dtRdo = New DataTable
            Try

                DatosGenerales.odbcAdapter.Fill(dtRdo)
                DatosGenerales.odbcAdapter.Dispose()

            Catch exOdbc As Exception
                ' A failed query is logged and the function returns -1000 with the table left
                ' empty. The debug dump is skipped.
                WriteLog(exOdbc.ToString)
                iRdo = -1000
                GoTo salir
            End Try
            DatosGenerales.odbcAdapter = Nothing

            ' One work row is added per result row. An empty result skips the loop, leaving the
            ' table empty, and the function still returns 0.
            For iNumEquipos = 0 To (dtRdo.Rows.Count - 1)

                drwNew = dtWrk.NewRow

                ' idCompe is set so that the Select filter in Clf_CalculosGeneralesDS finds these
                ' rows.
                drwNew("idCompe") = DatosGenerales.strCompe.idCompe
                ' Only the table-tennis query returns a non-zero idDobles. When it does, that
                ' value becomes idEquipo instead of idEq, so each idEq/idDobles pair gives its own
                ' row. A null idDobles, a pair not filled in, counts as 0.
                If IsDBNull(dtRdo.Rows(iNumEquipos).Item("idDobles")) OrElse dtRdo.Rows(iNumEquipos).Item("idDobles") = 0 Then
                    drwNew("idEquipo") = dtRdo.Rows(iNumEquipos).Item("idEq")
                    ' nbEquipo is filled only in debug mode; otherwise the column keeps its
                    ' default.
                    If DatosGenerales.Datos_Param.idDebug = 1 Then
                        drwNew("nbEquipo") = GetNbEquipo(CStr(dtRdo.Rows(iNumEquipos).Item("idEq")))
                    End If
                Else
                    If DatosGenerales.Datos_Param.idDebug = 1 Then
                        drwNew("nbEquipo") = ""
                    End If
                    ' For a doubles pair, the stored idEquipo is the pair id.
                    ' Clf_CalculosGeneralesDS matches it against idEquipoLoc/idEquipoVis when
                    ' Division is 2.
                    drwNew("idEquipo") = dtRdo.Rows(iNumEquipos).Item("idDobles")
                End If

                ' CodFase is the value after the type-2 resolution above, and Jornada is always
                ' the end round strClf.iJorFin.
                drwNew("CodFase") = iCodFase
                drwNew("Jornada") = DatosGenerales.strClf.iJorFin

                ' A null group becomes an empty string, and any other value is trimmed.
                If Not IsDBNull(dtRdo.Rows(iNumEquipos).Item("Gr")) Then
                    drwNew("Grupo") = Trim(CStr(dtRdo.Rows(iNumEquipos).Item("Gr")))
                Else
                    drwNew("Grupo") = ""
                End If

                ' Every counter column starts at 0 so the running sums in Clf_CalculosGeneralesDS
                ' begin from zero. For example, a 25-column table gets 0 in columns 6 through 24.
                For iCol = 6 To CShort(dtWrk.Columns.Count - 1)
                    drwNew(iCol) = 0
                Next

                dtWrk.Rows.Add(drwNew)
            Next

            dtRdo = Nothing
        Catch ex As Exception
            ' An error here also gives -1000, but unlike the query failure it still reaches the
            ' debug dump below.
            iRdo = -1000
            WriteLog(ex.ToString)
        End Try


        ' In debug mode the filled table is written out through WriteToFileDataTable.
        If DatosGenerales.Datos_Param.idDebug = 1 Then
            WriteToFileDataTable("GetEquiposFromCalendarioDS", ds1, szTabla)
        End If

salir:
        Return iRdo

    End Function

    ''' <summary>
    ''' Calcula partidos jugados, partidos ganados, etc...
    ''' </summary>
    Public Function Clf_CalculosGeneralesDS(ByVal ds1 As DataSet, ByVal szTabla As String, ByVal iCodFase As Short, ByVal iJorInicial As Short, ByVal iJorFinal As Short) As Integer

        ' Returns 0 on success and -10000 on failure. Totals are added onto the values already in
        ' each row, so they are cumulative. Calling this twice without rebuilding the table
        ' through GetEquiposFromCalendarioDS would count every match twice.
        Dim iReturn As Integer = 0
        Dim dtRdo As DataTable = Nothing
        Dim iRow As Integer
        Dim szSQL As String
        Dim iOrden As Integer
        Dim szTablaCalendario As String
        Dim drwSets() As DataRow
        Dim dtWrk As DataTable = ds1.Tables(szTabla)
        Dim szCampoLoc As String
        Dim szCampoVis As String
        Dim iNumEquipos As Short
        Dim szWrk As String


        ' The same calendar table is used for both the totals query and the pending-match query
        ' below.
        If DatosGenerales.strCompe.idTipoCompe = 11 Then 'Davis
            szTablaCalendario = "CalendarioDavis"
        Else
            szTablaCalendario = "Calendario"
        End If

        Select Case DatosGenerales.strCompe.idDeporte
            Case 112, 212, 12
                ' With Division 2 in table tennis, teams are matched on idEquipoLoc/idEquipoVis,
                ' the same ids GetEquiposFromCalendarioDS stores when idDobles is non-zero.
                ' Otherwise idLoc/idVis are used.
                If DatosGenerales.strCompe.Division = 2 Then
                    szCampoLoc = "idEquipoLoc"
                    szCampoVis = "idEquipoVis"
                Else
                    szCampoLoc = "idLoc"
                    szCampoVis = "idVis"
                End If
            Case Else
                szCampoLoc = "idLoc"
                szCampoVis = "idVis"
        End Select


        iReturn = 0

        Try

            'Solo actualizo los equipos que me pasan en el dataset
            drwSets = dtWrk.Select("idCompe = " & Trim(DatosGenerales.strCompe.idCompe))

            For iNumEquipos = 0 To CShort(UBound(drwSets))

                'Partidos Perdidos Local
                szSQL = "SELECT ""PL"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResLoc),0) AS NGF, IFNULL(SUM(ResVis),0) AS NGC FROM " & szTablaCalendario
                ' Each of the six SELECTs tags its row with LV (PL, PV, GL, GV, EL, EV). NGF is
                ' always the team's own score and NGC the opponent's, so they are already oriented
                ' to the team. An aggregate with no GROUP BY returns exactly one row, so six rows
                ' come back, and IFNULL turns an empty SUM into 0.
                szSQL = szSQL & " WHERE idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
                szSQL = szSQL & " AND " & szCampoLoc & " = " & Trim(CStr(CInt(drwSets(iNumEquipos).Item("idEquipo"))))
                ' The fase and round range are read from DatosGenerales.strClf, the values
                ' GetEquiposFromCalendarioDS may have resolved.
                szSQL = szSQL & " AND CodFase = " & Trim(CStr(DatosGenerales.strClf.iCodFase))
                szSQL = szSQL & " AND Jornada >= " & Trim(CStr(DatosGenerales.strClf.iJorIni))
                szSQL = szSQL & " AND Jornada <= " & Trim(CStr(DatosGenerales.strClf.iJorFin))

                ' With iClfFin = 1 only matches in state 7 count. Otherwise states 1 to 7 count,
                ' so a match in state 3 is included in a provisional classification but not in a
                ' final one.
                If DatosGenerales.Datos_Param.iClfFin = 1 Then
                    szSQL = szSQL & " AND idEstado = 7"
                Else
                    szSQL = szSQL & " AND idEstado > 0"
                    szSQL = szSQL & " AND idEstado <= 7"
                End If

                ' A home loss is fewer goals, or level goals with fewer penalties. For example,
                ' 2-2 with penalties 3-4 is PL for the home team and GV for the visitor. Level
                ' goals with level penalties fall to the EL/EV queries.
                szSQL = szSQL & " AND ((ResLoc < ResVis) OR (ResLoc = ResVis AND  PenLoc < PenVis))"

                szSQL = szSQL & " UNION ALL "

                'Partidos Perdidos Visitante

                szSQL = szSQL & "SELECT ""PV"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResVis),0) AS NGF, IFNULL(SUM(ResLoc),0) AS NGC FROM " & szTablaCalendario
                szSQL = szSQL & " WHERE idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
                szSQL = szSQL & " AND " & szCampoVis & " = " & Trim(CStr(CInt(drwSets(iNumEquipos).Item("idEquipo"))))
                szSQL = szSQL & " AND CodFase = " & Trim(CStr(DatosGenerales.strClf.iCodFase))
                szSQL = szSQL & " AND Jornada >= " & Trim(CStr(DatosGenerales.strClf.iJorIni))
                szSQL = szSQL & " AND Jornada <= " & Trim(CStr(DatosGenerales.strClf.iJorFin))
                If DatosGenerales.Datos_Param.iClfFin = 1 Then
                    szSQL = szSQL & " AND idEstado = 7"
                Else
                    szSQL = szSQL & " AND idEstado > 0"
                    szSQL = szSQL & " AND idEstado <= 7"
                End If

                ' The mirror of the home loss: the visitor lost when the home side scored more, or
                ' won on penalties after level goals.
                szSQL = szSQL & " AND ((ResLoc > ResVis) OR (ResLoc = ResVis AND  PenLoc > PenVis))"

                szSQL = szSQL & " UNION ALL "

                'Partidos Ganados Local
                szSQL = szSQL & "SELECT ""GL"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResLoc),0) AS NGF, IFNULL(SUM(ResVis),0) AS NGC FROM " & szTablaCalendario
                szSQL = szSQL & " WHERE idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
                szSQL = szSQL & " AND " & szCampoLoc & " = " & Trim(CStr(CInt(drwSets(iNumEquipos).Item("idEquipo"))))
                szSQL = szSQL & " AND CodFase = " & Trim(CStr(DatosGenerales.strClf.iCodFase))
                szSQL = szSQL & " AND Jornada >= " & Trim(CStr(DatosGenerales.strClf.iJorIni))
                szSQL = szSQL & " AND Jornada <= " & Trim(CStr(DatosGenerales.strClf.iJorFin))

                If DatosGenerales.Datos_Param.iClfFin = 1 Then
                    szSQL = szSQL & " AND idEstado = 7"
                Else
                    szSQL = szSQL & " AND idEstado > 0"
                    szSQL = szSQL & " AND idEstado <= 7"
                End If

                szSQL = szSQL & " AND ((ResLoc > ResVis) OR (ResLoc = ResVis AND  PenLoc > PenVis))"

                szSQL = szSQL & " UNION ALL "

                'Partidos Ganados Visitante

                szSQL = szSQL & "SELECT ""GV"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResVis),0) AS NGF, IFNULL(SUM(ResLoc),0) AS NGC FROM " & szTablaCalendario
                szSQL = szSQL & " WHERE idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
                szSQL = szSQL & " AND " & szCampoVis & " = " & Trim(CStr(CInt(drwSets(iNumEquipos).Item("idEquipo"))))
                szSQL = szSQL & " AND CodFase = " & Trim(CStr(DatosGenerales.strClf.iCodFase))
                szSQL = szSQL & " AND Jornada >= " & Trim(CStr(DatosGenerales.strClf.iJorIni))
                szSQL = szSQL & " AND Jornada <= " & Trim(CStr(DatosGenerales.strClf.iJorFin))

                If DatosGenerales.Datos_Param.iClfFin = 1 Then
                    szSQL = szSQL & " AND idEstado = 7"
                Else
                    szSQL = szSQL & " AND idEstado > 0"
                    szSQL = szSQL & " AND idEstado <= 7"
                End If

                szSQL = szSQL & " AND ((ResLoc < ResVis) OR (ResLoc = ResVis AND  PenLoc < PenVis))"

                szSQL = szSQL & " UNION ALL "

                'Partidos Empatados Local
                szSQL = szSQL & "SELECT ""EL"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResLoc),0) AS NGF, IFNULL(SUM(ResVis),0) AS NGC FROM " & szTablaCalendario
                szSQL = szSQL & " WHERE idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
                szSQL = szSQL & " AND " & szCampoLoc & " = " & Trim(CStr(CInt(drwSets(iNumEquipos).Item("idEquipo"))))
                szSQL = szSQL & " AND CodFase = " & Trim(CStr(DatosGenerales.strClf.iCodFase))
                szSQL = szSQL & " AND Jornada >= " & Trim(CStr(DatosGenerales.strClf.iJorIni))
                szSQL = szSQL & " AND Jornada <= " & Trim(CStr(DatosGenerales.strClf.iJorFin))

                If DatosGenerales.Datos_Param.iClfFin = 1 Then
                    szSQL = szSQL & " AND idEstado = 7"
                Else
                    szSQL = szSQL & " AND idEstado > 0"
                    szSQL = szSQL & " AND idEstado <= 7"
                End If

                ' A draw needs equal goals and equal penalties. Any penalty difference moves the
                ' match into a win or a loss.
                szSQL = szSQL & " AND ResLoc = ResVis"
                szSQL = szSQL & " AND PenLoc = PenVis"

                szSQL = szSQL & " UNION ALL "

                'Partidos Empatados Visitante
                szSQL = szSQL & "SELECT ""EV"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResVis),0) AS NGF, IFNULL(SUM(ResLoc),0) AS NGC FROM " & szTablaCalendario
                szSQL = szSQL & " WHERE idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
                szSQL = szSQL & " AND " & szCampoVis & " = " & Trim(CStr(CInt(drwSets(iNumEquipos).Item("idEquipo"))))
                szSQL = szSQL & " AND CodFase = " & Trim(CStr(DatosGenerales.strClf.iCodFase))
                szSQL = szSQL & " AND Jornada >= " & Trim(CStr(DatosGenerales.strClf.iJorIni))
                szSQL = szSQL & " AND Jornada <= " & Trim(CStr(DatosGenerales.strClf.iJorFin))

                If DatosGenerales.Datos_Param.iClfFin = 1 Then
                    szSQL = szSQL & " AND idEstado = 7"
                Else
                    szSQL = szSQL & " AND idEstado > 0"
                    szSQL = szSQL & " AND idEstado <= 7"
                End If

                szSQL = szSQL & " AND ResLoc = ResVis"
                szSQL = szSQL & " AND PenLoc = PenVis"

                'Para obtener los ID's en lugar de pasar parametros
                DatosGenerales.odbcAdapter = New OdbcDataAdapter(szSQL, DatosGenerales.odbcMySQL)
                dtRdo = New DataTable
                Try

                    DatosGenerales.odbcAdapter.Fill(dtRdo)
                    DatosGenerales.odbcAdapter.Dispose()

                Catch exOdbc As Exception
                    WriteLog(exOdbc.ToString)
                    iReturn = -10000
                    GoTo salir
                End Try
                DatosGenerales.odbcAdapter = Nothing

                'Para que solo recorra 1 vez el dataset de resultados, ya que en Competiciones sin eliminatorias(Ligas) llegan todos los equipos
                For iRow = 0 To dtRdo.Rows.Count - 1
                    ' Every tagged row adds to PJ, so PJ always equals PG + PE + PP. For example,
                    ' GL 3, GV 1, PL 2, PV 0, EL 1, EV 2 gives PJ 9, PJC 6, PJF 3, PG 4, PP 2, PE
                    ' 3.
                    drwSets(iNumEquipos).Item("PJ") = drwSets(iNumEquipos).Item("PJ") + dtRdo.Rows(iRow).Item("NPJ")

                    szWrk = Trim(CStr(dtRdo.Rows(iRow).Item("LV")))

                    If szWrk = "GL" Then

                        ' PJC counts home matches; the GL, PL and EL branches feed it, and the GV,
                        ' PV and EV branches feed PJF.
                        drwSets(iNumEquipos).Item("PJC") = drwSets(iNumEquipos).Item("PJC") + dtRdo.Rows(iRow).Item("NPJ")

                        'Partido ganados Local
                        drwSets(iNumEquipos).Item("PG") = drwSets(iNumEquipos).Item("PG") + dtRdo.Rows(iRow).Item("NPJ")
                        drwSets(iNumEquipos).Item("PGC") = drwSets(iNumEquipos).Item("PGC") + dtRdo.Rows(iRow).Item("NPJ")

                        'Calculo puntos
                        drwSets(iNumEquipos).Item("Puntos") = drwSets(iNumEquipos).Item("Puntos") + (dtRdo.Rows(iRow).Item("NPJ") * DatosGenerales.strClf.pGanar)
                        ' Points are NPJ times the per-result value. With 3 home wins and pGanar =
                        ' 3, both Puntos and PuntosC gain 9.
                        drwSets(iNumEquipos).Item("PuntosC") = drwSets(iNumEquipos).Item("PuntosC") + (dtRdo.Rows(iRow).Item("NPJ") * DatosGenerales.strClf.pGanar)

                        'calculo goles
                        drwSets(iNumEquipos).Item("GF") = drwSets(iNumEquipos).Item("GF") + dtRdo.Rows(iRow).Item("NGF")
                        ' Because NGF and NGC are already oriented, every branch adds them into GF
                        ' and GC the same way. Home branches also add into GFC and GCC, and away
                        ' branches into GFF and GCF.
                        drwSets(iNumEquipos).Item("GFC") = drwSets(iNumEquipos).Item("GFC") + dtRdo.Rows(iRow).Item("NGF")
                        drwSets(iNumEquipos).Item("GC") = drwSets(iNumEquipos).Item("GC") + dtRdo.Rows(iRow).Item("NGC")
                        drwSets(iNumEquipos).Item("GCC") = drwSets(iNumEquipos).Item("GCC") + dtRdo.Rows(iRow).Item("NGC")

                    ElseIf szWrk = "GV" Then

                        '*** Partidos Jugados fuera
                        drwSets(iNumEquipos).Item("PJF") = drwSets(iNumEquipos).Item("PJF") + dtRdo.Rows(iRow).Item("NPJ")

                        '*** Partidos ganados Visitante
                        drwSets(iNumEquipos).Item("PG") = drwSets(iNumEquipos).Item("PG") + dtRdo.Rows(iRow).Item("NPJ")
                        drwSets(iNumEquipos).Item("PGF") = drwSets(iNumEquipos).Item("PGF") + dtRdo.Rows(iRow).Item("NPJ")

                        '*** Calculo puntos
                        drwSets(iNumEquipos).Item("Puntos") = drwSets(iNumEquipos).Item("Puntos") + (dtRdo.Rows(iRow).Item("NPJ") * DatosGenerales.strClf.pGanar)
                        ' PuntosF collects the away share of Puntos, so before the sanction below
                        ' Puntos equals PuntosC + PuntosF.
                        drwSets(iNumEquipos).Item("PuntosF") = drwSets(iNumEquipos).Item("PuntosF") + (dtRdo.Rows(iRow).Item("NPJ") * DatosGenerales.strClf.pGanar)

                        '*** calculo goles
                        drwSets(iNumEquipos).Item("GF") = drwSets(iNumEquipos).Item("GF") + dtRdo.Rows(iRow).Item("NGF")
                        drwSets(iNumEquipos).Item("GFF") = drwSets(iNumEquipos).Item("GFF") + dtRdo.Rows(iRow).Item("NGF")
                        drwSets(iNumEquipos).Item("GC") = drwSets(iNumEquipos).Item("GC") + dtRdo.Rows(iRow).Item("NGC")
                        drwSets(iNumEquipos).Item("GCF") = drwSets(iNumEquipos).Item("GCF") + dtRdo.Rows(iRow).Item("NGC")

                    ElseIf szWrk = "PL" Then

                        drwSets(iNumEquipos).Item("PJC") = drwSets(iNumEquipos).Item("PJC") + dtRdo.Rows(iRow).Item("NPJ")

                        '*** Partidos PERDIDOS Local
                        drwSets(iNumEquipos).Item("PP") = drwSets(iNumEquipos).Item("PP") + dtRdo.Rows(iRow).Item("NPJ")
                        drwSets(iNumEquipos).Item("PPC") = drwSets(iNumEquipos).Item("PPC") + dtRdo.Rows(iRow).Item("NPJ")

                        '*** Calculo puntos
                        drwSets(iNumEquipos).Item("Puntos") = drwSets(iNumEquipos).Item("Puntos") + (dtRdo.Rows(iRow).Item("NPJ") * DatosGenerales.strClf.pPerder)
                        ' Losses score pPerder per match, using the same formula as wins.
                        drwSets(iNumEquipos).Item("PuntosC") = drwSets(iNumEquipos).Item("PuntosC") + (dtRdo.Rows(iRow).Item("NPJ") * DatosGenerales.strClf.pPerder)

                        '*** calculo goles
                        drwSets(iNumEquipos).Item("GF") = drwSets(iNumEquipos).Item("GF") + dtRdo.Rows(iRow).Item("NGF")
                        drwSets(iNumEquipos).Item("GFC") = drwSets(iNumEquipos).Item("GFC") + dtRdo.Rows(iRow).Item("NGF")
                        drwSets(iNumEquipos).Item("GC") = drwSets(iNumEquipos).Item("GC") + dtRdo.Rows(iRow).Item("NGC")
                        drwSets(iNumEquipos).Item("GCC") = drwSets(iNumEquipos).Item("GCC") + dtRdo.Rows(iRow).Item("NGC")

                    ElseIf szWrk = "PV" Then

                        '*** Partidos Jugados fuera
                        drwSets(iNumEquipos).Item("PJF") = drwSets(iNumEquipos).Item("PJF") + dtRdo.Rows(iRow).Item("NPJ")

                        '*** Partidos PERDIDOS Visitante
                        drwSets(iNumEquipos).Item("PP") = drwSets(iNumEquipos).Item("PP") + dtRdo.Rows(iRow).Item("NPJ")
                        drwSets(iNumEquipos).Item("PPF") = drwSets(iNumEquipos).Item("PPF") + dtRdo.Rows(iRow).Item("NPJ")

                        '*** Calculo puntos
                        drwSets(iNumEquipos).Item("Puntos") = drwSets(iNumEquipos).Item("Puntos") + (dtRdo.Rows(iRow).Item("NPJ") * DatosGenerales.strClf.pPerder)
                        drwSets(iNumEquipos).Item("PuntosF") = drwSets(iNumEquipos).Item("PuntosF") + (dtRdo.Rows(iRow).Item("NPJ") * DatosGenerales.strClf.pPerder)

                        '*** calculo goles
                        drwSets(iNumEquipos).Item("GF") = drwSets(iNumEquipos).Item("GF") + dtRdo.Rows(iRow).Item("NGF")
                        drwSets(iNumEquipos).Item("GFF") = drwSets(iNumEquipos).Item("GFF") + dtRdo.Rows(iRow).Item("NGF")
                        drwSets(iNumEquipos).Item("GC") = drwSets(iNumEquipos).Item("GC") + dtRdo.Rows(iRow).Item("NGC")
                        drwSets(iNumEquipos).Item("GCF") = drwSets(iNumEquipos).Item("GCF") + dtRdo.Rows(iRow).Item("NGC")

                    ElseIf szWrk = "EL" Then

                        drwSets(iNumEquipos).Item("PJC") = drwSets(iNumEquipos).Item("PJC") + dtRdo.Rows(iRow).Item("NPJ")

                        '*** Partidos empatados local
                        drwSets(iNumEquipos).Item("PE") = drwSets(iNumEquipos).Item("PE") + dtRdo.Rows(iRow).Item("NPJ")
                        drwSets(iNumEquipos).Item("PEC") = drwSets(iNumEquipos).Item("PEC") + dtRdo.Rows(iRow).Item("NPJ")

                        '*** Calculo puntos
                        drwSets(iNumEquipos).Item("Puntos") = drwSets(iNumEquipos).Item("Puntos") + (dtRdo.Rows(iRow).Item("NPJ") * DatosGenerales.strClf.pEmpatar)
                        ' Draws score pEmpatar per match, split between the home and away point
                        ' columns like wins and losses.
                        drwSets(iNumEquipos).Item("PuntosC") = drwSets(iNumEquipos).Item("PuntosC") + (dtRdo.Rows(iRow).Item("NPJ") * DatosGenerales.strClf.pEmpatar)

                        '*** calculo goles
                        drwSets(iNumEquipos).Item("GF") = drwSets(iNumEquipos).Item("GF") + dtRdo.Rows(iRow).Item("NGF")
                        drwSets(iNumEquipos).Item("GFC") = drwSets(iNumEquipos).Item("GFC") + dtRdo.Rows(iRow).Item("NGF")
                        drwSets(iNumEquipos).Item("GC") = drwSets(iNumEquipos).Item("GC") + dtRdo.Rows(iRow).Item("NGC")
                        drwSets(iNumEquipos).Item("GCC") = drwSets(iNumEquipos).Item("GCC") + dtRdo.Rows(iRow).Item("NGC")

                    ElseIf szWrk = "EV" Then

                        '*** Partidos Jugados fuera
                        drwSets(iNumEquipos).Item("PJF") = drwSets(iNumEquipos).Item("PJF") + dtRdo.Rows(iRow).Item("NPJ")

                        '*** Partidos empatados Visitante
                        drwSets(iNumEquipos).Item("PE") = drwSets(iNumEquipos).Item("PE") + dtRdo.Rows(iRow).Item("NPJ")
                        drwSets(iNumEquipos).Item("PEF") = drwSets(iNumEquipos).Item("PEF") + dtRdo.Rows(iRow).Item("NPJ")

                        '*** Calculo puntos
                        drwSets(iNumEquipos).Item("Puntos") = drwSets(iNumEquipos).Item("Puntos") + (dtRdo.Rows(iRow).Item("NPJ") * DatosGenerales.strClf.pEmpatar)
                        drwSets(iNumEquipos).Item("PuntosF") = drwSets(iNumEquipos).Item("PuntosF") + (dtRdo.Rows(iRow).Item("NPJ") * DatosGenerales.strClf.pEmpatar)

                        '*** calculo goles
                        drwSets(iNumEquipos).Item("GF") = drwSets(iNumEquipos).Item("GF") + dtRdo.Rows(iRow).Item("NGF")
                        drwSets(iNumEquipos).Item("GFF") = drwSets(iNumEquipos).Item("GFF") + dtRdo.Rows(iRow).Item("NGF")
                        drwSets(iNumEquipos).Item("GC") = drwSets(iNumEquipos).Item("GC") + dtRdo.Rows(iRow).Item("NGC")
                        drwSets(iNumEquipos).Item("GCF") = drwSets(iNumEquipos).Item("GCF") + dtRdo.Rows(iRow).Item("NGC")

                    End If

                Next
                ' The result table is released before the pending-match query reuses dtRdo.
                dtRdo = Nothing

                'Pendientes
                Try

                    ' The pending check runs only in provisional mode. It counts this team's
                    ' matches in the range with states 1 to 6, which excludes state 7 and makes
                    ' them unfinished by the totals rule above.
                    If DatosGenerales.Datos_Param.iClfFin = 0 Then

                        ' The same calendar table as the totals above (Calendario or
                        ' CalendarioDavis).
                        szSQL = "SELECT  IFNULL(COUNT(*), 0) AS NPST FROM " & szTablaCalendario
                        szSQL = szSQL & " WHERE idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
                        szSQL = szSQL & " AND CodFase = " & Trim(CStr(DatosGenerales.strClf.iCodFase))
                        szSQL = szSQL & " AND Jornada >= " & Trim(CStr(DatosGenerales.strClf.iJorIni))
                        szSQL = szSQL & " AND Jornada <= " & Trim(CStr(DatosGenerales.strClf.iJorFin))
                        szSQL = szSQL & " AND idEstado > 0 "
                        szSQL = szSQL & " AND idEstado < 7 "

                        ' The team can match on either side, so a pending home or away match both
                        ' count.
                        szSQL = szSQL & " AND (" & szCampoLoc & "= " & Trim(CStr(CInt(drwSets(iNumEquipos).Item("idEquipo")))) & " OR " & szCampoVis & "= " & Trim(CStr(CInt(drwSets(iNumEquipos).Item("idEquipo")))) & ")"
                        DatosGenerales.odbcAdapter = New OdbcDataAdapter(szSQL, DatosGenerales.odbcMySQL)
                        dtRdo = New DataTable
                        Try

                            DatosGenerales.odbcAdapter.Fill(dtRdo)
                            DatosGenerales.odbcAdapter.Dispose()

                        Catch exOdbc As Exception
                            ' A failed query jumps to salir with -10000, as a failed totals
                            ' query does, and the debug dump is skipped.
                            WriteLog(exOdbc.ToString)
                            iReturn = -10000
                            GoTo salir
                        End Try
                        DatosGenerales.odbcAdapter = Nothing

                        ' PST is only ever set to 1 here, never reset, so it relies on the 0
                        ' written by GetEquiposFromCalendarioDS.
                        If dtRdo.Rows.Count > 0 Then
                            If dtRdo.Rows(0).Item("NPST") > 0 Then
                                drwSets(iNumEquipos).Item("PST") = 1
                            End If
                        End If
                        dtRdo = Nothing
                    End If
                Catch ex As Exception
                    'si no existe la columna lo dejo.
                End Try


                ' iOrden is reset for each team, and whatever value it holds after
                ' GetPuntosSancion is added to GC.
                iOrden = 0
                ' The sanction is subtracted from Puntos only, so a team with 20 points and a
                ' 3-point sanction ends at 17 while PuntosC and PuntosF keep their sum of 20.
                drwSets(iNumEquipos).Item("Puntos") = drwSets(iNumEquipos).Item("Puntos") - GetPuntosSancion(DatosGenerales.strCompe.idCompe, CInt(drwSets(iNumEquipos).Item("idEquipo")), DatosGenerales.strClf.iCodFase, DatosGenerales.strClf.iJorFin, iOrden)
                drwSets(iNumEquipos).Item("GC") = drwSets(iNumEquipos).Item("GC") + iOrden

            Next

        Catch ex As Exception
            ' Any other error stops the loop. Teams already processed keep their additions, the
            ' rest keep their zeros, and the debug dump below still runs.
            iReturn = -10000
        End Try

        If DatosGenerales.Datos_Param.idDebug = 1 Then
            WriteToFileDataTable("Clf_CalculosGeneralesDS", ds1, szTabla)
        End If

' The query failures jump here and so skip the debug dump.
salir:
        Clf_CalculosGeneralesDS = iReturn

    End Function
End Module
