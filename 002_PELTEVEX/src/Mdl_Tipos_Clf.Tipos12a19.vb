' Ranks the teams of one standings table in DsClasificacion, with one function per classification
' type, by writing a 1-based Puesto into each row in the order of a DataTable.Select sort
' expression filtered on the current competition in strCompe. Types 12 and 16 to 19 fall back to
' OrdenarPorOrdenAlfabetico when strClf.iJorFin is 0, while types 13 to 15 always rank. Types 12
' to 15 rank each group on its own and then hand the table to ClasificacionGolAverageSelecciones,
' returning its result. Types 13 to 15 first carry over previous-phase results, and types 16, 17
' and 19 first call CalcularCocienteGeneral so the C1 column in their sort is filled. A return of
' 10000 marks a caught exception, also stored in MensajeError and logged; Option Strict Off lets
' row values be subtracted as Object at run time.
Option Strict Off
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Collections
Imports System.Data
Imports System.Linq
Imports Microsoft.VisualBasic
Imports CodigoCompartido

Partial Module Mdl_Tipos_Clf

    ''' <summary>
    ''' Ranks each group by points, goal difference and goals for, then lets the group-stage
    ''' goal-average routine settle point ties; returns 0 on the opening round, 10000 if any group
    ''' failed, otherwise the goal-average result.
    ''' </summary>
    Function ClasificacionTipo12(ByVal szTabla As String) As Integer

        Dim DtClasificacion As DataTable
        Dim DrRowsUpd() As DataRow
        Dim szFiltro, szOrden As String
        Dim iPuesto As Integer
        Dim row As Object


        ' With no finished round there is nothing to rank by, so the table is only put in
        ' alphabetical order and no Puesto numbering or tie handling runs.
        If (strClf.iJorFin = 0) Then
            'Primera jornada, la clasificación en el orden alfabético
            OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo12 = 0
        Else
            DtClasificacion = DsClasificacion.Tables(szTabla)

            For Each row In DtClasificacion.Rows
                ' Derives the goal difference used as the second sort key, e.g. GF 12 and GC 7
                ' give 5. This runs over every row regardless of competition and sits outside the
                ' Try, so a bad GF or GC value raises to the caller instead of returning 10000.
                row("GF_GC") = row("GF") - row("GC")
            Next

            ' Collects each group name once; both Count and the indexed access below read this
            ' deferred query, so the table's group names drive the loop.
            Dim DtNombreGrupo As IEnumerable(Of String) = (From r In DtClasificacion Select CStr(r.Item("Grupo"))).Distinct

            Dim intGolAverage As Integer = 0

            For intIndexTabla As Integer = 0 To DtNombreGrupo.Count - 1
                Try
                    szFiltro = "idCompe = " + Trim(strCompe.idCompe)
                    szFiltro = szFiltro & " AND Grupo ='" & Trim(DtNombreGrupo(intIndexTabla)) & "'"
                    ' Teams level on points fall back to goal difference, then goals for, and
                    ' finally idEquipo ascending so the order is always deterministic; e.g. two
                    ' teams on 10 points with +3 and +1 are placed in that order.
                    szOrden = "Puntos DESC, GF_GC DESC , GF DESC, idEquipo"
                    DrRowsUpd = DtClasificacion.Select(szFiltro, szOrden)
                    iPuesto = 1
                    ' Numbers positions from 1 inside the group only, so every group has its own
                    ' 1st place; a group with no matching rows gives UBound -1 and the loop is
                    ' skipped.
                    For i As Integer = 0 To UBound(DrRowsUpd)
                        DrRowsUpd(i).Item("Puesto") = iPuesto
                        iPuesto = iPuesto + 1
                    Next
                Catch ex As Exception
                    MensajeError = "ClasificacionTipo12, " & ex.ToString
                    WriteLog(ex.ToString)
                    ' The failure is recorded but the loop goes on, so the remaining groups are
                    ' still ranked and the tie step below still runs.
                    ClasificacionTipo12 = 10000
                End Try
            Next intIndexTabla

            'Tratamiento de los empates a puntos
            intGolAverage = ClasificacionGolAverageSelecciones(szTabla, 0)

            ' A failed group keeps precedence: the 10000 flag is not overwritten by the
            ' goal-average result.
            If ClasificacionTipo12 <> 10000 Then ClasificacionTipo12 = intGolAverage
        End If

    End Function

    ''' <summary>
    ''' Like ClasificacionTipo12 but with no opening-round shortcut, and with points from the
    ''' previous phase added in before ranking each group.
    ''' </summary>
    Function ClasificacionTipo13(ByVal szTabla As String) As Integer
        Dim DtClasificacion As DataTable
        Dim DrRowsUpd() As DataRow
        Dim DrRowsPos() As DataRow
        Dim szFiltro, szOrden As String
        Dim iPuesto As Integer
        Dim sRivales As String
        Dim iFaseAnterior As Short

        DtClasificacion = DsClasificacion.Tables(szTabla)
        ClasificacionTipo13 = 0

        ' A result of 0 means there is no earlier phase, and the carry-over step is skipped.
        iFaseAnterior = GetFaseAnterior(strCompe.idCompe, strClf.iCodFase)

        'Sumar los puntos que tenga de jornadas anteriores de otras fases
        If Not iFaseAnterior = 0 Then
            szFiltro = "idCompe = " + Trim(strCompe.idCompe)
            szFiltro = szFiltro & " AND CodFase = " + Trim(strClf.iCodFase)

            ' Only teams of the current phase (strClf.iCodFase) receive carried-over results.
            DrRowsPos = DtClasificacion.Select(szFiltro)
            For i As Integer = 0 To UBound(DrRowsPos)
                ' The rivals are fetched for the team's own trimmed group with mode 1, and the
                ' resulting string is what SumarPuntosFaseAnterior uses for that team.
                sRivales = GetRivalesDeUnaFase(strCompe.idCompe, CInt(DrRowsPos(i).Item("idEquipo")), iFaseAnterior, Trim(DrRowsPos(i).Item("Grupo")), 1)
                SumarPuntosFaseAnterior(CInt(DrRowsPos(i).Item("idEquipo")), iFaseAnterior, sRivales)
            Next
        End If

        Dim iGolAverage As Integer = 0

        ' Goal difference is derived only after the carry-over, so any GF or GC it changes in the
        ' table is already reflected when sorting.
        For Each row In DtClasificacion.Rows
            row("GF_GC") = row("GF") - row("GC")
        Next

        Dim DtNombreGrupo As IEnumerable(Of String) = (From r In DtClasificacion Select CStr(r.Item("Grupo"))).Distinct

        For intIndexTabla As Integer = 0 To DtNombreGrupo.Count - 1
            Try
                szFiltro = "idCompe = " + Trim(strCompe.idCompe)
                szFiltro = szFiltro & " AND Grupo ='" & Trim(DtNombreGrupo(intIndexTabla)) & "'"
                szOrden = "Puntos DESC , GF_GC DESC , GF DESC, idEquipo"
                DrRowsUpd = DtClasificacion.Select(szFiltro, szOrden)
                iPuesto = 1
                ' Same per-group 1-based numbering as in ClasificacionTipo12; an exception in one
                ' group sets 10000 but the others are still numbered.
                For i As Integer = 0 To UBound(DrRowsUpd)
                    DrRowsUpd(i).Item("Puesto") = iPuesto
                    iPuesto = iPuesto + 1
                Next
            Catch ex As Exception
                MensajeError = "ClasificacionTipo13, " & ex.ToString
                WriteLog(ex.ToString)
                ClasificacionTipo13 = 10000
            End Try
        Next intIndexTabla

        'Tratamiento de los empates a puntos
        iGolAverage = ClasificacionGolAverageSelecciones(szTabla, 0)
        ' The goal-average result is returned only when no group failed.
        If ClasificacionTipo13 <> 10000 Then ClasificacionTipo13 = iGolAverage
    End Function

    ''' <summary>
    ''' Follows ClasificacionTipo13 step for step: previous-phase carry-over by group with mode 1,
    ''' per-group ranking, then group goal-average ties.
    ''' </summary>
    Public Function ClasificacionTipo14(ByVal szTabla As String) As Integer
        Dim DtClasificacion As DataTable
        Dim DrRowsUpd() As DataRow
        Dim DrRowsPos() As DataRow
        Dim szFiltro, szOrden As String
        Dim iPuesto As Integer
        Dim sRivales As String
        Dim iFaseAnterior As Short

        DtClasificacion = DsClasificacion.Tables(szTabla)
        ClasificacionTipo14 = 0

        ' Carry-over is skipped when GetFaseAnterior returns 0.
        iFaseAnterior = GetFaseAnterior(strCompe.idCompe, strClf.iCodFase)

        'Sumar los puntos que tenga de jornadas anteriores de otras fases
        If Not iFaseAnterior = 0 Then
            szFiltro = "idCompe = " + Trim(strCompe.idCompe)
            szFiltro = szFiltro & " AND CodFase = " + Trim(strClf.iCodFase)

            DrRowsPos = DtClasificacion.Select(szFiltro)
            For i As Integer = 0 To UBound(DrRowsPos)
                sRivales = GetRivalesDeUnaFase(strCompe.idCompe, CInt(DrRowsPos(i).Item("idEquipo")), iFaseAnterior, Trim(DrRowsPos(i).Item("Grupo")), 1)
                SumarPuntosFaseAnterior(CInt(DrRowsPos(i).Item("idEquipo")), iFaseAnterior, sRivales)
            Next
        End If

        For Each row In DtClasificacion.Rows
            row("GF_GC") = row("GF") - row("GC")
        Next

        Dim iGolAverage As Integer = 0
        Dim DtNombreGrupo As IEnumerable(Of String) = (From r In DtClasificacion Select CStr(r.Item("Grupo"))).Distinct

        ' Each group is filtered and sorted separately, so Puesto restarts at 1 per group.
        For intIndexTabla As Integer = 0 To DtNombreGrupo.Count - 1
            Try
                szFiltro = "idCompe = " + Trim(strCompe.idCompe)
                szFiltro = szFiltro & " AND Grupo ='" & Trim(DtNombreGrupo(intIndexTabla)) & "'"
                szOrden = "Puntos DESC , GF_GC DESC , GF DESC, idEquipo"
                DrRowsUpd = DtClasificacion.Select(szFiltro, szOrden)
                iPuesto = 1
                For i As Integer = 0 To UBound(DrRowsUpd)
                    DrRowsUpd(i).Item("Puesto") = iPuesto
                    iPuesto = iPuesto + 1
                Next
            Catch ex As Exception
                MensajeError = "ClasificacionTipo14, " & ex.ToString
                WriteLog(ex.ToString)
                ClasificacionTipo14 = 10000
            End Try
        Next intIndexTabla

        'Tratamiento de los empates a puntos
        iGolAverage = ClasificacionGolAverageSelecciones(szTabla, 0)
        ' Keeps the 10000 failure flag over the tie-handling result.
        If ClasificacionTipo14 <> 10000 Then ClasificacionTipo14 = iGolAverage
    End Function

    ''' <summary>
    ''' Same flow as ClasificacionTipo13 except in how rivals from the previous phase are fetched
    ''' before ranking.
    ''' </summary>
    Function ClasificacionTipo15(ByVal szTabla As String) As Integer
        Dim DtClasificacion As DataTable
        Dim DrRowsUpd() As DataRow
        Dim DrRowsPos() As DataRow
        Dim szFiltro, szOrden As String
        Dim iPuesto As Integer
        Dim sRivales As String
        Dim iFaseAnterior As Short

        DtClasificacion = DsClasificacion.Tables(szTabla)
        ClasificacionTipo15 = 0

        iFaseAnterior = GetFaseAnterior(strCompe.idCompe, strClf.iCodFase)

        'Sumar los puntos que tenga de jornadas anteriores de otras fases
        If Not iFaseAnterior = 0 Then
            szFiltro = "idCompe = " + Trim(strCompe.idCompe)
            szFiltro = szFiltro & " AND CodFase = " + Trim(strClf.iCodFase)

            DrRowsPos = DtClasificacion.Select(szFiltro)
            For i As Integer = 0 To UBound(DrRowsPos)
                ' Unlike types 13 and 14, an empty string is passed instead of the team's group
                ' and the mode is 2.
                sRivales = GetRivalesDeUnaFase(strCompe.idCompe, CInt(DrRowsPos(i).Item("idEquipo")), iFaseAnterior, "", 2)
                SumarPuntosFaseAnterior(CInt(DrRowsPos(i).Item("idEquipo")), iFaseAnterior, sRivales)
            Next
        End If

        For Each row In DtClasificacion.Rows
            row("GF_GC") = row("GF") - row("GC")
        Next

        Dim iGolAverage As Integer = 0
        ' Groups are still ranked separately, even though the carry-over did not use the group.
        Dim DtNombreGrupo As IEnumerable(Of String) = (From r In DtClasificacion Select CStr(r.Item("Grupo"))).Distinct

        For intIndexTabla As Integer = 0 To DtNombreGrupo.Count - 1
            Try
                szFiltro = "idCompe = " + Trim(strCompe.idCompe)
                szFiltro = szFiltro & " AND Grupo ='" & Trim(DtNombreGrupo(intIndexTabla)) & "'"
                szOrden = "Puntos DESC , GF_GC DESC , GF DESC, idEquipo"
                DrRowsUpd = DtClasificacion.Select(szFiltro, szOrden)
                iPuesto = 1
                For i As Integer = 0 To UBound(DrRowsUpd)
                    DrRowsUpd(i).Item("Puesto") = iPuesto
                    iPuesto = iPuesto + 1
                Next
            Catch ex As Exception
                MensajeError = "ClasificacionTipo15, " & ex.ToString
                WriteLog(ex.ToString)
                ClasificacionTipo15 = 10000
            End Try
        Next intIndexTabla

        'Tratamiento de los empates a puntos
        iGolAverage = ClasificacionGolAverageSelecciones(szTabla, 0)
        ' The goal-average result is returned only when every group ranked without error.
        If ClasificacionTipo15 <> 10000 Then ClasificacionTipo15 = iGolAverage
    End Function

    ''' <summary>
    ''' Ranks the whole competition as one table by points, then the C1 coefficient, then goals for;
    ''' there is no group split, goal difference or goal-average step.
    ''' </summary>
    Function ClasificacionTipo16(ByVal szTabla As String) As Integer
        Dim DtClasificacion As DataTable
        Dim DrRowsUpd() As DataRow
        Dim szFiltro, szOrden As String
        Dim iPuesto As Integer

        DtClasificacion = DsClasificacion.Tables(szTabla)
        ClasificacionTipo16 = 0
        If (strClf.iJorFin = 0) Then
            'Primera jornada, la clasificación en el orden alfabético
            OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo16 = 0
        Else
            'Comprobar que hay coeficientes hasta esta fase
            CalcularCocienteGeneral(szTabla)

            Try
                szFiltro = "idCompe = " + Trim(strCompe.idCompe)
                ' Example: two teams on 15 points are ordered by the higher C1; if C1 is equal
                ' too, goals for and then idEquipo decide.
                szOrden = "Puntos DESC , C1 DESC, GF DESC, idEquipo"
                DrRowsUpd = DtClasificacion.Select(szFiltro, szOrden)
                iPuesto = 1
                For i As Integer = 0 To UBound(DrRowsUpd)
                    DrRowsUpd(i).Item("Puesto") = iPuesto
                    iPuesto = iPuesto + 1
                Next
            Catch ex As Exception
                MensajeError = "ClasificacionTipo16, " & ex.ToString
                WriteLog(ex.ToString)
                ClasificacionTipo16 = 10000
            End Try

        End If

    End Function

    ''' <summary>
    ''' Ranks the whole competition by points, fewest games played, goal difference, C1 and goals
    ''' for, then applies goal-average ties only in the second half of the season.
    ''' </summary>
    Function ClasificacionTipo17(ByVal szTabla As String) As Integer
        Dim DtClasificacion As DataTable
        Dim DrRowsUpd() As DataRow
        Dim szFiltro, szOrden As String
        Dim iPuesto As Integer
        Dim iGolAverage As Integer

        DtClasificacion = DsClasificacion.Tables(szTabla)
        ClasificacionTipo17 = 0
        If (strClf.iJorFin = 0) Then
            'Primera jornada, la clasificación en el orden alfabético
            OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo17 = 0

        Else
            'Comprobar que hay coeficientes hasta esta fase
            CalcularCocienteGeneral(szTabla)

            Try

                ' Here the goal difference is computed inside the Try, so a bad GF or GC value
                ' returns 10000 instead of raising.
                For Each row In DtClasificacion.Rows
                    row("GF_GC") = row("GF") - row("GC")
                Next

                szFiltro = "idCompe = " + Trim(strCompe.idCompe)
                ' PJ has no DESC, so on equal points the team with fewer games played ranks
                ' higher; e.g. 20 points from 9 games goes ahead of 20 from 10.
                szOrden = "Puntos DESC , PJ, GF_GC DESC , C1 DESC , GF DESC, idEquipo"
                DrRowsUpd = DtClasificacion.Select(szFiltro, szOrden)
                iPuesto = 1
                For i As Integer = 0 To UBound(DrRowsUpd)
                    DrRowsUpd(i).Item("Puesto") = iPuesto
                    iPuesto = iPuesto + 1
                Next

                ' The goal-average result is not used for the return value, which stays 0 unless
                ' an exception is caught.
                If (CheckIfSegundaVuelta() = True) Then
                    iGolAverage = ClasificacionGolAverage(szTabla, 0)
                End If

            Catch ex As Exception
                MensajeError = "ClasificacionTipo17, " & ex.ToString
                WriteLog(ex.ToString)
                ClasificacionTipo17 = 10000
            End Try

        End If

    End Function

    ''' <summary>
    ''' Ranks the whole competition by games won rather than points, then fewest games played, goal
    ''' difference and goals for, with no coefficient.
    ''' </summary>
    Function ClasificacionTipo18(ByVal szTabla As String) As Integer
        Dim DtClasificacion As DataTable
        Dim DrRowsUpd() As DataRow
        Dim szFiltro, szOrden As String
        Dim iPuesto As Integer
        Dim iGolAverage As Integer

        DtClasificacion = DsClasificacion.Tables(szTabla)
        ClasificacionTipo18 = 0
        If (strClf.iJorFin = 0) Then
            'Primera jornada, la clasificación en el orden alfabético
            OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo18 = 0

        Else
            Try

                For Each row In DtClasificacion.Rows
                    row("GF_GC") = row("GF") - row("GC")
                Next

                szFiltro = "idCompe = " + Trim(strCompe.idCompe)
                ' PG DESC replaces the points key, so a team with more wins ranks ahead even if
                ' its points total is lower.
                szOrden = "PG DESC, PJ, GF_GC DESC, GF DESC, idEquipo"
                DrRowsUpd = DtClasificacion.Select(szFiltro, szOrden)
                iPuesto = 1
                For i As Integer = 0 To UBound(DrRowsUpd)
                    DrRowsUpd(i).Item("Puesto") = iPuesto
                    iPuesto = iPuesto + 1
                Next

                ' As in ClasificacionTipo17, ties are reworked only in the second half, and only
                ' an exception changes the 0 return value.
                If (CheckIfSegundaVuelta() = True) Then
                    iGolAverage = ClasificacionGolAverage(szTabla, 0)
                End If

            Catch ex As Exception
                MensajeError = "ClasificacionTipo18, " & ex.ToString
                WriteLog(ex.ToString)
                ClasificacionTipo18 = 10000
            End Try

        End If

    End Function

    ''' <summary>
    ''' Ranks the whole competition by points, goal difference, C1 and goals for, then always
    ''' applies the goal-average tie step.
    ''' </summary>
    Function ClasificacionTipo19(ByVal szTabla As String) As Integer
        Dim iGolAverage As Integer
        Dim DtClasificacion As DataTable
        Dim DrRowsUpd() As DataRow
        Dim szFiltro, szOrden As String
        Dim iPuesto As Integer

        DtClasificacion = DsClasificacion.Tables(szTabla)
        ClasificacionTipo19 = 0
        If (strClf.iJorFin = 0) Then
            'Primera jornada, la clasificación en el orden alfabético
            OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo19 = 0
        Else
            ' Fills C1, which is the third sort key below.
            CalcularCocienteGeneral(szTabla)

            Try

                For Each row In DtClasificacion.Rows
                    row("GF_GC") = row("GF") - row("GC")
                Next

                szFiltro = "idCompe = " + Trim(strCompe.idCompe)
                szOrden = "Puntos DESC ,GF_GC DESC , C1 DESC , GF DESC, idEquipo"
                DrRowsUpd = DtClasificacion.Select(szFiltro, szOrden)
                iPuesto = 1
                For i As Integer = 0 To UBound(DrRowsUpd)
                    DrRowsUpd(i).Item("Puesto") = iPuesto
                    iPuesto = iPuesto + 1
                Next

                ' Unlike types 17 and 18, this runs in every round after the first; its result is
                ' discarded, so the function returns 0 unless an exception is caught.
                iGolAverage = ClasificacionGolAverage(szTabla, 0)

            Catch ex As Exception
                MensajeError = "ClasificacionTipo19, " & ex.ToString
                WriteLog(ex.ToString)
                ClasificacionTipo19 = 10000
            End Try

        End If

    End Function

End Module
