''' <summary>
''' Builds comma-separated per-round strings of points, places and race wins for one rider or, when
''' the rider id is 0, for one team. Every value comes from ClasificacionPruebas through the shared
''' ODBC connection odbcMysql, filtered by the current Datos_Compe.idCompe. Points are stored in
''' tenths and printed with at most one decimal. The SUM variants first fill the module-level
''' ARRAY_PUNTOS_JORNADA, indexed by round number, and then read it back, so each call reallocates
''' that array and discards what an earlier call left in it. Rounds after the current
''' Datos_JOR.idJor print as "-" in the points lists.
''' </summary>
Module Mdl_Xml_CSF_MOTOR

    ''' <summary>
    ''' Counts first places (Puesto = 1) in classification idClf 1 for race ids 1, 20 and 21 across
    ''' the whole competition, filtering by team when idJug is 0. Returns the count as text, or ""
    ''' if the query fails.
    ''' </summary>
    Function CSF_Sacar_Numero_Carreras_Ganadas(idJug As Integer, idEqu As Integer) As String

        CSF_Sacar_Numero_Carreras_Ganadas = ""

        Dim Tbl As DataTable
        Dim Dta As Odbc.OdbcDataAdapter

        ' COUNT(*) always yields one row, so the result is "0" rather than "" when nothing
        ' matches.
        Dim sSQL As String = "SELECT Count(*)  As NCG FROM ClasificacionPruebas"
        sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)

        sSQL = sSQL & "   AND idClf = 1"

        If idJug = 0 Then
            sSQL = sSQL & "   AND idEquipo = " & Trim(idEqu)
        Else
            sSQL = sSQL & "   AND idJugador = " & Trim(idJug)
        End If

        sSQL = sSQL & "   AND idPruebaUnico IN(1, 20, 21)"
        sSQL = sSQL & "   AND Puesto = 1"

        Tbl = New DataTable

        ' On a database error the exception is logged and the function returns the "" set above.
        Try
            Dta = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            Dta.Fill(Tbl)
            Dta.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try

        Dta = Nothing

        If Tbl.Rows.Count > 0 Then
            If Not IsDBNull(Tbl.Rows(0)) Then
                CSF_Sacar_Numero_Carreras_Ganadas = Trim(Tbl.Rows(0).Item("NCG"))
            End If
        End If

        Tbl = Nothing

    End Function


    ''' <summary>
    ''' Per-round points list. Division 10 prints two values per round, race 20 and race 21 joined
    ''' by ";", for example "12;8.5,3;0,-;-". Other divisions print race 1 only, for example
    ''' "25,12.5,-". Each round runs its own query.
    ''' </summary>
    Function CSF_Sacar_Puntos_Carreras(idJug As Integer, idEqu As Integer) As String

        Dim sRet As String = ""

        CSF_Sacar_Puntos_Carreras = ""

        sRet = ""

        For iJor As Short = 1 To Datos_Compe.NJornadas

            Select Case Datos_Compe.Division
                Case 10
                    ' Rounds not yet reached still get a slot, "-" or "-;-", so the list always
                    ' has NJornadas entries.
                    If iJor > Datos_JOR.idJor Then
                        If Trim(sRet) <> "" Then sRet = sRet & ","
                        sRet = sRet & "-;-"
                    Else
                        If Trim(sRet) <> "" Then sRet = sRet & ","
                        ' Jornada_SUM reallocates ARRAY_PUNTOS_JORNADA on every call, so after
                        ' this loop the array holds only the sums from the last call.
                        sRet = sRet & CSF_Sacar_Puntos_Carreras_Jornada_SUM(idJug, idEqu, 20, iJor)
                        If Trim(sRet) <> "" Then sRet = sRet & ";"
                        sRet = sRet & CSF_Sacar_Puntos_Carreras_Jornada_SUM(idJug, idEqu, 21, iJor)
                    End If

                Case Else
                    If iJor > Datos_JOR.idJor Then
                        If Trim(sRet) <> "" Then sRet = sRet & ","
                        sRet = sRet & "-"
                    Else
                        If Trim(sRet) <> "" Then sRet = sRet & ","
                        sRet = sRet & CSF_Sacar_Puntos_Carreras_Jornada(idJug, idEqu, 1, iJor)
                    End If

            End Select

        Next

        CSF_Sacar_Puntos_Carreras = sRet

    End Function

    ''' <summary>
    ''' Per-round point totals across races. Divisions 10, 12 and 13 use the SBK totals, which
    ''' include PuntosVR; other divisions use the Motor totals. Either helper fills column 0 of
    ''' ARRAY_PUNTOS_JORNADA with formatted text or "-", and this loop only joins it.
    ''' </summary>
    Function CSF_Sacar_Puntos_Carreras_SUM(idJug As Integer, idEqu As Integer) As String

        Dim sRet As String = ""

        CSF_Sacar_Puntos_Carreras_SUM = ""

        Select Case Datos_Compe.Division
            Case 10, 12, 13
                CSF_Sacar_Puntos_Carreras_Jornada_Motor_SBK(idJug, idEqu)

                sRet = ""

                For iJor As Short = 1 To Datos_Compe.NJornadas

                    If Trim(sRet) <> "" Then sRet = sRet & ","
                    ' Rounds after the current one print "-" even when the table already has
                    ' points for them.
                    If iJor > Datos_JOR.idJor Then
                        sRet = sRet & "-"
                    Else
                        sRet = sRet & ARRAY_PUNTOS_JORNADA(iJor, 0)
                    End If

                Next


            Case Else
                CSF_Sacar_Puntos_Carreras_Jornada_Motor(idJug, idEqu)

                sRet = ""

                For iJor As Short = 1 To Datos_Compe.NJornadas

                    If Trim(sRet) <> "" Then sRet = sRet & ","
                    If iJor > Datos_JOR.idJor Then
                        sRet = sRet & "-"
                    Else
                        sRet = sRet & ARRAY_PUNTOS_JORNADA(iJor, 0)
                    End If

                Next

        End Select


        CSF_Sacar_Puntos_Carreras_SUM = sRet

    End Function


    ''' <summary>
    ''' Points for one race id in one round. A team (idJug 0) reads the team classification idClf 4,
    ''' and a rider reads idClf 1; only the first matching row counts.
    ''' </summary>
    Function CSF_Sacar_Puntos_Carreras_Jornada(idJug As Integer, idEqu As Integer, idPruebaUnico As Integer, iJor As Short) As String

        Dim sRet As String = ""

        CSF_Sacar_Puntos_Carreras_Jornada = ""

        Dim Tbl As DataTable
        Dim Dta As Odbc.OdbcDataAdapter

        Dim sSQL As String = "SELECT Puntos FROM ClasificacionPruebas"
        sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)

        If idJug = 0 Then
            sSQL = sSQL & "   AND idClf = 4"
            sSQL = sSQL & "   AND idEquipo = " & Trim(idEqu)
        Else
            sSQL = sSQL & "   AND idClf = 1"
            sSQL = sSQL & "   AND idJugador = " & Trim(idJug)
        End If

        sSQL = sSQL & "   AND Jornada = " & Trim(iJor)
        sSQL = sSQL & "   AND idPruebaUnico = " & Trim(idPruebaUnico)

        Tbl = New DataTable

        Try
            Dta = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            Dta.Fill(Tbl)
            Dta.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try

        Dta = Nothing

        ' bPun records whether a row existed, so a stored zero prints "0" while a missing row
        ' prints "-".
        Dim bPun As Boolean
        Dim iPun As Integer

        If Tbl.Rows.Count > 0 Then
            iPun = Tbl.Rows(0).Item("Puntos")
            bPun = True
        End If

        Tbl = Nothing

        Dim iTramos As Integer = 0

        Select Case Datos_Compe.idDeporte
            Case 111 'Motociclismo

                ' Motorcycling riders also get the summed section points (idPruebaUnico 0) of that
                ' round; teams do not.
                If idJug > 0 Then
                    iTramos = CSF_Sacar_Puntos_Carreras_Jornada_Tramos(idJug, idEqu, iJor)
                End If

            Case Else

        End Select

        ' Section points are added before formatting, so a rider with no race row but with section
        ' points shows a number instead of "-".
        iPun = iPun + iTramos

        If iPun = 0 Then
            If bPun = False Then
                sRet = "-"
            Else
                sRet = "0"
            End If
        Else
            ' Values are in tenths. For 125, 125 \ 10 = 12 and 125 Mod 10 = 5, printed "12.5"; 120
            ' prints "12" with no decimal.
            sRet = Trim(iPun \ 10)
            If iPun Mod 10 <> 0 Then
                sRet = sRet & "." & Trim(iPun Mod 10)
            End If
        End If

        CSF_Sacar_Puntos_Carreras_Jornada = sRet

    End Function


    ''' <summary>
    ''' Gives the same output as CSF_Sacar_Puntos_Carreras_Jornada, but sums all non-abandoned
    ''' (Abandono = 0) rows per round for the race id and then picks round iJor.
    ''' </summary>
    Function CSF_Sacar_Puntos_Carreras_Jornada_SUM(idJug As Integer, idEqu As Integer, idPruebaUnico As Integer, iJor As Short) As String

        Dim sRet As String = ""

        CSF_Sacar_Puntos_Carreras_Jornada_SUM = ""

        ' Freshly allocated with Nothing in each slot. A round with no grouped row stays Nothing,
        ' which the test below turns into "-".
        ReDim ARRAY_PUNTOS_JORNADA(Datos_Compe.NJornadas, 1)

        Dim Tbl As DataTable
        Dim Dta As Odbc.OdbcDataAdapter

        Dim sSQL As String = "SELECT Jornada, SUM(Puntos) as Puntos FROM ClasificacionPruebas"
        sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)

        If idJug = 0 Then
            sSQL = sSQL & "   AND idClf = 4"
            sSQL = sSQL & "   AND idEquipo = " & Trim(idEqu)
        Else
            sSQL = sSQL & "   AND idClf = 1"
            sSQL = sSQL & "   AND idJugador = " & Trim(idJug)
        End If

        sSQL = sSQL & "   AND idPruebaUnico = " & Trim(idPruebaUnico)
        sSQL = sSQL & "   AND Abandono = 0"
        sSQL = sSQL & " GROUP BY Jornada"

        Tbl = New DataTable

        Try
            Dta = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            Dta.Fill(Tbl)
            Dta.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try

        Dta = Nothing

        For iC As Integer = 0 To Tbl.Rows.Count - 1
            ' Returned Jornada values must lie within 0..NJornadas, because they index the array
            ' directly outside the Try block. The raw tenths sum is stored here, not formatted
            ' text.
            ARRAY_PUNTOS_JORNADA(Tbl.Rows(iC).Item("Jornada"), 0) = Tbl.Rows(iC).Item("Puntos")
        Next

        Tbl = Nothing

        Dim bPun As Boolean
        Dim iPun As Integer

        If ARRAY_PUNTOS_JORNADA(iJor, 0) IsNot Nothing Then
            iPun = ARRAY_PUNTOS_JORNADA(iJor, 0)
            bPun = True
        End If

        Dim iTramos As Integer = 0

        Select Case Datos_Compe.idDeporte
            Case 111 'Motociclismo

                If idJug > 0 Then
                    iTramos = CSF_Sacar_Puntos_Carreras_Jornada_Tramos(idJug, idEqu, iJor)
                End If

            Case Else

        End Select

        iPun = iPun + iTramos

        If iPun = 0 Then
            If bPun = False Then
                sRet = "-"
            Else
                sRet = "0"
            End If
        Else
            sRet = Trim(iPun \ 10)
            If iPun Mod 10 <> 0 Then
                sRet = sRet & "." & Trim(iPun Mod 10)
            End If
        End If

        CSF_Sacar_Puntos_Carreras_Jornada_SUM = sRet

    End Function

    ''' <summary>
    ''' Fills column 0 of ARRAY_PUNTOS_JORNADA with each round's formatted points total; rounds
    ''' without rows keep "-". Column 1 is only initialised.
    ''' </summary>
    Sub CSF_Sacar_Puntos_Carreras_Jornada_Motor(idJug As Integer, idEqu As Integer)

        ReDim ARRAY_PUNTOS_JORNADA(Datos_Compe.NJornadas, 2)

        ' Prefilling means a query failure or a round with no rows still reads "-" in
        ' CSF_Sacar_Puntos_Carreras_SUM.
        For iJor As Short = 1 To Datos_Compe.NJornadas
            ARRAY_PUNTOS_JORNADA(iJor, 0) = "-"
            ARRAY_PUNTOS_JORNADA(iJor, 1) = "-"
        Next

        Dim Tbl As DataTable
        Dim Dta As Odbc.OdbcDataAdapter

        Dim sSQL As String = "SELECT Jornada, SUM(Puntos) as Puntos FROM ClasificacionPruebas"

        sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)

        If idJug = 0 Then
            sSQL = sSQL & "   AND idClf = 4"
            sSQL = sSQL & "   AND idEquipo = " & Trim(idEqu)
        Else
            sSQL = sSQL & "   AND idClf = 1"
            sSQL = sSQL & "   AND idJugador = " & Trim(idJug)
        End If

        Select Case Datos_Compe.idDeporte
            Case 111 'Motociclismo
                ' Motorcycling counts race 1 plus race ids 40 to 70 and leaves out abandoned
                ' entries. Other sports count every race id below 20, abandoned or not.
                sSQL = sSQL & "   AND (idPruebaUnico = 1 OR (idPruebaUnico >= 40 AND idPruebaUnico <= 70)) "
                sSQL = sSQL & "   AND Abandono = 0"

            Case Else
                sSQL = sSQL & "   AND idPruebaUnico < 20"

        End Select

        sSQL = sSQL & " GROUP BY Jornada"

        Tbl = New DataTable

        Try
            Dta = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            Dta.Fill(Tbl)
            Dta.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try

        Dta = Nothing

        Dim sRet As String

        For iC As Integer = 0 To Tbl.Rows.Count - 1
            ' Uses the same tenths formatting, so a sum of 305 becomes "30.5".
            sRet = Trim(Tbl.Rows(iC).Item("Puntos") \ 10)
            If Tbl.Rows(iC).Item("Puntos") Mod 10 <> 0 Then
                sRet = sRet & "." & Trim(Tbl.Rows(iC).Item("Puntos") Mod 10)
            End If
            ARRAY_PUNTOS_JORNADA(Tbl.Rows(iC).Item("Jornada"), 0) = sRet
        Next

        Tbl = Nothing

    End Sub

    ''' <summary>
    ''' SBK variant that adds PuntosVR to Puntos for race ids 5, 20, 21 and 22 and does not filter
    ''' out abandons. The array layout matches CSF_Sacar_Puntos_Carreras_Jornada_Motor.
    ''' </summary>
    Sub CSF_Sacar_Puntos_Carreras_Jornada_Motor_SBK(idJug As Integer, idEqu As Integer)

        ReDim ARRAY_PUNTOS_JORNADA(Datos_Compe.NJornadas, 2)

        For iJor As Short = 1 To Datos_Compe.NJornadas
            ARRAY_PUNTOS_JORNADA(iJor, 0) = "-"
            ARRAY_PUNTOS_JORNADA(iJor, 1) = "-"
        Next

        Dim Tbl As DataTable
        Dim Dta As Odbc.OdbcDataAdapter

        Dim sSQL As String = "SELECT Jornada, SUM(Puntos + PuntosVR) as Puntos FROM ClasificacionPruebas"

        sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)

        If idJug = 0 Then
            sSQL = sSQL & "   AND idClf = 4"
            sSQL = sSQL & "   AND idEquipo = " & Trim(idEqu)
        Else
            sSQL = sSQL & "   AND idClf = 1"
            sSQL = sSQL & "   AND idJugador = " & Trim(idJug)
        End If

        sSQL = sSQL & "   AND idPruebaUnico IN(5, 20,21,22) "
        sSQL = sSQL & " GROUP BY Jornada"

        Tbl = New DataTable

        Try
            Dta = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            Dta.Fill(Tbl)
            Dta.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try

        Dta = Nothing

        Dim sRet As String

        For iC As Integer = 0 To Tbl.Rows.Count - 1
            sRet = Trim(Tbl.Rows(iC).Item("Puntos") \ 10)
            If Tbl.Rows(iC).Item("Puntos") Mod 10 <> 0 Then
                sRet = sRet & "." & Trim(Tbl.Rows(iC).Item("Puntos") Mod 10)
            End If
            ARRAY_PUNTOS_JORNADA(Tbl.Rows(iC).Item("Jornada"), 0) = sRet
        Next

        Tbl = Nothing

    End Sub


    ''' <summary>
    ''' Sums one rider's section rows (idPruebaUnico 0, idClf 1) for one round, in tenths. Returns 0
    ''' when there are none or the query fails. idEqu does not enter the query.
    ''' </summary>
    Function CSF_Sacar_Puntos_Carreras_Jornada_Tramos(idJug As Integer, idEqu As Integer, iJor As Short) As Integer

        CSF_Sacar_Puntos_Carreras_Jornada_Tramos = 0

        Dim Tbl As DataTable
        Dim Dta As Odbc.OdbcDataAdapter

        Dim sSQL As String = "SELECT Puntos FROM ClasificacionPruebas"
        sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sSQL = sSQL & "   AND idClf = 1"
        sSQL = sSQL & "   AND idJugador = " & Trim(idJug)
        sSQL = sSQL & "   AND idPruebaUnico = 0"
        sSQL = sSQL & "   AND Jornada = " & Trim(iJor)

        Tbl = New DataTable

        Try
            Dta = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            Dta.Fill(Tbl)
            Dta.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try

        Dta = Nothing

        Dim iPuntos As Integer

        ' A round can have several section rows, so all are added: 20 and 15 give 35.
        For iC As Integer = 0 To Tbl.Rows.Count - 1
            iPuntos = iPuntos + Tbl.Rows(iC).Item("Puntos")
        Next

        Tbl = Nothing

        CSF_Sacar_Puntos_Carreras_Jornada_Tramos = iPuntos

    End Function


    ''' <summary>
    ''' Places in classification idClf 99 for one race id, one query per round. Every row found for
    ''' a round is appended, so a round can contribute more than one comma-separated entry; a round
    ''' without rows gives "-".
    ''' </summary>
    Function CSF_Sacar_Puestos_General(idJug As Integer, idEqu As Integer, idPruebaUnico As Integer) As String

        CSF_Sacar_Puestos_General = ""
        Dim sRet As String = ""

        Dim Tbl As DataTable
        Dim Dta As Odbc.OdbcDataAdapter

        For iJor As Short = 1 To Datos_Compe.NJornadas

            Dim sSQL As String = "SELECT * FROM ClasificacionPruebas"
            sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            sSQL = sSQL & "   AND idClf = 99"
            If idJug = 0 Then
                sSQL = sSQL & "   AND idEquipo = " & Trim(idEqu)
            Else
                sSQL = sSQL & "   AND idJugador = " & Trim(idJug)
            End If
            sSQL = sSQL & "   AND idPruebaUnico = " & Trim(idPruebaUnico)
            sSQL = sSQL & "   AND Jornada = " & Trim(iJor)

            Tbl = New DataTable

            Try
                Dta = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
                Dta.Fill(Tbl)
                Dta.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                Exit Function
            End Try

            Dta = Nothing

            If Tbl.Rows.Count > 0 Then
                For iC As Integer = 0 To Tbl.Rows.Count - 1
                    If Trim(sRet) <> "" Then sRet = sRet & ","
                    sRet = sRet & Trim(Tbl.Rows(iC).Item("Puesto"))
                Next
            Else
                If Trim(sRet) <> "" Then sRet = sRet & ","
                sRet = sRet & "-"
            End If

            Tbl = Nothing

        Next

        CSF_Sacar_Puestos_General = sRet

    End Function


    ''' <summary>
    ''' Builds the same places list as CSF_Sacar_Puestos_General from a single query, written into
    ''' ARRAY_PUNTOS_JORNADA by round. When a round has several rows the last one read wins, and
    ''' empty rounds stay "-". Rounds after the current one are not blanked.
    ''' </summary>
    Function CSF_Sacar_Puestos_General_SUM(idJug As Integer, idEqu As Integer, idPruebaUnico As Integer) As String

        CSF_Sacar_Puestos_General_SUM = ""
        Dim sRet As String


        ReDim ARRAY_PUNTOS_JORNADA(Datos_Compe.NJornadas, 2)
        For iJor As Short = 1 To Datos_Compe.NJornadas
            ARRAY_PUNTOS_JORNADA(iJor, 0) = "-"
            ARRAY_PUNTOS_JORNADA(iJor, 1) = "-"
        Next

        Dim Tbl As DataTable
        Dim Dta As Odbc.OdbcDataAdapter

        Dim sSQL As String = "SELECT * FROM ClasificacionPruebas"
        sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sSQL = sSQL & "   AND idClf = 99"
        If idJug = 0 Then
            sSQL = sSQL & "   AND idEquipo = " & Trim(idEqu)
        Else
            sSQL = sSQL & "   AND idJugador = " & Trim(idJug)
        End If
        sSQL = sSQL & "   AND idPruebaUnico = " & Trim(idPruebaUnico)

        Tbl = New DataTable

        Try
            Dta = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            Dta.Fill(Tbl)
            Dta.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try

        Dta = Nothing

        ' As with the points arrays, each Jornada must lie within 0..NJornadas to be a valid
        ' index.
        For iC As Integer = 0 To Tbl.Rows.Count - 1
            ARRAY_PUNTOS_JORNADA(Tbl.Rows(iC).Item("Jornada"), 0) = Tbl.Rows(iC).Item("Puesto")
        Next

        Tbl = Nothing

        sRet = ""
        ' Each round contributes exactly one entry, so the result has NJornadas comma-separated
        ' values, for example "3,1,-".
        For iJor As Short = 1 To Datos_Compe.NJornadas
            If Trim(sRet) <> "" Then sRet = sRet & ","
            sRet = sRet & ARRAY_PUNTOS_JORNADA(iJor, 0)
        Next

        CSF_Sacar_Puestos_General_SUM = sRet

    End Function


End Module
