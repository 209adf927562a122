' Builds the space-prefixed name="value" attribute fragments that the match XML elements carry
' (scores, dates and game counts, series wins, TV lists, countries, period scores, qualifier
' text), and loads a game's referees into the shared Datos_Arbitros array. Each function reads a
' calendar DataRow and/or the shared Datos_Compe and Datos_JOR settings, and several query the
' Calendario, CalendarioArbitros and Televisiones tables through the shared odbcMysql connection.
' Get_Atributos_Resultado calls Get_Atributos_NVISTORAS for series tallies and resets the shared
' sVictorias_PlayOff on each call. Database errors go to WriteLog and yield an empty or partial
' fragment instead of an exception. Callers concatenate the results, so each non-empty fragment
' starts with a space.
Imports System.Data.Odbc

Module Mdl_Xml_CNC_Funciones
    ''' <summary>
    ''' Returns GL/GV and, in most cases, PL/PV for one calendar row. The trimmed
    ''' ResLoc/ResVis/PenLoc/PenVis text is written as is unless it is blanked or summed below. The
    ''' competition type decides whether PL/PV carry penalties or series wins.
    ''' </summary>
    Function Get_Atributos_Resultado(ByVal arow As DataRow, ByVal sTipoXml As String) As String

        'MARCADOR CON ATRIBUTOS CON TODAS LAS PROPIEDADES DE EQUIPO
        Dim GL As String = "0" : Dim GV As String = "0" : Dim PL As String = "0" : Dim PV As String = "0"
        Dim sAtributos As String = ""

        GL = Trim(arow.Item("ResLoc")) : GV = Trim(arow.Item("ResVis"))
        PL = Trim(arow.Item("PenLoc")) : PV = Trim(arow.Item("PenVis"))

        ' Cleared on every call so the shared sVictorias_PlayOff only holds a series tally when
        ' this call computed one.
        sVictorias_PlayOff = ""
        Select Case Datos_Compe.idDeporte
            '  0, 100 PARA TODOS
            Case 12, 112, 212, 19, 119, 219, 72, 172, 272 'BKV 
                Select Case sTipoXml
                    Case "CNC", "CNF"
                        ' For these sports, CNC and CNF output shows a score only when idEstado is
                        ' 7 or 8; any other state publishes 0-0 with zero penalties. Other XML
                        ' types and other sports keep the stored values.
                        Select Case arow.Item("idEstado")
                            Case Is = 7, 8
                            Case Else
                                GL = "0"
                                GV = "0"
                                PL = "0"
                                PV = "0"
                        End Select
                End Select
        End Select


        Select Case Datos_Compe.idTipoCompe
            Case 6
                'INTERNACIONAL
                Select Case Datos_Compe.idDeporte
                    Case 2, 102
                        ' For sports 2 and 102 the penalty count is folded into the goals, e.g.
                        ' ResLoc "1" with PenLoc "4" gives GL="5". CShort requires both values to
                        ' be numeric text.
                        sAtributos = sAtributos & " GL=" & Chr(34) & Trim(CShort(GL) + CShort(PL)) & Chr(34)
                        sAtributos = sAtributos & " GV=" & Chr(34) & Trim(CShort(GV) + CShort(PV)) & Chr(34)
                    Case Else
                        sAtributos = sAtributos & " GL=" & Chr(34) & GL & Chr(34)
                        sAtributos = sAtributos & " GV=" & Chr(34) & GV & Chr(34)
                End Select

                ' Here PL/PV are not penalties but the series wins of the row's local team in this
                ' phase, up to and including this round.
                sVictorias_PlayOff = Get_Atributos_NVISTORAS(arow.Item("CodFase"), arow.Item("Jornada"), arow.Item("idLoc"))
                sAtributos = sAtributos & sVictorias_PlayOff

            Case 2
                Select Case Datos_JOR.idTipoFas
                    ' Phase type 6 of the current round (Datos_JOR) also gets the series tally,
                    ' but its goals never include penalties.
                    Case 6
                        sAtributos = sAtributos & " GL=" & Chr(34) & GL & Chr(34)
                        sAtributos = sAtributos & " GV=" & Chr(34) & GV & Chr(34)

                        sVictorias_PlayOff = Get_Atributos_NVISTORAS(arow.Item("CodFase"), arow.Item("Jornada"), arow.Item("idLoc"))
                        sAtributos = sAtributos & sVictorias_PlayOff

                    Case Else
                        sAtributos = sAtributos & " GL=" & Chr(34) & GL & Chr(34)
                        sAtributos = sAtributos & " GV=" & Chr(34) & GV & Chr(34)
                        sAtributos = sAtributos & " PL=" & Chr(34) & PL & Chr(34)
                        sAtributos = sAtributos & " PV=" & Chr(34) & PV & Chr(34)
                End Select

            ' All other competition types publish the four raw values, with PL/PV being penalties.
            Case Else
                'RESTO DE MODALIDADES
                sAtributos = sAtributos & " GL=" & Chr(34) & GL & Chr(34)
                sAtributos = sAtributos & " GV=" & Chr(34) & GV & Chr(34)
                sAtributos = sAtributos & " PL=" & Chr(34) & PL & Chr(34)
                sAtributos = sAtributos & " PV=" & Chr(34) & PV & Chr(34)
        End Select

        Return sAtributos
    End Function
    ''' <summary>
    ''' Returns FEC (a date or a date range) and PAR (the number of games) for the fixture
    ''' identified by round, phase and group.
    ''' </summary>
    Function Get_Atributos_FEC_PAR(ByVal iJor As Short, ByVal iFas As Short, _
                                   ByVal sGru As String, ByVal sFec As String) As String

        'MARCADOR CON ATRIBUTOS FEC Y PAR ( 1 O 2 Fechas)
        Dim sFEC_PAR As String = ""

        Select Case Datos_Compe.idTipoCompe
            ' Type 7 competitions skip the query: the given date is reformatted from AMD to D.M.A
            ' and PAR is fixed at 1.
            Case 7

                sFEC_PAR = " FEC=" & Chr(34) & Formatear_Fechas(sFec, "AMD", "D.M.A") & Chr(34) & _
                            " PAR=" & Chr(34) & "1" & Chr(34)

            Case Else
                'DETERMINAR CUANTAS FECHAS TIENE EL PARTIDO
                Dim sFecIni As String = "99999999" : Dim sFecFin As String = "00000000"
                Dim iPar As Short = 0
                Dim dtCal As DataTable : Dim i1 As Integer
                Dim OdbcCmd As OdbcDataAdapter

                ' Overwrites the shared sql variable. It selects every game of this round, phase
                ' and group whose idEstado is not 100.
                sql = "SELECT * FROM Calendario "
                sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
                sql = sql & "   AND CodFase = " & iFas.ToString
                sql = sql & "   AND Jornada = " & iJor.ToString
                ' The group is sent as a parameter. ODBC binds "?" placeholders by position, so
                ' the "@Grupo" name only labels it.
                sql = sql & "   AND Grupo = ?"
                sql = sql & "   AND idEstado <> 100"

                dtCal = New DataTable
                Try
                    OdbcCmd = New OdbcDataAdapter(sql, odbcMysql)
                    OdbcCmd.SelectCommand.Parameters.AddWithValue("@Grupo", Trim(sGru))
                    OdbcCmd.Fill(dtCal)
                    OdbcCmd.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    ' On a query failure no FEC or PAR attribute is produced at all.
                    Return sFEC_PAR
                End Try
                OdbcCmd = Nothing

                ' Tracks the earliest and latest Fecha by comparing the raw stored text before
                ' reformatting. Rows with a blank date are left out of the range but still counted
                ' in iPar.
                For i1 = 0 To dtCal.Rows.Count - 1
                    If Trim(dtCal.Rows(i1).Item("Fecha")) <> "" Then

                        If dtCal.Rows(i1).Item("Fecha") < sFecIni Then : sFecIni = dtCal.Rows(i1).Item("Fecha") : End If
                        If dtCal.Rows(i1).Item("Fecha") > sFecFin Then : sFecFin = dtCal.Rows(i1).Item("Fecha") : End If
                    End If
                    iPar = iPar + 1
                Next
                dtCal = Nothing

                ' A sentinel left untouched means no row had a date, so FEC ends up empty.
                If sFecIni = "99999999" Then : sFecIni = "" : End If
                If sFecFin = "00000000" Then : sFecFin = "" : End If
                If sFecIni <> "" Then : sFecIni = Formatear_Fechas(sFecIni, "AMD", "D.M.A") : End If
                If sFecFin <> "" Then : sFecFin = Formatear_Fechas(sFecFin, "AMD", "D.M.A") : End If

                'TODOS LOS CASOS
                If sFecIni <> sFecFin Then
                    ' Different bounds give "first - last", or the one that is set if the other is
                    ' empty. Equal bounds give a single date. For example, three games stored on
                    ' two different days give FEC="first - last" PAR="3".
                    Dim sFechas As String = ""
                    If Trim(sFecIni) <> "" Then : sFechas = sFechas & sFecIni : End If
                    If Trim(sFecFin) <> "" Then
                        If Trim(sFechas) <> "" Then : sFechas = sFechas & " - " : End If
                        sFechas = sFechas & sFecFin
                    End If
                    sFEC_PAR = " FEC=" & Chr(34) & sFechas & Chr(34) & _
                                " PAR=" & Chr(34) & iPar.ToString & Chr(34)
                Else
                    sFEC_PAR = " FEC=" & Chr(34) & sFecIni & Chr(34) & _
                                " PAR=" & Chr(34) & iPar.ToString & Chr(34)

                End If
        End Select

        Return sFEC_PAR
    End Function
    ''' <summary>
    ''' Looks at games of team iEqu in this competition and phase with Jornada up to iJor that have
    ''' idEstado 7, against any opponent. It counts how many the team won (PL) and how many it did
    ''' not (PV). The arguments come in the order phase, round, team.
    ''' </summary>
    Function Get_Atributos_NVISTORAS(ByVal iFas As Short, ByVal iJor As Short, ByVal iEqu As Integer) As String
        'MARCADOR CON ATRIBUTOS 
        'Pl-> Nº de victorias en casa del equipo al que pertenece el detalleDet.componente
        'Pv->Nº de victorias fuera del equipo al que pertenece el detalleDet.componente

        'PARTIDOS DE UN EQUIPO QUE SON DEL MISMO GRUPO Y DE JORNADAS ANTERIORES
        'NO DEJA CONTAR DE OTRAS FASES
        Dim dtCal As DataTable = Nothing : Dim sqlCad As String
        Dim iResL As Short : Dim iResV As Short : Dim iPenL As Short : Dim iPenV As Short : Dim i1 As Integer
        Dim OdbcCmd As OdbcDataAdapter : Dim vL As Short = 0 : Dim vV As Short = 0

        Dim sAtributos As String = ""

        sqlCad = "SELECT * FROM Calendario "
        sqlCad = sqlCad & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
        sqlCad = sqlCad & "   AND CodFase = " & iFas.ToString
        sqlCad = sqlCad & "   AND Jornada <= " & iJor.ToString
        sqlCad = sqlCad & "   AND (idLoc = " & iEqu.ToString & " OR idVis = " & iEqu.ToString & ")"

        dtCal = New DataTable
        Try
            OdbcCmd = New OdbcDataAdapter(sqlCad, odbcMysql)
            OdbcCmd.Fill(dtCal) : OdbcCmd.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            ' On failure the empty result leaves the caller's fragment without PL/PV.
            Return sAtributos
        End Try
        OdbcCmd = Nothing


        For i1 = 0 To dtCal.Rows.Count - 1
            If dtCal.Rows.Item(i1).Item("idEstado") = 7 Then
                iPenL = dtCal.Rows.Item(i1).Item("PenLoc") : iPenV = dtCal.Rows.Item(i1).Item("PenVis")
                iResL = dtCal.Rows.Item(i1).Item("ResLoc") : iResV = dtCal.Rows.Item(i1).Item("ResVis")
                Select Case Datos_Compe.idDeporte
                    ' Sports 2 and 102 decide the winner on goals plus penalties, matching
                    ' Get_Atributos_Resultado.
                    Case 2, 102
                        iResL = iResL + iPenL : iResV = iResV + iPenV
                End Select

                'Local
                If dtCal.Rows.Item(i1).Item("idLoc") = iEqu Then
                    ' As local, iEqu needs ResLoc > ResVis to score vL. As visitor, it scores vL
                    ' whenever the local side is not ahead, so a tie goes to the visiting side.
                    ' E.g. 80-75 at home and 70-72 away give PL="2" PV="0".
                    If iResL > iResV Then : vL = vL + 1 : Else : vV = vV + 1 : End If
                End If

                'Visitante
                If dtCal.Rows.Item(i1).Item("idVis") = iEqu Then
                    If iResL > iResV Then : vV = vV + 1 : Else : vL = vL + 1 : End If
                End If

            End If
        Next
        dtCal = Nothing

        sAtributos = " PL=" & Chr(34) & vL.ToString & Chr(34) & _
                     " PV=" & Chr(34) & vV.ToString & Chr(34)

        Return sAtributos
    End Function
    ''' <summary>
    ''' Loads the referees of game idCal into the shared Datos_Arbitros array, in idOrden order.
    ''' </summary>
    Sub Get_Arbitros_Partido(ByVal idCal As Short)

        'REDIMENSION
        ReDim Datos_Arbitros(3)
        Dim iA As Short = 0
        For iA = 0 To 3
            Datos_Arbitros(iA).idArbitro = 0
            Datos_Arbitros(iA).nbArbitro = ""
        Next


        ' Overwrites the shared sql. The LEFT JOIN with IFNULL keeps referees that are missing
        ' from Arbitros, with an empty name.
        sql = "SELECT CAL.idArbitro as idArbitro"
        sql = sql & ", IFNULL(ARB.nbArbitro,'') as nbArbitro"
        sql = sql & "  FROM CalendarioArbitros CAL"
        sql = sql & " LEFT OUTER JOIN Arbitros  ARB ON CAL.idArbitro = ARB.idArbitro"
        sql = sql & " WHERE idCompe = " & Datos_Compe.idCompe.ToString
        sql = sql & "   AND idCal   = " & idCal.ToString
        sql = sql & " ORDER BY idOrden"

        'Cargar datos en DataTable
        Dim dtarbitros As DataTable
        Dim OdbcCmd As OdbcDataAdapter : Dim i1 As Integer

        dtarbitros = New DataTable
        Try
            OdbcCmd = New OdbcDataAdapter(sql, odbcMysql)
            OdbcCmd.Fill(dtarbitros) : OdbcCmd.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        OdbcCmd = Nothing

        'Vemos los registros que contiene 
        Dim i As Short
        For i1 = 0 To dtarbitros.Rows.Count - 1
            ' Rows fill slots 0 to 3 in idOrden order; the callers read slots 0 to 3.
            Datos_Arbitros(i).idArbitro = dtarbitros.Rows(i1).Item("idArbitro")
            Datos_Arbitros(i).nbArbitro = dtarbitros.Rows(i1).Item("nbArbitro")
            i = i + 1
        Next
        dtarbitros = Nothing
    End Sub

    ''' <summary>
    ''' Returns the CTVS attribute holding the idsTelevisiones list stored for Televisiones entry
    ''' idTV.
    ''' </summary>
    Function Get_Atributos_CTVS(idTV As Integer) As String
        Dim CTVS As String = ""
        Dim dtCTVS As DataTable = Nothing : Dim sqlCad As String
        Dim OdbcCmd As OdbcDataAdapter : Dim i1 As Integer
        Dim sAtributos As String = ""

        ' Id 0 short-cuts to CTVS="0" without a query.
        If idTV = 0 Then
            sAtributos = " CTVS=" & Chr(34) & "0" & Chr(34)
            Return sAtributos
        End If

        'SI EXISTE TELEVISOR
        sqlCad = "SELECT * FROM Televisiones"
        sqlCad = sqlCad & " WHERE idClase     = 1"
        sqlCad = sqlCad & "   AND idCategoria = 1"
        sqlCad = sqlCad & "   AND idTv        = " & idTV.ToString

        dtCTVS = New DataTable
        Try
            OdbcCmd = New OdbcDataAdapter(sqlCad, odbcMysql)
            OdbcCmd.Fill(dtCTVS) : OdbcCmd.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            ' sAtributos is still empty here, so a failed query returns no CTVS attribute.
            Return sAtributos
        End Try
        OdbcCmd = Nothing

        If dtCTVS.Rows.Count > 0 Then
            ' Only the first matching row is read, because i1 is still 0. The first and last
            ' characters of the trimmed list are cut off, e.g. "[4,9]" gives "4,9". Math.Max keeps
            ' the length from going negative, so a one-character value yields "".
            CTVS = Mid(Trim(dtCTVS.Rows.Item(i1).Item("idsTelevisiones")), 2, Math.Max(0, Len(dtCTVS.Rows.Item(i1).Item("idsTelevisiones")) - 2))
        Else
            ' No matching row falls back to "0", the same as idTV 0.
            CTVS = "0"
        End If
        dtCTVS = Nothing

        'ATRIBUTO
        sAtributos = " CTVS=" & Chr(34) & CTVS & Chr(34)

        Return sAtributos
    End Function
    ''' <summary>
    ''' Returns the PAISL and PAISV country attributes, passed through ANSI_To_UTF8.
    ''' </summary>
    Function Get_Atributos_PAISL_PAISV(ByVal aRow As DataRow) As String

        'MARCADOR CON ATRIBUTOS PAISL PAISV

        Dim PAISL = "" : Dim PAISL2 As String = "" : Dim PAISV = "" : Dim PAISV2 As String = ""
        Dim sAtributos As String = ""

        Select Case Datos_Compe.idDeporte
            Case 12, 112, 212, 19, 119, 219, 72, 172, 272 'BKV
                '   0, 100 PARA TODOS
                If aRow.Item("idEquipoLoc") = 0 Then
                    If Not IsDBNull(aRow.Item("PaisLoc")) Then
                        sAtributos = sAtributos & " PAISL=" & Chr(34) & ANSI_To_UTF8(Trim(aRow.Item("PaisLoc"))) & Chr(34)
                    Else
                        sAtributos = sAtributos & " PAISL=" & Chr(34) & Chr(34)
                    End If
                Else
                    PAISL = ANSI_To_UTF8(Trim(aRow.Item("PaisLoc"))) : PAISL2 = ANSI_To_UTF8(Trim(aRow.Item("PaisLoc2")))
                    sAtributos = sAtributos & " PAISL=" & Chr(34) & PAISL & _
                                              Space(3 - Len(PAISL)) & PAISL2 & Chr(34)
                End If
                ' The visitor side follows the same rule, keyed on idEquipoVis with PaisVis and
                ' PaisVis2.
                If aRow.Item("idEquipoVis") = 0 Then
                    If Not IsDBNull(aRow.Item("PaisVis")) Then
                        sAtributos = sAtributos & " PAISV=" & Chr(34) & ANSI_To_UTF8(Trim(aRow.Item("PaisVis"))) & Chr(34)
                    Else
                        sAtributos = sAtributos & " PAISV=" & Chr(34) & Chr(34)
                    End If
                Else
                    PAISV = ANSI_To_UTF8(Trim(aRow.Item("PaisVis"))) : PAISV2 = ANSI_To_UTF8(Trim(aRow.Item("PaisVis2")))
                    sAtributos = sAtributos & " PAISV=" & Chr(34) & PAISV & _
                                              Space(3 - Len(PAISV)) & PAISV2 & Chr(34)
                End If

            Case Else
                ' Other sports always use the single country columns, giving an empty value when
                ' null.
                If Not IsDBNull(aRow.Item("PaisLoc")) Then
                    sAtributos = sAtributos & " PAISL=" & Chr(34) & ANSI_To_UTF8(Trim(aRow.Item("PaisLoc"))) & Chr(34)
                Else
                    sAtributos = sAtributos & " PAISL=" & Chr(34) & Chr(34)
                End If
                If Not IsDBNull(aRow.Item("PaisVis")) Then
                    sAtributos = sAtributos & " PAISV=" & Chr(34) & ANSI_To_UTF8(Trim(aRow.Item("PaisVis"))) & Chr(34)
                Else
                    sAtributos = sAtributos & " PAISV=" & Chr(34) & Chr(34)
                End If
        End Select

        Return sAtributos
    End Function
    ''' <summary>
    ''' Returns CON3 and CON4, the local and visitor country codes.
    ''' </summary>
    Function Get_Atributos_CON3_CON4(ByVal aRow As DataRow) As String

        'MARCADOR CON ATRIBUTOS CON PAISES CON TODAS LAS PROPIEDADES ( 3 Y 4 siglas )
        Dim CON3 As String = "" : Dim CON3_2 As String = "" : Dim CON4 As String = "" : Dim CON4_2 As String = ""
        Dim sAtributos As String = ""

        Select Case Datos_Compe.idDeporte
            Case 12, 112, 212, 19, 119, 219, 72, 172, 272 'BKV 
                ' SOLO PAIS
                CON3 = Get_Pais_COI(aRow.Item("PaisLoc")) : CON4 = Get_Pais_COI(aRow.Item("PaisVis"))
                If aRow.Item("idEquipoLoc") <> 0 Then
                    CON3_2 = Get_Pais_COI(aRow.Item("PaisLoc2")) : CON4_2 = Get_Pais_COI(aRow.Item("PaisVis2"))
                End If
                'Agregado eventos
            Case 10, 11, 111
                ' Sports 10, 11 and 111 fill only CON3; CON4 stays empty.
                CON3 = Get_Pais_COI(aRow.Item("PaisLoc"))
            Case Else
                ' Other sports take the codes from the shared str_Datos_Equipo_Loc and
                ' str_Datos_Equipo_Vis, so those must already hold this game's teams.
                CON3 = str_Datos_Equipo_Loc.PaisCOI : CON4 = str_Datos_Equipo_Vis.PaisCOI
        End Select

        sAtributos = " CON3=" & Chr(34) & ANSI_To_UTF8(CON3 & CON3_2) & Chr(34) & _
                     " CON4=" & Chr(34) & ANSI_To_UTF8(CON4 & CON4_2) & Chr(34)

        Return sAtributos
    End Function
    ''' <summary>
    ''' Returns CONP as "L-V;L-V..." built from ResL1..ResL9 and ResV1..ResV9. The listed sports
    ''' always get an empty CONP.
    ''' </summary>
    Function Get_Atributos_CONP(ByVal aRow As DataRow) As String
        Dim sRes As String = ""

        Select Case Datos_Compe.idDeporte
            Case 12, 112, 212, 19, 119, 219, 72, 172, 272, 105, 5, 118, 18 'BKV
                Return " CONP=" & Chr(34) & Chr(34)
        End Select

        ' Reading stops at the first period that is null, blank or 0-0, and later periods are
        ' ignored. The row must contain each column the loop reaches. DataTable column lookup
        ' falls back to ignoring case, so "RESL1" finds a column named "ResL1". E.g. 25-20, 18-25,
        ' then 0-0 gives CONP="25-20;18-25".
        For i As Short = 1 To 9
            If IsDBNull(aRow.Item("RESL" & Trim(i))) Then : Exit For : End If
            If IsDBNull(aRow.Item("RESV" & Trim(i))) Then : Exit For : End If
            If Trim(aRow.Item("RESL" & Trim(i))) = "" Or Trim(aRow.Item("RESV" & Trim(i))) = "" Then : Exit For : End If
            If aRow.Item("RESL" & Trim(i)) = "0" And aRow.Item("RESV" & Trim(i)) = 0 Then : Exit For : End If

            If Trim(sRes) <> "" Then : sRes = sRes & ";" : End If

            sRes = sRes & Trim(aRow.Item("ResL" & i.ToString))
            sRes = sRes & "-"
            sRes = sRes & Trim(aRow.Item("ResV" & i.ToString))


        Next


        sRes = " CONP=" & Chr(34) & sRes & Chr(34)

        Return sRes
    End Function
    ''' <summary>
    ''' Returns CON2 (a description) and CODG (a code) for the side named by Clf.
    ''' </summary>
    Function Get_Atributos_CON2_CONG(ByVal aRow As DataRow) As String

        'MARCADOR CON ATRIBUTOS CON 2 DESCRIPCIONES 
        '0 para play-off
        '1 para ganador, perdedor descanso
        Dim CON2 As String = "" : Dim CODG As String = ""
        Dim sAtributos As String = ""

        'Si cruza con equipo, cogemos la descr del equipo 
        Dim sClf As String = Trim(aRow.Item("Clf"))
        ' "L" or "V" takes that side's name and id. When idEquipoLoc is non-zero, the second name
        ' is appended after " # " and CODG becomes idEquipoLoc or idEquipoVis, e.g. "A" and "B"
        ' give CON2="A # B". The visitor case is also keyed on idEquipoLoc.
        Select Case sClf
            Case Is = "L"
                CON2 = Trim(aRow.Item("nbLoc")) : CODG = Trim(aRow.Item("idLoc"))
                If aRow.Item("idEquipoLoc") <> 0 Then
                    CON2 = CON2 & " # " & Trim(aRow.Item("nbLoc2"))
                    CODG = Trim(aRow.Item("idEquipoLoc"))
                End If

            Case Is = "V"
                CON2 = Trim(aRow.Item("nbVis")) : CODG = Trim(aRow.Item("idVis"))
                If aRow.Item("idEquipoLoc") <> 0 Then
                    CON2 = CON2 & " # " & Trim(aRow.Item("nbVis2"))
                    CODG = Trim(aRow.Item("idEquipoVis"))
                End If

            ' Any other Clf text is published as CON2 with an empty CODG.
            Case Else
                CON2 = Trim(aRow.Item("Clf")) : CODG = ""
        End Select
        sAtributos = " CON2=" & Chr(34) & ANSI_To_UTF8(CON2) & Chr(34) & _
                     " CODG=" & Chr(34) & Trim(CODG) & Chr(34)

        Return sAtributos

    End Function
    ''' <summary>
    ''' Returns CON1, which is a Ver_Conferencia value for competition 6219 and per-period scores
    ''' with abandonment marks for the listed sports. All other cases get an empty CON1.
    ''' </summary>
    Function Get_Atributos_CON1(ByVal aRow As DataRow, ByVal sTipoXml As String) As String

        Dim sAtributos As String = " CON1=" & Chr(34) & Chr(34)
        Dim CON1 As String = ""
        Dim iAb As Short = 0

        'Marcador de atributos con resultado por parciales
        Select Case Datos_Compe.idTipoCompe
            Case 6
                Select Case Datos_Compe.idCompeUnico
                    Case 6219
                        ' Ver_Conferencia is asked for the local team's value only when CodFase is
                        ' not 1. Type 6 never builds period scores.
                        If aRow.Item("CodFase") <> 1 Then
                            CON1 = Ver_Conferencia(aRow.Item("idLoc"))
                            sAtributos = " CON1=" & Chr(34) & CON1 & Chr(34)
                        End If
                End Select
                Return sAtributos

            Case 2, 11
                'Juegos olimpicos baloncesto
                Select Case Datos_Compe.idDeporte
                    Case 12, 112, 212, 19, 119, 219, 72, 172, 272, 105, 5, 118, 18 'BKV

                        Select Case sTipoXml
                            Case "CNC", "CNF", "CDV"
                                ' For the listed sports, CNC, CNF and CDV output builds scores
                                ' only when idEstado is 7 or 8; other XML types build them in any
                                ' state.
                                If aRow.Item("idEstado") <> 7 And aRow.Item("idEstado") <> 8 Then
                                    Return sAtributos
                                End If
                        End Select
                    Case Else
                        Return sAtributos
                End Select
            Case Else
                Return sAtributos
        End Select

        CON1 = ""

        ' A null Abandono counts as no abandonment.
        If IsDBNull(aRow.Item("Abandono")) Then
            iAb = 0
        Else
            iAb = aRow.Item("Abandono")
        End If
        Dim UltPar As Short = -1
        ' UltPar is the last of periods 1-5 that is not 0-0, or -1 when all are, in which case the
        ' next loop adds nothing. Any 0-0 periods before UltPar are still written, unlike in CONP.
        For i As Short = 5 To 1 Step -1
            If aRow.Item("ResL" & i.ToString) = 0 And aRow.Item("ResV" & i.ToString) = 0 Then
            Else
                UltPar = i
                Exit For
            End If
        Next
        CON1 = ""
        For i As Short = 1 To UltPar
            Dim sResL As String = aRow.Item("ResL" & i.ToString).ToString
            Dim sResV As String = aRow.Item("ResV" & i.ToString).ToString

            ' With an abandonment and a fifth period played, the side opposite Clf gets "ab" in
            ' place of its fifth score.
            If i = 5 And iAb <> 0 Then
                Select Case aRow.Item("Clf")
                    Case Is = "L"
                        sResV = "ab"
                    Case Is = "V"
                        sResL = "ab"
                End Select
            End If

            If CON1 <> "" Then : CON1 = CON1 & ";" : End If

            CON1 = CON1 & sResL & "-" & sResV
        Next

        ' If play stopped before the fifth period, an extra entry marks the side opposite Clf.
        ' E.g. 6-4, 3-6, 2-1 with Abandono 1 and Clf "L" gives CON1="6-4;3-6;2-1;-ab". With no
        ' periods at all the result is just "-ab".
        If UltPar < 5 And iAb <> 0 Then

            If CON1 <> "" Then : CON1 = CON1 & ";" : End If
            Select Case aRow.Item("Clf")
                Case Is = "L"
                    CON1 = CON1 & "-ab"
                Case Is = "V"
                    CON1 = CON1 & "ab-"
            End Select

        End If

        sAtributos = " CON1=" & Chr(34) & CON1 & Chr(34)

        Return sAtributos
    End Function

End Module
