' Builds a sectioned text file for one competition from a database reached over ODBC, then copies
' it to an online folder. TX1_Preparar fixes the matchday in the shared Datos_JOR structure and
' calls TX1_Generar. TX1_Generar opens the module-wide streamWriter and calls the Sacar routines
' in a fixed order. Each routine queries its data and writes "key=value" lines to that writer.
' Datos_JOR is read by the results and standings sections, then overwritten with the next matchday
' before the fixtures section is written, so the order of these calls matters.
Imports System.IO

Module Mdl_Txt
    ''' <summary>
    ''' Alias kind passed to the competition alias lookup and used as the idAlias filter in
    ''' SacarAliasEquipo, so every name in the file comes from the same alias set.
    ''' </summary>
    Public Const ALIAS_EL_VELMERIX As Short = 67
    Public Function TX1_Preparar(ByRef sMensaje As String) As Short

        ' Only when both parameters are 0 is the last played matchday looked up into Datos_JOR;
        ' otherwise the FAS and JOR given are used.
        If (Datos_Param.idFas = 0 And Datos_Param.idJor = 0) Then
            SacarUltimaJornadaJugada(Datos_Compe.idCompe)
        Else
            Datos_JOR.idFas = Datos_Param.idFas
            Datos_JOR.idJor = Datos_Param.idJor
        End If

        ' The result is TX1_Generar's code: 0 on success, -2003 if the copy failed, -3000 if
        ' writing failed, with the detail left in sMensaje.
        TX1_Preparar = TX1_Generar(sMensaje)

    End Function

    Function TX1_Generar(ByRef sMensaje As String) As Short
        Dim iError As Short

        Dim sSubDirectorio As String
        iError = 0

        ' With Datos_Param.iCom = 42 the name becomes TipoXml & "_00042.txt", and the store
        ' subfolder ends in "00042\".
        sFichero_XML = Datos_DLL.TipoXml & "_" & String.Format("{0:00000}", Datos_Param.iCom) & ".txt"
        sSubDirectorio = Datos_DLL.Directorio_Almacen & String.Format("{0:00000}", Datos_Param.iCom) & "\"

        ' False means any earlier file is overwritten, not appended to, and the text is written as
        ' UTF-16. streamWriter is the module-level writer that every Sacar routine below writes
        ' into, so it must be open before they run.
        streamWriter = New StreamWriter(RutaLocal(Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML), False, System.Text.Encoding.Unicode)

        Try
            'TEMPORADA
            streamWriter.WriteLine("[TEMPORADA]")
            streamWriter.WriteLine("1=TEMPORADA " + GetTextoTemporada(Datos_Compe.Temporada))
            '----------------------------------------------------------------------------
            'TITULO
            streamWriter.WriteLine("[TITULO]")

            sLinea = "1=" & UCase(ALI_Get_Alias_Competicion(ALIAS_EL_VELMERIX, Datos_Compe.idCompe, Trim(Datos_Compe.nbCompe)))
            streamWriter.WriteLine(sLinea)

            '----------------------------------------------------------------------------
            'RESULTADOS --> Ultima Jornada Jugada
            streamWriter.WriteLine("[RESULTADOS]")

            ' Results and standings both read Datos_JOR as TX1_Preparar left it, so they must come
            ' before the two fixture calls that overwrite it.
            Call SacarResultadosUltimaJornada(Datos_Compe.idCompe)
            '----------------------------------------------------------------------------
            'CLASIFICACION
            streamWriter.WriteLine("[CLASIFICACION]")

            Call SacarClasificacion(Datos_Compe.idCompe, Datos_JOR.idFas, Datos_JOR.idJor)
            '----------------------------------------------------------------------------
            'JORNADA
            streamWriter.WriteLine("[JORNADA]")

            ' This overload replaces Datos_JOR with the next unplayed matchday, and the
            ' one-argument call then writes that matchday's fixtures. If that query fails,
            ' Datos_JOR keeps the played matchday and its fixtures are written here again.
            SacarProximaJornada(Datos_Compe.idCompe, Datos_JOR.idJor)

            Call SacarProximaJornada(Datos_Compe.idCompe)

            '----------------------------------------------------------------------------

            streamWriter.Flush()
            ' The writer is closed before File.Copy so the copied file holds all the written
            ' lines.
            streamWriter.Close()
            streamWriter = Nothing

            Try
                ' The check ignores case because of UCase. Any online directory containing
                ' "REMOTO" skips the copy, and the run still counts as successful.
                If InStr(UCase(Datos_DLL.Directorio_OnLine), "REMOTO") = 0 Then
                    File.Copy(RutaLocal(Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML), RutaLocal(Datos_DLL.Unidad_OnLine & Datos_DLL.Directorio_OnLine & sFichero_XML), True)
                End If
                ' Reached only when the copy succeeded or was skipped, so a failed copy leaves
                ' bErrorGenerando as it was.
                bErrorGenerando = False
            Catch ex As Exception
                sMensaje = "ERROR al copiar " & Datos_DLL.Unidad_Almacen & sSubDirectorio & sFichero_XML & " en el directorio " & Datos_DLL.Unidad_OnLine & sFichero_XML
                iError = -2003
            End Try

        Catch ex As Exception

            ' Closes the writer after a failure part-way through. The partial file stays in the
            ' store folder and is not copied.
            If streamWriter IsNot Nothing Then
                streamWriter.Close()
                streamWriter = Nothing
            End If
            iError = -3000
            sMensaje = ex.ToString

        End Try

        TX1_Generar = iError

    End Function

    ''' <summary>
    ''' Writes one line per fixture of the matchday in Datos_JOR, numbered from 1 in idCal order. If
    ''' the query fails, the error is logged and the section is left empty.
    ''' </summary>
    Public Sub SacarResultadosUltimaJornada(idCompe As Integer)
        Dim sSQL As String
        Dim odbcDataAdapter As Odbc.OdbcDataAdapter
        Dim dtbJornada As DataTable

        Dim i As Short

        sSQL = "SELECT *  FROM Calendario "
        sSQL = sSQL & " WHERE idCompe = " & Trim(idCompe)

        sSQL = sSQL & " AND CodFase = " & Trim(Datos_JOR.idFas)
        sSQL = sSQL & " AND Jornada = " & Trim(Datos_JOR.idJor)
        sSQL = sSQL & " ORDER BY idCal"

        dtbJornada = New DataTable
        Try
            odbcDataAdapter = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            odbcDataAdapter.Fill(dtbJornada)
            odbcDataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try

        i = 1
        odbcDataAdapter = Nothing

        For ii As Integer = 0 To dtbJornada.Rows.Count - 1

            sLinea = Trim(i) & "="

            ' Each team name costs a separate Alias query, and the Calendario name is kept when no
            ' alias exists.
            sLinea = sLinea & SacarAliasEquipo(dtbJornada.Rows(ii).Item("idLoc"), ALIAS_EL_VELMERIX, Trim(dtbJornada.Rows(ii).Item("nbLoc")))

            sLinea = sLinea & " - "

            sLinea = sLinea & SacarAliasEquipo(dtbJornada.Rows(ii).Item("idVis"), ALIAS_EL_VELMERIX, Trim(dtbJornada.Rows(ii).Item("nbVis")))

            sLinea = sLinea & ";"

            ' Only idEstado 7 counts as played, the same value SacarUltimaJornadaJugada filters
            ' on. Other fixtures get blank scores, as in "2=A - B;  -  ", while a played one gives
            ' "2=A - B;3 - 1".
            If dtbJornada.Rows(ii).Item("idEstado") <> 7 Then
                sLinea = sLinea & " "

                sLinea = sLinea & " - "

                sLinea = sLinea & " "

            Else
                sLinea = sLinea & Trim(dtbJornada.Rows(ii).Item("resLoc"))

                sLinea = sLinea & " - "

                sLinea = sLinea & Trim(dtbJornada.Rows(ii).Item("resVis"))
            End If

            streamWriter.WriteLine(sLinea)

            i = i + 1

        Next

        dtbJornada = Nothing

    End Sub

    ''' <summary>
    ''' Same query as the results section, but each line is only "n=Home-Away", with no spaces and
    ''' no scores.
    ''' </summary>
    Public Sub SacarProximaJornada(idCompe As Integer)
        Dim sSQL As String
        Dim odbcDataAdapter As Odbc.OdbcDataAdapter
        Dim dtbJornada As DataTable

        Dim i As Short

        sSQL = "SELECT *  FROM Calendario "
        sSQL = sSQL & " WHERE idCompe = " & Trim(idCompe)

        sSQL = sSQL & " AND CodFase = " & Trim(Datos_JOR.idFas)
        sSQL = sSQL & " AND Jornada = " & Trim(Datos_JOR.idJor)
        sSQL = sSQL & " ORDER BY idCal"

        dtbJornada = New DataTable
        Try
            odbcDataAdapter = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            odbcDataAdapter.Fill(dtbJornada)
            odbcDataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try

        i = 1
        odbcDataAdapter = Nothing

        For ii As Integer = 0 To dtbJornada.Rows.Count - 1

            sLinea = Trim(i) & "="

            sLinea = sLinea & SacarAliasEquipo(dtbJornada.Rows(ii).Item("idLoc"), ALIAS_EL_VELMERIX, Trim(dtbJornada.Rows(ii).Item("nbLoc")))

            sLinea = sLinea & "-"

            sLinea = sLinea & SacarAliasEquipo(dtbJornada.Rows(ii).Item("idVis"), ALIAS_EL_VELMERIX, Trim(dtbJornada.Rows(ii).Item("nbVis")))

            streamWriter.WriteLine(sLinea)

            i = i + 1

        Next

        dtbJornada = Nothing

    End Sub

    ''' <summary>
    ''' Takes the phase and matchday of the most recent played fixture, ordered by Fecha and then
    ''' Jornada descending; only the first row is used. With no played fixtures, both fields become
    ''' -1. On a query error they are left unchanged.
    ''' </summary>
    Public Sub SacarUltimaJornadaJugada(idCompe As Integer)
        Dim sSQL As String
        Dim odbcDataAdapter As Odbc.OdbcDataAdapter
        Dim dtbJornada As DataTable

        sSQL = "SELECT CodFase, Jornada FROM Calendario "
        sSQL = sSQL & " WHERE idCompe = " & Trim(idCompe)

        sSQL = sSQL & " AND idEstado= 7"
        sSQL = sSQL & " ORDER BY Fecha DESC, Jornada DESC LIMIT 10"

        dtbJornada = New DataTable
        Try
            odbcDataAdapter = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            odbcDataAdapter.Fill(dtbJornada)
            odbcDataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try

        odbcDataAdapter = Nothing

        If dtbJornada.Rows.Count > 0 Then
            Datos_JOR.idFas = dtbJornada.Rows(0).Item("CodFase")
            Datos_JOR.idJor = dtbJornada.Rows(0).Item("Jornada")
        Else
            Datos_JOR.idFas = -1
            Datos_JOR.idJor = -1
        End If

        dtbJornada = Nothing

    End Sub

    ''' <summary>
    ''' Today's local date is built as a yyyyMMdd string and compared with Fecha as text. The search
    ''' keeps unplayed (idEstado 0) fixtures from today on, excluding only the given Jornada number
    ''' in any phase, and takes the earliest.
    ''' </summary>
    Public Sub SacarProximaJornada(idCompe As Integer, UltimaJornadaJugada As Short)
        Dim sSQL As String
        Dim odbcDataAdapter As Odbc.OdbcDataAdapter
        Dim dtbJornada As DataTable

        Dim sFechaHoy As String

        sFechaHoy = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)

        sSQL = "SELECT CodFase, Jornada FROM Calendario "
        sSQL = sSQL & " WHERE idCompe = " & Trim(idCompe)

        sSQL = sSQL & " AND idEstado= 0"
        sSQL = sSQL & " AND Fecha >= '" & sFechaHoy & "'"
        sSQL = sSQL & " AND Jornada <> " & Trim(UltimaJornadaJugada)
        sSQL = sSQL & " ORDER BY Fecha, Jornada LIMIT 10"

        dtbJornada = New DataTable
        Try
            odbcDataAdapter = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            odbcDataAdapter.Fill(dtbJornada)
            odbcDataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try

        odbcDataAdapter = Nothing

        ' Found values, or -1 when none remain, overwrite Datos_JOR for the fixture section that
        ' follows.
        If dtbJornada.Rows.Count > 0 Then
            Datos_JOR.idFas = dtbJornada.Rows(0).Item("CodFase")
            Datos_JOR.idJor = dtbJornada.Rows(0).Item("Jornada")
        Else
            Datos_JOR.idFas = -1
            Datos_JOR.idJor = -1
        End If

        dtbJornada = Nothing


    End Sub

    ''' <summary>
    ''' Returns nbEquipo unchanged unless Alias holds a row with item type 2 for this team and alias
    ''' kind. In that case the first such nbAlias, trimmed, is returned. A query error also falls
    ''' back to nbEquipo.
    ''' </summary>
    Function SacarAliasEquipo(idEquipo As Integer, idAlias As Integer, nbEquipo As String) As String
        Dim sSQL As String
        Dim odbcDataAdapter As Odbc.OdbcDataAdapter
        Dim dtbAlias As DataTable

        SacarAliasEquipo = nbEquipo

        sSQL = "SELECT nbAlias" & " FROM Alias"

        sSQL = sSQL & " WHERE idTipoItem = " & Trim(2)
        sSQL = sSQL & "  AND idItem = " & Trim(idEquipo)
        sSQL = sSQL & "  AND idAlias = " & Trim(idAlias)

        dtbAlias = New DataTable
        Try
            odbcDataAdapter = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            odbcDataAdapter.Fill(dtbAlias)
            odbcDataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Function
        End Try

        odbcDataAdapter = Nothing

        If dtbAlias.Rows.Count > 0 Then
            SacarAliasEquipo = Trim(dtbAlias.Rows(0).Item("nbAlias"))
        End If

        dtbAlias = Nothing

    End Function

    ''' <summary>
    ''' Standings for the given phase and matchday, joined to Equipos for the name and ordered by
    ''' Puesto.
    ''' </summary>
    Sub SacarClasificacion(idCompe As Integer, CodFase As Integer, Jornada As Integer)
        Dim sSQL As String
        Dim odbcDataAdapter As Odbc.OdbcDataAdapter
        Dim dtbClasificacion As DataTable

        Dim i As Integer

        sSQL = "SELECT CLA.*, EQU.nbEquipo FROM ClasificacionFin CLA, Equipos EQU"
        sSQL = sSQL & " WHERE idCompe = " & Trim(idCompe)
        sSQL = sSQL & " AND CodFase = " & Trim(CodFase)
        sSQL = sSQL & " AND Jornada = " & Trim(Jornada)
        sSQL = sSQL & " AND CLA.idEquipo = EQU.idEquipo"
        sSQL = sSQL & " ORDER BY Puesto"

        dtbClasificacion = New DataTable

        Try
            odbcDataAdapter = New Odbc.OdbcDataAdapter(sSQL, odbcMysql)
            odbcDataAdapter.Fill(dtbClasificacion)
            odbcDataAdapter.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try

        odbcDataAdapter = Nothing

        For i = 0 To dtbClasificacion.Rows.Count - 1
            ' Puesto serves as both key and visible rank. Rows sharing a Puesto therefore repeat
            ' the same key.
            sLinea = Trim(dtbClasificacion.Rows(i).Item("Puesto")) & "=" & Trim(dtbClasificacion.Rows(i).Item("Puesto")) & ". "

            sLinea = sLinea & SacarAliasEquipo(dtbClasificacion.Rows(i).Item("idEquipo"), ALIAS_EL_VELMERIX, Trim(dtbClasificacion.Rows(i).Item("nbEquipo")))

            sLinea = sLinea & ";"

            sLinea = sLinea & Trim(dtbClasificacion.Rows(i).Item("NPartidosJugados")) & ";"
            sLinea = sLinea & Trim(dtbClasificacion.Rows(i).Item("NPartidosGanados")) & ";"
            sLinea = sLinea & Trim(dtbClasificacion.Rows(i).Item("NPartidosEmpatados")) & ";"
            sLinea = sLinea & Trim(dtbClasificacion.Rows(i).Item("NPartidosPerdidos")) & ";"

            sLinea = sLinea & Trim(dtbClasificacion.Rows(i).Item("NGolesAFavor")) & ";"
            sLinea = sLinea & Trim(dtbClasificacion.Rows(i).Item("NGolesEnContra")) & ";"

            ' A row with Puesto 4, played 10, won 6, drawn 2, lost 2, goals 18 for and 9 against,
            ' and 20 points gives "4=4. Team;10;6;2;2;18;9;20".
            sLinea = sLinea & Trim(dtbClasificacion.Rows(i).Item("NPuntos"))

            streamWriter.WriteLine(sLinea)

        Next

        dtbClasificacion = Nothing

    End Sub
    ''' <summary>
    ''' Joins the season value and the next one with a dash: 15 gives "15-16".
    ''' </summary>
    Public Function GetTextoTemporada(Temporada As Integer)
        GetTextoTemporada = Trim(Temporada) & "-" & Trim(Temporada + 1)
    End Function

End Module
