' Works out tie-break support for a standings table held in DsClasificacion. The main routine,
' ClasificacionGolAverageSelecciones, walks the rows and copies each tied group into a temporary
' table, one per depth. It then checks against the Calendario table over odbcMySQL whether that
' group has played each other, hands the group to DeshacerEmpateSelecciones, and writes the
' resulting places back with ActualizarPuestosEquiposEmpatados. Every routine reads shared globals
' (strCompe.idCompe, strClf, Datos_Param.iClfFin). Database errors are passed to WriteLog and the
' function returns early.
Imports System.Data.Odbc

Partial Module Mdl_Calculos

    ''' <summary>
    ''' Returns the ids of every other team of the current competition in szTabla as a
    ''' comma-separated list, in table order. For teams 3, 5 and 8 with idEquipo 5 it gives "3,8",
    ''' and it gives an empty string when no other team is found.
    ''' </summary>
    Public Function GetRivales(ByVal szTabla As String, ByVal idEquipo As Integer) As String
        Dim nVec As Short
        Dim sSql As String
        Dim vEquipos() As DataRow
        Dim dt As DataTable = DsClasificacion.Tables(szTabla)
        Dim szEquipos As String = ""

        sSql = "idCompe = " & Trim(strCompe.idCompe) & " AND idEquipo <> " & Trim(idEquipo)
        vEquipos = dt.Select(sSql)

        For nVec = 0 To UBound(vEquipos)
            If szEquipos = "" Then
                szEquipos = Trim(vEquipos(nVec).Item("idEquipo"))
            Else
                szEquipos = szEquipos & "," & Trim(vEquipos(nVec).Item("idEquipo"))
            End If
        Next
        GetRivales = szEquipos
    End Function

    'Precondición: NINGUNO DE LOS EQUIPOS EMPATADOS HA JUGADO CONTRA LOS OTROS EQUIPOS 
    '              EMPATADOS 
    Public Function CheckIfFinCalculoDesempates(ByVal szTabla As String) As Boolean
        Dim n As Short
        Dim nEmpatados As Short = 0
        Dim m As Short
        Dim vEquipos() As DataRow
        Dim vParEquipos() As DataRow
        Dim sSql As String
        Dim bFin As Boolean = False
        Dim bValido As Boolean = False
        Dim dt As DataTable = DsClasificacion.Tables(szTabla)

        bFin = True
        sSql = "idCompe = " & Trim(strCompe.idCompe)
        vEquipos = dt.Select(sSql)
        ' nEmpatados is the number of rows the competition has in szTabla, which is the size of
        ' the group being checked.
        nEmpatados = vEquipos.Count
        sSql = "idCompe = " & Trim(strCompe.idCompe)
        vEquipos = dt.Select(sSql)
        For n = 0 To UBound(vEquipos)
            '--Comprobar si todos los equipos con los mismos puntos han jugado entre ellos--------------------
            If strClf.iTipoClf = 36 Then '--Mundial---------------------
                sSql = "idCompe = " & Trim(strCompe.idCompe) & " AND idEquipo <> " & Trim(vEquipos(n).Item("idEquipo"))
                sSql = sSql & " AND Puntos = " & Trim(vEquipos(n).Item("Puntos"))
                sSql = sSql & " AND GF_GC = " & Trim(vEquipos(n).Item("GF_GC"))
                sSql = sSql & " AND GTF_GTC = " & Trim(vEquipos(n).Item("GTF_GTC"))
                sSql = sSql & " AND GTF = " & Trim(vEquipos(n).Item("GTF"))
            Else
                sSql = "idCompe = " & Trim(strCompe.idCompe) & " AND idEquipo <> " & Trim(vEquipos(n).Item("idEquipo"))
                sSql = sSql & " AND Puntos = " & Trim(vEquipos(n).Item("Puntos"))
            End If
            '-------------------------------------------------------------------------------------------------

            vParEquipos = dt.Select(sSql)

            ' The result stays True only while each team is either tied with no one (m = 0) or
            ' tied with all other rows (m + 1 = nEmpatados). With points 6, 6, 3 and 3, the first
            ' team gets m = 1, and 4 differs from 2, so the function returns False and the loop
            ' stops.
            m = vParEquipos.Count
            If (nEmpatados <> m + 1) And m > 0 Then
                bFin = False
                Exit For
            End If
        Next n

        CheckIfFinCalculoDesempates = bFin
    End Function

    'Poner para todos los grupos a la vez
    Public Function CheckIfHanJugadoTodosContraTodos(ByVal szTabla As String) As Boolean
        Dim nParEmpatados As Integer
        Dim sSql As String
        Dim iVec As Short
        Dim szEquipos As String
        Dim tbTmp As DataTable
        Dim Adp As OdbcDataAdapter
        Dim e As Exception
        Dim vEquipos() As DataRow
        Dim szWhereJornada As String
        Dim dt As DataTable = DsClasificacion.Tables(szTabla)

        ' Types 13, 14, 15, 16, 40 and 43 count matches from the current phase onward; every other
        ' type counts only matches of the current phase.
        Select Case strClf.iTipoClf
            Case 13, 14, 15, 16, 40, 43
                szWhereJornada = " AND CodFase >= " & Trim(strClf.iCodFase)
            Case Else
                szWhereJornada = " AND CodFase = " & Trim(strClf.iCodFase)
        End Select

        ' These types skip the calendar check and report True. Type 13 is in both lists, so its
        ' phase filter is never used.
        Select Case strClf.iTipoClf
            Case 3, 4, 10, 13, 17, 27, 31, 35, 39
                CheckIfHanJugadoTodosContraTodos = True
            Case Else
                sSql = "idCompe = " & Trim(strCompe.idCompe)
                vEquipos = dt.Select(sSql)

                ' The list holds every team of the competition in szTabla, so both IN clauses
                ' restrict the counts to matches where home and away sides both belong to this
                ' set.
                szEquipos = ""
                For iVec = 0 To UBound(vEquipos)
                    If szEquipos = "" Then
                        szEquipos = Trim(vEquipos(iVec).Item("idEquipo"))
                    Else
                        szEquipos = szEquipos & "," & Trim(vEquipos(iVec).Item("idEquipo"))
                    End If
                Next
                ' The first count takes matches among these teams with idEstado 7; it must be
                ' above zero for the result to be True.
                sSql = "SELECT IFNULL(COUNT(*),0) as NPAR FROM Calendario"
                sSql = sSql & " WHERE idCompe = " & Trim(strCompe.idCompe)
                sSql = sSql & szWhereJornada
                sSql = sSql & " AND idLoc IN(" & szEquipos & ")" & " AND idVis IN(" & szEquipos & ")"
                sSql = sSql & " AND idEstado = 7"

                Try
                    tbTmp = New DataTable
                    Adp = New OdbcDataAdapter(sSql, odbcMySQL)
                    Adp.Fill(tbTmp)
                    Adp.Dispose()
                Catch e
                    WriteLog(e.ToString)
                    Exit Function
                End Try
                Adp = Nothing
                If tbTmp.Rows.Count > 0 Then
                    nParEmpatados = tbTmp.Rows(0).Item("NPAR")
                Else
                    nParEmpatados = 0
                End If
                tbTmp = Nothing

                ' The second count takes matches among the same teams that are still outstanding.
                ' With iClfFin = 1 any idEstado below 7 counts; otherwise only idEstado 0 counts.
                sSql = "SELECT IFNULL(COUNT(*),0) as NPAR FROM Calendario"
                sSql = sSql & " WHERE idCompe = " & Trim(strCompe.idCompe)
                sSql = sSql & szWhereJornada
                sSql = sSql & " AND idLoc IN(" & szEquipos & ")" & " AND idVis IN(" & szEquipos & ")"

                If Datos_Param.iClfFin = 1 Then
                    sSql = sSql & " AND idEstado < 7" 'Calendario Actual
                Else
                    sSql = sSql & " AND idEstado = 0"  'No hay invertido
                End If


                Try
                    tbTmp = New DataTable
                    Adp = New OdbcDataAdapter(sSql, odbcMySQL)
                    Adp.Fill(tbTmp)
                    Adp.Dispose()
                Catch e
                    WriteLog(e.ToString)
                    Exit Function
                End Try
                Adp = Nothing

                ' The result is True only when nothing is outstanding and at least one state-7
                ' match exists. For example, 3 matches at state 7 with 0 outstanding gives True,
                ' while 0 and 0 gives False.
                If tbTmp.Rows.Count > 0 Then
                    If tbTmp.Rows(0).Item("NPAR") > 0 Then
                        CheckIfHanJugadoTodosContraTodos = False
                    Else
                        If nParEmpatados > 0 Then
                            CheckIfHanJugadoTodosContraTodos = True
                        Else
                            CheckIfHanJugadoTodosContraTodos = False
                        End If
                    End If
                Else
                    CheckIfHanJugadoTodosContraTodos = False
                End If

                tbTmp = Nothing
        End Select

    End Function

    ''' <summary>
    ''' Adds up the goals idEquipo scored and conceded in its home and away matches of the current
    ''' competition, and returns them through iNGF and iNGC. The return value is always 0. A query
    ''' error ends the function early and leaves iNGF and iNGC unchanged.
    ''' </summary>
    Public Function GetGolesTotales(ByVal idEquipo As Integer, ByRef iNGF As Integer, ByRef iNGC As Integer) As Integer
        Dim tbTmp As DataTable
        Dim Adp As OdbcDataAdapter
        Dim sSql As String
        Dim e As Exception
        Dim iNGFF As Integer = 0
        Dim iNGCC As Integer = 0

        'Cálcular los valores de los goles propios y encajados.
        sSql = "SELECT IFNULL(SUM(ResLoc),0) AS NGF, IFNULL(SUM(ResVis),0) AS NGC FROM Calendario "
        sSql = sSql & " WHERE idCompe = " & Trim(strCompe.idCompe)
        sSql = sSql & " AND idLoc = " & Trim(idEquipo)
        ' With iClfFin = 1 only matches with idEstado 7 are summed; otherwise any idEstado from 1
        ' to 7 is included.
        If Datos_Param.iClfFin = 1 Then
            sSql = sSql & " AND idEstado = 7"
        Else
            sSql = sSql & " AND idEstado > 0"
            sSql = sSql & " AND idEstado <= 7"
        End If

        Try
            Adp = New OdbcDataAdapter(sSql, odbcMySQL)
            tbTmp = New DataTable
            Adp.Fill(tbTmp)
            Adp.Dispose()
        Catch e
            WriteLog(e.ToString)
            Exit Function
        End Try
        Adp = Nothing

        If tbTmp.Rows.Count > 0 Then
            iNGFF = iNGFF + tbTmp.Rows(0).Item("NGF")
            iNGCC = iNGCC + tbTmp.Rows(0).Item("NGC")
        End If
        tbTmp = Nothing

        ' As visitor the columns swap roles: ResLoc is conceded and ResVis is scored. A 2-1 home
        ' win plus a 0-3 away win gives 2+3 = 5 scored and 1+0 = 1 conceded.
        sSql = "SELECT IFNULL(SUM(ResLoc),0) AS NGC, IFNULL(SUM(ResVis),0) AS NGF FROM Calendario "
        sSql = sSql & " WHERE idCompe = " & Trim(strCompe.idCompe)
        sSql = sSql & " AND idVis = " & Trim(idEquipo)
        If Datos_Param.iClfFin = 1 Then
            sSql = sSql & " AND idEstado = 7"
        Else
            sSql = sSql & " AND idEstado > 0"
            sSql = sSql & " AND idEstado <= 7"
        End If

        Try
            Adp = New OdbcDataAdapter(sSql, odbcMySQL)
            tbTmp = New DataTable
            Adp.Fill(tbTmp)
            Adp.Dispose()
        Catch e
            WriteLog(e.ToString)
            Exit Function
        End Try
        Adp = Nothing

        If tbTmp.Rows.Count > 0 Then
            iNGFF = iNGFF + tbTmp.Rows(0).Item("NGF")
            iNGCC = iNGCC + tbTmp.Rows(0).Item("NGC")
        End If
        tbTmp = Nothing

        ' The ByRef outputs are written only after both queries succeed.
        iNGC = iNGCC
        iNGF = iNGFF

        GetGolesTotales = 0
    End Function

    ''' <summary>
    ''' The second half starts after nJornadas \ 2 matchdays, using integer division. With 38
    ''' matchdays, an iJorFin of 20 gives True and 19 gives False; with 37 matchdays, 19 already
    ''' gives True.
    ''' </summary>
    Public Function CheckIfSegundaVuelta() As Boolean
        If strClf.nJornadas \ 2 < strClf.iJorFin Then
            CheckIfSegundaVuelta = True
        Else
            CheckIfSegundaVuelta = False
        End If

    End Function

    Public Function CheckIfUltimaJornada() As Boolean
        If strClf.nJornadas = strClf.iJorFin Then
            CheckIfUltimaJornada = True
        Else
            CheckIfUltimaJornada = False
        End If

    End Function

    ''' <summary>
    ''' Copies the places worked out in szTabla2 back into szTabla1, offset so that sub-place 1
    ''' lands on iPuestoInicial. Starting at 5, sub-places 1, 2 and 3 become 5, 6 and 7. Teams
    ''' missing from szTabla1 are skipped, and only the first matching row is updated.
    ''' </summary>
    Public Sub ActualizarPuestosEquiposEmpatados(ByVal szTabla1 As String, ByVal szTabla2 As String, ByVal iPuestoInicial As Short)
        Dim n As Short
        Dim sSql As String
        Dim dt1 As DataTable = DsClasificacion.Tables(szTabla1)
        Dim dt2 As DataTable = DsClasificacion.Tables(szTabla2)
        Dim vEquipos() As DataRow
        Dim vPuesto() As DataRow


        sSql = "idCompe = " & Trim(strCompe.idCompe)
        vPuesto = dt2.Select(sSql)
        For n = 0 To UBound(vPuesto)
            sSql = "idCompe = " & Trim(strCompe.idCompe)
            sSql = sSql & " AND idEquipo = " & Trim(vPuesto(n).Item("idEquipo"))
            vEquipos = dt1.Select(sSql)
            If vEquipos.Count > 0 Then
                vEquipos(0).Item("Puesto") = iPuestoInicial + vPuesto(n).Item("Puesto") - 1
            End If
        Next n

    End Sub

    ''' <summary>
    ''' Returns the ids of the teams in group Grupo of the current competition as a comma-separated
    ''' list. The filter uses only competition and group, with the group name quoted as a string
    ''' literal.
    ''' </summary>
    Public Function GetRivalesGrupo(ByVal szTabla As String, ByVal idEquipo As Integer, ByVal Grupo As String) As String
        Dim idVec As Short
        Dim sSql As String
        Dim rvEquipos() As DataRow
        Dim szEquipos As String = ""
        Dim rvRival() As DataRow
        Dim dt As DataTable = DsClasificacion.Tables(szTabla)

        sSql = "idCompe = " & Trim(strCompe.idCompe) & " AND Grupo ='" & Trim(Grupo) & "'"
        rvEquipos = DsClasificacion.Tables(szTabla).Select(sSql)

        For idVec = 0 To UBound(rvEquipos)
            If szEquipos = "" Then
                szEquipos = Trim(rvEquipos(idVec).Item("idEquipo"))
            Else
                szEquipos = szEquipos & "," & Trim(rvEquipos(idVec).Item("idEquipo"))
            End If
        Next

        GetRivalesGrupo = szEquipos
    End Function

    ''' <summary>
    ''' Stores in C1 the share of matches won, scaled by 1000 and truncated by integer division: 7
    ''' wins in 10 played gives 700, and 2 in 3 gives 666. A team with no matches played gets 0,
    ''' which avoids a division by zero.
    ''' </summary>
    Public Sub CalcularCocienteGeneral(ByVal szTabla As String)
        Dim n As Short
        Dim nNumPartidos As Long = 0
        Dim sSql As String
        Dim vEquipos() As DataRow

        Dim dt As DataTable = DsClasificacion.Tables(szTabla)

        sSql = "idCompe = " & Trim(strCompe.idCompe)
        vEquipos = dt.Select(sSql)
        For n = 0 To UBound(vEquipos)

            If vEquipos(n).Item("PJ") > 0 Then
                vEquipos(n).Item("C1") = (vEquipos(n).Item("PG") * 1000) \ vEquipos(n).Item("PJ")
            Else
                vEquipos(n).Item("C1") = 0
            End If

        Next n

    End Sub
    'FUNCIÓN RECURSIVA
    Public Function ClasificacionGolAverageSelecciones(ByVal szTabla As String, ByVal IndiceRecursividad As Integer) As Integer
        Dim nVec, nIVec, iPuestoInicial As Short
        Dim rvClf() As DataRow, rvEmpate() As DataRow, sSql As String, szSortSenTec As String
        Dim szTablaTmp As String
        Dim tbTmp As DataTable
        Dim rResultado As DataRow
        Dim dt As DataTable = DsClasificacion.Tables(szTabla)

        ' The empty filter takes every row of szTabla, not only the current competition, ordered
        ' by group and then place.
        sSql = ""
        szSortSenTec = "Grupo, Puesto"
        rvClf = dt.Select(sSql, szSortSenTec)

        For nVec = 0 To UBound(rvClf)
            'Obtener los puestos que están empatados a Goles Average.

            sSql = GetSentenciaSqlDeEmpate(szTabla, rvClf(nVec), szSortSenTec)
            rvEmpate = dt.Select(sSql, szSortSenTec)
            If rvEmpate.Count > 0 Then
                ' The temporary table name carries the next depth index, so each
                ' IndiceRecursividad value works on its own table. A call at a deeper index
                ' therefore does not clear this level's rows.
                szTablaTmp = "ClasificacionTmp" & Trim(IndiceRecursividad + 1)
                CrearTablaCLF(DsClasificacion, szTablaTmp)
                tbTmp = DsClasificacion.Tables(szTablaTmp)
                tbTmp.Clear()
                sSql = "idCompe = " & Trim(strCompe.idCompe)

                ' The tied group is rebuilt from initialized rows with only idCompe and idEquipo
                ' set, with the current team first. iPuestoInicial keeps that team's place as the
                ' base for renumbering.
                rResultado = tbTmp.NewRow()
                InicializarRow(rResultado)
                rResultado.Item("idCompe") = strCompe.idCompe
                rResultado.Item("idEquipo") = rvClf(nVec).Item("idEquipo")
                iPuestoInicial = rvClf(nVec).Item("Puesto")

                tbTmp.Rows.Add(rResultado)

                For nIVec = 0 To UBound(rvEmpate)

                    rResultado = tbTmp.NewRow()
                    InicializarRow(rResultado)
                    rResultado.Item("idCompe") = strCompe.idCompe
                    rResultado.Item("idEquipo") = rvEmpate(nIVec).Item("idEquipo")

                    tbTmp.Rows.Add(rResultado)
                    ' Advancing nVec once per tied team keeps those teams from becoming starting
                    ' rows later in the outer loop. It only skips the right rows when they
                    ' directly follow the current row in Grupo, Puesto order.
                    nVec = nVec + 1
                Next nIVec

                ' Places are rewritten only when the calendar check says the tied teams have met
                ' each other; otherwise the group keeps its current places.
                If CheckIfHanJugadoTodosContraTodos(szTablaTmp) Then

                    DeshacerEmpateSelecciones(szTablaTmp, IndiceRecursividad + 1)

                    ActualizarPuestosEquiposEmpatados(szTabla, szTablaTmp, iPuestoInicial)
                End If

            End If
        Next

        ClasificacionGolAverageSelecciones = 0
    End Function

End Module
