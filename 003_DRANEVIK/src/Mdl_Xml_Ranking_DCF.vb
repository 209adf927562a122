' Builds XML ranking output from accumulated statistics read over the ODBC connection odbcMysql:
' team totals go in one <Equipos> block, and player totals go in one or more <Jugadores> blocks.
' Each generator builds a SELECT whose stat columns come from T_COL, aliased Col0, Col1… by
' position, with C001 also read as PJ. It fills a DataTable and writes one element per row through
' the shared streamWriter, using the shared sLinea as a scratch line. Detail routines walk T_SEC
' and T_FLOW by the same index, so index N of T_SEC labels the value read from ColN. All writing
' happens between RKG_Abrir_Fichero and RKG_Cerrar_Fichero, and the player path can close and
' reopen output partway through to split it into several files.
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.Odbc
Module Mdl_Xml_Ranking_DCF
    '''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''
    ''' GENERACION EQUIPOS ONBASE_DATA
    '''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub DCF_Generar_Equipos_OD()
        '/* INICIALIZA
        Dim dtDatos As DataTable
        Dim rowXXX As DataRow
        Dim dataAdapter As odbc.OdbcDataAdapter
        Dim iFila As Integer
        Dim X1 As Short
        '/*
        Dim HOJ As Short
        Dim i As Int32, j As Int32
        Dim sSQL As String, nJOR As Short
        Dim sWhere As String, sDato As String
        Dim oDatos As DataRow
        Dim col As Integer
        Dim iTotal As Integer


        ' The output is opened before the query runs. If the query fails, the catch block closes
        ' and clears streamWriter itself and leaves without writing any further tags.
        Call RKG_Abrir_Fichero(-1, 0) 'FICHERO UNICO
        streamWriter.WriteLine(vbTab & "<Equipos>")
        '
        '//////////////////////////////////////////////////////////////////////////
        '// PASO 1: LEEMOS LOS REGISTROS
        '//////////////////////////////////////////////////////////////////////////
        sSQL = "SELECT IFNULL(nbEquipo, '') as nbEquipo"
        sSQL = sSQL & ", EST.idEquipo"

        ' Each expression in T_COL is aliased ColN, where N is its index (Trim of a Short gives
        ' "0", "1", …). This alias is how DCF_Generar_Equipos_Detalle finds the value for
        ' T_SEC(N); for example, three entries add Col0, Col1 and Col2.
        For X1 = 0 To T_COL.Length - 1
            sSQL = sSQL & ", " & T_COL(X1) & " as Col" & Trim(X1)
        Next
        ' C001 is read a second time as PJ because the detail routine divides each total by it to
        ' get an average.
        sSQL = sSQL & ", C001 as PJ"
        sSQL = sSQL & " FROM Estadisticas_OD_Equipos_Acumuladas EST"
        ' The outer join keeps statistics rows whose team has no Equipos record, and IFNULL above
        ' turns the missing name into an empty string.
        sSQL = sSQL & " LEFT OUTER JOIN Equipos EQU ON EQU.idEquipo = EST.idEquipo"
        sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        '** ORDEN
        Select Case Datos_CLF_XML.idTipoOrden
            ' Order type 2 sorts by the configured sOrderBy expression, inserted verbatim into the
            ' SQL, with idEquipo breaking ties. Any other order type sorts by idEquipo only.
            Case 2
                sSQL = sSQL & " ORDER BY " & Datos_CLF_XML.sOrderBy & ", idEquipo"
            Case Else
                sSQL = sSQL & " ORDER BY idEquipo"
        End Select


        ' INICIALIZA
        dtDatos = New DataTable
        Try
            dataAdapter = New odbc.OdbcDataAdapter(sSQL, odbcMysql)
            dataAdapter.Fill(dtDatos)
            dataAdapter.Dispose()
        Catch ex As System.Exception
            WriteLog(ex.ToString)
            streamWriter.Close()
            streamWriter = Nothing
            Exit Sub
        End Try
        dataAdapter = Nothing
        '
        For iFila = 0 To dtDatos.Rows.Count - 1
            '** CABECERA
            sLinea = "<EQU CE=" & Chr(34) & String.Format("{0:0000}", dtDatos.Rows(iFila).Item("idEquipo")) & Chr(34)
            sLinea = sLinea & " NE=" & Chr(34) & ANSI_To_UTF8(Trim(dtDatos.Rows(iFila).Item("nbEquipo"))) & Chr(34)
            sLinea = sLinea & ">"
            streamWriter.WriteLine(vbTab & vbTab & sLinea)
            '
            '//////////////////////////////////////////////////////////////////////////
            '// PASO 2: LEER LOS REGISTROS
            '//////////////////////////////////////////////////////////////////////////
            '
            DCF_Generar_Equipos_Detalle(dtDatos.Rows(iFila), False, "0")
            '
            '** CIERRA
            streamWriter.WriteLine(vbTab & vbTab & "</EQU>")
        Next iFila
        dtDatos = Nothing
        '
        streamWriter.WriteLine(vbTab & "</Equipos>")
        '
        Call RKG_Cerrar_Fichero("") 'FICHERO UNICO

    End Sub
    ''' <summary>
    ''' Writes one CON element for each index of T_SEC whose T_FLOW entry equals chkFlow, taking the
    ''' value from column "Col" &amp; index of aRow. T_FLOW and the selected columns therefore need
    ''' at least T_SEC.Length entries.
    ''' </summary>
    Public Sub DCF_Generar_Equipos_Detalle(aRow As DataRow, bMedia As Boolean, chkFlow As String)
        '/* INICIALIZA
        Dim sDato As String, X2 As Short, sWhere As String
        Dim Media As Decimal, sValor As Decimal
        '/*
        sLinea = ""

        '/*****************************************************
        '/* TOTALES
        '/****************************************************
        For X2 = 0 To T_SEC.Length - 1
            If (T_FLOW(X2) = chkFlow) Then
                ' Math.Round without a mode rounds halves to the nearest even number, so 2.5 gives
                ' 2 and 3.5 gives 4.
                sValor = Math.Round(aRow("Col" & Trim(X2)))
                Media = 0
                ' The average stays 0 when the total is not positive or PJ is not positive, which
                ' avoids dividing by zero. For example, 25 over PJ 10 gives 2.5, which is written
                ' as "2.50".
                If sValor > 0 Then
                    If aRow("PJ") > 0 Then Media = Math.Round(sValor / aRow("PJ"), 2)
                End If
                ' Linea TOTALES
                sLinea = "<CON ID=" & Chr(34) & Trim(T_SEC(X2)) & Chr(34)
                sLinea = sLinea & " TO=" & Chr(34) & Trim(sValor) & Chr(34)
                If (bMedia = True) Then
                    ' The format follows the current culture, which may use a comma as the decimal
                    ' separator; Replace forces a dot, so "2,50" becomes "2.50".
                    sLinea = sLinea & " ME=" & Chr(34) & Replace(String.Format("{0:0.00}", Media), ",", ".") & Chr(34)
                End If
                sLinea = sLinea & "></CON>"
                streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)
                '
            End If
        Next X2
    End Sub
    '''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''
    ''' GENERACION JUGADORES ONBASE_DATA
    '''
    '''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub DCF_Preparar_Jugadores()
        '/* INICIALIZA
        Dim dtDatos As DataTable
        Dim rowXXX As DataRow
        Dim dataAdapter As odbc.OdbcDataAdapter
        Dim iFila As Integer
        Dim sSQL As String
        Dim X1 As Int32
        Dim nFicheros As Int32
        Dim X3 As Short
        '/*


        ' PREPARA FUT
        If Datos_CLF_XML.idProta = 9 Then
            ' When idProta is 9, one file is opened here and closed after the loop, so it spans
            ' every team processed below.
            Call RKG_Abrir_Fichero(-1, 1) 'FICHERO UNICO
        End If

        '
        '//////////////////////////////////////////////////////////////////////////
        '// PASO 1: ABRIMOS LA CONEXIN Y LEEMOS LOS REGISTROS
        '//////////////////////////////////////////////////////////////////////////
        sSQL = "SELECT * FROM EquiposTemporadas"
        sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        ' A non-empty sWhereEQU is inserted verbatim into IN(...), so it must be a comma-separated
        ' id list such as "3,7,12".
        If Not (Datos_CLF_XML.sWhereEQU = "") Then
            sSQL = sSQL & " AND idEquipo IN(" & Trim(Datos_CLF_XML.sWhereEQU) & ")"
        End If
        sSQL = sSQL & " ORDER BY idEquipo"


        ' INICIALIZA
        dtDatos = New DataTable
        Try
            dataAdapter = New odbc.OdbcDataAdapter(sSQL, odbcMysql)
            dataAdapter.Fill(dtDatos)
            dataAdapter.Dispose()
        Catch ex As System.Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        dataAdapter = Nothing
        '
        For iFila = 0 To dtDatos.Rows.Count - 1
            '************************************************
            '** PROCESA
            '************************************************
            Datos_CLF_XML.idEquipo = dtDatos.Rows(iFila).Item("idEquipo")
            ' For sports 1 and 101 nothing is written per team here. Every other sport gets a
            ' player output per team through DCF_Generar_Jugadores_OD, with the team id first
            ' stored in Datos_CLF_XML.idEquipo.
            Select Case Datos_Compe.idDeporte
                '// APERTURA POR EQUIPO
                Case 1, 101
                Case Else
                    Call DCF_Generar_Jugadores_OD(dtDatos.Rows(iFila).Item("idEquipo"))
            End Select
        Next iFila
        dtDatos = Nothing
        '
        If Datos_CLF_XML.idProta = 9 Then
            Call RKG_Cerrar_Fichero("") 'FICHERO UNICO
        End If


    End Sub
    ''' <summary>
    ''' Writes the players of one team, or of all teams when iEqu is 0 or less, split into files of
    ''' at most 100 players each. The count limit nInicio stops the loop early only when it is 100
    ''' or less.
    ''' </summary>
    Public Sub DCF_Generar_Jugadores_OD(iEqu As Int32)
        '/* INICIALIZA
        Dim dtDatos As DataTable
        Dim rowXXX As DataRow
        Dim dataAdapter As odbc.OdbcDataAdapter
        Dim iFila As Integer
        Dim X1 As Short, X3 As Short, X2 As Short
        Dim nReg As Short, nFicheros As Short
        '/*
        Dim sSQL As String, nJOR As Short
        Dim iPrimerEquipo As Integer, sWhere As String, nInicio As Short
        Dim i As Int32, j As Int32, iTemp As Int32, iTotalEquipo As Int32
        Dim sDato As String, Media As Decimal
        Dim iEquipoDirecto As Integer, sImagen As String
        Dim oRow As DataRow, sValor As Decimal

        ' NOS CONFORMAMOS CON LOS 100 PRIMEROS
        nReg = 1
        nFicheros = 0
        nInicio = 0
        '
        '//////////////////////////////////////////////////////////////////////////
        '// ESTABLECEMOS EL NUMERO DE REGISTROS POR FICHERO
        '//////////////////////////////////////////////////////////////////////////
        If Datos_CLF_XML.iNroItems = 0 Then
            ' When iNroItems is 0, the limit is the player row count from
            ' DCF_Jugadores_Numero_Registros_OD. A result of 0 is replaced after the fill by the
            ' number of rows actually read.
            nInicio = DCF_Jugadores_Numero_Registros_OD(iEqu)
        Else
            nInicio = Datos_CLF_XML.iNroItems
        End If
        '
        '//////////////////////////////////////////////////////////////////////////
        '// PASO 2: ABRIMOS LA CONEXION Y LEEMOS LOS REGISTROS
        '//////////////////////////////////////////////////////////////////////////
        '
        Call RKG_Abrir_Fichero(-1, nReg) 'FICHERO UNICO
        ' The first file is opened with -1 and index 1. Each later file receives nInicio and the
        ' next nReg index.
        streamWriter.WriteLine(vbTab & "<Jugadores>")


        sSQL = "SELECT IFNULL(nbEquipo, '') as nbEquipo"
        sSQL = sSQL & ", IFNULL(abrEquipo, '') as abrEquipo"

        sSQL = sSQL & ", EST.idEquipo"
        sSQL = sSQL & ", IFNULL(nbJugador, '') as nbJugador"
        sSQL = sSQL & ", EST.idJugador"
        sSQL = sSQL & ", EST.idTipoJugador"
        ' Unlike the team query, IFNULL turns missing stat values into 0, so the detail routine
        ' always rounds a number.
        For X1 = 0 To T_COL.Length - 1
            sSQL = sSQL & ",  IFNULL(" & T_COL(X1) & ", 0) as Col" & Trim(X1)
        Next
        sSQL = sSQL & ", C001 as PJ"
        sSQL = sSQL & " FROM Estadisticas_OD_Jugadores_Acumuladas EST"
        sSQL = sSQL & " LEFT OUTER JOIN Equipos   EQU ON EQU.idEquipo = EST.idEquipo"
        sSQL = sSQL & " LEFT OUTER JOIN Jugadores JUG ON JUG.idJugador = EST.idJugador"
        sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        ' The condition idJugador > 0 drops rows not tied to a player.
        ' DCF_Jugadores_Numero_Registros_OD applies the same filter and team condition.
        sSQL = sSQL & "   AND EST.idJugador > 0 "
        If (iEqu > 0) Then
            sSQL = sSQL & " AND EST.idEquipo = " & Trim(iEqu)
        End If
        '** ORDEN
        Select Case Datos_CLF_XML.idTipoOrden
            Case 2
                ' EXCEPCION PORCENTAJES
                sWhere = Datos_CLF_XML.sOrderBy
                Select Case sWhere
                    ' For these two ratio orderings, only rows with idTipoJugador 1 are kept. The
                    ' condition is appended before ORDER BY so the SQL stays in valid clause
                    ' order.
                    Case "(C024*100)/(C025) DESC", "(C032*100)/(C033) DESC"
                        sSQL = sSQL & " AND EST.idTipoJugador = 1"
                End Select
                '
                sSQL = sSQL & " ORDER BY " & Datos_CLF_XML.sOrderBy & ", idJugador"
            Case Else
                sSQL = sSQL & " ORDER BY idJugador"
        End Select
        ' INICIALIZA
        nFicheros = 1
        dtDatos = New DataTable
        Try
            dataAdapter = New odbc.OdbcDataAdapter(sSQL, odbcMysql)
            dataAdapter.Fill(dtDatos)
            dataAdapter.Dispose()
        Catch ex As System.Exception
            WriteLog(ex.ToString)
            streamWriter.Close()
            streamWriter = Nothing
            Exit Sub
        End Try
        dataAdapter = Nothing
        ' This covers a count of 0, including one returned after a failed count, so the limit
        ' becomes the number of rows read.
        If Datos_CLF_XML.iNroItems = 0 And nInicio = 0 Then nInicio = dtDatos.Rows.Count
        '
        For iFila = 0 To dtDatos.Rows.Count - 1
            ' Once the current file holds 100 players, the Jugadores block is closed, the file is
            ' finished, and a new one is opened with index nReg + 1. For example, 250 rows with
            ' nInicio 250 give files of 100, 100 and 50 players.
            If nFicheros > 100 Then
                streamWriter.WriteLine(vbTab & "</Jugadores>")
                Call RKG_Cerrar_Fichero("") 'FICHERO UNICO
                '
                nReg = nReg + 1
                '
                Call RKG_Abrir_Fichero(nInicio, nReg)
                streamWriter.WriteLine(vbTab & "<Jugadores>")
                nFicheros = 1
            End If
            '
            '** CABECERA
            Call DCF_Generar_Jugadores_Cabeceras(dtDatos.Rows(iFila), False)
            '
            '//////////////////////////////////////////////////////////////////////////
            '// PASO 2: LEER LOS REGISTROS
            '//////////////////////////////////////////////////////////////////////////
            Call DCF_Generar_Jugadores_Detalle(dtDatos.Rows(iFila), "0", True)
            '
            '//////////////////////////////////////////////////////////////////////////
            '// PASO 7: GENERAMOS EL PIE DE LOS JUGADORES
            '//////////////////////////////////////////////////////////////////////////
            Call DCF_Generar_Jugadores_Pie()
            '
            '** CONTROLA FICHERO
            nFicheros = nFicheros + 1
            ' nFicheros restarts at 1 in every new file, so this exit only fires when nInicio is
            ' 100 or less; for example, nInicio 20 stops after 20 players. Larger limits let every
            ' row through, in files of 100.
            If nFicheros > nInicio Then Exit For
        Next iFila
        dtDatos = Nothing
        '
        streamWriter.WriteLine(vbTab & "</Jugadores>")
        Call RKG_Cerrar_Fichero("") 'FICHERO UNICO

    End Sub
    ''' <summary>
    ''' Opens a JUG element without closing it, so DCF_Generar_Jugadores_Pie must follow the CON
    ''' lines. aRow must supply idJugador, nbJugador, idEquipo, nbEquipo and idTipoJugador, plus
    ''' abrEquipo for sports other than 1 and 101.
    ''' </summary>
    Public Sub DCF_Generar_Jugadores_Cabeceras(aRow As DataRow, bZamora As Boolean)
        '/* INICIALIZA
        Dim Coeficiente As Decimal
        Dim tEqu As Variables_Globales.tEqu
        '
        '//////////////////////////////////////////////////////////////////////////
        '// PASO A) JUGADOR CABECERA
        '//////////////////////////////////////////////////////////////////////////
        '
        '** CABECERA
        sLinea = "<JUG ID=" & Chr(34) & Trim(aRow("idJugador")) & Chr(34)
        sLinea = sLinea & " NJ=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbJugador"))) & Chr(34)
        sLinea = sLinea & " CE=" & Chr(34) & String.Format("{0:0000}", aRow("idEquipo")) & Chr(34)
        sLinea = sLinea & " NE=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("nbEquipo"))) & Chr(34)
        ' For sports 1 and 101 the short name comes from Get_Datos_Equipos by team id rather than
        ' from the row, so those rows need no abrEquipo column.
        Select Case Datos_Compe.idDeporte
            Case 1, 101
                tEqu = Get_Datos_Equipos(aRow("idEquipo"))
                sLinea = sLinea & " NC=" & Chr(34) & ANSI_To_UTF8(tEqu.abrEquipo) & Chr(34)
                sLinea = sLinea & " TJ=" & Chr(34) & Trim(aRow("idTipoJugador")) & Chr(34)
            Case Else
                sLinea = sLinea & " NC=" & Chr(34) & ANSI_To_UTF8(Trim(aRow("abrEquipo"))) & Chr(34)
                sLinea = sLinea & " TJ=" & Chr(34) & Trim(aRow("idTipoJugador")) & Chr(34)
        End Select
        ' With bZamora True the row must contain a Coeficiente column. Its value is divided by
        ' 1000 and rounded to two decimals, so 1234 gives 1.23.
        If (bZamora = True) Then
            '** METE EL COEFICIENTE PARA EL ZAMORA
            Coeficiente = Math.Round(aRow("Coeficiente") / 1000, 2)
            sLinea = sLinea & " CO=" & Chr(34) & Trim(Coeficiente) & Chr(34)
        End If
        sLinea = sLinea & ">"
        streamWriter.WriteLine(vbTab & vbTab & sLinea)

    End Sub
    Public Sub DCF_Generar_Jugadores_Pie()
        '/* CIERRA
        streamWriter.WriteLine(vbTab & vbTab & "</JUG>")
    End Sub
    ''' <summary>
    ''' Works like the team detail routine, but also adds each written total into T_TOTAL_TEMP at
    ''' the same index. That array is only ever added to here, never cleared, and must be at least
    ''' as long as T_SEC.
    ''' </summary>
    Public Sub DCF_Generar_Jugadores_Detalle(aRow As DataRow, chkFlow As String, bMedia As Boolean)
        '/* INICIALIZA
        Dim Media As Decimal, sValor As Decimal
        Dim sDato As String, X2 As Short, sWhere As String
        '/*
        sLinea = ""

        '/*****************************************************
        '/* TOTALES
        '/****************************************************
        For X2 = 0 To T_SEC.Length - 1
            If (T_FLOW(X2) = chkFlow) Then
                sValor = Math.Round(aRow("Col" & Trim(X2)))
                '** CONTROLA EL TOTAL DE LA DELEGACION
                T_TOTAL_TEMP(X2) = T_TOTAL_TEMP(X2) + sValor

                Media = 0
                If sValor > 0 Then
                    ' For sports 1 and 101 the average is MJ divided by the total; flow "1" first
                    ' divides MJ by 60. For example, MJ 900 with a total of 5 gives 180 under flow
                    ' "0" and 3 under flow "1", while any other flow leaves Media at 0. Other
                    ' sports divide the total by PJ, so 12 over 4 gives 3.
                    Select Case Datos_Compe.idDeporte
                        Case 1, 101
                            If aRow("MJ") > 0 Then
                                Select Case chkFlow
                                    Case "0"
                                        Media = Math.Round(aRow("MJ") / sValor, 2)
                                    Case "1"
                                        Media = Math.Round((aRow("MJ") / 60) / sValor, 2)
                                End Select
                            End If
                        Case Else
                            If aRow("PJ") > 0 Then Media = Math.Round(sValor / aRow("PJ"), 2)
                    End Select
                End If
                ' Linea TOTALES
                sLinea = "<CON ID=" & Chr(34) & Trim(T_SEC(X2)) & Chr(34)
                ' When idProta is 9, the total goes in a TOT attribute, the same name
                ' DCF_Generar_Temporada_Totales writes. Otherwise it uses TO, as in the team
                ' output.
                Select Case Datos_CLF_XML.idProta
                    Case 9
                        sLinea = sLinea & " TOT=" & Chr(34) & Trim(sValor) & Chr(34)
                    Case Else
                        sLinea = sLinea & " TO=" & Chr(34) & Trim(sValor) & Chr(34)
                End Select
                If (bMedia = True) Then
                    sLinea = sLinea & " ME=" & Chr(34) & Replace(String.Format("{0:0.00}", Media), ",", ".") & Chr(34)
                Else

                End If
                sLinea = sLinea & "></CON>"
                streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)
                '
            End If
        Next X2
    End Sub
    ''' <summary>
    ''' For order type 2, an ordering that mentions NGolesEnContra sets iCasoFuro to 2. Otherwise
    ''' the ordering is matched case-insensitively against T_COL; a match takes T_WHE at that index
    ''' and sets iCasoFuro to 1 when T_FLOW there is "1".
    ''' </summary>
    Public Sub DCF_Generar_Jugadores_FUT(iEqu As Int32)
        '/* INICIALIZA
        Dim iCasoFuro As Short, sOrder As String, sWhere As String
        Dim X2 As Short, X3 As Short
        '/*
        iCasoFuro = 0
        sOrder = ""
        sWhere = ""

        Select Case Datos_CLF_XML.idTipoOrden
            Case 2
                ' EXCEPCION FURO
                If InStr(Datos_CLF_XML.sOrderBy, "NGolesEnContra") > 0 Then
                    iCasoFuro = 2 'EL PEOR ATAQUE
                Else
                    sOrder = Datos_CLF_XML.sOrderBy
                    ' For example, "C005 DESC" becomes "C005", which can then match a T_COL entry
                    ' written "c005". Replace is case-sensitive, so a lowercase " desc" is not
                    ' removed.
                    sOrder = Trim(sOrder.Replace(" DESC", ""))
                    sOrder = Trim(sOrder.Replace(" ASC", ""))
                    '
                    '/* BUSQUEMOS DONDE ESTA
                    For X2 = 0 To T_COL.Length - 1
                        If UCase(T_COL(X2)) = UCase(sOrder) Then
                            sWhere = T_WHE(X2)
                            If T_FLOW(X2) = "1" Then
                                iCasoFuro = 1
                            End If
                            ' The jump stops at the first match, so if T_COL holds the same
                            ' expression twice, the lower index wins.
                            GoTo Sale_Bucle
                        End If
                    Next
Sale_Bucle:
                End If
        End Select


    End Sub
    ''' <summary>
    ''' Counts with the same idCompe, idJugador and team filters as the player query but without the
    ''' idTipoJugador filter added for ratio orderings. For those orderings the count can therefore
    ''' exceed the rows actually read.
    ''' </summary>
    Public Function DCF_Jugadores_Numero_Registros_OD(iEqu As Int32) As Short
        '/* INICIALIZA
        Dim sSQL As String, nReg As Short
        Dim dfAUX As DataTable
        Dim oDato As DataRow
        Dim dataAdapter As odbc.OdbcDataAdapter
        '/*
        nReg = 0
        DCF_Jugadores_Numero_Registros_OD = 0
        sSQL = "SELECT Count(*) FROM Estadisticas_OD_Jugadores_Acumuladas"
        sSQL = sSQL & " WHERE idCompe = " & Trim(Datos_Compe.idCompe)
        sSQL = sSQL & "   AND idJugador > 0 "
        If (iEqu > 0) Then
            sSQL = sSQL & " AND idEquipo = " & Trim(iEqu)
        End If
        ' INICIALIZA
        dfAUX = New DataTable
        Try
            dataAdapter = New odbc.OdbcDataAdapter(sSQL, odbcMysql)
            dataAdapter.Fill(dfAUX)
            dataAdapter.Dispose()
        Catch ex As System.Exception
            ' On a failed count the function returns 0, and DCF_Generar_Jugadores_OD then uses
            ' the number of rows it read.
            WriteLog(ex.ToString)
            Exit Function
        End Try
        nReg = 0
        '
        dataAdapter = Nothing
        ' An empty result or a null count leaves nReg at 0, which the caller treats as "use the
        ' rows read".
        If dfAUX.Rows.Count > 0 Then
            If Not (IsDBNull(dfAUX.Rows(0)(0))) Then nReg = dfAUX.Rows(0)(0)
        End If
        dfAUX = Nothing
        '
        DCF_Jugadores_Numero_Registros_OD = nReg
    End Function
    ''' <summary>
    ''' Writes a single CON line carrying a given total, indented like the detail lines. For
    ''' example, section "A" with 42 gives &lt;CON ID="A" TOT="42"&gt;&lt;/CON&gt;.
    ''' </summary>
    Public Sub DCF_Generar_Temporada_Totales(sSEC As String, iTotal As Int32)
        sLinea = "<CON ID=" & Chr(34) & Trim(sSEC) & Chr(34)
        sLinea = sLinea & " TOT=" & Chr(34) & Trim(iTotal) & Chr(34)
        sLinea = sLinea & "></CON>"
        streamWriter.WriteLine(vbTab & vbTab & vbTab & sLinea)
    End Sub


End Module
