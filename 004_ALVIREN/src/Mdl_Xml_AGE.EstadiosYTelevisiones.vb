' Reads stadiums from an XML feed into the EstadiosElvitra table, then formats a stadium's data as
' "key"="value" pairs joined by "##". Country details for that output come from the Paises table.
' Other routines copy broadcaster data from the database onto Agenda rows and map round names to
' phase ids. The rest add start and end marker rows per competition to PartidosElvitra. All
' routines share the module-level dsBaseAgenda dataset and the odbcMysql connection, so the tables
' they read must already be loaded. GetEstadiosFromF45 must run before GetDatosEstadioElvitra can
' find a stadium. Every ActualizarFechaIniFin call must come before
' MeterEnAgendaFechaIniFinCompeticion, which reads the range they build in strFechasCompe.
Imports System.Data
Imports System.Data.Odbc
Imports System.Xml


Partial Module Mdl_Xml_AGE

    ''' <summary>
    ''' Always returns an empty string; the useful result is the rows added to EstadiosElvitra. A file
    ''' that cannot be loaded adds nothing.
    ''' </summary>
    Public Function GetEstadiosFromF45(ByVal szElvitraF45 As String)

        Dim vRespuesta As Object
        vRespuesta = ""

        Try
            ' XmlFileEv is module-level, so each call replaces the document loaded by the previous
            ' call.
            XmlFileEv = New XmlDocument()
            XmlFileEv.Load(RutaLocal(szElvitraF45))
        Catch ex As Exception
            Return vRespuesta
        End Try

        Try

            ' The XPath is absolute from the document root, so only stadium elements directly
            ' under SoccerFeed/SoccerDocument are read; when none match, Count is 0 and the loop
            ' body never runs.
            XmlEvents = XmlFileEv.SelectNodes("SoccerFeed/SoccerDocument/stadium")

            ' The Int16 index limits the loop bound to 32767; a larger Count-1 throws when
            ' converted, and the outer Catch then ends the whole pass with no rows added.
            For i As Int16 = 0 To XmlEvents.Count - 1

                ' Each stadium has its own Try, so one malformed stadium is skipped while the rest
                ' are still processed.
                Try


                    Dim vIdVenue As String
                    Dim vVenue As String
                    Dim vCoordenadas As String
                    Dim vLocalidad As String
                    Dim vPais As String


                    ' uID, name, address/@city and affiliation/@country are required: if any is
                    ' missing, SelectSingleNode gives Nothing, reading .Value throws, and this
                    ' stadium is dropped. Only the first address and affiliation child is read.
                    vIdVenue = Trim(XmlEvents.Item(i).SelectSingleNode("@uID").Value)
                    vVenue = Trim(XmlEvents.Item(i).SelectSingleNode("@name").Value)
                    XmlPar = XmlEvents.Item(i).SelectNodes("address")
                    vLocalidad = Trim(XmlPar.Item(0).SelectSingleNode("@city").Value)
                    XmlPar = XmlEvents.Item(i).SelectNodes("affiliation")
                    vPais = Trim(XmlPar.Item(0).SelectSingleNode("@country").Value)

                    ' GPS data is optional: a missing gps element or attribute leaves Coordenadas
                    ' empty instead of dropping the stadium. For latitude 40.45 and longitude
                    ' -3.68 the value is "(40.45,-3.68)".
                    Try

                        XmlPar = XmlEvents.Item(i).SelectNodes("gps")
                        vCoordenadas = "(" & Trim(XmlPar.Item(0).SelectSingleNode("@latitude").Value)
                        vCoordenadas = vCoordenadas & "," & Trim(XmlPar.Item(0).SelectSingleNode("@longitude").Value) & ")"
                    Catch ex As Exception
                        vCoordenadas = ""
                    End Try

                    Try


                        Dim m_lRowsEstadio() As DataRow
                        Dim dtEstadio As DataTable = dsBaseAgenda.Tables("EstadiosElvitra")
                        ' The uID is placed in the filter unquoted, so it must parse as a literal
                        ' for the DataTable expression; if Select throws, the inner Catch drops
                        ' this stadium.
                        Dim cCodigoST As String = "idVenue = " & Trim(vIdVenue)
                        m_lRowsEstadio = dtEstadio.Select(cCodigoST)
                        ' A stadium already in the table keeps the values from its first load;
                        ' later feeds never update it.
                        If m_lRowsEstadio.Count = 0 Then
                            Dim drEstadio As DataRow
                            drEstadio = dtEstadio.NewRow()
                            ' InicializarRow runs before the five columns are set, so every other
                            ' column keeps whatever it assigns.
                            InicializarRow(drEstadio)
                            drEstadio("idVenue") = Trim(vIdVenue)
                            drEstadio("Venue") = vVenue
                            drEstadio("Coordenadas") = vCoordenadas
                            drEstadio("Localidad") = vLocalidad
                            drEstadio("Pais") = vPais
                            dtEstadio.Rows.Add(drEstadio)
                        End If

                    Catch ex As Exception

                    End Try

                Catch ex As Exception

                End Try

            Next

            ' Clears the module-level node list once all stadiums are processed.
            XmlEvents = Nothing


        Catch ex As Exception

        End Try


        Return vRespuesta

    End Function

    '----------------------------------------------------
    Public Function GetDatosEstadioElvitra(ByVal idVenue As Integer) As String

        Dim strDatosEstadio As String

        strDatosEstadio = ""

        Dim m_lRowsEstadio() As DataRow
        Dim dtEstadio As DataTable = dsBaseAgenda.Tables("EstadiosElvitra")
        Dim cCodigoST As String = "idVenue = " & Trim(idVenue)
        m_lRowsEstadio = dtEstadio.Select(cCodigoST)
        If m_lRowsEstadio.Count > 0 Then
            strDatosEstadio = """idEstadio""=" & """" & Trim(m_lRowsEstadio(0)("idVenue")) & """"
            strDatosEstadio = strDatosEstadio & "##" & """nbEstadio""=" & """" & Trim(m_lRowsEstadio(0)("Venue")) & """"
            strDatosEstadio = strDatosEstadio & "##" & """Coordenadas""=" & """" & Trim(m_lRowsEstadio(0)("Coordenadas")) & """"
            strDatosEstadio = strDatosEstadio & "##" & """Localidad""=" & """" & Trim(m_lRowsEstadio(0)("Localidad")) & """"
            ' The stored country name drives both country lookups: an unknown name gives idPaisIso
            ' "0", while nbPaisIso falls back to the name itself.
            strDatosEstadio = strDatosEstadio & "##" & """idPaisIso""=" & """" & Trim(GetidPaisIso(m_lRowsEstadio(0)("Pais"))) & """"
            strDatosEstadio = strDatosEstadio & "##" & """nbPaisIso""=" & """" & Trim(GetPaisIso(m_lRowsEstadio(0)("Pais"))) & """"

        End If

        Return strDatosEstadio

    End Function

    ''' <summary>
    ''' Looks up a country name in Paises and returns its idPaisIso; if no row matches, the result
    ''' stays "0".
    ''' </summary>
    Public Function GetidPaisIso(ByVal PaisINT As String) As String

        GetidPaisIso = "0"

        Dim m_lRowsPais() As DataRow
        Dim dtPais As DataTable = dsBaseAgenda.Tables("Paises")
        ' Apostrophes are doubled so that a name such as Côte d'Ivoire becomes the valid literal
        ' 'Côte d''Ivoire' in the filter.
        Dim cCodigoFase As String = "nbPaisINT = '" & Replace(Trim(PaisINT), "'", "''") & "'"
        m_lRowsPais = dtPais.Select(cCodigoFase)
        If m_lRowsPais.Count > 0 Then
            ' If several Paises rows share the name, the first returned row decides.
            GetidPaisIso = Trim(m_lRowsPais(0)("idPaisIso"))
        End If

    End Function
    ''' <summary>
    ''' Works like GetidPaisIso but returns AlfaISO3. With no match it returns the input as passed,
    ''' untrimmed, although the lookup itself used the trimmed name.
    ''' </summary>
    Public Function GetPaisIso(ByVal PaisINT As String) As String

        GetPaisIso = PaisINT

        Dim m_lRowsPais() As DataRow
        Dim dtPais As DataTable = dsBaseAgenda.Tables("Paises")
        Dim cCodigoFase As String = "nbPaisINT = '" & Replace(Trim(PaisINT), "'", "''") & "'"
        m_lRowsPais = dtPais.Select(cCodigoFase)
        If m_lRowsPais.Count > 0 Then
            GetPaisIso = Trim(m_lRowsPais(0)("AlfaISO3"))
        End If

    End Function

    '--------------------------------------------------------
    Public Function GetListaEquiposElvitra() As String

        Dim lCalendario() As DataRow
        Dim dtTable As DataTable
        Dim cCalElvitra As String = ""

        GetListaEquiposElvitra = ""

        ' The Int16 index caps the loop bound at 32767; a larger row count throws when converted.
        Dim i As Int16

        dtTable = dsBaseAgenda.Tables("EquiposElvitra")
        cCalElvitra = "idEquipoElvitra > 0"
        lCalendario = dtTable.Select(cCalElvitra)
        For i = 0 To lCalendario.Count - 1
            If GetListaEquiposElvitra = "" Then
                GetListaEquiposElvitra = Trim(lCalendario(i)("idEquipoElvitra"))
            Else
                GetListaEquiposElvitra = GetListaEquiposElvitra & "," & Trim(lCalendario(i)("idEquipoElvitra"))
            End If
        Next

    End Function

    ''' <summary>
    ''' Maps a round type to a phase id, returned as a string. Any RoundType not listed returns "0".
    ''' </summary>
    Public Function GetidFaseElvitra(ByVal roundNumber As Integer, ByVal RoundType As String) As String

        GetidFaseElvitra = "0"
        Select Case RoundType
            ' Plain rounds count down from 11: round 1 gives "10" and round 3 gives "8". Round 11
            ' gives "0", the same as an unknown type, and round 12 gives "-1".
            Case "Round"
                GetidFaseElvitra = CStr(11 - roundNumber)
            Case "Qualifier Round"
                GetidFaseElvitra = CStr(11)
            Case "Round of 32"
                GetidFaseElvitra = CStr(5)
            Case "Round of 16"
                GetidFaseElvitra = CStr(4)
            Case "3rd and 4th Place"
                GetidFaseElvitra = CStr(20)
            Case "Quarter-Finals"
                GetidFaseElvitra = CStr(3)
            Case "Semi-Finals"
                GetidFaseElvitra = CStr(2)
            Case "Final"
                GetidFaseElvitra = CStr(1)
        End Select

    End Function

    ''' <summary>
    ''' Runs in two steps: it collects the ids of Agenda rows still marked 'Elvitra', then queries
    ''' Calendario joined to Televisiones for those ids. Each result row updates the matching Agenda
    ''' row's broadcaster columns.
    ''' </summary>
    Public Sub CargarTelevisionesElvitra()

        Dim lCalendario() As DataRow
        Dim dtTable As DataTable
        Dim cCalElvitra As String = ""
        Dim cSQL As String

        ' Any error while collecting ids is swallowed, which leaves cCalElvitra empty, so no query
        ' is made and Agenda is not changed.
        Try
            Dim i As Integer

            dtTable = dsBaseAgenda.Tables("Agenda")
            cCalElvitra = ""
            ' Only rows that still have 'Elvitra' as their broadcaster text are collected. Once
            ' updated, they are not picked up again on a later run.
            cSQL = "idCalElvitra > 0 AND idDeporte IN (1,101,16,116) AND nbTelevisiones = 'Elvitra'"
            ' Only the four listed idDeporte values qualify.
            lCalendario = dtTable.Select(cSQL)
            For i = 0 To lCalendario.Count - 1
                If cCalElvitra = "" Then
                    cCalElvitra = Trim(lCalendario(i)("idCalElvitra"))
                Else
                    cCalElvitra = cCalElvitra & "," & Trim(lCalendario(i)("idCalElvitra"))
                End If
            Next

        Catch ex As Exception

        End Try

        Dim nbTelevisiones As String
        nbTelevisiones = ""

        ' cCalElvitra is a comma-separated id list such as "101,205". The query is skipped when the
        ' list is empty, because an empty IN () list is not valid SQL.
        If cCalElvitra <> "" Then

            Dim DaEq As OdbcDataAdapter

            ' This is an inner join on idTV, so a Calendario row with no matching Televisiones row
            ' returns nothing, and its Agenda row keeps 'Elvitra'.
            cSQL = "SELECT CAL.idCalElvitra, CAL.idTV, TV.nbTV, TV.abrTV, TV.idsTelevisiones FROM Calendario CAL, Televisiones TV"
            cSQL = cSQL & " WHERE CAL.idTV = TV.idTV"

            cSQL = cSQL & " AND idCalElvitra IN (" & cCalElvitra & ")"

            Try

                Dim m_dtEquiposElvitra As New DataTable

                dtTable = dsBaseAgenda.Tables("Agenda")

                Try
                    ' If the query fails, the error is logged and the sub ends with Agenda
                    ' unchanged. The adapter opens and closes odbcMysql itself when the connection
                    ' is closed.
                    DaEq = New OdbcDataAdapter(cSQL, odbcMysql)
                    DaEq.Fill(m_dtEquiposElvitra)
                    DaEq.Dispose()

                Catch ex As Exception
                    WriteLog(ex.ToString)
                    Exit Sub
                End Try

                DaEq = Nothing

                Dim nContador As Integer


                For nContador = 0 To m_dtEquiposElvitra.Rows.Count - 1

                    ' Each query row is matched back to Agenda by idCalElvitra, and only the first
                    ' matching Agenda row is updated.
                    cSQL = "idCalElvitra = " & Trim(m_dtEquiposElvitra.Rows(nContador)("idCalElvitra"))
                    lCalendario = dtTable.Select(cSQL)
                    If lCalendario.Count > 0 Then
                        ' nbTelevisiones is not reset between rows, so each Agenda row gets
                        ' whatever value the variable holds after this call. If the query returns
                        ' several rows for one idCalElvitra, the last one wins, because this filter
                        ' ignores the 'Elvitra' marker.
                        lCalendario(0)("idsTelevisiones") = GetidsTelevisiones(m_dtEquiposElvitra.Rows(nContador)("idTv"), nbTelevisiones)
                        lCalendario(0)("nbTelevisiones") = nbTelevisiones
                    End If
                Next


                m_dtEquiposElvitra = Nothing


            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Widens the competition date range in strFechasCompe with one event date, using its first ten
    ''' characters. The checks compare strings, so they are chronological only for yyyy-MM-dd text.
    ''' FechaIni and FechaFin must be preset before the first call: an empty FechaIni is never
    ''' replaced, since no date sorts below "".
    ''' </summary>
    Public Sub ActualizarFechaIniFin(ByVal sFechaEvento As String)

        Dim sFecha As String

        Try
            ' Input shorter than ten characters is used whole; only an empty result skips the
            ' update.
            sFecha = Mid(sFechaEvento, 1, 10)
        Catch ex As Exception
            sFecha = ""

        End Try

        If sFecha <> "" Then

            If sFecha < strFechasCompe.FechaIni Then
                strFechasCompe.FechaIni = sFecha
            End If

            If sFecha > strFechasCompe.FechaFin Then
                strFechasCompe.FechaFin = sFecha
            End If

        End If
    End Sub


    ''' <summary>
    ''' Adds one start row and one end row for the competition in strFechasCompe to PartidosElvitra,
    ''' using the FechaIni and FechaFin built by ActualizarFechaIniFin.
    ''' </summary>
    Public Sub MeterEnAgendaFechaIniFinCompeticion()

        Dim dt As DataTable
        Dim dr As DataRow
        dt = dsBaseAgenda.Tables("PartidosElvitra")
        dr = dt.NewRow()
        InicializarRow(dr)

        'Registro Inicio de la competición
        dr("idAgenda") = "IF" & String.Format("{0:0000}", strFechasCompe.idCompeElvitra) & "0000000"
        ' idTipoEvento "1" marks the start row; the end row uses "2".
        dr("idTipoEvento") = "1"
        dr("idDeporte") = strFechasCompe.idDeporte
        dr("nbDeporte") = GetAliasDeporte(strFechasCompe.idDeporte)

        dr("idCompe") = strFechasCompe.idCompe
        dr("idCompeUnico") = strFechasCompe.idCompeUnico
        dr("idCompeElvitra") = strFechasCompe.idCompeElvitra
        dr("nbCompe") = GetAliasCompeticion(strFechasCompe.idCompeUnico)

        dr("nbEvento") = "Inicio de la Competición: " & GetAliasCompeticion(strFechasCompe.idCompeUnico)

        ' Match-specific columns get zero or empty placeholders, because these rows stand for the
        ' competition, not a match.
        dr("idCal") = 0
        dr("idCalElvitra") = 0
        dr("idLoc") = 0
        dr("nbEquipoLoc") = ""
        dr("abrEquipoLoc") = ""
        dr("idVis") = 0
        dr("nbEquipoVis") = ""
        dr("abrEquipoVis") = ""
        dr("Jornada") = 0
        dr("CodFase") = 0
        dr("nbFase") = ""
        dr("Grupo") = ""
        dr("idEstado") = 0
        dr("Fecha") = strFechasCompe.FechaIni
        dr("Temporada") = Trim(strFechasCompe.Temporada)
        dr("nbTemporada") = GetnbTemporada(Trim(strFechasCompe.idTemporada))
        ' FechaUtc is the date at midnight, e.g. a FechaIni of yyyy-MM-dd becomes
        ' yyyy-MM-ddT00:00:00.
        dr("FechaUtc") = strFechasCompe.FechaIni & "T00:00:00"
        dr("idEstadio") = 0
        dr("nbEstadio") = ""
        dr("Ciudad") = ""
        dr("PaisIso") = ""
        dr("idPaisIso") = 0
        dr("Coordenadas") = ""
        dr("idDirecto") = "0"
        dr("idsTelevisiones") = ""
        dr("nbTelevisiones") = ""
        dr("CodigosDirecto") = ""


        dt.Rows.Add(dr)

        'Registro Fin de la competición
        dr = dt.NewRow()
        InicializarRow(dr)

        dr("idAgenda") = "IF" & String.Format("{0:0000}", strFechasCompe.idCompeElvitra) & "9999999"
        dr("idTipoEvento") = "2"
        dr("idDeporte") = strFechasCompe.idDeporte
        dr("nbDeporte") = GetAliasDeporte(strFechasCompe.idDeporte)
        dr("idCompe") = strFechasCompe.idCompe
        dr("idCompeUnico") = strFechasCompe.idCompeUnico
        dr("idCompeElvitra") = strFechasCompe.idCompeElvitra
        dr("nbCompe") = GetAliasCompeticion(strFechasCompe.idCompeUnico)

        dr("nbEvento") = "Fin de eventos con fecha de la competicón : " & GetAliasCompeticion(strFechasCompe.idCompeUnico)

        dr("idCal") = 0
        dr("idCalElvitra") = 0
        dr("idLoc") = 0
        dr("nbEquipoLoc") = ""
        dr("abrEquipoLoc") = ""
        dr("idVis") = 0
        dr("nbEquipoVis") = ""
        dr("abrEquipoVis") = ""
        dr("Jornada") = 0
        dr("CodFase") = 0
        dr("nbFase") = ""
        dr("Grupo") = ""
        dr("idEstado") = 0
        dr("Fecha") = strFechasCompe.FechaFin
        dr("Temporada") = Trim(strFechasCompe.Temporada)
        dr("nbTemporada") = GetnbTemporada(Trim(strFechasCompe.idTemporada))
        dr("FechaUtc") = strFechasCompe.FechaFin & "T00:00:00"
        dr("idEstadio") = 0
        dr("nbEstadio") = ""
        dr("Ciudad") = ""
        dr("PaisIso") = ""
        dr("idPaisIso") = 0
        dr("Coordenadas") = ""
        dr("idDirecto") = "0"
        dr("idsTelevisiones") = ""
        dr("nbTelevisiones") = ""
        dr("CodigosDirecto") = ""


        dt.Rows.Add(dr)

    End Sub


    ''' <summary>
    ''' For each competition with idEstado 0 that any client under this master has a 'CNC' service
    ''' for, it first calls ActualizarFechaIniFinCompe with the stored dates. It then adds start and
    ''' end rows to PartidosElvitra.
    ''' </summary>
    Public Sub IncluirIncioFinCompeticiones(ByVal idClientemaster As Integer)

        Dim dt As DataTable
        Dim dr As DataRow


        Dim m_dtCompeticiones As DataTable
        Dim n_Ind As Integer

        Dim DaCo As OdbcDataAdapter
        Dim chSQL As String

        chSQL = "SELECT idCompe, idCompeUnico, Temporada, idTemporada, idDeporte, FechaInicio, FechaFin, idCompeElvitra "
        chSQL = chSQL & " FROM Competiciones "
        chSQL = chSQL & " WHERE idCompe IN ("
        ' Because the filter uses IN, each competition gives one result row even when several
        ' clients of the master subscribe to it.
        chSQL = chSQL & "SELECT DISTINCT idCompe FROM Servicios WHERE idCliente IN (SELECT idCliente FROM Clientes WHERE idClienteMaster = " & Trim(idClientemaster) & ") AND SiglasProducto = 'CNC'"
        chSQL = chSQL & ")"
        chSQL = chSQL & " AND idEstado = 0"

        dt = dsBaseAgenda.Tables("PartidosElvitra")

        m_dtCompeticiones = New DataTable

        Try
            ' If the query fails, the error is logged and no rows are added.
            DaCo = New OdbcDataAdapter(chSQL, odbcMysql)
            DaCo.Fill(m_dtCompeticiones)
            DaCo.Dispose()

        Catch ex As Exception
            WriteLog(ex.ToString)
            Exit Sub
        End Try
        DaCo = Nothing

        Dim FechaIni As String
        Dim FechaFin As String


        For n_Ind = 0 To m_dtCompeticiones.Rows.Count - 1

            ' The stored start and end dates are used as they are, for both Fecha and the FechaUtc
            ' prefix.
            FechaIni = m_dtCompeticiones.Rows(n_Ind)("FechaInicio")
            FechaFin = m_dtCompeticiones.Rows(n_Ind)("FechaFin")

            'Actualizar Fecha Fin e Inicio de la competición
            ActualizarFechaIniFinCompe(m_dtCompeticiones.Rows(n_Ind)("idCompe"), FechaIni, FechaFin)

            'Registro Inicio de la competición
            dr = dt.NewRow()
            InicializarRow(dr)

            ' These keys pad idCompe to 5 digits and add six zeros or six nines, so they are 13
            ' characters long like the idCompeElvitra keys. For example, idCompe 123 gives
            ' "IF00123000000" and "IF00123999999".
            dr("idAgenda") = "IF" & String.Format("{0:00000}", m_dtCompeticiones.Rows(n_Ind)("idCompe")) & "000000"
            dr("idTipoEvento") = "1"
            dr("idDeporte") = m_dtCompeticiones.Rows(n_Ind)("idDeporte")
            dr("nbDeporte") = GetAliasDeporte(m_dtCompeticiones.Rows(n_Ind)("idDeporte"))
            dr("idCompe") = m_dtCompeticiones.Rows(n_Ind)("idCompe")
            dr("idCompeUnico") = m_dtCompeticiones.Rows(n_Ind)("idCompeUnico")
            dr("idCompeElvitra") = m_dtCompeticiones.Rows(n_Ind)("idCompeElvitra")
            dr("nbCompe") = GetAliasCompeticion(m_dtCompeticiones.Rows(n_Ind)("idCompeUnico"))
            dr("nbEvento") = "Inicio de la competición: " & GetAliasCompeticion(m_dtCompeticiones.Rows(n_Ind)("idCompeUnico"))

            dr("idCal") = 0
            dr("idCalElvitra") = 0
            dr("idLoc") = 0
            dr("nbEquipoLoc") = ""
            dr("abrEquipoLoc") = ""
            dr("idVis") = 0
            dr("nbEquipoVis") = ""
            dr("abrEquipoVis") = ""
            dr("Jornada") = 0
            dr("CodFase") = 0
            dr("nbFase") = ""
            dr("Grupo") = ""
            dr("idEstado") = 0
            dr("Fecha") = FechaIni
            dr("Temporada") = m_dtCompeticiones.Rows(n_Ind)("Temporada")
            dr("nbTemporada") = GetnbTemporada(Trim(m_dtCompeticiones.Rows(n_Ind)("idTemporada")))
            dr("FechaUtc") = FechaIni & "T00:00:00"
            dr("idEstadio") = 0
            dr("nbEstadio") = ""
            dr("Ciudad") = ""
            dr("PaisIso") = ""
            dr("idPaisIso") = 0
            dr("Coordenadas") = ""
            dr("idDirecto") = "0"
            dr("idsTelevisiones") = ""
            dr("nbTelevisiones") = ""
            dr("CodigosDirecto") = ""


            dt.Rows.Add(dr)


            'Registro Fin de la competición
            dr = dt.NewRow()
            InicializarRow(dr)

            ' The end key differs from the start key only in its six-nines suffix, so the two rows
            ' for a competition never share an idAgenda.
            dr("idAgenda") = "IF" & String.Format("{0:00000}", m_dtCompeticiones.Rows(n_Ind)("idCompe")) & "999999"
            dr("idTipoEvento") = "2"
            dr("idDeporte") = m_dtCompeticiones.Rows(n_Ind)("idDeporte")
            dr("nbDeporte") = GetAliasDeporte(m_dtCompeticiones.Rows(n_Ind)("idDeporte"))
            dr("idCompe") = m_dtCompeticiones.Rows(n_Ind)("idCompe")
            dr("idCompeUnico") = m_dtCompeticiones.Rows(n_Ind)("idCompeUnico")
            dr("idCompeElvitra") = m_dtCompeticiones.Rows(n_Ind)("idCompeElvitra")
            dr("nbCompe") = GetAliasCompeticion(m_dtCompeticiones.Rows(n_Ind)("idCompeUnico"))
            dr("nbEvento") = "Fin de eventos con fecha de la  competición: " & GetAliasCompeticion(m_dtCompeticiones.Rows(n_Ind)("idCompeUnico"))

            dr("idCal") = 0
            dr("idCalElvitra") = 0
            dr("idLoc") = 0
            dr("nbEquipoLoc") = ""
            dr("abrEquipoLoc") = ""
            dr("idVis") = 0
            dr("nbEquipoVis") = ""
            dr("abrEquipoVis") = ""
            dr("Jornada") = 0
            dr("CodFase") = 0
            dr("nbFase") = ""
            dr("Grupo") = ""
            dr("idEstado") = 0
            dr("Fecha") = FechaFin
            dr("Temporada") = m_dtCompeticiones.Rows(n_Ind)("Temporada")
            dr("nbTemporada") = GetnbTemporada(Trim(m_dtCompeticiones.Rows(n_Ind)("idTemporada")))
            dr("FechaUtc") = FechaFin & "T00:00:00"
            dr("idEstadio") = 0
            dr("nbEstadio") = ""
            dr("Ciudad") = ""
            dr("PaisIso") = ""
            dr("idPaisIso") = 0
            dr("Coordenadas") = ""
            dr("idDirecto") = "0"
            dr("idsTelevisiones") = ""
            dr("nbTelevisiones") = ""
            dr("CodigosDirecto") = ""


            dt.Rows.Add(dr)

        Next

        ' Releases the query result once every competition has its pair of rows.
        m_dtCompeticiones = Nothing

    End Sub

End Module
