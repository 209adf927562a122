''' <summary>
''' Builds comma-separated per-round strings of points, positions and win counts for a player or a
''' team, reading the ClasificacionPruebas table through the shared ODBC connection odbcMysql. Every
''' query is assembled in the shared sql variable and filtered by the current competition in
''' Datos_Compe; a player id of 0 switches the filter to the team id. Points are stored in tenths
''' and rendered as a whole part plus one decimal digit, with "-" marking rounds without data or
''' beyond the current round Datos_JOR.idJor. Several routines fill the shared ARRAY_PUNTOS_JORNADA
''' indexed by round number, and the _SUM string builders read it right after filling it, so a call
''' that redimensions it in between would erase those values. Query failures are written with
''' WriteLog and produce an empty or "-" result instead of an exception.
''' </summary>
Module Mdl_Xml_CSF_MOTOR

    ' Clasificaciones
    '===========================================================  '

    Public Function CSF_Sacar_Numero_Carreras_Ganadas(ByVal idJug As Integer, ByVal idEqu As Integer) As String
        ' Stays "" if the query fails, so callers get an empty string rather than "0" in that
        ' case.
        Dim NroCG As String = ""
        Dim da As Odbc.OdbcDataAdapter
        ' Chequeo si el jugador líder gana carreras
        sql = "SELECT Count(*)  As NCG FROM ClasificacionPruebas"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND idClf = 1"
        ' A player id of 0 selects the team filter; unlike the points queries, idClf stays 1 here
        ' for both cases.
        If idJug = 0 Then
            sql = sql & "   AND idEquipo = " & Trim(idEqu)
        Else
            sql = sql & "   AND idJugador = " & Trim(idJug)
        End If
        ' Only first places in pruebas 1, 20 and 21 count as wins.
        sql = sql & "   AND idPruebaUnico IN(1, 20, 21)"
        sql = sql & "   AND Puesto = 1"
        Dim dt As New DataTable
        Try
            da = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            da.Fill(dt)
            da.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Return NroCG
        End Try
        da = Nothing
        ' Count(*) returns a single row even when nothing matches, so the result is "0" in that
        ' case; three matching rows give "3".
        If dt.Rows.Count > 0 Then
            If Not IsDBNull(dt.Rows(0)) Then
                NroCG = Trim(dt.Rows(0)("NCG"))
            End If
        End If
        dt = Nothing
        Return NroCG
    End Function

    ''' <summary>
    ''' Builds one entry per round from 1 to NJornadas, running a query per played round. For
    ''' Division 10 each entry holds the prueba 20 and prueba 21 values joined by ";", otherwise the
    ''' prueba 1 value. Example with Division 10, three rounds and current round 2:
    ''' "12;8.5,10;0,-;-".
    ''' </summary>
    Public Function CSF_Sacar_Puntos_Carreras(ByVal idJug As Integer, ByVal idEqu As Integer) As String
        Dim s As String = ""
        Dim Puntos_Jor As String = ""
        CSF_Sacar_Puntos_Carreras = ""
        For i As Int16 = 1 To Datos_Compe.NJornadas
            Select Case Datos_Compe.Division
                Case Is = 10
                    ' Rounds after the current round are not queried and print as "-;-", so the
                    ' entry count stays NJornadas.
                    If i > Datos_JOR.idJor Then
                        If Trim(s) <> "" Then s = s & ","
                        s = s & "-;-"
                    Else
                        If Trim(s) <> "" Then s = s & ","
                        ' Each _SUM call redimensions ARRAY_PUNTOS_JORNADA, so after this loop the
                        ' array holds the raw prueba 21 sums from the last call, not formatted
                        ' values.
                        s = s & CSF_Sacar_Puntos_Carreras_Jornada_SUM(idJug, idEqu, 20, i)
                        If Trim(s) <> "" Then s = s & ";"
                        s = s & CSF_Sacar_Puntos_Carreras_Jornada_SUM(idJug, idEqu, 21, i)
                    End If
                Case Else
                    If i > Datos_JOR.idJor Then
                        If Trim(s) <> "" Then s = s & ","
                        s = s & "-"
                    Else
                        If Trim(s) <> "" Then s = s & ","
                        ' Per-round value for prueba 1; in sport 111 it also includes the player's
                        ' timed-section points.
                        s = s & CSF_Sacar_Puntos_Carreras_Jornada(idJug, idEqu, 1, i)
                    End If
            End Select
        Next
        CSF_Sacar_Puntos_Carreras = s
    End Function

    ''' <summary>
    ''' Fills ARRAY_PUNTOS_JORNADA with one grouped query and then reads it back, one query instead
    ''' of one per round. Divisions 10, 12 and 13 add PuntosVR and use pruebas 5, 20, 21 and 22; the
    ''' other divisions use the plain points query.
    ''' </summary>
    Public Function CSF_Sacar_Puntos_Carreras_SUM(ByVal idJug As Integer, ByVal idEqu As Integer) As String
        Dim s As String = ""
        Dim Puntos_Jor As String = ""
        Dim Puntos_JorVR As String = ""
        CSF_Sacar_Puntos_Carreras_SUM = ""
        Select Case Datos_Compe.Division
            Case Is = 10, 12, 13
                ' Must run before the loop below, because the loop only reads the array this call
                ' filled.
                CSF_Sacar_Puntos_Carreras_Jornada_Motor_SBK(idJug, idEqu)
                s = ""
                For i As Int16 = 1 To Datos_Compe.NJornadas
                    If Trim(s) <> "" Then s = s & ","
                    ' The current-round cutoff is applied here too, so a stored value for a later
                    ' round is printed as "-".
                    If i > Datos_JOR.idJor Then
                        s = s & "-"
                    Else
                        s = s & ARRAY_PUNTOS_JORNADA(i, 0)
                    End If
                Next
            Case Else
                ' Both branches format the list the same way; only the filling routine differs.
                CSF_Sacar_Puntos_Carreras_Jornada_Motor(idJug, idEqu)
                s = ""
                For i As Int16 = 1 To Datos_Compe.NJornadas
                    If Trim(s) <> "" Then s = s & ","
                    If i > Datos_JOR.idJor Then
                        s = s & "-"
                    Else
                        s = s & ARRAY_PUNTOS_JORNADA(i, 0)
                    End If
                Next
        End Select
        CSF_Sacar_Puntos_Carreras_SUM = s
    End Function

    ''' <summary>
    ''' Replaces ARRAY_PUNTOS_JORNADA with per-round point sums, already formatted as text, in
    ''' column 0. Rounds with no matching rows, or every round if the query fails, keep "-".
    ''' </summary>
    Public Sub CSF_Sacar_Puntos_Carreras_Jornada_Motor(ByVal idJug As Integer, ByVal idEqu As Integer)
        ' ReDim without Preserve discards values left by earlier calls; index 0 of the round
        ' dimension is allocated but not set by the loop below.
        ReDim ARRAY_PUNTOS_JORNADA(Datos_Compe.NJornadas, 2)
        '  0: Puntos final de repetancion
        '  1: Puntos sin repetancion MOTOR "-" siembre ya que no hay repetancion
        '  2: no se usa.
        For i As Int16 = 1 To Datos_Compe.NJornadas
            ' Column 1 is only set to "-" and is not filled with points by this routine.
            ARRAY_PUNTOS_JORNADA(i, 0) = "-"
            ARRAY_PUNTOS_JORNADA(i, 1) = "-"
        Next
        '------------------------------------------'
        sql = "SELECT Jornada, SUM(Puntos) as Puntos FROM ClasificacionPruebas"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        If idJug = 0 Then
            ' Team totals come from classification 4, player totals from classification 1.
            sql = sql & "   AND idClf = 4"
            sql = sql & "   AND idEquipo = " & Trim(idEqu)
        Else
            sql = sql & "   AND idClf = 1"
            sql = sql & "   AND idJugador = " & Trim(idJug)
        End If
        ' Sport 111 counts prueba 1 and pruebas 40 to 70, leaving out rows marked as abandoned;
        ' other sports count pruebas 0 and 1 whatever their Abandono value.
        If Datos_Compe.idDeporte = 111 Then
            sql = sql & "   AND (idPruebaUnico = 1 OR (idPruebaUnico >= 40 AND idPruebaUnico <= 70)) "
            sql = sql & "   AND Abandono = 0"
        Else
            sql = sql & "   AND idPruebaUnico IN(0, 1) "
        End If
        sql = sql & " GROUP BY Jornada"


        Dim dt As New DataTable
        Dim da As Odbc.OdbcDataAdapter
        Dim Puntos As String
        Try
            da = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            da.Fill(dt)
            da.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        da = Nothing
        For i As Integer = 0 To dt.Rows.Count - 1
            ' Sums are in tenths: 125 becomes "12" and then "12.5", while 120 stays "12" with no
            ' decimal part.
            Puntos = Trim(dt.Rows(i)("Puntos") \ 10)
            If dt.Rows(i)("Puntos") Mod 10 <> 0 Then Puntos = Puntos & "." & Trim(dt.Rows(i)("Puntos") Mod 10)
            ' The Jornada column is used directly as the array index, so it must lie within 0 to
            ' NJornadas.
            ARRAY_PUNTOS_JORNADA(dt.Rows(i)("Jornada"), 0) = Puntos
        Next
        dt = Nothing
    End Sub

    ''' <summary>
    ''' Same as the plain version, but each row contributes Puntos plus PuntosVR, and only pruebas
    ''' 5, 20, 21 and 22 are summed, with no Abandono filter.
    ''' </summary>
    Public Sub CSF_Sacar_Puntos_Carreras_Jornada_Motor_SBK(ByVal idJug As Integer, ByVal idEqu As Integer)
        ReDim ARRAY_PUNTOS_JORNADA(Datos_Compe.NJornadas, 2)
        '  0: Puntos final de repetancion
        '  1: Puntos sin repetancion MOTOR "-" siembre ya que no hay repetancion
        '  2: no se usa.
        For i As Int16 = 1 To Datos_Compe.NJornadas
            ARRAY_PUNTOS_JORNADA(i, 0) = "-"
            ARRAY_PUNTOS_JORNADA(i, 1) = "-"
        Next
        '------------------------------------------'
        sql = "SELECT Jornada, SUM(Puntos + PuntosVR) as Puntos FROM ClasificacionPruebas"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        If idJug = 0 Then
            sql = sql & "   AND idClf = 4"
            sql = sql & "   AND idEquipo = " & Trim(idEqu)
        Else
            sql = sql & "   AND idClf = 1"
            sql = sql & "   AND idJugador = " & Trim(idJug)
        End If
        sql = sql & "   AND idPruebaUnico IN(5, 20,21,22) "
        sql = sql & " GROUP BY Jornada"

        Dim dt As New DataTable
        Dim da As Odbc.OdbcDataAdapter
        Dim Puntos As String
        Try
            da = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            da.Fill(dt)
            da.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        da = Nothing
        For i As Integer = 0 To dt.Rows.Count - 1
            Puntos = Trim(dt.Rows(i)("Puntos") \ 10)
            If dt.Rows(i)("Puntos") Mod 10 <> 0 Then Puntos = Puntos & "." & Trim(dt.Rows(i)("Puntos") Mod 10)
            ARRAY_PUNTOS_JORNADA(dt.Rows(i)("Jornada"), 0) = Puntos
        Next
        dt = Nothing
    End Sub

    ''' <summary>
    ''' Returns the formatted points of one prueba in one round. A missing row gives "-", a row with
    ''' zero points gives "0", and a non-zero total is rendered from tenths, e.g. 85 gives "8.5".
    ''' </summary>
    Public Function CSF_Sacar_Puntos_Carreras_Jornada(ByVal idJug As Integer, ByVal idEqu As Integer, ByVal idPruebaUnico As Integer, ByVal iJor As Int16) As String
        CSF_Sacar_Puntos_Carreras_Jornada = ""
        Dim existePuntos As Boolean
        Dim Puntos As Integer
        Dim PuntosFin As String = ""
        sql = "SELECT Puntos FROM ClasificacionPruebas"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        If idJug = 0 Then
            sql = sql & "   AND idClf = 4"
            sql = sql & "   AND idEquipo = " & Trim(idEqu)
        Else
            sql = sql & "   AND idClf = 1"
            sql = sql & "   AND idJugador = " & Trim(idJug)
        End If
        sql = sql & "   AND Jornada = " & Trim(iJor)
        sql = sql & "   AND idPruebaUnico = " & Trim(idPruebaUnico)
        Dim dt As New DataTable
        Dim da As Odbc.OdbcDataAdapter
        ' Compruebo si es carrera está de la jornada
        Try
            da = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            da.Fill(dt)
            da.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        da = Nothing
        If dt.Rows.Count > 0 Then
            ' Only the first matching row is read; further rows for the same prueba and round are
            ' ignored.
            Puntos = (dt.Rows(0)("Puntos"))
            existePuntos = True
        End If
        dt = Nothing

        ' Suma de puntos tramos cronometrados + carrera 5 MXL
        Dim PuntosCron As Integer = 0
        ' For sport 111 a player's timed-section points from prueba 0 are added on top; teams get
        ' no such addition.
        Select Case Datos_Compe.idDeporte
            Case 111
                If idJug > 0 Then
                    PuntosCron = CSF_Sacar_Puntos_Carreras_Jornada_Tramos(idJug, idEqu, iJor)
                End If
        End Select

        Puntos = Puntos + PuntosCron

        ' A total of zero is told apart by existePuntos: no row gives "-", a zero row gives "0".
        ' With no row but timed-section points, the non-zero sum is shown instead of "-".
        Select Case Puntos
            Case Is = 0
                If Not existePuntos Then PuntosFin = "-" Else PuntosFin = "0"
            Case Else
                PuntosFin = Trim(Puntos \ 10)
                If Puntos Mod 10 <> 0 Then PuntosFin = PuntosFin & "." & Trim(Puntos Mod 10)
        End Select

        CSF_Sacar_Puntos_Carreras_Jornada = PuntosFin
    End Function

    ''' <summary>
    ''' Same result as CSF_Sacar_Puntos_Carreras_Jornada, but the prueba is summed per round over
    ''' non-abandoned rows with one query covering every round, and the requested round is picked
    ''' from that result.
    ''' </summary>
    Public Function CSF_Sacar_Puntos_Carreras_Jornada_SUM(ByVal idJug As Integer, ByVal idEqu As Integer, ByVal idPruebaUnico As Integer, ByVal iJor As Int16) As String
        CSF_Sacar_Puntos_Carreras_Jornada_SUM = ""
        Dim existePuntos As Boolean
        Dim Puntos As Integer
        Dim PuntosFin As String = ""
        Dim dt As New DataTable
        Dim da As Odbc.OdbcDataAdapter
        ' Clears the shared array on every call, so values filled earlier by the Motor routines
        ' are lost; after the loop it holds raw tenths sums per round, not formatted text, and
        ' Nothing for rounds without rows.
        ReDim ARRAY_PUNTOS_JORNADA(Datos_Compe.NJornadas, 2)
        sql = "SELECT Jornada, SUM(Puntos) as Puntos FROM ClasificacionPruebas"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        If idJug = 0 Then
            sql = sql & "   AND idClf = 4"
            sql = sql & "   AND idEquipo = " & Trim(idEqu)
        Else
            sql = sql & "   AND idClf = 1"
            sql = sql & "   AND idJugador = " & Trim(idJug)
        End If
        sql = sql & "   AND idPruebaUnico = " & Trim(idPruebaUnico)
        sql = sql & "   AND Abandono = 0"
        sql = sql & " GROUP BY Jornada"
        ' Compruebo si es carrera está de la jornada
        Try
            da = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            da.Fill(dt)
            da.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        da = Nothing
        For i As Integer = 0 To dt.Rows.Count - 1
            ARRAY_PUNTOS_JORNADA(dt.Rows(i)("Jornada"), 0) = dt.Rows(i)("Puntos")
            ' Puntos and existePuntos are set only for the requested round; other rows just feed
            ' the array.
            If CInt(dt.Rows(i)("Jornada")) = iJor Then
                Puntos = CInt(dt.Rows(i)("Puntos"))
                existePuntos = True
            End If
        Next
        dt = Nothing

        ' Suma de puntos tramos cronometrados + carrera 5 MXL
        Dim PuntosCron As Integer = 0
        Select Case Datos_Compe.idDeporte
            Case 111
                If idJug > 0 Then
                    PuntosCron = CSF_Sacar_Puntos_Carreras_Jornada_Tramos(idJug, idEqu, iJor)
                End If
        End Select
        Puntos = Puntos + PuntosCron

        Select Case Puntos
            Case Is = 0
                If Not existePuntos Then PuntosFin = "-" Else PuntosFin = "0"
            Case Else
                PuntosFin = Trim(Puntos \ 10)
                If Puntos Mod 10 <> 0 Then PuntosFin = PuntosFin & "." & Trim(Puntos Mod 10)
        End Select

        CSF_Sacar_Puntos_Carreras_Jornada_SUM = PuntosFin
    End Function

    ''' <summary>
    ''' Adds up the prueba 0 points of one player in one round, which callers add as the
    ''' timed-section points. Returns 0 when there are no rows or the query fails.
    ''' </summary>
    Public Function CSF_Sacar_Puntos_Carreras_Jornada_Tramos(ByVal idJug As Integer, ByVal idEqu As Integer, ByVal iJor As Int16) As Integer
        CSF_Sacar_Puntos_Carreras_Jornada_Tramos = 0
        Dim Puntos As Integer
        sql = "SELECT Puntos FROM ClasificacionPruebas"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND idClf = 1"
        sql = sql & "   AND idJugador = " & Trim(idJug)
        sql = sql & "   AND idPruebaUnico = 0"
        sql = sql & "   AND Jornada = " & Trim(iJor)
        Dim dt As New DataTable
        Dim da As Odbc.OdbcDataAdapter
        ' Compruebo si es carrera está de la jornada
        Try
            da = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            da.Fill(dt)
            da.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try
        da = Nothing
        ' Unlike the single-row lookups, every matching row is summed, so several timed sections
        ' in a round add up.
        For i As Integer = 0 To dt.Rows.Count - 1
            Puntos += dt.Rows(i)("Puntos")
        Next
        dt = Nothing

        CSF_Sacar_Puntos_Carreras_Jornada_Tramos = Puntos
    End Function

    ''' <summary>
    ''' Builds the position list from classification 99, one query per round from 1 to NJornadas.
    ''' Each matching row adds its Puesto, so a round with two rows adds two entries and a round
    ''' with none adds "-". Rounds after the current one are not cut off here.
    ''' </summary>
    Public Function CSF_Sacar_Puestos_General(ByVal idJug As Integer, ByVal idEqu As Integer, ByVal idPruebaUnico As Integer) As String
        CSF_Sacar_Puestos_General = ""
        Dim Puestos As String = ""
        Dim dt As DataTable
        Dim da As Odbc.OdbcDataAdapter
        For i As Int16 = 1 To Datos_Compe.NJornadas
            sql = "SELECT * FROM ClasificacionPruebas"
            sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            sql = sql & "   AND idClf = 99"
            If idJug = 0 Then
                sql = sql & "   AND idEquipo = " & Trim(idEqu)
            Else
                sql = sql & "   AND idJugador = " & Trim(idJug)
            End If
            sql = sql & "   AND idPruebaUnico = " & Trim(idPruebaUnico)
            sql = sql & "   AND Jornada = " & Trim(i)
            ' Compruebo si es carrera está de la jornada
            dt = New DataTable
            Try
                da = New Odbc.OdbcDataAdapter(sql, odbcMysql)
                da.Fill(dt)
                da.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                ' Exit Function returns the value set at the start, so a failure in any round
                ' discards the positions already collected and yields "".
                Exit Function
            End Try
            da = Nothing
            If dt.Rows.Count > 0 Then
                For j As Integer = 0 To dt.Rows.Count - 1
                    If Trim(Puestos) <> "" Then Puestos = Puestos & ","
                    Puestos = Puestos & Trim(dt.Rows(j)("Puesto"))
                Next
            Else
                If Trim(Puestos) <> "" Then Puestos = Puestos & ","
                Puestos = Puestos & "-"
            End If
            dt = Nothing
        Next
        CSF_Sacar_Puestos_General = Puestos
    End Function

    ''' <summary>
    ''' Same positions as CSF_Sacar_Puestos_General but from one query over all rounds, written into
    ''' ARRAY_PUNTOS_JORNADA by round. The output has exactly NJornadas entries; if a round has
    ''' several rows the last one read wins, and rounds without rows keep "-".
    ''' </summary>
    Public Function CSF_Sacar_Puestos_General_SUM(ByVal idJug As Integer, ByVal idEqu As Integer, ByVal idPruebaUnico As Integer) As String
        CSF_Sacar_Puestos_General_SUM = ""
        Dim Puestos As String = ""
        Dim dt As DataTable
        Dim da As Odbc.OdbcDataAdapter
        ReDim ARRAY_PUNTOS_JORNADA(Datos_Compe.NJornadas, 2)
        For i As Int16 = 1 To Datos_Compe.NJornadas
            ARRAY_PUNTOS_JORNADA(i, 0) = "-"
            ARRAY_PUNTOS_JORNADA(i, 1) = "-"
        Next
        sql = "SELECT * FROM ClasificacionPruebas"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND idClf = 99"
        If idJug = 0 Then
            sql = sql & "   AND idEquipo = " & Trim(idEqu)
        Else
            sql = sql & "   AND idJugador = " & Trim(idJug)
        End If
        sql = sql & "   AND idPruebaUnico = " & Trim(idPruebaUnico)
        ' Compruebo si es carrera está de la jornada
        dt = New DataTable
        Try
            da = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            da.Fill(dt)
            da.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            ' On failure the function returns "" even though the array was already reset to "-".
            Exit Function
        End Try
        da = Nothing
        For j As Integer = 0 To dt.Rows.Count - 1
            ' Jornada is the array index here too, so its values must lie within 0 to NJornadas.
            ARRAY_PUNTOS_JORNADA(dt.Rows(j)("Jornada"), 0) = dt.Rows(j)("Puesto")
        Next
        dt = Nothing
        For i As Int16 = 1 To Datos_Compe.NJornadas
            If Trim(Puestos) <> "" Then Puestos = Puestos & ","
            Puestos = Puestos & ARRAY_PUNTOS_JORNADA(i, 0)
        Next
        CSF_Sacar_Puestos_General_SUM = Puestos
    End Function

End Module
