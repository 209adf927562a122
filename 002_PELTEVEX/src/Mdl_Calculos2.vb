' Adjusts the standings rows held in DsClasificacion tables for the competition in strCompe. Most
' of the work reads match data from the Calendario table over the shared ODBC connection odbcMySQL
' and adds to or subtracts from each team's Puntos, GF and GC columns. Each routine selects the
' competition's rows from an in-memory table, builds one SQL query per team, fills a DataTable and
' folds the result into that row, so every change lands directly in the shared DataSet. Phase and
' jornada bounds mostly come from strClf, and the idEstado filter depends on Datos_Param.iClfFin.
' Other helpers compute the ratio columns C2 and C3, number teams alphabetically within each
' group, find the highest phase or jornada, and carry figures over from a previous phase's stored
' standings.
Imports System.Data.Odbc
Imports System.Linq

Module Mdl_Calculos2
    ''' <summary>
    ''' Adds each team's match bonuses to Puntos in ClasificacionTmp. For every row of the current
    ''' competition it sums the nonzero BonusL of matches the team hosted and the nonzero BonusV of
    ''' matches it played away in phase strClf.iCodFase, with no jornada or state filter. For
    ''' example, a home bonus of 2 and an away bonus of 1 raise Puntos by 3.
    ''' </summary>
    Public Sub SumarPuntosDiferenciaGoles()
        Dim dtbDatos As DataTable
        Dim i As Integer
        Dim j As Integer
        Dim OdbcDatos As OdbcDataAdapter
        Dim row() As DataRow
        Dim szSQL As String
        Dim objTabla As DataTable

        objTabla = DsClasificacion.Tables("ClasificacionTmp")

        szSQL = "idCompe = " & Trim(strCompe.idCompe)
        row = objTabla.Select(szSQL)

        ' UBound of an empty Select result is -1, so a competition with no rows skips the loop.
        For i = 0 To UBound(row)
            'Goles que te meten en contra un equipo de tu grupo y los generas por los goles que metiste por  encima del que perdió en el otro partido
            szSQL = "SELECT  BonusL as Res FROM Calendario"
            szSQL += " WHERE idCompe = " & Trim(strCompe.idCompe)
            szSQL += " AND codFase = " & Trim(strClf.iCodFase)
            szSQL += " AND idLoc = " & Trim(row(i).Item("idEquipo"))
            szSQL += " AND BonusL <> 0"
            ' UNION ALL keeps duplicate values; plain UNION would collapse two equal bonuses into
            ' one and undercount.
            szSQL += " UNION ALL"
            szSQL += " SELECT BonusV as Res FROM Calendario"
            szSQL += " WHERE idCompe = " & Trim(strCompe.idCompe)
            szSQL += " AND codFase = " & Trim(strClf.iCodFase)
            szSQL += " AND idVis = " & Trim(row(i).Item("idEquipo"))
            szSQL += " AND BonusV <> 0"

            OdbcDatos = New OdbcDataAdapter(szSQL, odbcMySQL)
            dtbDatos = New DataTable
            Try
                OdbcDatos.Fill(dtbDatos)
                OdbcDatos.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                ' On a failed read the sub returns at once: teams earlier in the array keep their
                ' added bonuses, and later ones get none.
                Return
            End Try
            OdbcDatos = Nothing

            ' Each returned row is one match, and its Res is added to Puntos through late-bound
            ' addition.
            For j = 0 To dtbDatos.Rows.Count - 1
                row(i).Item("Puntos") = row(i).Item("Puntos") + dtbDatos.Rows(j).Item("Res")
            Next

            dtbDatos = Nothing
        Next

    End Sub

    ''' <summary>
    ''' Shifts one point per 3-2 result: a team loses one point for each 3-2 win and gains one for
    ''' each 2-3 loss, within phase strClf.iCodFase and jornadas strClf.iJorIni to strClf.iJorFin.
    ''' Returns 0 on success and -10000 on any failure.
    ''' </summary>
    Public Function FactorCorrectorVolleySegunMarcador(ByVal szTabla As String, ByVal iCodFase As Short, ByVal iJorInicial As Short, ByVal iJorFinal As Short) As Integer
        Dim dtbDatos As DataTable
        Dim i As Integer
        Dim k As Integer
        Dim OdbcDatos As OdbcDataAdapter
        Dim row() As DataRow
        Dim szSQL As String
        Dim objTabla As DataTable

        objTabla = DsClasificacion.Tables(szTabla)

        FactorCorrectorVolleySegunMarcador = 0

        Try

            szSQL = "idCompe = " & Trim(strCompe.idCompe)
            row = objTabla.Select(szSQL)

            ' For each team the four-branch query returns one aggregate row per branch, tagged PL,
            ' PV, GL or GV, because COUNT without GROUP BY always yields a row, so NPJ may be 0.
            For i = 0 To UBound(row)

                ' PL counts home matches the team lost 2-3.
                szSQL = "SELECT ""PL"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResLoc),0) AS NGF, IFNULL(SUM(ResVis),0) AS NGC FROM Calendario"
                szSQL = szSQL & " WHERE idCompe = " & Trim(strCompe.idCompe)
                szSQL = szSQL & " AND idLoc = " & Trim(row(i).Item("idEquipo"))
                szSQL = szSQL & " AND CodFase = " & Trim(strClf.iCodFase)
                szSQL = szSQL & " AND Jornada >= " & Trim(strClf.iJorIni)
                szSQL = szSQL & " AND Jornada <= " & Trim(strClf.iJorFin)
                szSQL = szSQL & " AND ResLoc = 2"
                szSQL = szSQL & " AND ResVis = 3"
                ' With Datos_Param.iClfFin = 1 only matches in state 7 count; otherwise any state
                ' from 1 to 7 counts.
                If Datos_Param.iClfFin = 1 Then
                    szSQL = szSQL & " AND idEstado = 7"
                Else
                    szSQL = szSQL & " AND idEstado > 0"
                    szSQL = szSQL & " AND idEstado <= 7"
                End If

                szSQL = szSQL & " AND ResLoc < ResVis"
                szSQL = szSQL & " UNION ALL "
                ' PV counts away matches the team lost, the home side having won 3-2.
                szSQL = szSQL & "SELECT ""PV"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResVis),0) AS NGF, IFNULL(SUM(ResLoc),0) AS NGC FROM Calendario"
                szSQL = szSQL & " WHERE idCompe = " & Trim(strCompe.idCompe)
                szSQL = szSQL & " AND idVis = " & Trim(row(i).Item("idEquipo"))
                szSQL = szSQL & " AND CodFase = " & Trim(strClf.iCodFase)
                szSQL = szSQL & " AND Jornada >= " & Trim(strClf.iJorIni)
                szSQL = szSQL & " AND Jornada <= " & Trim(strClf.iJorFin)
                szSQL = szSQL & " AND ResLoc = 3"
                szSQL = szSQL & " AND ResVis = 2"
                If Datos_Param.iClfFin = 1 Then
                    szSQL = szSQL & " AND idEstado = 7"
                Else
                    szSQL = szSQL & " AND idEstado > 0"
                    szSQL = szSQL & " AND idEstado <= 7"
                End If
                szSQL = szSQL & " AND ResLoc > ResVis"
                szSQL = szSQL & " UNION ALL "
                ' GL counts home matches won 3-2.
                szSQL = szSQL & "SELECT ""GL"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResLoc),0) AS NGF, IFNULL(SUM(ResVis),0) AS NGC FROM Calendario"
                szSQL = szSQL & " WHERE idCompe = " & Trim(strCompe.idCompe)
                szSQL = szSQL & " AND idLoc = " & Trim(row(i).Item("idEquipo"))
                szSQL = szSQL & " AND CodFase = " & Trim(strClf.iCodFase)
                szSQL = szSQL & " AND Jornada >= " & Trim(strClf.iJorIni)
                szSQL = szSQL & " AND Jornada <= " & Trim(strClf.iJorFin)
                szSQL = szSQL & " AND ResLoc = 3"
                szSQL = szSQL & " AND ResVis = 2"
                If Datos_Param.iClfFin = 1 Then
                    szSQL = szSQL & " AND idEstado = 7"
                Else
                    szSQL = szSQL & " AND idEstado > 0"
                    szSQL = szSQL & " AND idEstado <= 7"
                End If
                szSQL = szSQL & " AND ResLoc > ResVis"
                szSQL = szSQL & " UNION ALL "
                ' GV counts away matches won 3-2, with the home side on 2.
                szSQL = szSQL & "SELECT ""GV"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResVis),0) AS NGF, IFNULL(SUM(ResLoc),0) AS NGC FROM Calendario"
                szSQL = szSQL & " WHERE idCompe = " & Trim(strCompe.idCompe)
                szSQL = szSQL & " AND idVis = " & Trim(row(i).Item("idEquipo"))
                szSQL = szSQL & " AND CodFase = " & Trim(strClf.iCodFase)
                szSQL = szSQL & " AND Jornada >= " & Trim(strClf.iJorIni)
                szSQL = szSQL & " AND Jornada <= " & Trim(strClf.iJorFin)
                szSQL = szSQL & " AND ResVis = 3"
                szSQL = szSQL & " AND ResLoc = 2"
                If Datos_Param.iClfFin = 1 Then
                    szSQL = szSQL & " AND idEstado = 7"
                Else
                    szSQL = szSQL & " AND idEstado > 0"
                    szSQL = szSQL & " AND idEstado <= 7"
                End If
                szSQL = szSQL & " AND ResLoc < ResVis"
                OdbcDatos = New OdbcDataAdapter(szSQL, odbcMySQL)
                dtbDatos = New DataTable
                Try
                    OdbcDatos.Fill(dtbDatos)
                    OdbcDatos.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    ' A failed read ends the function with -10000. Teams processed earlier
                    ' keep their adjustment.
                    FactorCorrectorVolleySegunMarcador = -10000
                    Exit Function
                End Try
                OdbcDatos = Nothing

                ' Example: two 3-2 home wins (GL, NPJ 2) and one away loss with the host winning
                ' 3-2 (PV, NPJ 1) change Puntos by -2 + 1 = -1.
                For k = 0 To dtbDatos.Rows.Count - 1
                    Select Case Trim(dtbDatos.Rows(k).Item("LV"))
                        Case "GL" 'Ganador LOCAL
                            row(i).Item("Puntos") = row(i).Item("Puntos") - dtbDatos.Rows(k).Item("NPJ")
                        Case "GV" 'Ganador VISITANTE
                            row(i).Item("Puntos") = row(i).Item("Puntos") - dtbDatos.Rows(k).Item("NPJ")
                        Case "PL" 'Perdedor LOCAL
                            row(i).Item("Puntos") = row(i).Item("Puntos") + dtbDatos.Rows(k).Item("NPJ")
                        Case "PV" 'Perdedor VISITANTE
                            row(i).Item("Puntos") = row(i).Item("Puntos") + dtbDatos.Rows(k).Item("NPJ")
                        Case "EL" 'Empate LOCAL
                        Case "EV" 'Empate VISITANTE
                    End Select
                Next

                dtbDatos = Nothing

            Next
        Catch ex As Exception
            ' Any other error inside the loop also gives -10000, without a log entry.
            FactorCorrectorVolleySegunMarcador = -10000
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Adds strClf.pEmpatar points per match in which the team's own side carries the flag: RotL =
    ''' 1 when it was home, or RotV = 1 when it was away, over the strClf phase and jornada range.
    ''' For example, with pEmpatar 1, three flagged matches add 3.
    ''' </summary>
    Public Function SumarPuntosPorPerderProrrogaPenaltys(ByVal szTabla As String, ByVal iCodFase As Short, ByVal iJorInicial As Short, ByVal iJorFinal As Short) As Integer
        Dim dtbDatos As DataTable
        Dim i As Integer
        Dim j As Integer
        Dim OdbcDatos As OdbcDataAdapter
        Dim row() As DataRow
        Dim szSQL As String
        Dim objTabla As DataTable

        objTabla = DsClasificacion.Tables(szTabla)

        SumarPuntosPorPerderProrrogaPenaltys = 0

        Try

            szSQL = "idCompe = " & Trim(strCompe.idCompe)
            row = objTabla.Select(szSQL)

            For i = 0 To UBound(row)

                ' COUNT returns a single row even when nothing matches, so the row check below
                ' always passes and adds zero in that case.
                szSQL = "SELECT COUNT(RotL) as RotL FROM Calendario"
                szSQL = szSQL & " WHERE idCompe = " & Trim(strCompe.idCompe)
                ' The two bracketed groups are joined with OR, one for home matches and one for
                ' away matches, and each repeats the phase, jornada and state filters.
                szSQL += " AND (("
                szSQL = szSQL & " idLoc = " & Trim(row(i).Item("idEquipo"))
                szSQL = szSQL & " AND CodFase = " & Trim(strClf.iCodFase)
                szSQL = szSQL & " AND Jornada >= " & Trim(strClf.iJorIni)
                szSQL = szSQL & " AND Jornada <= " & Trim(strClf.iJorFin)
                If Datos_Param.iClfFin = 1 Then
                    szSQL = szSQL & " AND idEstado = 7"
                Else
                    szSQL = szSQL & " AND idEstado > 0"
                    szSQL = szSQL & " AND idEstado <= 7"
                End If
                szSQL = szSQL & " AND RotL = 1"
                szSQL = szSQL & ") OR ("
                szSQL = szSQL & " idVis = " & Trim(row(i).Item("idEquipo"))
                szSQL = szSQL & " AND CodFase = " & Trim(strClf.iCodFase)
                szSQL = szSQL & " AND Jornada >= " & Trim(strClf.iJorIni)
                szSQL = szSQL & " AND Jornada <= " & Trim(strClf.iJorFin)
                If Datos_Param.iClfFin = 1 Then
                    szSQL = szSQL & " AND idEstado = 7"
                Else
                    szSQL = szSQL & " AND idEstado > 0"
                    szSQL = szSQL & " AND idEstado <= 7"
                End If
                szSQL = szSQL & " AND RotV = 1"
                szSQL = szSQL & ")) "

                OdbcDatos = New OdbcDataAdapter(szSQL, odbcMySQL)
                dtbDatos = New DataTable
                Try
                    OdbcDatos.Fill(dtbDatos)
                    OdbcDatos.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    ' A failed read makes the function return 0, and the remaining teams are left
                    ' untouched.
                    Exit Function
                End Try
                OdbcDatos = Nothing

                If dtbDatos.Rows.Count > 0 Then
                    ' j stays at its default of 0, which addresses the single COUNT row.
                    row(i).Item("Puntos") = row(i).Item("Puntos") + (dtbDatos.Rows(j).Item("RotL") * strClf.pEmpatar)
                End If

                dtbDatos = Nothing
            Next
        Catch ex As Exception
            ' -10000 signals an error outside the read itself.
            SumarPuntosPorPerderProrrogaPenaltys = -10000
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Mirror of SumarPuntosPorPerderProrrogaPenaltys: subtracts strClf.pEmpatar per match in which
    ''' the opponent's side carries the flag. If both run, a flagged match raises the flagged team's
    ''' Puntos and lowers its opponent's by the same amount.
    ''' </summary>
    Public Function RestarPuntosPorGanarProrrogaPenaltys(ByVal szTabla As String, ByVal iCodFase As Short, ByVal iJorInicial As Short, ByVal iJorFinal As Short) As Integer
        Dim dtbDatos As DataTable
        Dim i As Integer
        Dim j As Integer
        Dim OdbcDatos As OdbcDataAdapter
        Dim row() As DataRow
        Dim szSQL As String
        Dim objTabla As DataTable

        objTabla = DsClasificacion.Tables(szTabla)

        RestarPuntosPorGanarProrrogaPenaltys = 0

        Try

            szSQL = "idCompe = " & Trim(strCompe.idCompe)
            row = objTabla.Select(szSQL)

            For i = 0 To UBound(row)

                szSQL = "SELECT COUNT(RotL) as RotL FROM Calendario"
                szSQL = szSQL & " WHERE idCompe = " & Trim(strCompe.idCompe)
                szSQL += " AND (("
                szSQL = szSQL & " idLoc = " & Trim(row(i).Item("idEquipo"))
                szSQL = szSQL & " AND CodFase = " & Trim(strClf.iCodFase)
                szSQL = szSQL & " AND Jornada >= " & Trim(strClf.iJorIni)
                szSQL = szSQL & " AND Jornada <= " & Trim(strClf.iJorFin)
                If Datos_Param.iClfFin = 1 Then
                    szSQL = szSQL & " AND idEstado = 7"
                Else
                    szSQL = szSQL & " AND idEstado > 0"
                    szSQL = szSQL & " AND idEstado <= 7"
                End If
                ' Here the home branch tests RotV and the away branch tests RotL, the reverse of
                ' the adding function.
                szSQL = szSQL & " AND RotV = 1"
                szSQL = szSQL & ") OR ("
                szSQL = szSQL & " idVis = " & Trim(row(i).Item("idEquipo"))
                szSQL = szSQL & " AND CodFase = " & Trim(strClf.iCodFase)
                szSQL = szSQL & " AND Jornada >= " & Trim(strClf.iJorIni)
                szSQL = szSQL & " AND Jornada <= " & Trim(strClf.iJorFin)
                If Datos_Param.iClfFin = 1 Then
                    szSQL = szSQL & " AND idEstado = 7"
                Else
                    szSQL = szSQL & " AND idEstado > 0"
                    szSQL = szSQL & " AND idEstado <= 7"
                End If
                szSQL = szSQL & " AND RotL = 1"
                szSQL = szSQL & ")) "

                OdbcDatos = New OdbcDataAdapter(szSQL, odbcMySQL)
                dtbDatos = New DataTable
                Try
                    OdbcDatos.Fill(dtbDatos)
                    OdbcDatos.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Exit Function
                End Try
                OdbcDatos = Nothing

                If dtbDatos.Rows.Count > 0 Then
                    row(i).Item("Puntos") = row(i).Item("Puntos") - (dtbDatos.Rows(j).Item("RotL") * strClf.pEmpatar)
                End If

                dtbDatos = Nothing

            Next

        Catch ex As Exception
            RestarPuntosPorGanarProrrogaPenaltys = -10000
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Fills the ratio columns as integer thousandths, C2 = GF*1000 \ GC and C3 = GTF*1000 \ GTC,
    ''' truncating the fraction. Example: GF 45 and GC 30 give 45000 \ 30 = 1500.
    ''' </summary>
    Public Sub CalcularCocientePuntos(ByVal szTabla As String)
        Dim i As Integer
        Dim row() As DataRow
        Dim szSQL As String
        Dim objTabla As DataTable

        objTabla = DsClasificacion.Tables(szTabla)

        szSQL = "idCompe = " & Trim(strCompe.idCompe)
        row = objTabla.Select(szSQL)

        For i = 0 To UBound(row)
            ' A zero divisor does not raise an error here; the column gets the numerator times
            ' 1000, so a team with GC 0 gets C2 = GF*1000.
            If row(i).Item("GC") <> 0 Then
                row(i).Item("C2") = (row(i).Item("GF") * 1000) \ row(i).Item("GC")
            Else
                row(i).Item("C2") = (row(i).Item("GF") * 1000)
            End If

            If row(i).Item("GTC") <> 0 Then
                row(i).Item("C3") = (row(i).Item("GTF") * 1000) \ row(i).Item("GTC")
            Else
                row(i).Item("C3") = (row(i).Item("GTF") * 1000)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills the same columns as CalcularCocientePuntos, but as a share of the total: C2 = GF*1000
    ''' \ (GF+GC), and C3 likewise with GTF and GTC. Example: GF 45 and GC 30 give 45000 \ 75 = 600,
    ''' that is 60.0 percent.
    ''' </summary>
    Public Sub CalcularCocientePuntosGanados_Totales(ByVal szTabla As String)
        Dim i As Integer
        Dim row() As DataRow
        Dim szSQL As String
        Dim objTabla As DataTable

        objTabla = DsClasificacion.Tables(szTabla)

        szSQL = "idCompe = " & Trim(strCompe.idCompe)
        row = objTabla.Select(szSQL)

        For i = 0 To UBound(row)
            If (row(i).Item("GF") + row(i).Item("GC")) <> 0 Then
                row(i).Item("C2") = (row(i).Item("GF") * 1000) \ (row(i).Item("GC") + row(i).Item("GF"))
            Else
                row(i).Item("C2") = (row(i).Item("GF") * 1000)
            End If

            If (row(i).Item("GTC") + row(i).Item("GTF")) <> 0 Then
                row(i).Item("C3") = (row(i).Item("GTF") * 1000) \ (row(i).Item("GTC") + row(i).Item("GTF"))
            Else
                row(i).Item("C3") = (row(i).Item("GTF") * 1000)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets Puesto to each team's alphabetical position inside its Grupo, numbering from 1 in every
    ''' group.
    ''' </summary>
    Public Sub OrdenarPorOrdenAlfabetico(ByVal szTabla As String)
        'En lugar de navegar por la tabla hasta encontrar el idEquipo, meto el nombre del equipo en la tabla, y tambien sirve para ordenar por orden alfabetico
        Dim i As Integer
        Dim k As Integer
        Dim m As Integer
        Dim o As Integer
        Dim row() As DataRow
        Dim szSQL As String
        Dim szOrder As String
        Dim objTabla As DataTable
        Dim groupList As IEnumerable(Of String)

        objTabla = DsClasificacion.Tables(szTabla)

        ' For sports 12, 112 and 212 nbEquipo is left as it is; for all others it is first filled
        ' from GetNbEquipo by idEquipo so the sort can use it.
        Select Case strCompe.idDeporte
            Case 12, 112, 212
            Case Else
                szSQL = "idCompe = " & Trim(strCompe.idCompe)
                row = objTabla.Select(szSQL)
                For i = 0 To UBound(row)
                    row(i).Item("nbEquipo") = GetNbEquipo(row(i).Item("idEquipo"))
                Next
        End Select

        k = 0
        ' Distinct groups are read from every row of the table, not only the current
        ' competition's; a group with no rows for this competition gives an empty Select and
        ' assigns nothing.
        groupList = (From rw As DataRow In objTabla
                     Select rw.Field(Of String)("Grupo")).Distinct()

        For i = 0 To groupList.Count - 1
            Try
                szSQL = "idCompe = " & Trim(strCompe.idCompe)
                ' The group value is placed in quotes inside the DataTable filter expression.
                szSQL = szSQL & " AND Grupo ='" & Trim(groupList(i)) & "'"
                szOrder = "nbEquipo"
                row = objTabla.Select(szSQL, szOrder)
                m = 1
                For o = 0 To UBound(row)
                    row(o).Item("Puesto") = m
                    m += 1
                Next
            Catch ex As Exception
                ' An error in one group is logged, and the loop moves on to the next group.
                WriteLog(ex.ToString)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns the highest CodFase in Calendario for the current competition, or -1 when the read
    ''' fails.
    ''' </summary>
    Public Function GetFaseMasAlta() As Short
        Dim dtbDatos As DataTable
        Dim OdbcDatos As OdbcDataAdapter
        Dim szSQL As String

        GetFaseMasAlta = -1
        Try

            szSQL = "SELECT MAX( CodFase ) as CodFase FROM Calendario WHERE idCompe = " & Trim(strCompe.idCompe)
            Try
                OdbcDatos = New OdbcDataAdapter(szSQL, odbcMySQL)
                dtbDatos = New DataTable
                OdbcDatos.Fill(dtbDatos)
                OdbcDatos.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                Exit Function
            End Try

            ' MAX always returns one row; when the competition has no matches its value is DBNull,
            ' the conversion to Short throws, and the outer handler returns -1.
            If dtbDatos.Rows.Count > 0 Then
                GetFaseMasAlta = dtbDatos.Rows(0).Item("CodFase")
            Else
                GetFaseMasAlta = 0
            End If

            OdbcDatos = Nothing
            dtbDatos = Nothing

        Catch ex As Exception
            GetFaseMasAlta = -1
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Returns the highest Jornada of phase iCodFase for the current competition; a failed read is
    ''' logged and returns -1.
    ''' </summary>
    Public Function GetJornadaMasAlta(ByVal iCodFase As Short) As Short
        Dim dtbDatos As DataTable
        Dim OdbcDatos As OdbcDataAdapter
        Dim szSQL As String

        GetJornadaMasAlta = -1
        szSQL = "SELECT MAX( Jornada ) as Jor FROM Calendario WHERE idCompe = " & Trim(strCompe.idCompe) & " AND CodFase = " & Trim(iCodFase)
        OdbcDatos = New OdbcDataAdapter(szSQL, odbcMySQL)
        dtbDatos = New DataTable
        Try
            OdbcDatos.Fill(dtbDatos)
            OdbcDatos.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        OdbcDatos = Nothing
        If dtbDatos.Rows.Count > 0 Then
            GetJornadaMasAlta = dtbDatos.Rows(0).Item("Jor")
        Else
            GetJornadaMasAlta = 0
        End If
        dtbDatos = Nothing
    End Function

    ''' <summary>
    ''' Subtracts from each team's GF and GC the sums PuntosProrrogas reports from the columns
    ''' numbered 5 to 9, type 1 for its own scores and type 2 for its opponents', in phase
    ''' strClf.iCodFase.
    ''' </summary>
    Public Sub AnadeColPuntosFavorEnContraSinContarProrroga(ByVal szTabla As String)
        Dim i As Integer
        Dim row() As DataRow
        Dim szSQL As String
        Dim objTabla As DataTable
        Dim sRivales As String

        objTabla = DsClasificacion.Tables(szTabla)

        szSQL = "idCompe = " & Trim(strCompe.idCompe)
        row = objTabla.Select(szSQL)
        For i = 0 To UBound(row)
            ' The rival list limits the subtraction to matches between teams present in this
            ' table; an empty list means no rival filter.
            sRivales = GetRivalesDeTabla(szTabla, row(i)("idEquipo"))
            row(i)("GF") = row(i)("GF") - PuntosProrrogas(row(i)("idCompe"), row(i)("idEquipo"), strClf.iCodFase, sRivales, 1)
            row(i)("GC") = row(i)("GC") - PuntosProrrogas(row(i)("idCompe"), row(i)("idEquipo"), strClf.iCodFase, sRivales, 2)
        Next
    End Sub

    ''' <summary>
    ''' Sums the Resl5 to Resl9 and Resv5 to Resv9 columns of a team's matches in one phase. With
    ''' iTipo 1 it takes the home columns where the team hosted plus the away columns where it
    ''' visited; with iTipo 2 it takes the reverse. Example: as host with Resl5 = 2 and as visitor
    ''' with Resv5 = 3, type 1 gives 5. Returns 0 on any failure.
    ''' </summary>
    Public Function PuntosProrrogas(ByVal idCompe As Integer, ByVal idEquipo As Integer, ByVal codFase As Integer, ByVal sRivales As String, ByVal iTipo As Short) As Integer
        Dim dtbDatos As DataTable
        Dim i As Integer
        Dim j As Integer
        Dim varResul As Integer
        Dim OdbcDatos As OdbcDataAdapter
        Dim szSQL As String
        Dim sCampo As String
        Dim sOtroCampo As String

        PuntosProrrogas = 0
        Try
            'iTipo: 1 corresponde a PuntosFavor (varias celdas) y 2 a PuntosContra (varias celdas)
            varResul = 0
            If iTipo = 1 Then
                sCampo = "idLoc"
                sOtroCampo = "idVis"
            Else
                sCampo = "idVis"
                sOtroCampo = "idLoc"
            End If
            ' sCampo selects the side the team played on, and sOtroCampo the side its rivals must
            ' be on.
            szSQL = "SELECT Resl5, Resl6, Resl7, Resl8, Resl9 FROM Calendario WHERE " & sCampo & " = " & Trim(idEquipo) & " AND idCompe = " & Trim(idCompe) & " AND CodFase = " & Trim(codFase)
            If Not sRivales = "" Then
                szSQL = szSQL & " AND " & sOtroCampo & " IN(" & sRivales & ")"
            End If
            varResul = 0
            OdbcDatos = New OdbcDataAdapter(szSQL, odbcMySQL)
            dtbDatos = New DataTable
            Try
                OdbcDatos.Fill(dtbDatos)
                OdbcDatos.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                Exit Function
            End Try
            OdbcDatos = Nothing
            ' Every selected column of every row is added. The total is stored only at the end, so
            ' a failure in the second read returns 0 rather than a partial sum.
            For i = 0 To dtbDatos.Rows.Count - 1
                For j = 0 To dtbDatos.Columns.Count - 1
                    varResul = varResul + dtbDatos.Rows(i).Item(j)
                Next
            Next
            dtbDatos = Nothing

            ' The sides swap for the away-score columns, so type 1 totals the team's own score and
            ' type 2 the opponent's, across home and away matches alike.
            If iTipo = 1 Then
                sCampo = "idVis"
                sOtroCampo = "idLoc"
            Else
                sCampo = "idLoc"
                sOtroCampo = "idVis"
            End If
            szSQL = "SELECT Resv5, Resv6, Resv7, Resv8, Resv9 FROM Calendario WHERE " & sCampo & " = " & Trim(idEquipo) & " AND idCompe = " & Trim(idCompe) & " AND CodFase = " & Trim(codFase)
            If Not sRivales = "" Then
                szSQL = szSQL & " AND " & sOtroCampo & " IN(" & sRivales & ")"
            End If
            OdbcDatos = New OdbcDataAdapter(szSQL, odbcMySQL)
            dtbDatos = New DataTable
            Try
                OdbcDatos.Fill(dtbDatos)
                OdbcDatos.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                Exit Function
            End Try
            OdbcDatos = Nothing
            For i = 0 To dtbDatos.Rows.Count - 1
                For j = 0 To dtbDatos.Columns.Count - 1
                    varResul = varResul + dtbDatos.Rows(i).Item(j)
                Next
            Next
            dtbDatos = Nothing

            PuntosProrrogas = varResul

        Catch ex As Exception
            WriteLog(ex.ToString)
            PuntosProrrogas = 0
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Builds a comma list of the idEquipo values of the other teams of the current competition in
    ''' the table, such as "3,7,12", for SQL IN clauses; returns "" when the team is the only one.
    ''' </summary>
    Public Function GetRivalesDeTabla(ByVal szTabla As String, ByVal idEquipo As Integer) As String
        Dim i As Integer
        Dim row() As DataRow
        Dim szSQL As String
        Dim objTabla As DataTable

        GetRivalesDeTabla = ""

        objTabla = DsClasificacion.Tables(szTabla)
        szSQL = "idCompe = " & Trim(strCompe.idCompe)
        szSQL = szSQL & " AND idEquipo <> " & Trim(idEquipo)
        row = objTabla.Select(szSQL)

        For i = 0 To UBound(row)
            If GetRivalesDeTabla = "" Then
                GetRivalesDeTabla = Trim(row(i).Item("idEquipo"))
            Else
                GetRivalesDeTabla = GetRivalesDeTabla & "," & Trim(row(i).Item("idEquipo"))
            End If
        Next
    End Function

    ''' <summary>
    ''' Works like GetJornadaMasAlta, but for an explicit competition and phase, and returns -1
    ''' instead of failing when the phase has no matches and MAX yields DBNull.
    ''' </summary>
    Public Function GetJornadaMasAltaEquipo(ByVal idCompe As Integer, ByVal idCodFase As Integer) As Integer
        Dim dtbDatos As DataTable
        Dim OdbcDatos As OdbcDataAdapter
        Dim szSQL As String

        GetJornadaMasAltaEquipo = -1
        szSQL = "SELECT MAX(Jornada) as Jor FROM Calendario WHERE idCompe = " & Trim(idCompe) & " AND CodFase = " & Trim(idCodFase)
        OdbcDatos = New OdbcDataAdapter(szSQL, odbcMySQL)
        dtbDatos = New DataTable
        Try
            OdbcDatos.Fill(dtbDatos)
            OdbcDatos.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        OdbcDatos = Nothing
        If dtbDatos.Rows.Count > 0 Then
            If Not IsDBNull(dtbDatos.Rows(0).Item("Jor")) Then
                GetJornadaMasAltaEquipo = dtbDatos.Rows(0).Item("Jor")
            Else
                GetJornadaMasAltaEquipo = -1
            End If
        Else
            GetJornadaMasAltaEquipo = -1
        End If
        dtbDatos = Nothing
    End Function

    ''' <summary>
    ''' Carries a team's stored standings from phase idCodFase into wrow and returns a points score
    ''' scaled by 100. It makes three reads: the team's last jornada and group in Clasificacion, the
    ''' number of teams in that group at that jornada, and the team's own row there, whose match
    ''' counts and goals are added to wrow's columns.
    ''' </summary>
    Public Function GetPuntosCocienteFaseAnterior(ByVal idCompe As Integer, ByVal idCodFase As Integer, ByVal idEquipo As Integer, ByVal wrow As DataRow) As Integer
        Dim dtbDatos As DataTable
        Dim OdbcDatos As OdbcDataAdapter
        Dim szSQL As String
        Dim iJornada As Integer
        Dim sGrupo As String
        Dim iMaxEquipos As Integer
        Dim iPuntos As Integer
        Dim iPartJugados As Integer

        GetPuntosCocienteFaseAnterior = 0
        sGrupo = ""
        iPartJugados = 0
        ' MAX(Jornada) is read by position because the column has no alias.
        szSQL = "SELECT MAX(Jornada), Grupo FROM Clasificacion WHERE idCompe = " & Trim(idCompe) & " AND CodFase = " & Trim(idCodFase) & " AND idEquipo = " & Trim(idEquipo)
        OdbcDatos = New OdbcDataAdapter(szSQL, odbcMySQL)
        dtbDatos = New DataTable
        Try
            OdbcDatos.Fill(dtbDatos)
            OdbcDatos.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        OdbcDatos = Nothing
        If dtbDatos.Rows.Count > 0 Then
            ' With no stored row, iJornada stays -1 and the group empty, so the later reads find
            ' nothing and the function returns 0 without changing wrow.
            If Not IsDBNull(dtbDatos.Rows(0).Item(0)) Then
                iJornada = dtbDatos.Rows(0).Item(0)
                sGrupo = Trim(dtbDatos.Rows(0).Item("Grupo"))
            Else
                iJornada = -1
                sGrupo = ""
            End If
        Else
            iJornada = -1
            sGrupo = ""
        End If
        dtbDatos = Nothing

        ' ODBC parameters are positional: the ? placeholder is bound by order, and the name passed
        ' to AddWithValue plays no part in matching.
        szSQL = "SELECT COUNT(idEquipo) FROM Clasificacion WHERE idCompe = " & Trim(idCompe) & " AND CodFase = " & Trim(idCodFase) & _
            " AND Jornada = " & Trim(iJornada) & " AND Grupo = ?"
        OdbcDatos = New OdbcDataAdapter(szSQL, odbcMySQL)
        OdbcDatos.SelectCommand.Parameters.AddWithValue("@Grupo", Trim(sGrupo))
        dtbDatos = New DataTable
        Try
            OdbcDatos.Fill(dtbDatos)
            OdbcDatos.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        OdbcDatos = Nothing
        ' COUNT always yields one row; iMaxEquipos is the group size used in the scaling below.
        If dtbDatos.Rows.Count > 0 Then
            If Not IsDBNull(dtbDatos.Rows(0).Item(0)) Then
                iMaxEquipos = dtbDatos.Rows(0).Item(0)
            Else
                iMaxEquipos = -1
            End If
        End If
        dtbDatos = Nothing

        szSQL = "SELECT *  FROM Clasificacion WHERE idCompe = " & Trim(idCompe) & " AND CodFase = " & Trim(idCodFase) & " AND idEquipo = " & Trim(idEquipo) & _
            " AND CodFase = " & Trim(idCodFase) & " AND Jornada = " & Trim(iJornada) & " AND Grupo = ?"
        OdbcDatos = New OdbcDataAdapter(szSQL, odbcMySQL)
        OdbcDatos.SelectCommand.Parameters.AddWithValue("@Grupo", Trim(sGrupo))
        dtbDatos = New DataTable
        Try
            OdbcDatos.Fill(dtbDatos)
            OdbcDatos.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        OdbcDatos = Nothing
        If dtbDatos.Rows.Count > 0 Then
            iPuntos = dtbDatos.Rows(0).Item("NPuntos")
            iPartJugados = dtbDatos.Rows(0).Item("NPartidosJugados")
            With wrow
                .Item("PJ") = .Item("PJ") + dtbDatos.Rows(0).Item("NPartidosJugados")
                .Item("PG") = .Item("PG") + dtbDatos.Rows(0).Item("NPartidosGanados")
                .Item("PP") = .Item("PP") + dtbDatos.Rows(0).Item("NPartidosPerdidos")
                .Item("PE") = .Item("PE") + dtbDatos.Rows(0).Item("NPartidosEmpatados")
                .Item("PJC") = .Item("PJC") + dtbDatos.Rows(0).Item("NPartidosJugadosCasa")
                .Item("PGC") = .Item("PGC") + dtbDatos.Rows(0).Item("NPartidosGanadosCasa")
                .Item("PPC") = .Item("PPC") + dtbDatos.Rows(0).Item("NPartidosPerdidosCasa")
                .Item("PEC") = .Item("PEC") + dtbDatos.Rows(0).Item("NPartidosEmpatadosCasa")
                .Item("PJF") = .Item("PJF") + dtbDatos.Rows(0).Item("NPartidosJugadosFuera")
                .Item("PGF") = .Item("PGF") + dtbDatos.Rows(0).Item("NPartidosGanadosFuera")
                .Item("PPF") = .Item("PPF") + dtbDatos.Rows(0).Item("NPartidosPerdidosFuera")
                .Item("PEF") = .Item("PEF") + dtbDatos.Rows(0).Item("NPartidosEmpatadosFuera")
                .Item("GF") = .Item("GF") + dtbDatos.Rows(0).Item("NGolesAFavor")
                .Item("GC") = .Item("GC") + dtbDatos.Rows(0).Item("NGolesEnContra")
                .Item("GFC") = .Item("GFC") + dtbDatos.Rows(0).Item("NGolesAFavorCasa")
                .Item("GCC") = .Item("GCC") + dtbDatos.Rows(0).Item("NGolesEnContraCasa")
                .Item("GFF") = .Item("GFF") + dtbDatos.Rows(0).Item("NGolesAFavorFuera")
                .Item("GCF") = .Item("GCF") + dtbDatos.Rows(0).Item("NGolesEnContraFuera")
            End With
        Else
            iPuntos = 0
            iPartJugados = 0
        End If
        dtbDatos = Nothing

        ' With an odd group size n, points are scaled by (n-2)/(n-1), computed as
        ' iPuntos*100*((n-2)*2) \ ((n-1)*2) because * binds before \. Example: n = 5 and 12 points
        ' give 7200 \ 8 = 900. With an even size the result is simply points times 100, for
        ' example 1200.
        If iPuntos > 0 And iPartJugados > 0 Then
            If iMaxEquipos Mod 2 > 0 Then
                GetPuntosCocienteFaseAnterior = iPuntos * 100 * ((iMaxEquipos - 2) * 2) \ ((iMaxEquipos - 1) * 2)
            Else
                GetPuntosCocienteFaseAnterior = iPuntos * 100
            End If
        Else
            GetPuntosCocienteFaseAnterior = 0
        End If

    End Function

    ''' <summary>
    ''' Single-team form of SumarPuntosDiferenciaGoles for a given phase: adds to the team's Puntos
    ''' in ClasificacionTmp the nonzero bonuses of its matches in phase idFase against the teams
    ''' listed in sRivales.
    ''' </summary>
    Public Sub SumarPuntosDiferenciaGolesFaseAnterior(ByVal idEquipo As Integer, ByVal idFase As Integer, ByVal sRivales As String)
        Dim dtbDatos As DataTable
        Dim i As Integer
        Dim j As Integer
        Dim OdbcDatos As OdbcDataAdapter
        Dim row() As DataRow
        Dim szSQL As String
        Dim objTabla As DataTable

        objTabla = DsClasificacion.Tables("ClasificacionTmp")

        szSQL = "idCompe = " & Trim(strCompe.idCompe) & " AND idEquipo = " & Trim(idEquipo)
        row = objTabla.Select(szSQL)

        For i = 0 To UBound(row)
            'Goles que te meten en contra un equipo de tu grupo y los generas por los goles que metiste por  encima del que perdió en el otro partido
            szSQL = "SELECT BonusL as Res FROM Calendario"
            szSQL += " WHERE idCompe = " & Trim(strCompe.idCompe)
            szSQL += " AND codFase = " & Trim(idFase)
            szSQL += " AND idLoc = " & Trim(row(i).Item("idEquipo"))
            ' sRivales is inserted as the IN list, so it must be a non-empty comma list of ids; an
            ' empty one makes the read fail, which is logged and ends the sub.
            szSQL += " AND idVis IN (" & sRivales & ")"
            szSQL += " AND BonusL <> 0"
            szSQL += " UNION ALL"
            szSQL += " SELECT BonusV as Res FROM Calendario"
            szSQL += " WHERE idCompe = " & Trim(strCompe.idCompe)
            szSQL += " AND codFase = " & Trim(idFase)
            szSQL += " AND idVis = " & Trim(row(i).Item("idEquipo"))
            szSQL += " AND idLoc IN (" & sRivales & ")"
            szSQL += " AND BonusV <> 0"

            OdbcDatos = New OdbcDataAdapter(szSQL, odbcMySQL)
            dtbDatos = New DataTable
            Try
                OdbcDatos.Fill(dtbDatos)
                OdbcDatos.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                Return
            End Try
            OdbcDatos = Nothing

            For j = 0 To dtbDatos.Rows.Count - 1
                row(i).Item("Puntos") = row(i).Item("Puntos") + dtbDatos.Rows(j).Item("Res")
            Next

            dtbDatos = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Returns the smallest number of completed matches (state 7), home or away, played in phase
    ''' iCodFase by any team in the comma list sEquipos. Example: "4,9" with 6 and 5 matches gives
    ''' 5.
    ''' </summary>
    Public Function AdivinarMenorNumeroDePartidosJugadorPorUnEquipoDelGrupoEnFaseAnterior(ByVal idCompe As Integer, _
                           ByVal iCodFase As Integer, ByVal sEquipos As String) As Integer
        AdivinarMenorNumeroDePartidosJugadorPorUnEquipoDelGrupoEnFaseAnterior = 0
        Dim sEquiposArray() As String = Split(sEquipos, ",")
        ' 99 is the starting value that means nothing was found; if no team has fewer than 99
        ' matches, the function returns 0.
        Dim iMenor As Integer = 99
        Dim objTable As DataTable
        Dim i As Integer
        Dim OdbcDatos As OdbcDataAdapter
        Dim szSQL As String

        For i = 0 To UBound(sEquiposArray)
            szSQL = "SELECT Count(idLoc) " & _
            " FROM Calendario WHERE idCompe = " & Trim(idCompe) & " AND CodFase = " & Trim(iCodFase) & " " & _
            " AND ( idLoc = ? OR idVis = ?) AND idEstado = 7"
            OdbcDatos = New OdbcDataAdapter(szSQL, odbcMySQL)
            ' The same id is bound twice because each ? placeholder takes its own positional
            ' parameter.
            OdbcDatos.SelectCommand.Parameters.AddWithValue("@idLoc", sEquiposArray(i))
            OdbcDatos.SelectCommand.Parameters.AddWithValue("@idVis", sEquiposArray(i))
            objTable = New DataTable
            Try
                OdbcDatos.Fill(objTable)
                OdbcDatos.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                ' A failed read is logged and returns 0.
                Exit Function
            End Try
            OdbcDatos = Nothing
            If Not objTable.Rows.Count = 0 Then
                If iMenor > objTable.Rows(0).Item(0) Then
                    iMenor = objTable.Rows(0).Item(0)
                End If
            End If
            objTable = Nothing
        Next

        If iMenor < 99 Then AdivinarMenorNumeroDePartidosJugadorPorUnEquipoDelGrupoEnFaseAnterior = iMenor

    End Function
End Module
