' Builds per-group standings for four classification types: it takes the DataTable named szTabla
' from the shared DsClasificacion, fills derived columns, and writes a 1-based Puesto into every
' row of each group. The competition and phase come from the shared strCompe and strClf. Most of
' the functions first return an alphabetical order when no matchday has been played, and may add
' results against previous-phase rivals through GetFaseAnterior and SumarPuntosFaseAnterior. Each
' then computes GF_GC, ranks every distinct Grupo with DataTable.Select and its own sort string,
' and may re-order tied teams with a head-to-head pass. A failing group sets MensajeError, is
' logged and makes the result 10000, but the remaining groups are still ranked.
Partial Module Mdl_Tipos_Clf
    ''' <summary>
    ''' Ranks each group by points per match, then points, goal difference, goals for and team id.
    ''' The return value is whatever ClasificacionGolAverage returns, unless a group fails.
    ''' </summary>
    Function ClasificacionTipo43(szTabla As String) As Integer
        Dim DtResultados As DataTable = DsClasificacion.Tables(szTabla)
        Dim Ex As Exception
        Dim RowsGrupo() As DataRow
        Dim szRival As String
        Dim I As Integer
        Dim codFase As Short
        Dim szFiltro As String
        Dim szSort As String
        Dim aGrupos As IEnumerable(Of String)
        Dim Cont As Integer
        Dim PuestoCl As Integer

        ClasificacionTipo43 = 0

        codFase = GetFaseAnterior(strCompe.idCompe, strClf.iCodFase)

        If codFase = 0 Then
            For Each RowClf In DtResultados.Rows
                ' Without a previous phase, points are scaled by 100. This happens before the
                ' alphabetical early exit below, so the scaling is applied even when that exit is
                ' taken.
                RowClf("Puntos") = RowClf("Puntos") * 100
            Next
        Else
            'Buscar valores fase anterior
            szFiltro = "idCompe = " & Trim(strCompe.idCompe)
            szFiltro = szFiltro & " AND CodFase = " & Trim(strClf.iCodFase)

            ' Only rows of the current phase are selected, but the previous phase code is what
            ' gets passed on, so each current team picks up its earlier results against the rivals
            ' found for its group.
            RowsGrupo = DtResultados.Select(szFiltro)

            For I = 0 To UBound(RowsGrupo)
                szRival = ""
                szRival = GetRivalesDeUnaFase(strCompe.idCompe, RowsGrupo(I)("idEquipo"), codFase, Trim(RowsGrupo(I)("Grupo")), 3)
                SumarPuntosFaseAnterior(RowsGrupo(I)("idEquipo"), codFase, szRival)
            Next I
        End If

        ' Before any matchday, and with no previous-phase points to show, teams are simply listed
        ' alphabetically and the function returns 0.
        If strClf.iJorFin = 0 And codFase = 0 Then
            OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo43 = 0
            Exit Function
        End If
        Cont = 0

        For Each RowClf In DtResultados.Rows
            RowClf("GF_GC") = RowClf("GF") - RowClf("GC")
        Next

        Try
            ' Columns.Add throws if the column already exists, for example on a repeated call with
            ' the same table, and the empty Catch lets the existing column be reused.
            DtResultados.Columns.Add("PG_PP", Type.GetType("System.Int32"))
        Catch Ex
        End Try

        For Each RowClf In DtResultados.Rows
            RowClf("PG_PP") = RowClf("PG") - RowClf("PP")
        Next

        Try
            DtResultados.Columns.Add("PUNdivPJ", Type.GetType("System.Int32"))
        Catch Ex
        End Try

        For Each RowClf In DtResultados.Rows
            ' Points per match are kept as an integer scaled by 1000, using integer division. For
            ' example, 700 points over 3 matches gives 700000 \ 3 = 233333. Teams with no matches
            ' get 0 rather than a division by zero.
            If RowClf("PJ") > 0 Then RowClf("PUNdivPJ") = RowClf("Puntos") * 1000 \ RowClf("PJ") Else RowClf("PUNdivPJ") = 0
        Next
        ' Distinct is deferred, so both aGrupos.Count and each aGrupos(I) enumerate the table
        ' again. Indexing is by position in that enumeration.
        aGrupos = (From rowClf In DtResultados Select rowClf.Field(Of String)("Grupo")).Distinct()

        'Recorrer los grupos
        For I = 0 To aGrupos.Count - 1
            Try
                'Ordenar por puntos 

                'Seleccionar grupo actual
                szFiltro = "idCompe = " & Trim(strCompe.idCompe)
                szFiltro = szFiltro & " AND Grupo ='" & Trim(aGrupos(I)) & "'"
                ' idEquipo is the last key, so teams level on every other criterion still get a
                ' stable, distinct position.
                szSort = "PUNdivPJ DESC, Puntos DESC, GF_GC DESC, GF DESC,  idEquipo"
                RowsGrupo = DtResultados.Select(szFiltro, szSort)
                PuestoCl = 1
                ' An empty selection has UBound -1, so the loop does not run and no Puesto is
                ' written.
                For Cont = 0 To UBound(RowsGrupo)
                    RowsGrupo(Cont)("Puesto") = PuestoCl
                    PuestoCl = PuestoCl + 1
                Next
            Catch Ex
                MensajeError = "ClasificacionTipo43, " & Ex.ToString()
                WriteLog(Ex.ToString())
                ' The loop goes on to the next group, so 10000 marks that at least one group
                ' failed while the others still keep their places.
                ClasificacionTipo43 = 10000
            End Try
        Next I

        ' PuestoCl is reused here to hold the head-to-head result. That result only becomes the
        ' return value when no group failed.
        PuestoCl = ClasificacionGolAverage(szTabla, 0) 'Comprobar clasificaciones desempatadas
        If ClasificacionTipo43 = 0 Then ClasificacionTipo43 = PuestoCl

    End Function
    ''' <summary>
    ''' Ranks by matches won, then fewest matches played, goal difference, goals for and idEquipo.
    ''' It returns 0, or 10000 if any group failed.
    ''' </summary>
    Function ClasificacionTipo44(szTabla As String) As Integer
        Dim DtResultados As DataTable = DsClasificacion.Tables(szTabla)
        Dim Ex As Exception
        Dim RowsGrupo() As DataRow
        Dim I As Integer
        Dim szFiltro As String
        Dim szSort As String
        Dim aGrupos As IEnumerable(Of String)
        Dim Cont As Integer
        Dim PuestoCl As Integer
        Dim ClfDesempatada As Integer

        ClasificacionTipo44 = 0

        ' With no matchday played, the table is only ordered alphabetically. Unlike type 43, this
        ' does not depend on a previous phase.
        If strClf.iJorFin = 0 Then
            OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo44 = 0
            Exit Function
        End If

        For Each RowClf In DtResultados.Rows
            RowClf("GF_GC") = RowClf("GF") - RowClf("GC")
        Next

        aGrupos = (From rowClf In DtResultados Select rowClf.Field(Of String)("Grupo")).Distinct()

        'Recorrer los grupos
        For I = 0 To aGrupos.Count - 1
            Try
                'Ordenar por puntos 

                'Seleccionar grupo actual
                szFiltro = "idCompe = " & Trim(strCompe.idCompe)
                szFiltro = szFiltro & " AND Grupo ='" & Trim(aGrupos(I)) & "'"
                ' PJ is ascending, so among teams with equal wins, the one with fewer matches
                ' played ranks higher.
                szSort = "PG DESC, PJ, GF_GC DESC, GF DESC, idEquipo"
                RowsGrupo = DtResultados.Select(szFiltro, szSort)
                PuestoCl = 1
                For Cont = 0 To UBound(RowsGrupo)
                    RowsGrupo(Cont)("Puesto") = PuestoCl
                    PuestoCl = PuestoCl + 1
                Next
            Catch Ex
                MensajeError = "ClasificacionTipo44, " & Ex.ToString()
                WriteLog(Ex.ToString())
                ClasificacionTipo44 = 10000
            End Try
        Next I

        'Si hay segunda vuelta tambien desempata por Gol Average
        If CheckIfSegundaVuelta() Then ClfDesempatada = ClasificacionGolAverage(szTabla, 0) 'Comprobar clasificaciones desempatadas
    End Function
    ''' <summary>
    ''' Adds previous-phase results group by group, using a match count derived from that phase,
    ''' then ranks by points, goals for and idEquipo. Ties are resolved by
    ''' ClasificacionGolAverageSelecciones.
    ''' </summary>
    Function ClasificacionTipo45(szTabla As String) As Integer
        Dim DtResultados As DataTable = DsClasificacion.Tables(szTabla)
        Dim Ex As Exception
        Dim RowsGrupo() As DataRow
        Dim szRival As String
        Dim I As Integer
        Dim codFase As Short
        Dim szFiltro As String
        Dim szSort As String
        Dim aGrupos As IEnumerable(Of String)
        Dim Cont As Integer
        Dim PuestoCl As Integer
        Dim aEquipos As String()
        Dim Grupo As String
        Dim Equipos As String
        Dim NumPartidosJug As Integer

        ClasificacionTipo45 = 0

        codFase = GetFaseAnterior(strCompe.idCompe, strClf.iCodFase)

        If codFase <> 0 Then


            '   'Buscar valores fase anterior
            szFiltro = "idCompe = " & Trim(strCompe.idCompe)
            szFiltro = szFiltro & " AND CodFase = " & Trim(strClf.iCodFase)
            szSort = "Grupo"

            ' Sorting by Grupo makes each group's rows contiguous, so team ids can be collected
            ' into a comma list and processed whenever the group value changes.
            RowsGrupo = DtResultados.Select(szFiltro, szSort)

            Equipos = ""
            Grupo = ""

            For I = 0 To UBound(RowsGrupo)
                'Cambia el valor
                If Grupo <> RowsGrupo(I)("Grupo") Then
                    ' The first row only starts a new group, because nothing has been collected
                    ' yet.
                    If Grupo <> "" Then
                        NumPartidosJug = AdivinarMenorNumeroDePartidosJugadorPorUnEquipoDelGrupoEnFaseAnterior(strCompe.idCompe, codFase, Equipos)
                        aEquipos = Split(Equipos, ",")
                        For Cont = 0 To UBound(aEquipos)
                            ' The count passed on is half the smallest number of matches, plus
                            ' one. For example, 6 gives 6 \ 2 + 1 = 4, and 5 gives 3.
                            szRival = GetRivalesDeUnaFaseUsandoClasificacion(strCompe.idCompe, aEquipos(Cont), codFase, CShort(NumPartidosJug \ 2 + 1))
                            SumarPuntosFaseAnterior(aEquipos(Cont), codFase, szRival)
                        Next
                    End If
                    Grupo = RowsGrupo(I)("Grupo")
                    Equipos = ""
                End If
                If Equipos = "" Then
                    Equipos = Trim(RowsGrupo(I)("idEquipo"))
                Else
                    Equipos = Equipos & "," & Trim(RowsGrupo(I)("idEquipo"))
                End If
            Next
            ' The last group is never followed by a change of group inside the loop, so its
            ' collected teams are processed here.
            If Grupo <> "" Then
                NumPartidosJug = AdivinarMenorNumeroDePartidosJugadorPorUnEquipoDelGrupoEnFaseAnterior(strCompe.idCompe, codFase, Equipos)
                aEquipos = Split(Equipos, ",")
                For Cont = 0 To UBound(aEquipos)
                    szRival = GetRivalesDeUnaFaseUsandoClasificacion(strCompe.idCompe, aEquipos(Cont), codFase, CShort(NumPartidosJug \ 2 + 1))
                    SumarPuntosFaseAnterior(aEquipos(Cont), codFase, szRival)
                Next
            End If
        End If
        ' The general quotient is computed after the previous-phase points have been added, unlike
        ' in type 46.
        CalcularCocienteGeneral(szTabla)

        For Each RowClf In DtResultados.Rows
            RowClf("GF_GC") = RowClf("GF") - RowClf("GC")
        Next


        Cont = 0
        aGrupos = (From RowClf In DtResultados Select RowClf.Field(Of String)("Grupo")).Distinct()

        'Recorrer los grupos
        For I = 0 To aGrupos.Count - 1
            Try
                'Ordenar por puntos 

                'Seleccionar grupo actual
                szFiltro = "idCompe = " & Trim(strCompe.idCompe)
                szFiltro = szFiltro & " AND Grupo ='" & Trim(aGrupos(I)) & "'"
                szSort = "Puntos DESC , GF DESC, idEquipo"
                RowsGrupo = DtResultados.Select(szFiltro, szSort)
                PuestoCl = 1
                For Cont = 0 To UBound(RowsGrupo)
                    RowsGrupo(Cont)("Puesto") = PuestoCl
                    PuestoCl = PuestoCl + 1
                Next
            Catch Ex
                MensajeError = "ClasificacionTipo45, " & Ex.ToString()
                WriteLog(Ex.ToString())
                ClasificacionTipo45 = 10000
            End Try
        Next I
        ' The return value is whatever ClasificacionGolAverageSelecciones returns, unless a group failed.
        Dim ClfDesempatada As Integer = ClasificacionGolAverageSelecciones(szTabla, 0) 'Comprobar clasificaciones desempatadas
        If ClasificacionTipo45 = 0 Then ClasificacionTipo45 = ClfDesempatada

    End Function

    ''' <summary>
    ''' Ranks by points, matches won, goal difference, C1 and idEquipo, after adding goal-difference
    ''' points and, when there is one, previous-phase results.
    ''' </summary>
    Function ClasificacionTipo46(szTabla As String) As Integer
        Dim DtResultados As DataTable = DsClasificacion.Tables(szTabla)
        Dim Ex As Exception
        Dim RowsGrupo() As DataRow
        Dim I As Integer
        Dim szFiltro As String
        Dim szSort As String
        Dim aGrupos As IEnumerable(Of String)
        Dim Cont, Puesto, CFaseAnt As Integer
        Dim szRival As String

        Dim ClfDesempatada As Integer
        Dim bIdaYVuelta As Boolean

        ClasificacionTipo46 = 0

        If strClf.iJorFin = 0 Then
            OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo46 = 0
            Exit Function
        End If

        ClfDesempatada = 0

        'Comprobar si hay idaYVuelta
        bIdaYVuelta = CheckIfHayIdaYVuelta(strCompe.idCompe, strClf.iCodFase)

        'Puntos perdidos en la clasificacion normal en la fase de ida y vuelta
        SumarPuntosDiferenciaGoles()

        'Calcular el cociente antes de sumar los puntos de la fase anterior

        ''Sumar los puntos de la fase anterior a cada equipo
        CFaseAnt = GetFaseAnterior(strCompe.idCompe, strClf.iCodFase)
        ' The quotient is computed between adding the goal-difference points and adding the
        ' previous-phase points, so it only reflects the current phase.
        CalcularCocienteGeneral(szTabla)

        'Hay fase anterior
        If CFaseAnt <> 0 Then
            'Buscar valores fase anterior
            szFiltro = "idCompe = " & Trim(strCompe.idCompe)
            szFiltro = szFiltro & " AND CodFase = " & Trim(strClf.iCodFase)

            RowsGrupo = DtResultados.Select(szFiltro)

            For I = 0 To UBound(RowsGrupo)

                ' The rival list for each team comes from the previous phase, restricted to the
                ' team's current group. It feeds both the points sum and the goal-difference sum.
                szRival = GetRivalesDeUnaFase(strCompe.idCompe, RowsGrupo(I)("idEquipo"), CFaseAnt, Trim(RowsGrupo(I)("Grupo")), 3)
                SumarPuntosFaseAnterior(RowsGrupo(I)("idEquipo"), CFaseAnt, szRival)
                'Suma las diferencias map-mapf
                SumarPuntosDiferenciaGolesFaseAnterior(RowsGrupo(I)("idEquipo"), CFaseAnt, szRival)
            Next I
        End If
        ' GF_GC is computed only after all the previous-phase additions, so it uses whatever
        ' values those calls left in GF and GC.
        For Each RowClf In DtResultados.Rows
            RowClf("GF_GC") = RowClf("GF") - RowClf("GC")
        Next

        aGrupos = (From rowClf In DtResultados Select rowClf.Field(Of String)("Grupo")).Distinct()

        'Recorrer los grupos
        For I = 0 To aGrupos.Count - 1
            Try
                'Ordenar por puntos 

                'Seleccionar grupo actual
                szFiltro = "idCompe = " & Trim(strCompe.idCompe)
                szFiltro = szFiltro & " AND Grupo ='" & Trim(aGrupos(I)) & "'"
                szSort = "Puntos DESC, PG DESC, GF_GC DESC, C1 DESC, idEquipo"
                RowsGrupo = DtResultados.Select(szFiltro, szSort)
                Puesto = 1
                For Cont = 0 To UBound(RowsGrupo)
                    RowsGrupo(Cont)("Puesto") = Puesto
                    Puesto = Puesto + 1
                Next
            Catch Ex
                MensajeError = "ClasificacionTipo46, " & Ex.ToString()
                WriteLog(Ex.ToString())
                ClasificacionTipo46 = 10000
            End Try
        Next I

        ' The head-to-head tie-break only runs with home-and-away fixtures. Otherwise the function
        ' returns 0, or 10000 if a group failed.
        If bIdaYVuelta Then ClfDesempatada = ClasificacionGolAverage(szTabla, 0) 'Comprobar clasificaciones desempatadas
        ' When no home-and-away tie-break ran, ClfDesempatada stays 0, so the result is 0 unless a
        ' group failed.
        If ClasificacionTipo46 = 0 Then ClasificacionTipo46 = ClfDesempatada

    End Function
End Module
