''' <summary>
''' Builds quoted attribute fragments of the form PTO&lt;n&gt;="..." IDPTO&lt;n&gt;="..." from the
''' ClasificacionPruebas and Jugadores tables, and fills module-level schedule arrays from
''' CalendarioPruebas. Every query goes through the shared odbcMysql connection. Any query error is
''' passed to WriteLog and ends the routine at once. CNC_Ganador_Pruebas takes its competition from
''' Datos_Compe. The two motor routines instead loop over the competition ids in T_COMPE_MOTOS, so
''' that array must be filled before either one is called.
''' </summary>
Module Mdl_Xml_CNC_MOTOR

    ''' <summary>
    ''' Returns the player at position iPuesto for jornada iJor in the current competition, plus a
    ''' second classification for some sports.
    ''' </summary>
    Function CNC_Ganador_Pruebas(ByVal iJor As Integer, ByVal iPuesto As Short) As String
        '----------------------------------
        ' Rellenar GANADOR / 2TO / 3ERO
        '----------------------------------
        Dim tbClasificacion As DataTable
        Dim daClasificacion As Odbc.OdbcDataAdapter
        Dim TL_VALOR As String = ""
        Dim TL_ID_VALOR As String = ""
        Dim buffer As String
        Dim strSQL As String

        ' The result is set to "" first, so an Exit Function after a failed query returns an empty
        ' string rather than a partial fragment.
        CNC_Ganador_Pruebas = ""

        '-- Ganador
        strSQL = "SELECT CLF.idJugador, CLF.Puesto"
        strSQL = strSQL & ", IFNULL(JUG.ncJugador,'')       as ncJugador"
        strSQL = strSQL & " FROM ClasificacionPruebas CLF"
        strSQL = strSQL & " LEFT OUTER JOIN Jugadores JUG ON CLF.idJugador = JUG.idJugador"
        strSQL = strSQL & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
        strSQL = strSQL & "   AND idClf = 1"
        strSQL = strSQL & "   AND Jornada = " & iJor.ToString
        strSQL = strSQL & "   AND Puesto  = " & iPuesto.ToString
        strSQL = strSQL & "   AND idPruebaUnico = 1"

        TL_VALOR = ""

        tbClasificacion = New DataTable

        Try
            daClasificacion = New Odbc.OdbcDataAdapter(strSQL, odbcMysql)
            daClasificacion.Fill(tbClasificacion)
            daClasificacion.Dispose()

        Catch Exc As Exception
            WriteLog(Exc.ToString)
            Exit Function
        End Try
        daClasificacion = Nothing


        ' Only the first row is used. If no row matches, name and id stay "", but both attributes
        ' are still emitted with empty values.
        If tbClasificacion.Rows.Count > 0 Then
            ' Only the name goes through ANSI_To_UTF8; the id is just trimmed.
            TL_VALOR = ANSI_To_UTF8(Trim(tbClasificacion.Rows(0)("ncJugador")))
            TL_ID_VALOR = Trim(tbClasificacion.Rows(0)("idJugador"))
        End If

        tbClasificacion = Nothing


        '-- 2TO Y 3ERO ----------------------------------------
        Select Case Datos_Compe.idDeporte
            ' For sport ids 9 and 109 a second lookup (idClf 99, idPruebaUnico 101) is added after
            ' a "#". The "#" is added even when either lookup finds nothing, so a first-only match
            ' gives "A#".
            Case 9, 109

                strSQL = "SELECT CLF.idJugador, CLF.Puesto"
                strSQL = strSQL & ", IFNULL(JUG.ncJugador,'')       as ncJugador"
                strSQL = strSQL & " FROM ClasificacionPruebas CLF"
                strSQL = strSQL & " LEFT OUTER JOIN Jugadores JUG ON CLF.idJugador = JUG.idJugador"
                strSQL = strSQL & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
                strSQL = strSQL & "   AND idClf = 99"
                strSQL = strSQL & "   AND Jornada = " & iJor.ToString
                strSQL = strSQL & "   AND Puesto = " & iPuesto.ToString
                strSQL = strSQL & "   AND idPruebaUnico = 101"

                TL_VALOR = TL_VALOR & "#"
                TL_ID_VALOR = TL_ID_VALOR & "#"

                tbClasificacion = New DataTable

                Try
                    daClasificacion = New Odbc.OdbcDataAdapter(strSQL, odbcMysql)
                    daClasificacion.Fill(tbClasificacion)
                    daClasificacion.Dispose()

                Catch Exc As Exception
                    WriteLog(Exc.ToString)
                    Exit Function
                End Try
                daClasificacion = Nothing


                If tbClasificacion.Rows.Count > 0 Then
                    TL_VALOR = TL_VALOR & ANSI_To_UTF8(Trim(tbClasificacion.Rows(0)("ncJugador")))
                    TL_ID_VALOR = TL_ID_VALOR & Trim(tbClasificacion.Rows(0)("idJugador"))
                End If

                tbClasificacion = Nothing

        End Select

        ' Chr(34) is the double quote, and the leading space lets fragments be joined straight
        ' into an element. For example, iPuesto 2 with names A and B and ids 12 and 34 gives
        ' PTO2="A#B" IDPTO2="12#34".
        buffer = " PTO" & Trim(iPuesto) & "=" & Chr(34) & TL_VALOR & Chr(34)
        buffer = buffer & " IDPTO" & Trim(iPuesto) & "=" & Chr(34) & TL_ID_VALOR & Chr(34)
        CNC_Ganador_Pruebas = buffer

    End Function


    ''' <summary>
    ''' Gathers hours, dates and UTC values for each jornada and race from the calendar of every
    ''' competition in T_COMPE_MOTOS.
    ''' </summary>
    Sub CNC_Rellenar_Array_GANADOR_MOTOS()
        Dim tbCalendario_Pruebas As DataTable
        Dim daCalendario_Pruebas As Odbc.OdbcDataAdapter
        Dim strSQL As String
        Dim idPruebaUnico As Short
        Dim reg As Integer
        Dim iCompe As Short
        Dim iJor As Short
        Dim sTxLoadError As String = ""


        ' Jornada is the first index and idPruebaUnico the second. Index 0 is never filled. The
        ' cleanup below blanks only columns 1 to 10, so columns 11 to 99 start as Nothing, which
        ' Trim turns into "".
        ReDim T_COMPE_MOTOS_GANADOR(999, 3)
        ReDim T_COMPE_MOTOS_ID_GANADOR(999, 3)
        ReDim T_COMPE_MOTOS_HORARIO(999, 99)
        ReDim T_COMPE_MOTOS_FECHAS(999, 99)
        ReDim T_COMPE_MOTOS_UTC(999, 99)

        '-- Limpieza -------------------------------
        For iJor = 1 To 999
            For iCompe = 1 To 3
                ' The winner arrays are only blanked here; this sub never writes anything else to
                ' them.
                T_COMPE_MOTOS_GANADOR(iJor, iCompe) = ""
                T_COMPE_MOTOS_ID_GANADOR(iJor, iCompe) = ""
            Next
            For iCompe = 1 To 10
                T_COMPE_MOTOS_HORARIO(iJor, iCompe) = ""
                T_COMPE_MOTOS_FECHAS(iJor, iCompe) = ""
                T_COMPE_MOTOS_UTC(iJor, iCompe) = ""
            Next
        Next
        '-------------------------------------------


        For iCompe = 0 To UBound(T_COMPE_MOTOS)

            strSQL = "SELECT * FROM CalendarioPruebas"
            strSQL = strSQL & " WHERE idCompe = " & T_COMPE_MOTOS(iCompe).ToString
            ' Keeping ABS(idPruebaUnico) under 100 keeps the second index within 0 to 99. Ids 5
            ' and -5 land in the same cell.
            strSQL = strSQL & "   AND ABS(idPruebaUnico) < 100"

            tbCalendario_Pruebas = New DataTable

            Try
                daCalendario_Pruebas = New Odbc.OdbcDataAdapter(strSQL, odbcMysql)
                daCalendario_Pruebas.Fill(tbCalendario_Pruebas)
                daCalendario_Pruebas.Dispose()

            Catch Exc As Exception
                WriteLog(Exc.ToString)
                ' A failed query ends the sub. Competitions already read keep their data, and
                ' later ones stay blank.
                Exit Sub
            End Try
            daCalendario_Pruebas = Nothing

            '--------------------------------------------------------------------------------------------
            For reg = 0 To tbCalendario_Pruebas.Rows.Count - 1
                idPruebaUnico = Math.Abs(tbCalendario_Pruebas.Rows(reg)("idPruebaUnico"))

                '-- HORARIO / FECHAS val BACK ------------
                If Trim(T_COMPE_MOTOS_FECHAS(tbCalendario_Pruebas.Rows(reg)("Jornada"), idPruebaUnico)) <> "" Then
                    T_COMPE_MOTOS_HORARIO(tbCalendario_Pruebas.Rows(reg)("Jornada"), idPruebaUnico) = T_COMPE_MOTOS_HORARIO(tbCalendario_Pruebas.Rows(reg)("Jornada"), idPruebaUnico) & ","
                    T_COMPE_MOTOS_FECHAS(tbCalendario_Pruebas.Rows(reg)("Jornada"), idPruebaUnico) = T_COMPE_MOTOS_FECHAS(tbCalendario_Pruebas.Rows(reg)("Jornada"), idPruebaUnico) & ","
                    T_COMPE_MOTOS_UTC(tbCalendario_Pruebas.Rows(reg)("Jornada"), idPruebaUnico) = T_COMPE_MOTOS_UTC(tbCalendario_Pruebas.Rows(reg)("Jornada"), idPruebaUnico) & ","
                End If
                T_COMPE_MOTOS_HORARIO(tbCalendario_Pruebas.Rows(reg)("Jornada"), idPruebaUnico) = T_COMPE_MOTOS_HORARIO(tbCalendario_Pruebas.Rows(reg)("Jornada"), idPruebaUnico) & Trim(tbCalendario_Pruebas.Rows(reg)("Hora"))
                ' Fecha is read as text with the year in characters 1-4, the month in 5-6 and the
                ' day in 7-8, then rewritten as day-month-year. For example, "12345678" becomes
                ' "78-56-1234".
                T_COMPE_MOTOS_FECHAS(tbCalendario_Pruebas.Rows(reg)("Jornada"), idPruebaUnico) = T_COMPE_MOTOS_FECHAS(tbCalendario_Pruebas.Rows(reg)("Jornada"), idPruebaUnico) & Mid(tbCalendario_Pruebas.Rows(reg)("Fecha"), 7, 2) & "-" & Mid(tbCalendario_Pruebas.Rows(reg)("Fecha"), 5, 2) & "-" & Mid(tbCalendario_Pruebas.Rows(reg)("Fecha"), 1, 4)
                ' FechaUTC is appended as read, with no reformatting.
                T_COMPE_MOTOS_UTC(tbCalendario_Pruebas.Rows(reg)("Jornada"), idPruebaUnico) = T_COMPE_MOTOS_UTC(tbCalendario_Pruebas.Rows(reg)("Jornada"), idPruebaUnico) + tbCalendario_Pruebas.Rows(reg)("FechaUTC")
            Next

            tbCalendario_Pruebas = Nothing

        Next

    End Sub

    ''' <summary>
    ''' Returns one PTO/IDPTO pair. Each attribute holds one slot per competition, in the order of
    ''' T_COMPE_MOTOS.
    ''' </summary>
    Function CNC_GANADOR_MOTOS(ByVal idJornada As Integer, ByVal iPuesto As Integer) As String
        Dim tbClasificacion As DataTable
        Dim daClasificacion As Odbc.OdbcDataAdapter
        Dim strSQL As String
        Dim iGP As Short
        Dim GP_Son As String
        Dim ID_GP_Son As String

        CNC_GANADOR_MOTOS = ""


        GP_Son = ""
        ID_GP_Son = ""

        For iGP = 0 To UBound(T_COMPE_MOTOS)

            strSQL = "SELECT CLF.*"
            strSQL = strSQL & ", IFNULL(JUG.ncJugador,'')       as ncJugador"
            strSQL = strSQL & " FROM ClasificacionPruebas CLF"
            strSQL = strSQL & " LEFT OUTER JOIN Jugadores JUG ON CLF.idJugador = JUG.idJugador"
            strSQL = strSQL & " WHERE idCompe = " & T_COMPE_MOTOS(iGP).ToString
            strSQL = strSQL & "   AND idClf = 1"
            ' The filters match the first query of CNC_Ganador_Pruebas, but the competition comes
            ' from T_COMPE_MOTOS(iGP) instead of Datos_Compe.
            strSQL = strSQL & "   AND Puesto = " & Trim(iPuesto)
            strSQL = strSQL & "   AND Jornada = " & Trim(idJornada)
            strSQL = strSQL & "   AND idPruebaUnico = 1"

            tbClasificacion = New DataTable

            Try
                daClasificacion = New Odbc.OdbcDataAdapter(strSQL, odbcMysql)
                daClasificacion.Fill(tbClasificacion)
                daClasificacion.Dispose()

            Catch Exc As Exception
                WriteLog(Exc.ToString)
                ' A failure partway through discards the slots already built, and the caller gets
                ' "".
                Exit Function
            End Try
            daClasificacion = Nothing


            If tbClasificacion.Rows.Count > 0 Then
                ' The first competition starts the list and later ones add "#" before their value.
                ' This relies on the loop starting at index 0.
                If iGP = 0 Then
                    ' Names are only trimmed here, without the ANSI_To_UTF8 step used in
                    ' CNC_Ganador_Pruebas.
                    GP_Son = Trim(tbClasificacion.Rows(0)("ncJugador"))
                    ID_GP_Son = Trim(tbClasificacion.Rows(0)("idJugador"))
                Else
                    GP_Son = GP_Son & "#" & Trim(tbClasificacion.Rows(0)("ncJugador"))
                    ID_GP_Son = ID_GP_Son & "#" & Trim(tbClasificacion.Rows(0)("idJugador"))
                End If
            Else
                ' The placeholders "-" and "-1" keep one slot per competition, so a value's
                ' position still tells which competition it belongs to.
                If iGP = 0 Then
                    GP_Son = "-"
                    ID_GP_Son = "-1"
                Else
                    GP_Son = GP_Son & "#-"
                    ID_GP_Son = ID_GP_Son & "#-1"
                End If
            End If


            tbClasificacion = Nothing

        Next


        ' For example, with three competitions where only the second has no row, the result is
        ' PTO1="A#-#C" IDPTO1="5#-1#7".
        CNC_GANADOR_MOTOS = " PTO" & Trim(iPuesto) & "=" & Chr(34) & GP_Son & Chr(34) & " IDPTO" & Trim(iPuesto) & "=" & Chr(34) & ID_GP_Son & Chr(34)

    End Function


End Module
