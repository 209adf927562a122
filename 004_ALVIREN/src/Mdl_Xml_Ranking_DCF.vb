''' <summary>
''' Writes statistics ranking XML through a shared streamWriter. It produces a list of teams for a
''' competition, and per-team player lists split into pages of at most 100 players. Each list comes
''' from one ODBC query that renames every T_COL column to Col0, Col1 and so on, so the detail
''' writers can pair Col j with the section code T_SEC(j) and its flow flag T_FLOW(j); the three
''' arrays must therefore stay the same length and order. RKG_Abrir_Fichero must run before any
''' writer and RKG_Cerrar_Fichero after, because the writers only call streamWriter.WriteLine. The
''' module-level sql and sLinea strings are rebuilt by every method.
''' </summary>
Module Mdl_Xml_Ranking_DCF
    'GENERAR EL PERIODICO COLOR DE FUTBOL
    Public Sub DCF_Generar_Equipos_OD()

        Dim oTabla As DataTable
        Dim sValor As String

        ' The file is opened with -1 and page 0 before the query runs, so the Catch block below
        ' closes streamWriter itself and leaves without calling RKG_Cerrar_Fichero.
        RKG_Abrir_Fichero(-1, 0)
        streamWriter.WriteLine(vbTab & "<Equipos>")

        sql = "SELECT nbEquipo"
        sql = sql & ", EST.idEquipo"
        ' Columns are renamed by index: with T_COL(0) = "C010" the select gets "C010 as Col0",
        ' which DCF_Generar_Equipos_Detalle reads back for section T_SEC(0). C001 is selected a
        ' second time as PJ, which is the divisor for the mean.
        For i As Short = 0 To T_COL.Length - 1
            sql = sql & ", " & T_COL(i) & " as " & "Col" & Trim(i)
        Next
        sql = sql & ", C001 as PJ"
        sql = sql & " FROM Estadisticas_OD_Equipos_Acumuladas EST"
        sql = sql & " LEFT OUTER JOIN Equipos EQU ON EQU.idEquipo = EST.idEquipo"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        ' Ordering type 2 puts the caller's sOrderBy text straight into ORDER BY and adds idEquipo
        ' as a tie-breaker, so equal values keep a fixed order; any other type orders by idEquipo
        ' only.
        Select Case Datos_CLF_XML.idTipoOrden
            Case 2
                sql = sql & " ORDER BY " & Datos_CLF_XML.sOrderBy & ", idEquipo"
            Case Else
                sql = sql & " ORDER BY idEquipo"
        End Select

        oTabla = New DataTable
        Try
            Dim odba As New Odbc.OdbcDataAdapter(sql, odbcMysql)
            odba.Fill(oTabla)
            odba.Dispose()
        Catch exc As Exception
            WriteLog(exc.ToString)
            streamWriter.Close()
            streamWriter = Nothing
            Exit Sub
        End Try

        For i As Integer = 0 To oTabla.Rows.Count - 1

            ' CE is padded with zeros to four digits, so team 7 becomes "0007".
            sLinea = "<EQU CE=" & Chr(34) & String.Format("{0:0000}", oTabla.Rows(i).Item("idEquipo")) & Chr(34)
            sLinea = sLinea & " NE=" & Chr(34) & ANSI_To_UTF8(Trim(oTabla.Rows(i).Item("nbEquipo"))) & Chr(34)
            sLinea = sLinea & ">"
            streamWriter.WriteLine(vbTab & vbTab & sLinea)

            ' Teams are written with bMedia False and flow "0", so each EQU holds only TO totals
            ' for sections whose T_FLOW is "0".
            DCF_Generar_Equipos_Detalle(oTabla.Rows(i), False, "0")

            streamWriter.WriteLine(vbTab & vbTab & "</EQU>")
        Next
        oTabla = Nothing
        streamWriter.WriteLine(vbTab & "</Equipos>")

        sValor = ""
        RKG_Cerrar_Fichero(sValor)

    End Sub
    '------------------------------------------------------------------------------------
    '2-CONTENIDO DEL EQUIPO
    Public Sub DCF_Generar_Equipos_Detalle(ByVal aRow As DataRow, ByVal bMedia As Boolean, ByVal chkFlow As String)
        Dim iTotEqu As Decimal
        Dim iMedEqu As Decimal
        sLinea = ""
        ' One CON line is written for each section whose T_FLOW equals chkFlow; skipped sections
        ' leave no line at all.
        For j As Short = 0 To T_SEC.Length - 1
            If T_FLOW(j) <> chkFlow Then Continue For

            ' Math.Round without a digit count rounds to a whole number using banker's rounding,
            ' so 2.5 becomes 2 and 3.5 becomes 4.
            iTotEqu = Math.Round(aRow.Item("Col" & Trim(j)))
            iMedEqu = 0
            ' The mean divides the rounded total by PJ, so 15 over 4 games gives 3.75. It stays 0
            ' when the total or PJ is not positive, which also avoids dividing by zero.
            If iTotEqu > 0 Then
                If aRow.Item("PJ") > 0 Then
                    iMedEqu = Math.Round(iTotEqu / aRow.Item("PJ"), 2)
                End If
            End If
            sLinea = "<CON ID=" & Chr(34) & Trim(T_SEC(j)) & Chr(34)
            sLinea = sLinea & " TO=" & Chr(34) & Trim(iTotEqu) & Chr(34)

            If bMedia = True Then
                ' The 0.00 format follows the current culture, so a comma separator is replaced to
                ' always emit a period; for example, "3,75" becomes "3.75".
                sLinea = sLinea & " ME=" & Chr(34) & Replace(String.Format("{0:0.00}", iMedEqu), ",", ".") & Chr(34)
            End If

            sLinea = sLinea & "></CON>"

            streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)
        Next

    End Sub
    '------------------------------------------------------------------------------------
    Public Sub DCF_Preparar_Jugadores()

        Dim oTabla As DataTable
        Dim sValor As String

        ' With idProta 9, one page-1 file wraps the whole run and is closed after the team loop.
        If Datos_CLF_XML.idProta = 9 Then
            RKG_Abrir_Fichero(-1, 1) 'Total Temporada
        End If

        sql = "SELECT * FROM EquiposTemporadas"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        ' sWhereEQU is pasted into IN(...) exactly as given, so it must be a comma-separated id
        ' list such as "3,8,12".
        If Datos_CLF_XML.sWhereEQU <> "" Then
            sql = sql & " AND idEquipo IN(" & Trim(Datos_CLF_XML.sWhereEQU) & ")"
        End If
        sql = sql & " ORDER BY idEquipo"

        oTabla = New DataTable
        Try
            Dim odba As New Odbc.OdbcDataAdapter(sql, odbcMysql)
            odba.Fill(oTabla)
            odba.Dispose()
        Catch exc As Exception
            WriteLog(exc.ToString)
            Exit Sub
        End Try

        'TENGO Q LEER TODOS LOS EQUIPOS DE LA COMPE.
        'Para cada equipo, leo todos sus jugadores

        For j As Integer = 0 To oTabla.Rows.Count - 1
            ' Datos_CLF_XML.idEquipo is updated before each team, so code that reads that shared
            ' field sees the current team.
            Datos_CLF_XML.idEquipo = oTabla.Rows(j).Item("idEquipo")
            'TEMPORADA
            Select Case Datos_Compe.idDeporte
                Case 1, 101
                Case Else
                    DCF_Generar_Jugadores_OD(oTabla.Rows(j).Item("idEquipo"))
            End Select
        Next

        oTabla = Nothing

        If Datos_CLF_XML.idProta = 9 Then
            sValor = ""
            RKG_Cerrar_Fichero(sValor)
        End If

    End Sub
    '1-Generar_Repor de todos los jugadores de un equipo
    Public Sub DCF_Generar_Jugadores_OD(ByVal iEqu As Integer)

        Dim oTabla As DataTable
        'Total registros
        Dim iNumRegEquipo As Short = 0
        'Acumulador de jugadores en fichero
        Dim iReg As Short = 0

        Dim iVez As Short = 1

        Dim sValor As String
        '-----------------------------------------------------------------
        If Datos_CLF_XML.iNroItems = 0 Then
            iNumRegEquipo = DCF_Jugadores_Numero_Registros_OD(iEqu)
        Else
            iNumRegEquipo = Datos_CLF_XML.iNroItems
        End If

        'Abro la primera pagina Fich_01
        RKG_Abrir_Fichero(-1, iVez)
        streamWriter.WriteLine(vbTab & "<Jugadores>")

        '-----------------------------------------------------------------
        'LEO TODOS LOS JUGADORES DEL EQUIPO
        sql = "SELECT IFNULL(nbEquipo, '') as nbEquipo" 'En Modo temporada. Q devuelva vacio
        sql = sql & ", IFNULL(abrEquipo, '') as abrEquipo"
        sql = sql & ", EST.idEquipo"
        sql = sql & ", IFNULL(nbJugador, '') as nbJugador" 'esto es para el modo temporada
        sql = sql & ", EST.idJugador"
        sql = sql & ", EST.idTipoJugador"

        For i As Short = 0 To T_COL.Length - 1
            ' Missing statistics become 0, so Math.Round in the detail writer always receives a
            ' number.
            sql = sql & ",  IFNULL(" & T_COL(i) & ", 0)" & " as " & "Col" & Trim(i)
        Next

        sql = sql & ", C001 as PJ"
        sql = sql & ", MJ"
        sql = sql & " FROM Estadisticas_OD_Jugadores_Acumuladas EST"
        sql = sql & " LEFT OUTER JOIN Equipos   EQU ON EQU.idEquipo = EST.idEquipo"
        sql = sql & " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador = EST.idJugador"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        ' The idJugador > 0 condition drops rows not tied to a player; an iEqu of 0 or less lists
        ' the whole competition.
        sql = sql & "   AND EST.idJugador > 0 "
        If iEqu > 0 Then
            sql = sql & " AND EST.idEquipo = " & Trim(iEqu)
        End If

        Select Case Datos_CLF_XML.idTipoOrden
            Case 2
                sValor = Datos_CLF_XML.sOrderBy
                Select Case sValor
                    ' The idTipoJugador = 1 filter is added only when sOrderBy matches one of
                    ' these two strings exactly, including spacing and case.
                    Case "(C024*100)/(C025) DESC", "(C032*100)/(C033) DESC" 'Sólo en el caso de %Paradas lo hacemos en Portu
                        sql = sql & " AND EST.idTipoJugador = 1"
                End Select

                sql = sql & " ORDER BY " & Datos_CLF_XML.sOrderBy & ", idJugador"
            Case Else
                sql = sql & " ORDER BY idJugador"
        End Select

        ' iReg counts the players in the current file, starting at 1. After 100 players the check
        ' at the top of the loop sees 101, closes that page, opens page iVez + 1 (passing
        ' iNumRegEquipo instead of -1) and restarts the count at 1. With 250 players and a limit
        ' of at least 250, this gives pages 1, 2 and 3 holding 100, 100 and 50 players.
        iReg = 1 'Para RK=1
        '::::::::::::::::::::::::::::::::::::::::::::::::::::::::::::
        oTabla = New DataTable
        Try
            Dim odba As New Odbc.OdbcDataAdapter(sql, odbcMysql)
            odba.Fill(oTabla)
            odba.Dispose()
        Catch exc As Exception
            WriteLog(exc.ToString)
            streamWriter.Close()
            streamWriter = Nothing
            Exit Sub
        End Try

        For i As Integer = 0 To oTabla.Rows.Count - 1
            If iReg > 100 Then
                streamWriter.WriteLine(vbTab & "</Jugadores>")
                sValor = ""
                RKG_Cerrar_Fichero(sValor)
                iVez = iVez + 1
                RKG_Abrir_Fichero(iNumRegEquipo, iVez)
                streamWriter.WriteLine(vbTab & "<Jugadores>")
                iReg = 1
            End If

            ' Each player is an opening JUG tag, then its CON lines for flow "0" with means, then
            ' the closing tag; these three calls must stay in this order.
            DCF_Generar_Jugadores_Cabeceras(oTabla.Rows(i), False)

            '	sTipFlow 0-Jugadores
            DCF_Generar_Jugadores_Detalle(oTabla.Rows(i), "0", True)

            DCF_Generar_Jugadores_Pie()

            iReg = iReg + 1
            ' This limit is checked against the rows written across the whole list, not the count
            ' within the current file.
            If i + 1 >= iNumRegEquipo Then GoTo SALIR
        Next

' This label is reached either after the limit is hit or after the last row, and both paths close
' the last open page.
SALIR:
        oTabla = Nothing

        streamWriter.WriteLine(vbTab & "</Jugadores>")
        sValor = ""
        RKG_Cerrar_Fichero(sValor)
    End Sub
    'PNT
    Public Sub DCF_Generar_Jugadores_Cabeceras(ByVal aRow As DataRow, ByVal bZamora As Boolean)

        sLinea = "<JUG ID=" & Chr(34) & Trim(aRow.Item("idJugador")) & Chr(34)
        sLinea = sLinea & " NJ=" & Chr(34) & ANSI_To_UTF8(Trim(aRow.Item("nbJugador"))) & Chr(34)
        sLinea = sLinea & " CE=" & Chr(34) & String.Format("{0:0000}", aRow.Item("idEquipo")) & Chr(34)
        sLinea = sLinea & " NE=" & Chr(34) & ANSI_To_UTF8(Trim(aRow.Item("nbEquipo"))) & Chr(34)

        ' For sports 1 and 101, NC comes from Get_Datos_Equipos for the row's team rather than
        ' from the abrEquipo column.
        Select Case Datos_Compe.idDeporte
            Case 1, 101
                Dim oEquipo As tEqu = Get_Datos_Equipos(aRow.Item("idEquipo"))
                sLinea = sLinea & " NC=" & Chr(34) & ANSI_To_UTF8(oEquipo.abrEquipo) & Chr(34)
                sLinea = sLinea & " TJ=" & Chr(34) & Trim(aRow.Item("idTipoJugador")) & Chr(34)

            Case Else
                sLinea = sLinea & " NC=" & Chr(34) & ANSI_To_UTF8(Trim(aRow.Item("abrEquipo"))) & Chr(34)
                sLinea = sLinea & " TJ=" & Chr(34) & Trim(aRow.Item("idTipoJugador")) & Chr(34)
        End Select

        'COEFICIENTE
        If bZamora = True Then
            Dim iMedEqu As Decimal = Math.Round((aRow.Item("Coeficiente") / 1000), 2)
            sLinea = sLinea & " CO=" & Chr(34) & Trim(iMedEqu) & Chr(34)
        End If

        sLinea = sLinea & ">"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)

    End Sub
    Public Sub DCF_Generar_Jugadores_Pie()
        ' Closes the JUG element opened by DCF_Generar_Jugadores_Cabeceras, so every header call
        ' needs one matching call here.
        streamWriter.WriteLine(vbTab & vbTab & "</JUG>")
    End Sub
    'PNT
    Public Sub DCF_Generar_Jugadores_Detalle(ByVal aRow As DataRow, ByVal chkFlow As String, ByVal bMedia As Boolean)
        Dim iTotEquip As Decimal
        Dim iMedEqu As Decimal
        sLinea = ""

        For j As Short = 0 To T_SEC.Length - 1
            If T_FLOW(j) <> chkFlow Then Continue For

            ' The rounded total is also added to T_TOTAL_TEMP(j). That running sum persists
            ' between calls and is not reset anywhere in this module, so it grows with every
            ' player written.
            iTotEquip = Math.Round(aRow.Item("Col" & Trim(j)))

            'Acumulado
            T_TOTAL_TEMP(j) = T_TOTAL_TEMP(j) + iTotEquip

            iMedEqu = 0
            If iTotEquip > 0 Then
                Select Case Datos_Compe.idDeporte
                    Case 1, 101
                        ' For sports 1 and 101 the mean is MJ divided by the total rather than a
                        ' per-game average, and it stays 0 when MJ is not positive.
                        If aRow.Item("MJ") > 0 Then
                            Select Case chkFlow
                                Case "0"
                                    ' Minutes per event: MJ 900 with a total of 3 gives 300.00.
                                    iMedEqu = Math.Round((aRow.Item("MJ") / iTotEquip), 2)
                                Case "1"
                                    ' For flow "1", MJ is first divided by 60: MJ 5400 with a
                                    ' total of 6 gives 90, then 15.00.
                                    iMedEqu = Math.Round(((aRow.Item("MJ") / 60) / iTotEquip), 2)
                            End Select
                        End If
                    Case Else
                        ' Other sports divide by PJ, so a total of 15 over 4 games gives 3.75.
                        If aRow.Item("PJ") > 0 Then
                            iMedEqu = Math.Round(iTotEquip / aRow.Item("PJ"), 2)
                        End If
                End Select
            End If
            sLinea = "<CON ID=" & Chr(34) & Trim(T_SEC(j)) & Chr(34)
            'DCF-Suma total
            'Compa_Temporada
            Select Case Datos_CLF_XML.idProta
                Case 9 'TEMPORADA 
                    sLinea = sLinea & " TOT=" & Chr(34) & Trim(iTotEquip) & Chr(34)
                Case Else
                    sLinea = sLinea & " TO=" & Chr(34) & Trim(iTotEquip) & Chr(34)
            End Select

            If bMedia = True Then
                sLinea = sLinea & " ME=" & Chr(34) & Replace(String.Format("{0:0.00}", iMedEqu), ",", ".") & Chr(34)
            Else
            End If

            sLinea = sLinea & "></CON>"

            streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)
        Next


    End Sub
    Public Sub DCF_Generar_Jugadores_FUT(ByVal iEqu As Integer)

        Dim iFlow As Short = 0 'Valor 1 o 2 ORDER BY

        Dim sCampo As String = ""
        Dim sWheCol As String = ""

        Select Case Datos_CLF_XML.idTipoOrden
            Case 2

                ' Any sOrderBy that contains NGolesEnContra sets iFlow to 2 and skips the column
                ' lookup.
                If InStr(Datos_CLF_XML.sOrderBy, "NGolesEnContra") > 0 Then
                    iFlow = 2 'Menor
                Else
                    '--------------------------------------------------------------------
                    sCampo = Datos_CLF_XML.sOrderBy
                    ' The direction words are removed before matching, so "C010 DESC" becomes
                    ' "C010", and it is then compared with T_COL ignoring case.
                    sCampo = Trim(sCampo.Replace(" DESC", ""))
                    sCampo = Trim(sCampo.Replace(" ASC", ""))

                    For j As Short = 0 To T_COL.Length - 1
                        If UCase(T_COL(j)) = UCase(sCampo) Then
                            sWheCol = T_WHE(j)
                            If T_FLOW(j) = "1" Then
                                iFlow = 1 'Mayor
                            End If
                            ' The first matching column supplies sWheCol and the flow check, and
                            ' the jump ends the search.
                            GoTo SALIR
                        End If
                    Next
                End If
        End Select
SALIR:

    End Sub
    '2-Numero de Jugadores para paginar 
    Public Function DCF_Jugadores_Numero_Registros_OD(ByVal iEqu As Integer) As Short
        Dim iNumRegEquipo As Short = 0
        ' This zero is what a failed query returns, because the Catch jumps to FIN past the later
        ' assignment.
        DCF_Jugadores_Numero_Registros_OD = iNumRegEquipo

        '-----------------------------------------------------------------
        'Numero de Jugadores del EQUIPO PARA PAGINAR contar registros SOLO si hay whE
        sql = "SELECT Count(*) FROM Estadisticas_OD_Jugadores_Acumuladas"
        sql = sql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sql = sql & "   AND idJugador > 0 "
        If iEqu > 0 Then
            sql = sql & " AND idEquipo = " & Trim(iEqu)
        End If

        '----------------------------------------------------------
        Dim oTabla1 As DataTable
        oTabla1 = New DataTable
        Try
            Dim odba As New Odbc.OdbcDataAdapter(sql, odbcMysql)
            odba.Fill(oTabla1)
            odba.Dispose()
        Catch exc As Exception
            WriteLog(exc.ToString)
            GoTo FIN
        End Try

        iNumRegEquipo = 0
        ' A COUNT query yields a single row; the DBNull check keeps the result at 0 if that value
        ' is missing.
        If oTabla1.Rows.Count > 0 Then
            If IsDBNull(oTabla1.Rows(0)(0)) = False Then
                iNumRegEquipo = oTabla1.Rows(0)(0)
            End If
        End If
        oTabla1 = Nothing

        'SALIDA
        DCF_Jugadores_Numero_Registros_OD = iNumRegEquipo
FIN:
    End Function


    '------------------------------------------------------------------------------------

    Public Sub DCF_Generar_Temporada_Totales(ByVal sSEC As String, ByVal iTotal As Integer)

        ' Writes one CON line carrying only TOT for the given section code and total, at the same
        ' indent as the detail lines and with no ME attribute.
        sLinea = "<CON ID=" & Chr(34) & Trim(sSEC) & Chr(34)

        sLinea = sLinea & " TOT=" & Chr(34) & Trim(iTotal) & Chr(34)
        sLinea = sLinea & "></CON>"

        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)


    End Sub

End Module
