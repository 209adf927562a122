''' <summary>
''' Works on a results database for imported competitions. It queues a pending-send row, looks up a
''' competition's type and moves processed files into a folder per date. Its main job is filling the
''' Jornada (round) column of Calendario rows, and it does so in three ways: by calendar day, in
''' fixed blocks of games per round, or by each team's lowest free round within a phase. Every
''' method except Generar_Fichero_Para_Envio_Automatico works through the shared
''' Mdl_Globales.odbcMySQL connection, loading data with an OdbcDataAdapter into a DataTable and
''' updating rows one at a time. Errors are written with WriteLog and are not raised, so callers get
''' no failure signal. PonerJornadaLigaEliminatoria relies on GetJornadaMasBajaLibre being called
''' after each update so the next free round reflects the rows just written.
''' </summary>
Module Mdl_FuncionesResultados

    ''' <summary>
    ''' Adds one row to EnviosPendientes with Enviado = 0 and an empty FechaEnviado, marking a
    ''' pending send for the competition. It uses the connection passed in, not the global one. Any
    ''' failure is only logged, so the caller cannot tell whether the row was written.
    ''' </summary>
    Sub Generar_Fichero_Para_Envio_Automatico(ByVal odbcMysqlTmp As Odbc.OdbcConnection, ByVal idCompe As Integer, ByVal sSiglas As String, ByVal sParam As String)
        Dim cmd As Odbc.OdbcCommand
        Dim sFechaPeticion As String, sql As String

        Try
            ' The request stamp is the current date-time text followed by at most the first 10
            ' characters of the machine name, so the stored value also shows which machine queued
            ' the request.
            sFechaPeticion = Mdl_Funciones_Comunes.GetFechaHoy_yyyy_mm_dd_hh_mm_ss("") + Mid(My.Computer.Name, 1, 10)
            sql = "INSERT INTO EnviosPendientes "
            ' idCompe is written into the SQL text, but Siglas goes through the "?" placeholder.
            ' ODBC binds parameters by position, so the "@Siglas" name below is not used for
            ' matching, and Nothing is sent as "".
            sql = sql & " (idCompe, Siglas, Enviado, FechaPeticion, FechaEnviado) VALUES (" & Trim(idCompe) & ", ?,0, '" & sFechaPeticion & "', '')"
            cmd = New Odbc.OdbcCommand(sql, odbcMysqlTmp)
            cmd.Parameters.AddWithValue("@Siglas", If(sSiglas, ""))
            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                Mdl_Funciones_Comunes.WriteLog("Generar_Fichero_Para_Envio_Automatico, sql = :" & sql & ". ERR: " & ex.ToString)
            End Try
        Catch ex As Exception
            Mdl_Funciones_Comunes.WriteLog("Error: Generar_Fichero_Para_Envio_Automatic, err:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns idTipoCompe from the first Competiciones row for the competition. It returns 0 when
    ''' there is no row, when the query fails (logged and exits before reading), or on any other
    ''' error.
    ''' </summary>
    Function GetIdTipoCompe(ByVal idCompe As Integer) As Integer
        Dim sql As String
        Dim oDatos As DataTable
        Dim MiAdaptador As Odbc.OdbcDataAdapter

        Try
            GetIdTipoCompe = 0
            sql = "SELECT idTipoCompe FROM Competiciones WHERE idCompe = " & Trim(idCompe)
            oDatos = New DataTable
            Try
                MiAdaptador = New Odbc.OdbcDataAdapter(sql, Mdl_Globales.odbcMySQL)
                MiAdaptador.Fill(oDatos)
                MiAdaptador.Dispose()
            Catch ex As Exception
                Mdl_Funciones_Comunes.WriteLog("GetIdTipoCompe: SQL sentence " & sql & ". ERR: " & ex.ToString)
                Exit Function
            End Try
            MiAdaptador = Nothing
            If oDatos.Rows.Count > 0 Then
                ' The column value is converted to Integer implicitly. A DBNull here throws, and
                ' the outer handler then returns 0.
                GetIdTipoCompe = oDatos.Rows(0).Item("idTipoCompe")
            End If
            oDatos = Nothing
        Catch ex As Exception
            GetIdTipoCompe = 0
            Mdl_Funciones_Comunes.WriteLog("GetIdTipoCompe: Err: " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Numbers rounds by calendar day: every game whose FechaNBA shares its first 10 characters
    ''' gets the same round, and rounds count up in date order. It only runs when at least one row
    ''' still has Jornada = 0, but it then renumbers every row of the competition, including rows
    ''' that already had a round.
    ''' </summary>
    Sub PonerJornadaNBA(ByVal idCompe As Integer)
        Dim sql As String, cmd As Odbc.OdbcCommand
        Dim oDatos As DataTable = Nothing
        Dim MiAdaptador As Odbc.OdbcDataAdapter
        Dim dfechaAnt As String
        Dim siJor As Short
        Dim bNuevaJor As Boolean

        ' Si esta definido que se le ponga Jornada a los partidos
        ' Averiguar si ya tienen Jornada
        sql = "SELECT Count(Jornada) FROM Calendario WHERE idCompe = " & Trim(idCompe) & " AND Jornada = 0"
        ' bNuevaJor is True only when the count of unnumbered rows is a non-null, nonzero value.
        ' No row, a null or zero all end the method without changes.
        oDatos = New DataTable
        Try
            MiAdaptador = New Odbc.OdbcDataAdapter(sql, Mdl_Globales.odbcMySQL)
            MiAdaptador.Fill(oDatos)
            MiAdaptador.Dispose()
        Catch ex As Exception
            Mdl_Funciones_Comunes.WriteLog("PonerJornadaNBA: SQL sentence " & sql & ". ERR: " & ex.ToString)
            Exit Sub
        End Try
        MiAdaptador = Nothing
        If oDatos.Rows.Count > 0 Then
            If Not IsDBNull(oDatos.Rows(0).Item(0)) Then
                If oDatos.Rows(0).Item(0) <> 0 Then
                    bNuevaJor = True
                Else
                    bNuevaJor = False
                End If
            Else
                bNuevaJor = False
            End If
        Else
            bNuevaJor = False
        End If
        oDatos = Nothing

        ' No hay que poner Jornada, si ya tiene
        If bNuevaJor = False Then Exit Sub

        ' Ordering by FechaNBA puts games of the same day next to each other, which the day-change
        ' test below depends on.
        sql = "SELECT * FROM Calendario WHERE idCompe = " & Trim(idCompe) & " ORDER BY FechaNBA"
        oDatos = New DataTable
        Try
            MiAdaptador = New Odbc.OdbcDataAdapter(sql, Mdl_Globales.odbcMySQL)
            MiAdaptador.Fill(oDatos)
            MiAdaptador.Dispose()
        Catch ex As Exception
            Mdl_Funciones_Comunes.WriteLog("PonerJornadaNBA: SQL sentence " & sql & ". ERR: " & ex.ToString)
            Exit Sub
        End Try

        Try
            MiAdaptador = Nothing

            dfechaAnt = ""
            siJor = 0
            For i As Integer = 0 To oDatos.Rows.Count - 1

                ' dfechaAnt starts as "", so the first row opens round 1. For example, three games
                ' on one day followed by two on the next get rounds 1,1,1,2,2. Only the first 10
                ' characters of the trimmed value are compared, so any time part after them is
                ' ignored.
                If (dfechaAnt = Mid(Trim(oDatos.Rows(i).Item("FechaNBA")), 1, 10) = False) Then
                    siJor = siJor + 1
                    dfechaAnt = Mid(Trim(oDatos.Rows(i).Item("FechaNBA")), 1, 10)
                End If


                ' Each row is updated by its idCal on its own. A failed update is logged and the
                ' loop goes on, so that row keeps its previous Jornada while later rows are still
                ' numbered.
                sql = "UPDATE Calendario SET Jornada = " & Trim(CStr(siJor)) & " WHERE idCompe = " & Trim(idCompe) & " AND  idCal = " & Trim(oDatos.Rows(i).Item("idCal"))
                cmd = New Odbc.OdbcCommand(sql, Mdl_Globales.odbcMySQL)
                Try
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Mdl_Funciones_Comunes.WriteLog("PonerJornadaNBA, actualizando Jornada: SQL sentence " & sql & ". ERR: " & ex.ToString)
                End Try
                cmd = Nothing
            Next
            oDatos = Nothing
        Catch ex As Exception
            Mdl_Funciones_Comunes.WriteLog("PonerJornadaNBA: SQL sentence " & sql & ". ERR: " & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Gives rounds to a league calendar in date order, in blocks of (number of distinct teams \ 2)
    ''' games per round. It proceeds only when some rows have Jornada = 0 and none has Jornada &gt;
    ''' 0. In the mixed case it sends an alert email (code 50002) and changes nothing.
    ''' </summary>
    Sub PonerJornadaLiga(idCompe As Integer)

        Dim sql As String, cmd As Odbc.OdbcCommand
        Dim oDatos As DataTable = Nothing
        Dim MiAdaptador As Odbc.OdbcDataAdapter
        Dim iNumEquipos As Integer
        Dim iJorPerComp As Integer
        Dim iNumPar As Integer
        Dim iJornada As Integer
        Dim iContar As Integer
        Dim bError As Boolean = False

        ' Si esta definido que se le ponga Jornada a los partidos
        iNumPar = 0
        iNumEquipos = 0

        ' Averiguar si ya tienen Jornada
        sql = "SELECT COUNT(*) FROM Calendario  WHERE idCompe = " & Trim(idCompe) & " AND Jornada = 0"
        oDatos = New DataTable
        Try
            MiAdaptador = New Odbc.OdbcDataAdapter(sql, Mdl_Globales.odbcMySQL)
            MiAdaptador.Fill(oDatos)
            MiAdaptador.Dispose()
        Catch ex As Exception
            Mdl_Funciones_Comunes.WriteLog("PonerJornadaLiga: SQL sentence " & sql & ". ERR: " & ex.ToString)
            Exit Sub
        End Try
        MiAdaptador = Nothing
        If oDatos.Rows.Count > 0 Then
            ' A count of zero means every row already has a round, so there is nothing to do. An
            ' empty result is logged as an error instead.
            If oDatos.Rows(0).Item(0) = 0 Then
                oDatos = Nothing
                Exit Sub
            End If
        Else
            Mdl_Funciones_Comunes.WriteLog("PonerJornadaLiga: SQL sentence " & sql & ". ERR: Cero registros en la select.")
            Exit Sub
        End If
        oDatos = Nothing

        Try
            ' Si ya tiene jornada no hay que modificarlas
            sql = "SELECT COUNT(*) FROM Calendario  WHERE idCompe = " & Trim(idCompe) & " AND Jornada > 0"
            oDatos = New DataTable
            Try
                MiAdaptador = New Odbc.OdbcDataAdapter(sql, Mdl_Globales.odbcMySQL)
                MiAdaptador.Fill(oDatos)
                MiAdaptador.Dispose()
            Catch ex As Exception
                Mdl_Funciones_Comunes.WriteLog("PonerJornadaLiga: SQL sentence " & sql & ". ERR: " & ex.ToString)
                Exit Sub
            End Try
            MiAdaptador = Nothing
            If oDatos.Rows.Count > 0 Then
                If oDatos.Rows(0).Item(0) > 0 Then
                    ' The email text takes the competition name and id from strCompeSDAPI, not
                    ' from the idCompe argument.
                    Enviarcorreo(Mdl_Globales.odbcMySQL, "", "Importando Calendario de SDAPI No se puede poner Jornada, " & strCompeSDAPI.compeOE, "PonerJornadaLiga.No se puede poner Jornada a los partidos añadidos en la comeptición " & strCompeSDAPI.compeOE & "(" & Trim(strCompeSDAPI.idCompe) & ") porque ya existen partidos con jornada. Revisalo", 50002)
                    bError = True
                End If
            Else
            End If
            oDatos = Nothing
            ' Si esta definido lo anterior salir
            If bError = True Then
                Exit Sub
            End If


            sql = "SELECT COUNT(*) FROM Calendario  WHERE idCompe = " & Trim(idCompe)
            oDatos = New DataTable
            Try
                MiAdaptador = New Odbc.OdbcDataAdapter(sql, Mdl_Globales.odbcMySQL)
                MiAdaptador.Fill(oDatos)
                MiAdaptador.Dispose()
            Catch ex As Exception
                Mdl_Funciones_Comunes.WriteLog("PonerJornadaLiga: SQL sentence " & sql & ". ERR: " & ex.ToString)
                Exit Sub
            End Try
            MiAdaptador = Nothing
            If oDatos.Rows.Count > 0 Then
                iNumPar = oDatos.Rows(0).Item(0)
            Else
            End If
            oDatos = Nothing

            ' UNION removes duplicates across the home and away columns, so each team appears once
            ' whether it only hosts, only visits or both. For example, 20 teams give 20 rows.
            sql = "SELECT DISTINCT idLoc as idEq FROM Calendario WHERE idCompe = " & Trim(idCompe) & " UNION " _
                & "SELECT DISTINCT idVis as idEq FROM Calendario WHERE idCompe = " & Trim(idCompe)
            oDatos = New DataTable
            Try
                MiAdaptador = New Odbc.OdbcDataAdapter(sql, Mdl_Globales.odbcMySQL)
                MiAdaptador.Fill(oDatos)
                MiAdaptador.Dispose()
            Catch ex As Exception
                Mdl_Funciones_Comunes.WriteLog("PonerJornadaLiga: SQL sentence " & sql & ". ERR: " & ex.ToString)
                Exit Sub
            End Try
            MiAdaptador = Nothing

            For i As Integer = 0 To oDatos.Rows.Count - 1
                iNumEquipos = iNumEquipos + 1
            Next
            oDatos = Nothing

            ' Integer division sets the games per round: 20 teams give 10, and 7 teams give 3.
            ' With zero or one team this is 0.
            iJorPerComp = iNumEquipos \ 2

            sql = "SELECT * FROM Calendario WHERE idCompe = " & Trim(idCompe) & " ORDER BY Fecha  ASC"
            oDatos = New DataTable
            Try
                MiAdaptador = New Odbc.OdbcDataAdapter(sql, Mdl_Globales.odbcMySQL)
                MiAdaptador.Fill(oDatos)
                MiAdaptador.Dispose()
            Catch ex As Exception
                Mdl_Funciones_Comunes.WriteLog("PonerJornadaLiga: SQL sentence " & sql & ". ERR: " & ex.ToString)
                Exit Sub
            End Try

            MiAdaptador = Nothing

            iJornada = 1
            iContar = 0
            ' iContar counts games in the current round. With iJorPerComp = 10, rows 0-9 get round
            ' 1 and rows 10-19 get round 2. If iJorPerComp is 0, the test passes after every row,
            ' so each game gets its own round. Rows with equal Fecha have no defined order in the
            ' query.
            For i = 0 To oDatos.Rows.Count - 1

                sql = "UPDATE Calendario SET Jornada = " & Trim(CStr(iJornada)) & " WHERE idCompe = " & Trim(idCompe) & " AND  idCal = " & Trim(oDatos.Rows(i).Item("idCal"))
                cmd = New Odbc.OdbcCommand(sql, Mdl_Globales.odbcMySQL)
                Try
                    cmd.ExecuteNonQuery()
                Catch ex As Exception
                    Mdl_Funciones_Comunes.WriteLog("PonerJornadaLiga, actualizando Jornada: SQL sentence " & sql & ". ERR: " & ex.ToString)
                End Try
                cmd = Nothing

                iContar = iContar + 1
                If iContar >= iJorPerComp Then
                    iContar = 0
                    iJornada = iJornada + 1
                End If
            Next
            oDatos = Nothing
        Catch ex As Exception
            Mdl_Funciones_Comunes.WriteLog("PonerJornadaLiga. ERR: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Moves szFile into
    ''' C:\Drasara\PERFORM\Procesados\&lt;type&gt;\&lt;yyyymmdd&gt;\&lt;sport&gt;\&lt;competition&gt;\,
    ''' creating that path first and overwriting a file of the same name. Nothing is moved when
    ''' RutaLocal(szFile) does not exist, and errors are only logged.
    ''' </summary>
    Sub MoverArchivoDirectorioProcesadosPerform(sport As String, snbCompe As String, sTipoActualizacion As String, szFile As String)
        Dim i As Short, sFechaDia As String, scompe As String, stmp2 As String, sfile As String

        ' InStrRev returns 0 when there is no separator (\ or /), and then the whole argument is taken as
        ' the file name.
        i = InStrRev(Replace(szFile, "/", "\"), "\")

        If Not i = 0 Then
            ' Mid is 1-based, so i + 1 starts just after the last separator: "a/b/c.xml" gives i =
            ' 4 and sfile "c.xml". Replacing "/" with "\" swaps one character for one, so the
            ' position found is also valid in the original string.
            sfile = Mid(szFile, i + 1)
        Else
            sfile = szFile
        End If

        ' Builds the local date as year, month and day with no separators. Month and day are
        ' zero-padded, so month 4 and day 7 become "04" and "07".
        sFechaDia = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)


        scompe = Replace(snbCompe, " ", "_")

        Try
            ' The drive and the rest of the path are passed separately to
            ' CrearDirectoriosNecesarios. stmp2 repeats the same path with a trailing backslash so
            ' the bare file name can be appended.
            Call CrearDirectoriosNecesarios("C:", "\Drasara\PERFORM\Procesados\" & sTipoActualizacion & "\" & sFechaDia & "\" & sport & "\" & Trim(scompe))
            stmp2 = "C:\Drasara\PERFORM\Procesados\" & sTipoActualizacion & "\" & sFechaDia & "\" & sport & "\" & Trim(scompe) & "\"
            If My.Computer.FileSystem.FileExists(RutaLocal(szFile)) Then
                Try
                    My.Computer.FileSystem.MoveFile(RutaLocal(szFile), RutaLocal(stmp2 & sfile), True)
                Catch ex As Exception
                    WriteLog("MoverArchivoDirectorioProcesadosPerform, err: " & ex.ToString())
                End Try
            End If

        Catch ex As Exception
            WriteLog(" MoverArchivoDirectorioProcesadosPerform, err: " & ex.ToString())
        End Try
    End Sub


    ''' <summary>
    ''' For each phase code above 0 that still has unnumbered games, it repeatedly takes the home
    ''' team of the earliest unnumbered game that has a home team. It then gives each of that team's
    ''' unnumbered games in the phase (home or away) the lowest round the team has free. The inner
    ''' loop for a phase ends when no unnumbered game with idLoc &gt; 0 remains, so games with idLoc
    ''' 0 keep Jornada 0.
    ''' </summary>
    Sub PonerJornadaLigaEliminatoria(ByVal idCompe As Integer, ByVal CodFase As Short)

        Dim sql As String, cmd As Odbc.OdbcCommand
        Dim oDatos As DataTable = Nothing, oDatos2 As DataTable = Nothing, oDatos3 As DataTable = Nothing
        Dim MiAdaptador As Odbc.OdbcDataAdapter
        Dim iJornada As Short
        Dim Enc As Boolean, iEnc As Integer

        Try
            ' Lists the phases that still have at least one game with Jornada = 0, each phase
            ' once.
            sql = "SELECT DISTINCT(codFase) FROM Calendario WHERE idCompe = " & Trim(idCompe) & " AND CodFase > 0 AND Jornada = 0"
            oDatos = New DataTable
            Try
                MiAdaptador = New Odbc.OdbcDataAdapter(sql, Mdl_Globales.odbcMySQL)
                MiAdaptador.Fill(oDatos)
                MiAdaptador.Dispose()
            Catch ex As Exception
                Mdl_Funciones_Comunes.WriteLog("PonerJornadaLigaEliminatoria: SQL sentence " & sql & ". ERR: " & ex.ToString)
                Exit Sub
            End Try
            MiAdaptador = Nothing

            For j As Integer = 0 To oDatos.Rows.Count - 1

                Enc = False

                While Enc = False

                    ' Buscar la proxima que tenga equipos asignados
                    sql = "SELECT idLoc as idEq FROM Calendario WHERE idCompe = " & Trim(idCompe) & " AND CodFase = " & Trim(oDatos.Rows(j).Item("codFase")) & " AND Jornada = 0 AND idLoc > 0 " _
                                & " ORDER BY Fecha"
                    ' Only the first row of this result is used: the home team of the earliest
                    ' unnumbered game that has a team set.
                    oDatos2 = New DataTable
                    Try
                        MiAdaptador = New Odbc.OdbcDataAdapter(sql, Mdl_Globales.odbcMySQL)
                        MiAdaptador.Fill(oDatos2)
                        MiAdaptador.Dispose()
                    Catch ex As Exception
                        Mdl_Funciones_Comunes.WriteLog("PonerJornadaLigaEliminatoria: SQL sentence " & sql & ". ERR: " & ex.ToString)
                        Exit Sub
                    End Try
                    MiAdaptador = Nothing

                    If oDatos2.Rows.Count > 0 Then
                        ' Selects every unnumbered game of that team in the phase, as home or
                        ' visitor, in date order.
                        sql = "SELECT idCal FROM  Calendario WHERE idCompe = " & Trim(idCompe) & " AND CodFase = " & Trim(oDatos.Rows(j).Item("codFase")) & " AND Jornada = 0"
                        sql = sql & "  AND (idLoc = " & Trim(oDatos2.Rows(0).Item("idEq")) & " OR idVis = " & Trim(oDatos2.Rows(0).Item("idEq")) & ")"
                        sql = sql & "  ORDER BY Fecha"
                        oDatos3 = New DataTable
                        Try
                            MiAdaptador = New Odbc.OdbcDataAdapter(sql, Mdl_Globales.odbcMySQL)
                            MiAdaptador.Fill(oDatos3)
                            MiAdaptador.Dispose()
                        Catch ex As Exception
                            Mdl_Funciones_Comunes.WriteLog("PonerJornadaLigaEliminatoria: SQL sentence " & sql & ". ERR: " & ex.ToString)
                            Exit Sub
                        End Try
                        MiAdaptador = Nothing
                        For i As Integer = 0 To oDatos3.Rows.Count - 1
                            ' The free round is recomputed for each game because the previous
                            ' update has just used one. A team already in rounds 1 and 2 gets 3
                            ' for its next game and then 4. iEnc is not assigned in this method,
                            ' so it is 0 here and this reads the team chosen above.
                            iJornada = GetJornadaMasBajaLibre(idCompe, oDatos.Rows(j).Item("CodFase"), oDatos2.Rows(iEnc).Item("idEq"))
                            sql = "UPDATE Calendario SET Jornada = " & Trim(CStr(iJornada)) & " WHERE idCompe = " & Trim(idCompe) & " AND  idCal = " & Trim(oDatos3.Rows(i).Item("idCal"))
                            cmd = New Odbc.OdbcCommand(sql, Mdl_Globales.odbcMySQL)
                            Try
                                cmd.ExecuteNonQuery()
                            Catch ex As Exception
                                Mdl_Funciones_Comunes.WriteLog("PonerJornadaLigaEliminatoria, actualizando Jornada: SQL sentence " & sql & ". ERR: " & ex.ToString)
                            End Try
                            cmd = Nothing
                        Next
                        oDatos3 = Nothing

                    Else
                        Enc = True
                    End If
                    oDatos2 = Nothing
                End While
            Next

            oDatos = Nothing
        Catch ex As Exception
            ' Any unexpected error during the assignment is logged and also sent as an alert email
            ' with code 50002.
            Mdl_Funciones_Comunes.WriteLog("PonerJornadaLigaEliminatoria, Error asignando jornada: . ERR: " & ex.ToString)
            Enviarcorreo(odbcMySQL, "", "Importador de Resultados : Error asignando jornada", "PonerJornadaLigaEliminatoria" & vbNewLine & ex.ToString, 50002)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Returns the highest Jornada of the team's games (home or visitor) in the phase. It returns 0
    ''' when the team has no games, when MAX gives null, or when the query fails.
    ''' </summary>
    Function GetJornadaMasAlta(ByVal idCompe As Integer, ByVal codFase As Integer, ByVal idEquipo As Integer) As Integer
        Dim sql As String
        Dim oDatos As DataTable = Nothing
        Dim MiAdaptador As Odbc.OdbcDataAdapter

        GetJornadaMasAlta = 0
        Try
            sql = "SELECT MAX(Jornada) FROM Calendario WHERE idCompe = " & Trim(idCompe) & " AND CodFase = " & Trim(codFase)
            sql = sql & " AND  (idLoc = " & Trim(idEquipo) & " OR idVis = " & Trim(idEquipo) & ")"
            oDatos = New DataTable
            Try
                MiAdaptador = New Odbc.OdbcDataAdapter(sql, Mdl_Globales.odbcMySQL)
                MiAdaptador.Fill(oDatos)
                MiAdaptador.Dispose()
            Catch ex As Exception
                Mdl_Funciones_Comunes.WriteLog(" GetJornadaMasAlta: SQL sentence " & sql & ". ERR: " & ex.ToString)
                Exit Function
            End Try
            MiAdaptador = Nothing
            If oDatos.Rows.Count > 0 Then
                If Not IsDBNull(oDatos.Rows(0).Item(0)) Then
                    GetJornadaMasAlta = oDatos.Rows(0).Item(0)
                Else
                    GetJornadaMasAlta = 0
                End If
            End If
        Catch ex As Exception
            Mdl_Funciones_Comunes.WriteLog(" GetJornadaMasAlta, ERR: " & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Returns the lowest positive round not yet used by the team in the phase. It reads the team's
    ''' nonzero rounds in ascending order and stops at the first position whose value is above its
    ''' position. For example, rounds 1,2,4 return 3, and no rows return 1. Repeated values push the
    ''' answer up: 1,1,2 returns 4. A failed query is logged and returns 0.
    ''' </summary>
    Function GetJornadaMasBajaLibre(ByVal idCompe As Integer, ByVal codFase As Integer, ByVal idEquipo As Integer) As Integer
        Dim sql As String, sqltmp As String, oDatos2 As DataTable, MiAdaptador As Odbc.OdbcDataAdapter

        GetJornadaMasBajaLibre = 0
        sql = "SELECT Jornada FROM Calendario WHERE idCompe = " & Trim(idCompe) & " AND CodFase = " & Trim(codFase)
        sql = sql & " AND  (idLoc = " & Trim(idEquipo) & " OR idVis = " & Trim(idEquipo) & ")"
        sql = sql & " AND Jornada <> 0"
        sql = sql & " ORDER BY Jornada"
        sqltmp = sql
        oDatos2 = New DataTable()
        Try
            MiAdaptador = New Odbc.OdbcDataAdapter(sql, Mdl_Globales.odbcMySQL)
            MiAdaptador.Fill(oDatos2)
            MiAdaptador.Dispose()
        Catch ex As Exception
            Mdl_Funciones_Comunes.WriteLog(", sqltmp = " & sqltmp & ". Err: " & ex.ToString)
            Exit Function
        End Try
        MiAdaptador = Nothing

        If oDatos2.Rows.Count > 0 Then
            Dim j As Integer
            For j = 0 To oDatos2.Rows.Count - 1
                ' A row j whose value is above j + 1 means round j + 1 was skipped, and that round
                ' is returned.
                If oDatos2.Rows(j).Item("Jornada") > j + 1 Then
                    GetJornadaMasBajaLibre = j + 1
                    Exit For
                End If
            Next
            ' When the loop finishes without Exit For, j equals Rows.Count, so rounds 1,2,3 return
            ' 4. After Exit For, j is below Rows.Count and the value set inside the loop stands.
            If j >= oDatos2.Rows.Count Then GetJornadaMasBajaLibre = j + 1
        Else
            GetJornadaMasBajaLibre = 1
        End If
        oDatos2 = Nothing
    End Function

End Module
