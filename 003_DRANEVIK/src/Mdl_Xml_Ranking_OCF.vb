''' <summary>
''' Builds the team and player ranking sections of an XML file from accumulated statistics read over
''' the ODBC connection odbcMysql. Each generator opens the file with RKG_Abrir_Fichero, then loops
''' over the parallel arrays T_SEC, T_COL, T_WHE and T_MED, one ranking per index. For each ranking
''' it runs a query, writes a CON element, and passes up to iNroItems rows to a detail method. The
''' detail methods build each element in the shared sLinea and write it through the shared
''' streamWriter. If a query fails, the writer is closed and set to Nothing, and the method returns
''' without writing closing tags or calling RKG_Cerrar_Fichero.
''' </summary>
Module Mdl_Xml_Ranking_OCF


    ''' <summary>
    ''' Writes one EQU element for a ranked team row. TO is Total rounded to a whole number, and ME
    ''' is filled only when sMedia is "1".
    ''' </summary>
    Public Sub OCF_Generar_Equipos_Detalle(ByVal aRow As DataRow, ByVal iPuesto As Int16, ByVal sMedia As String)
        Dim dblTotal As Decimal, dblMedia As Decimal
        dblTotal = Math.Round(aRow("Total"))
        ' ME is the average per game played (PJ); for example, Total 45 and PJ 10 give 4.50. A
        ' zero Total or zero PJ leaves 0, so there is never a division by zero.
        dblMedia = 0 : If dblTotal > 0 Then If aRow("PJ") > 0 Then dblMedia = Math.Round(dblTotal / aRow("PJ"), 2)

        sLinea = "<EQU ID=""" & Trim(iPuesto) & """"
        ' The team id is padded to four digits, so 7 is written as 0007.
        sLinea = sLinea & " CE=""" & String.Format("{0:0000}", aRow("idEquipo")) & """" 'ID del Equipo
        sLinea = sLinea & " NE=""" & ANSI_To_UTF8(Trim(aRow("nbEquipo"))) & """"
        sLinea = sLinea & " TO=""" & Trim(dblTotal) & """"
        If sMedia = "1" Then
            ' The comma is replaced so the decimal separator is always a dot, even when the
            ' culture formats with a comma.
            sLinea = sLinea & " ME=""" & Replace(String.Format("{0:0.00}", dblMedia), ",", ".") & """"
        Else
            sLinea = sLinea & " ME="""""
        End If

        '  Agrega atributos extras
        If Datos_CLF_XML.idListaAttr > 0 Then
            ' Each extra column was aliased Col0, Col1 and so on by the query. Its attribute name
            ' is taken from T_SEC_ATTR at the same index, so T_SEC_ATTR needs at least as many
            ' entries as T_COL_ATTR.
            For i As Int16 = 0 To T_COL_ATTR.Length - 1
                ' dblTotal is reused here, after TO has already been written from it.
                dblTotal = Math.Round(aRow("Col" & Trim(i)))
                sLinea = sLinea & " " & Trim(T_SEC_ATTR(i)) & "=""" & Trim(dblTotal) & """"
            Next
        End If

        sLinea = sLinea & "></EQU>"
        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)
    End Sub
    Sub OCF_Generar_Equipos_OD()
        RKG_Abrir_Fichero(-1, 0)
        streamWriter.WriteLine(vbTab & "<Equipos>")

        Dim tbl As DataTable, odbcDA As Odbc.OdbcDataAdapter
        Dim sSql As String
        Dim iPuesto As Int16
        ' Index k picks the CON id (T_SEC), the ranking column (T_COL), an optional extra
        ' condition (T_WHE) and the average flag (T_MED).
        For k As Int16 = 0 To T_SEC.Length - 1

            ' CONTRUYENDO SQL
            sSql = "SELECT IFNULL(nbEquipo, '') as nbEquipo"
            sSql = sSql & ", EST.idEquipo"
            sSql = sSql & ", " & T_COL(k) & " as Total"
            sSql = sSql & ", C001 as PJ"

            '   Agrega atributos extras
            If Datos_CLF_XML.idListaAttr > 0 Then
                For i As Int16 = 0 To T_COL_ATTR.Length - 1
                    ' IFNULL turns missing values into 0, so Math.Round in the detail method
                    ' always gets a number.
                    sSql = sSql & ",  IFNULL(" & T_COL_ATTR(i) & ", 0) as Col" & Trim(i)
                Next
            End If

            sSql = sSql & " FROM Estadisticas_OD_Equipos_Acumuladas EST"
            sSql = sSql & " LEFT OUTER JOIN Equipos EQU ON EQU.idEquipo = EST.idEquipo"
            ' The competition id and the T_WHE text are joined straight into the SQL text.
            sSql = sSql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            If Not Trim(T_WHE(k)) = "" Then
                sSql = sSql & " AND " & T_WHE(k)
            End If
            ' The sort is descending, so the highest value gets position 1.
            sSql = sSql & " ORDER BY " & T_COL(k) & " DESC"

            ' CARGANDO RESULTADOS
            iPuesto = 1
            ' The CON element is opened before the query runs, so a failed query leaves it
            ' unclosed in the output.
            sLinea = "<CON ID=""" & Trim(T_SEC(k)) & """>"
            streamWriter.WriteLine(vbTab & vbTab & sLinea)
            tbl = New DataTable
            Try
                odbcDA = New Odbc.OdbcDataAdapter(sSql, odbcMysql)
                odbcDA.Fill(tbl)
                odbcDA.Dispose()
            Catch ex As Exception
                ' On failure the error is logged and the writer is closed. Code that runs later
                ' sees streamWriter as Nothing.
                WriteLog(ex.ToString)
                streamWriter.Close()
                streamWriter = Nothing
                Exit Sub
            End Try
            odbcDA = Nothing

            For i As Integer = 0 To tbl.Rows.Count - 1
                OCF_Generar_Equipos_Detalle(tbl.Rows(i), iPuesto, T_MED(k))
                iPuesto = iPuesto + 1
                ' The loop stops after iNroItems rows; for example, 10 gives positions 1 to 10. If
                ' iNroItems is 0 or less, one row is still written before the loop exits.
                If iPuesto > Datos_CLF_XML.iNroItems Then
                    Exit For
                End If
            Next
            tbl = Nothing
            streamWriter.WriteLine(vbTab & vbTab & "</CON>")
        Next
        streamWriter.WriteLine(vbTab & "</Equipos>")
        RKG_Cerrar_Fichero("")
    End Sub


    ''' <summary>
    ''' Writes one JUG element. How the average is worked out depends on the sport of the
    ''' competition.
    ''' </summary>
    Sub OCF_Generar_Jugadores_Detalle(ByVal aRow As DataRow, ByVal iPuesto As Int16, ByVal sMedia As String, ByVal chkFlow As String)
        Dim dblTotal As Decimal, dblMedia As Decimal

        dblTotal = Math.Round(aRow("Total"))
        dblMedia = 0
        If dblTotal > 0 Then
            ' For sports 1 and 101, ME is MJ divided by Total; MJ 900 and Total 10 give 90.00.
            ' With chkFlow "1", MJ is first divided by 60, which gives 1.50. Any other chkFlow
            ' leaves ME at 0.
            Select Case Datos_Compe.idDeporte
                Case Is = 1, 101
                    If aRow("MJ") > 0 Then
                        Select Case chkFlow
                            Case Is = "0"
                                dblMedia = Math.Round(aRow("MJ") / dblTotal, 2)
                            Case Is = "1"
                                dblMedia = Math.Round((aRow("MJ") / 60) / dblTotal, 2)
                        End Select
                    End If
                ' For other sports, ME is Total per game played, as for teams.
                Case Else
                    If aRow("PJ") > 0 Then
                        dblMedia = Math.Round(dblTotal / aRow("PJ"), 2)
                    End If
            End Select

        End If

        sLinea = "<JUG ID=""" & Trim(iPuesto) & """"
        sLinea = sLinea & " CJ=""" & Trim(aRow("idJugador")) & """" ' Codigo de Jugador
        sLinea = sLinea & " NJ=""" & ANSI_To_UTF8(Trim(aRow("nbJugador"))) & """" ' Nombre de Jugador
        sLinea = sLinea & " CE=""" & String.Format("{0:0000}", aRow("idEquipo")) & """" 'ID del Equipo
        sLinea = sLinea & " NE=""" & ANSI_To_UTF8(Trim(aRow("nbEquipo"))) & """"
        sLinea = sLinea & " PJ=""" & Trim(aRow("PJ")) & """"
        sLinea = sLinea & " TO=""" & Trim(dblTotal) & """"
        If sMedia = "1" Then
            sLinea = sLinea & " ME=""" & Replace(String.Format("{0:0.00}", dblMedia), ",", ".") & """"
        Else
            sLinea = sLinea & " ME="""""
        End If

        '  Agrega atributos extras
        If Datos_CLF_XML.idListaAttr > 0 Then
            For i As Int16 = 0 To T_COL_ATTR.Length - 1
                dblTotal = Math.Round(aRow("Col" & Trim(i)))
                sLinea = sLinea & " " & Trim(T_SEC_ATTR(i)) & "=""" & Trim(dblTotal) & """"
            Next
        End If

        sLinea = sLinea & "></JUG>"
        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)
    End Sub

    ''' <summary>
    ''' Player rankings use the same loop as teams. Rows with idJugador 0 or less are left out, and
    ''' an optional team filter can be applied.
    ''' </summary>
    Sub OCF_Generar_Jugadores_OD()
        RKG_Abrir_Fichero(-1, 0)
        streamWriter.WriteLine(vbTab & "<Jugadores>")

        Dim tbl As DataTable, odbcDA As Odbc.OdbcDataAdapter
        Dim sSql As String
        Dim iPuesto As Int16
        For k As Int16 = 0 To T_SEC.Length - 1

            ' CONTRUYENDO SQL
            sSql = "SELECT IFNULL(nbEquipo, '') as nbEquipo"
            sSql = sSql & ", IFNULL(abrEquipo, '') as abrEquipo"
            sSql = sSql & ", EST.idEquipo"
            sSql = sSql & ", IFNULL(nbJugador, '') as nbJugador"
            sSql = sSql & ", EST.idJugador"
            sSql = sSql & ", EST.idTipoJugador"
            sSql = sSql & ", " & T_COL(k) & " as Total"
            sSql = sSql & ", C001 as PJ"
            sSql = sSql & ", MJ"

            '   Agrega atributos extras
            If Datos_CLF_XML.idListaAttr > 0 Then
                For i As Int16 = 0 To T_COL_ATTR.Length - 1
                    sSql = sSql & ",  IFNULL(" & T_COL_ATTR(i) & ", 0) as Col" & Trim(i)
                Next
            End If

            sSql = sSql & " FROM Estadisticas_OD_Jugadores_Acumuladas EST"
            sSql = sSql & " LEFT OUTER JOIN Equipos   EQU ON EQU.idEquipo = EST.idEquipo"
            ' Both joins are outer joins, so a row with no matching team or player still appears,
            ' with its name set to an empty string by IFNULL.
            sSql = sSql & " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador = EST.idJugador"
            sSql = sSql & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
            sSql = sSql & "   AND EST.idJugador > 0 "
            If Not Trim(T_WHE(k)) = "" Then
                sSql = sSql & " AND " & Trim(T_WHE(k))
            End If
            If Not Datos_CLF_XML.sWhereEQU = "" Then
                ' sWhereEQU is put inside IN(...) as given, so it must be a comma-separated list
                ' of team ids.
                sSql = sSql & " AND EST.idEquipo IN(" & Trim(Datos_CLF_XML.sWhereEQU) & ")"
            End If

            sSql = sSql & " ORDER BY " & T_COL(k) & " DESC"

            ' CARGANDO RESULTADOS
            iPuesto = 1
            sLinea = "<CON ID=""" & Trim(T_SEC(k)) & """>"
            streamWriter.WriteLine(vbTab & vbTab & sLinea)
            tbl = New DataTable
            Try
                odbcDA = New Odbc.OdbcDataAdapter(sSql, odbcMysql)
                odbcDA.Fill(tbl)
                odbcDA.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                ' The adapter is disposed only if its constructor succeeded. It was reset to
                ' Nothing after the previous ranking, so an adapter from an earlier pass is never
                ' disposed here.
                If odbcDA IsNot Nothing Then odbcDA.Dispose()
                streamWriter.Close()
                streamWriter = Nothing
                Exit Sub
            End Try
            odbcDA = Nothing

            For i As Integer = 0 To tbl.Rows.Count - 1
                ' chkFlow is always "0" here, so the player average never divides MJ by 60.
                OCF_Generar_Jugadores_Detalle(tbl.Rows(i), iPuesto, T_MED(k), "0")
                iPuesto = iPuesto + 1
                If iPuesto > Datos_CLF_XML.iNroItems Then
                    Exit For
                End If
            Next
            tbl = Nothing
            streamWriter.WriteLine(vbTab & vbTab & "</CON>")
        Next
        streamWriter.WriteLine(vbTab & "</Jugadores>")
        RKG_Cerrar_Fichero("")
    End Sub

End Module
