' Refreshes the pool (quiniela) results for the earliest unfinished matchday of the active pool
' competition. ACTUALIZA_QUI_Preparar is the entry point. It looks up the competition id and
' stores it in the shared idCompeQuiniela, then calls ACTUALIZA_QUI_Actualiza_Estado. That
' function picks the matchday, walks its rows and copies score, signs and state from the related
' Calendario match into each Quiniela_Calendario row, then sets the matchday state. Per-match
' values travel through the module-level Signos_Quiniela, which ACTUALIZA_QUI_Sacar_Signo_Partido
' fills and the caller reads right after, so these calls must not interleave. Database failures
' are logged and clear the ByRef bConexionMySqlTmp flag.
Imports System.Data.Odbc

Module Mdl_Quiniela

    ''' <summary>
    ''' Competition state used to select an active, not finished competition in
    ''' QUI_Sacar_id_Competicion.
    ''' </summary>
    Public Const ESTADO_COMPE_NO_FINALIZADO As Short = 0
    ''' <summary>
    ''' Competition type value that identifies the pool competition in the Competiciones lookup.
    ''' </summary>
    Public Const TIPO_QUINIELA As Short = 10

    ''' <summary>
    ''' Holds the result of the last ACTUALIZA_QUI_Sacar_Signo_Partido call. Each call overwrites
    ''' it, and ACTUALIZA_QUI_Actualiza_Estado reads it immediately to build the UPDATE for that
    ''' same row.
    ''' </summary>
    Public Signos_Quiniela As tQuiniela
    ''' <summary>
    ''' Matchday being processed, where 0 means none was found. ACTUALIZA_QUI_Preparar resets it and
    ''' ACTUALIZA_QUI_Actualiza_Estado sets it.
    ''' </summary>
    Private idJorQui As Integer

    ''' <summary>
    ''' sSigno_PRO is the provisional sign from the current score. sSigno_FIN is filled only when
    ''' the match state is 7. iResLoc and iResVis stay -1 when no score was read.
    ''' </summary>
    Public Structure tQuiniela
        Public sSigno_FIN As String
        Public sSigno_PRO As String
        Public idEstado As Short
        Public iResLoc As Short
        Public iResVis As Short
    End Structure

    ' Pasar signos de la quiniela a la tabla
    Public Function ACTUALIZA_QUI_Preparar(ByVal odbcMysqlTmp As OdbcConnection, _
                                        ByRef sMensaje As String, _
                                        ByRef bConexionMySqlTmp As Boolean) As Short

        Dim iRetorno As Short = 0

        ' Clears the matchday left by any previous run before the new lookup.
        idJorQui = 0

        ' Averiguar el idCompe de la Quiniela
        idCompeQuiniela = QUI_Sacar_id_Competicion(odbcMysqlTmp, bConexionMySqlTmp)
        ' -1 covers both the case with no active pool competition and a query error. Either way no
        ' row is touched and -2007 is returned.
        If idCompeQuiniela = -1 Then
            sMensaje = "ERROR. NO SE PUEDE IDENTIFICAR EL ID DE LA COMPETICIÓN DE QUINIELA"
            ACTUALIZA_QUI_Preparar = -2007
            WriteLog("ACTUALIZA_QUI_Preparar: " & sMensaje)
            Exit Function
        End If

        ' Actualizar las casillas de la Quiniela
        iRetorno = ACTUALIZA_QUI_Actualiza_Estado(odbcMysqlTmp, sMensaje, bConexionMySqlTmp)

        ' Passes through the count of unfinished rows, 0 when nothing was pending, or -99 after an
        ' error.
        ACTUALIZA_QUI_Preparar = iRetorno

    End Function


    ''' <summary>
    ''' Returns the number of rows on the current matchday whose match state is not 7, 0 when no
    ''' matchday is pending, or -99 after an error. It needs idCompeQuiniela already set by
    ''' ACTUALIZA_QUI_Preparar.
    ''' </summary>
    Public Function ACTUALIZA_QUI_Actualiza_Estado(ByVal odbcMysqlTmp As OdbcConnection, _
                                                   ByRef sMensaje As String, _
                                                   ByRef bConexionMySqlTmp As Boolean) As Short
        WriteLog("ACTUALIZA_QUI_Actualiza_Estado, Inicio")
        Dim iRetorno As Short = 0
        Dim odbcComando As OdbcCommand
        Dim DtCal As DataTable
        Dim iResultado As Short
        Dim iCon As Integer = 0
        Dim iTotalPartidos As Short
        Dim iTotalPartidosTerminados As Short
        Dim Adap As OdbcDataAdapter
        Dim sSql As String = ""

        ' Buscar la jornada de la quiniela a actualizar
        Try

            ' Buscar el id de la jornada de quiniela a actualizar
            sSql = "SELECT MIN(JornadaQuiniela) FROM Quiniela_Calendario"
            sSql = sSql & " WHERE idCompeQuiniela = " & Trim(idCompeQuiniela)
            ' MIN over states below 7 picks the earliest matchday that still has an unfinished
            ' row.
            sSql = sSql & "   AND idEstado < 7"

            DtCal = New DataTable
            Try
                Adap = New OdbcDataAdapter(sSql, odbcMysqlTmp)
                Adap.Fill(DtCal)
                Adap.Dispose()

            Catch ex As Exception
                WriteLog("ACTUALIZA_QUI_Actualiza_Estado: SQL sentence " & sSql & ". ERR: " & ex.ToString)
                bConexionMySqlTmp = False
                Exit Function
            End Try
            Adap = Nothing

            ' MIN yields one row holding NULL when nothing matches. Both the NULL case and the
            ' empty case map to 0, which ends the function with 0.
            If DtCal.Rows.Count > 0 Then
                If Not IsDBNull(DtCal.Rows(0).Item(0)) Then
                    idJorQui = DtCal.Rows(0).Item(0)
                Else
                    idJorQui = 0
                End If
            Else
                idJorQui = 0
            End If
            DtCal = Nothing

            If idJorQui = 0 Then
                ACTUALIZA_QUI_Actualiza_Estado = iRetorno
                Exit Function
            End If

        Catch ex As Exception
            sMensaje = "ACTUALIZA_QUI_Actualiza_Estado, sql = " & sSql & ". Error = " & ex.ToString
            WriteLog(sMensaje)
            bConexionMySqlTmp = False
            ACTUALIZA_QUI_Actualiza_Estado = -99
            Exit Function
        End Try

        ' Buscar Todos los partidos de la jornada
        sSql = "SELECT * FROM Quiniela_Calendario"
        sSql = sSql & " WHERE idCompeQuiniela = " & Trim(idCompeQuiniela)
        sSql = sSql & "   AND JornadaQuiniela = " & Trim(idJorQui)
        ' Rows flagged NoActualizar are left out of the update and out of both counters.
        sSql = sSql & "   AND NoActualizar = 0"

        Try

            DtCal = New DataTable
            Try
                Adap = New OdbcDataAdapter(sSql, odbcMysqlTmp)
                Adap.Fill(DtCal)
                Adap.Dispose()

            Catch ex As Exception
                WriteLog("ACTUALIZA_QUI_Actualiza_Estado: SQL sentence " & sSql & ". ERR: " & ex.ToString)
                sMensaje = "ACTUALIZA_QUI_Actualiza_Estado, sql = " & sSql & ". Error = " & ex.ToString
                bConexionMySqlTmp = False
                ACTUALIZA_QUI_Actualiza_Estado = -99
                Exit Function
            End Try
            Adap = Nothing

            iTotalPartidosTerminados = 0
            iTotalPartidos = 0

            For iCon = 0 To DtCal.Rows.Count - 1

                ' Incrementar el contador de partidos
                iTotalPartidos = iTotalPartidos + 1

                ' Once the flag is False, later rows are still counted in iTotalPartidos. They are
                ' not read, not updated and not counted as unfinished.
                If bConexionMySqlTmp Then

                    ' Buscar el signo del partido
                    ACTUALIZA_QUI_Sacar_Signo_Partido(odbcMysqlTmp, CInt(DtCal.Rows(iCon)("idCompe")), CInt(DtCal.Rows(iCon)("idCal")), CShort(DtCal.Rows(iCon)("Orden")), bConexionMySqlTmp)
                    If Not bConexionMySqlTmp Then
                        sMensaje = "ACTUALIZA_QUI_Actualiza_Estado, ERROR AL LEER EL PARTIDO idCal = " & Trim(DtCal.Rows(iCon)("idCal"))
                        ACTUALIZA_QUI_Actualiza_Estado = -99
                        Exit Function
                    End If

                    ' Writes the copied score, signs and state back into this matchday row. The
                    ' row is matched by pool competition, matchday, idCompe and idCal.
                    sSql = "UPDATE Quiniela_Calendario "
                    sSql = sSql & "SET ResLoc =" & Trim((Signos_Quiniela.iResLoc))
                    sSql = sSql & ", ResVis =" & Trim((Signos_Quiniela.iResVis))
                    sSql = sSql & ", Signo ='" & Trim((Signos_Quiniela.sSigno_FIN)) & "'"
                    sSql = sSql & ", SignoP ='" & Trim((Signos_Quiniela.sSigno_PRO)) & "'"
                    sSql = sSql & ", idEstado =" & Trim((Signos_Quiniela.idEstado))
                    sSql = sSql & " WHERE idCompeQuiniela = " & Trim(idCompeQuiniela)
                    sSql = sSql & "   AND JornadaQuiniela = " & Trim(idJorQui)
                    sSql = sSql & "   AND idCompe = " & Trim(DtCal.Rows(iCon)("idCompe"))
                    sSql = sSql & "   AND idCal = " & Trim(DtCal.Rows(iCon)("idCal"))
                    Try
                        odbcComando = New OdbcCommand(sSql, odbcMysqlTmp)
                        odbcComando.ExecuteNonQuery()
                        odbcComando = Nothing
                    Catch ex As Exception
                        WriteLog("ACTUALIZA_QUI_Actualiza_Estado: SQL sentence " & sSql & ". ERR: " & ex.ToString)
                        sMensaje = "ACTUALIZA_QUI_Actualiza_Estado, sql = " & sSql & ". Error = " & ex.ToString
                        bConexionMySqlTmp = False
                        ACTUALIZA_QUI_Actualiza_Estado = -99
                        Exit Function
                    End Try

                    ' Despite its name, iTotalPartidosTerminados counts rows whose state is not 7.
                    ' This includes matches not found or not started, which come back with state
                    ' 0.
                    iResultado = Signos_Quiniela.idEstado

                    If iResultado = 7 Then
                    Else
                        iTotalPartidosTerminados = iTotalPartidosTerminados + 1
                    End If

                End If

            Next

            DtCal = Nothing

        Catch ex As Exception
            sMensaje = "ACTUALIZA_QUI_Actualiza_Estado, sql = " & sSql & ". Error = " & ex.ToString
            WriteLog("ACTUALIZA_QUI_Actualiza_Estado: " & ex.ToString)
            bConexionMySqlTmp = False
            ACTUALIZA_QUI_Actualiza_Estado = -99
            Exit Function
        End Try

        ' Actualizar el estado de la jornada
        Try

            ' Example with 15 rows: if all 15 are at state 7, the count is 0 and the matchday is
            ' set to 7. If 3 are at state 7, the count is 12, and since 15 > 12 the matchday is
            ' set to 1. If none is at 7, the count equals the total and the matchday state is left
            ' unchanged. An empty row set also gives 0 and marks the matchday as 7.
            If iTotalPartidosTerminados = 0 Then

                ' Marcar la jornada como terminada
                sSql = "UPDATE Quiniela_Jornadas SET idEstado = 7"
                sSql = sSql & " WHERE idCompeQuiniela = " & Trim(idCompeQuiniela)
                sSql = sSql & "   AND JornadaQuiniela = " & Trim(idJorQui)
                Try
                    odbcComando = New OdbcCommand(sSql, odbcMysqlTmp)
                    odbcComando.ExecuteNonQuery()
                    odbcComando = Nothing
                Catch ex As Exception
                    WriteLog("ACTUALIZA_QUI_Actualiza_Estado: SQL sentence " & sSql & ". ERR: " & ex.ToString)
                    sMensaje = "ACTUALIZA_QUI_Actualiza_Estado, sql = " & sSql & ". Error = " & ex.ToString
                    bConexionMySqlTmp = False
                    ACTUALIZA_QUI_Actualiza_Estado = -99
                    Exit Function
                End Try

            Else

                ' Marcar la jornada como comenzada
                If iTotalPartidos > iTotalPartidosTerminados Then
                    sSql = "UPDATE Quiniela_Jornadas SET idEstado = 1"
                    sSql = sSql & " WHERE idCompeQuiniela = " & Trim(idCompeQuiniela)
                    sSql = sSql & "   AND JornadaQuiniela = " & Trim(idJorQui)
                    Try
                        odbcComando = New OdbcCommand(sSql, odbcMysqlTmp)
                        odbcComando.ExecuteNonQuery()
                        odbcComando = Nothing
                    Catch ex As Exception
                        WriteLog("ACTUALIZA_QUI_Actualiza_Estado: SQL sentence " & sSql & ". ERR: " & ex.ToString)
                        sMensaje = "ACTUALIZA_QUI_Actualiza_Estado, sql = " & sSql & ". Error = " & ex.ToString
                        bConexionMySqlTmp = False
                        ACTUALIZA_QUI_Actualiza_Estado = -99
                        Exit Function
                    End Try
                End If

            End If

            ' Retornar el numero de partidos no terminados de la jornada
            ACTUALIZA_QUI_Actualiza_Estado = iTotalPartidosTerminados

        Catch ex As Exception
            sMensaje = "ACTUALIZA_QUI_Actualiza_Estado, sql = " & sSql & ". Error = " & ex.ToString
            WriteLog("ACTUALIZA_QUI_Actualiza_Estado: " & ex.ToString)
            bConexionMySqlTmp = False
            ACTUALIZA_QUI_Actualiza_Estado = -99
            Exit Function
        End Try

        ' Reached only on the success path, since every error branch exits earlier.
        WriteLog("ACTUALIZA_QUI_Actualiza_Estado, Fin")
    End Function

    ''' <summary>
    ''' Reads one Calendario match by idCompe and idCal and fills Signos_Quiniela. iCasilla is the
    ''' row's Orden, and box 15 gets the goals format instead of 1/X/2.
    ''' </summary>
    Public Sub ACTUALIZA_QUI_Sacar_Signo_Partido(ByVal odbcMysqlTmp As OdbcConnection, _
                                                 ByVal iCom As Integer, _
                                                 ByVal idCal As Integer, _
                                                 ByVal iCasilla As Short, _
                                                 ByRef bConexionMySqlTmp As Boolean)

        Dim sSql As String
        Dim DtCal As DataTable
        Dim Adap As OdbcDataAdapter
        Dim iGolLocal As String = ""
        Dim iGolVisit As String = ""

        Try

            sSql = "SELECT * FROM Calendario"
            sSql = sSql & " WHERE idCompe = " & Trim(iCom)
            sSql = sSql & "   AND idCal   = " & Trim(idCal)

            DtCal = New DataTable
            Try
                Adap = New OdbcDataAdapter(sSql, odbcMysqlTmp)
                Adap.Fill(DtCal)
                Adap.Dispose()

            Catch ex As Exception
                WriteLog("ACTUALIZA_QUI_Sacar_Signo_Partido: SQL sentence " & sSql & ". ERR: " & ex.ToString)
                bConexionMySqlTmp = False
                Exit Sub
            End Try
            Adap = Nothing

            ' Defaults are set only after a successful read. A match that is missing or has state
            ' 0 keeps them, so the caller writes empty signs, -1 scores and state 0.
            Signos_Quiniela.sSigno_FIN = ""
            Signos_Quiniela.sSigno_PRO = ""
            Signos_Quiniela.idEstado = 0
            Signos_Quiniela.iResLoc = -1
            Signos_Quiniela.iResVis = -1

            If DtCal.Rows.Count > 0 Then

                Dim Tmp As Object
                Dim Casilla As Short

                If DtCal.Rows(0).Item("idEstado") > 0 Then

                    Signos_Quiniela.iResLoc = CShort(DtCal.Rows(0).Item("ResLoc"))
                    Signos_Quiniela.iResVis = CShort(DtCal.Rows(0).Item("ResVis"))

                    ' Ir sacando los signos del partido Auxiliar
                    Tmp = DtCal.Rows(0).Item("ResLoc")
                    ' Provisional sign from the score: a local lead gives 1, a draw gives X, and a
                    ' visitor lead gives 2.
                    If Tmp > DtCal.Rows(0).Item("ResVis") Then
                        Signos_Quiniela.sSigno_PRO = "1"
                    ElseIf Tmp = DtCal.Rows(0).Item("ResVis") Then
                        Signos_Quiniela.sSigno_PRO = "X"
                    ElseIf Tmp < DtCal.Rows(0).Item("ResVis") Then
                        Signos_Quiniela.sSigno_PRO = "2"
                    End If

                    Casilla = iCasilla

                    ' Box 15 replaces the sign with each side's goal count, showing 3 or more as
                    ' M. For example, 4-1 gives M-1, 2-2 stays 2-2, and 0-3 gives 0-M.
                    If Casilla = 15 Then
                        ' Casilla de pleno al quince
                        iGolLocal = Trim(CStr(Signos_Quiniela.iResLoc))
                        iGolVisit = Trim(CStr(Signos_Quiniela.iResVis))

                        If Signos_Quiniela.iResLoc >= 3 Then iGolLocal = "M"
                        If Signos_Quiniela.iResVis >= 3 Then iGolVisit = "M"

                        Signos_Quiniela.sSigno_PRO = iGolLocal & "-" & iGolVisit
                    Else

                    End If

                    Tmp = DtCal.Rows(0).Item("idEstado")
                    ' The final sign is set only for state 7. Otherwise it stays empty while the
                    ' provisional sign follows the live score.
                    If Tmp = 7 Then Signos_Quiniela.sSigno_FIN = Signos_Quiniela.sSigno_PRO

                    Signos_Quiniela.idEstado = CShort(DtCal.Rows(0).Item("idEstado"))

                End If
            End If
            DtCal = Nothing

        Catch ex As Exception
            ' Any read or conversion error clears the flag, which the caller checks right after
            ' this call.
            WriteLog("ACTUALIZA_QUI_Sacar_Signo_Partido. ERR: " & ex.ToString)
            bConexionMySqlTmp = False
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Returns idCompe of the first active pool competition in the result, or -1 when none exists
    ''' or on error. With several matches, the row order is whatever the server returns, since the
    ''' query has no ORDER BY.
    ''' </summary>
    Public Function QUI_Sacar_id_Competicion(ByVal odbcMysqlTmp As OdbcConnection, _
                                          ByRef bConexionMySqlTmp As Boolean) As Integer

        Dim Adap As OdbcDataAdapter
        Dim dT As DataTable
        Dim sSql As String

        Try

            sSql = "SELECT * FROM Competiciones"
            sSql = sSql & " WHERE idEstado = " & Trim(ESTADO_COMPE_NO_FINALIZADO)
            sSql = sSql & "   AND idTipoCompe = " & Trim(TIPO_QUINIELA)

            dT = New DataTable
            Try
                Adap = New OdbcDataAdapter(sSql, odbcMysqlTmp)
                Adap.Fill(dT)
                Adap.Dispose()

            Catch ex As Exception
                WriteLog("QUI_Sacar_id_Competicion: SQL sentence " & sSql & ". ERR: " & ex.ToString)
                bConexionMySqlTmp = False
                Return -1
            End Try
            Adap = Nothing

            If dT.Rows.Count > 0 Then
                QUI_Sacar_id_Competicion = dT.Rows(0).Item("idCompe")
            Else
                QUI_Sacar_id_Competicion = -1
            End If
            dT = Nothing

        Catch ex As Exception
            WriteLog("QUI_Sacar_id_Competicion, ERR: " & ex.ToString)
            bConexionMySqlTmp = False
            Return -1
        End Try

    End Function

End Module
