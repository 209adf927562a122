' Recalculates each team's head-to-head record against its rivals and uses it to rerank teams that
' are tied in a classification table. For each team in the current competition,
' DeshacerEmpateSelecciones builds one SQL statement over Calendario from six UNION ALL branches:
' wins, draws and losses, each split into home and away. It adds the resulting counts, goals and
' points onto the team's row in the shared DsClasificacion table, then recomputes the goal
' differences. It sorts the rows by an order chosen from the classification type, writes Puesto,
' and may call ClasificacionGolAverageSelecciones again for another pass. GetFaseAnterior reads
' Calendario to find the phase code that follows a given one.
Imports System.Data.Odbc
Partial Module Mdl_Calculos
    ''' <summary>
    ''' Returns 0 on every exit, including a failed query. Its real output is the change it makes to
    ''' the DataRows of DsClasificacion.Tables(szTabla). IndiceRecursividad is not used here; it is
    ''' only passed on to ClasificacionGolAverageSelecciones when another pass is needed.
    ''' </summary>
    Public Function DeshacerEmpateSelecciones(ByVal szTabla As String,
                                      ByVal IndiceRecursividad As Integer) As Object
        ' ---------------------------------------------------------------------------------------
        ' Procedure	: DeshacerEmpateSelecciones
        ' DateTime	: 11/06/2012 02:34
        ' Purpose	: Recalcula los datos de cada equipo frente a sus rivales para deshacer el empate
        ' ---------------------------------------------------------------------------------------
        Dim iGC, iGF As Integer
        ' Holds the team rows of the current competition during the accumulation loop, and is
        ' reassigned later to the same rows in classification order.
        Dim lEquipos As DataRow()
        ' iIndT1 indexes teams in the first loop and is then reused as the running position
        ' counter when Puesto is written.
        Dim iIndT1, iIndE1 As Int16
        Dim oAdapEquipos As OdbcDataAdapter
        Dim sNombreCampos As String = ""
        Dim CriterioEq, sVis, CriterioCal, Criterio, sOrden As String
        Dim iIndJ As Int16
        Dim sLV As String
        Dim dtLiguillaCalc As DataTable
        Dim bContinuar As Boolean
        Dim TablaEquipos As DataTable

        DeshacerEmpateSelecciones = 0
        ' The rows reached through this table are the live rows of the shared dataset, so every
        ' addition below is seen by callers and by any recursive pass.
        TablaEquipos = DsClasificacion.Tables(szTabla)


        ' Yo creo que teniendo en cuenta los puntos de penalización no debería haber cambios en el 
        ' puesto global porque depende de la clasificación que se esté teniendo en cuenta.
        ' Volverá entonces a usarse el puesto Global para esta clasificación.
        Select Case DatosGenerales.strClf.iTipoClf

            ' For the all-against-all league types, matches from the current phase and every later
            ' phase are counted. For all other types, only the current phase is counted.
            Case TiposLiguilla.tpoLig_Todos_Contra_Todos_Ida_Vuelta,
               TiposLiguilla.tpoLig_Todos_Contra_Todos_Ida,
               TiposLiguilla.tpoLigMad_Todos_Contra_Todos_Ida_Vuelta,
               TiposLiguilla.tpoLigMad_Todos_Contra_Todos_Ida

                ' With iCodFase = 3 this yields " AND CodFase >= 3", so phases 3, 4 and so on are
                ' included.
                sNombreCampos = " AND CodFase >= " & Trim$(DatosGenerales.strClf.iCodFase)
            Case Else
                ' With iCodFase = 3 this yields " AND CodFase = 3", so only phase 3 is included.
                sNombreCampos = " AND CodFase = " & Trim$(DatosGenerales.strClf.iCodFase)
        End Select

        '-----------------------------------------------------------------------------------------
        ' 26/03/12 AQUI comenzamos los cálculos.
        '-----------------------------------------------------------------------------------------
        ' 1.2.	Para cada equipo concursante
        CriterioEq = "idCompe = " & Trim$(DatosGenerales.strCompe.idCompe)

        ' If the competition has no teams, UBound of the empty array is -1 and the loop body never
        ' runs.
        lEquipos = TablaEquipos.Select(CriterioEq)
        ' Mod: 26/03/12 AQUI comenzamos los cálculos.
        For iIndT1 = 0 To UBound(lEquipos)

            ' 2.	Generar lista de rivales.
            sVis = GetRivales(szTabla, lEquipos(iIndT1).Item("idEquipo"))

            ' Campos que queremos calcular
            '-----------------------------------------------------------------------------------------
            ' 26/03/12 En realidad aquí únicamente me interesa el número de partidos ganados como local
            ' y como visitante
            '-----------------------------------------------------------------------------------------
            CriterioCal = "SELECT ""PL"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResLoc),0) AS NGF, IFNULL(SUM(ResVis),0) AS NGC FROM Calendario"
            ' Each of the six branches is an aggregate with no GROUP BY, so it always returns
            ' exactly one row. COUNT gives 0 when nothing matches, and IFNULL turns the null SUMs
            ' into 0. The LV literal tags each row so the loop below can tell them apart.
            CriterioCal += " WHERE idCompe = " & Trim$(DatosGenerales.strCompe.idCompe)
            CriterioCal += " AND idLoc = " & Trim$(lEquipos(iIndT1).Item("idEquipo"))
            ' Adds the phase filter chosen before the loop; the same text is reused in all six
            ' branches.
            CriterioCal += sNombreCampos
            ' Las jornadas.
            CriterioCal += " AND Jornada >= " & Trim(DatosGenerales.strClf.iJorIni)
            ' The matchday range is inclusive at both ends, from iJorIni to iJorFin.
            CriterioCal += " AND Jornada <= " & Trim(DatosGenerales.strClf.iJorFin)
            ' Sus rivales
            CriterioCal += " AND idVis IN(" & sVis & ")"

            ' A final classification counts only matches with idEstado 7. Otherwise any state from
            ' 1 to 7 is accepted, so state 0 is always left out.
            If DatosGenerales.Datos_Param.iClfFin = TipoClf_Select.Clasificacion_Fin Then
                CriterioCal += " AND idEstado = 7"
            Else
                CriterioCal += " AND idEstado > 0"
                CriterioCal += " AND idEstado <= 7"
            End If

            ' PL branch: the team plays at home, restricted to rivals in sVis, and the away side
            ' scored more, so these are home defeats. NGF is the team's own home goals.
            CriterioCal += " AND ResLoc < ResVis"
            CriterioCal += " UNION ALL "
            ' PV branch: the team is the visitor and the home side scored more. NGF sums ResVis,
            ' so goals are always from the team's point of view.
            CriterioCal += "SELECT ""PV"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResVis),0) AS NGF, IFNULL(SUM(ResLoc),0) AS NGC FROM Calendario"
            CriterioCal += " WHERE idCompe = " & Trim$(DatosGenerales.strCompe.idCompe)
            CriterioCal += " AND idVis = " & Trim$(lEquipos(iIndT1).Item("idEquipo"))
            CriterioCal += sNombreCampos
            ' Las jornadas.
            CriterioCal += " AND Jornada >= " & Trim(DatosGenerales.strClf.iJorIni)
            CriterioCal += " AND Jornada <= " & Trim(DatosGenerales.strClf.iJorFin)
            ' Sus rivales
            CriterioCal += " AND idLoc IN(" & sVis & ")"

            If DatosGenerales.Datos_Param.iClfFin = TipoClf_Select.Clasificacion_Fin Then
                CriterioCal += " AND idEstado = 7"
            Else
                CriterioCal += " AND idEstado > 0"
                CriterioCal += " AND idEstado <= 7"
            End If

            CriterioCal += " AND ResLoc > ResVis"

            CriterioCal += " UNION All "
            ' GL branch: home matches where ResLoc > ResVis, meaning the team won at home.
            CriterioCal += "SELECT ""GL"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResLoc),0) AS NGF, IFNULL(SUM(ResVis),0) AS NGC FROM Calendario"
            CriterioCal += " WHERE idCompe = " & Trim$(DatosGenerales.strCompe.idCompe)
            CriterioCal += " AND idLoc = " & Trim$(lEquipos(iIndT1).Item("idEquipo"))
            CriterioCal += sNombreCampos
            ' Las jornadas.
            CriterioCal += " AND Jornada >= " & Trim(DatosGenerales.strClf.iJorIni)
            CriterioCal += " AND Jornada <= " & Trim(DatosGenerales.strClf.iJorFin)
            ' Sus rivales
            CriterioCal += " AND idVis IN(" & sVis & ")"

            If DatosGenerales.Datos_Param.iClfFin = TipoClf_Select.Clasificacion_Fin Then
                CriterioCal += " AND idEstado = 7"
            Else
                CriterioCal += " AND idEstado > 0"
                CriterioCal += " AND idEstado <= 7"
            End If

            CriterioCal += " AND ResLoc > ResVis"
            CriterioCal += " UNION ALL "
            ' GV branch: away matches where ResLoc < ResVis, meaning the team won away.
            CriterioCal += "SELECT ""GV"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResVis),0) AS NGF, IFNULL(SUM(ResLoc),0) AS NGC FROM Calendario"
            CriterioCal += " WHERE idCompe = " & Trim$(DatosGenerales.strCompe.idCompe)
            CriterioCal += " AND idVis = " & Trim$(lEquipos(iIndT1).Item("idEquipo"))
            CriterioCal += sNombreCampos
            ' Las jornadas.
            CriterioCal += " AND Jornada >= " & Trim(DatosGenerales.strClf.iJorIni)
            CriterioCal += " AND Jornada <= " & Trim(DatosGenerales.strClf.iJorFin)
            ' Sus rivales
            CriterioCal += " AND idLoc IN(" & sVis & ")"

            If DatosGenerales.Datos_Param.iClfFin = TipoClf_Select.Clasificacion_Fin Then
                CriterioCal += " AND idEstado = 7"
            Else
                CriterioCal += " AND idEstado > 0"
                CriterioCal += " AND idEstado <= 7"
            End If

            CriterioCal += " AND ResLoc < ResVis"

            CriterioCal += " UNION ALL "
            ' EL branch: home matches with equal scores.
            CriterioCal += "SELECT ""EL"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResLoc),0) AS NGF, IFNULL(SUM(ResVis),0) AS NGC FROM Calendario"
            CriterioCal += " WHERE idCompe = " & Trim$(DatosGenerales.strCompe.idCompe)
            CriterioCal += " AND idLoc = " & Trim$(lEquipos(iIndT1).Item("idEquipo"))
            CriterioCal += sNombreCampos
            ' Las jornadas.
            CriterioCal += " AND Jornada >= " & Trim(DatosGenerales.strClf.iJorIni)
            CriterioCal += " AND Jornada <= " & Trim(DatosGenerales.strClf.iJorFin)
            ' Sus rivales
            CriterioCal += " AND idVis IN(" & sVis & ")"

            If DatosGenerales.Datos_Param.iClfFin = TipoClf_Select.Clasificacion_Fin Then
                CriterioCal += " AND idEstado = 7"
            Else
                CriterioCal += " AND idEstado > 0"
                CriterioCal += " AND idEstado <= 7"
            End If

            CriterioCal += " AND ResLoc = ResVis"

            CriterioCal += " UNION ALL "
            ' EV branch: away matches with equal scores. NGF and NGC are equal here, taken from
            ' each side's column.
            CriterioCal += "SELECT ""EV"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResVis),0) AS NGF, IFNULL(SUM(ResLoc),0) AS NGC FROM Calendario"
            CriterioCal += " WHERE idCompe = " & Trim$(DatosGenerales.strCompe.idCompe)
            CriterioCal += " AND idVis = " & Trim$(lEquipos(iIndT1).Item("idEquipo"))
            CriterioCal += sNombreCampos
            ' Las jornadas.
            CriterioCal += " AND Jornada >= " & Trim(DatosGenerales.strClf.iJorIni)
            CriterioCal += " AND Jornada <= " & Trim(DatosGenerales.strClf.iJorFin)
            ' Sus rivales
            CriterioCal += " AND idLoc IN(" & sVis & ")"

            If DatosGenerales.Datos_Param.iClfFin = TipoClf_Select.Clasificacion_Fin Then
                CriterioCal += " AND idEstado = 7"
            Else
                CriterioCal += " AND idEstado > 0"
                CriterioCal += " AND idEstado <= 7"
            End If

            CriterioCal += " AND ResLoc = ResVis"
            Try
                dtLiguillaCalc = New DataTable
                ' The adapter runs on the shared DatosGenerales.odbcMySQL connection and fills a
                ' fresh table for each team.
                oAdapEquipos = New OdbcDataAdapter(CriterioCal, DatosGenerales.odbcMySQL)
                oAdapEquipos.Fill(dtLiguillaCalc)
                oAdapEquipos.Dispose()
            Catch ex As Exception
                ' On a query error the function returns at once with 0. Teams processed earlier
                ' keep their added values, and later teams are left untouched.
                WriteLog(ex.ToString)
                If oAdapEquipos IsNot Nothing Then oAdapEquipos.Dispose()
                Exit Function
            End Try
            oAdapEquipos = Nothing
            ' Values are added onto whatever the row already holds; nothing is reset to zero here.
            ' Columns ending in C collect the home-side figures and columns ending in F the
            ' away-side figures, while PG, PE, PP, GF, GC and Puntos get both.
            For iIndJ = 0 To dtLiguillaCalc.Rows.Count - 1
                ' PJ receives the NPJ of all six rows. For example, 2 home wins, 1 away draw and 1
                ' away loss add 4.
                lEquipos(iIndT1).Item("PJ") = lEquipos(iIndT1).Item("PJ") + dtLiguillaCalc.Rows(iIndJ)("NPJ")

                sLV = Trim(dtLiguillaCalc.Rows(iIndJ)("LV"))
                ' Si es el local, los cambios afectarán solamente a las casilla del local y si es el
                ' visitante solamente a las del visitante.
                If sLV = "GL" Then
                    ' Si es el local 
                    ' Para cada partido

                    lEquipos(iIndT1).Item("PJC") = lEquipos(iIndT1).Item("PJC") + dtLiguillaCalc.Rows(iIndJ)("NPJ")
                    ' Example: home wins of 2-1 and 3-0 give NPJ 2, NGF 5 and NGC 1. PG and PGC
                    ' rise by 2, and GF by 5.
                    lEquipos(iIndT1).Item("PG") = lEquipos(iIndT1).Item("PG") + dtLiguillaCalc.Rows(iIndJ)("NPJ")
                    lEquipos(iIndT1).Item("PGC") = lEquipos(iIndT1).Item("PGC") + dtLiguillaCalc.Rows(iIndJ)("NPJ")
                    ' Points are the match count times the configured points for a win, so with
                    ' pGanar = 3 and NPJ 2 this adds 6.
                    lEquipos(iIndT1).Item("Puntos") = lEquipos(iIndT1).Item("Puntos") + (dtLiguillaCalc.Rows(iIndJ)("NPJ") * DatosGenerales.strClf.pGanar)
                    lEquipos(iIndT1).Item("PuntosC") = lEquipos(iIndT1).Item("PuntosC") + (dtLiguillaCalc.Rows(iIndJ)("NPJ") * DatosGenerales.strClf.pGanar)
                    ' Goles
                    lEquipos(iIndT1).Item("GF") = lEquipos(iIndT1).Item("GF") + dtLiguillaCalc.Rows(iIndJ)("NGF")
                    lEquipos(iIndT1).Item("GFC") = lEquipos(iIndT1).Item("GFC") + dtLiguillaCalc.Rows(iIndJ)("NGF")

                    lEquipos(iIndT1).Item("GC") = lEquipos(iIndT1).Item("GC") + dtLiguillaCalc.Rows(iIndJ)("NGC")
                    lEquipos(iIndT1).Item("GCC") = lEquipos(iIndT1).Item("GCC") + dtLiguillaCalc.Rows(iIndJ)("NGC")
                ElseIf sLV = "GV" Then
                    ' Away wins feed the F columns instead of the C columns.
                    lEquipos(iIndT1).Item("PJF") = lEquipos(iIndT1).Item("PJF") + dtLiguillaCalc.Rows(iIndJ)("NPJ")
                    lEquipos(iIndT1).Item("PG") = lEquipos(iIndT1).Item("PG") + dtLiguillaCalc.Rows(iIndJ)("NPJ")
                    lEquipos(iIndT1).Item("PGF") = lEquipos(iIndT1).Item("PGF") + dtLiguillaCalc.Rows(iIndJ)("NPJ")
                    lEquipos(iIndT1).Item("Puntos") = lEquipos(iIndT1).Item("Puntos") + (dtLiguillaCalc.Rows(iIndJ)("NPJ") * DatosGenerales.strClf.pGanar)
                    lEquipos(iIndT1).Item("PuntosF") = lEquipos(iIndT1).Item("PuntosF") + (dtLiguillaCalc.Rows(iIndJ)("NPJ") * DatosGenerales.strClf.pGanar)
                    ' Goles
                    lEquipos(iIndT1).Item("GF") = lEquipos(iIndT1).Item("GF") + dtLiguillaCalc.Rows(iIndJ)("NGF")
                    lEquipos(iIndT1).Item("GFF") = lEquipos(iIndT1).Item("GFF") + dtLiguillaCalc.Rows(iIndJ)("NGF")
                    lEquipos(iIndT1).Item("GC") = lEquipos(iIndT1).Item("GC") + dtLiguillaCalc.Rows(iIndJ)("NGC")
                    lEquipos(iIndT1).Item("GCF") = lEquipos(iIndT1).Item("GCF") + dtLiguillaCalc.Rows(iIndJ)("NGC")
                ElseIf sLV = "PL" Then
                    ' Si también hubiese derrotas las sumaría aquí.
                    lEquipos(iIndT1).Item("PJC") = lEquipos(iIndT1).Item("PJC") + dtLiguillaCalc.Rows(iIndJ)("NPJ")

                    ' Home defeats increase PP and PPC.
                    lEquipos(iIndT1).Item("PP") = lEquipos(iIndT1).Item("PP") + dtLiguillaCalc.Rows(iIndJ)("NPJ")
                    lEquipos(iIndT1).Item("PPC") = lEquipos(iIndT1).Item("PPC") + dtLiguillaCalc.Rows(iIndJ)("NPJ")

                    ' Defeats add NPJ × pPerder, which adds nothing when pPerder is 0.
                    lEquipos(iIndT1).Item("Puntos") = lEquipos(iIndT1).Item("Puntos") + (dtLiguillaCalc.Rows(iIndJ)("NPJ") * DatosGenerales.strClf.pPerder)
                    lEquipos(iIndT1).Item("PuntosC") = lEquipos(iIndT1).Item("PuntosC") + (dtLiguillaCalc.Rows(iIndJ)("NPJ") * DatosGenerales.strClf.pPerder)

                    ' Goles
                    lEquipos(iIndT1).Item("GF") = lEquipos(iIndT1).Item("GF") + dtLiguillaCalc.Rows(iIndJ)("NGF")
                    lEquipos(iIndT1).Item("GFC") = lEquipos(iIndT1).Item("GFC") + dtLiguillaCalc.Rows(iIndJ)("NGF")
                    lEquipos(iIndT1).Item("GC") = lEquipos(iIndT1).Item("GC") + dtLiguillaCalc.Rows(iIndJ)("NGC")
                    lEquipos(iIndT1).Item("GCC") = lEquipos(iIndT1).Item("GCC") + dtLiguillaCalc.Rows(iIndJ)("NGC")
                ElseIf sLV = "PV" Then
                    ' Away defeats update the F-side counters and the shared PP, Puntos, GF and GC
                    ' totals.
                    lEquipos(iIndT1).Item("PJF") = lEquipos(iIndT1).Item("PJF") + dtLiguillaCalc.Rows(iIndJ)("NPJ")

                    lEquipos(iIndT1).Item("PP") = lEquipos(iIndT1).Item("PP") + dtLiguillaCalc.Rows(iIndJ)("NPJ")
                    lEquipos(iIndT1).Item("PPF") = lEquipos(iIndT1).Item("PPF") + dtLiguillaCalc.Rows(iIndJ)("NPJ")
                    lEquipos(iIndT1).Item("Puntos") = lEquipos(iIndT1).Item("Puntos") + (dtLiguillaCalc.Rows(iIndJ)("NPJ") * DatosGenerales.strClf.pPerder)
                    lEquipos(iIndT1).Item("PuntosF") = lEquipos(iIndT1).Item("PuntosF") + (dtLiguillaCalc.Rows(iIndJ)("NPJ") * DatosGenerales.strClf.pPerder)
                    ' Goles
                    lEquipos(iIndT1).Item("GF") = lEquipos(iIndT1).Item("GF") + dtLiguillaCalc.Rows(iIndJ)("NGF")
                    lEquipos(iIndT1).Item("GFF") = lEquipos(iIndT1).Item("GFF") + dtLiguillaCalc.Rows(iIndJ)("NGF")
                    lEquipos(iIndT1).Item("GC") = lEquipos(iIndT1).Item("GC") + dtLiguillaCalc.Rows(iIndJ)("NGC")
                    lEquipos(iIndT1).Item("GCF") = lEquipos(iIndT1).Item("GCF") + dtLiguillaCalc.Rows(iIndJ)("NGC")
                ElseIf sLV = "EL" Then

                    ' Home draws increase PE and PEC along with the home match count.
                    lEquipos(iIndT1).Item("PJC") = lEquipos(iIndT1).Item("PJC") + dtLiguillaCalc.Rows(iIndJ)("NPJ")

                    lEquipos(iIndT1).Item("PE") = lEquipos(iIndT1).Item("PE") + dtLiguillaCalc.Rows(iIndJ)("NPJ")
                    lEquipos(iIndT1).Item("PEC") = lEquipos(iIndT1).Item("PEC") + dtLiguillaCalc.Rows(iIndJ)("NPJ")
                    ' Draw points are NPJ × pEmpatar.
                    lEquipos(iIndT1).Item("Puntos") = lEquipos(iIndT1).Item("Puntos") + (dtLiguillaCalc.Rows(iIndJ)("NPJ") * DatosGenerales.strClf.pEmpatar)
                    lEquipos(iIndT1).Item("PuntosC") = lEquipos(iIndT1).Item("PuntosC") + (dtLiguillaCalc.Rows(iIndJ)("NPJ") * DatosGenerales.strClf.pEmpatar)
                    ' Goles
                    lEquipos(iIndT1).Item("GF") = lEquipos(iIndT1).Item("GF") + dtLiguillaCalc.Rows(iIndJ)("NGF")
                    lEquipos(iIndT1).Item("GFC") = lEquipos(iIndT1).Item("GFC") + dtLiguillaCalc.Rows(iIndJ)("NGF")
                    lEquipos(iIndT1).Item("GC") = lEquipos(iIndT1).Item("GC") + dtLiguillaCalc.Rows(iIndJ)("NGC")
                    lEquipos(iIndT1).Item("GCC") = lEquipos(iIndT1).Item("GCC") + dtLiguillaCalc.Rows(iIndJ)("NGC")
                ElseIf sLV = "EV" Then
                    ' Away draws feed PE and PEF.
                    lEquipos(iIndT1).Item("PJF") = lEquipos(iIndT1).Item("PJF") + dtLiguillaCalc.Rows(iIndJ)("NPJ")

                    lEquipos(iIndT1).Item("PE") = lEquipos(iIndT1).Item("PE") + dtLiguillaCalc.Rows(iIndJ)("NPJ")
                    lEquipos(iIndT1).Item("PEF") = lEquipos(iIndT1).Item("PEF") + dtLiguillaCalc.Rows(iIndJ)("NPJ")

                    lEquipos(iIndT1).Item("Puntos") = lEquipos(iIndT1).Item("Puntos") + (dtLiguillaCalc.Rows(iIndJ)("NPJ") * DatosGenerales.strClf.pEmpatar)
                    lEquipos(iIndT1).Item("PuntosF") = lEquipos(iIndT1).Item("PuntosF") + (dtLiguillaCalc.Rows(iIndJ)("NPJ") * DatosGenerales.strClf.pEmpatar)
                    ' Goles
                    lEquipos(iIndT1).Item("GF") = lEquipos(iIndT1).Item("GF") + dtLiguillaCalc.Rows(iIndJ)("NGF")
                    lEquipos(iIndT1).Item("GFF") = lEquipos(iIndT1).Item("GFF") + dtLiguillaCalc.Rows(iIndJ)("NGF")
                    lEquipos(iIndT1).Item("GC") = lEquipos(iIndT1).Item("GC") + dtLiguillaCalc.Rows(iIndJ)("NGC")
                    lEquipos(iIndT1).Item("GCF") = lEquipos(iIndT1).Item("GCF") + dtLiguillaCalc.Rows(iIndJ)("NGC")
                End If
            Next

            ' Anulo la tabla por lo que querré no gastar memoria innecesaria.
            dtLiguillaCalc = Nothing

            ' The values left in iGF and iGC by GetGolesTotales overwrite GTF and GTC rather than
            ' being added to them.
            GetGolesTotales(lEquipos(iIndT1).Item("idEquipo"), iGF, iGC)
            lEquipos(iIndT1).Item("GTF") = iGF
            lEquipos(iIndT1).Item("GTC") = iGC

        Next
        '-----------------------------------------------------------------------------------------
        ' Ya tengo las clasificaciones calculadas bien; ahora debo imponer el criterio de
        ' orden y generar la columna puesto, lo que no tiene por qué ser una operación trivial.
        '-----------------------------------------------------------------------------------------
        ' Mod: 18/10/12 Esto no es así o no debe serlo mientras exista el campo GF_GC porque
        ' siempre pueden el GF_GC_F y GF_GC_C. Bueno tengo ahordenar en base a ellos.
        '-----------------------------------------------------------------------------------------
        For Each drEquipos In TablaEquipos.Rows
            ' This runs over every row of the table, not only the rows of the current competition.
            ' Example: GF 7 and GC 4 give GF_GC 3.
            drEquipos.Item("GF_GC") = drEquipos.Item("GF") - drEquipos.Item("GC")
        Next

        ' Los goles encajados y marcados están bien ¿Y los goles en juego están bien?
        ' Supongo que es igual. Me falla el cálculo total.
        ' Ahora bien ¿Quiere decir eso que los goles en total son independientes de la fase?
        ' Bueno, yo diría que no, por lo que habrá discrepancias.
        For Each drEquipos In TablaEquipos.Rows
            ' GTF_GTC is computed the same way from the totals set above, and is used only by the
            ' default sort order.
            drEquipos.Item("GTF_GTC") = drEquipos.Item("GTF") - drEquipos.Item("GTC")
        Next
        ' bContinuar stays True except for the two classification types that clear it below, and
        ' it controls whether another pass may be triggered.
        bContinuar = True


        ' Recupero el criterio de orden
        Criterio = "idCompe = " & Trim$(DatosGenerales.strCompe.idCompe)

        Select Case DatosGenerales.strClf.iTipoClf

            ' These types rank by points, then goal difference, goals for, total goals for, and
            ' finally idEquipo, so a full tie still gets a fixed order.
            Case TiposLiguilla.tpoLig_6_Equipos,
                            TiposLiguilla.tpoLig_16_19_Equipos,
                            TiposLiguilla.tpoLig_16_19_Equipos_Mini_Liga,
                            TiposLiguilla.tpoLig_PlayOff, TiposLiguilla.tpoLigMad_PlayOff

                sOrden = "Puntos DESC , GF_GC DESC , GF DESC,  GTF DESC,  idEquipo"
            Case TiposLiguilla.tpoLig_Todos_Contra_Todos_SoloCruces_de_Ida

                sOrden = "Puntos DESC , GF_GC DESC , GF DESC,  GTF DESC,  idEquipo"
                ' Clearing the flag here makes this type eligible for another pass at the end.
                bContinuar = False

            Case TiposLiguilla.tpoLig_Mini_Liga_Titulo

                sOrden = "Puntos DESC , GF_GC DESC , GF DESC,  GTF DESC,  idEquipo"
                bContinuar = False
                ' No hago la comprobación de si ha finalizado el cálculo porque no tengo
                ' ni la más remota idea de como van a comportarse los desempaates en esta
                ' competición.

            Case Else

                ' The default order uses away goals (GFF) and then the total goal difference
                ' before total goals for.
                sOrden = "Puntos DESC , GF_GC DESC , GFF DESC, GTF_GTC DESC, GTF DESC,  idEquipo"

        End Select


        ' Y ordeno la tabla con dicho criterio
        lEquipos = TablaEquipos.Select(Criterio, sOrden)
        ' Positions start at 1 and follow the sorted order, so tied rows still get distinct
        ' consecutive positions.
        iIndT1 = 1
        For iIndE1 = 0 To UBound(lEquipos)
            lEquipos(iIndE1).Item("Puesto") = iIndT1
            iIndT1 = iIndT1 + 1
        Next

        ' Both operands are always evaluated because And does not short-circuit. Another pass
        ' through ClasificacionGolAverageSelecciones happens only when the check reports the
        ' tie-break is unfinished and bContinuar was cleared, which applies only to the two types
        ' above.
        If Not CheckIfFinCalculoDesempates(szTabla) And Not bContinuar Then
            ' Hay que volver a invocar el cálculo recursivo.
            ClasificacionGolAverageSelecciones(szTabla, IndiceRecursividad)
        End If

        ' Ya hemos acabado
        DeshacerEmpateSelecciones = 0
        Exit Function

    End Function
    ''' <summary>
    ''' Returns the smallest CodFase in Calendario that is greater than idFaseActual for the
    ''' competition. It returns 0 when there is none or when the query fails, because the Int16
    ''' result is never assigned on those paths.
    ''' </summary>
    Public Function GetFaseAnterior(ByVal idCompe As Integer, ByVal idFaseActual As Int16) As Int16
        ' ---------------------------------------------------------------------------------------
        ' Procedure	: GetFaseAnterior
        ' DateTime	: 21/02/2012 13:05
        ' Purpose	: Lee la siguiente fase a la idFaseActual
        ' IMPORTANTE  : Si no hay datos devuelve 0.
        ' ---------------------------------------------------------------------------------------
        Dim oAdapter As OdbcDataAdapter
        Dim dtDatosCalendario As DataTable
        Dim Criterio As String

        ' Example: with phases 1, 2 and 3 in the calendar and idFaseActual = 1, the query returns
        ' rows 2 and 3 in ascending order.
        Criterio = "SELECT DISTINCT CodFase FROM Calendario WHERE idCompe = " & Trim(idCompe)
        Criterio += " AND CodFase > " & Trim(idFaseActual)
        Criterio += " ORDER BY CodFase"

        oAdapter = New OdbcDataAdapter(Criterio, DatosGenerales.odbcMySQL)
        dtDatosCalendario = New DataTable

        Try
            oAdapter.Fill(dtDatosCalendario)
            oAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            oAdapter.Dispose()
            ' Leaving here skips every assignment, so the caller receives the default value 0.
            Exit Function
        End Try
        oAdapter = Nothing
        Try
            ' Podría pasar que no hay partidos y serían todos 0 pero establecido.
            If dtDatosCalendario.Rows.Count > 0 Then
                ' Because of the ORDER BY, the first row is the next phase above the current one.
                GetFaseAnterior = dtDatosCalendario.Rows(0).Item("CodFase")
            Else
                ' With no later phase, 0 is returned; callers must treat 0 as "none".
                GetFaseAnterior = 0
            End If
            ' Me aseguro de que el array se destruye.
            dtDatosCalendario = Nothing
        Catch ex As Exception

        End Try

    End Function

End Module
