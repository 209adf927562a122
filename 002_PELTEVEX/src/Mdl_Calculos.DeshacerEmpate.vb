' Recomputes a competition's standings table from a restricted set of matches and then reorders
' it, as one pass of tie-breaking. For each team row of the current competition, it gets an
' opponent list from GetRivales and queries Calendario for home and away wins, losses and draws
' against only those opponents, within the configured phase and round range. The resulting counts,
' points and goals are added onto the row, and season goal totals come from GetGolesTotales. Goal
' differences are then derived and rows are sorted by a key chosen from strClf.iTipoClf. Positions
' are written from 1 upward, and ClasificacionGolAverage may be called for a further pass while
' the recursion index is below 5.
Imports System.Data.Odbc

Partial Module Mdl_Calculos


    ''' <summary>
    ''' szTabla names a table in the shared DsClasificacion data set, which is edited in place. The
    ''' function has no declared return type, so it returns Object: 0 on success and 1000 on any
    ''' failure.
    ''' </summary>
    Public Function DeshacerEmpate(ByVal szTabla As String, ByVal IndiceRecursividad As Integer)

        Dim dtResultados As DataTable
        Dim iPuesEqui, ii, iPuesto As Short
        Dim ire, iia As Integer
        Dim adpCalendario As OdbcDataAdapter
        Dim eqDRFilas() As DataRow
        Dim sCadena, sFiltro, sFiltroLRJT, strOrden As String

        Try
            ' An unknown szTabla gives Nothing here, so the Select below throws and the outer
            ' Catch returns 1000.
            Dim dtClasificaciones As DataTable = DsClasificacion.Tables(szTabla)
            ' This flag is set only by some classification types in the ordering step. It blocks
            ' the further tie-breaking call while still letting positions be written.
            Dim bNoDesempatar As Boolean = False

            ' Only rows of the current competition are recomputed and ranked. The goal-difference
            ' loops further down walk every row of the table.
            sFiltro = "idCompe = " & Trim(CStr(strCompe.idCompe))
            eqDRFilas = dtClasificaciones.Select(sFiltro)
            ' If no row matches, UBound returns -1 and this loop does not run, so the table is
            ' only re-sorted.
            For iPuesEqui = 0 To UBound(eqDRFilas)
                ' The returned text is placed inside IN(...) in every branch of the query. Only
                ' matches against these opponents are counted, which is what turns the totals into
                ' a head-to-head table.
                sFiltroLRJT = GetRivales(szTabla, eqDRFilas(iPuesEqui).Item("idEquipo"))
                ' The query is built from six aggregate SELECTs joined by UNION ALL, each tagged
                ' in column LV. PL/PV are losses at home and away, GL/GV are wins, and EL/EV are
                ' draws. Each SELECT has no GROUP BY, so it always yields one row. IFNULL turns
                ' the SUM of zero matches into 0, so missing categories add nothing.
                sFiltro = "SELECT ""PL"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResLoc),0) AS NGF, IFNULL(SUM(ResVis),0) AS NGC" _
                        & " FROM Calendario" _
                        & " WHERE idCompe = " & Trim(CStr(strCompe.idCompe)) _
                        & " AND idLoc = " & Trim(CStr(eqDRFilas(iPuesEqui).Item("idEquipo"))) _
                        & " AND CodFase = " & Trim(CStr(strClf.iCodFase)) _
                        & " AND Jornada >= " & Trim(CStr(strClf.iJorIni)) _
                        & " AND Jornada <= " & Trim(CStr(strClf.iJorFin)) _
                        & " AND idVis IN(" & sFiltroLRJT & ")"
                ' The same match-status condition is appended to all six SELECTs. Changing the
                ' rule means editing each copy in the same way.
                If Datos_Param.iClfFin = 1 Then                 'Los partidos deben estar finalizados.
                    sFiltro = sFiltro & " AND idEstado = 7"
                Else                                            'Los partidos deben estar jugados sin anular.
                    sFiltro = sFiltro & " AND idEstado > 0"
                    sFiltro = sFiltro & " AND idEstado <= 7"
                End If
                ' For a home loss the visitor scored more. In the visitor branches below, NGF and
                ' NGC swap ResLoc and ResVis so that goals are always from this team's side.
                sFiltro = sFiltro & " AND ResLoc < ResVis"
                sFiltro = sFiltro & " UNION ALL "
                sFiltro = sFiltro & "SELECT ""PV"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResVis),0) AS NGF, IFNULL(SUM(ResLoc),0) AS NGC" _
                        & " FROM Calendario" _
                        & " WHERE idCompe = " & Trim(CStr(strCompe.idCompe)) _
                        & " AND idVis = " & Trim(CStr(eqDRFilas(iPuesEqui).Item("idEquipo"))) _
                        & " AND CodFase = " & Trim(CStr(strClf.iCodFase)) _
                        & " AND Jornada >= " & Trim(CStr(strClf.iJorIni)) _
                        & " AND Jornada <= " & Trim(CStr(strClf.iJorFin)) _
                        & " AND idLoc IN(" & sFiltroLRJT & ")"
                If Datos_Param.iClfFin = 1 Then                 'Los partidos deben estar finalizados.
                    sFiltro = sFiltro & " AND idEstado = 7"
                Else                                            'Los partidos deben estar jugados sin anular.
                    sFiltro = sFiltro & " AND idEstado > 0"
                    sFiltro = sFiltro & " AND idEstado <= 7"
                End If
                ' The team is the visitor here, so a higher home score means an away loss.
                sFiltro = sFiltro & " AND ResLoc > ResVis"
                sFiltro = sFiltro & " UNION ALL "
                sFiltro = sFiltro & "SELECT ""GL"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResLoc),0) AS NGF, IFNULL(SUM(ResVis),0) AS NGC" _
                        & " FROM Calendario" _
                        & " WHERE idCompe = " & Trim(CStr(strCompe.idCompe)) _
                        & " AND idLoc = " & Trim(CStr(eqDRFilas(iPuesEqui).Item("idEquipo"))) _
                        & " AND CodFase = " & Trim(CStr(strClf.iCodFase)) _
                        & " AND Jornada >= " & Trim(CStr(strClf.iJorIni)) _
                        & " AND Jornada <= " & Trim(CStr(strClf.iJorFin)) _
                        & " AND idVis IN(" & sFiltroLRJT & ")"
                If Datos_Param.iClfFin = 1 Then                 'Los partidos deben estar finalizados.
                    sFiltro = sFiltro & " AND idEstado = 7"
                Else                                            'Los partidos deben estar jugados sin anular.
                    sFiltro = sFiltro & " AND idEstado > 0"
                    sFiltro = sFiltro & " AND idEstado <= 7"
                End If
                ' A home win needs the team, as idLoc, to outscore the visitor.
                sFiltro = sFiltro & " AND ResLoc > ResVis"
                sFiltro = sFiltro & " UNION ALL "
                sFiltro = sFiltro & "SELECT ""GV"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResVis),0) AS NGF, IFNULL(SUM(ResLoc),0) AS NGC" _
                        & " FROM Calendario" _
                        & " WHERE idCompe = " & Trim(CStr(strCompe.idCompe)) _
                        & " AND idVis = " & Trim(CStr(eqDRFilas(iPuesEqui).Item("idEquipo"))) _
                        & " AND CodFase = " & Trim(CStr(strClf.iCodFase)) _
                        & " AND Jornada >= " & Trim(CStr(strClf.iJorIni)) _
                        & " AND Jornada <= " & Trim(CStr(strClf.iJorFin)) _
                        & " AND idLoc IN(" & sFiltroLRJT & ")"
                If Datos_Param.iClfFin = 1 Then                 'Los partidos deben estar finalizados.
                    sFiltro = sFiltro & " AND idEstado = 7"
                Else                                            'Los partidos deben estar jugados sin anular.
                    sFiltro = sFiltro & " AND idEstado > 0"
                    sFiltro = sFiltro & " AND idEstado <= 7"
                End If
                sFiltro = sFiltro & " AND ResLoc < ResVis"


                sFiltro = sFiltro & " UNION ALL "
                sFiltro = sFiltro & "SELECT ""EL"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResLoc),0) AS NGF, IFNULL(SUM(ResVis),0) AS NGC" _
                        & " FROM Calendario" _
                        & " WHERE idCompe = " & Trim(CStr(strCompe.idCompe)) _
                        & " AND idLoc = " & Trim(CStr(eqDRFilas(iPuesEqui).Item("idEquipo"))) _
                        & " AND CodFase = " & Trim(CStr(strClf.iCodFase)) _
                        & " AND Jornada >= " & Trim(CStr(strClf.iJorIni)) _
                        & " AND Jornada <= " & Trim(CStr(strClf.iJorFin)) _
                        & " AND idVis IN(" & sFiltroLRJT & ")"
                If Datos_Param.iClfFin = 1 Then                 'Los partidos deben estar finalizados.
                    sFiltro = sFiltro & " AND idEstado = 7"
                Else                                            'Los partidos deben estar jugados sin anular.
                    sFiltro = sFiltro & " AND idEstado > 0"
                    sFiltro = sFiltro & " AND idEstado <= 7"
                End If
                ' Draws need equal scores. The two draw branches use the same condition, and only
                ' the team's side (idLoc or idVis) differs.
                sFiltro = sFiltro & " AND ResLoc = ResVis"
                sFiltro = sFiltro & " UNION ALL "
                sFiltro = sFiltro & "SELECT ""EV"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResVis),0) AS NGF, IFNULL(SUM(ResLoc),0) AS NGC" _
                        & " FROM Calendario" _
                        & " WHERE idCompe = " & Trim(CStr(strCompe.idCompe)) _
                        & " AND idVis = " & Trim(CStr(eqDRFilas(iPuesEqui).Item("idEquipo"))) _
                        & " AND CodFase = " & Trim(CStr(strClf.iCodFase)) _
                        & " AND Jornada >= " & Trim(CStr(strClf.iJorIni)) _
                        & " AND Jornada <= " & Trim(CStr(strClf.iJorFin)) _
                        & " AND idLoc IN(" & sFiltroLRJT & ")"
                If Datos_Param.iClfFin = 1 Then                 'Los partidos deben estar finalizados.
                    sFiltro = sFiltro & " AND idEstado = 7"
                Else                                            'Los partidos deben estar jugados sin anular.
                    sFiltro = sFiltro & " AND idEstado > 0"
                    sFiltro = sFiltro & " AND idEstado <= 7"
                End If
                sFiltro = sFiltro & " AND ResLoc = ResVis"

                ' Each team gets a fresh DataTable and adapter. The adapter is disposed right
                ' after the fill, and the shared connection odbcMySQL is left open for the next
                ' team.
                Try
                    dtResultados = New DataTable
                    adpCalendario = New OdbcDataAdapter(sFiltro, odbcMySQL)
                    adpCalendario.Fill(dtResultados)
                    adpCalendario.Dispose()
                    adpCalendario = Nothing

                Catch exError As Exception
                    WriteLog(exError.ToString)
                    ' Returning here skips the WriteToFileDataTable dump at the end. Rows already
                    ' updated for earlier teams keep their new values.
                    Return (1000)
                End Try

                'Calculo los parciales de la tabla, menos los goles ganados y perdidos de toda la temporada.
                For ii = 0 To dtResultados.Rows.Count - 1
                    ' Every category adds to PJ, so PJ grows by all matches found, wins, losses
                    ' and draws alike. All updates add to the existing values rather than replace
                    ' them.
                    eqDRFilas(iPuesEqui).Item("PJ") = eqDRFilas(iPuesEqui).Item("PJ") + dtResultados.Rows(ii).Item("NPJ")

                    'Asignación de los datos según local o visitante A(Acasa), F(uera), T(otales)
                    sCadena = Trim(dtResultados.Rows(ii).Item("LV"))
                    ' Each label sends the row's counts to the home (C) or away (F) columns for
                    ' matches, results, points and goals. Example: a GL row with NPJ=2, NGF=4,
                    ' NGC=1 and pGanar=3 adds 2 to PJ, PJC, PG and PGC, 6 to Puntos and PuntosC, 4
                    ' to GF and GFC, and 1 to GC and GCC.
                    Select Case sCadena
                        Case "GL"
                            eqDRFilas(iPuesEqui).Item("PJC") = eqDRFilas(iPuesEqui).Item("PJC") + dtResultados.Rows(ii).Item("NPJ")
                            eqDRFilas(iPuesEqui).Item("PG") = eqDRFilas(iPuesEqui).Item("PG") + dtResultados.Rows(ii).Item("NPJ")
                            eqDRFilas(iPuesEqui).Item("PGC") = eqDRFilas(iPuesEqui).Item("PGC") + dtResultados.Rows(ii).Item("NPJ")
                            ' Points are the number of matches in that category times the points
                            ' for that result. This means the ordering step can rank on Puntos
                            ' without further calculation.
                            eqDRFilas(iPuesEqui).Item("Puntos") = eqDRFilas(iPuesEqui).Item("Puntos") + (dtResultados.Rows(ii).Item("NPJ") * strClf.pGanar)
                            eqDRFilas(iPuesEqui).Item("PuntosC") = eqDRFilas(iPuesEqui).Item("PuntosC") + (dtResultados.Rows(ii).Item("NPJ") * strClf.pGanar)
                            eqDRFilas(iPuesEqui).Item("GF") = eqDRFilas(iPuesEqui).Item("GF") + dtResultados.Rows(ii).Item("NGF")
                            eqDRFilas(iPuesEqui).Item("GFC") = eqDRFilas(iPuesEqui).Item("GFC") + dtResultados.Rows(ii).Item("NGF")
                            eqDRFilas(iPuesEqui).Item("GC") = eqDRFilas(iPuesEqui).Item("GC") + dtResultados.Rows(ii).Item("NGC")
                            eqDRFilas(iPuesEqui).Item("GCC") = eqDRFilas(iPuesEqui).Item("GCC") + dtResultados.Rows(ii).Item("NGC")

                        ' An away win updates the F-suffixed columns and the shared totals PG,
                        ' Puntos, GF and GC.
                        Case "GV"
                            eqDRFilas(iPuesEqui).Item("PJF") = eqDRFilas(iPuesEqui).Item("PJF") + dtResultados.Rows(ii).Item("NPJ")
                            eqDRFilas(iPuesEqui).Item("PG") = eqDRFilas(iPuesEqui).Item("PG") + dtResultados.Rows(ii).Item("NPJ")
                            eqDRFilas(iPuesEqui).Item("PGF") = eqDRFilas(iPuesEqui).Item("PGF") + dtResultados.Rows(ii).Item("NPJ")
                            eqDRFilas(iPuesEqui).Item("Puntos") = eqDRFilas(iPuesEqui).Item("Puntos") + (dtResultados.Rows(ii).Item("NPJ") * strClf.pGanar)
                            eqDRFilas(iPuesEqui).Item("PuntosF") = eqDRFilas(iPuesEqui).Item("PuntosF") + (dtResultados.Rows(ii).Item("NPJ") * strClf.pGanar)
                            eqDRFilas(iPuesEqui).Item("GF") = eqDRFilas(iPuesEqui).Item("GF") + dtResultados.Rows(ii).Item("NGF")
                            eqDRFilas(iPuesEqui).Item("GFF") = eqDRFilas(iPuesEqui).Item("GFF") + dtResultados.Rows(ii).Item("NGF")
                            eqDRFilas(iPuesEqui).Item("GC") = eqDRFilas(iPuesEqui).Item("GC") + dtResultados.Rows(ii).Item("NGC")
                            eqDRFilas(iPuesEqui).Item("GCF") = eqDRFilas(iPuesEqui).Item("GCF") + dtResultados.Rows(ii).Item("NGC")

                        ' A home loss is scored with pPerder. If that setting is 0, only the match
                        ' and goal counters change.
                        Case "PL"
                            eqDRFilas(iPuesEqui).Item("PJC") = eqDRFilas(iPuesEqui).Item("PJC") + dtResultados.Rows(ii).Item("NPJ")
                            eqDRFilas(iPuesEqui).Item("PP") = eqDRFilas(iPuesEqui).Item("PP") + dtResultados.Rows(ii).Item("NPJ")
                            eqDRFilas(iPuesEqui).Item("PPC") = eqDRFilas(iPuesEqui).Item("PPC") + dtResultados.Rows(ii).Item("NPJ")
                            eqDRFilas(iPuesEqui).Item("Puntos") = eqDRFilas(iPuesEqui).Item("Puntos") + (dtResultados.Rows(ii).Item("NPJ") * strClf.pPerder)
                            eqDRFilas(iPuesEqui).Item("PuntosC") = eqDRFilas(iPuesEqui).Item("PuntosC") + (dtResultados.Rows(ii).Item("NPJ") * strClf.pPerder)
                            eqDRFilas(iPuesEqui).Item("GF") = eqDRFilas(iPuesEqui).Item("GF") + dtResultados.Rows(ii).Item("NGF")
                            eqDRFilas(iPuesEqui).Item("GFC") = eqDRFilas(iPuesEqui).Item("GFC") + dtResultados.Rows(ii).Item("NGF")
                            eqDRFilas(iPuesEqui).Item("GC") = eqDRFilas(iPuesEqui).Item("GC") + dtResultados.Rows(ii).Item("NGC")
                            eqDRFilas(iPuesEqui).Item("GCC") = eqDRFilas(iPuesEqui).Item("GCC") + dtResultados.Rows(ii).Item("NGC")

                        Case "PV"
                            eqDRFilas(iPuesEqui).Item("PJF") = eqDRFilas(iPuesEqui).Item("PJF") + dtResultados.Rows(ii).Item("NPJ")
                            eqDRFilas(iPuesEqui).Item("PP") = eqDRFilas(iPuesEqui).Item("PP") + dtResultados.Rows(ii).Item("NPJ")
                            eqDRFilas(iPuesEqui).Item("PPF") = eqDRFilas(iPuesEqui).Item("PPF") + dtResultados.Rows(ii).Item("NPJ")
                            eqDRFilas(iPuesEqui).Item("Puntos") = eqDRFilas(iPuesEqui).Item("Puntos") + (dtResultados.Rows(ii).Item("NPJ") * strClf.pPerder)
                            eqDRFilas(iPuesEqui).Item("PuntosF") = eqDRFilas(iPuesEqui).Item("PuntosF") + (dtResultados.Rows(ii).Item("NPJ") * strClf.pPerder)
                            eqDRFilas(iPuesEqui).Item("GF") = eqDRFilas(iPuesEqui).Item("GF") + dtResultados.Rows(ii).Item("NGF")
                            eqDRFilas(iPuesEqui).Item("GFF") = eqDRFilas(iPuesEqui).Item("GFF") + dtResultados.Rows(ii).Item("NGF")
                            eqDRFilas(iPuesEqui).Item("GC") = eqDRFilas(iPuesEqui).Item("GC") + dtResultados.Rows(ii).Item("NGC")
                            eqDRFilas(iPuesEqui).Item("GCF") = eqDRFilas(iPuesEqui).Item("GCF") + dtResultados.Rows(ii).Item("NGC")

                        ' Draws use pEmpatar and feed PE with its home/away split PEC and PEF,
                        ' using the same pattern as wins and losses.
                        Case "EL"
                            eqDRFilas(iPuesEqui).Item("PJC") = eqDRFilas(iPuesEqui).Item("PJC") + dtResultados.Rows(ii).Item("NPJ")
                            eqDRFilas(iPuesEqui).Item("PE") = eqDRFilas(iPuesEqui).Item("PE") + dtResultados.Rows(ii).Item("NPJ")
                            eqDRFilas(iPuesEqui).Item("PEC") = eqDRFilas(iPuesEqui).Item("PEC") + dtResultados.Rows(ii).Item("NPJ")
                            eqDRFilas(iPuesEqui).Item("Puntos") = eqDRFilas(iPuesEqui).Item("Puntos") + (dtResultados.Rows(ii).Item("NPJ") * strClf.pEmpatar)
                            eqDRFilas(iPuesEqui).Item("PuntosC") = eqDRFilas(iPuesEqui).Item("PuntosC") + (dtResultados.Rows(ii).Item("NPJ") * strClf.pEmpatar)
                            eqDRFilas(iPuesEqui).Item("GF") = eqDRFilas(iPuesEqui).Item("GF") + dtResultados.Rows(ii).Item("NGF")
                            eqDRFilas(iPuesEqui).Item("GFC") = eqDRFilas(iPuesEqui).Item("GFC") + dtResultados.Rows(ii).Item("NGF")
                            eqDRFilas(iPuesEqui).Item("GC") = eqDRFilas(iPuesEqui).Item("GC") + dtResultados.Rows(ii).Item("NGC")
                            eqDRFilas(iPuesEqui).Item("GCC") = eqDRFilas(iPuesEqui).Item("GCC") + dtResultados.Rows(ii).Item("NGC")

                        Case "EV"
                            eqDRFilas(iPuesEqui).Item("PJF") = eqDRFilas(iPuesEqui).Item("PJF") + dtResultados.Rows(ii).Item("NPJ")
                            eqDRFilas(iPuesEqui).Item("PE") = eqDRFilas(iPuesEqui).Item("PE") + dtResultados.Rows(ii).Item("NPJ")
                            eqDRFilas(iPuesEqui).Item("PEF") = eqDRFilas(iPuesEqui).Item("PEF") + dtResultados.Rows(ii).Item("NPJ")
                            eqDRFilas(iPuesEqui).Item("Puntos") = eqDRFilas(iPuesEqui).Item("Puntos") + (dtResultados.Rows(ii).Item("NPJ") * strClf.pEmpatar)
                            eqDRFilas(iPuesEqui).Item("PuntosF") = eqDRFilas(iPuesEqui).Item("PuntosF") + (dtResultados.Rows(ii).Item("NPJ") * strClf.pEmpatar)
                            eqDRFilas(iPuesEqui).Item("GF") = eqDRFilas(iPuesEqui).Item("GF") + dtResultados.Rows(ii).Item("NGF")
                            eqDRFilas(iPuesEqui).Item("GFF") = eqDRFilas(iPuesEqui).Item("GFF") + dtResultados.Rows(ii).Item("NGF")
                            eqDRFilas(iPuesEqui).Item("GC") = eqDRFilas(iPuesEqui).Item("GC") + dtResultados.Rows(ii).Item("NGC")
                            eqDRFilas(iPuesEqui).Item("GCF") = eqDRFilas(iPuesEqui).Item("GCF") + dtResultados.Rows(ii).Item("NGC")

                        ' Labels outside the six shown are ignored. Only PJ, which was updated
                        ' above, reflects them.
                        Case Else
                    End Select
                Next
                dtResultados = Nothing

                ' The values left in ire and iia after this call become GTF and GTC. They replace,
                ' rather than add to, the row's previous season totals.
                GetGolesTotales(eqDRFilas(iPuesEqui).Item("idEquipo"), ire, iia)
                eqDRFilas(iPuesEqui).Item("GTF") = ire
                eqDRFilas(iPuesEqui).Item("GTC") = iia
                'Restamos al total de goles, los goles de las prórrogas.
                Select Case strClf.iTipoClf
                    ' For type 36 only, two PuntosProrrogas amounts are subtracted from GTF and
                    ' GTC. Flag 1 is used for the for side and 2 for the against side, with the
                    ' same opponent list as the head-to-head query.
                    Case 36
                        eqDRFilas(iPuesEqui).Item("GTF") = eqDRFilas(iPuesEqui).Item("GTF") - PuntosProrrogas(eqDRFilas(iPuesEqui).Item("idCompe"), eqDRFilas(iPuesEqui).Item("idEquipo"), strClf.iCodFase, sFiltroLRJT, 1)
                        eqDRFilas(iPuesEqui).Item("GTC") = eqDRFilas(iPuesEqui).Item("GTC") - PuntosProrrogas(eqDRFilas(iPuesEqui).Item("idCompe"), eqDRFilas(iPuesEqui).Item("idEquipo"), strClf.iCodFase, sFiltroLRJT, 2)
                    Case Else
                End Select
            Next

            ' This runs once after all teams are processed, and only for type 36.
            Select Case strClf.iTipoClf
                Case 36
                    AnadeColPuntosFavorEnContraSinContarProrroga(szTabla)
                Case Else
            End Select

            'Calcular el campo goles a favor menos goles en contra
            For Each drClasificaciones In dtClasificaciones.Rows
                ' Differences are computed after every row's GF and GC are final. The sort keys
                ' GF_GC and GTF_GTC read these values.
                drClasificaciones("GF_GC") = drClasificaciones("GF") - drClasificaciones("GC")
            Next
            'Calcular el campo goles a favor menos goles en contra de la temporada.
            For Each drClasificaciones In dtClasificaciones.Rows
                ' Example: GTF=40 and GTC=35 give GTF_GTC=5, used as a later tie-break key in most
                ' orderings.
                drClasificaciones("GTF_GTC") = drClasificaciones("GTF") - drClasificaciones("GTC")
            Next

            'Ordenación
            sFiltro = "idCompe = " & Trim(CStr(strCompe.idCompe))
            strOrden = ""
            ' Every ordering ends with idEquipo, so teams equal on all other keys still get
            ' distinct, repeatable positions by id. Types not listed fall to Case Else.
            Select Case strClf.iTipoClf
                Case 1, 2, 3, 17
                    strOrden = "Puntos DESC , GF_GC DESC , GF DESC, GTF_GTC DESC, GTF DESC,  idEquipo"
                Case 4
                    ' Type 4 puts C3 and C2 between points and goal difference. These columns are
                    ' read here and are not computed anywhere in this method.
                    strOrden = "Puntos DESC, C3 DESC, C2 DESC, GF_GC DESC , GF DESC, GTF_GTC DESC, GTF DESC,  idEquipo"
                Case 7, 20, 23, 35
                    strOrden = "Puntos DESC , GF_GC DESC , GFF DESC, GTF_GTC DESC, GTF DESC, idEquipo"
                Case 11
                    strOrden = "Puntos DESC , GF_GC DESC , GF DESC, GTF_GTC DESC, GTF DESC,  idEquipo"
                    ' Types 11, 27, 31 and 32 set the flag, so after sorting no further
                    ' tie-breaking pass is made.
                    bNoDesempatar = True
                Case 27
                    strOrden = "Puntos DESC , GF_GC DESC , GTF_GTC DESC, GF DESC, GTF DESC,  idEquipo"
                    bNoDesempatar = True
                Case 19
                    'Para NBA Grupo Pret.
                    strOrden = "Puntos DESC , GF_GC DESC , GTF_GTC DESC, GTF DESC,  idEquipo"
                    bNoDesempatar = False
                ' CalcularCocienteGeneral runs before the Select below so the sort sees its
                ' results. Ranking is then by C1 instead of Puntos.
                Case 31
                    'Para NBA Grupo General.
                    CalcularCocienteGeneral(szTabla)
                    strOrden = "C1 DESC , GF_GC DESC , GTF_GTC DESC, GTF DESC,  idEquipo"
                    bNoDesempatar = True
                ' CalcularCocientePuntos likewise runs before sorting, and ties on Puntos are then
                ' broken by C2 and C3 only, without goal keys.
                Case 32
                    'Para Segunda B Manchega Grupo General.
                    CalcularCocientePuntos(szTabla)
                    strOrden = "Puntos DESC , C2 DESC, C3 DESC,  idEquipo"
                    bNoDesempatar = True
                Case Else
                    strOrden = "Puntos DESC, GF_GC DESC , GTF_GTC DESC, GTF DESC,  idEquipo"
            End Select

            ' This re-selects the same competition's rows, now in the chosen order. The earlier
            ' array built for the statistics loop is replaced.
            eqDRFilas = dtClasificaciones.Select(sFiltro, strOrden)

            'Calcular el puesto de cada equipo
            iPuesto = 1
            ' Positions follow sort order only: with three teams on equal Puntos and differences,
            ' idEquipo still gives them places 1, 2 and 3.
            For iPuesEqui = 0 To UBound(eqDRFilas)
                eqDRFilas(iPuesEqui).Item("Puesto") = iPuesto
                iPuesto = iPuesto + 1
            Next

            'Desempate
            If IndiceRecursividad < 5 Then
                ' VB's And does not short-circuit, so CheckIfFinCalculoDesempates is called even
                ' when bNoDesempatar is True. The further pass receives the same index unchanged,
                ' and at 5 or above the order computed here stands.
                If Not CheckIfFinCalculoDesempates(szTabla) And Not bNoDesempatar Then
                    'Desempatar
                    ClasificacionGolAverage(szTabla, IndiceRecursividad)
                End If
            End If


            ' This is reached only if every step above succeeded.
            DeshacerEmpate = 0

        Catch exError As Exception
            ' This branch returns 1000 without calling WriteLog, unlike the query failure above.
            DeshacerEmpate = 1000
        End Try
        ' This dump runs after success and after the outer Catch. It is not reached when the query
        ' failure returned early.
        WriteToFileDataTable("DeshacerEmpte", DsClasificacion, szTabla)

    End Function

End Module
