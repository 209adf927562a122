''' <summary>
''' Writes the team and player sections of a ranking XML file from accumulated statistics, one
''' ranked list per ordering. Each ordering index selects a sort column from T_COL, an optional
''' filter from T_WHE, a flag from T_MED for the average and an ID from T_SEC, so these arrays are
''' read in parallel. The section subs open the file, build and run one query per ordering, then
''' pass each row to a detail sub that writes a single element line. Shared module state (sql,
''' sLinea, streamWriter, Datos_CLF_XML and the attribute arrays) carries data between these calls.
''' </summary>
Module Mdl_Xml_Ranking_OCF
    '#############################################################################################################################
    '#############################################################################################################################
    Public Sub OCF_Generar_Equipos_Detalle(ByVal aRow As DataRow, ByVal iPuesto As Short, ByVal sMedia As String)
        Dim decTotal As Decimal = 0, decMedia As Decimal = 0
        ' Rounds to a whole number, with ties going to the even value by default, so 2.5 becomes 2
        ' and 3.5 becomes 4.
        decTotal = Math.Round(aRow.Item("Total"))
        If decTotal > 0 Then
            '
            If aRow.Item("PJ") > 0 Then
                ' The average is computed only when both the total and the games played are
                ' positive, and otherwise stays 0. For example, Total 47 and PJ 6 give 7.83.
                decMedia = Math.Round(decTotal / aRow.Item("PJ"), 2)
            End If
        End If
        '
        'Generamos las lineas de etiqueeta con los atributos
        sLinea = "<EQU ID=""" & Trim(iPuesto) & """"
        ' Team code is zero-padded to four digits, so 37 becomes "0037".
        sLinea += " CE=""" & String.Format("{0:0000}", aRow.Item("idEquipo")) & """"
        sLinea += " NE=""" & ANSI_To_UTF8(Trim(aRow.Item("nbEquipo"))) & """"
        sLinea += " TO=""" & Trim(decTotal) & """"
        If sMedia = "1" Then
            ' Formatting uses the current culture, so a comma decimal separator is swapped for a
            ' dot. For example, "7,83" is written as "7.83".
            sLinea += " ME=""" & Replace(String.Format("{0:0.00}", decMedia), ",", ".") & """"
        Else
            ' The ME attribute is still emitted, but empty, when this ordering does not publish an
            ' average.
            sLinea += " ME="""""
        End If
        '
        'Mostramos los campos de la lista
        If Datos_CLF_XML.idListaAttr > 0 Then
            ' Attribute names come from T_SEC_ATTR, but values are read from aliases Col0, Col1
            ' and so on, which the section query builds in the same index order from T_COL_ATTR.
            ' Both arrays must therefore line up.
            For i As Short = 0 To T_COL_ATTR.Length - 1 Step 1
                ' Reusing decTotal here does not matter, because TO has already been written to
                ' the line.
                decTotal = Math.Round(aRow.Item("Col" & Trim(i)))
                sLinea += " " & Trim(T_SEC_ATTR(i)) & "=""" & Trim(decTotal) & """"
            Next
        End If
        sLinea += "></EQU>"
        ' Three tabs nest the element under the two-tab CON and one-tab Equipos lines.
        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)
    End Sub

    Public Sub OCF_Generar_Equipos_OD()
        Dim iPosicion As Short
        '
        RKG_Abrir_Fichero(-1, 0)
        '
        streamWriter.WriteLine(vbTab & "<Equipos>")
        '
        'Recorremos todos los tipos de ordenacionpara llenar el array de ordenacion
        For i As Short = 0 To T_SEC.Length - 1
            '
            'Montamos la select con todos los equipos de la competicion
            sql = "SELECT nbEquipo"
            sql += ", EST.idEquipo"
            ' The ordering column is aliased as Total and is also the descending ORDER BY, so row
            ' order is the rank order.
            sql += ", " & T_COL(i) & " as Total"
            sql += ", C001 as PJ"
            '
            If Datos_CLF_XML.idListaAttr > 0 Then
                For j As Short = 0 To T_COL_ATTR.Length - 1
                    ' IFNULL turns missing attribute values into 0, so the detail sub always
                    ' receives a number to round.
                    sql += ",  IFNULL(" & T_COL_ATTR(j) & ", 0) as Col" & Trim(j)
                Next j
            End If
            '
            sql += " FROM Estadisticas_OD_Equipos_Acumuladas EST"
            sql += " LEFT OUTER JOIN Equipos EQU ON EQU.idEquipo = EST.idEquipo"
            sql += " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            ' The optional extra filter is appended as raw SQL text after the competition
            ' condition.
            If Trim(T_WHE(i)) <> "" Then
                sql += " AND " & T_WHE(i)
            End If
            sql += " ORDER BY " & T_COL(i) & " DESC"
            '
            iPosicion = 1
            '
            sLinea = "<CON ID=""" & Trim(T_SEC(i)) & """>"
            ' The CON element is written before the query runs, so its opening tag is already in
            ' the file if the fill fails.
            streamWriter.WriteLine(vbTab & vbTab & sLinea)
            '
            Dim data_table As New DataTable
            Dim adapter As Odbc.OdbcDataAdapter
            '
            Try
                adapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
                adapter.Fill(data_table)
                adapter.Dispose()
            Catch ex As Exception
                Call WriteLog(ex.ToString)
                ' If the query fails, the error is logged, the writer is closed without publishing
                ' the file and the method returns. Later orderings are not reached.
                streamWriter.Close()
                streamWriter = Nothing
                Exit Sub
            End Try
            adapter = Nothing
            '
            For n As Integer = 0 To data_table.Rows.Count - 1 Step 1
                ' iPosicion is the 1-based rank written as the ID, and T_MED(i) decides whether ME
                ' gets a value.
                Call OCF_Generar_Equipos_Detalle(data_table.Rows(n), iPosicion, T_MED(i))
                iPosicion += 1
                'Salimos si llega al numero maximo de items
                If iPosicion > Datos_CLF_XML.iNroItems Then
                    Exit For
                End If
            Next n
            '
            data_table = Nothing
            '
            streamWriter.WriteLine(vbTab & vbTab & "</CON>")
        Next i
        ' The file is closed only after every ordering has finished. The early exit on a query
        ' failure skips this step.
        streamWriter.WriteLine(vbTab & "</Equipos>")
        '
        Call RKG_Cerrar_Fichero("")
    End Sub
    '*****************************************************************************************************************************
    '*****************************************************************************************************************************
    Public Sub OCF_Generar_Jugadores_Detalle(ByVal aRow As DataRow, ByVal iPuesto As Short, ByVal sMedia As String, ByVal chkFlow As String)
        Dim decTotal As Decimal = 0, decMedia As Decimal = 0
        decTotal = Math.Round(aRow.Item("Total"))
        If decTotal > 0 Then
            '
            Select Case Datos_Compe.idDeporte
                Case 1, 101
                    If aRow.Item("MJ") > 0 Then
                        Select Case chkFlow
                            Case "0"
                                decMedia = Math.Round(aRow.Item("MJ") / decTotal, 2)
                            Case "1"
                                ' With chkFlow "1", MJ is first turned from seconds into minutes.
                                ' For example, MJ 900 and Total 5 give 3, whereas chkFlow "0"
                                ' would give 180.
                                decMedia = Math.Round((aRow.Item("MJ") / 60) / decTotal, 2)
                        End Select
                    End If
                Case Else
                    If aRow.Item("PJ") > 0 Then
                        decMedia = Math.Round(decTotal / aRow.Item("PJ"), 2)
                    End If
            End Select
        End If
        '
        'Generamos las lineas de etiqueeta con los atributos
        sLinea = "<JUG ID=""" & Trim(iPuesto) & """"
        sLinea += " CJ=""" & Trim(aRow.Item("idJugador")) & """"
        sLinea += " NJ=""" & ANSI_To_UTF8(Trim(aRow.Item("nbJugador"))) & """"
        sLinea += " CE=""" & String.Format("{0:0000}", aRow.Item("idEquipo")) & """"
        sLinea += " NE=""" & ANSI_To_UTF8(Trim(aRow.Item("nbEquipo"))) & """"
        ' PJ is written as read, without rounding, unlike TO and the list attributes.
        sLinea += " PJ=""" & Trim(aRow.Item("PJ")) & """"
        sLinea += " TO=""" & Trim(decTotal) & """"
        If sMedia = "1" Then
            sLinea += " ME=""" & Replace(String.Format("{0:0.00}", decMedia), ",", ".") & """"
        Else
            sLinea += " ME="""""
        End If
        '
        'Mostramos los campos de la lista
        If Datos_CLF_XML.idListaAttr > 0 Then
            For i As Short = 0 To T_COL_ATTR.Length - 1 Step 1
                decTotal = Math.Round(aRow.Item("Col" & Trim(i)))
                sLinea += " " & Trim(T_SEC_ATTR(i)) & "=""" & Trim(decTotal) & """"
            Next
        End If
        sLinea += "></JUG>"
        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)
    End Sub

    Public Sub OCF_Generar_Jugadores_OD()
        Dim iPosicion As Short
        '
        RKG_Abrir_Fichero(-1, 0)
        '
        streamWriter.WriteLine(vbTab & "<Jugadores>")
        '
        'Recorremos todos los tipos de ordenacionpara llenar el array de ordenacion
        For i As Short = 0 To T_SEC.Length - 1
            '
            'Montamos la select con todos los jugadores de la competicion
            sql = "SELECT IFNULL(nbEquipo, '') as nbEquipo"
            sql += ", IFNULL(abrEquipo, '') as abrEquipo"
            sql += ", EST.idEquipo"
            sql += ", IFNULL(nbJugador, '') as nbJugador"
            sql += ", EST.idJugador"
            sql += ", EST.idTipoJugador"
            sql += ", " & T_COL(i) & " as Total"
            sql += ", C001 as PJ"
            ' MJ is selected for the minutes-based average used by sports 1 and 101.
            sql += ", MJ"
            '
            If Datos_CLF_XML.idListaAttr > 0 Then
                For j As Short = 0 To T_COL_ATTR.Length - 1
                    sql += ",  IFNULL(" & T_COL_ATTR(j) & ", 0) as Col" & Trim(j)
                Next j
            End If
            '
            sql += " FROM Estadisticas_OD_Jugadores_Acumuladas EST"
            sql += " LEFT OUTER JOIN Equipos   EQU ON EQU.idEquipo = EST.idEquipo"
            sql += " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador = EST.idJugador"
            sql += " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            ' Rows with player id 0 are dropped, so only real players are ranked.
            sql += "   AND EST.idJugador > 0 "
            If Trim(T_WHE(i)) <> "" Then
                sql += " AND " & Trim(T_WHE(i))
            End If
            ' sWhereEQU is inserted as a raw list inside IN(...), limiting the ranking to those
            ' teams.
            If Datos_CLF_XML.sWhereEQU <> "" Then
                sql += " AND EST.idEquipo IN(" & Trim(Datos_CLF_XML.sWhereEQU) & ")"
            End If
            sql += " ORDER BY " & T_COL(i) & " DESC"
            '
            iPosicion = 1
            '
            sLinea = "<CON ID=""" & Trim(T_SEC(i)) & """>"
            streamWriter.WriteLine(vbTab & vbTab & sLinea)
            '
            Dim data_table As New DataTable
            Dim adapter As Odbc.OdbcDataAdapter
            '
            Try
                adapter = New Odbc.OdbcDataAdapter(sql, odbcMysql)
                adapter.Fill(data_table)
                adapter.Dispose()
            Catch ex As Exception
                Call WriteLog(ex.ToString)
                streamWriter.Close()
                streamWriter = Nothing
                Exit Sub
            End Try
            adapter = Nothing
            '
            For n As Integer = 0 To data_table.Rows.Count - 1 Step 1
                ' Always passes "0", so the minutes-based average uses MJ directly.
                Call OCF_Generar_Jugadores_Detalle(data_table.Rows(n), iPosicion, T_MED(i), "0")
                iPosicion += 1
                'Salimos si llega al numero maximo de items
                If iPosicion > Datos_CLF_XML.iNroItems Then
                    Exit For
                End If
            Next n
            '
            data_table = Nothing
            '
            streamWriter.WriteLine(vbTab & vbTab & "</CON>")
        Next i
        streamWriter.WriteLine(vbTab & "</Jugadores>")
        '
        Call RKG_Cerrar_Fichero("")
    End Sub

End Module
