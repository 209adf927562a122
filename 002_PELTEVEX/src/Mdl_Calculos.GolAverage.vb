' Breaks ties in a standings table for the current competition using head-to-head results. Rows
' are walked in group and position order; for each, a helper builds a filter for the teams tied
' with it, and any matches are copied with it into a scratch standings table. When those teams
' have all played each other, the tie is broken one nesting level deeper and the new order is
' written back from the first team's position.
Option Strict Off
Option Explicit On

Imports System.Data
Imports Mod_Comunes

Partial Module Mdl_Calculos

    Public Function ClasificacionGolAverage(ByVal szTabla As String, _
                                            ByVal IndiceRecursividad As Integer) As Integer
        Dim I As Int16, iPunto As Int16
        Dim LoTengoQueJugar() As DataRow
        Dim LoTengoQueJugarSubGrupo() As DataRow
        Dim szSelect As String
        Dim szOrderBy As String
        Dim szTablaTmp As String
        Dim rowTmp As DataRow
        Dim J As Int16
        Dim Tabla As DataTable
        Dim TablaTmp As DataTable

        Tabla = Mdl_Dataset.DsClasificacion.Tables(szTabla)
        szSelect = "idCompe = " & Trim(DatosGenerales.strCompe.idCompe)
        szOrderBy = "Grupo, Puesto"

        LoTengoQueJugar = Tabla.Select(szSelect, szOrderBy)
        ' An empty selection gives UBound of -1, so the loop body never runs.
        For I = 0 To UBound(LoTengoQueJugar)
            ' Cleared on every pass so an ordering built for the previous team does not carry into
            ' the next tie query.
            szOrderBy = ""
            szSelect = GetSentenciaSqlDeEmpate(szTabla, _
                                               LoTengoQueJugar(I), _
                                               szOrderBy)

            LoTengoQueJugarSubGrupo = Tabla.Select(szSelect, szOrderBy)
            If LoTengoQueJugarSubGrupo.Count > 0 Then

                ' Mas de 1 equipo
                szTablaTmp = "ClasificacionTmp" & Trim(IndiceRecursividad + 1)
                Mdl_Dataset.CrearTablaCLF(Mdl_Dataset.DsClasificacion, szTablaTmp)
                TablaTmp = Mdl_Dataset.DsClasificacion.Tables(szTablaTmp)

                ' Removes rows left over from an earlier tie handled at the same level.
                TablaTmp.Clear()
                ' Primer rowTmp
                rowTmp = TablaTmp.NewRow()
                ' Inicializar a 0 las columnas numericas
                Mdl_Dataset.InicializarRow(rowTmp)

                rowTmp("idCompe") = DatosGenerales.strCompe.idCompe
                rowTmp("idEquipo") = LoTengoQueJugar(I)("idEquipo")
                TablaTmp.Rows.Add(rowTmp)

                ' The first team's position is the base from which the tied teams are re-ranked.
                iPunto = LoTengoQueJugar(I)("Puesto")
                ' El resto 
                For J = 0 To UBound(LoTengoQueJugarSubGrupo)
                    rowTmp = TablaTmp.NewRow()
                    ' Inicializar a 0 las columnas numericas
                    Mdl_Dataset.InicializarRow(rowTmp)

                    rowTmp("idCompe") = DatosGenerales.strCompe.idCompe
                    rowTmp("idEquipo") = LoTengoQueJugarSubGrupo(J)("idEquipo")
                    TablaTmp.Rows.Add(rowTmp)
                    ' Advances the outer index once per tied team, so the outer loop skips that
                    ' many rows instead of handling the group again.
                    I = I + 1
                Next
                ' The head-to-head rule applies only when every tied team has played the others;
                ' otherwise positions stay as they are.
                If CheckIfHanJugadoTodosContraTodos(szTablaTmp) Then
                    DeshacerEmpate(szTablaTmp, IndiceRecursividad + 1)
                    ActualizarPuestosEquiposEmpatados(szTabla, szTablaTmp, iPunto)
                End If
            End If
        Next

        Exit Function

    End Function

End Module
