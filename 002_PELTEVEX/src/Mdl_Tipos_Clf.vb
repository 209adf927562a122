' Ranks the teams of one classification table held in the shared DsClasificacion dataset, with one
' function per classification type. Each function first checks strClf.iJorFin: at 0 it only orders
' the table alphabetically through OrdenarPorOrdenAlfabetico and returns 0. Otherwise it stores
' the goal difference in GF_GC and selects the rows of the competition in strCompe.idCompe, sorted
' by points and tie-breakers. It then writes consecutive positions into Puesto, group by group for
' types 7 to 9. Most types then call a goal-average routine whose result becomes the return value,
' while 10000 reports a caught exception. Type 4 runs a chain of conference quotient routines
' instead.
Imports DRANEVIK.Mdl_Tablas_Pro
Imports DRANEVIK.Mdl_GestionBD

Partial Module Mdl_Tipos_Clf

    ''' <summary>
    ''' Plain ranking of the whole competition with no goal-average step; returns 0 after ranking
    ''' and 10000 if an exception is caught.
    ''' </summary>
    Public Function ClasificacionTipo1(szTabla As String) As Integer

        Dim i As Integer, j As Integer, t As Integer, DatosTabla() As DataRow, szFiltroTabla, szOrdenTabla As String
        Dim Tabla As DataTable

        Tabla = DsClasificacion.Tables(szTabla)

        ClasificacionTipo1 = 0

        ' With iJorFin at 0, GF_GC and Puesto are not touched at all; the alphabetic order is the
        ' whole result.
        If strClf.iJorFin = 0 Then
            ' ORDEN ALFABETICO
            Call OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo1 = 0
            Exit Function
        End If

        Try

            ' CALCULO DE LA DIFERENCIA DE GOLES
            For Each row In Tabla.Rows
                ' Every row of the table gets its difference, including rows the filter below
                ' leaves out. The sort uses it as the second key; for example, GF 12 and GC 7
                ' store 5.
                row("GF_GC") = row("GF") - row("GC")
            Next

            'FILTRO POR COMPETICION Y'QUIPOS DE CLASIFIC.

            szFiltroTabla = " idCompe = " & Trim(strCompe.idCompe)
            ' ORDENACION
            szOrdenTabla = "Puntos DESC , GF_GC DESC , GF DESC, idEquipo"
            ' The idCompe value is concatenated without quotes, so the filter compares it as a
            ' bare value. idEquipo as the last sort key keeps teams that tie on points, difference
            ' and goals in a fixed order.
            DatosTabla = Tabla.Select(filterExpression:=szFiltroTabla, Sort:=szOrdenTabla)
            j = 1

            ' Positions run 1..n with no shared places. Three teams on 10, 10 and 7 points with
            ' differences 3, 1 and 0 get Puesto 1, 2 and 3. An empty selection gives UBound -1, so
            ' the loop does not run.
            For t = 0 To UBound(DatosTabla)
                DatosTabla(t).Item("Puesto") = j
                j = j + 1

            Next

        Catch ex As Exception

            MensajeError = "ClasificacionTipo1, " & ex.ToString()
            Modulos_Generales.WriteLog(ex.ToString())
            ' Rows numbered before the failure keep their new Puesto; only the return value
            ' signals the error.
            ClasificacionTipo1 = 10000

        End Try

    End Function

    ''' <summary>
    ''' Same ranking as type 1. Goal average runs only when CheckIfSegundaVuelta is true; otherwise
    ''' the function returns 0.
    ''' </summary>
    Public Function ClasificacionTipo2(szTabla As String) As Integer

        Dim i As Integer, j As Integer, t As Integer, DatosTabla() As DataRow, szFiltroTabla, szOrdenTabla As String
        Dim Tabla As DataTable, iClasifGolAvear As Integer

        Tabla = DsClasificacion.Tables(szTabla)

        ClasificacionTipo2 = 0

        If strClf.iJorFin = 0 Then
            ' ORDEN ALFABETICO
            Call OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo2 = 0
            Exit Function
        End If

        iClasifGolAvear = 0

        Try

            ' CALCULO DE LA DIFERENCIA DE GOLES
            For Each row In Tabla.Rows
                row("GF_GC") = row("GF") - row("GC")
            Next

            'FILTRO POR COMPETICION Y'QUIPOS DE CLASIFIC.

            szFiltroTabla = "idCompe = " & Trim(strCompe.idCompe)
            ' ORDENACION
            szOrdenTabla = "Puntos DESC , GF_GC DESC , GF DESC, idEquipo"
            DatosTabla = Tabla.Select(filterExpression:=szFiltroTabla, Sort:=szOrdenTabla)
            j = 1

            For t = 0 To UBound(DatosTabla)
                DatosTabla(t).Item("Puesto") = j
                j = j + 1
            Next

            ' GOL AVERAG
            If CheckIfSegundaVuelta() = True Then
                ' Runs after Puesto has been filled, so it starts from the points-based order. Its
                ' value is returned as is.
                iClasifGolAvear = ClasificacionGolAverage(szTabla, 0)
            End If


            ' Leaves with the goal-average result, or 0 when the check above was false.
            Return iClasifGolAvear

        Catch ex As Exception

            MensajeError = "ClasificacionTipo2, " & ex.ToString()
            Modulos_Generales.WriteLog(ex.ToString())
            ClasificacionTipo2 = 10000

        End Try

    End Function

    ''' <summary>
    ''' The body is identical to type 2 apart from the error text, so a change to one usually has to
    ''' be made in both.
    ''' </summary>
    Function ClasificacionTipo3(szTabla As String) As Integer

        Dim i As Integer, j As Integer, t As Integer, DatosTabla() As DataRow, szFiltroTabla, szOrdenTabla As String
        Dim Tabla As DataTable, iClasifGolAvear As Integer

        Tabla = DsClasificacion.Tables(szTabla)

        ClasificacionTipo3 = 0

        If strClf.iJorFin = 0 Then
            ' ORDEN ALFABETICO
            Call OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo3 = 0
            Exit Function
        End If

        iClasifGolAvear = 0

        Try

            ' CALCULO DE LA DIFERENCIA DE GOLES
            For Each row In Tabla.Rows
                row("GF_GC") = row("GF") - row("GC")
            Next

            'FILTRO POR COMPETICION Y'QUIPOS DE CLASIFIC.

            szFiltroTabla = "idCompe = " & Trim(strCompe.idCompe)
            ' ORDENACION
            szOrdenTabla = "Puntos DESC , GF_GC DESC , GF DESC, idEquipo"
            DatosTabla = Tabla.Select(filterExpression:=szFiltroTabla, Sort:=szOrdenTabla)
            j = 1

            For t = 0 To UBound(DatosTabla)
                DatosTabla(t).Item("Puesto") = j
                j = j + 1
            Next


            ' GOL AVERAG
            If CheckIfSegundaVuelta() = True Then
                iClasifGolAvear = ClasificacionGolAverage(szTabla, 0)
            End If


            Return iClasifGolAvear

        Catch ex As Exception

            MensajeError = "ClasificacionTipo3, " & ex.ToString()
            Modulos_Generales.WriteLog(ex.ToString())
            ClasificacionTipo3 = 10000

        End Try

    End Function

    ''' <summary>
    ''' Computes neither GF_GC nor a sort here. The steps must stay in this order: played matches
    ''' per conference first, then the three quotients, and only then the conference ranking.
    ''' </summary>
    Function ClasificacionTipo4(szTabla As String) As Integer
        Dim iCalsifGolAvear As Integer

        ClasificacionTipo4 = 0

        If strClf.iJorFin = 0 Then
            ' ORDEN ALFABETICO
            Call OrdenarPorOrdenAlfabetico(szTabla)
            ClasificacionTipo4 = 0
            Exit Function
        End If

        iCalsifGolAvear = 0

        Try

            'Tenemos que ver cuantos partidos se han jugado en su Conferencia para ver si todos lo han hecho. Sino los que no lo han realizado tendrán penalización

            CalculoPartidosJugadosEnConferencia(szTabla)

            'Una vez realizado el cociente, pasamos a clasificar a los participantes
            CalcularCocienteGeneral(szTabla)
            ' Division quotient, computed between the general and the conference ones.
            CalcularCocienteDivision(szTabla)
            CalcularCocienteConferencia(szTabla)

            ClasificarConferencias(szTabla)

        Catch ex As Exception

            ' Unlike the other types, this Catch only logs; MensajeError is left unchanged.
            Modulos_Generales.WriteLog(ex.ToString())
            ClasificacionTipo4 = 10000

        End Try

    End Function


    ''' <summary>
    ''' Ranks each distinct Grupo separately, with positions restarting at 1 in every group, then
    ''' applies goal average over the whole table. The goal differences are computed outside any
    ''' Try, so a failure there reaches the caller instead of returning 10000.
    ''' </summary>
    Function ClasificacionTipo7(szTabla As String) As Integer

        Dim i As Integer, j As Integer, t As Integer, DatosTabla() As DataRow, szFiltroTabla, szOrdenTabla As String
        Dim Tabla As DataTable, iPuntos As Integer, qGrupos As IEnumerable(Of String), iTotalGrupos As Integer
        Dim iClasifGolAvear As Integer

        Tabla = DsClasificacion.Tables(szTabla)

        ClasificacionTipo7 = 0

        If strClf.iJorFin = 0 Then

            Call OrdenarPorOrdenAlfabetico(szTabla)

            ClasificacionTipo7 = 0
            Exit Function
        End If

        iClasifGolAvear = 0

        ' CALCULO DE LA DIFERENCIA DE GOLES
        For Each row In Tabla.Rows
            row("GF_GC") = row("GF") - row("GC")
        Next

        For Each row In Tabla.Rows
            ' Same difference for the GTF and GTC columns, stored in GTF_GTC.
            row("GTF_GTC") = row("GTF") - row("GTC")
        Next

        ' The query is deferred and is re-run by Count and by each ElementAtOrDefault call. Grupo
        ' values A, B, A give the distinct list A, B. A DBNull group becomes an empty string
        ' through ToString.
        qGrupos = (From row In Tabla
                   Select Grupo = row.Item("Grupo").ToString).Distinct()


        ' Last index, not a count: two groups give 1, and no rows give -1, so the loop is skipped.
        iTotalGrupos = qGrupos.Count - 1

        For i = 0 To iTotalGrupos

            Try

                'FILTRO POR COMPETICION Y'QUIPOS DE CLASIFIC.
                szFiltroTabla = "idCompe = " & Trim(strCompe.idCompe)
                ' Doubling apostrophes keeps the literal valid, so a group named O'Neil becomes
                ' 'O''Neil' in the expression.
                szFiltroTabla += " AND Grupo ='" + Trim(qGrupos.ElementAtOrDefault(i)).Replace("'", "''") + "'"
                ' ORDENACION
                szOrdenTabla = "Puntos DESC , GF_GC DESC , GF DESC, idEquipo"
                DatosTabla = Tabla.Select(filterExpression:=szFiltroTabla, Sort:=szOrdenTabla)

                ' Reset for each group, so every group has its own first place.
                j = 1

                For t = 0 To UBound(DatosTabla)
                    DatosTabla(t).Item("Puesto") = j
                    j = j + 1
                Next

            Catch ex As Exception

                ' The Try is per group, so a failing group logs and sets 10000 while the loop goes
                ' on with the remaining groups.
                MensajeError = "ClasificacionTipo7, " & ex.ToString()
                Modulos_Generales.WriteLog(ex.ToString())

                ClasificacionTipo7 = 10000
            End Try


        Next

        ' GOL AVERAG.
        iClasifGolAvear = ClasificacionGolAverage(szTabla, 0)

        ' This result is what the function returns, unless a failing group above set 10000.
        If ClasificacionTipo7 = 0 Then ClasificacionTipo7 = iClasifGolAvear

    End Function

    ''' <summary>
    ''' Same per-group ranking as type 7, without the GTF_GTC difference.
    ''' </summary>
    Function ClasificacionTipo8(szTabla As String) As Integer

        Dim i As Integer, j As Integer, t As Integer, DatosTabla() As DataRow, szFiltroTabla, szOrdenTabla As String
        Dim Tabla As DataTable, iPuntos As Integer, qGrupos As IEnumerable(Of String)
        Dim iTotalGrupos As Integer, iClasifGolAvear As Integer

        Tabla = DsClasificacion.Tables(szTabla)

        ClasificacionTipo8 = 0

        If strClf.iJorFin = 0 Then

            ' ORDEN ALFABETICO
            Call OrdenarPorOrdenAlfabetico(szTabla)

            ClasificacionTipo8 = 0
            Exit Function
        End If

        iClasifGolAvear = 0
        ' Reads the same table again, which gives the same reference already held in Tabla.
        Tabla = DsClasificacion.Tables(szTabla)

        ' CALCULO DE LA DIFERENCIA DE GOLES
        For Each row In Tabla.Rows
            row("GF_GC") = row("GF") - row("GC")
        Next

        qGrupos = (From row In Tabla
                   Select Grupo = row.Item("Grupo").ToString).Distinct()



        'MODIFICADO PARA EL CALCULO POR PUNTOS, SI A LA HORA DE CALCULAR LOS PUNTOS
        'FALLA CLASIFICACION POR GOL AVERAGE

        For i = 0 To qGrupos.Count - 1

            Try


                'FILTRO POR COMPETICION Y'QUIPOS DE CLASIFIC.
                szFiltroTabla = "idCompe = " & Trim(strCompe.idCompe)
                ' Group name is trimmed and apostrophes are doubled, as in type 7.
                szFiltroTabla += " AND Grupo ='" + Trim(qGrupos.ElementAtOrDefault(i)).Replace("'", "''") + "'"
                ' ORDENACION
                szOrdenTabla = "Puntos DESC , GF_GC DESC , GF DESC, idEquipo"
                DatosTabla = Tabla.Select(filterExpression:=szFiltroTabla, Sort:=szOrdenTabla)

                j = 1

                For t = 0 To UBound(DatosTabla)

                    DatosTabla(t).Item("Puesto") = j
                    j = j + 1

                Next

            Catch ex As Exception

                ' The error text is overwritten by any later failing group, so only the last
                ' group's message remains.
                MensajeError = "ClasificacionTipo8, " & ex.ToString()

                Modulos_Generales.WriteLog(ex.ToString())

                ClasificacionTipo8 = 10000
            End Try


        Next

        ' GOL AVERAGE Y SE DETERMINAN LOS PUESTOS
        iClasifGolAvear = ClasificacionGolAverage(szTabla, 0)

        ' Returned as is, unless a group inside the loop set 10000.
        If ClasificacionTipo8 = 0 Then ClasificacionTipo8 = iClasifGolAvear


    End Function

    ''' <summary>
    ''' Per-group ranking like type 8, preceded by a carry-over step. When the competition has an
    ''' earlier phase, points from that phase are added before the iJorFin check, so they are
    ''' applied even when the result is only alphabetic.
    ''' </summary>
    Function ClasificacionTipo9(szTabla As String) As Integer

        Dim i As Integer, j As Integer, t As Integer, DatosTabla() As DataRow, szFiltroTabla, szOrdenTabla As String
        Dim Tabla As DataTable, iPuntos As Integer, iFaseAnterior As Short, szRivales As String, qGrupos As IEnumerable(Of String)
        Dim iTotalGrupos As Integer, iClasifGolAvear As Integer

        Tabla = DsClasificacion.Tables(szTabla)
        ClasificacionTipo9 = 0

        ' SI CLASIFICACION FASE 2
        iFaseAnterior = GetFaseAnterior(strCompe.idCompe, strClf.iCodFase)

        ' A non-zero value means there is an earlier phase to take points from.
        If iFaseAnterior <> 0 Then
            ' ASIGNARLES LOS PUNTOS DE LA CLASIFICACION DE LA FASE ANTERIOR
            szFiltroTabla = "idCompe = " & Trim(strCompe.idCompe)
            szFiltroTabla = szFiltroTabla & " AND CodFase = " & Trim(strClf.iCodFase)

            ' No sort is given; the filter also restricts rows to the current phase code.
            DatosTabla = Tabla.Select(filterExpression:=szFiltroTabla)


            ' Runs outside any Try, so a failure while adding points propagates to the caller.
            For t = 0 To UBound(DatosTabla)

                ' The team's rivals from the earlier phase are fetched first and then passed to
                ' SumarPuntosFaseAnterior together with that phase number.
                szRivales = GetRivalesDeUnaFase(strCompe.idCompe, DatosTabla(t).Item("idEquipo"), iFaseAnterior, "", 2)

                SumarPuntosFaseAnterior(DatosTabla(t).Item("idEquipo"), iFaseAnterior, szRivales)

            Next

        End If

        ' SI CLASIFICACION FASE INICIAL O SELECCION
        If strClf.iJorFin = 0 Then

            ' ORDEN ALFABETICO
            Call OrdenarPorOrdenAlfabetico(szTabla)

            ClasificacionTipo9 = 0
            Exit Function
        End If

        ' CALCULO DE LA DIFERENCIA DE GOLES
        For Each row In Tabla.Rows
            row("GF_GC") = row("GF") - row("GC")
        Next

        iClasifGolAvear = 0

        ' GRUPOS
        qGrupos = (From row In Tabla
                   Select Grupo = row.Item("Grupo").ToString).Distinct()


        ' As in type 7, -1 when the table has no rows, which skips the loop.
        iTotalGrupos = qGrupos.Count - 1

        ' PARA CADA GRUPO SE HACE SU CLASIFICACION
        For i = 0 To iTotalGrupos

            Try


                'FILTRO POR COMPETICION Y'QUIPOS DE CLASIFIC.
                szFiltroTabla = "idCompe = " & Trim(strCompe.idCompe)
                szFiltroTabla += " AND Grupo ='" + Trim(qGrupos.ElementAtOrDefault(i)).Replace("'", "''") + "'"
                ' ORDENACION
                szOrdenTabla = "Puntos DESC , GF_GC DESC , GF DESC, idEquipo"
                ' Sorted with the same keys as the single-table types, but only within this group.
                DatosTabla = Tabla.Select(filterExpression:=szFiltroTabla, Sort:=szOrdenTabla)

                j = 1

                For t = 0 To UBound(DatosTabla)

                    DatosTabla(t).Item("Puesto") = j
                    j = j + 1

                Next

            Catch ex As Exception

                ' Records the failure; the loop continues with the next group.
                MensajeError = "ClasificacionTipo9, " & ex.ToString()

                Modulos_Generales.WriteLog(ex.ToString())

                ClasificacionTipo9 = 10000
            End Try


        Next

        ' GOL AVERAGE Y SE DETERMINAN LOS PUESTOS
        ' FIN DE PRIMERA FASE
        iClasifGolAvear = ClasificacionGolAverageSelecciones(szTabla, 0)

        ' The Selecciones variant of goal average gives the return value, unless a group inside
        ' the loop set 10000.
        If ClasificacionTipo9 = 0 Then ClasificacionTipo9 = iClasifGolAvear


    End Function

    ''' <summary>
    ''' Adjusts points first and ranks afterwards, with won matches as the first tie-breaker; goal
    ''' average always runs and gives the return value.
    ''' </summary>
    Function ClasificacionTipo10(szTabla As String) As Integer

        Dim i As Integer, j As Integer, t As Integer, DatosTabla() As DataRow, szFiltroTabla, szOrdenTabla As String
        Dim Tabla As DataTable, iPuntos As Integer, iClasifGolAvear As Integer

        Tabla = DsClasificacion.Tables(szTabla)

        ClasificacionTipo10 = 0

        If strClf.iJorFin = 0 Then
            ' ORDEN ALFABETICO
            Call OrdenarPorOrdenAlfabetico(szTabla)

            ' Returns before SumarPuntosDiferenciaGoles, so the alphabetic path adds no points.
            ClasificacionTipo10 = 0
            Exit Function
        End If

        '' primero sumamos los partidos en los que dejen 2,0 e idem
        SumarPuntosDiferenciaGoles()

        Try

            ' CALCULO DE LA DIFERENCIA DE GOLES
            For Each row In Tabla.Rows

                ' The difference is computed after the point adjustment above and inside the Try,
                ' so errors here return 10000.
                row("GF_GC") = row("GF") - row("GC")

            Next

            'FILTRO POR COMPETICION Y'QUIPOS DE CLASIFIC.
            szFiltroTabla = "idCompe = " & Trim(strCompe.idCompe)
            ' PG is placed before goal difference: on 15 points each, a team with PG 5 ranks above
            ' one with PG 4 even if its difference is lower.
            szOrdenTabla = "Puntos DESC , PG DESC , GF_GC DESC, GF DESC, idEquipo"
            j = 1

            DatosTabla = Tabla.Select(filterExpression:=szFiltroTabla, Sort:=szOrdenTabla)

            For t = 0 To UBound(DatosTabla)

                DatosTabla(t).Item("Puesto") = j
                j = j + 1

            Next

            ' Unlike types 2 and 3, goal average runs with no second-round check.
            iClasifGolAvear = ClasificacionGolAverage(szTabla, 0)

            ClasificacionTipo10 = iClasifGolAvear

        Catch ex As Exception

            MensajeError = "ClasificacionTipo10, " & ex.ToString()
            Modulos_Generales.WriteLog(ex.ToString())

            ClasificacionTipo10 = 10000
        End Try

    End Function

    ''' <summary>
    ''' Ranking of type 1 followed by an unconditional goal average, whose result is returned.
    ''' </summary>
    Function ClasificacionTipo11(szTabla As String) As Integer

        Dim i As Integer, j As Integer, t As Integer, DatosTabla() As DataRow, szFiltroTabla, szOrdenTabla As String
        Dim Tabla As DataTable, iPuntos As Integer, iClasifGolAvear As Integer

        ClasificacionTipo11 = 0

        If strClf.iJorFin = 0 Then
            ' ORDEN ALFABETICO
            Call OrdenarPorOrdenAlfabetico(szTabla)

            ClasificacionTipo11 = 0
            Exit Function
        End If

        ' The table is only looked up after the alphabetic check, so that path never reads it
        ' here.
        Tabla = DsClasificacion.Tables(szTabla)
        iClasifGolAvear = 0

        Try

            ' CALCULO DE LA DIFERENCIA DE GOLES
            For Each row In Tabla.Rows
                row("GF_GC") = row("GF") - row("GC")
            Next

            'FILTRO POR COMPETICION Y'QUIPOS DE CLASIFIC.
            szFiltroTabla = "idCompe = " & Trim(strCompe.idCompe)

            ' ORDENACION
            szOrdenTabla = "Puntos DESC , GF_GC DESC , GF DESC, idEquipo"
            j = 1

            DatosTabla = Tabla.Select(filterExpression:=szFiltroTabla, Sort:=szOrdenTabla)

            For t = 0 To UBound(DatosTabla)

                ' Positions 1..n in the sorted order, before goal average is applied.
                DatosTabla(t).Item("Puesto") = j
                j = j + 1

            Next


            ' GOL AVERAGE
            iClasifGolAvear = ClasificacionGolAverage(szTabla, 0)

            ClasificacionTipo11 = iClasifGolAvear

        Catch ex As Exception

            MensajeError = "ClasificacionTipo11, " & ex.ToString()
            Modulos_Generales.WriteLog(ex.ToString())

            ' Replaces any goal-average result already assigned, so a failure always reports
            ' 10000.
            ClasificacionTipo11 = 10000

        End Try

    End Function

End Module
