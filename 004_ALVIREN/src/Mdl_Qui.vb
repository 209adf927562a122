' Refreshes the results of one pool round (jornada) from the match calendar and rolls them up into
' a round state. ACTUALIZA_QUI_Preparar finds the pool competition id when none is set and loads
' that competition's data, then calls ACTUALIZA_QUI_Actualiza_Estado. That method picks the round
' if needed and, through ACTUALIZA_QUI_Sacar_Signo_Partido, copies scores, signs and state from
' Calendario into each Quiniela_Calendario row. It then writes the round state to
' Quiniela_Jornadas. Sacar_Signo_Partido hands its result back through the shared Signos_Quiniela
' structure, so the caller reads it right after each call. The query methods share the sql
' variable and the odbcMysql connection, and they catch errors, returning negative codes or
' cleared values instead of rethrowing.
Imports System.Data.SqlClient
Imports System.Data.Odbc

Imports <xmlns:ns="http://www.microsoft.com/developer/dotnet/schema/2003/01/main.xsd">


Module Mdl_Qui
    '*************************************************
    '* ACTUALIZA_QUI_Preparar
    '*************************************************
    Public Function ACTUALIZA_QUI_Preparar(ByRef sMensaje As String) As Short
        '------------------------------------------------------
        ' 0 -> Partidos actualizados
        '<0 -> Error
        '------------------------------------------------------

        Dim iRet As Short

        ' Zero means no competition is chosen yet; the id found is stored back in Datos_Param, so
        ' later calls skip the lookup.
        If Datos_Param.iCom = 0 Then
            Datos_Param.iCom = QUI_Sacar_id_Competicion()
            ' On a failed lookup the id goes back to 0, so the next call tries again instead of
            ' keeping -1.
            If Datos_Param.iCom = -1 Then
                Datos_Param.iCom = 0
                sMensaje = "ERROR. NO SE PUEDE IDENTIFICAR EL ID DE LA COMPETICIÓN DE QUINIELA"
                ACTUALIZA_QUI_Preparar = -2007
                Exit Function
            End If
        End If

        ' When the competition data cannot be loaded, the state update is skipped and -2008 is
        ' returned.
        If Sacar_Datos_Competicion(Datos_Param.iCom) = True Then
            iRet = ACTUALIZA_QUI_Actualiza_Estado(sMensaje)
        Else
            iRet = -2008
        End If

        ' Only a non-negative result clears bErrorGenerando; a failure leaves the flag as it was.
        If iRet >= 0 Then
            bErrorGenerando = False
        End If

        ' The result is the count from ACTUALIZA_QUI_Actualiza_Estado, for example 12 when 12 rows
        ' end in a state other than 7, or a negative error code.
        ACTUALIZA_QUI_Preparar = iRet

    End Function

    '*************************************************
    '* ACTUALIZA_QUI_Actualiza_Estado
    '*************************************************
    Public Function ACTUALIZA_QUI_Actualiza_Estado(ByRef sMensaje As String) As Short
        '------------------------------------------------------
        ' >=0 -> Todo Ok
        '-99 -> Error
        '------------------------------------------------------
        Dim iRet As Short
        Dim cBuilder As Odbc.OdbcCommandBuilder
        Dim ds As DataSet
        Dim Dt As DataTable
        Dim iFila As Integer
        Dim da As Odbc.OdbcDataAdapter
        Dim salida As String
        Dim iPartidosTerminados As Short
        Dim cont_PARTIDOS As Short

        ' This default of 0 is also what comes back when no pending round is found.
        ACTUALIZA_QUI_Actualiza_Estado = 0
        iRet = 0

        ' When no round is set, the first round in JornadaQuiniela order with a state below 7 is
        ' used and kept in Datos_Param.idJor for later calls.
        If Datos_Param.idJor = 0 Then
            Try
                sql = "SELECT * FROM Quiniela_Calendario"
                sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Compe.idCompe)
                sql = sql & "   AND idEstado < 7"
                sql = sql & " ORDER BY JornadaQuiniela"

                Dt = New DataTable
                Try
                    da = New Odbc.OdbcDataAdapter(sql, odbcMysql)
                    da.Fill(Dt)
                    da.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    ACTUALIZA_QUI_Actualiza_Estado = -99

                    Exit Function
                End Try
                da = Nothing

                ' Rows are sorted ascending, so row 0 is the lowest pending round; with no rows
                ' idJor stays 0 and the method returns 0 without writing anything.
                If Dt.Rows.Count > 0 Then
                    Datos_Param.idJor = Dt.Rows(0).Item("JornadaQuiniela")
                End If
                Dt = Nothing

                If Datos_Param.idJor = 0 Then
                    Exit Function
                End If

            Catch ex As Exception
                ACTUALIZA_QUI_Actualiza_Estado = -99
                Exit Function
            End Try
        End If

        ' Rows flagged NoActualizar are left out, so they are neither refreshed nor counted below.
        sql = "SELECT * FROM Quiniela_Calendario"
        sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND JornadaQuiniela = " & Trim(Datos_Param.idJor)
        sql = sql & "   AND NoActualizar = 0"

        Try
            da = New Odbc.OdbcDataAdapter(sql, odbcMysql)
            ' The command builder derives UPDATE statements from this SELECT *, which lets
            ' da.Update write the edited rows back; this needs the table's key columns in the
            ' result.
            cBuilder = New Odbc.OdbcCommandBuilder(da)
            ds = New DataSet
            da.Fill(ds)
        Catch ex As Exception
            WriteLog(ex.ToString)
            ACTUALIZA_QUI_Actualiza_Estado = -99

            Exit Function
        End Try

        ' Each row is looked up in Calendario by its idCompe and idCal, and Orden is passed as the
        ' box number, which decides the sign format for box 15.
        For iFila = 0 To ds.Tables(0).Rows.Count - 1
            cont_PARTIDOS = cont_PARTIDOS + 1

            ACTUALIZA_QUI_Sacar_Signo_Partido(ds.Tables(0).Rows(iFila).Item("idCompe"), ds.Tables(0).Rows(iFila).Item("idCal"), ds.Tables(0).Rows(iFila).Item("Orden"))

            ' The values are copied from Signos_Quiniela before the next row's call overwrites
            ' them; a match not found or outside states 1 to 8 writes scores -1, empty signs and
            ' state 0.
            ds.Tables(0).Rows(iFila).Item("ResLoc") = Signos_Quiniela.iResLoc
            ds.Tables(0).Rows(iFila).Item("ResVis") = Signos_Quiniela.iResVis
            ds.Tables(0).Rows(iFila).Item("Signo") = Signos_Quiniela.sSigno_FIN
            ds.Tables(0).Rows(iFila).Item("SignoP") = Signos_Quiniela.sSigno_PRO
            ds.Tables(0).Rows(iFila).Item("idEstado") = Signos_Quiniela.idEstado

            ' The counter adds every row whose new state is not 7, so a row reset to state 0 is
            ' counted as well.
            Select Case Signos_Quiniela.idEstado
                Case 7
                'ยกOJO! Ponemos el estado a Terminados pero de momento no lo consideramos terminado para cambiar el estado de Quiniela_Jornadas
                Case Else
                    iPartidosTerminados = iPartidosTerminados + 1
            End Select

        Next

        ' A single Update call sends every changed row; if it fails, -99 is returned before
        ' Quiniela_Jornadas is touched.
        Try
            da.Update(ds)
        Catch ex As Exception
            WriteLog(ex.ToString)
            ACTUALIZA_QUI_Actualiza_Estado = -99

            Exit Function
        End Try

        ds = Nothing
        cBuilder = Nothing
        da = Nothing

        'Actualizamos Quiniela_Jornadas
        Try
            ' A zero count means every selected row is in state 7, or no row was selected at all;
            ' both cases set the round to state 7.
            If iPartidosTerminados = 0 Then '---> Nos retornarán (por el proceso de ACT_clas) como mínimo la Cabecera del partido y con estado 0
                sql = "UPDATE Quiniela_Jornadas SET idEstado = 7"
                sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Compe.idCompe)
                sql = sql & "   AND JornadaQuiniela = " & Trim(Datos_Param.idJor)
                salida = ExecuteSqlSentence(odbcMysql, sql)
            Else
                ' Example: 15 rows with 3 in state 7 gives a count of 12, and 15 > 12 sets the
                ' round to state 1. When no row is in state 7, the round state is left unchanged.
                If cont_PARTIDOS > iPartidosTerminados Then '---> si quedan partidos por empezar a jugar
                    sql = "UPDATE Quiniela_Jornadas SET idEstado = 1"
                    sql = sql & " WHERE idCompeQuiniela = " & Trim(Datos_Compe.idCompe)
                    sql = sql & "   AND JornadaQuiniela = " & Trim(Datos_Param.idJor)
                    salida = ExecuteSqlSentence(odbcMysql, sql)
                End If
            End If

            ' The return value is that non-7 count, not the number of rows processed.
            ACTUALIZA_QUI_Actualiza_Estado = iPartidosTerminados

        Catch ex As Exception
            ACTUALIZA_QUI_Actualiza_Estado = -99
        End Try

    End Function

    ''' <summary>
    ''' Scores reset to -1 so an unknown result is told apart from a real score of 0.
    ''' </summary>
    Private Sub LimpiarSignosQuiniela()
        Signos_Quiniela.sSigno_FIN = ""
        Signos_Quiniela.sSigno_PRO = ""
        Signos_Quiniela.idEstado = 0
        Signos_Quiniela.iResLoc = -1
        Signos_Quiniela.iResVis = -1
    End Sub

    '*************************************************
    '* ACTUALIZA_QUI_Sacar_Signo_Partido
    '*************************************************
    Public Sub ACTUALIZA_QUI_Sacar_Signo_Partido(ByVal iCom As Integer, ByVal idCal As Integer, ByVal iCasilla As Short)
        '-----------------------------------------------
        ' Saca el Signo de un partido concreto
        ' Partido de Quiniela
        '-----------------------------------------------
        Dim Dt_Cal As DataTable
        Dim da As Odbc.OdbcDataAdapter
        Dim sGol As String = ""
        Dim sGol2 As String = ""
        Dim ploc As Object
        Dim p1 As Object


        Try

            ' Clearing first makes every early exit leave cleared values instead of the previous
            ' match's.
            LimpiarSignosQuiniela()

            sql = "SELECT idEstado, ResLoc, ResVis FROM Calendario"
            sql = sql & " WHERE idCompe = " & Trim(iCom)
            sql = sql & "   AND idCal   = " & Trim(idCal)

            Dt_Cal = New DataTable
            Try
                da = New Odbc.OdbcDataAdapter(sql, odbcMysql)
                da.Fill(Dt_Cal)
                da.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                Exit Sub
            End Try
            da = Nothing

            If Dt_Cal.Rows.Count > 0 Then
                ' Only calendar states 1 to 8 fill in scores and signs; both comparisons are
                ' evaluated, since And does not short-circuit.
                If Dt_Cal.Rows(0).Item("idEstado") > 0 And Dt_Cal.Rows(0).Item("idEstado") < 9 Then
                    Signos_Quiniela.iResLoc = Dt_Cal.Rows(0).Item("ResLoc")
                    Signos_Quiniela.iResVis = Dt_Cal.Rows(0).Item("ResVis")

                    ploc = Dt_Cal.Rows(0).Item("ResLoc")

                    ' The comparisons are late-bound on the row values. Example: 2-1 gives "1",
                    ' 1-1 gives "X" and 0-2 gives "2".
                    If ploc > Dt_Cal.Rows(0).Item("ResVis") Then
                        Signos_Quiniela.sSigno_PRO = "1"
                    Else
                        If ploc = Dt_Cal.Rows(0).Item("ResVis") Then
                            Signos_Quiniela.sSigno_PRO = "X"
                        Else
                            If ploc < Dt_Cal.Rows(0).Item("ResVis") Then
                                Signos_Quiniela.sSigno_PRO = "2"
                            End If
                        End If
                    End If

                    'Ponemos un signo u otro según la casilla (iCasilla)
                    Select Case iCasilla
                        ' For box 15, seasons from 2014 on replace the 1/X/2 sign with one mark
                        ' per team, where 3 or more goals become "M": 3-1 gives "M-1" and 0-4
                        ' gives "0-M". Earlier seasons keep 1/X/2.
                        Case 15
                            Select Case Datos_Compe.Temporada
                                Case Is >= 2014
                                    sGol = Trim(Signos_Quiniela.iResLoc)
                                    sGol2 = Trim(Signos_Quiniela.iResVis)

                                    If Signos_Quiniela.iResLoc >= 3 Then
                                        sGol = "M"
                                    End If
                                    If Signos_Quiniela.iResVis >= 3 Then
                                        sGol2 = "M"
                                    End If

                                    Signos_Quiniela.sSigno_PRO = sGol & "-" & sGol2
                            End Select
                        Case Else
                    End Select

                    ' Only calendar state 7 copies the provisional sign into the final sign; in
                    ' other states sSigno_FIN stays empty.
                    p1 = Dt_Cal.Rows(0).Item("idEstado")
                    Select Case p1

                        Case 7
                            Signos_Quiniela.sSigno_FIN = Signos_Quiniela.sSigno_PRO
                    End Select

                    ' The calendar state is passed through so the caller can store it in the pool
                    ' row and count it.
                    Signos_Quiniela.idEstado = Dt_Cal.Rows(0).Item("idEstado")
                End If
            End If
            Dt_Cal = Nothing

        Catch ex As Exception
            WriteLog(ex.ToString)
            ' Any error clears the structure again, so values set before the failure are not
            ' handed back.
            LimpiarSignosQuiniela()
        End Try

    End Sub

    '*************************************************
    '* QUI_Sacar_id_Competicion
    '*************************************************
    Public Function QUI_Sacar_id_Competicion() As Integer
        '-------------------------------------------------------
        ' Sacamos el id de la Competición de Quiniela
        '-------------------------------------------------------
        Dim Dt_Comp As DataTable
        Dim da As Odbc.OdbcDataAdapter

        Try
            ' With several matching competitions, the first row returned is used; there is no
            ' ORDER BY, so the database decides which row that is.
            sql = "SELECT idCompe FROM Competiciones"
            sql = sql & " WHERE idEstado = " & Trim(0)                  'Indica que la competición está activa
            sql = sql & "   AND idTipoCompe = " & Trim(10)    'Indicamos que es de Quiniela
            Dt_Comp = New DataTable
            Try
                da = New Odbc.OdbcDataAdapter(sql, odbcMysql)
                da.Fill(Dt_Comp)
                da.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                QUI_Sacar_id_Competicion = -1
                Exit Function
            End Try
            da = Nothing

            If Dt_Comp.Rows.Count > 0 Then
                QUI_Sacar_id_Competicion = Dt_Comp.Rows(0).Item("idCompe")
            Else
                ' -1 covers a failed query, no matching row or any other error, and
                ' ACTUALIZA_QUI_Preparar turns it into -2007.
                QUI_Sacar_id_Competicion = -1
            End If
            Dt_Comp = Nothing

        Catch ex As Exception
            QUI_Sacar_id_Competicion = -1
        End Try

    End Function


End Module
