' Ranks teams for several classification types by writing a 1-based Puesto into each row of a
' DataTable in DsClasificacion, one distinct Grupo at a time. When strClf.iJorFin is 0 a function
' only sorts the table alphabetically and returns 0. Otherwise it fills derived columns such as
' GF_GC, selects each group's rows with a sort order specific to its type, and numbers them in
' that order. Some types first carry over points from a previous phase or call helpers whose
' columns the sort uses, and some end with a pass through ClasificacionGolAverage or
' ClasificacionGolAverageSelecciones. All of them read the shared strCompe and strClf, so those
' must be set before any call.
Partial Module Mdl_Tipos_Clf

    ''' <summary>
    ''' Carries over points from the previous phase, if there is one. If rounds have been played, it
    ''' ranks each group by Puntos, PG_PP, PG, GF_GC, GF and then idEquipo. Unless a group fails,
    ''' the result of ClasificacionGolAverageSelecciones becomes the return value.
    ''' </summary>
    Public Function ClasificacionTipo34(szTabla As String) As Integer
        'Es la misma metodologia que el tipo 33
        'Suma Goles a favor - en contra

        Dim row As Object
        Dim FilasEqui() As DataRow
        Dim szOrdenacion As String
        Dim i, j As Integer
        Dim NumEquiposFaseAnterior As Integer
        Dim JornadaMasAlta As Short
        Dim Puesto As Integer
        Dim I_Fase_Anterior As Short
        Dim szRivales As String
        Dim szFiltro As String
        Dim TgEquipos As DataTable
        Dim YaProcesados As Integer = 0
        Dim IEquipos As IEnumerable(Of String)
        Dim Count As Integer

        TgEquipos = DsClasificacion.Tables(szTabla)
        ClasificacionTipo34 = 0
        ' A result of 0 is treated as having no previous phase, and then the whole carry-over
        ' block is skipped.
        I_Fase_Anterior = GetFaseAnterior(strCompe.idCompe, strClf.iCodFase)
        If I_Fase_Anterior <> 0 Then

            JornadaMasAlta = GetJornadaMasAlta(I_Fase_Anterior)
            szFiltro = "idCompe = " & Trim(strCompe.idCompe)
            szFiltro = szFiltro & " AND CodFase = " & Trim(strClf.iCodFase)
            ' Only rows of the current phase (CodFase) are selected, so teams with no row in this
            ' phase get nothing carried over.
            FilasEqui = TgEquipos.Select(szFiltro)
            For i = 0 To UBound(FilasEqui)
                ' Each team's rivals are looked up within its own group of the previous phase. The
                ' returned string goes straight into SumarPuntosFaseAnterior, so the two calls
                ' must agree on its format.
                szRivales = GetRivalesDeUnaFase(strCompe.idCompe, FilasEqui(i).Item("idEquipo"), I_Fase_Anterior, _
                                               Trim(FilasEqui(i).Item("Grupo")), 3)
                SumarPuntosFaseAnterior(FilasEqui(i).Item("idEquipo"), I_Fase_Anterior, szRivales)
            Next i
            ' Both adjustments run after the per-team loop, so they act on the carried-over
            ' totals. They take the previous phase's highest round as their bound.
            RestarPuntosPorGanarProrrogaPenaltys(szTabla, I_Fase_Anterior, 0, JornadaMasAlta)
            SumarPuntosPorPerderProrrogaPenaltys(szTabla, I_Fase_Anterior, 0, JornadaMasAlta)
        End If

        ' With iJorFin at 0 nothing has been played, so no Puesto is written and the return value
        ' is 0.
        If strClf.iJorFin = 0 Then
            OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo34 = 0
        Else
            Puesto = 0
            For Each row In TgEquipos.Rows
                ' Goal difference is recomputed from scratch on every call, e.g. GF 12 and GC 7
                ' give GF_GC 5.
                row("GF_GC") = row("GF") - row("GC")
            Next

            ' Columns.Add throws when PG_PP already exists, for example on a second call on the
            ' same table. The empty Catch lets that call reuse the existing column.
            Try
                TgEquipos.Columns.Add("PG_PP", Type.GetType("System.Int32"))
            Catch ex As Exception
            End Try
            For Each row In TgEquipos.Rows
                ' Wins minus losses, e.g. PG 8 and PP 3 give PG_PP 5; draws do not count.
                row("PG_PP") = row("PG") - row("PP")
            Next

            IEquipos = From Fila In TgEquipos Select Fila.Field(Of String)("Grupo") Distinct
            For i = 0 To IEquipos.Count - 1
                Try


                    szFiltro = "idCompe = " & Trim(strCompe.idCompe)
                    ' Single quotes in the group name are doubled, as the DataTable expression
                    ' syntax requires, so a name containing an apostrophe still matches.
                    szFiltro = szFiltro & " AND Grupo ='" & Trim(IEquipos(i)).Replace("'", "''") & "'"
                    ' Example: two teams on 20 points, one with 6 wins and 2 losses and one with 5
                    ' and 1, both have PG_PP 4. PG then decides, 6 over 5. Because idEquipo is the
                    ' last key, the order is always fully determined.
                    szOrdenacion = "Puntos DESC , PG_PP DESC, PG DESC, GF_GC DESC, GF DESC,  idEquipo"
                    FilasEqui = TgEquipos.Select(szFiltro, szOrdenacion)
                    ' Positions restart at 1 for every group, so each group has its own 1..n
                    ' ranking.
                    j = 1   'Puesto
                    For Count = 0 To UBound(FilasEqui)
                        FilasEqui(Count).Item("Puesto") = j
                        j += 1
                    Next
                Catch ex As Exception
                    MensajeError = "ClasificacionTipo34, " & ex.ToString
                    WriteLog(ex.ToString)
                    ' A failed group sets 10000, but the loop still goes on and ranks the
                    ' remaining groups.
                    ClasificacionTipo34 = 10000
                End Try
            Next
            ' The tie-break pass runs even after a group fails. Its result only becomes the return
            ' value when every group succeeded, so an earlier 10000 is kept.
            YaProcesados = ClasificacionGolAverageSelecciones(szTabla, 0)
            If ClasificacionTipo34 = 0 Then ClasificacionTipo34 = YaProcesados


        End If


    End Function

    ''' <summary>
    ''' Same flow as type 34 without the carry-over. PJ comes before goal difference, and
    ''' ClasificacionGolAverage gives the result unless a group fails.
    ''' </summary>
    Public Function ClasificacionTipo35(szTabla As String) As Integer
        Dim row As Object
        Dim FilasEqui() As DataRow
        Dim szOrdenacion As String
        Dim i, j As Integer
        Dim szFiltro As String
        Dim TgEquipos As DataTable
        Dim YaProcesados As Integer = 0
        Dim IEquipos As IEnumerable(Of String)
        Dim Count As Integer
        Dim Puesto As Integer
        TgEquipos = DsClasificacion.Tables(szTabla)
        ClasificacionTipo35 = 0
        If strClf.iJorFin = 0 Then
            OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo35 = 0
        Else
            ' Puesto is never read again here. The return value comes from ClasificacionGolAverage
            ' or from the 10000 error code.
            Puesto = 0
            For Each row In TgEquipos.Rows
                ' No PG_PP is computed for this type because its sort order does not use it.
                row("GF_GC") = row("GF") - row("GC")
            Next

            IEquipos = From Fila In TgEquipos Select Fila.Field(Of String)("Grupo") Distinct
            For i = 0 To IEquipos.Count - 1
                Try


                    szFiltro = "idCompe = " & Trim(strCompe.idCompe)
                    szFiltro = szFiltro & " AND Grupo ='" & Trim(IEquipos(i)).Replace("'", "''") & "'"
                    ' PJ sorts ascending, so on equal points the team with fewer games ranks
                    ' higher, e.g. 15 points from 7 games beats 15 points from 8.
                    szOrdenacion = "Puntos DESC , PJ, GF_GC DESC , GF DESC, idEquipo"
                    FilasEqui = TgEquipos.Select(szFiltro, szOrdenacion)
                    j = 1   'Puesto
                    For Count = 0 To UBound(FilasEqui)
                        FilasEqui(Count).Item("Puesto") = j
                        j += 1
                    Next
                Catch ex As Exception
                    MensajeError = "ClasificacionTipo35, " & ex.ToString
                    WriteLog(ex.ToString)
                    ClasificacionTipo35 = 10000
                End Try
            Next
            ' The same rule as type 34 applies: a group failure keeps 10000, otherwise this result
            ' is returned.
            YaProcesados = ClasificacionGolAverage(szTabla, 0)
            If ClasificacionTipo35 = 0 Then ClasificacionTipo35 = YaProcesados


        End If

    End Function


    Public Function ClasificacionTipo36(szTabla As String) As Integer
        Dim row As Object
        Dim FilasEqui() As DataRow
        Dim szOrdenacion As String
        Dim i, j As Integer
        Dim szFiltro As String
        Dim TgEquipos As DataTable
        Dim YaProcesados As Integer = 0
        Dim IEquipos As IEnumerable(Of String)
        Dim Count As Integer
        Dim Puesto As Integer
        TgEquipos = DsClasificacion.Tables(szTabla)
        ClasificacionTipo36 = 0
        If strClf.iJorFin = 0 Then
            OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo36 = 0
        Else
            ' Both helpers run before the group loop because the sort uses C1. If C1 were missing,
            ' Select would throw and every group would report 10000.
            CalcularCocienteGeneral(szTabla)
            AnadeColPuntosFavorEnContraSinContarProrroga(szTabla)
            Puesto = 0
            For Each row In TgEquipos.Rows
                row("GF_GC") = row("GF") - row("GC")
            Next

            IEquipos = From Fila In TgEquipos Select Fila.Field(Of String)("Grupo") Distinct
            For i = 0 To IEquipos.Count - 1
                Try


                    szFiltro = "idCompe = " & Trim(strCompe.idCompe)
                    szFiltro = szFiltro & " AND Grupo ='" & Trim(IEquipos(i)).Replace("'", "''") & "'"
                    ' After GF, GC ascending favours the side that conceded fewer goals, e.g.
                    ' 30-20 ranks above 30-22.
                    szOrdenacion = "Puntos DESC , C1 DESC, GF_GC DESC, GF DESC, GC ASC,  idEquipo"
                    FilasEqui = TgEquipos.Select(szFiltro, szOrdenacion)
                    j = 1   'Puesto
                    For Count = 0 To UBound(FilasEqui)
                        FilasEqui(Count).Item("Puesto") = j
                        j += 1
                    Next
                Catch ex As Exception
                    MensajeError = "ClasificacionTipo36, " & ex.ToString
                    WriteLog(ex.ToString)
                    ClasificacionTipo36 = 10000
                End Try
            Next
            ' The tie-break pass receives the positions just written and its result is returned
            ' when no group failed.
            YaProcesados = ClasificacionGolAverage(szTabla, 0)
            If ClasificacionTipo36 = 0 Then ClasificacionTipo36 = YaProcesados


        End If

    End Function

    'NBA
    Public Function ClasificacionTipo37(szTabla As String) As Integer
        'Es la misma metodologia que el tipo 33
        'Suma Goles a favor - en contra

        Dim row As Object
        Dim FilasEqui() As DataRow
        Dim szOrdenacion As String
        Dim i, j As Integer
        Dim NumEquiposFaseAnterior As Integer
        Dim JornadaMasAlta As Short
        Dim Puesto As Integer
        Dim I_Fase_Anterior As Short
        Dim szRivales As String
        Dim szFiltro As String
        Dim TgEquipos As DataTable
        Dim YaProcesados As Integer = 0
        Dim IEquipos As IEnumerable(Of String)
        Dim Count As Integer

        TgEquipos = DsClasificacion.Tables(szTabla)
        ClasificacionTipo37 = 0
        I_Fase_Anterior = GetFaseAnterior(strCompe.idCompe, strClf.iCodFase)
        ' Unlike type 34, there is no extra-time or penalty adjustment after the carry-over.
        If I_Fase_Anterior <> 0 Then
            szFiltro = "idCompe = " & Trim(strCompe.idCompe)
            szFiltro = szFiltro & " AND CodFase = " & Trim(strClf.iCodFase)
            FilasEqui = TgEquipos.Select(szFiltro)
            For i = 0 To UBound(FilasEqui)
                ' An empty group is passed, so rivals are not limited to the team's own group of
                ' the previous phase.
                szRivales = GetRivalesDeUnaFase(strCompe.idCompe, FilasEqui(i).Item("idEquipo"), I_Fase_Anterior, _
                                               "", 3)
                SumarPuntosFaseAnterior(FilasEqui(i).Item("idEquipo"), I_Fase_Anterior, szRivales)
            Next i
        End If

        If strClf.iJorFin = 0 Then
            OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo37 = 0
        Else
            For Each row In TgEquipos.Rows
                row("GF_GC") = row("GF") - row("GC")
            Next
            Puesto = 0
            IEquipos = From Fila In TgEquipos Select Fila.Field(Of String)("Grupo") Distinct
            For i = 0 To IEquipos.Count - 1
                Try

                    szFiltro = "idCompe = " & Trim(strCompe.idCompe)
                    szFiltro = szFiltro & " AND Grupo ='" & Trim(IEquipos(i)).Replace("'", "''") & "'"
                    ' Ties go to goal difference and then goals for, with no wins, games played or
                    ' quotient key.
                    szOrdenacion = "Puntos DESC , GF_GC DESC , GF DESC, idEquipo"
                    FilasEqui = TgEquipos.Select(szFiltro, szOrdenacion)
                    j = 1   'Puesto
                    For Count = 0 To UBound(FilasEqui)
                        FilasEqui(Count).Item("Puesto") = j
                        j += 1
                    Next
                Catch ex As Exception
                    MensajeError = "ClasificacionTipo37, " & ex.ToString
                    WriteLog(ex.ToString)
                    ClasificacionTipo37 = 10000
                End Try
            Next
            ' Puesto is still 0 at this point, so success returns 0 and no tie-break pass follows.
            If ClasificacionTipo37 = 0 Then ClasificacionTipo37 = Puesto


        End If

    End Function

    'Nba invertida
    Public Function ClasificacionTipo38(szTabla As String) As Integer
        'Es la misma metodologia que el tipo 33
        'Suma Goles a favor - en contra

        Dim row As Object
        Dim FilasEqui() As DataRow
        Dim szOrdenacion As String
        Dim i, j As Integer
        Dim NumEquiposFaseAnterior As Integer
        Dim JornadaMasAlta As Short
        Dim Puesto As Integer
        Dim I_Fase_Anterior As Short
        Dim szRivales As String
        Dim szFiltro As String
        Dim TgEquipos As DataTable
        Dim YaProcesados As Integer = 0
        Dim IEquipos As IEnumerable(Of String)
        Dim Count As Integer

        TgEquipos = DsClasificacion.Tables(szTabla)
        ClasificacionTipo38 = 0
        ' This type does no previous-phase carry-over, so the ranking uses only the current table.
        If strClf.iJorFin = 0 Then
            OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo38 = 0
        Else
            ' The outer Try also covers the GF_GC loop and the distinct-group query. A failure
            ' there returns 10000 without ranking any group.
            Try


                For Each row In TgEquipos.Rows
                    row("GF_GC") = row("GF") - row("GC")
                Next
                IEquipos = From Fila In TgEquipos Select Fila.Field(Of String)("Grupo") Distinct
                For i = 0 To IEquipos.Count - 1
                    Try

                        szFiltro = "idCompe = " & Trim(strCompe.idCompe)
                        szFiltro = szFiltro & " AND Grupo ='" & Trim(IEquipos(i)).Replace("'", "''") & "'"
                        ' The sort order matches type 37, and no tie-break pass follows, so
                        ' success returns 0.
                        szOrdenacion = "Puntos DESC , GF_GC DESC, GF DESC,  idEquipo"
                        FilasEqui = TgEquipos.Select(szFiltro, szOrdenacion)
                        j = 1   'Puesto
                        For Count = 0 To UBound(FilasEqui)
                            FilasEqui(Count).Item("Puesto") = j
                            j += 1
                        Next
                    Catch ex As Exception
                        MensajeError = "ClasificacionTipo38, " & ex.ToString
                        WriteLog(ex.ToString)
                        ClasificacionTipo38 = 10000
                    End Try
                Next

            Catch ex As Exception
                MensajeError = "ClasificacionTipo38, " & ex.ToString
                WriteLog(ex.ToString)
                ClasificacionTipo38 = 10000
            End Try


        End If

    End Function

    'win=2 pts to win
    Public Function ClasificacionTipo39(szTabla As String) As Integer
        'Es la misma metodologia que el tipo 33
        'Suma Goles a favor - en contra

        Dim row As Object
        Dim FilasEqui() As DataRow
        Dim szOrdenacion As String
        Dim i, j As Integer
        Dim NumEquiposFaseAnterior As Integer
        Dim JornadaMasAlta As Short
        Dim Puesto As Integer
        Dim I_Fase_Anterior As Short
        Dim szRivales As String
        Dim szFiltro As String
        Dim TgEquipos As DataTable
        Dim YaProcesados As Integer = 0
        Dim IEquipos As IEnumerable(Of String)
        Dim Count As Integer

        TgEquipos = DsClasificacion.Tables(szTabla)
        ClasificacionTipo39 = 0
        If strClf.iJorFin = 0 Then
            OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo39 = 0
        Else
            ' This call is outside the Try, so an exception from it reaches the caller instead of
            ' becoming 10000.
            CalcularCocienteGeneral(szTabla)
            Try


                For Each row In TgEquipos.Rows
                    row("GF_GC") = row("GF") - row("GC")
                Next

                IEquipos = From Fila In TgEquipos Select Fila.Field(Of String)("Grupo") Distinct
                For i = 0 To IEquipos.Count - 1
                    Try

                        szFiltro = "idCompe = " & Trim(strCompe.idCompe)
                        szFiltro = szFiltro & " AND Grupo ='" & Trim(IEquipos(i)).Replace("'", "''") & "'"
                        ' Games played comes before goal difference, and C1 only breaks ties that
                        ' remain after GF_GC.
                        szOrdenacion = "Puntos DESC , PJ, GF_GC DESC , C1 DESC , GF DESC, idEquipo"
                        FilasEqui = TgEquipos.Select(szFiltro, szOrdenacion)
                        j = 1   'Puesto
                        For Count = 0 To UBound(FilasEqui)
                            FilasEqui(Count).Item("Puesto") = j
                            j += 1
                        Next
                        ' The tie-break takes the whole table yet sits inside the group loop, so
                        ' in the second half it runs once for each group. Its result stays in
                        ' YaProcesados and never changes the return value.
                        If CheckIfSegundaVuelta() Then
                            YaProcesados = ClasificacionGolAverage(szTabla, 0)
                        End If


                    Catch ex As Exception
                        MensajeError = "ClasificacionTipo39, " & ex.ToString
                        WriteLog(ex.ToString)
                        ' A group failure returns 10000 while later groups are still ranked.
                        ' Failures outside the group loop are caught by the outer handler below.
                        ClasificacionTipo39 = 10000
                    End Try
                Next
            Catch ex As Exception
                MensajeError = "ClasificacionTipo39, " & ex.ToString
                WriteLog(ex.ToString)
                ClasificacionTipo39 = 10000
            End Try

        End If

    End Function

End Module
