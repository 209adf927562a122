Imports System.Data.Odbc

''' <summary>
''' Rutinas del importador de resultados (001) que tambien usa este programa, con sus nombres de
''' aqui, y las que solo usa el importador de tenis.
''' </summary>
Module Mdl_Funciones_Tenis

    ' Estados de un partido o de un set de tenis (Calendario.idEstado).
    Public Enum End_Partido
        ''' <summary>
        ''' Values are the raw Calendario.idEstado numbers; 2 to 6 have no member here, so casting
        ''' one of them keeps the number with no name.
        ''' </summary>
        NoComenzado_0 = 0
        EnJuego_1 = 1
        Final_7 = 7
        Detenido_8 = 8
    End Enum

    ' Tipo de resultado que se guarda en Abandono y Servicio.
    Public Enum GanadorServicio
        ''' <summary>
        ''' Each member takes its number from a RESULTADO_ constant, so the stored Abandono/Servicio
        ''' value stays whatever those constants hold.
        ''' </summary>
        Retired_1 = RESULTADO_RETIRED
        Walkover_2 = RESULTADO_WALKOVER
        Defaulted_3 = RESULTADO_DEFAULTED
    End Enum

    Public Enum eModoTrabajo
        Local = 1
        XML_to_BBDD = 2
    End Enum

    ''' <summary>
    ''' URL, usuario y clave de OMO y las URI de cada feed (nodo Configuracion/OMO).
    ''' </summary>
    Public Sub OMO_Sacar_Configuracion()
        Dim XMLConfig As New Xml.XmlDocument
        Dim XMLNodesOMO As Xml.XmlNodeList
        Try
            ' RutaLocal leaves this path as is on Windows and maps it under the working directory
            ' elsewhere; if loading fails, strOMO keeps its earlier values.
            XMLConfig.Load(RutaLocal("C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml"))
        Catch ex As Exception
            WriteLog("ERROR AL CARGAR EL FICHERO DE CONFIGURACIÓN" & vbCr & vbCr & "C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml")
            Exit Sub
        End Try
        XMLNodesOMO = XMLConfig.SelectNodes("Configuracion/OMO")
        ' Every Configuracion/OMO node writes into the single strOMO, so with several nodes the
        ' last one's URL, user, password and URIs remain.
        For i As Short = 0 To XMLNodesOMO.Count - 1
            strOMO.OMO_URL = Trim(XMLNodesOMO.Item(i).SelectSingleNode("@URL").Value)
            strOMO.OMO_User = Trim(XMLNodesOMO.Item(i).SelectSingleNode("@USER").Value)
            strOMO.OMO_Password = Trim(XMLNodesOMO.Item(i).SelectSingleNode("@PWD").Value)
            For Each XmlNodeChild As Xml.XmlNode In XMLNodesOMO.Item(i).ChildNodes
                ' Child IDs other than COM, PAR, EQU, LAN and TGA are ignored, and a repeated ID
                ' overwrites the URI taken before it.
                Select Case Trim(XmlNodeChild.SelectSingleNode("@ID").Value)
                    Case "COM" : strOMO.OMO_COMPE = Trim(XmlNodeChild.SelectSingleNode("@URI").Value)
                    Case "PAR" : strOMO.OMO_PARTIDO = Trim(XmlNodeChild.SelectSingleNode("@URI").Value)
                    Case "EQU" : strOMO.OMO_EQUIPO = Trim(XmlNodeChild.SelectSingleNode("@URI").Value)
                    Case "LAN" : strOMO.OMO_IDIOMA = Trim(XmlNodeChild.SelectSingleNode("@URI").Value)
                    Case "TGA" : strOMO.OMO_TEAM_GAME = Trim(XmlNodeChild.SelectSingleNode("@URI").Value)
                End Select
            Next
        Next
    End Sub

    ''' <summary>
    ''' Servidor, cuenta y destinatarios del nodo de correo n (3 es ParametrosMail3).
    ''' </summary>
    Public Function Correo_Leer_Configuracion(ByVal iServidorMail As Short) As String
        ' 1 gives "ParametrosMail", 2 gives "ParametrosMailTelefonica", and any other number is
        ' appended to "ParametrosMail", so 3 gives "ParametrosMail3".
        Dim sNodo As String = If(iServidorMail = 1, "ParametrosMail", If(iServidorMail = 2, "ParametrosMailTelefonica", "ParametrosMail" & Trim(iServidorMail)))
        Dim XMLConfig As New Xml.XmlDocument
        Try
            XMLConfig.Load(RutaLocal("C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml"))
            ' Each of the four settings is only replaced when its node exists, so a missing node
            ' keeps the global's previous value.
            If XMLConfig.SelectNodes("Configuracion/" & sNodo & "/SmtpAdd").Count > 0 Then SMTP1 = XMLConfig.SelectNodes("Configuracion/" & sNodo & "/SmtpAdd").Item(0).InnerText
            If XMLConfig.SelectNodes("Configuracion/" & sNodo & "/Cuenta").Count > 0 Then cCuenta = XMLConfig.SelectNodes("Configuracion/" & sNodo & "/Cuenta").Item(0).InnerText
            If XMLConfig.SelectNodes("Configuracion/" & sNodo & "/Usuario").Count > 0 Then cUsuario = XMLConfig.SelectNodes("Configuracion/" & sNodo & "/Usuario").Item(0).InnerText
            If XMLConfig.SelectNodes("Configuracion/" & sNodo & "/Password").Count > 0 Then cPassword = XMLConfig.SelectNodes("Configuracion/" & sNodo & "/Password").Item(0).InnerText
            Dim XmlNode As Xml.XmlNodeList = XMLConfig.SelectNodes("Configuracion/" & sNodo & "/CORREOS/*")
            ' With no CORREOS children this becomes an empty array rather than Nothing, so
            ' GuardarComoCorreoTenis then builds an empty recipient list.
            ReDim strCorreosTenisTo(XmlNode.Count - 1)
            For i As Integer = 0 To XmlNode.Count - 1
                ' Only the exact text "TO" gives 1; any other TIPO, such as "CC", gives 2.
                strCorreosTenisTo(i).Tipo = If(Trim(XmlNode.Item(i).SelectSingleNode("@TIPO").Value) = "TO", 1, 2)
                strCorreosTenisTo(i).Add = Trim(XmlNode.Item(i).SelectSingleNode("@ADD").Value)
            Next
        Catch ex As Exception
            WriteLog("ERROR AL CARGAR EL FICHERO DE CONFIGURACIÓN" & vbCr & vbCr & "C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml err: " & ex.ToString)
        End Try
        ' The results are left in SMTP1, cCuenta, cUsuario, cPassword and strCorreosTenisTo; the
        ' returned string is always empty.
        Return ""
    End Function

    ''' <summary>
    ''' True cuando ninguna otra maquina tiene una fila reciente sFunc-MAQUINA en Seguridad.
    ''' </summary>
    Public Function CheckIfEmpiezoACurrar(ByVal odbcMysqlTmp As OdbcConnection, ByVal sFunc As String) As Boolean
        Dim iHoraActual As Integer = My.Computer.Clock.LocalTime.Hour
        ' The look-back window is 200 minutes when the local hour is 8 to 11 and 10 minutes
        ' otherwise, measured back from GMT; at 09:30 local, rows started in the last 200 minutes
        ' count.
        Dim dtYa As Date = DateAdd(DateInterval.Minute, -If(iHoraActual >= 8 And iHoraActual < 12, 200, 10), My.Computer.Clock.GmtTime)
        Dim objTblSeg As New DataTable
        Try
            Dim odbcDadSeg As New OdbcDataAdapter("SELECT * FROM Seguridad WHERE InicioCopia > ? AND FinCopia LIKE ?", odbcMysqlTmp)
            ' Sent as "yyyy-MM-ddTHH:mm:ss" text, so the comparison with InicioCopia works in date
            ' order because that format sorts like the dates themselves.
            odbcDadSeg.SelectCommand.Parameters.AddWithValue("@InicioCopia", dtYa.ToString("yyyy-MM-ddTHH:mm:ss"))
            ' The prefix match finds active rows "sFunc-MACHINE" but not "INAC-sFunc-MACHINE"
            ' rows, so a machine marked inactive does not block the others.
            odbcDadSeg.SelectCommand.Parameters.AddWithValue("@FinCopia", sFunc & "%")
            odbcDadSeg.Fill(objTblSeg)
            odbcDadSeg.Dispose()
        Catch ex As Exception
            WriteLog("CheckIfEmpiezoACurrar, ERR: " & ex.ToString)
            ' A failed query means the caller does not start work.
            Return False
        End Try
        ' Only the first row returned is checked; work goes ahead when there are no recent rows or
        ' that row carries this machine's name in upper case.
        If objTblSeg.Rows.Count > 0 AndAlso InStr(Trim(objTblSeg.Rows(0).Item("FinCopia")), UCase(My.Computer.Name)) = 0 Then
            WriteLog("CheckIfEmpiezoACurrar, Dejo de currar hay otro activo: " & Trim(objTblSeg.Rows(0).Item("FinCopia")))
            Return False
        End If
        Return True
    End Function

    ' UPDATE y, si no casa ninguna fila, INSERT en Seguridad.
    Private Sub ActualizarOInsertarSeguridad(ByVal odbcMysqlTmp As OdbcConnection, ByVal sFinCopiaNuevo As String, ByVal sInicioCopia As String, ByVal sWhere As String, ByVal ParamArray sFinCopiaWhere() As String)
        Try
            ' ODBC binds the ? markers by position, so the parameters must be added in the order
            ' FinCopia, InicioCopia, then the WHERE values.
            Dim odbcCommand As New OdbcCommand("UPDATE Seguridad SET FinCopia = ?, InicioCopia = ? WHERE " & sWhere, odbcMysqlTmp)
            odbcCommand.Parameters.AddWithValue("@FinCopia", sFinCopiaNuevo)
            odbcCommand.Parameters.AddWithValue("@InicioCopia", sInicioCopia)
            For Each sFinCopia As String In sFinCopiaWhere
                odbcCommand.Parameters.AddWithValue("@FinCopiaWhere", sFinCopia)
            Next
            ' Zero affected rows means no row has this key yet, so one is created with the same
            ' two values.
            If odbcCommand.ExecuteNonQuery = 0 Then
                odbcCommand = New OdbcCommand("INSERT INTO Seguridad (FinCopia, InicioCopia) VALUES (?,?)", odbcMysqlTmp)
                odbcCommand.Parameters.AddWithValue("@FinCopia", sFinCopiaNuevo)
                odbcCommand.Parameters.AddWithValue("@InicioCopia", sInicioCopia)
                odbcCommand.ExecuteNonQuery()
            End If
        Catch ex As Exception
            WriteLog("Seguridad " & sFinCopiaNuevo & ", ERR: " & ex.ToString)
        End Try
    End Sub

    Public Sub GrabarInactividadTenis(ByVal odbcMysqlTmp As OdbcConnection, ByVal sFunc As String)
        Dim sFinCopia As String = "INAC-" & sFunc & "-" & UCase(My.Computer.Name)
        ' With sFunc "TEN" on machine pc1, a row "TEN-PC1" or an existing "INAC-TEN-PC1" becomes
        ' "INAC-TEN-PC1" with a fresh GMT time, which hides it from CheckIfEmpiezoACurrar's prefix
        ' match.
        ActualizarOInsertarSeguridad(odbcMysqlTmp, sFinCopia, GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z"), "FinCopia = ? OR FinCopia = ?", sFinCopia, sFunc & "-" & UCase(My.Computer.Name))
    End Sub

    Public Sub EliminarInactividadTenis(ByVal odbcMysqlTmp As OdbcConnection, ByVal sFunc As String)
        Try
            Dim odbcCommand As New OdbcCommand("DELETE FROM Seguridad WHERE FinCopia = ?", odbcMysqlTmp)
            ' Removes only this machine's "INAC-" row for sFunc; the active row is written back by
            ' ActualizarActividadTenis.
            odbcCommand.Parameters.AddWithValue("@FinCopia", "INAC-" & sFunc & "-" & UCase(My.Computer.Name))
            odbcCommand.ExecuteNonQuery()
        Catch ex As Exception
            WriteLog("EliminarInactividad: Err = " & ex.ToString)
        End Try
    End Sub

    Public Sub ActualizarActividadTenis(ByVal odbcMysqlTmp As OdbcConnection, ByVal sFunc As String)
        ' Both sFunc and the machine name are upper-cased, and the WHERE compares UCASE(FinCopia),
        ' so an existing row matches whatever its stored case.
        Dim sCopia As String = UCase(sFunc & "-" & My.Computer.Name)
        ' Refreshing InicioCopia keeps this machine's row inside the window that other machines
        ' check in CheckIfEmpiezoACurrar.
        ActualizarOInsertarSeguridad(odbcMysqlTmp, sCopia, GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z"), "UCASE(FinCopia) = ?", sCopia)
    End Sub

    ''' <summary>
    ''' Version del programa en Seguridad, fila GEX-VERSION-MAQUINA.
    ''' </summary>
    Public Sub GrabarVersionProgrma(ByVal odbcMysqlTmp As OdbcConnection)
        Dim sFinCopia As String = "GEX-VERSION-" & UCase(My.Computer.Name)
        ' The version text goes into the InicioCopia column, so this row holds a version instead
        ' of a time.
        ActualizarOInsertarSeguridad(odbcMysqlTmp, sFinCopia, Version, "FinCopia = ?", sFinCopia)
    End Sub

    ''' <summary>
    ''' Pide un fichero en EnviosPendientes (Enviado = 0).
    ''' </summary>
    Sub Generar_Fichero_Para_Envio_Automatico(ByVal odbcMysqlTmp As OdbcConnection, ByVal idCompe As Integer, ByVal sSiglas As String, ByVal sParam As String)
        Try
            ' Each call adds a new row, so repeated calls queue the same request again; Enviado
            ' starts at 0 and FechaEnviado empty.
            Dim cmd As New OdbcCommand("INSERT INTO EnviosPendientes (idCompe, Siglas, Enviado, FechaPeticion, FechaEnviado) VALUES (?, ?, 0, ?, '')", odbcMysqlTmp)
            cmd.Parameters.AddWithValue("@idCompe", idCompe)
            cmd.Parameters.AddWithValue("@Siglas", If(sSiglas, ""))
            ' The first 10 characters of the machine name (or the whole name if shorter) are
            ' appended to the request date.
            cmd.Parameters.AddWithValue("@FechaPeticion", GetFechaHoy_yyyy_mm_dd_hh_mm_ss("") + Mid(My.Computer.Name, 1, 10))
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            WriteLog("Error: Generar_Fichero_Para_Envio_Automatico, err:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Pide el CMP de las competiciones de tenis en juego hoy que tienen servicio CMP.
    ''' </summary>
    Public Sub EnviarCMPTenis(ByVal odbcMysqlTmp As OdbcConnection)
        Dim dtCompeticiones As New DataTable
        Try
            ' A competition qualifies only if it has a match on today's date, a CMP service,
            ' idEstado 0 and a tennis sport id 12, 112 or 212; DISTINCT gives one request each.
            Dim dataAdapter As New OdbcDataAdapter("SELECT DISTINCT(idCompe) FROM Calendario WHERE Fecha = ? AND idCompe IN (SELECT DISTINCT(idCompe) FROM Servicios WHERE SiglasProducto = 'CMP') AND idCompe IN (SELECT idCompe FROM Competiciones WHERE idEstado = 0 AND idDeporte IN (12,112,212))", odbcMysqlTmp)
            dataAdapter.SelectCommand.Parameters.AddWithValue("@Fecha", My.Computer.Clock.LocalTime.ToString("yyyyMMdd"))
            dataAdapter.Fill(dtCompeticiones)
            For Each dr As DataRow In dtCompeticiones.Rows
                Generar_Fichero_Para_Envio_Automatico(odbcMysqlTmp, dr.Item("idCompe"), "CMP", "COM=" & Trim(dr.Item("idCompe")))
            Next
        Catch ex As Exception
            WriteLog("EnviarCMPTenis," & ex.ToString)
        End Try
        ' Runs after the Catch too, so the count logged is whatever rows were loaded before any
        ' error.
        WriteLog("EnviarCMPTenis: Fin. Nº de competiciones procesadas: " + Trim(dtCompeticiones.Rows.Count))
    End Sub

    ''' <summary>
    ''' Pide sSiglas para cada competicion de la lista "id1,id2,".
    ''' </summary>
    Public Sub GenerarCalendarios(ByVal odbcMysqlTmp As OdbcConnection, ByVal sListaCompeticiones As String, ByVal sSiglas As String)
        ' A trailing comma yields an empty last item, which fails IsNumeric and is skipped:
        ' "10,20," queues requests for 10 and 20 only.
        For Each sCompe As String In Split(sListaCompeticiones, ",")
            If IsNumeric(Trim(sCompe)) Then Generar_Fichero_Para_Envio_Automatico(odbcMysqlTmp, CInt(Trim(sCompe)), sSiglas, "COM=" & Trim(sCompe))
        Next
    End Sub

    ''' <summary>
    ''' Borra los datos de strCompe que salen de la base de datos; los del feed se quedan.
    ''' </summary>
    Public Sub Reset_StrCompe()
        strCompe.idCmpGeca = 0
        strCompe.Competicion = ""
        strCompe.nRondasStats = 0
        strCompe.nRondasGeca = 0
        strCompe.idDep = 0
    End Sub

    ''' <summary>
    ''' Aviso en Noticias por la conexion abierta del que llama, sin abrirla ni cerrarla.
    ''' </summary>
    Public Sub GuardarComoCorreoTenis(ByVal sTema As String, ByVal sTexto As String, ByVal TipoCorreo As Integer)
        ' Uses the module-level odbcMySQL, so that connection must already be open when this is
        ' called.
        Try
            Dim sCorreosTo As String = ""
            If strCorreosTenisTo IsNot Nothing Then
                For Each strCorreo As STR_MAIL In strCorreosTenisTo
                    ' Addresses are joined with commas and no leading comma, for example "a,b"; if
                    ' strCorreosTenisTo is Nothing the text starts with "####".
                    sCorreosTo = If(sCorreosTo = "", "", sCorreosTo & ",") & strCorreo.Add
                Next
            End If
            Dim cmd As New OdbcCommand("INSERT INTO Noticias (idSeccion, Noticia, idCompe, FechaCreacion, Prioridad) VALUES (?, ?, -1, ?, 1)", odbcMySQL)
            ' 0 selects NOTICIA_TIPO_CORREO; any other value is stored as the section itself.
            cmd.Parameters.AddWithValue("@idSeccion", If(TipoCorreo = 0, NOTICIA_TIPO_CORREO, TipoCorreo))
            ' Recipients, subject and body are joined with "####" into one text field.
            cmd.Parameters.AddWithValue("@Noticia", sCorreosTo & "####" & sTema & "####" & sTexto)
            cmd.Parameters.AddWithValue("@FechaCreacion", GetFechaHoy_yyyy_mm_dd_hh_mm_ss("Z"))
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            WriteLogTenis("GuardarComoCorreoTenis, ERR: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Avisa de los partidos de tenis en juego (idEstado 1) que no se han actualizado en una hora.
    ''' </summary>
    Public Sub ComprobarSiPartidosMuchoTiempoSinActualizarResultadosMySql(ByVal odbcMysqlTmp As OdbcConnection)
        Dim dtPartidos As New DataTable
        Try
            ' Picks tennis matches still in play (idEstado 1) whose FechaUTC, compared as text, is
            ' more than one hour before the current GMT time.
            Dim da As New OdbcDataAdapter("SELECT CAL.idCompe, CAL.nbLoc, CAL.nbVis FROM Calendario CAL, Competiciones COM WHERE CAL.idCompe = COM.idCompe AND COM.idDeporte IN (12,112,212) AND CAL.idEstado = 1 AND CAL.FechaUTC < ?", odbcMysqlTmp)
            da.SelectCommand.Parameters.AddWithValue("@FechaUTC", My.Computer.Clock.GmtTime.AddHours(-1).ToString("yyyy-MM-ddTHH:mm:ss"))
            da.Fill(dtPartidos)
            For Each dr As DataRow In dtPartidos.Rows
                ' One notice per stale match, written through odbcMySQL rather than the connection
                ' used for the query.
                GuardarComoCorreoTenis("Tenis Importer: partido sin actualizar", "Competicion " & Trim(dr.Item("idCompe")) & ": " & Trim(dr.Item("nbLoc")) & " - " & Trim(dr.Item("nbVis")), NOTICIA_TIPO_CORREO_TENIS)
            Next
        Catch ex As Exception
            WriteLogTenis("ComprobarSiPartidosMuchoTiempoSinActualizarResultadosMySql, ERR: " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Juegos de cada set del partido actual, "6-4 3-6 7-6".
    ''' </summary>
    Public Function ResultadoEnString() As String
        Dim sResultado As String = ""
        ' Only the first NSets sets are shown, and the UBound check skips set indexes the array
        ' does not have; with NSets 0 the result is empty.
        For q As Integer = 0 To strPartido.NSets - 1
            ' Trim removes the leading space left by the first set: sets 6-4 and 3-6 give "6-4
            ' 3-6".
            If q <= UBound(strSets) Then sResultado = Trim(sResultado & " " & Trim(strSets(q).M1) & "-" & Trim(strSets(q).M2))
        Next
        Return sResultado
    End Function

    ''' <summary>
    ''' Juegos de cada set guardados en la fila de Calendario (ResL1-5, ResV1-5).
    ''' </summary>
    Public Function GetResultadoAnt(ByVal dr As DataRow) As String
        Dim sResultado As String = ""
        For q As Integer = 1 To 5
            ' Sets 1 to 5 are read, and a set is skipped when either score is NULL: ResL1 6, ResV1
            ' 4 and ResL2 NULL give "6-4".
            If dr.Table.Columns.Contains("ResL" & q) AndAlso Not IsDBNull(dr.Item("ResL" & q)) AndAlso Not IsDBNull(dr.Item("ResV" & q)) Then sResultado = Trim(sResultado & " " & Trim(dr.Item("ResL" & q)) & "-" & Trim(dr.Item("ResV" & q)))
        Next
        Return sResultado
    End Function

End Module
