' Adds a team's results from an earlier phase to its standings row, counting only matches against
' a given list of opponents. SumarPuntosFaseAnterior finds the team's row in the shared in-memory
' table ClasificacionTmp, asks the database's Calendario table for the matching results, and adds
' played, won, drawn and lost counts, goals and points onto that row. GetRivalesDeUnaFase builds
' the comma-separated opponent list the caller passes in as sRivales. GetPuntosSancion totals the
' team's sanctions so the points can be reduced and the goals against raised. The DataTable rows
' are changed in place and nothing is written back to the database here.
Imports System.Data.Odbc

Partial Module Mdl_Calculos

    ''' <summary>
    ''' Adds to the existing counters rather than resetting them, so calling it twice for the same
    ''' team, phase and rivals counts those matches twice. sRivales must be a comma-separated list
    ''' of numeric team ids, such as GetRivalesDeUnaFase returns.
    ''' </summary>
    Public Sub SumarPuntosFaseAnterior(idEquipo As Integer, idFase As Short, sRivales As String)
        Dim myDS As DataSet = DsClasificacion
        Dim SQL As String
        Dim MyRows() As DataRow
        Dim Tabla As DataTable
        Dim rw As Short
        Dim i As Integer
        Dim MyCol As String
        Dim MyPunt As Integer
        Dim DT As DataTable
        Dim OAD As OdbcDataAdapter
        Dim ex As Exception
        Dim scCampos As String
        Dim ListaCampos() As String
        Dim MyCampo As String
        Dim item As Integer
        Dim NumRows As Integer
        Dim NumCampos As Integer
        Dim GolesContra As Integer

        ' The table lives in the shared DataSet DsClasificacion and must already hold a row for
        ' the team in the current competition, or the method does nothing.
        Tabla = myDS.Tables("ClasificacionTmp")

        '******************************
        '*  Buscar en tabla temporal  *
        '*  para obtener el rw        *
        '******************************
        SQL = "idCompe = " & Trim(strCompe.idCompe)
        SQL = SQL & " AND idEquipo = " & Trim(idEquipo)

        ' The filter uses the global strCompe.idCompe, not any argument, so the current
        ' competition must be set before the call.
        MyRows = Tabla.Select(SQL)

        rw = 0
        ' Only MyRows(0) is ever updated, because rw stays 0; if no row matches, no query runs.
        If MyRows.Count > 0 Then
            '************************************************
            '*  Seleccionar resultados de los partidos con  *
            '*  el codigo de fase y rival pasados.          *
            '************************************************
            SQL = "SELECT ""PL"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResLoc),0) AS NGF, IFNULL(SUM(ResVis),0) AS NGC FROM Calendario"
            ' The union has six blocks tagged in LV: PL, GL and EL with the team at home (idLoc),
            ' and PV, GV and EV with it away (idVis). In the away blocks NGF and NGC swap ResVis
            ' and ResLoc, so both are always counted from the team's side. Each block aggregates
            ' without GROUP BY, so it returns exactly one row even with no matches; SUM is NULL
            ' over no rows, hence IFNULL.
            SQL = SQL & " WHERE idCompe = " & Trim(strCompe.idCompe)
            SQL = SQL & " AND idLoc = " & Trim(idEquipo)
            SQL = SQL & " AND CodFase = " & Trim(idFase)
            ' The rival list is pasted into the SQL as it stands.
            SQL = SQL & " AND idVis IN (" & sRivales & ")"
            ' With iClfFin = 1 only matches with idEstado 7 count; otherwise any idEstado from 1
            ' to 7 counts. The same choice is repeated in all six blocks.
            If Datos_Param.iClfFin = 1 Then
                SQL = SQL & " AND idEstado = 7"
            Else
                SQL = SQL & " AND idEstado > 0"
                SQL = SQL & " AND idEstado <= 7"
            End If
            ' PL: home side scored less, so a home loss.
            SQL = SQL & " AND ResLoc < ResVis"
            SQL = SQL & " UNION ALL "
            SQL = SQL & "SELECT ""PV"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResVis),0) AS NGF, IFNULL(SUM(ResLoc),0) AS NGC FROM Calendario"
            SQL = SQL & " WHERE idCompe = " & Trim(strCompe.idCompe)
            SQL = SQL & " AND idVis = " & Trim(idEquipo)
            SQL = SQL & " AND CodFase = " & Trim(idFase)
            SQL = SQL & " AND idLoc IN (" & sRivales & ")"
            If Datos_Param.iClfFin = 1 Then
                SQL = SQL & " AND idEstado = 7"
            Else
                SQL = SQL & " AND idEstado > 0"
                SQL = SQL & " AND idEstado <= 7"
            End If
            ' PV: the home side scored more while the team was the visitor, so an away loss.
            SQL = SQL & " AND ResLoc > ResVis"
            SQL = SQL & " UNION ALL "
            SQL = SQL & "SELECT ""GL"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResLoc),0) AS NGF, IFNULL(SUM(ResVis),0) AS NGC FROM Calendario"
            SQL = SQL & " WHERE idCompe = " & Trim(strCompe.idCompe)
            SQL = SQL & " AND idLoc = " & Trim(idEquipo)
            SQL = SQL & " AND CodFase = " & Trim(idFase)
            SQL = SQL & " AND idVis IN (" & sRivales & ")"
            If Datos_Param.iClfFin = 1 Then
                SQL = SQL & " AND idEstado = 7"
            Else
                SQL = SQL & " AND idEstado > 0"
                SQL = SQL & " AND idEstado <= 7"
            End If
            ' GL: home win; GV below is the away win, with ResLoc < ResVis.
            SQL = SQL & " AND ResLoc > ResVis"
            SQL = SQL & " UNION ALL "
            SQL = SQL & "SELECT ""GV"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResVis),0) AS NGF, IFNULL(SUM(ResLoc),0) AS NGC FROM Calendario"
            SQL = SQL & " WHERE idCompe = " & Trim(strCompe.idCompe)
            SQL = SQL & " AND idVis = " & Trim(idEquipo)
            SQL = SQL & " AND CodFase = " & Trim(idFase)
            SQL = SQL & " AND idLoc IN (" & sRivales & ")"
            If Datos_Param.iClfFin = 1 Then
                SQL = SQL & " AND idEstado = 7"
            Else
                SQL = SQL & " AND idEstado > 0"
                SQL = SQL & " AND idEstado <= 7"
            End If
            SQL = SQL & " AND ResLoc < ResVis"
            SQL = SQL & " UNION ALL "
            SQL = SQL & "SELECT ""EL"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResLoc),0) AS NGF, IFNULL(SUM(ResVis),0) AS NGC FROM Calendario"
            SQL = SQL & " WHERE idCompe = " & Trim(strCompe.idCompe)
            SQL = SQL & " AND idLoc = " & Trim(idEquipo)
            SQL = SQL & " AND CodFase = " & Trim(idFase)
            SQL = SQL & " AND idVis IN (" & sRivales & ")"
            If Datos_Param.iClfFin = 1 Then
                SQL = SQL & " AND idEstado = 7"
            Else
                SQL = SQL & " AND idEstado > 0"
                SQL = SQL & " AND idEstado <= 7"
            End If
            ' EL and EV use equal scores, so draws; the three outcome pairs split every scored
            ' match with no overlap.
            SQL = SQL & " AND ResLoc = ResVis"
            SQL = SQL & " UNION ALL "
            SQL = SQL & "SELECT ""EV"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResVis),0) AS NGF, IFNULL(SUM(ResLoc),0) AS NGC FROM Calendario"
            SQL = SQL & " WHERE idCompe = " & Trim(strCompe.idCompe)
            SQL = SQL & " AND idVis = " & Trim(idEquipo)
            SQL = SQL & " AND CodFase = " & Trim(idFase)
            SQL = SQL & " AND idLoc IN (" & sRivales & ")"
            If Datos_Param.iClfFin = 1 Then
                SQL = SQL & " AND idEstado = 7"
            Else
                SQL = SQL & " AND idEstado > 0"
                SQL = SQL & " AND idEstado <= 7"
            End If
            SQL = SQL & " AND ResLoc = ResVis"

            '*************************
            '*  Crear tabla temporal *
            '*************************
            DT = New DataTable
            ' Runs on the shared ODBC connection odbcMySQL.
            OAD = New OdbcDataAdapter(SQL, odbcMySQL)
            Try
                OAD.Fill(DT)
                OAD.Dispose()
            Catch ex
                ' On a query failure the error is logged and the sub leaves before touching the
                ' row, so the standings are never half updated.
                WriteLog(ex.ToString)
                Exit Sub
            End Try

            OAD = Nothing

            '*****************************
            '*  Recorrer resultados      *
            '*  para obtener el PG, PE   *
            '*  PP, GF, GC y Puntos de   *
            '*  cada equipo              *
            '*****************************
            For i = 0 To DT.Rows.Count - 1

                ' PJ grows for every block, so the total played equals the sum of the six NPJ
                ' values; blocks with no matches add 0.
                MyRows(rw).Item("PJ") = MyRows(rw).Item("PJ") + DT.Rows(i).Item("NPJ")

                ' Home blocks feed the columns ending in C and away blocks those ending in F,
                ' besides the overall PG/PE/PP, GF, GC and Puntos. Example: two home wins, 3-1 and
                ' 2-0, with pGanar 3 give GL with NPJ 2, NGF 5, NGC 1, so PJ, PJC, PG and PGC rise
                ' by 2, Puntos and PuntosC by 6, GF and GFC by 5, and GC and GCC by 1.
                Select Case Trim(DT.Rows(i).Item("LV"))
                    Case "GL"
                        MyRows(rw).Item("PJC") = MyRows(rw).Item("PJC") + DT.Rows(i).Item("NPJ")
                        MyRows(rw).Item("PG") = MyRows(rw).Item("PG") + DT.Rows(i).Item("NPJ")
                        MyRows(rw).Item("PGC") = MyRows(rw).Item("PGC") + DT.Rows(i).Item("NPJ")
                        ' Points per match come from the global strClf settings: pGanar for wins.
                        MyRows(rw).Item("Puntos") = MyRows(rw).Item("Puntos") + (DT.Rows(i).Item("NPJ") * strClf.pGanar)
                        MyRows(rw).Item("PuntosC") = MyRows(rw).Item("PuntosC") + (DT.Rows(i).Item("NPJ") * strClf.pGanar)
                        MyRows(rw).Item("GF") = MyRows(rw).Item("GF") + DT.Rows(i).Item("NGF")
                        MyRows(rw).Item("GFC") = MyRows(rw).Item("GFC") + DT.Rows(i).Item("NGF")
                        MyRows(rw).Item("GC") = MyRows(rw).Item("GC") + DT.Rows(i).Item("NGC")
                        MyRows(rw).Item("GCC") = MyRows(rw).Item("GCC") + DT.Rows(i).Item("NGC")

                    Case "GV"
                        MyRows(rw).Item("PJF") = MyRows(rw).Item("PJF") + DT.Rows(i).Item("NPJ")
                        MyRows(rw).Item("PG") = MyRows(rw).Item("PG") + DT.Rows(i).Item("NPJ")
                        MyRows(rw).Item("PGF") = MyRows(rw).Item("PGF") + DT.Rows(i).Item("NPJ")
                        MyRows(rw).Item("Puntos") = MyRows(rw).Item("Puntos") + (DT.Rows(i).Item("NPJ") * strClf.pGanar)
                        MyRows(rw).Item("PuntosF") = MyRows(rw).Item("PuntosF") + (DT.Rows(i).Item("NPJ") * strClf.pGanar)
                        MyRows(rw).Item("GF") = MyRows(rw).Item("GF") + DT.Rows(i).Item("NGF")
                        MyRows(rw).Item("GFF") = MyRows(rw).Item("GFF") + DT.Rows(i).Item("NGF")
                        MyRows(rw).Item("GC") = MyRows(rw).Item("GC") + DT.Rows(i).Item("NGC")
                        MyRows(rw).Item("GCF") = MyRows(rw).Item("GCF") + DT.Rows(i).Item("NGC")

                    Case "PL"
                        MyRows(rw).Item("PJC") = MyRows(rw).Item("PJC") + DT.Rows(i).Item("NPJ")
                        MyRows(rw).Item("PP") = MyRows(rw).Item("PP") + DT.Rows(i).Item("NPJ")
                        MyRows(rw).Item("PPC") = MyRows(rw).Item("PPC") + DT.Rows(i).Item("NPJ")
                        ' Losses score pPerder per match, which the code adds just like win
                        ' points.
                        MyRows(rw).Item("Puntos") = MyRows(rw).Item("Puntos") + (DT.Rows(i).Item("NPJ") * strClf.pPerder)
                        MyRows(rw).Item("PuntosC") = MyRows(rw).Item("PuntosC") + (DT.Rows(i).Item("NPJ") * strClf.pPerder)
                        MyRows(rw).Item("GF") = MyRows(rw).Item("GF") + DT.Rows(i).Item("NGF")
                        MyRows(rw).Item("GFC") = MyRows(rw).Item("GFC") + DT.Rows(i).Item("NGF")
                        MyRows(rw).Item("GC") = MyRows(rw).Item("GC") + DT.Rows(i).Item("NGC")
                        MyRows(rw).Item("GCC") = MyRows(rw).Item("GCC") + DT.Rows(i).Item("NGC")

                    Case "PV"
                        MyRows(rw).Item("PJF") = MyRows(rw).Item("PJF") + DT.Rows(i).Item("NPJ")
                        MyRows(rw).Item("PP") = MyRows(rw).Item("PP") + DT.Rows(i).Item("NPJ")
                        MyRows(rw).Item("PPF") = MyRows(rw).Item("PPF") + DT.Rows(i).Item("NPJ")
                        MyRows(rw).Item("Puntos") = MyRows(rw).Item("Puntos") + (DT.Rows(i).Item("NPJ") * strClf.pPerder)
                        MyRows(rw).Item("PuntosF") = MyRows(rw).Item("PuntosF") + (DT.Rows(i).Item("NPJ") * strClf.pPerder)
                        MyRows(rw).Item("GF") = MyRows(rw).Item("GF") + DT.Rows(i).Item("NGF")
                        MyRows(rw).Item("GFF") = MyRows(rw).Item("GFF") + DT.Rows(i).Item("NGF")
                        MyRows(rw).Item("GC") = MyRows(rw).Item("GC") + DT.Rows(i).Item("NGC")
                        MyRows(rw).Item("GCF") = MyRows(rw).Item("GCF") + DT.Rows(i).Item("NGC")

                    Case "EL"
                        MyRows(rw).Item("PJC") = MyRows(rw).Item("PJC") + DT.Rows(i).Item("NPJ")
                        MyRows(rw).Item("PE") = MyRows(rw).Item("PE") + DT.Rows(i).Item("NPJ")
                        MyRows(rw).Item("PEC") = MyRows(rw).Item("PEC") + DT.Rows(i).Item("NPJ")
                        ' Draws score pEmpatar per match.
                        MyRows(rw).Item("Puntos") = MyRows(rw).Item("Puntos") + (DT.Rows(i).Item("NPJ") * strClf.pEmpatar)
                        MyRows(rw).Item("PuntosC") = MyRows(rw).Item("PuntosC") + (DT.Rows(i).Item("NPJ") * strClf.pEmpatar)
                        MyRows(rw).Item("GF") = MyRows(rw).Item("GF") + DT.Rows(i).Item("NGF")
                        MyRows(rw).Item("GFC") = MyRows(rw).Item("GFC") + DT.Rows(i).Item("NGF")
                        MyRows(rw).Item("GC") = MyRows(rw).Item("GC") + DT.Rows(i).Item("NGC")
                        MyRows(rw).Item("GCC") = MyRows(rw).Item("GCC") + DT.Rows(i).Item("NGC")

                    Case "EV"
                        MyRows(rw).Item("PJF") = MyRows(rw).Item("PJF") + DT.Rows(i).Item("NPJ")
                        MyRows(rw).Item("PE") = MyRows(rw).Item("PE") + DT.Rows(i).Item("NPJ")
                        MyRows(rw).Item("PEF") = MyRows(rw).Item("PEF") + DT.Rows(i).Item("NPJ")
                        MyRows(rw).Item("Puntos") = MyRows(rw).Item("Puntos") + (DT.Rows(i).Item("NPJ") * strClf.pEmpatar)
                        MyRows(rw).Item("PuntosF") = MyRows(rw).Item("PuntosF") + (DT.Rows(i).Item("NPJ") * strClf.pEmpatar)
                        MyRows(rw).Item("GF") = MyRows(rw).Item("GF") + DT.Rows(i).Item("NGF")
                        MyRows(rw).Item("GFF") = MyRows(rw).Item("GFF") + DT.Rows(i).Item("NGF")
                        MyRows(rw).Item("GC") = MyRows(rw).Item("GC") + DT.Rows(i).Item("NGC")
                        MyRows(rw).Item("GCF") = MyRows(rw).Item("GCF") + DT.Rows(i).Item("NGC")

                End Select

            Next

            ' Set to 0 only for clarity; GetPuntosSancion resets the ByRef value itself.
            GolesContra = 0
            ' Jornada 999 is passed as an upper bound, so sanctions from every round of this phase
            ' with Jornada up to 999 are included. If the sanction query fails, 0 comes back and
            ' nothing changes. Example: Puntos 20 and sanctions of 3 points give 17.
            MyRows(rw).Item("Puntos") = MyRows(rw).Item("Puntos") - GetPuntosSancion(strCompe.idCompe, MyRows(rw).Item("idEquipo"), idFase, 999, GolesContra)
            ' Sanction goals are added to GC only, not to GCC or GCF.
            MyRows(rw).Item("GC") = MyRows(rw).Item("GC") + GolesContra

            DT = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Returns the opponents of idEquipo as a comma-separated id list, ready for an SQL IN clause.
    ''' iTipoRiVal picks the source: 1 uses teams of the same group in ClasificacionTmp, 2 uses
    ''' every other team in that table, and 3 uses teams the team actually met in phase idFase of
    ''' the calendar.
    ''' </summary>
    Public Function GetRivalesDeUnaFase(idCompe As Integer, idEquipo As Integer, idFase As Short,
                                        sGrupo As String, iTipoRiVal As Short) As String
        Dim myDS As DataSet = DsClasificacion
        Dim Tabla As DataTable
        Dim rw As Short
        Dim i As Integer
        Dim DT As DataTable
        Dim OAD As OdbcDataAdapter
        Dim ex As Exception
        Dim MyRows() As DataRow
        Dim sRivales As String
        Dim SQL As String

        ' Any other iTipoRiVal value, an empty match, or a failed query leaves this empty string
        ' as the result.
        GetRivalesDeUnaFase = ""

        Tabla = myDS.Tables("ClasificacionTmp")

        sRivales = ""

        Select Case iTipoRiVal
            '*******************************************
            '*  Todos los rivales de mi mismo grupo es *
            '*  igual a recuperar los equipos que      *
            '*  pertenecen al mismo grupo.             *
            '*******************************************
            Case 1
                ' Cases 1 and 2 filter on the global strCompe.idCompe; only case 3 uses the
                ' idCompe argument.
                SQL = "idCompe = " & Trim(strCompe.idCompe)
                ' Single quotes in the group name are doubled so they cannot end the filter's
                ' string literal.
                SQL = SQL & " AND Grupo = '" & Replace(Trim(sGrupo), "'", "''") & "'"
                SQL = SQL & " AND idEquipo <> " & Trim(idEquipo)
                sRivales = ""
                MyRows = Tabla.Select(SQL)

                ' Select returns an empty array when nothing matches, UBound gives -1 and the loop
                ' is skipped, so the result stays empty.
                For rw = 0 To UBound(MyRows)
                    If sRivales = "" Then
                        sRivales = Trim(MyRows(rw).Item("idEquipo"))
                    Else
                        sRivales = sRivales & "," & Trim(MyRows(rw).Item("idEquipo"))
                    End If
                Next rw

                '*********************************************
                '*  Todos los equipos no son rivales o sea   *
                '*  seleccionar todos los equipos de la      *
                '*  competicion que no son el mismo.         *
                '*********************************************
            Case 2
                ' Same list as case 1 but without the group condition, so the team's whole
                ' competition in the temporary table is used.
                SQL = "idCompe = " & Trim(strCompe.idCompe) & " AND idEquipo <> " & Trim(idEquipo)
                sRivales = ""
                MyRows = Tabla.Select(SQL)

                For rw = 0 To UBound(MyRows)
                    If sRivales = "" Then
                        sRivales = Trim(MyRows(rw).Item("idEquipo"))
                    Else
                        sRivales = sRivales & "," & Trim(MyRows(rw).Item("idEquipo"))
                    End If
                Next rw

                '*********************************************
                '*  Seleccionar los rivales dependiendo de   *
                '*  los partidos que existan en el calendario*
                '*  de la fase heredada para el idEquipo     *
                '*  pasado.                                  *
                '*********************************************
            Case 3
                ' The first branch finds home sides that hosted the team, the second finds
                ' visitors the team hosted. The id > 0 tests leave out empty slots, and the <>
                ' tests leave out the team itself.
                SQL = "SELECT DISTINCT idLoc as idEq, Grupo as Gr FROM Calendario"
                SQL = SQL & " WHERE idCompe =" & Trim(idCompe)
                SQL = SQL & " AND idLoc > 0 "
                SQL = SQL & " AND idLoc <> " & Trim(idEquipo)
                SQL = SQL & " AND CodFase = " & Trim(idFase)
                SQL = SQL & " AND idVis =  " & Trim(idEquipo)
                ' DISTINCT acts per branch and UNION ALL keeps both, so a rival met home and away
                ' appears twice; inside an IN list the repeat does not change which matches
                ' qualify.
                SQL = SQL & " UNION ALL "
                SQL = SQL & "SELECT DISTINCT idVis as idEq, Grupo as Gr FROM Calendario"
                SQL = SQL & " WHERE idCompe =" & Trim(idCompe)
                SQL = SQL & " AND idVis > 0"
                SQL = SQL & " AND idVis <> " & Trim(idEquipo)
                SQL = SQL & " AND CodFase = " & Trim(idFase)
                SQL = SQL & " AND idLoc =  " & Trim(idEquipo)

                '*************************
                '*  Crear tabla temporal *
                '*************************
                DT = New DataTable
                OAD = New OdbcDataAdapter(SQL, odbcMySQL)
                Try
                    OAD.Fill(DT)
                    OAD.Dispose()
                Catch ex
                    WriteLog(ex.ToString)
                    ' On failure the error is logged and the function returns the empty string set
                    ' at its start.
                    Exit Function
                End Try

                OAD = Nothing

                sRivales = ""

                ' Ids are joined with commas and no spaces, e.g. rows 4, 9 and 4 give "4,9,4".
                For i = 0 To DT.Rows.Count - 1

                    If sRivales = "" Then
                        sRivales = Trim(DT.Rows(i).Item("idEq"))
                    Else
                        sRivales = sRivales & "," & Trim(DT.Rows(i).Item("idEq"))
                    End If

                Next i

                DT = Nothing
        End Select

        ' Only cases 1 to 3 fill sRivales.
        GetRivalesDeUnaFase = sRivales

    End Function

    ''' <summary>
    ''' Returns the sum of sanction points for the team in a competition and phase, up to and
    ''' including round idJornada. The summed sanction goals come back through GolesContra.
    ''' </summary>
    Public Function GetPuntosSancion(idCompe As Integer, idEquipo As Integer, idFase As Short,
                                     idJornada As Short, ByRef GolesContra As Integer) As Integer
        Dim DT As DataTable
        Dim SQL As String
        Dim i As Integer
        Dim OAD As OdbcDataAdapter
        Dim ex As Exception

        GetPuntosSancion = 0
        ' Both outputs start at zero, so with no sanctions, or when the query fails, the caller
        ' gets 0 points and 0 goals.
        GolesContra = 0

        '*****************************************
        '*  Buscar en las sanciones los puntos   *
        '*  de penalizacion del idEquipo para la *
        '*  competicion y fase pasadas           *
        '*****************************************
        SQL = "SELECT Puntos, Goles FROM Sanciones"
        SQL = SQL & " WHERE idCompe = " & Trim(idCompe)
        ' Only rows with idTipoItem = 2 whose idItem equals the team are summed.
        SQL = SQL & " AND idTipoItem = 2"
        SQL = SQL & " AND idItem = " & Trim(idEquipo)
        SQL = SQL & " AND CodFase = " & Trim(idFase)
        ' The bound is inclusive: idJornada 5 counts sanctions recorded for rounds 1 to 5 and any
        ' lower values.
        SQL = SQL & " AND Jornada <= " & Trim(idJornada)

        '*************************
        '*  Crear tabla temporal *
        '*************************
        DT = New DataTable
        Try
            OAD = New OdbcDataAdapter(SQL, odbcMySQL)
            OAD.Fill(DT)
            OAD.Dispose()
        Catch ex
            WriteLog(ex.ToString)
            ' Leaving here returns the 0 already assigned and GolesContra 0.
            Exit Function
        End Try

        OAD = Nothing

        '************************************
        '*  Recorrer la tabla de penaliza-  *
        '*  ciones y obtener los puntos     *
        '************************************
        For i = 0 To DT.Rows.Count - 1
            ' Points and goals are summed row by row. Example: sanctions of (3 points, 0 goals)
            ' and (1 point, 2 goals) return 4 with GolesContra 2.
            GetPuntosSancion = GetPuntosSancion + DT.Rows(i).Item("Puntos")
            GolesContra = GolesContra + DT.Rows(i).Item("Goles")
        Next i


        DT = Nothing

    End Function

End Module
