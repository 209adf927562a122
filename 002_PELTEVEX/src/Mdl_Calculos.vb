' Works out which classification phase and last finished round to use, then loads the teams or
' doubles pairs of that phase from the match calendar into a table of the DsClasificacion data
' set. BuscarFaseJornada fills strClf.iCodFase, iJorFin and iJorIni, either from Datos_Param or by
' querying a calendar table. Along the way it calls GetTipoFase, which also stores TipoFase and
' nJornadas in strClf. GetEquiposFromCalendario reads the strClf phase and round that
' BuscarFaseJornada sets. Each query is SQL text built by concatenation and read through the
' shared odbcMySQL connection with an OdbcDataAdapter, and failures are passed to WriteLog.
Imports System.Data.Odbc
Imports DRANEVIK
Partial Module Mdl_Calculos

    ' Dada la información disponible de la clasificación, se deduce 
    ' la fase clasificatoria y la última jornada oficial terminada
    Public Function BuscarFaseJornada() As Integer

        ' Returns 0 when the phase and last round are settled, and 100 when the phase is not of
        ' type 3 or the start round is past the end round. A failed query returns -10000, after
        ' logging.
        Dim szClf As String
        ' DtClf and daFaseJord are reused for the phase query and then the round query, and are
        ' recreated before each fill.
        Dim DtClf As DataTable
        Dim daFaseJord As Odbc.OdbcDataAdapter

        ' Inicializar
        BuscarFaseJornada = 0

        ' Competition type 11 reads CalendarioDavis and every other type reads Calendario. Apart
        ' from the table name, the two branches run the same steps in the same order.
        If strCompe.idTipoCompe = 11 Then   ' DAVIS-FED
            ' A nonzero phase code from the parameters is taken as given. Zero means the lowest
            ' CodFase found in the calendar for this competition is used.
            If Datos_Param.iCodFase = 0 Then
                ' Determinar el código de la fase si es necesario
                szClf = "SELECT ifnull(MIN(CodFase), 0) as CodFase FROM CalendarioDavis"
                ' The competition id is pasted into the SQL text as a literal rather than passed
                ' as a parameter.
                szClf = szClf & " WHERE idCompe = " & Trim(strCompe.idCompe)

                ' With iClfFin = 1, only matches whose idEstado is exactly 7 count. Otherwise any
                ' idEstado from 1 through 7 counts, so a phase or round qualifies as soon as one
                ' of its matches has a state in that range.
                If Datos_Param.iClfFin = 1 Then                 ' Fase
                    szClf = szClf & " AND idEstado = 7"
                Else
                    szClf = szClf & " AND idEstado > 0"         ' Jornada
                    szClf = szClf & " AND idEstado <= 7"
                End If

                DtClf = New DataTable
                daFaseJord = New Odbc.OdbcDataAdapter(szClf, odbcMySQL)
                Try
                    daFaseJord = New Odbc.OdbcDataAdapter(szClf, odbcMySQL)
                    daFaseJord.Fill(DtClf)
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Return -10000
                End Try

                ' An aggregate with ifnull always yields one row. With no matching match, MIN is
                ' null and becomes 0, so iCodFase ends as 0 and the phase type check below is
                ' skipped.
                If DtClf.Rows.Count > 0 Then
                    ' CShort throws for a value outside the Short range. That exception is outside
                    ' the Try, so it leaves this function.
                    strClf.iCodFase = CShort(DtClf.Rows(0).Item("CodFase"))
                Else
                    strClf.iCodFase = 0
                End If
                daFaseJord.Dispose()
                daFaseJord = Nothing
                DtClf = Nothing
            Else
                strClf.iCodFase = Datos_Param.iCodFase
            End If

            ' Determinar el tipo de fase si existe en la competición
            If strClf.iCodFase <> 0 Then
                ' Only phase type 3 goes on. Any other type, including 0 when CompeticionesFases
                ' has no row for the phase, returns 100 before the last round is set, so
                ' strClf.iJorFin keeps whatever value it held before.
                If GetTipoFase(strCompe.idCompe, strClf.iCodFase) <> 3 Then
                    Return 100
                End If
            End If

            ' A last round of 0 in the parameters means the highest Jornada of the chosen phase is
            ' looked up instead.
            If Datos_Param.iJorFin = 0 Then
                ' Determinar la última jornada oficial si es necesario
                szClf = "SELECT ifnull(MAX(Jornada), 0) as Jor FROM CalendarioDavis"
                szClf = szClf & " WHERE idCompe = " & Trim(strCompe.idCompe)
                ' This filter uses the phase code settled above, so the phase step has to run
                ' before the round step.
                szClf = szClf & " AND CodFase = " & Trim(CStr(strClf.iCodFase))

                If Datos_Param.iClfFin = 1 Then                 ' Fase
                    szClf = szClf & " AND idEstado = 7"
                Else
                    szClf = szClf & " AND idEstado > 0"         ' Jornada
                    szClf = szClf & " AND idEstado <= 7"
                End If

                Try
                    DtClf = New DataTable
                    daFaseJord = New Odbc.OdbcDataAdapter(szClf, odbcMySQL)
                    daFaseJord.Fill(DtClf)
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Return -10000
                End Try

                ' As with the phase, MAX under ifnull gives a single row of 0 when the phase has
                ' no qualifying match, which sets iJorFin to 0.
                If DtClf.Rows.Count > 0 Then
                    strClf.iJorFin = CShort(DtClf.Rows(0).Item("Jor"))
                Else
                    strClf.iJorFin = 0
                End If
                daFaseJord.Dispose()
                daFaseJord = Nothing
                DtClf = Nothing
            Else
                strClf.iJorFin = Datos_Param.iJorFin
            End If

        Else                                ' RFEF
            ' Same sequence as the branch above, against the Calendario table.
            If Datos_Param.iCodFase = 0 Then
                ' Determinar el código de la fase si es necesario
                szClf = "SELECT ifnull(MIN(CodFase), 0) as CodFase FROM Calendario"
                szClf = szClf & " WHERE idCompe = " & Trim(strCompe.idCompe)

                If Datos_Param.iClfFin = 1 Then                 ' Fase
                    szClf = szClf & " AND idEstado = 7"
                Else
                    szClf = szClf & " AND idEstado > 0"         ' Jornada
                    szClf = szClf & " AND idEstado <= 7"
                End If

                Try
                    DtClf = New DataTable
                    daFaseJord = New Odbc.OdbcDataAdapter(szClf, odbcMySQL)
                    daFaseJord.Fill(DtClf)
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Return -10000
                End Try

                If DtClf.Rows.Count > 0 Then
                    strClf.iCodFase = CShort(DtClf.Rows(0).Item("CodFase"))
                Else
                    strClf.iCodFase = 0
                End If
                daFaseJord.Dispose()
                daFaseJord = Nothing
                DtClf = Nothing
            Else
                strClf.iCodFase = Datos_Param.iCodFase
            End If

            ' Determinar el tipo de fase si existe en la competición
            If strClf.iCodFase <> 0 Then
                ' Same rule as above: a phase that exists but is not of type 3 stops the
                ' calculation with 100.
                If GetTipoFase(strCompe.idCompe, strClf.iCodFase) <> 3 Then
                    Return 100
                End If
            End If

            If Datos_Param.iJorFin = 0 Then
                ' Determinar la última jornada oficial si es necesario
                szClf = "SELECT ifnull(MAX(Jornada), 0) as Jor FROM Calendario"
                szClf = szClf & " WHERE idCompe = " & Trim(strCompe.idCompe)
                szClf = szClf & " AND CodFase = " & Trim(CStr(strClf.iCodFase))

                If Datos_Param.iClfFin = 1 Then                 ' Fase
                    szClf = szClf & " AND idEstado = 7"
                Else
                    szClf = szClf & " AND idEstado > 0"         ' Jornada
                    szClf = szClf & " AND idEstado <= 7"
                End If

                Try
                    DtClf = New DataTable
                    daFaseJord = New Odbc.OdbcDataAdapter(szClf, odbcMySQL)
                    daFaseJord.Fill(DtClf)
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Return -10000
                End Try

                If DtClf.Rows.Count > 0 Then
                    strClf.iJorFin = CShort(DtClf.Rows(0).Item("Jor"))
                Else
                    strClf.iJorFin = 0
                End If
                daFaseJord.Dispose()
                daFaseJord = Nothing
                DtClf = Nothing
            Else
                strClf.iJorFin = Datos_Param.iJorFin
            End If
            
        End If

        'Comprobar el valor de la jornada inicial
        strClf.iJorIni = Datos_Param.iJorIni
        ' The start round always comes from the parameters. For example, start 5 with a last round
        ' of 3 returns 100, while equal values, including both 0, leave the result at 0.
        If strClf.iJorIni > strClf.iJorFin Then
            Return 100
        End If

    End Function

    ''' <summary>
    ''' Reads TFases and NJornadas for the competition and phase. It copies both into strClf and
    ''' returns TFases, or 0 when no row matches.
    ''' </summary>
    Public Function GetTipoFase(idCompe As Integer, iCodFase As Short) As Short
        ' Lectura del tipo de Fase

        Dim dt_Cmp As DataTable = New DataTable
        Dim da_Clf As Odbc.OdbcDataAdapter
        Dim strSQL As String

        ' The outer Try catches errors after the query, such as a failed conversion of the read
        ' values, and resets TipoFase and nJornadas to 0.
        Try
            GetTipoFase = 0

            strSQL = "SELECT TFases, NJornadas FROM CompeticionesFases"
            strSQL = strSQL & " WHERE idCompe = " & Trim$(CStr(idCompe))
            strSQL = strSQL & " AND CodFase =" & Trim(CStr(iCodFase))

            Try
                dt_Cmp = New DataTable
                da_Clf = New Odbc.OdbcDataAdapter(strSQL, odbcMySQL)
                da_Clf.Fill(dt_Cmp)

            Catch ex As Exception
                WriteLog(ex.ToString)
                ' After a failed query the function returns 0 but leaves strClf.TipoFase and
                ' strClf.nJornadas unchanged.
                Exit Function
            End Try


            ' Only the first row is read. Any further rows for the same competition and phase are
            ' ignored.
            If dt_Cmp.Rows.Count > 0 Then
                strClf.TipoFase = dt_Cmp.Rows(0).Item("TFases")
                strClf.nJornadas = dt_Cmp.Rows(0).Item("NJornadas")
                GetTipoFase = strClf.TipoFase
            Else
                strClf.TipoFase = 0
                strClf.nJornadas = 0
                GetTipoFase = 0
            End If

            da_Clf.Dispose()
            da_Clf = Nothing
            dt_Cmp = Nothing

        Catch ex As Exception
            strClf.TipoFase = 0
            strClf.nJornadas = 0
            GetTipoFase = 0
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds table szTabla of DsClasificacion with one row per distinct team or doubles pair
    ''' found in the phase's calendar. Returns 0 on success or -1000 when the query or filling the
    ''' rows fails.
    ''' </summary>
    Public Function GetEquiposFromCalendario(szTabla As String) As Integer

        ' Carga los equipos a clasificar desde el calendario
        ' Esta función se utiliza en los casos de Clasificación del tipo 10, 11, 12
        ' No utilizada en RFEF

        ' -1000: Error

        Dim dt_Clf As DataTable = New DataTable
        Dim da_Clf As Odbc.OdbcDataAdapter
        Dim strSQL As String

        Dim dtClasif As DataTable
        Dim drClasif As DataRow

        Dim iFaseMasAlta As Short

        Dim iR As Integer

        ' Carga de los equipos 

        dtClasif = DsClasificacion.Tables(szTabla)

        ' Only competition type 2 with no phase chosen asks GetFaseMasAlta for the phase. Every
        ' other case uses strClf.iCodFase as it is, even when it is 0.
        If strCompe.idTipoCompe = 2 Then            ' CERAMICA-ASCER
            ' Calcular el código de la fase
            If strClf.iCodFase = 0 Then
                iFaseMasAlta = GetFaseMasAlta()     ' Calcula la última fase de la competición
            Else
                iFaseMasAlta = strClf.iCodFase
            End If
        Else
            iFaseMasAlta = strClf.iCodFase
        End If

        ' Inicializar
        GetEquiposFromCalendario = 0
        Try
            ' Type 4 joins Equipos, so the group comes from the team record. Home ids and away ids
            ' are combined into one list.
            Select Case strCompe.idTipoCompe
                Case 4          ' DAVIS
                    ' Buscar equipos nacionales de la competición y fase especificadas
                    strSQL = "SELECT DISTINCT CAL.idLoc as idEq, EQ.Grupo as Gr, 0 as idDobles " _
                            & " FROM Calendario CAL, Equipos EQ" _
                            & " WHERE idCompe =" & Trim(CStr(strCompe.idCompe)) _
                            & " AND idLoc > 0" _
                            & " AND CodFase = " & Trim(CStr(iFaseMasAlta)) _
                            & " AND EQ.idEquipo = CAL.idLoc" _
                            & " UNION " _
                            & "SELECT DISTINCT CAL.idVis as idEq, EQ.Grupo as Gr, 0 as idDobles " _
                            & " FROM Calendario CAL, Equipos EQ" _
                            & " WHERE idCompe =" & Trim(CStr(strCompe.idCompe)) _
                            & " AND idVis > 0" _
                            & " AND CodFase = " & Trim(CStr(iFaseMasAlta)) _
                            & " AND EQ.idEquipo = CAL.idVis"

                Case Else
                    ' Sports 12, 112 and 212 are doubles. These queries skip the Equipos join,
                    ' take the group from Calendario, and return idEquipoLoc or idEquipoVis as the
                    ' pair id.
                    Select Case strCompe.idDeporte
                        Case 12, 112, 212

                            ' Dobles
                            ' Buscar parejas de dobles
                            ' Algunas competiciones pueden no tener el idEquipoLoc / idEquipoVis informados
                            ' Algunas competiciones (ITF Juniors) permiten idEquipoLoc / idEquipoVis = 0
                            strSQL = ""
                            strSQL = strSQL & "SELECT DISTINCT idLoc as idEq, Grupo as Gr, idEquipoLoc as idDobles"
                            strSQL = strSQL & " FROM Calendario"
                            strSQL = strSQL & " WHERE idCompe =" & Trim(CStr(strCompe.idCompe))
                            strSQL = strSQL & " AND idLoc > 0"
                            strSQL = strSQL & " AND CodFase = " & Trim(CStr(iFaseMasAlta))

                            ' UNION drops duplicate rows. A player listed both home and away with
                            ' the same group and pair id gives one row, but a different group or
                            ' pair id gives a separate row.
                            strSQL = strSQL & " UNION "

                            strSQL = strSQL & "SELECT DISTINCT idVis as idEq, Grupo as Gr, idEquipoVis as idDobles"
                            strSQL = strSQL & " FROM Calendario"
                            strSQL = strSQL & " WHERE idCompe =" & Trim(CStr(strCompe.idCompe))
                            strSQL = strSQL & " AND idVis > 0"
                            strSQL = strSQL & " AND CodFase = " & Trim(CStr(iFaseMasAlta))

                        Case Else

                            ' Classification type 20 lists only home-side teams. The other branch
                            ' also adds away teams.
                            If strClf.iTipoClf = 20 Then
                                strSQL = ""
                                strSQL = strSQL & "SELECT DISTINCT CAL.idLoc as idEq, CAL.Grupo as Gr, 0 as idDobles "
                                strSQL = strSQL & " FROM Calendario CAL, Equipos EQ"
                                strSQL = strSQL & " WHERE idCompe =" & Trim(CStr(strCompe.idCompe))
                                strSQL = strSQL & " AND idLoc > 0"
                                strSQL = strSQL & " AND CodFase = " & Trim(CStr(iFaseMasAlta))
                                strSQL = strSQL & " AND EQ.idEquipo = CAL.idLoc"

                            Else
                                strSQL = ""
                                strSQL = strSQL & "SELECT DISTINCT CAL.idLoc as idEq, CAL.Grupo as Gr, 0 as idDobles "
                                strSQL = strSQL & " FROM Calendario CAL, Equipos EQ"
                                strSQL = strSQL & " WHERE idCompe =" & Trim(CStr(strCompe.idCompe))
                                strSQL = strSQL & " AND idLoc > 0"
                                strSQL = strSQL & " AND CodFase = " & Trim(CStr(iFaseMasAlta))
                                strSQL = strSQL & " AND EQ.idEquipo = CAL.idLoc"
                                strSQL = strSQL & " UNION "
                                strSQL = strSQL & "SELECT DISTINCT CAL.idVis as idEq, CAL.Grupo as Gr, 0 as idDobles "
                                strSQL = strSQL & " FROM Calendario CAL, Equipos EQ"
                                strSQL = strSQL & " WHERE idCompe =" & Trim(CStr(strCompe.idCompe))
                                strSQL = strSQL & " AND idVis > 0"
                                strSQL = strSQL & " AND CodFase = " & Trim(CStr(iFaseMasAlta))
                                strSQL = strSQL & " AND EQ.idEquipo = CAL.idVis"
                            End If
                    End Select
            End Select


            ' Both the adapter and the result table are created inside the Try, so a bad
            ' connection or bad SQL is logged and returns -1000.
            Try
                dt_Clf = New DataTable
                da_Clf = New Odbc.OdbcDataAdapter(strSQL, odbcMySQL)
                da_Clf.Fill(dt_Clf)

            Catch ex As Exception
                WriteLog(ex.ToString)
                GetEquiposFromCalendario = -1000
                Exit Function
            End Try

            da_Clf.Dispose()
            da_Clf = Nothing

            'dt_Clf contiene los equipos distintos que hay en el calendario
            dtClasif = DsClasificacion.Tables(szTabla)
            ' The target table is emptied only after the query succeeds. A failed query therefore
            ' leaves the previous rows in place, while a successful one replaces all of them.
            dtClasif.Clear()

            For iR = 0 To dt_Clf.Rows.Count - 1
                drClasif = dtClasif.NewRow()
                ' InicializarRow sets the row's values to 0 before the known columns are filled
                ' in.
                InicializarRow(drClasif)        ' Valores a 0
                drClasif("idCompe") = strCompe.idCompe
                ' A nonzero idDobles means a doubles pair, and its id then replaces the player id
                ' in idEquipo. A null one, a pair not filled in, counts as 0.
                If IsDBNull(dt_Clf.Rows(iR).Item("idDobles")) OrElse dt_Clf.Rows(iR).Item("idDobles") = 0 Then
                    drClasif("idEquipo") = dt_Clf.Rows(iR).Item("idEq")
                    ' Team names are looked up only in debug mode. Otherwise nbEquipo keeps the
                    ' value given by InicializarRow.
                    If Datos_Param.idDebug = 1 Then
                        drClasif("nbEquipo") = GetNbEquipo(dt_Clf.Rows(iR).Item("idEq"))
                    End If
                Else
                    If Datos_Param.idDebug = 1 Then
                        drClasif("nbEquipo") = ""
                    End If
                    ' Example: a row with idEq 57 and idDobles 903 is stored as idEquipo 903, and
                    ' in debug mode it gets an empty name.
                    drClasif("idEquipo") = dt_Clf.Rows(iR).Item("idDobles")
                End If
                ' Every row is stamped with the phase used in the query and with strClf.iJorFin as
                ' its round.
                drClasif("CodFase") = iFaseMasAlta
                drClasif("Jornada") = strClf.iJorFin
                ' A null group becomes an empty string, and a non-null one is trimmed.
                If Not IsDBNull(dt_Clf.Rows(iR).Item("Gr")) Then
                    drClasif("Grupo") = Trim(dt_Clf.Rows(iR).Item("Gr"))
                Else
                    drClasif("Grupo") = ""
                End If
                dtClasif.Rows.Add(drClasif)

            Next iR

            dt_Clf = Nothing

        Catch ex As Exception
            ' An error while filling rows leaves the rows already added in dtClasif and returns
            ' -1000 after logging.
            GetEquiposFromCalendario = -1000
            WriteLog(ex.ToString)
        End Try

    End Function


End Module
