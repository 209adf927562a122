''' <summary>
''' Loads runtime settings into shared globals from two sources. An XML configuration file supplies
''' the mail server parameters and the unattended-mode recipient list, and a database table supplies
''' the work mode, loop time, trace level and retry limit. LeerConfiguracionBaseDeDatos fetches the
''' table rows and passes them to CogerParametros, which applies them and logs the resulting values.
''' The mail readers clear their target globals first, so on any failure the caller sees empty
''' values rather than earlier ones. Errors are logged with WriteLog instead of being raised.
''' </summary>
Module Mdl_Configuracion

    ''' <summary>
    ''' Fills param_Correo with the host, account, user and password for the chosen mail server and
    ''' always returns an empty string, so callers must read param_Correo instead of the return
    ''' value.
    ''' </summary>
    Public Function Correo_Leer_Configuracion(ByVal iServidorMail As Short) As String
        Dim sNodoServidor As String = ""
        param_Correo.sHost = ""
        param_Correo.sCuenta = ""
        param_Correo.sUsuario = ""
        param_Correo.sPassword = ""
        Correo_Leer_Configuracion = ""

        Try
            ' Servers 1 to 4 map to fixed node names; any other number is appended to the base
            ' name, so 7 selects ParametrosMail7.
            Select Case iServidorMail
                Case 1
                    sNodoServidor = "ParametrosMail"
                Case 2
                    sNodoServidor = "ParametrosMailTelefonica"
                Case 3
                    sNodoServidor = "ParametrosMail3"
                Case 4
                    sNodoServidor = "OE_TRS_ServidorCorreo"
                Case Else
                    sNodoServidor = "ParametrosMail" & Trim(CStr(iServidorMail))
            End Select


            Dim xmlDocRes = New Xml.XmlDocument()
            Try
                xmlDocRes.Load(RutaLocal("C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml"))

            Catch exc As Exception
                Call WriteLog("Correo_Leer_Configuracion, ERROR AL CARGAR EL FICHERO DE CONFIGURACIÓN" & vbCr & vbCr & "C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml. Err: " & exc.ToString, 0)
                ' Leaving here keeps all four param_Correo fields empty.
                Exit Function
            End Try


            ' Each field takes the text of the first matching node under Configuracion/<server
            ' node>; a missing node leaves that field empty.
            Dim xmlNodeList1 As Xml.XmlNodeList = xmlDocRes.SelectNodes("Configuracion/" & sNodoServidor & "/SmtpAdd")
            If xmlNodeList1.Count > 0 Then
                param_Correo.sHost = xmlNodeList1.Item(0).InnerText
            End If

            xmlNodeList1 = Nothing
            xmlNodeList1 = xmlDocRes.SelectNodes("Configuracion/" & sNodoServidor & "/Cuenta")
            If xmlNodeList1.Count > 0 Then
                param_Correo.sCuenta = xmlNodeList1.Item(0).InnerText
            End If

            xmlNodeList1 = Nothing
            xmlNodeList1 = xmlDocRes.SelectNodes("Configuracion/" & sNodoServidor & "/Usuario")
            If xmlNodeList1.Count > 0 Then
                param_Correo.sUsuario = xmlNodeList1.Item(0).InnerText
            End If

            xmlNodeList1 = Nothing
            xmlNodeList1 = xmlDocRes.SelectNodes("Configuracion/" & sNodoServidor & "/Password")
            If xmlNodeList1.Count > 0 Then
                param_Correo.sPassword = xmlNodeList1.Item(0).InnerText
            End If


            xmlNodeList1 = Nothing
            xmlDocRes = Nothing

        Catch exc As Exception
            Call WriteLog("Correo_Leer_Configuracion, ERROR AL CARGANDO CONFIGURACIÓN" & vbCr & vbCr & "C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml. Err: " & exc.ToString, 0)
        End Try

    End Function

    ''' <summary>
    ''' Builds ListaDireccionesCorreo as a comma-separated list of the trimmed ADD attributes of
    ''' every MAIL node; for example, nodes holding ' a ' and 'b' give 'a,b'. If the file does not
    ''' exist, the list stays empty.
    ''' </summary>
    Public Sub Correo_ListaUsuariosReceptoresTrsDesatendido()
        Dim xmlDocDest As Xml.XmlDocument
        Dim xmlNodeList1 As Xml.XmlNodeList
        Dim i As Short

        ListaDireccionesCorreo = ""

        If My.Computer.FileSystem.FileExists(RutaLocal("C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml")) = True Then
            xmlDocDest = New Xml.XmlDocument()
            Try
                xmlDocDest.Load(RutaLocal("C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml"))
            Catch exc As Exception
                Call WriteLog("Correo_ListaUsuariosReceptoresTrsDesatendido,Correo_ListaUsuariosReceptoresTrsDesatendido, ERROR AL CARGAR EL FICHERO DE CONFIGURACIÓN" & vbCr & vbCr & "C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml. Err: " & exc.ToString, 0)
                Exit Sub
            End Try

            Try
                xmlNodeList1 = xmlDocDest.SelectNodes("Configuracion/OE_TRS_CorreosModoDesatendido/MAIL")
                If xmlNodeList1.Count > 0 Then
                    For i = 0 To xmlNodeList1.Count - 1
                        If ListaDireccionesCorreo = "" Then
                            ' A MAIL node without an ADD attribute makes SelectSingleNode return
                            ' Nothing, so .Value throws; the handler logs it, and the list keeps
                            ' the addresses gathered before that node.
                            ListaDireccionesCorreo = Trim(xmlNodeList1.Item(i).SelectSingleNode("@ADD").Value)
                        Else
                            ListaDireccionesCorreo = ListaDireccionesCorreo & "," & Trim(xmlNodeList1.Item(i).SelectSingleNode("@ADD").Value)
                        End If
                    Next

                    xmlNodeList1 = Nothing
                End If
            Catch exc As Exception
                Call WriteLog("Correo_ListaUsuariosReceptoresTrsDesatendido,Error leyendo el fichero de configuración C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml. Error: " & exc.ToString, 0)
            End Try

            xmlDocDest = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Reads transmitter parameters from the ServidorMySql table through the given open connection.
    ''' Returns False only when the query fails, and True even when no rows match, in which case the
    ''' current globals are left as they are.
    ''' </summary>
    Public Function LeerConfiguracionBaseDeDatos(ByVal odbcMySqlTmp As Odbc.OdbcConnection) As Boolean
        Dim dtParam As DataTable
        Dim sMaquina As String
        Dim adMySQL As Odbc.OdbcDataAdapter
        Dim strSql As String

        LeerConfiguracionBaseDeDatos = False

        sMaquina = Leer_Nombre_Maquina()

        strSql = "SELECT `host` as nbMachine, `user` as paramName, `option` as paramValue, IFNULL(`port`, '') as commandLineParam FROM ServidorMySql"
        ' The ? placeholder is an ODBC positional parameter bound to the upper-cased machine name,
        ' so both the rows for this machine and the shared GENERIC rows are returned. With no
        ' ORDER BY, when both set the same parameter, the row applied last wins.
        strSql = strSql & " WHERE UCASE(`host`) IN ('GENERIC',?)"
        strSql = strSql & " AND `password` ='OE_TRANSMISOR_PARAM'"

        dtParam = New DataTable()

        Try
            adMySQL = New Odbc.OdbcDataAdapter(strSql, odbcMySqlTmp)
            adMySQL.SelectCommand.Parameters.AddWithValue("host", If(UCase(sMaquina), ""))
            adMySQL.Fill(dtParam)
            adMySQL.Dispose()
        Catch exc As Exception
            Call WriteLog("LeerConfiguracionBaseDeDatos: SQL sentence " & strSql & ". ERR: " & exc.ToString, 0)
            LeerConfiguracionBaseDeDatos = False
            Exit Function
        End Try
        adMySQL = Nothing

        If dtParam.Rows.Count > 0 Then
            Call CogerParametros(dtParam)
            dtParam = Nothing
        End If

        LeerConfiguracionBaseDeDatos = True

    End Function

    ''' <summary>
    ''' Applies each row by its upper-cased paramName and ignores unknown names; a non-numeric value
    ''' leaves the previous setting in place. The summary log is written even when no row matched
    ''' and shows the values currently held.
    ''' </summary>
    Public Sub CogerParametros(dt As DataTable)
        Dim x As Short
        Dim sMsg As String

        Try
            For x = 0 To dt.Rows.Count - 1
                Select Case UCase(dt.Rows(x).Item("paramName"))
                    Case "MODO_TRABAJO"
                        ' Only the exact text MODO_LOCAL, after trimming, selects mode 1; any
                        ' other value, including lower case, selects mode 2.
                        If Trim(dt.Rows(x).Item("paramValue")) = "MODO_LOCAL" Then
                            iModoTrabajo = 1
                        Else
                            iModoTrabajo = 2
                        End If
                    Case "TIEMPO_BUCLE"
                        If IsNumeric(Trim(dt.Rows(x).Item("paramValue"))) = True Then
                            ' The table holds seconds and the global is in milliseconds, so a
                            ' value of 5 becomes 5000.
                            TiempoBucle = CInt(Trim(dt.Rows(x).Item("paramValue"))) * 1000
                        End If
                    Case "TRACE_LEVEL"
                        If IsNumeric(Trim(dt.Rows(x).Item("paramValue"))) = True Then
                            TraceLevel = CInt(Trim(dt.Rows(x).Item("paramValue")))
                        End If
                    Case "MAX_REINTENTOS"
                        If IsNumeric(Trim(dt.Rows(x).Item("paramValue"))) = True Then
                            NumMaxReintentos = CInt(Trim(dt.Rows(x).Item("paramValue")))
                        End If
                End Select
            Next

            sMsg = "Cambios en los Parametros: "

            If iModoTrabajo = 1 Then
                sMsg = sMsg & vbLf & vbCr & "MODO_TRABAJO = MODO_TRABAJO_EN_LOCAL "
            Else
                sMsg = sMsg & vbLf & vbCr & "MODO_TRABAJO = MODO_TRABAJO_EN_SERVIDOR "
            End If
            sMsg = sMsg & vbLf & vbCr & "NumMaxReintentos =" & Trim(CStr(NumMaxReintentos))
            sMsg = sMsg & vbLf & vbCr & "TraceLevel = " & Trim(CStr(TraceLevel))
            sMsg = sMsg & vbLf & vbCr & "TiempoBucle = " & Trim(CStr(TiempoBucle))


            Call WriteLog("Cambio parametros OE_TRANSMISOR_64." & sMsg, 0)

        Catch exc As Exception
            Call WriteLog("CogerParametros, ERR: " & exc.ToString, 0)
        End Try
    End Sub

End Module
