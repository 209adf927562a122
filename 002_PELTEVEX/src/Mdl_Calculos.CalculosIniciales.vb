Partial Module Mdl_Calculos

#Region "Calculos iniciales clf"

    ''' <summary>
    ''' Builds one competition's standings in the szTabla table. Each team row gets played, won,
    ''' drawn and lost counts (home and away), goals and points, minus any sanction points. Returns
    ''' 0 on success. Returns -10000 if a query fails or any other exception occurs; rows already
    ''' processed keep their totals.
    ''' </summary>
    Public Function Clf_CalculosGenerales(szTabla As String, iCodFase As Short, iJorInicial As Short, iJorFinal As Short) As Integer
        '-----------------------------------------------------------------------
        ' PROPOSITO: Clf_CalculosGeneralesRM.
        '
        ' SALIDA: Devuelve 0 si ha ido bien o < 0 si ha habido algún error.
        '-----------------------------------------------------------------------
        Dim i As Integer
        Dim sIdLocal As String
        Dim sIdVisit As String
        Dim odbcDataAdapter1 As Odbc.OdbcDataAdapter
        Dim strSQL As String
        Dim tblLV As DataTable
        Dim tblLV_Local As DataTable
        Dim drwClasifX() As DataRow
        Dim sNombreTabla As String

        tblLV_Local = DsClasificacion.Tables(szTabla)

        '==== Obtener NOMBRE de la TABLA a Calcular =================================
        If (DatosGenerales.strCompe.idTipoCompe = 11) Then
            ' Every query below takes its table and team-id column names from these three
            ' variables. The chosen table must contain the columns named in sIdLocal and sIdVisit.
            sNombreTabla = "CalendarioDavis"
            sIdLocal = "idLoc"
            sIdVisit = "idVis"
        Else
            sNombreTabla = "Calendario"

            ' Only these sport ids with Division 2 read the team from idEquipoLoc / idEquipoVis.
            ' Every other case uses idLoc / idVis.
            If DatosGenerales.strCompe.idDeporte = 112 OrElse DatosGenerales.strCompe.idDeporte = 212 OrElse DatosGenerales.strCompe.idDeporte = 12 Then
                If DatosGenerales.strCompe.Division = 2 Then
                    sIdLocal = "idEquipoLoc"
                    sIdVisit = "idEquipoVis"
                Else
                    sIdLocal = "idLoc"
                    sIdVisit = "idVis"
                End If
            Else
                sIdLocal = "idLoc"
                sIdVisit = "idVis"
            End If
        End If

        Clf_CalculosGenerales = 0
        Try
            ' strSQL is first used as a DataTable.Select filter and is then reused for the SQL
            ' text.
            strSQL = "idCompe = " + Trim(CStr(DatosGenerales.strCompe.idCompe))
            ' DataTable.Select returns an empty array when no row matches, so UBound is -1 and the
            ' loop does not run. If szTabla is not in DsClasificacion, tblLV_Local is Nothing, and
            ' the outer Catch returns -10000.
            drwClasifX = tblLV_Local.Select(strSQL)

            For i = 0 To UBound(drwClasifX)
                '----- Ahora calculos el Partidos Jugados (x L/V) Ganados, Empatados y Perdidos y sus Goles
                ' y acumulamos en los campos PJ de la tabla "Tbl_Clasificaciones"

                Dim j As Integer

                ' ------- 1º Calcula los partidos jugados + goles y puntos de local / visitante -------------
                ' Cuando pierdo y juego en Local
                strSQL = "SELECT ""PL"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResLoc),0) AS NGF, IFNULL(SUM(ResVis),0) AS NGC FROM " + sNombreTabla
                ' The six SELECTs joined by UNION ALL are aggregates without GROUP BY, so each one
                ' always returns exactly one row. A branch with no matches gives NPJ 0 and,
                ' through IFNULL, goals 0, so tblLV always has six rows and an empty branch adds
                ' nothing.
                strSQL = strSQL + " WHERE idCompe = " + Trim(CStr(DatosGenerales.strCompe.idCompe))
                strSQL = strSQL + " AND " + sIdLocal + " = " + Trim(CStr(drwClasifX(i)!idEquipo))
                strSQL = strSQL + " AND CodFase = " + Trim(CStr(DatosGenerales.strClf.iCodFase))
                strSQL = strSQL + " AND Jornada >= " + Trim(CStr(DatosGenerales.strClf.iJorIni))
                strSQL = strSQL + " AND Jornada <= " + Trim(CStr(DatosGenerales.strClf.iJorFin))
                ' When iClfFin is 1, only idEstado 7 counts. Otherwise any idEstado from 1 to 7
                ' counts. The same filter is repeated in all six branches and must stay identical
                ' in each.
                If Datos_Param.iClfFin = 1 Then
                    'En este bloque se consideran los partidos terminados normales
                    strSQL = strSQL + " AND idEstado = 7"
                Else
                    'En este bloque se consideran los partidos terminados normales y con sanciones
                    strSQL = strSQL + " AND idEstado > 0"
                    strSQL = strSQL + " AND idEstado <= 7"
                End If
                ' Matches whose ResLoc or ResVis is NULL fail every <, > and = comparison in SQL.
                ' They are never counted as won, drawn or lost, nor as played.
                strSQL = strSQL + " AND ResLoc < ResVis"

                ' Cuando pierdo y juego en Visitante
                strSQL = strSQL + " UNION ALL "
                ' In the away branches NGF comes from ResVis and NGC from ResLoc. For example, an
                ' away win 1-3 gives a "GV" row with NGF 3 and NGC 1.
                strSQL = strSQL + "SELECT ""PV"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResVis),0) AS NGF, IFNULL(SUM(ResLoc),0) AS NGC FROM " + sNombreTabla
                strSQL = strSQL + " WHERE idCompe = " + Trim(CStr(DatosGenerales.strCompe.idCompe))
                strSQL = strSQL + " AND " + sIdVisit + " = " + Trim(CStr(drwClasifX(i)!idEquipo))
                strSQL = strSQL + " AND CodFase = " + Trim(CStr(DatosGenerales.strClf.iCodFase))
                strSQL = strSQL + " AND Jornada >= " + Trim(CStr(DatosGenerales.strClf.iJorIni))
                strSQL = strSQL + " AND Jornada <= " + Trim(CStr(DatosGenerales.strClf.iJorFin))
                If Datos_Param.iClfFin = 1 Then
                    'En este bloque se consideran los partidos terminados normales
                    strSQL = strSQL + " AND idEstado = 7"
                Else
                    'En este bloque se consideran los partidos terminados normales y con sanciones
                    strSQL = strSQL + " AND idEstado > 0"
                    strSQL = strSQL + " AND idEstado <= 7"
                End If
                ' For the away team a loss is ResLoc > ResVis, the reverse of the home condition.
                ' The same flip applies to the away-win branch.
                strSQL = strSQL + " AND ResLoc > ResVis"

                ' Cuando gano y juego en Local
                strSQL = strSQL + " UNION ALL "
                ' The literals in double quotes are string values in MySQL's default mode. They
                ' must match the Case labels below exactly, or that branch's figures are dropped
                ' without any error.
                strSQL = strSQL + "SELECT ""GL"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResLoc),0) AS NGF, IFNULL(SUM(ResVis),0) AS NGC FROM " + sNombreTabla
                strSQL = strSQL + " WHERE idCompe = " + Trim(CStr(DatosGenerales.strCompe.idCompe))
                strSQL = strSQL + " AND " + sIdLocal + " = " + Trim(CStr(drwClasifX(i)!idEquipo))
                strSQL = strSQL + " AND CodFase = " + Trim(CStr(DatosGenerales.strClf.iCodFase))
                strSQL = strSQL + " AND Jornada >= " + Trim(CStr(DatosGenerales.strClf.iJorIni))
                strSQL = strSQL + " AND Jornada <= " + Trim(CStr(DatosGenerales.strClf.iJorFin))
                If Datos_Param.iClfFin = 1 Then
                    'En este bloque se consideran los partidos terminados normales
                    strSQL = strSQL + " AND idEstado = 7"
                Else
                    'En este bloque se consideran los partidos terminados normales y con sanciones
                    strSQL = strSQL + " AND idEstado > 0"
                    strSQL = strSQL + " AND idEstado <= 7"
                End If
                strSQL = strSQL + " AND ResLoc > ResVis"

                ' Cuando gano y juego en Visitante
                strSQL = strSQL + " UNION ALL "
                strSQL = strSQL + "SELECT ""GV"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResVis),0) AS NGF, IFNULL(SUM(ResLoc),0) AS NGC FROM " + sNombreTabla
                strSQL = strSQL + " WHERE idCompe = " + Trim(CStr(DatosGenerales.strCompe.idCompe))
                strSQL = strSQL + " AND " + sIdVisit + " = " + Trim(CStr(drwClasifX(i)!idEquipo))
                strSQL = strSQL + " AND CodFase = " + Trim(CStr(DatosGenerales.strClf.iCodFase))
                strSQL = strSQL + " AND Jornada >= " + Trim(CStr(DatosGenerales.strClf.iJorIni))
                strSQL = strSQL + " AND Jornada <= " + Trim(CStr(DatosGenerales.strClf.iJorFin))
                If Datos_Param.iClfFin = 1 Then
                    'En este bloque se consideran los partidos terminados normales
                    strSQL = strSQL + " AND idEstado = 7"
                Else
                    'En este bloque se consideran los partidos terminados normales y con sanciones
                    strSQL = strSQL + " AND idEstado > 0"
                    strSQL = strSQL + " AND idEstado <= 7"
                End If
                strSQL = strSQL + " AND ResLoc < ResVis"

                ' Cuando empato y juego en Local
                strSQL = strSQL + " UNION ALL "
                strSQL = strSQL + "SELECT ""EL"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResLoc),0) AS NGF, IFNULL(SUM(ResVis),0) AS NGC FROM " + sNombreTabla
                strSQL = strSQL + " WHERE idCompe = " + Trim(CStr(DatosGenerales.strCompe.idCompe))
                strSQL = strSQL + " AND " + sIdLocal + " = " + Trim(CStr(drwClasifX(i)!idEquipo))
                strSQL = strSQL + " AND CodFase = " + Trim(CStr(DatosGenerales.strClf.iCodFase))
                strSQL = strSQL + " AND Jornada >= " + Trim(CStr(DatosGenerales.strClf.iJorIni))
                strSQL = strSQL + " AND Jornada <= " + Trim(CStr(DatosGenerales.strClf.iJorFin))
                If Datos_Param.iClfFin = 1 Then
                    'En este bloque se consideran los partidos terminados normales
                    strSQL = strSQL + " AND idEstado = 7"
                Else
                    'En este bloque se consideran los partidos terminados normales y con sanciones
                    strSQL = strSQL + " AND idEstado > 0"
                    strSQL = strSQL + " AND idEstado <= 7"
                End If
                strSQL = strSQL + " AND ResLoc = ResVis"

                ' Cuando empato y juego en Visitante
                strSQL = strSQL + " UNION ALL "
                strSQL = strSQL + "SELECT ""EV"" as LV, IFNULL(COUNT(*), 0) AS NPJ, IFNULL(SUM(ResVis),0) AS NGF, IFNULL(SUM(ResLoc),0) AS NGC FROM " + sNombreTabla
                strSQL = strSQL + " WHERE idCompe = " + Trim(CStr(DatosGenerales.strCompe.idCompe))
                strSQL = strSQL + " AND " + sIdVisit + " = " + Trim(CStr(drwClasifX(i)!idEquipo))
                strSQL = strSQL + " AND CodFase = " + Trim(CStr(DatosGenerales.strClf.iCodFase))
                strSQL = strSQL + " AND Jornada >= " + Trim(CStr(DatosGenerales.strClf.iJorIni))
                strSQL = strSQL + " AND Jornada <= " + Trim(CStr(DatosGenerales.strClf.iJorFin))
                If Datos_Param.iClfFin = 1 Then
                    'En este bloque se consideran los partidos terminados normales
                    strSQL = strSQL + " AND idEstado = 7"
                Else
                    'En este bloque se consideran los partidos terminados normales y con sanciones
                    strSQL = strSQL + " AND idEstado > 0"
                    strSQL = strSQL + " AND idEstado <= 7"
                End If
                strSQL = strSQL + " AND ResLoc = ResVis"

                ' Obtenemos la tabla con todos los datos
                Try
                    tblLV = New DataTable
                    odbcDataAdapter1 = New Odbc.OdbcDataAdapter(strSQL, odbcMySQL)
                    odbcDataAdapter1.Fill(tblLV)
                    odbcDataAdapter1.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Clf_CalculosGenerales = -10000
                    Exit Function
                End Try
                ' The adapter is disposed inside the Try; clearing the reference here keeps it
                ' from being reused for the next query.
                odbcDataAdapter1 = Nothing

                ' Con los datos obtenidos ahora buscamos los datos y los acumulamos en la tabla
                For j = 0 To (tblLV.Rows.Count - 1)
                    '- Partidos jugados totales
                    drwClasifX(i)!PJ += tblLV.Rows(j)!NPJ

                    ' Partidos Jugados por l/v, Ganados, Empatados y Perdidos y sus goles a favor y en contra por l/v
                    Select Case Trim(tblLV.Rows(j)!LV)
                        Case "GL" ' Cuando gano y juego en Local
                            drwClasifX(i)!PJC += tblLV.Rows(j)!NPJ  ' Partidos Jugados en Casa
                            drwClasifX(i)!PG += tblLV.Rows(j)!NPJ   ' Partidos Ganados
                            drwClasifX(i)!PGC += tblLV.Rows(j)!NPJ  ' Partidos Ganados en casa
                            drwClasifX(i)!Puntos += (tblLV.Rows(j)!NPJ * DatosGenerales.strClf.pGanar)   ' Puntos Conseguidos
                            drwClasifX(i)!PuntosC += (tblLV.Rows(j)!NPJ * DatosGenerales.strClf.pGanar)  ' Puntos Conseguidos en casa
                            drwClasifX(i)!GF += tblLV.Rows(j)!NGF   ' Goles a favor
                            drwClasifX(i)!GFC += tblLV.Rows(j)!NGF  ' Goles a favor en Casa
                            drwClasifX(i)!GC += tblLV.Rows(j)!NGC   ' Goles en contra
                            drwClasifX(i)!GCC += tblLV.Rows(j)!NGC  ' Goles en contra Casa
                        Case "GV" ' Cuando gano y juego en Visitante
                            drwClasifX(i)!PJF += tblLV.Rows(j)!NPJ  ' Partidos Jugados Fuera
                            drwClasifX(i)!PG += tblLV.Rows(j)!NPJ   ' Partidos Ganados
                            drwClasifX(i)!PGF += tblLV.Rows(j)!NPJ  ' Partidos Ganados Fuera
                            drwClasifX(i)!Puntos += (tblLV.Rows(j)!NPJ * DatosGenerales.strClf.pGanar)   ' Puntos Conseguidos
                            drwClasifX(i)!PuntosF += (tblLV.Rows(j)!NPJ * DatosGenerales.strClf.pGanar)  ' Puntos Conseguidos Fuera
                            drwClasifX(i)!GF += tblLV.Rows(j)!NGF   ' Goles a favor
                            drwClasifX(i)!GFF += tblLV.Rows(j)!NGF  ' Goles a favor Fuera
                            drwClasifX(i)!GC += tblLV.Rows(j)!NGC   ' Goles en contra
                            drwClasifX(i)!GCF += tblLV.Rows(j)!NGC  ' Goles en contra Fuera
                        Case "PL" ' Cuando pierdo y juego en Local
                            drwClasifX(i)!PJC += tblLV.Rows(j)!NPJ  ' Partidos Jugados en Casa
                            drwClasifX(i)!PP += tblLV.Rows(j)!NPJ   ' Partidos Perdidos
                            drwClasifX(i)!PPC += tblLV.Rows(j)!NPJ  ' Partidos Perdidos en casa
                            drwClasifX(i)!Puntos += (tblLV.Rows(j)!NPJ * DatosGenerales.strClf.pPerder)   ' Puntos Conseguidos
                            drwClasifX(i)!PuntosC += (tblLV.Rows(j)!NPJ * DatosGenerales.strClf.pPerder)  ' Puntos Conseguidos en casa
                            drwClasifX(i)!GF += tblLV.Rows(j)!NGF   ' Goles a favor
                            drwClasifX(i)!GFC += tblLV.Rows(j)!NGF  ' Goles a favor en Casa
                            drwClasifX(i)!GC += tblLV.Rows(j)!NGC   ' Goles en contra
                            drwClasifX(i)!GCC += tblLV.Rows(j)!NGC  ' Goles en contra Casa
                        Case "PV" ' Cuando pierdo y juego en Visitante
                            drwClasifX(i)!PJF += tblLV.Rows(j)!NPJ  ' Partidos Jugados Fuera
                            drwClasifX(i)!PP += tblLV.Rows(j)!NPJ   ' Partidos Perdidos
                            drwClasifX(i)!PPF += tblLV.Rows(j)!NPJ  ' Partidos Perdidos Fuera
                            drwClasifX(i)!Puntos += (tblLV.Rows(j)!NPJ * DatosGenerales.strClf.pPerder)   ' Puntos Conseguidos
                            drwClasifX(i)!PuntosF += (tblLV.Rows(j)!NPJ * DatosGenerales.strClf.pPerder)  ' Puntos Conseguidos Fuera
                            drwClasifX(i)!GF += tblLV.Rows(j)!NGF   ' Goles a favor
                            drwClasifX(i)!GFF += tblLV.Rows(j)!NGF  ' Goles a favor Fuera
                            drwClasifX(i)!GC += tblLV.Rows(j)!NGC   ' Goles en contra
                            drwClasifX(i)!GCF += tblLV.Rows(j)!NGC  ' Goles en contra Fuera
                        Case "EL" ' Cuando empato y juego en Local
                            drwClasifX(i)!PJC += tblLV.Rows(j)!NPJ  ' Partidos Jugados en Casa
                            drwClasifX(i)!PE += tblLV.Rows(j)!NPJ   ' Partidos Empatados
                            drwClasifX(i)!PEC += tblLV.Rows(j)!NPJ  ' Partidos Empatados en casa
                            drwClasifX(i)!Puntos += (tblLV.Rows(j)!NPJ * DatosGenerales.strClf.pEmpatar)   ' Puntos Conseguidos
                            drwClasifX(i)!PuntosC += (tblLV.Rows(j)!NPJ * DatosGenerales.strClf.pEmpatar)  ' Puntos Conseguidos en casa
                            drwClasifX(i)!GF += tblLV.Rows(j)!NGF   ' Goles a favor
                            drwClasifX(i)!GFC += tblLV.Rows(j)!NGF  ' Goles a favor en Casa
                            drwClasifX(i)!GC += tblLV.Rows(j)!NGC   ' Goles en contra
                            drwClasifX(i)!GCC += tblLV.Rows(j)!NGC  ' Goles en contra Casa
                        Case "EV" ' Cuando empato y juego en Visitante
                            drwClasifX(i)!PJF += tblLV.Rows(j)!NPJ  ' Partidos Jugados Fuera
                            drwClasifX(i)!PE += tblLV.Rows(j)!NPJ   ' Partidos Empatados
                            drwClasifX(i)!PEF += tblLV.Rows(j)!NPJ  ' Partidos empatados Fuera
                            drwClasifX(i)!Puntos += (tblLV.Rows(j)!NPJ * DatosGenerales.strClf.pEmpatar)   ' Puntos Conseguidos
                            drwClasifX(i)!PuntosF += (tblLV.Rows(j)!NPJ * DatosGenerales.strClf.pEmpatar)  ' Puntos Conseguidos fuera
                            drwClasifX(i)!GF += tblLV.Rows(j)!NGF   ' Goles a favor
                            drwClasifX(i)!GFF += tblLV.Rows(j)!NGF  ' Goles a favor Fuera
                            drwClasifX(i)!GC += tblLV.Rows(j)!NGC   ' Goles en contra
                            drwClasifX(i)!GCF += tblLV.Rows(j)!NGC  ' Goles en contra Fuera
                    End Select
                Next
                tblLV = Nothing

                '--- Obtenemos los Partidos sin terminar
                Try
                    ' The unfinished-match flag is only computed when iClfFin is 0. With iClfFin
                    ' 1, PST is left as it was.
                    If (Datos_Param.iClfFin = 0) Then
                        strSQL = "SELECT  IFNULL(COUNT(*), 0) AS NPST FROM " + sNombreTabla
                        strSQL = strSQL + " WHERE idCompe = " + Trim(CStr(DatosGenerales.strCompe.idCompe))
                        strSQL = strSQL + " AND CodFase = " + Trim(CStr(DatosGenerales.strClf.iCodFase))
                        strSQL = strSQL + " AND Jornada >= " + Trim(CStr(DatosGenerales.strClf.iJorIni))
                        strSQL = strSQL + " AND Jornada <= " + Trim(CStr(DatosGenerales.strClf.iJorFin))
                        strSQL = strSQL + " AND idEstado > 0 "
                        ' States 1 to 6 are selected here. When iClfFin is 0, these same matches
                        ' are already included in the totals above; PST only marks that the team
                        ' has at least one of them.
                        strSQL = strSQL + " AND idEstado < 7 "
                        ' A match counts once whether the team is home or away, because the OR is
                        ' on the same row.
                        strSQL = strSQL + " AND (" + sIdLocal + " = " + Trim(CStr(drwClasifX(i)!idEquipo)) + " OR " + sIdVisit + " = " + Trim(CStr(drwClasifX(i)!idEquipo)) + ")"

                        ' Obtenemos la tabla con todos los datos
                        Try
                            tblLV = New DataTable
                            odbcDataAdapter1 = New Odbc.OdbcDataAdapter(strSQL, odbcMySQL)
                            odbcDataAdapter1.Fill(tblLV)
                            odbcDataAdapter1.Dispose()
                        Catch ex As Exception
                            WriteLog(ex.ToString)
                            Clf_CalculosGenerales = -10000
                            Exit Function
                        End Try
                        odbcDataAdapter1 = Nothing

                        If (tblLV.Rows.Count > 0) Then
                            ' CBool turns any nonzero count into True. PST is only ever set to 1
                            ' here, never cleared to 0.
                            If CBool(tblLV.Rows(0)!NPST) Then
                                drwClasifX(i)!PST = 1
                            End If
                        End If
                        tblLV = Nothing
                    End If
                Catch ex As Exception
                End Try

                '==== Restamos al Equipo los PUNTOS de sancion y sumamos sus goles en contra ====================================
                Dim l_GC As Integer

                ' l_GC is reset for every team, so goals from the previous team's sanctions never
                ' carry over.
                l_GC = 0
                ' Sanctions are subtracted after all match points have been added. They are looked
                ' up up to iJorFin only, with no lower matchday bound.
                drwClasifX(i)!Puntos = drwClasifX(i)!Puntos - GetPuntosSancion(DatosGenerales.strCompe.idCompe, CInt(drwClasifX(i)!idEquipo), _
                                    DatosGenerales.strClf.iCodFase, _
                                    DatosGenerales.strClf.iJorFin, l_GC)

                ' Any goals against that come with the sanctions are added to the total GC only,
                ' not to GCC or GCF.
                drwClasifX(i)!GC = drwClasifX(i)!GC + l_GC
                '********************************************************************************************************************

            Next
        Catch ex As Exception
            Clf_CalculosGenerales = -10000
        End Try
    End Function

#End Region

End Module
