' Downloads NBA standings XML from the Stats service, archives a timestamped copy, and writes each
' team's conference rank into the Clasificacion table for the latest round that has finished
' games. CargarClasificacionStats_NBA drives the flow: AdivinarJoranadaClf picks the round,
' StatsCrearURLDescarga builds a signed download address, and ActualizaPuestClf is called per team
' node, mapping the feed's team id to a local idEquipo through GetCodEqGs_STATS. CalculoGB and
' CalculoGBGrupo separately compute games-behind values per group from won and lost counts and
' write them back through a command builder. The module-level XML fields and FechaHoy are shared
' state that each standings load overwrites.
Imports System.Xml
Imports System.Math
Module Mdl_Stats_NBA
    ''' <summary>
    ''' Holds the downloaded standings document; being module-level, it stays alive after a load
    ''' until the next load replaces it.
    ''' </summary>
    Dim XmlFileEv As XmlDocument
    Dim XmlEvents As XmlNodeList
    Dim xmlPar As XmlNodeList
    Dim xmlItem As XmlNodeList
    Dim xmlTeams As XmlNodeList
    Dim xmlTeam As XmlNodeList
    ''' <summary>
    ''' Today's local date as a four-digit year followed by two-digit month and day, zero-padded so
    ''' stamps sort as text; set at the start of each standings load.
    ''' </summary>
    Dim FechaHoy As String

    ''' <summary>
    ''' Any exception during download, save, parse or update is logged and ends the load, but teams
    ''' already processed keep their updates because each update runs as its own command.
    ''' </summary>
    Public Sub CargarClasificacionStats_NBA(ByVal sport As String, ByVal idCompeStats As String, ByVal idCompe As Integer)
        '---------------------------------
        '--- Obtiene el XML de la CLASIFICACION del stats y de ahi carga los puestos
        '--- Llamada para traer todos los Equipos que hay en la competicion
        '---http://api.stats.com/v1/stats/basketball/nba/standings/?accept=xml&api_key=STATSKEY&sig=CRIPTOSECRET
        '---------------------------------
        Dim bError As Boolean

        Dim anio As String = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year)
        Dim mes As String = String.Format("{0:00}", My.Computer.Clock.LocalTime.Month)
        Dim dia As String = String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
        FechaHoy = anio & mes & dia

        ' Appends hours, minutes and seconds to the date stamp, so the archived file name is
        ' distinct for loads made in different seconds.
        Dim FechaFichero As String = FechaHoy & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)
        Dim sDirTemp As String = DiscoLocal & "\Drasara\stats\Clasificaciones\nba"
        CrearDirectoriosNecesarios(sDirTemp)

        Dim fI As Short
        Dim fW As Short
        Dim idCompeStatsFromXML As String
        Dim idDivision As String


        Dim tmpJornada As Integer
        ' If no round has finished games this is 0, and the rank updates are then aimed at round 0
        ' rows.
        tmpJornada = AdivinarJoranadaClf(idCompe)

        Dim fichXML1 As String
        '---------------------------------------------------------------------
        '---------------------------------------------------------------------
        Dim UrlStats1 As String = StatsCrearURLDescarga(sport, idCompeStats, "standings", "")

        Try
            fichXML1 = sDirTemp & "\file_Compes_" & Trim(sport) & "_nba_" & FechaFichero & ".xml"
            XmlFileEv = New XmlDocument()
            ' The feed is saved to disk right after loading and before any node is read, so a
            ' parse failure still leaves the archived file.
            XmlFileEv.Load(RutaLocal(UrlStats1))
            XmlFileEv.Save(RutaLocal(fichXML1))
            '-----------------------------------
            '----------------------------------- Equipos

            XmlEvents = XmlFileEv.SelectNodes("//divisions/division")
            For fI = 0 To XmlEvents.Count - 1
                idDivision = Trim(XmlEvents(fI).SelectSingleNode("divisionId").InnerText)

                xmlItem = XmlEvents(fI).SelectNodes("teams/team")

                For fW = 0 To xmlItem.Count - 1
                    ' This id is the feed's team key, later matched against
                    ' Equipos.idEquipoElvitra.
                    idCompeStatsFromXML = Trim(xmlItem(fW).SelectSingleNode("teamId").InnerText)

                    xmlPar = xmlItem(fW).SelectNodes("conference")
                    ' Only the first conference node is used; a team with no conference node or no
                    ' rank raises an exception, which the outer catch turns into a logged, aborted
                    ' load.
                    Dim conference As String = Trim(xmlPar(0).SelectSingleNode("rank").InnerText)


                    xmlPar = xmlItem(fW).SelectNodes("division")
                    Dim division As String = Trim(xmlPar(0).SelectSingleNode("rank").InnerText)



                    ' The first argument is passed on as the idDeporte filter for the team lookup;
                    ' the division rank is passed along with the conference rank.
                    ActualizaPuestClf(3, idCompe, tmpJornada, idCompeStatsFromXML, conference, division)
                Next

            Next

            XmlEvents = Nothing

        Catch ex As Exception
            bError = True
            WriteLog("Error, CargarClasificacionStats_NBA, Err: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the highest Jornada in Calendario for the competition among rows with idEstado 7, or
    ''' 0 when none match, the query fails, or any other exception occurs.
    ''' </summary>
    Public Function AdivinarJoranadaClf(ByVal idCompe As Integer) As Integer
        '---------------------------------------
        '--- La mayor de las que tiene Partidos jugados
        Dim dRet As Integer = 0

        Try
            Dim gSQL1 As String
            gSQL1 = "SELECT MAX(Jornada) FROM Calendario WHERE idCompe = " & Trim(idCompe) & " AND idEstado = 7"

            Dim odbcDataReader1 As Odbc.OdbcDataAdapter
            odbcDataReader1 = New Odbc.OdbcDataAdapter(gSQL1, odbcMySQL)
            Dim objDT1 As DataTable = New DataTable

            Try
                odbcDataReader1.Fill(objDT1)
                odbcDataReader1.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                GoTo salir
            End Try
            odbcDataReader1 = Nothing

            ' MAX yields one row, whose value is NULL when nothing matched; that case maps to 0.
            For d As Integer = 0 To objDT1.Rows.Count - 1
                '--- Existe el Registro
                If IsDBNull(objDT1.Rows(0).Item(0)) = False Then
                    dRet = objDT1.Rows(0).Item(0)
                Else
                    dRet = 0
                End If
            Next
            objDT1 = Nothing

        Catch ex As Exception
            dRet = 0
        End Try
salir:
        Return dRet
    End Function

    ''' <summary>
    ''' Runs the games-behind calculation once for each distinct Grupo present in the given round;
    ''' if the query fails it logs and returns without touching any group.
    ''' </summary>
    Public Sub CalculoGB(idCompe As Integer, Jornada As Short)
        Dim gSQL1 As String = "SELECT DISTINCT(Grupo) FROM Clasificacion WHERE idCompe = " & Trim(idCompe) & " AND Jornada = " & Trim(Jornada)
        Dim odbcDataReader1 As Odbc.OdbcDataAdapter
        odbcDataReader1 = New Odbc.OdbcDataAdapter(gSQL1, odbcMySQL)
        Dim objDT1 As DataTable = New DataTable

        Try
            odbcDataReader1.Fill(objDT1)
            odbcDataReader1.Dispose()
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        odbcDataReader1 = Nothing

        For i As Integer = 0 To objDT1.Rows.Count - 1
            CalculoGBGrupo(idCompe, objDT1.Rows(i).Item("Grupo"), Jornada)
        Next

        objDT1 = Nothing

    End Sub
    ''' <summary>
    ''' Rows come back ordered by Puesto so the leader is read first and sets the pG and pP
    ''' baselines used for every later row; if no row has Puesto 1 the baselines stay 0.
    ''' </summary>
    Public Sub CalculoGBGrupo(idCompe As Integer, iGrupo As Integer, Jornada As Short)
        Dim pG As Integer = 0
        Dim pP As Integer = 0
        Dim gSQL1 As String = "SELECT * FROM Clasificacion WHERE idCompe = " & Trim(idCompe) & " AND Jornada = " & Trim(Jornada) & " AND Grupo = " & Trim(iGrupo) & " ORDER BY Puesto"
        Dim da As Odbc.OdbcDataAdapter
        da = New Odbc.OdbcDataAdapter(gSQL1, odbcMySQL)
        Dim cb As Odbc.OdbcCommandBuilder
        ' The command builder generates the UPDATE used by da.Update, which needs the selected
        ' table to expose a primary key.
        cb = New Odbc.OdbcCommandBuilder(da)

        Dim ds As DataSet
        Try
            ds = New DataSet
            da.Fill(ds)
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        Dim nPG As Integer
        For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
            If ds.Tables(0).Rows(i).Item("Puesto") = 1 Then
                pG = ds.Tables(0).Rows(i).Item("NPartidosGanados")
                pP = ds.Tables(0).Rows(i).Item("NPartidosPerdidos")
                ds.Tables(0).Rows(i).Item("GB") = 0
            Else
                ' Games behind counted in half-games: leader 50-20 and team 45-25 gives
                ' (50-45)+(25-20) = 10.
                nPG = pG - ds.Tables(0).Rows(i).Item("NPartidosGanados") + (ds.Tables(0).Rows(i).Item("NPartidosPerdidos") - pP)
                ' Scaled so the value is stored as hundredths of a game: 10 half-games becomes
                ' 10*100/2 = 500, meaning 5.0 games behind.
                nPG = nPG * 100 / 2
                ds.Tables(0).Rows(i).Item("GB") = nPG
            End If
        Next

        '--- Guardar Datos
        Try
            ' Writes all changed GB values in one call; a failure is only logged, so the group
            ' then keeps its previous values.
            da.Update(ds)
        Catch ex As Exception
            WriteLog(ex.ToString)
        End Try

        ds = Nothing
        cb = Nothing
        da = Nothing
    End Sub

    '==========================================================================================================================
    '==========================================================================================================================
    '--- FUNCIONES PREVIAS
    '==========================================================================================================================
    '==========================================================================================================================
    Public Function CheckIdHayQueCargarClf(ByVal idCompe As Integer) As Boolean
        '------------------------------------------------------------
        '--- Miramos en la tabla Competiciones el idTipoClasificcion
        '--- Si idTipoClasificacion >= 10000 Clasificacion
        Dim bRet As Boolean = False
        ' Returns False unless a matching competition row exists with idTipoClasificacion of at
        ' least 10000; query failures and exceptions also give False.
        Try
            Dim gSQL1 As String = " SELECT idTipoClasificacion FROM Competiciones WHERE"
            gSQL1 = gSQL1 & " idCompe = " & Trim(idCompe)

            Dim odbcAccess1 As Odbc.OdbcDataAdapter
            odbcAccess1 = New Odbc.OdbcDataAdapter(gSQL1, odbcMySQL)
            Dim objDT1 As DataTable = New DataTable

            Try
                odbcAccess1.Fill(objDT1)
                odbcAccess1.Dispose()
            Catch ex As Exception
                WriteLog(ex.ToString)
                GoTo salir1
            End Try
            odbcAccess1 = Nothing

            If objDT1.Rows.Count > 0 Then
                ' For example 10000 gives True and 9999 gives False.
                If objDT1.Rows(0).Item("idTipoClasificacion") >= 10000 Then
                    bRet = True
                End If
            End If
            objDT1 = Nothing

        Catch ex As Exception

        End Try

salir1:
        Return bRet
    End Function


    ''' <summary>
    ''' Looks up the local team id for the feed id, then sets PuestoC on that team's Clasificacion
    ''' row for the given competition and round; when the lookup fails the update is aimed at
    ''' idEquipo -1.
    ''' </summary>
    Public Sub ActualizaPuestClf(ByVal idDeporte As Integer, ByVal idCompe As Integer, ByVal Jornada As Integer, ByVal sidEqStats As String, ByVal sPuestoC As String, ByVal sPuestoD As String)

        Dim cm As Odbc.OdbcCommand
        Dim idEqCalratia As Integer

        Dim nbEqGs As String = ""
        Dim Pais As String = ""
        Dim Grupo As String = ""

        idEqCalratia = GetCodEqGs_STATS(idDeporte, sidEqStats, nbEqGs, Pais, Grupo)

        Try


            Dim sSQL As String = "UPDATE Clasificacion SET PuestoC = ? WHERE idCompe = " & Trim(idCompe)
            sSQL = sSQL & " AND Jornada =" & Trim(Jornada)
            sSQL = sSQL & " AND idEquipo =" & Trim(idEqCalratia)

            cm = New Odbc.OdbcCommand(sSQL, odbcMySQL)
            ' The value is bound to the positional ? marker; ODBC matches parameters by order, not
            ' by name.
            cm.Parameters.AddWithValue("PuestoC", Trim(sPuestoC))

            Try
                cm.ExecuteNonQuery()
            Catch ex As Exception
                WriteLog(ex.ToString)
            End Try


        Catch ex As Exception
            WriteLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Re-reads the URL template, key and secret from the configuration file on every call; if that
    ''' read fails, whatever StatsAccess already holds is used.
    ''' </summary>
    Public Function StatsCrearURLDescarga(ByVal idDeporte As String, ByVal idCompeStats As String, ByVal idApi As String, ByVal sParam As String) As String
        '---------------------------------
        '--- Formato definido para Stats
        '--- Donde hay que cambiar "DEPORTE","COMPE" , "STATSKEY" , "CRIPTOSECRET"
        '---------------------------------
        Dim sRet As String
        ' URL template, key and secret come from the STATS node of the configuration file.
        Dim XMLConfig As New XmlDocument
        Try
            XMLConfig.Load(RutaLocal("C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml"))
            With StatsAccess
                .url = Trim(XMLConfig.SelectSingleNode("Configuracion/STATS/@URL").Value)
                .key = Trim(XMLConfig.SelectSingleNode("Configuracion/STATS/@KEY").Value)
                .secret = Trim(XMLConfig.SelectSingleNode("Configuracion/STATS/@SECRET").Value)
            End With
        Catch ex As Exception
            WriteLog("StatsCrearURLDescarga, Configuracion/STATS, ERR: " & ex.ToString)
        End Try
        ' The signature is SHA-256 of key, secret and current Unix seconds concatenated, so a URL
        ' built a second later carries a different value.
        Dim sCripto = SHA.GenerateSHA256String(StatsAccess.key & StatsAccess.secret & SecondsFrom1970())

        sRet = StatsAccess.url
        sRet = Replace(sRet, "DEPORTE", idDeporte)
        Dim sSufix As String = idCompeStats & "/" & idApi
        sRet = Replace(sRet, "COMPE", sSufix)
        sRet = Replace(sRet, "STATSKEY", StatsAccess.key)
        sRet = Replace(sRet, "CRIPTOSECRET", sCripto)
        Return sRet
    End Function
    ''' <summary>
    ''' Current UTC time as whole seconds since the Unix epoch, returned as a string.
    ''' </summary>
    Public Function SecondsFrom1970() As String
        Dim t0, t1 As DateTime
        t0 = New DateTime(1970, 1, 1, 0, 0, 0)
        t1 = DateTime.UtcNow
        ' CLng rounds the milliseconds to a whole number, then integer division truncates: 1,999
        ' ms gives 1.
        SecondsFrom1970 = Trim(CLng((t1 - t0).TotalMilliseconds()) \ 1000)
    End Function
    '=========================================================================================================
    '=========================================================================================================
    '--- equipos propios asociados a la tabla equipos
    Public Function GetCodEqGs_STATS(ByVal idDeporte As Integer, ByVal idEqStats As String, ByRef nbEqGs As String, ByRef sPais As String, ByRef sGrupo As String) As Integer
        ' -1 means no local team: returned for a blank id, no matching row, a failed query or an
        ' exception. On no match Grupo is set to "0"; after a failed query the ByRef outputs are
        ' left as passed, and after an exception sGrupo is left as passed.
        Dim nRet As Integer = -1
        If Trim(idEqStats) = "" Then
            nRet = -1
        Else
            Try
                Dim gSQL1 As String
                gSQL1 = "SELECT idEquipo, nbEquipo, Pais, Grupo FROM Equipos WHERE idEquipoElvitra = ?"
                gSQL1 = gSQL1 & " AND idDeporte = " & Trim(idDeporte)

                Dim odbcDataReader1 As Odbc.OdbcDataAdapter
                odbcDataReader1 = New Odbc.OdbcDataAdapter(gSQL1, odbcMySQL)
                ' The feed id is bound to the ? marker, while idDeporte is concatenated into the
                ' text.
                odbcDataReader1.SelectCommand.Parameters.AddWithValue("idEquipoElvitra", Trim(idEqStats))
                Dim objDT1 As DataTable = New DataTable

                Try
                    odbcDataReader1.Fill(objDT1)
                    odbcDataReader1.Dispose()
                Catch ex As Exception
                    WriteLog(ex.ToString)
                    GoTo salir1
                End Try
                odbcDataReader1 = Nothing
                If objDT1.Rows.Count > 0 Then
                    nRet = objDT1.Rows(0).Item("idEquipo")
                    nbEqGs = Trim(objDT1.Rows(0).Item("nbEquipo"))
                    sPais = Trim(objDT1.Rows(0).Item("Pais"))
                    sGrupo = Trim(objDT1.Rows(0).Item("Grupo"))
                Else
                    nRet = -1
                    nbEqGs = ""
                    sPais = ""
                    sGrupo = "0"
                End If
                objDT1 = Nothing

            Catch ex As Exception
                nRet = -1
                nbEqGs = ""
                sPais = ""
            End Try
        End If
salir1:
        GetCodEqGs_STATS = nRet
    End Function


    ''' <summary>
    ''' Loads round 2 rows for the competition, sets NPuntos of the first row to 8, appends a new
    ''' row with fixed idCompe, Jornada, NPuntos and Puesto values, and writes both changes back
    ''' through the command builder; with no rows loaded, Rows(0) throws outside the try.
    ''' </summary>
    Public Sub pruebaDeactualizacion(ByVal idCompe As Integer)
        Dim gSQL1 As String = "SELECT * FROM Clasificacion WHERE idCompe = " & Trim(idCompe) & " AND Jornada = 2 ORDER BY Puesto"
        Dim da As Odbc.OdbcDataAdapter
        da = New Odbc.OdbcDataAdapter(gSQL1, odbcMySQL)
        Dim cb As Odbc.OdbcCommandBuilder
        cb = New Odbc.OdbcCommandBuilder(da)

        Dim ds As DataSet
        Try
            ds = New DataSet
            da.Fill(ds)
        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        Dim dt As DataTable
        Dim dr As DataRow

        ds.Tables(0).Rows(0).Item("NPuntos") = 8
        dr = ds.Tables(0).NewRow
        dr("idCompe") = 2201
        dr("Jornada") = 2
        dr("NPuntos") = 8
        dr("Puesto") = 8
        ds.Tables(0).Rows.Add(dr)
        Try
            da.Update(ds)
        Catch ex As Exception
            WriteLog(ex.ToString)
        End Try
        dt = Nothing
    End Sub
End Module
