''' <summary>
''' Shared helpers for the importer: queuing mail notices in the database, loading feed and mail
''' settings from the XML configuration into global structures, a per-machine heartbeat kept in the
''' Seguridad table, old-file cleanup, date reformatting and process counting.
''' Correo_Leer_Configuracion fills strCorreosTo, which Enviarcorreo joins into a recipient list
''' when iModoTrabajo is 2. The Seguridad helpers share rows whose FinCopia holds a function name
''' and the upper-cased machine name. ActualizarActividad refreshes this machine's active row, and
''' CheckIfEmpiezoACurrar reads recent active rows to decide whether this machine may work.
''' GrabarInactividad rewrites the row with an INAC- prefix so the check no longer matches it, and
''' most failures are written to WriteLog rather than raised.
''' </summary>
Module Mdl_Funciones
    ''' <summary>
    ''' Queues a mail as a row in Noticias instead of sending it. Only iTipoMail = 3 and the
    ''' importer's alerts (NOTICIA_TIPO_CORREO_IMPORTER) do anything; any other value returns
    ''' without writing. Errors are logged and never raised to the caller.
    ''' </summary>
    Public Sub Enviarcorreo(ByVal odbcMySqlTmp As Odbc.OdbcConnection, ByVal szArchivo As String, _
                            ByVal sTema As String, ByVal sTexto As String, ByVal iTipoMail As Integer)
        Try
            If iTipoMail = 3 Or iTipoMail = NOTICIA_TIPO_CORREO_IMPORTER Then
                Dim szCorreoTo As String = ""

                '@@@ Esto lo he puesto para probar el tema del correo
                If iModoTrabajo = 2 Then
                    szCorreoTo = ""
                    ' Joins the Add field of every entry with commas and no trailing separator, so
                    ' entries x and y give "x,y". The Tipo field is not consulted, so every entry
                    ' becomes a recipient whether it is TO or not.
                    For iind As Integer = 0 To UBound(strCorreosTo)
                        If szCorreoTo = "" Then
                            szCorreoTo = szCorreoTo & strCorreosTo(iind).Add
                        Else
                            szCorreoTo = szCorreoTo & "," & strCorreosTo(iind).Add
                        End If
                    Next iind
                Else
                    szCorreoTo = "destinatario@correo.example"
                End If
                ' The stored notice packs recipients, subject and body into one field separated by
                ' "####", so with recipients "x,y", subject S and text T it starts
                ' "x,y####S####T". Whatever reads Noticias must split on that same marker.
                Dim sTexto2 As String = szCorreoTo & "####" & sTema & "####" & sTexto
                Try
                    ' Local time and machine name are appended after two blank lines so a reader
                    ' can tell when and where the notice was raised. A failure here is ignored and
                    ' the notice is still queued without them.
                    sTexto2 = sTexto2 & vbNewLine & vbNewLine & My.Computer.Clock.LocalTime.ToString() & vbNewLine & vbNewLine & My.Computer.Name
                Catch exc As Exception

                End Try
                ' The notice is filed under section 50000, with idCompe -1 and Prioridad 1, as the
                ' literal values in the INSERT below show.
                Dim Valor As Integer = 50000
                Dim sSql As String = "INSERT INTO Noticias ("
                sSql = sSql & "idSeccion"
                sSql = sSql & ",Noticia"
                sSql = sSql & ",idCompe"
                sSql = sSql & ",FechaCreacion"
                sSql = sSql & ",Prioridad"
                sSql = sSql & ") VALUES ("
                sSql = sSql & Trim(Valor)
                ' The text is concatenated into the SQL after passing through FormatMysqlText
                ' rather than being bound as a parameter.
                sSql = sSql & ",'" & FormatMysqlText(sTexto2) & "'"
                sSql = sSql & ",-1"
                sSql = sSql & ",'" & FormatMysqlText(GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z")) & "'"
                sSql = sSql & ",1"
                sSql = sSql & ")"

                Try
                    Dim odbcCommand As New Odbc.OdbcCommand(sSql, odbcMySqlTmp)
                    Dim iResultTmp As Integer
                    iResultTmp = odbcCommand.ExecuteNonQuery
                    odbcCommand = Nothing
                Catch ex As Exception
                    ' An insert failure is only logged, and the log includes the full SQL with the
                    ' message text.
                    WriteLog("GuardarComoCorreo, sql = " & sSql & ". ERR: " & ex.ToString)
                End Try
            End If
        Catch ex As Exception
            WriteLog("EnviarCorreo, ERR: " & ex.ToString)
        End Try

    End Sub
    Public Sub OMO_Sacar_Configuracion()
        Dim XMLConfig As New Xml.XmlDocument
        Dim XmlNode As Xml.XmlNodeList
        Dim XMLNodesOMO As Xml.XmlNodeList
        Dim XmlNodeChilds As Xml.XmlNodeList
        Try
            ' If the file cannot be loaded the sub exits early, leaving every strOMO, strSDAPI,
            ' StatsAccess and GsmAccess field exactly as it was before the call.
            XMLConfig.Load(RutaLocal("C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml"))
        Catch ex As Exception
            WriteLog("ERROR AL CARGAR EL FICHERO DE CONFIGURACIÓN" & vbCr & vbCr & "C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml")
            Exit Sub
        End Try
        'Conf OMO
        XMLNodesOMO = Nothing
        XMLNodesOMO = XMLConfig.SelectNodes("Configuracion/OMO")

        ' The OMO defaults are assigned only inside this loop. With no OMO node strOMO is left
        ' untouched, and with several nodes each pass resets and overwrites the same fields, so
        ' the last node wins.
        For i As Short = 0 To XMLNodesOMO.Count - 1
            strOMO.OMO_URL = "http://omo.akamai.elvitra.net"
            strOMO.OMO_User = "<omo-user>"
            strOMO.OMO_Password = "<omo-password>"

            ' Each attribute is read through SelectSingleNode(...).Value with no Nothing check. A
            ' missing URL, USER or PWD attribute therefore throws, and nothing in this sub catches
            ' it.
            strOMO.OMO_URL = Trim(XMLNodesOMO.Item(i).SelectSingleNode("@URL").Value)
            strOMO.OMO_User = Trim(XMLNodesOMO.Item(i).SelectSingleNode("@USER").Value)
            strOMO.OMO_Password = Trim(XMLNodesOMO.Item(i).SelectSingleNode("@PWD").Value)


            ' These defaults are path templates whose upper-case tokens (CCC, SSSS, TT, GGG, EE,
            ' LL, OMO_USER, OMO_PASSWORD) are placeholders for values substituted into the string
            ' later.
            strOMO.OMO_COMPE = "/competition.php?competition=CCC&amp;season_id=SSSS&amp;feed_type=TT&amp;user=OMO_USER&amp;psw=OMO_PASSWORD"
            strOMO.OMO_PARTIDO = "/?game_id=GGG&amp;feed_type=TT&amp;user=OMO_USER&amp;psw=OMO_PASSWORD"
            strOMO.OMO_EQUIPO = "/team_competition.php?season_id=SSSS&amp;team_id=EE&amp;competition=CCC&amp;feed_type=TT&amp;user=OMO_USER&amp;psw=OMO_PASSWORD"
            strOMO.OMO_IDIOMA = "/?game_id=GGG&amp;feed_type=F13&amp;language=LL&amp;user=OMO_USER&amp;psw=OMO_PASSWORD"
            strOMO.OMO_TEAM_GAME = "/team_game.php?game_id=GGG&amp;feed_type=TT&amp;team_id=EE&amp;user=OMO_USER&amp;psw=OMO_PASSWORD"
            XmlNodeChilds = XMLNodesOMO.Item(i).ChildNodes
            For j As Short = 0 To XmlNodeChilds.Count - 1
                ' Each child element is matched by its ID attribute, and only its URI replaces the
                ' matching default. Unknown IDs are skipped, and a child without an ID attribute
                ' throws.
                Select Case Trim(XmlNodeChilds.Item(j).SelectSingleNode("@ID").Value)
                    Case "COM"
                        strOMO.OMO_COMPE = Trim(XmlNodeChilds.Item(j).SelectSingleNode("@URI").Value)
                    Case "PAR"
                        strOMO.OMO_PARTIDO = Trim(XmlNodeChilds.Item(j).SelectSingleNode("@URI").Value)
                    Case "EQU"
                        strOMO.OMO_EQUIPO = Trim(XmlNodeChilds.Item(j).SelectSingleNode("@URI").Value)
                    Case "LAN"
                        strOMO.OMO_IDIOMA = Trim(XmlNodeChilds.Item(j).SelectSingleNode("@URI").Value)
                    Case "TGA"
                        strOMO.OMO_TEAM_GAME = Trim(XmlNodeChilds.Item(j).SelectSingleNode("@URI").Value)
                End Select
            Next
            XmlNodeChilds = Nothing
        Next
        XMLNodesOMO = Nothing
        'Conf SDAPI
        strSDAPI.SDAPI_URL_DEPORTE = "http://api.performfeeds.com/SPORT/tournamentcalendar/USUARIO?_rt=b"
        strSDAPI.SDAPI_URL_FIX = "http://api.performfeeds.com/SPORT/match/USUARIO/?tmcl=SDAPI_IDCOMPETICION&_rt=b&_fmt=xml&live=yes"
        strSDAPI.SDAPI_URL_CLF = "http://api.performfeeds.com/SPORT/standings/USUARIO/?tmcl=SDAPI_IDCOMPETICION&_rt=b&_fmt=xml"
        strSDAPI.SDAPI_User = "<sdapi-outlet-key>"
        XmlNode = XMLConfig.SelectNodes("Configuracion/SDAPI")
        If XmlNode.Count > 0 Then
            strSDAPI.SDAPI_User = Trim(XmlNode.Item(0).SelectSingleNode("@USER").Value)
            XmlNodeChilds = XmlNode.Item(0).ChildNodes
            For j As Short = 0 To XmlNodeChilds.Count - 1
                Select Case Trim(XmlNodeChilds.Item(j).SelectSingleNode("@ID").Value)
                    Case "FIX"
                        strSDAPI.SDAPI_URL_FIX = Trim(XmlNodeChilds.Item(j).SelectSingleNode("@URI").Value)
                    Case "DEP"
                        strSDAPI.SDAPI_URL_DEPORTE = Trim(XmlNodeChilds.Item(j).SelectSingleNode("@URI").Value)
                    Case "CLF"
                        strSDAPI.SDAPI_URL_CLF = Trim(XmlNodeChilds.Item(j).SelectSingleNode("@URI").Value)
                End Select
            Next
            XmlNodeChilds = Nothing
        End If
        XmlNode = Nothing
        'ACCESO A STATSPRO LIVE
        StatsAccess.url = "http://api.stats.com/v1/stats/DEPORTE/COMPE/?accept=xml&amp;api_key=STATSKEY&amp;sig=CRIPTOSECRET"
        StatsAccess.key = "<stats-api-key>"
        StatsAccess.secret = "<stats-secret>"
        XmlNode = XMLConfig.SelectNodes("Configuracion/STATS")
        If XmlNode.Count > 0 Then
            StatsAccess.url = Trim(XmlNode.Item(0).SelectSingleNode("@URL").Value)
            StatsAccess.key = Trim(XmlNode.Item(0).SelectSingleNode("@KEY").Value)
            StatsAccess.secret = Trim(XmlNode.Item(0).SelectSingleNode("@SECRET").Value)
        End If
        XmlNode = Nothing
        GsmAccess.user = "<gsm-user>"
        GsmAccess.key = "<gsm-key>"
        GsmAccess.urlCom = "http://api.core.optasports.com/DEPORTE_GSM/get_seasons?&authorized=yes&username=GSM_USER&authkey=GSM_PASSWORD"
        GsmAccess.urlPar = "http://api.core.optasports.com/DEPORTE_GSM/get_matches?id=SEASON_GSM&type=season&username=GSM_USER&authkey=GSM_PASSWORD"
        GsmAccess.urlRound = "http://api.core.optasports.com/DEPORTE_GSM/get_rounds?season_id=SEASON_GSM&username=GSM_USER&authkey=GSM_PASSWORD"
        XmlNode = XMLConfig.SelectNodes("Configuracion/GSM")
        If XmlNode.Count > 0 Then
            GsmAccess.user = Trim(XmlNode.Item(0).SelectSingleNode("@USER").Value)
            GsmAccess.key = Trim(XmlNode.Item(0).SelectSingleNode("@KEY").Value)
            XmlNodeChilds = XmlNode.Item(0).ChildNodes
            For j As Short = 0 To XmlNodeChilds.Count - 1
                Select Case Trim(XmlNodeChilds.Item(j).SelectSingleNode("@ID").Value)
                    Case "COM"
                        GsmAccess.urlCom = Trim(XmlNodeChilds.Item(j).SelectSingleNode("@URI").Value)
                    Case "PAR"
                        GsmAccess.urlPar = Trim(XmlNodeChilds.Item(j).SelectSingleNode("@URI").Value)
                    Case "ROUND"
                        GsmAccess.urlRound = Trim(XmlNodeChilds.Item(j).SelectSingleNode("@URI").Value)
                End Select
            Next
            XmlNodeChilds = Nothing
        End If
        XmlNode = Nothing

        XMLConfig = Nothing
    End Sub

    Public Function Correo_Leer_Configuracion(ByVal iServidorMail As Short) As String

        Dim sNodo As String = ""
        Dim sServidorActivo As String = ""

        Select Case iServidorMail
            Case 1
                sNodo = "ParametrosMail"
            Case 2
                sNodo = "ParametrosMailTelefonica"
            Case 3
                sNodo = "ParametrosMail3"
            Case Else
                ' Any other server number is appended to the node name, so 5 selects
                ' "ParametrosMail5". Trim turns the Short into its text form.
                sNodo = "ParametrosMail" & Trim(iServidorMail)
        End Select

        Dim XMLConfig As New Xml.XmlDocument
        Dim XmlNodeSMTPAdd As Xml.XmlNodeList
        Dim XmlNodeCuenta As Xml.XmlNodeList
        Dim XmlNodeUsuario As Xml.XmlNodeList
        Dim XmlNodePassword As Xml.XmlNodeList
        Dim XmlNode As Xml.XmlNodeList
        Try
            XMLConfig.Load(RutaLocal("C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml"))
        Catch ex As Exception
            WriteLog("ERROR AL CARGAR EL FICHERO DE CONFIGURACIÓN" & vbCr & vbCr & "C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml err: " & ex.ToString)
            GoTo SalirDeCorrero_Leer_Configuracion
        End Try

        ' Each mail setting overwrites its global (SMTP1, cCuenta, cUsuario, cPassword) only when
        ' the element exists. A missing element keeps whatever value the global held before the
        ' call.
        XmlNodeSMTPAdd = XMLConfig.SelectNodes("Configuracion/" & sNodo & "/SmtpAdd")
        If XmlNodeSMTPAdd.Count > 0 Then
            SMTP1 = XmlNodeSMTPAdd.Item(0).InnerText
        End If
        XmlNodeSMTPAdd = Nothing
        XmlNodeCuenta = XMLConfig.SelectNodes("Configuracion/" & sNodo & "/Cuenta")
        If XmlNodeCuenta.Count > 0 Then
            cCuenta = XmlNodeCuenta.Item(0).InnerText
        End If
        XmlNodeCuenta = Nothing
        XmlNodeUsuario = XMLConfig.SelectNodes("Configuracion/" & sNodo & "/Usuario")
        If XmlNodeUsuario.Count > 0 Then
            cUsuario = XmlNodeUsuario.Item(0).InnerText
        End If
        XmlNodeUsuario = Nothing
        XmlNodePassword = XMLConfig.SelectNodes("Configuracion/" & sNodo & "/Password")
        If XmlNodePassword.Count > 0 Then
            cPassword = XmlNodePassword.Item(0).InnerText
        End If
        Try
            XmlNode = XMLConfig.SelectNodes("Configuracion/" & sNodo & "/CORREOS/*")
            ' strCorreosTo is resized to the number of CORREOS children. With no children this is
            ' ReDim(-1), an empty array that Enviarcorreo's UBound loop then skips.
            ReDim strCorreosTo(XmlNode.Count - 1)
            For i = 0 To XmlNode.Count - 1
                ' A TIPO of exactly "TO" (after trimming) gives Tipo 1, and any other value gives
                ' 2. A child missing TIPO or ADD throws into the catch below, leaving the rest of
                ' the array unfilled.
                If Trim(XmlNode.Item(i).SelectSingleNode("@TIPO").Value) = "TO" Then
                    strCorreosTo(i).Tipo = 1
                Else
                    strCorreosTo(i).Tipo = 2
                End If
                strCorreosTo(i).Add = Trim(XmlNode.Item(i).SelectSingleNode("@ADD").Value)
            Next
            XmlNode = Nothing

        Catch ex As Exception
            WriteLog("CogerParametrosConfiguracion,Configuracion/ParametrosMail/CORREOS/*, Err: " & ex.ToString)
        End Try
        XmlNodePassword = Nothing
        XMLConfig = Nothing

SalirDeCorrero_Leer_Configuracion:

        ' sServidorActivo is never assigned after its declaration, so every path, including a
        ' failed load, returns its initial value. Callers get their results through the globals
        ' instead.
        Return sServidorActivo

    End Function



    Public Function CheckIfEmpiezoACurrar(ByVal odbcMysqlTmp As Odbc.OdbcConnection, ByVal sFunc As String) As Boolean
        Dim sPCActual As String = My.Computer.Name
        Dim iHoraActual As Integer = My.Computer.Clock.LocalTime.Hour
        Dim iMinutos As Integer = 0
        CheckIfEmpiezoACurrar = False

        Dim dtYa As Date

        Dim sSqlSeg As String
        Dim odbcDadSeg As Odbc.OdbcDataAdapter
        Dim objTblSeg As DataTable
        ' From 08:00 to 11:59 local time the look-back window is 200 minutes; at every other hour
        ' it is 10 minutes. A row refreshed within that window counts as another machine still
        ' being active.
        If iHoraActual >= 8 And iHoraActual < 12 Then
            iMinutos = 200
        Else
            iMinutos = 10
        End If
        ' The cutoff is measured from GMT, not local time, and is formatted as
        ' yyyy-MM-ddTHH:mm:ss. For example, 08:30 GMT during the 200-minute window gives a cutoff
        ' of 05:10 on the same day.
        dtYa = DateAdd(DateInterval.Minute, -iMinutos, My.Computer.Clock.GmtTime)

        Dim sFechaAhora_SS As String = String.Format("{0:0000}", dtYa.Year) & "-" & String.Format("{0:00}", dtYa.Month) & "-" & String.Format("{0:00}", dtYa.Day)

        sFechaAhora_SS = sFechaAhora_SS & "T" & String.Format("{0:00}", dtYa.Hour) & ":" & String.Format("{0:00}", dtYa.Minute) & ":" & String.Format("{0:00}", dtYa.Second)


        ' The LIKE pattern is sFunc followed by "%". It matches the active rows written by
        ' ActualizarActividad (sFunc-MACHINE) but not the INAC- rows from GrabarInactividad, which
        ' start with a different prefix. Newest first means row 0 is the latest heartbeat.
        sSqlSeg = "SELECT * FROM Seguridad WHERE InicioCopia > ? AND FinCopia LIKE ? ORDER BY InicioCopia DESC"

        objTblSeg = New DataTable
        Try
            odbcDadSeg = New Odbc.OdbcDataAdapter(sSqlSeg, odbcMysqlTmp)
            ' ODBC binds "?" markers by position, so the names given here are ignored. These two
            ' parameters must stay in the order of the markers in the SQL.
            odbcDadSeg.SelectCommand.Parameters.AddWithValue("@InicioCopia", sFechaAhora_SS)
            odbcDadSeg.SelectCommand.Parameters.AddWithValue("@FinCopia", sFunc & "%")
            odbcDadSeg.Fill(objTblSeg)
            odbcDadSeg.Dispose()
        Catch ex As Exception
            WriteLog("CheckIfEmpiezoACurrar: SQL sentence " & sSqlSeg & ". ERR: " & ex.ToString)
            ' A failed query returns False, so this machine does not start work when the check
            ' cannot be made.
            CheckIfEmpiezoACurrar = False
            GoTo End_Function
        End Try
        odbcDadSeg = Nothing

        If objTblSeg.Rows.Count > 0 Then
            ' The newest recent row decides the result. If its FinCopia contains this machine's
            ' upper-cased name, this machine is the active one and continues; otherwise another
            ' machine holds the work.
            If InStr(Trim(objTblSeg.Rows(0).Item("FinCopia")), UCase(sPCActual)) > 0 Then
                CheckIfEmpiezoACurrar = True
            Else
                WriteLog("CheckIfEmpiezoACurrar, Dejo de currar hay otro activo: " & Trim(objTblSeg.Rows(0).Item("FinCopia")))
                CheckIfEmpiezoACurrar = False
            End If
        Else
            ' No recent active row for this function means no machine is working it, so this
            ' machine may start.
            CheckIfEmpiezoACurrar = True
        End If
        objTblSeg = Nothing
End_Function:

    End Function


    Public Sub GrabarInactividad(ByVal odbcMysqlTmp As Odbc.OdbcConnection, ByVal sFunc As String)
        Dim sMaquina As String = My.Computer.Name
        Dim sql As String
        Dim result As Integer
        Dim strFechaAhora_SS As String
        Dim sFinCopia As String

        WriteLog("GrabarInactividad, inicio (" & sFunc & ")")

        strFechaAhora_SS = String.Format("{0:0000}", My.Computer.Clock.GmtTime.Year) & "-" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Month) & "-" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Day)

        strFechaAhora_SS = strFechaAhora_SS & "T" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Hour) & ":" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Minute) & ":" & String.Format("{0:00}", My.Computer.Clock.GmtTime.Second)

        ' The marker is "INAC-" + function + "-" + upper-cased machine name, the same text
        ' EliminarInactividad deletes.
        sFinCopia = "INAC-" & sFunc & "-" & UCase(sMaquina)
        sql = "UPDATE Seguridad SET FinCopia = ?, InicioCopia = ?"
        ' The update matches either this machine's existing INAC row or its active row
        ' (function-MACHINE). An active heartbeat is thereby converted into an inactive one and
        ' drops out of CheckIfEmpiezoACurrar's LIKE search.
        sql = sql & " WHERE  FinCopia = ?  OR FinCopia = ?"

        Dim odbcCommand As New Odbc.OdbcCommand(sql, odbcMysqlTmp)
        ' Parameters are positional: marker, timestamp, then the two WHERE values, matching the
        ' order of the "?" markers in the SQL.
        odbcCommand.Parameters.AddWithValue("@FinCopia", sFinCopia)
        odbcCommand.Parameters.AddWithValue("@InicioCopia", strFechaAhora_SS)
        odbcCommand.Parameters.AddWithValue("@FinCopiaInac", sFinCopia)
        odbcCommand.Parameters.AddWithValue("@FinCopiaActiva", sFunc & "-" & UCase(sMaquina))
        Try
            result = odbcCommand.ExecuteNonQuery
            ' An insert happens only when the update touched no row. If the update itself throws,
            ' the outer catch logs the error and no insert is tried.
            If result = 0 Then
                odbcCommand = Nothing
                sql = "INSERT INTO Seguridad (FinCopia, InicioCopia) VALUES (?,?)"
                odbcCommand = New Odbc.OdbcCommand(sql, odbcMysqlTmp)
                odbcCommand.Parameters.AddWithValue("@FinCopia", sFinCopia)
                odbcCommand.Parameters.AddWithValue("@InicioCopia", strFechaAhora_SS)
                Try
                    result = odbcCommand.ExecuteNonQuery
                Catch ex As Exception
                    WriteLog("GrabarInactividad: Err = " & ex.ToString)
                End Try
            End If
        Catch ex As Exception
            WriteLog("GrabarInactividad: Err = " & ex.ToString)
        End Try

        odbcCommand = Nothing

    End Sub

    Public Sub EliminarInactividad(ByVal odbcMysqlTmp As Odbc.OdbcConnection, ByVal sFunc As String)
        Dim sMaquina As String = My.Computer.Name
        Dim sql As String
        Dim result As Integer
        Dim sFinCopia As String


        ' Removes only the INAC row written by GrabarInactividad for this function and machine,
        ' and leaves any active row in place.
        sFinCopia = "INAC-" & sFunc & "-" & UCase(sMaquina)
        sql = "DELETE FROM Seguridad WHERE FinCopia = ?"

        Dim odbcCommand As New Odbc.OdbcCommand(sql, odbcMysqlTmp)
        odbcCommand.Parameters.AddWithValue("@FinCopia", sFinCopia)
        Try
            result = odbcCommand.ExecuteNonQuery
        Catch ex As Exception
            WriteLog("EliminarInactividad: Err = " & ex.ToString)
        End Try

        odbcCommand = Nothing

    End Sub


    Public Sub EliminarParado(ByVal odbcMysqlTmp As Odbc.OdbcConnection, ByVal sFunc As String)
        Dim sMaquina As String = My.Computer.Name
        Dim sql As String
        Dim result As Integer
        Dim sFinCopia As String


        ' Targets a row with a "PARADO-" prefix, which nothing in this module writes; the match is
        ' otherwise built the same way as the INAC marker.
        sFinCopia = "PARADO-" & sFunc & "-" & UCase(sMaquina)
        sql = "DELETE FROM Seguridad WHERE FinCopia = ?"

        Dim odbcCommand As New Odbc.OdbcCommand(sql, odbcMysqlTmp)
        odbcCommand.Parameters.AddWithValue("@FinCopia", sFinCopia)
        Try
            result = odbcCommand.ExecuteNonQuery
        Catch ex As Exception
            WriteLog("EliminarParado: Err = " & ex.ToString)
        End Try

        odbcCommand = Nothing

    End Sub

    Public Sub ActualizarActividad(ByVal odbcMysqlTmp As Odbc.OdbcConnection, ByVal sFunc As String)
        Dim sql As String
        Dim result As Integer
        Try

            Dim strFechaAhora_SS As String

            strFechaAhora_SS = GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z")
            Dim sMaquina As String = My.Computer.Name
            ' The key is function + "-" + upper-cased machine name, for example "IMP-SRV1" for
            ' function IMP on machine srv1. CheckIfEmpiezoACurrar later looks for this name inside
            ' FinCopia.
            Dim sCopia As String = sFunc & "-" & UCase(sMaquina)

            sql = "UPDATE Seguridad SET InicioCopia = ?"
            ' Both sides are upper-cased, so the update matches regardless of how the stored
            ' FinCopia is cased.
            sql = sql & " WHERE UCASE(FinCopia) = ?"

            Dim odbcCommand As New Odbc.OdbcCommand(sql, odbcMysqlTmp)
            odbcCommand.Parameters.AddWithValue("@InicioCopia", strFechaAhora_SS)
            odbcCommand.Parameters.AddWithValue("@FinCopia", UCase(sCopia))
            Try
                result = odbcCommand.ExecuteNonQuery

            Catch ex As Exception
                WriteLog(ex.ToString)
                ' An update error is treated like "no row updated", so the code below falls
                ' through to an insert attempt.
                result = 0
            End Try
            odbcCommand = Nothing

            ' Update-then-insert keeps one heartbeat row per function and machine, as long as the
            ' update matches. The inserted FinCopia is sCopia as built above.
            If result = 0 Then
                sql = "INSERT INTO Seguridad (InicioCopia, FinCopia) VALUES (?,?)"
                odbcCommand = New Odbc.OdbcCommand(sql, odbcMysqlTmp)
                odbcCommand.Parameters.AddWithValue("@InicioCopia", strFechaAhora_SS)
                odbcCommand.Parameters.AddWithValue("@FinCopia", sCopia)
                Try
                    result = odbcCommand.ExecuteNonQuery
                Catch ex As Exception
                    WriteLog(ex.ToString)
                End Try
                odbcCommand = Nothing
            End If

        Catch ex As Exception
            WriteLog(" ActualizarActividad, ERR: " & ex.ToString)
        End Try

    End Sub

    Public Sub EliminarArchivosAntiguos()
        'Reimportar resultados
        Dim sDirectorio As String = "\Drasara\Importar\"
        ' Each directory is handed to BorrarRecorriendoDirectorios with the same argument 20.
        ' Paths without a drive letter resolve against the root of the current drive.
        BorrarRecorriendoDirectorios(sDirectorio, 20)
        'Log
        sDirectorio = "c:\drasara\log"
        BorrarRecorriendoDirectorios(sDirectorio, 20)
        'Perform
        sDirectorio = "\Drasara\Perform\"
        BorrarRecorriendoDirectorios(sDirectorio, 20)
        'Stats
        sDirectorio = "\Drasara\Stats\"
        BorrarRecorriendoDirectorios(sDirectorio, 20)
    End Sub

    Public Function Formatear_Fechas(ByVal sFechaOrigen As String, ByVal sFormatOrigen As String, ByVal sFormatDestino As String) As String
        Dim sDia As String = ""
        Dim sMes As String = ""
        Dim sAño As String = ""

        Dim sFechaRet As String = ""
        Dim sFechaAux As String

        If sFechaOrigen = "" Then
            Formatear_Fechas = ""
            Exit Function
        End If

        'Pasar a AMD
        sFechaAux = sFechaOrigen
        ' Both the date and the format have "/" and "." turned into "-", so "A/M/D" and "A.M.D"
        ' fall into the "A-M-D" case below. The undelimited "AMD" and "DMA" formats expect
        ' fixed-width digits.
        sFechaAux = Replace(sFechaAux, "/", "-")
        sFechaAux = Replace(sFechaAux, ".", "-")
        Dim sFormatOrigenAux As String = sFormatOrigen
        sFormatOrigenAux = Replace(sFormatOrigenAux, "/", "-")
        sFormatOrigenAux = Replace(sFormatOrigenAux, ".", "-")

        Select Case sFormatOrigenAux
            Case "AMD"
                ' AMD reads fixed positions: year from 1-4, month from 5-6 and day from 7-8. DMA
                ' instead reads day from 1-2, month from 3-4 and year from 5-8. An unrecognised
                ' source format leaves all three parts empty.
                sDia = Mid(sFechaAux, 7, 2)
                sMes = Mid(sFechaAux, 5, 2)
                sAño = Mid(sFechaAux, 1, 4)
            Case "DMA"
                sDia = Mid(sFechaAux, 1, 2)
                sMes = Mid(sFechaAux, 3, 2)
                sAño = Mid(sFechaAux, 5, 4)
            Case "A-M-D"
                Dim arFechaTmp() As String
                arFechaTmp = Split(sFechaAux, "-")
                ' The split parts are strings, and the numeric format specifier has no effect on a
                ' String argument, so each part is passed through as it is. A one-digit part stays
                ' one digit.
                sDia = String.Format("{0:00}", arFechaTmp(2))
                sMes = String.Format("{0:00}", arFechaTmp(1))
                sAño = String.Format("{0:0000}", arFechaTmp(0))
            Case "D-M-A"
                Dim arFechaTmp() As String
                arFechaTmp = Split(sFechaAux, "-")
                sDia = String.Format("{0:00}", arFechaTmp(0))
                sMes = String.Format("{0:00}", arFechaTmp(1))
                sAño = String.Format("{0:0000}", arFechaTmp(2))
        End Select

        'Pasar de AMD al formato destino
        Select Case sFormatDestino
            Case "AMD", "A-M-D", "A/M/D", "A.M.D"
                sFechaRet = sAño & "-" & sMes & "-" & sDia
            Case "DMA", "D-M-A", "D/M/A", "D.M.A"
                sFechaRet = sDia & "-" & sMes & "-" & sAño
        End Select

        'Pasar delimitadores
        Select Case sFormatDestino
            Case "AMD", "DMA"
                sFechaRet = Replace(sFechaRet, "-", "")
            Case "A/M/D", "D/M/A"
                sFechaRet = Replace(sFechaRet, "-", "/")
            Case "A.M.D", "D.M.A"
                sFechaRet = Replace(sFechaRet, "-", ".")
        End Select


        Formatear_Fechas = sFechaRet

    End Function

    Public Function Comprobar_Proceso_Ejecutandose(ByVal sProceso As String) As Integer


        Try

            Comprobar_Proceso_Ejecutandose = -1
            Dim HowManyPhotoshop As Short

            Dim proc As Process
            Dim procName As String

            HowManyPhotoshop = 0
            ' Counts every running process whose name, compared in upper case, equals the
            ' requested name. The result is the count, so zero means not running.
            For Each proc In Process.GetProcesses
                If Not proc Is Nothing Then
                    procName = UCase(proc.ProcessName)

                    If procName = UCase(sProceso) OrElse procName = UCase(sProceso) & ".exe" Then
                        HowManyPhotoshop += 1
                    End If
                End If
            Next
            Comprobar_Proceso_Ejecutandose = HowManyPhotoshop
        Catch ex As Exception
            ' Any failure while listing processes is reported as 0, the same value as "not
            ' running".
            Comprobar_Proceso_Ejecutandose = 0
        End Try


    End Function

End Module
