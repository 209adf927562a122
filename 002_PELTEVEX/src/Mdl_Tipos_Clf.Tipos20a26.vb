' Ranks teams in the standings tables held in DsClasificacion for classification types 20 to 26,
' writing a 1-based Puesto into the rows it selects. Each function reads the competition id from
' strCompe and the phase and matchday range from strClf, which are shared state set elsewhere.
' When strClf.iJorFin is 0, every variant only orders the table alphabetically and returns 0.
' Otherwise a variant may first adjust the table through helper calls, then sorts rows with its
' own tie-break keys and numbers them. Failures are logged, kept in MensajeError and reported as
' 10000; types 20, 22, 23 and 24 otherwise return the code from ClasificacionGolAverage.
Imports System.Data
Imports OE_DLL_DATOS_GENERALES
Imports System.Linq
Partial Module Mdl_Tipos_Clf
    ''' <summary>
    ''' Ranks each group separately by points, goal difference, goals for and team id, then hands
    ''' the table to ClasificacionGolAverage.
    ''' </summary>
    Public Function ClasificacionTipo20(ByVal szTabla As String) As Integer
        Dim i As Integer
        Dim vlError As Integer = 0

        Dim myTable As DataTable = DsClasificacion.Tables(szTabla) 'crear tabla de datos
        Dim filasSeleccionadas() As DataRow
        Dim sort As String
        Dim filter As String
        Dim GAverage As Integer

        ' No matchday range has been played, so an alphabetical order stands in for a ranking.
        ' Exit Function returns the Integer default, 0.
        If strClf.iJorFin = 0 Then
            OrdenarPorOrdenAlfabetico(szTabla)
            vlError = 0
            Exit Function
        End If

        'para cada fila
        For Each lrow In myTable.Rows
            ' Runs over every row of the table, not only the current competition. It sits outside
            ' any Try, so a row whose goals cannot be subtracted throws to the caller.
            lrow("GF_GC") = lrow("GF") - lrow("GC") 'calcular diferencia de goles
        Next

        GAverage = 0

        ' Puesto restarts at 1 for each distinct Grupo value. For example, groups A and B each get
        ' their own first place.
        Dim VECTOR = (From row In myTable Select row.Field(Of String)("Grupo")).Distinct
        For i = 0 To VECTOR.Count - 1
            Try
                ' Only rows of the current competition are numbered. Rows of another idCompe in
                ' the same table keep their previous Puesto.
                filter = "idCompe = " & Trim(strCompe.idCompe)
                filter = filter & " AND " &
                "Grupo ='" & Trim(VECTOR(i)) & "'"
                ' Example: A has 7 points and GF 8, GC 3 (GF_GC 5). B has 7 points and GF 6, GC 2
                ' (GF_GC 4). C has 4 points. The result is A 1, B 2, C 3.
                sort = "Puntos DESC , GF_GC DESC , GF DESC, idEquipo"
                filasSeleccionadas = myTable.Select(filter, sort)
                Dim numfila As Integer = 1
                For j As Integer = 0 To UBound(filasSeleccionadas)
                    filasSeleccionadas(j).Item("Puesto") = numfila
                    numfila = numfila + 1
                Next
            Catch ex As Exception
                MensajeError = "ClasificacionTipo20, " & ex.ToString
                WriteLog(ex.ToString)
                ' The loop carries on, so later groups are still ranked even after one group
                ' fails.
                vlError = 10000
            End Try
        Next
        ' The return code is what ClasificacionGolAverage reports, unless the group loop set one.
        GAverage = ClasificacionGolAverage(szTabla, 0)
        If vlError = 0 Then vlError = GAverage

        Return vlError
    End Function

    ''' <summary>
    ''' Ranks the whole competition as one list, with no split by group and no goal difference step.
    ''' </summary>
    Public Function ClasificacionTipo21(ByVal szTabla As String) As Integer
        Dim i As Integer
        Dim myTable As DataTable = DsClasificacion.Tables(szTabla) 'crear tabla de datos

        Dim filasSeleccionadas() As DataRow
        Dim vlError As Integer = 0
        Dim sort As String
        Dim filter As String

        If strClf.iJorFin = 0 Then
            OrdenarPorOrdenAlfabetico(szTabla)
            vlError = 0
            Exit Function
        End If

        ' These three calls run before the Select, so the sort reads PG and C2 as they leave them.
        FactorCorrectorVolleySegunMarcador(szTabla, strClf.iCodFase, strClf.iJorIni, strClf.iJorFin)
        CalcularCocienteGeneral(szTabla)
        CalcularCocientePuntosGanados_Totales(szTabla)


        Try
            filter = "idCompe = " & Trim(strCompe.idCompe)
            ' Teams level on points are split by PG, then C2, then goals for. The team id makes
            ' the order deterministic.
            sort = "Puntos DESC, PG DESC ,C2 DESC , GF DESC,  idEquipo"
            filasSeleccionadas = myTable.Select(filter, sort)
            Dim numfila As Integer = 1
            For i = 0 To UBound(filasSeleccionadas)
                filasSeleccionadas(i).Item("Puesto") = numfila
                numfila = numfila + 1
            Next
        Catch ex As Exception
            MensajeError = "ClasificacionTipo21, " & ex.ToString
            WriteLog(ex.ToString)
            vlError = 10000
        End Try

        Return vlError
    End Function

    ''' <summary>
    ''' Carries results from the previous phase into the table before ranking each group and running
    ''' ClasificacionGolAverage.
    ''' </summary>
    Public Function ClasificacionTipo22(ByVal szTabla As String) As Integer
        Dim i As Integer
        Dim vlError As Integer = 0
        Dim filter As String
        Dim sort As String
        Dim CodFaseAnterior As Integer
        Dim rivales As String
        Dim GAverage As Integer
        Dim Puesto As Integer


        Dim myTable As DataTable = DsClasificacion.Tables(szTabla) 'crear tabla de datos
        Dim filasSeleccionadas() As DataRow

        If strClf.iJorFin = 0 Then
            OrdenarPorOrdenAlfabetico(szTabla)
            vlError = 0
            Exit Function
        End If

        GAverage = 0

        'Sumar puntos de la clasificacion anterior
        SumarPuntosDiferenciaGoles()


        ' A result of 0 means there is no earlier phase, and the carry-over is skipped.
        CodFaseAnterior = GetFaseAnterior(strCompe.idCompe, strClf.iCodFase)
        If Not (CodFaseAnterior = 0) Then

            filter = "idCompe = " & Trim(strCompe.idCompe)
            filter = filter & " AND " &
                     "CodFase = " & Trim(strClf.iCodFase)

            ' Only teams of the current phase get previous-phase adjustments, each measured
            ' against the rivals that GetRivalesDeUnaFase lists for that team.
            filasSeleccionadas = myTable.Select(filter)

            For i = 0 To UBound(filasSeleccionadas)
                rivales = GetRivalesDeUnaFase(strCompe.idCompe, filasSeleccionadas(i).Item("idEquipo"), CodFaseAnterior, Trim(filasSeleccionadas(i).Item("Grupo")), 1)
                'Sumar respectivamente puestos y sumar Puntos por duros contra duros
                SumarPuntosFaseAnterior(filasSeleccionadas(i).Item("idEquipo"), CodFaseAnterior, rivales)
                'Sumar conforme diferencias de goles de duros contra duros de la fase anterior
                SumarPuntosDiferenciaGolesFaseAnterior(filasSeleccionadas(i).Item("idEquipo"), CodFaseAnterior, rivales)
            Next
        End If


        'para cada fila
        For Each lrow In myTable.Rows
            ' Goal difference is computed after the carry-over steps. This way it reflects any GF
            ' or GC values they changed.
            lrow("GF_GC") = lrow("GF") - lrow("GC") 'calcular diferencia de goles
        Next

        Dim VECTOR = (From row In myTable Select row.Field(Of String)("Grupo")).Distinct
        For i = 0 To VECTOR.Count - 1
            Try
                filter = "idCompe = " & Trim(strCompe.idCompe)
                filter = filter & " AND " &
                "Grupo ='" & Trim(VECTOR(i)) & "'"
                ' Unlike type 20, games won (PG) decide ties before goal difference.
                sort = "Puntos DESC, PG DESC, GF_GC DESC, GF DESC, idEquipo"
                filasSeleccionadas = myTable.Select(filter, sort)
                Puesto = 1
                For j As Integer = 0 To UBound(filasSeleccionadas)
                    filasSeleccionadas(j).Item("Puesto") = Puesto
                    Puesto = Puesto + 1
                Next
            Catch ex As Exception
                MensajeError = "ClasificacionTipo22, " & ex.ToString
                WriteLog(ex.ToString)
                vlError = 10000
            End Try
        Next
        ' Runs after every group has a Puesto, so ClasificacionGolAverage starts from this order.
        GAverage = ClasificacionGolAverage(szTabla, 0)
        If vlError = 0 Then vlError = GAverage

        Return vlError
    End Function

    ''' <summary>
    ''' Per-group ranking with the same keys as type 20, followed by ClasificacionGolAverage.
    ''' </summary>
    Public Function ClasificacionTipo23(ByVal szTabla As String) As Integer
        Dim i As Integer
        Dim myTable As DataTable = DsClasificacion.Tables(szTabla) 'crear tabla de datos

        Dim filasSeleccionadas() As DataRow
        Dim vlError As Integer = 0
        Dim sort As String
        Dim filter As String
        Dim GAverage As Integer

        If strClf.iJorFin = 0 Then
            OrdenarPorOrdenAlfabetico(szTabla)
            vlError = 0
            Exit Function
        End If

        GAverage = 0

        'para cada fila
        For Each lrow In myTable.Rows
            lrow("GF_GC") = lrow("GF") - lrow("GC") 'calcular diferencia de goles
        Next

        Dim VECTOR = (From row In myTable Select row.Field(Of String)("Grupo")).Distinct
        For i = 0 To VECTOR.Count - 1
            Try
                filter = "idCompe = " & Trim(strCompe.idCompe)
                filter = filter & " AND " &
                "Grupo ='" & Trim(VECTOR(i)) & "'"
                ' A tie on points, goal difference and goals for is resolved by idEquipo.
                sort = "Puntos DESC , GF_GC DESC, GF DESC, idEquipo"
                filasSeleccionadas = myTable.Select(filter, sort)
                Dim numfila As Integer = 1
                For j As Integer = 0 To UBound(filasSeleccionadas)
                    filasSeleccionadas(j).Item("Puesto") = numfila
                    numfila = numfila + 1
                Next
            Catch ex As Exception
                MensajeError = "ClasificacionTipo23, " & ex.ToString
                WriteLog(ex.ToString)
                vlError = 10000
            End Try
        Next
        GAverage = ClasificacionGolAverage(szTabla, 0)
        If vlError = 0 Then vlError = GAverage

        Return vlError
    End Function

    ''' <summary>
    ''' Per-group ranking that prefers games won and goals scored over goal difference.
    ''' </summary>
    Public Function ClasificacionTipo24(ByVal szTabla As String) As Integer
        Dim i As Integer
        Dim myTable As DataTable = DsClasificacion.Tables(szTabla) 'crear tabla de datos

        Dim filasSeleccionadas() As DataRow
        Dim vlError As Integer = 0
        Dim sort As String
        Dim filter As String
        Dim GAverage As Integer

        If strClf.iJorFin = 0 Then
            OrdenarPorOrdenAlfabetico(szTabla)
            vlError = 0
            Exit Function
        End If

        GAverage = 0

        'para cada fila
        For Each lrow In myTable.Rows
            lrow("GF_GC") = lrow("GF") - lrow("GC") 'calcular diferencia de goles
        Next

        Dim VECTOR = (From row In myTable Select row.Field(Of String)("Grupo")).Distinct
        For i = 0 To VECTOR.Count - 1
            Try
                filter = "idCompe = " & Trim(strCompe.idCompe)
                filter = filter & " AND " &
                "Grupo ='" & Trim(VECTOR(i)) & "'"
                ' Example: two teams each have 9 points and 3 PG. The one with GF 10 and GF_GC 2
                ' ranks above the one with GF 8 and GF_GC 5, because GF is compared first.
                sort = "Puntos DESC , PG DESC, GF DESC, GF_GC DESC, idEquipo"
                filasSeleccionadas = myTable.Select(filter, sort)
                Dim numfila As Integer = 1
                For j As Integer = 0 To UBound(filasSeleccionadas)
                    filasSeleccionadas(j).Item("Puesto") = numfila
                    numfila = numfila + 1
                Next
            Catch ex As Exception
                MensajeError = "ClasificacionTipo24, " & ex.ToString
                WriteLog(ex.ToString)
                vlError = 10000
            End Try
        Next
        GAverage = ClasificacionGolAverage(szTabla, 0)
        If vlError = 0 Then vlError = GAverage

        Return vlError
    End Function

    ''' <summary>
    ''' Ranks groups after the helper calls, and does not call ClasificacionGolAverage.
    ''' </summary>
    Public Function ClasificacionTipo25(ByVal szTabla As String) As Integer
        Dim i As Integer
        Dim vlError As Integer = 0
        Dim myTable As DataTable = DsClasificacion.Tables(szTabla) 'crear tabla de datos

        Dim filasSeleccionadas() As DataRow
        Dim sort As String
        Dim filter As String

        If strClf.iJorFin = 0 Then
            OrdenarPorOrdenAlfabetico(szTabla)
            vlError = 0
            Exit Function
        End If


        ' Both calls run before the sort, which reads C1 as they leave it.
        FactorCorrectorVolleySegunMarcador(szTabla, strClf.iCodFase, strClf.iJorIni, strClf.iJorFin)
        CalcularCocienteGeneral(szTabla)

        'para cada fila
        Try
            ' This outer Try also covers the goal difference step. A bad GF or GC value therefore
            ' returns 10000 here instead of throwing to the caller.
            For Each lrow In myTable.Rows
                lrow("GF_GC") = lrow("GF") - lrow("GC") 'calcular diferencia de goles
            Next
            Dim VECTOR = (From row In myTable Select row.Field(Of String)("Grupo")).Distinct

            For i = 0 To VECTOR.Count - 1
                Try
                    filter = "idCompe = " & Trim(strCompe.idCompe)
                    filter = filter & " AND " &
                    "Grupo ='" & Trim(VECTOR(i)) & "'"
                    ' C1 has no DESC, so it sorts ascending. With equal points, a team with C1 0.8
                    ' ranks above one with 1.2.
                    sort = "Puntos DESC , C1, GF_GC DESC, GF DESC,  idEquipo"
                    filasSeleccionadas = myTable.Select(filter, sort)
                    Dim numfila As Integer = 1
                    For j As Integer = 0 To UBound(filasSeleccionadas)
                        filasSeleccionadas(j).Item("Puesto") = numfila
                        numfila = numfila + 1
                    Next
                Catch ex As Exception
                    MensajeError = "ClasificacionTipo25, " & ex.ToString
                    WriteLog(ex.ToString)
                    vlError = 10000
                End Try
            Next
        Catch ex As Exception
            MensajeError = "ClasificacionTipo25, " & ex.ToString
            WriteLog(ex.ToString)
            vlError = 10000
        End Try

        ' The result is 0 or 10000 only, because no ClasificacionGolAverage code is merged.
        Return vlError
    End Function


    ''' <summary>
    ''' Adds points for penalty-shootout losses, then ranks each group without
    ''' ClasificacionGolAverage.
    ''' </summary>
    Public Function ClasificacionTipo26(ByVal szTabla As String) As Integer
        Dim i As Integer
        Dim vlError As Integer = 0
        Dim myTable As DataTable = DsClasificacion.Tables(szTabla) 'crear tabla de datos
        Dim filasSeleccionadas() As DataRow
        Dim sort As String
        Dim filter As String

        If strClf.iJorFin = 0 Then
            OrdenarPorOrdenAlfabetico(szTabla)
            vlError = 0
            Exit Function
        End If

        'Sumar puntos a los que pierden por penaltys
        SumarPuntosPorPerderProrrogaPenaltys(szTabla, strClf.iCodFase, strClf.iJorIni, strClf.iJorFin)

        'para cada fila
        Try
            For Each lrow In myTable.Rows
                lrow("GF_GC") = lrow("GF") - lrow("GC") 'calcular diferencia de goles
            Next
            Dim VECTOR = (From row In myTable Select row.Field(Of String)("Grupo")).Distinct

            For i = 0 To VECTOR.Count - 1
                Try
                    filter = "idCompe = " & Trim(strCompe.idCompe)
                    filter = filter & " AND " &
                    "Grupo ='" & Trim(VECTOR(i)) & "'"
                    ' Goal difference is the first tie-break after points, then games won, goals
                    ' for and team id.
                    sort = "Puntos DESC , GF_GC DESC, PG DESC, GF_GC DESC, GF DESC,  idEquipo"
                    filasSeleccionadas = myTable.Select(filter, sort)
                    Dim numfila As Integer = 1
                    For j As Integer = 0 To UBound(filasSeleccionadas)
                        filasSeleccionadas(j).Item("Puesto") = numfila
                        numfila = numfila + 1
                    Next
                Catch ex As Exception
                    MensajeError = "ClasificacionTipo26, " & ex.ToString
                    WriteLog(ex.ToString)
                    vlError = 10000
                End Try
            Next
        Catch ex As Exception
            MensajeError = "ClasificacionTipo26, " & ex.ToString
            WriteLog(ex.ToString)
            vlError = 10000
        End Try

        ' Like type 25, this returns 0 or 10000 only.
        Return vlError
    End Function

End Module
