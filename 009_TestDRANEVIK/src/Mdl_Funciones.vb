''' <summary>
''' Produces data files through a DRANEVIK generator and queues a finished file for sending through
''' the MySQL ODBC connection. EnviarTodoElciclismo creates the shared GeneradorXml, reads
''' competition and round lists from the database, and asks the generator for CAL, CMP, CSF and DCO
''' outputs with query strings such as COM=id&amp;FAS=0&amp;JOR=n. Sacar_Todas_Las_Jornadas reuses
''' that generator for a numbered range of rounds. SalvarFicheroAEnviar reads a file as text with
''' GetFileInString3, stores it in Envios_Ficheros and adds a row to Envios_Resultados named by a
''' time stamp. Every database call uses odbcMySQL and iModoTrabajo from Mdl_Globales, so those must
''' be set before these routines run.
''' </summary>
Module Mdl_Funciones
    ''' <summary>
    ''' Describes one outgoing file; SalvarFicheroAEnviar fills it and turns its identifier and name
    ''' fields into the quoted key stored with the queued row.
    ''' </summary>
    Structure STR_DATOS_ENVIO
        Dim Archivo As String
        Dim ArchivoCopia As String
        Dim nbServicio As String
        Dim SiglasServicio As String
        Dim SiglasServicioEnHeader As String
        Dim idCompe As Integer
        Dim idLoc As Integer
        Dim idVis As Integer
        Dim idTabla As Integer
        Dim idCompeUnico As Integer
        Dim idTemp As Integer
        Dim idDep As Short
        Dim FG As String
        Dim FN As String
        Dim ClaveArchivo As String
        Dim ValdeGameId As String
        Dim ValdeMatchDay As String

    End Structure
    ''' <summary>
    ''' Created only inside EnviarTodoElciclismo, so Sacar_Todas_Las_Jornadas needs that routine to
    ''' have run first or its call finds Nothing.
    ''' </summary>
    Private GeneradorXml As DRANEVIK.DRANEVIK
    Private GeneradorClf As PELTEVEX.PELTEVEX
    ''' <summary>
    ''' Module-wide, so values written by one call stay for later readers; idTemp is never assigned
    ''' in this module and keeps its previous value, zero by default.
    ''' </summary>
    Public strDatosEnvio As STR_DATOS_ENVIO
    ' ID Cliente
    Public ID_CLIENTE_TRANSMISOR As Integer = 1000

    ''' <summary>
    ''' Runs in two phases: generator outputs for each competition with idDeporte 9 and idEstado 0
    ''' and their rounds, then DCO outputs for each round of competition 90037. A failed query shows
    ''' the exception and returns, so an error in the first query also skips the second phase.
    ''' </summary>
    Public Sub EnviarTodoElciclismo()

        GeneradorXml = New DRANEVIK.DRANEVIK

        Dim Dt As DataTable
        Dim iError As Integer
        Dim J As Integer
        Dim db As Odbc.OdbcDataAdapter
        Dim sErrorDesc As String
        Dim sSql As String

        Dim sMensaje As String
        Dim JInicio As Integer
        ' DISTINCT applies to the whole (Jornada, idCompe) pair, giving one row per round of each
        ' competition picked by the subquery.
        sSql = " SELECT DISTINCT(Jornada), idCompe FROM ClasificacionPruebas WHERE idCompe IN ("
        sSql = sSql & "SELECT idCompe FROM Competiciones WHERE idDeporte = 9 AND idEstado = 0 AND Temporada = 2021 ANd FechaInicio <'20210722'"
        sSql = sSql & ")"
        Dt = New DataTable
        Try
            db = New Odbc.OdbcDataAdapter(sSql, odbcMySQL)
            db.Fill(Dt)
            db.Dispose()
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return
        End Try
        db = Nothing
        ' JInicio starts at 0 and holds the idCompe of the previous row; the query has no ORDER
        ' BY, so CAL and CMP are produced once for each run of adjacent rows sharing an idCompe,
        ' and again if that competition reappears later.
        For J = 0 To Dt.Rows.Count - 1
            If JInicio <> Dt.Rows(J).Item("idCompe") Then
                sMensaje = "COM=" & Trim(Dt.Rows(J).Item("idCompe"))
                sErrorDesc = ""
                ' Only the drive argument differs between modes: C: locally, x: on the server. Any
                ' other iModoTrabajo value generates nothing, and iError and sErrorDesc are
                ' overwritten by each call.
                Select Case iModoTrabajo
                    Case MODO_TRABAJO_EN_LOCAL
                        iError = GeneradorXml.Generar_Xml(odbcMySQL, "CAL", "C:", "C:", "\drasara\Flash\", "c:", "\drasara\OnLine\", sMensaje, sErrorDesc)
                    Case MODO_TRABAJO_EN_SERVIDOR
                        iError = GeneradorXml.Generar_Xml(odbcMySQL, "CAL", "x:", "C:", "\drasara\Flash\", "c:", "\drasara\OnLine\", sMensaje, sErrorDesc)
                End Select
                Select Case iModoTrabajo
                    Case MODO_TRABAJO_EN_LOCAL
                        iError = GeneradorXml.Generar_Xml(odbcMySQL, "CMP", "C:", "C:", "\drasara\Flash\", "c:", "\drasara\OnLine\", sMensaje, sErrorDesc)
                    Case MODO_TRABAJO_EN_SERVIDOR
                        iError = GeneradorXml.Generar_Xml(odbcMySQL, "CMP", "x:", "C:", "\drasara\Flash\", "c:", "\drasara\OnLine\", sMensaje, sErrorDesc)
                End Select
                JInicio = Trim(Dt.Rows(J).Item("idCompe"))
            End If
            ' Example: idCompe 15 and Jornada 4 give COM=15&FAS=0&JOR=4, with FAS fixed at 0.
            sMensaje = "COM=" & Trim(Dt.Rows(J).Item("idCompe")) & "&FAS=0&JOR=" & Trim(Dt.Rows(J).Item("Jornada"))
            sErrorDesc = ""
            Select Case iModoTrabajo
                Case MODO_TRABAJO_EN_LOCAL
                    iError = GeneradorXml.Generar_Xml(odbcMySQL, "CSF", "C:", "C:", "\drasara\Flash\", "c:", "\drasara\OnLine\", sMensaje, sErrorDesc)
                Case MODO_TRABAJO_EN_SERVIDOR
                    iError = GeneradorXml.Generar_Xml(odbcMySQL, "CSF", "x:", "C:", "\drasara\Flash\", "c:", "\drasara\OnLine\", sMensaje, sErrorDesc)
            End Select
        Next
        Dt = Nothing
        ' Rounds of the single competition 90037 within a fixed date window, sorted so the DCO
        ' outputs come in round order.
        sSql = "SELECT Jornada, Fecha FROM Calendario " _
             & " WHERE idCompe = 90037 AND Fecha > '20200101' AND Fecha < '20210722' " _
             & "ORDER BY Jornada"
        Dt = New DataTable
        Try
            db = New Odbc.OdbcDataAdapter(sSql, odbcMySQL)
            db.Fill(Dt)
            db.Dispose()
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return
        End Try
        db = Nothing
        For J = 0 To Dt.Rows.Count - 1
            sMensaje = "COM=90037&JOR=" & Trim(Dt.Rows(J).Item("Jornada"))
            sErrorDesc = ""
            Select Case iModoTrabajo
                Case MODO_TRABAJO_EN_LOCAL
                    ' The local branch passes a different folder set ("\Almacen\Flash\", "2",
                    ' "remoto") than the server branch, which uses DIR_FLASH from Mdl_Globales.
                    iError = GeneradorXml.Generar_Xml(odbcMySQL, "DCO", "C:", "C:", "\Almacen\Flash\", "2", "remoto", sMensaje, sErrorDesc)
                Case MODO_TRABAJO_EN_SERVIDOR
                    iError = GeneradorXml.Generar_Xml(odbcMySQL, "DCO", "x:", "C:", DIR_FLASH, "c:", "\drasara\OnLine\", sMensaje, sErrorDesc)
            End Select
        Next
        Dt = Nothing

    End Sub
    ''' <summary>
    ''' Generates CSF output for rounds 1 through iNroJor of competition iCom; an iNroJor of 0 or
    ''' less runs no iterations. Example: iCom 12 and iNroJor 3 send COM=12&amp;FAS=0&amp;JOR=1,
    ''' then JOR=2 and JOR=3.
    ''' </summary>
    Public Sub Sacar_Todas_Las_Jornadas(ByVal iCom As Integer, ByVal iNroJor As Short)

        Dim iError As Integer
        Dim J As Short
        Dim sMensaje As String
        Dim sErrorDesc As String
        sErrorDesc = ""
        For J = 1 To iNroJor
            sMensaje = "COM=" & Trim(iCom) & "&FAS=0&JOR=" & Trim(J)
            Select Case iModoTrabajo
                Case MODO_TRABAJO_EN_LOCAL
                    iError = GeneradorXml.Generar_Xml(odbcMySQL, "CSF", "C:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", sMensaje, sErrorDesc)
                Case MODO_TRABAJO_EN_SERVIDOR
                    iError = GeneradorXml.Generar_Xml(odbcMySQL, "CSF", "x:", "C:", "\Almacen\Flash\", "c:", "\Almacen\OnLine\", sMensaje, sErrorDesc)
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Stores the file text in Envios_Ficheros, then writes its queue row in Envios_Resultados. It
    ''' returns 0, or -5300 with the exception text in sMensaje. A failure of either insert also
    ''' returns -5300.
    ''' </summary>
    Public Function SalvarFicheroAEnviar(ByVal idMaquina As String, ByVal szFile As String, ByRef sMensaje As String) As Integer
        ' The shared strDatosEnvio is filled with fixed values on every call, so the key built
        ' below is the same for every szFile.
        strDatosEnvio.Archivo = "c:\drasara\online\CNC_30457.Xml"
        strDatosEnvio.ArchivoCopia = "CNC_30457.Xml"
        strDatosEnvio.ClaveArchivo = "ghhhhhhhhhhhhhhhhhhhhhh"
        strDatosEnvio.FG = "CNC_30457.Xml"
        strDatosEnvio.FN = "CNC_30457.Xml"
        strDatosEnvio.idCompe = 30457
        strDatosEnvio.idCompeUnico = 6200
        strDatosEnvio.idDep = 3
        strDatosEnvio.idLoc = 0
        strDatosEnvio.idTabla = 0
        strDatosEnvio.idVis = 0
        strDatosEnvio.nbServicio = "CNC"
        strDatosEnvio.SiglasServicio = "CNC"
        strDatosEnvio.SiglasServicioEnHeader = "CNC"
        strDatosEnvio.ValdeMatchDay = ""
        strDatosEnvio.ValdeGameId = ""
        Dim db As Odbc.OdbcCommand
        Dim rs As Integer
        Dim iError As Integer = 0
        Dim sFechaHora As String
        Dim sHora As String
        Dim sSql As String
        Dim sFile As String
        Dim Clave As String
        Dim sXML As String
        Dim sFechaHoy As String
        Dim Parametros As New List(Of String)
        Try
            sMensaje = ""
            sXML = GetFileInString3(szFile)
            sSql = ""

            ' sFechaHora is yyyyMMdd and sHora is HHmmssfff, each part read from the clock
            ' separately; 09:05:03.042 gives 090503042.
            sFechaHora = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day)
            sHora = String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second) & String.Format("{0:000}", My.Computer.Clock.LocalTime.Millisecond)
            ' A non-numeric idMaquina is replaced by 0, which VB converts to the string "0".
            If Not IsNumeric(idMaquina) Then idMaquina = 0
            ' idMaquina stays a String and String.Format ignores the 000 pattern for strings, so
            ' it is appended unpadded: machine "7" at the time above gives a name ending
            ' 0905030427.
            sFile = sFechaHora & sHora & String.Format("{0:000}", idMaquina)
            ' sFechaHoy has the yyyy-MM-ddTHH:mm:ss form and goes into FechaEnvio.
            sFechaHoy = String.Format("{0:0000}", My.Computer.Clock.LocalTime.Year) & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Month) & "-" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Day) & "T" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Hour) & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Minute) & ":" & String.Format("{0:00}", My.Computer.Clock.LocalTime.Second)
            sSql = "INSERT INTO Envios_Ficheros (idFicheroEnviado, FicheroEnviado)"
            sSql = sSql & " VALUES ("
            sSql = sSql & "?"
            sSql = sSql & ",?"
            sSql = sSql & ")"

            'Grabar tabla ENVIOS_FICHEROS
            db = New Odbc.OdbcCommand(sSql, odbcMySQL)
            ' ODBC binds ? markers by position, so the @ names are ignored and only the order of
            ' the two AddWithValue calls matters.
            db.Parameters.AddWithValue("@idFicheroEnviado", sFile)
            db.Parameters.AddWithValue("@FicheroEnviado", sXML)
            rs = db.ExecuteNonQuery
            ' Each pair is written as "name"="value" and pairs are joined by ###, e.g.
            ' "SS"="CNC"###"SSH"="CNC"###"idC"="30457".
            Clave = """SS""=""" & strDatosEnvio.SiglasServicio & """"
            Clave = Clave & "###""SSH""=""" & strDatosEnvio.SiglasServicioEnHeader & """"
            Clave = Clave & "###""idC""=""" & Trim(strDatosEnvio.idCompe) & """"
            Clave = Clave & "###""idU""=""" & Trim(strDatosEnvio.idCompeUnico) & """"
            Clave = Clave & "###""idS""=""" & Trim(strDatosEnvio.idTemp) & """"
            Clave = Clave & "###""idD""=""" & Trim(strDatosEnvio.idDep) & """"
            Clave = Clave & "###""idL""=""" & Trim(strDatosEnvio.idLoc) & """"
            Clave = Clave & "###""idV""=""" & Trim(strDatosEnvio.idVis) & """"
            Clave = Clave & "###""idT""=""" & Trim(strDatosEnvio.idTabla) & """"
            Clave = Clave & "###""FG""=""" & Trim(strDatosEnvio.FG) & """"
            Clave = Clave & "###""FN""=""" & Trim(strDatosEnvio.FN) & """"
            Clave = Clave & "###""VG""=""" & Trim(strDatosEnvio.ValdeGameId) & """"
            Clave = Clave & "###""VD""=""" & Trim(strDatosEnvio.ValdeMatchDay) & """"

            ' The two inserts share no transaction, so if this one fails the Envios_Ficheros row
            ' already written stays.
            sSql = "INSERT INTO Envios_Resultados ("
            sSql = sSql & "idCliente"
            sSql = sSql & ",FechaEnvio"
            sSql = sSql & ",idServicio"
            sSql = sSql & ",Servicio"
            sSql = sSql & ",TipoEnvio"
            sSql = sSql & ",Horainicio"
            sSql = sSql & ",HoraUltimoMal"
            sSql = sSql & ",Maquina"
            sSql = sSql & ",Programa"
            sSql = sSql & ") VALUES ("
            ' idCliente, and idServicio below, are literals in the SQL text; every other value
            ' goes through Parametros, whose order must match the ? markers as they are appended.
            sSql = sSql & Trim(2222)
            sSql = sSql & ",?"
            Parametros.Add(sFechaHoy)
            sSql = sSql & ",0"
            ' By position, Clave fills Servicio and sFile fills TipoEnvio.
            sSql = sSql & ",?"
            Parametros.Add(Clave)
            sSql = sSql & ",?"
            Parametros.Add(sFile)
            ' The service name is spread over Horainicio and HoraUltimoMal: a 25-character name
            ' puts characters 1-20 in the first and 21-25 in the second; a name of 20 or fewer
            ' goes whole into the first with an empty string in the second, and Nothing becomes an
            ' empty string.
            If Len(strDatosEnvio.nbServicio) > 20 Then
                sSql = sSql & ",?"
                Parametros.Add(Mid$(strDatosEnvio.nbServicio, 1, 20))
                sSql = sSql & ",?"
                Parametros.Add(Mid$(strDatosEnvio.nbServicio, 21))
            Else
                sSql = sSql & ",?"
                Parametros.Add(If(strDatosEnvio.nbServicio, ""))
                sSql = sSql & ",''"
            End If
            ' The value is added before its marker, so if Add throws no ? is appended and a
            ' literal empty string takes the slot, keeping markers and parameters in step.
            Try
                Parametros.Add(If(Maquina, ""))
                sSql = sSql & ",?"
            Catch ex As Exception
                sSql = sSql & ",''"
            End Try
            Try
                Parametros.Add(If(My.Application.Info.ProductName, ""))
                sSql = sSql & ",?"
            Catch ex As Exception
                sSql = sSql & ",''"
            End Try
            sSql = sSql & ")"
            db = New Odbc.OdbcCommand(sSql, odbcMySQL)
            ' Every parameter is named ?, which works because ODBC binding follows list order.
            For Each Parametro As String In Parametros
                db.Parameters.AddWithValue("?", Parametro)
            Next
            rs = db.ExecuteNonQuery
            sMensaje = "FICHEROS GENERADOS Y GUARDADOS EN LA BASE DE DATOS PARA SU ENVIO"
        Catch ex As Exception
            sMensaje = ex.ToString
            iError = -5300
        End Try
        Return iError
    End Function
    ''' <summary>
    ''' Reads the file at RutaLocal(szfile) as UTF-8. A leading byte 239 starts a UTF-8 byte-order
    ''' mark, which decodes to one U+FEFF character, so Mid from position 2 drops it.
    ''' </summary>
    Public Function GetFileInString3(ByVal szfile As String) As String
        Dim encoding As System.Text.Encoding = System.Text.Encoding.UTF8
        Dim rbuffer() As Byte = My.Computer.FileSystem.ReadAllBytes(RutaLocal(szfile))
        Dim strResult As String = encoding.GetChars(rbuffer)
        If rbuffer(0) = 239 Then
            strResult = Mid(strResult, 2)
        End If
        Return strResult
    End Function
    ''' <summary>
    ''' Decodes with the system's default ANSI code page and keeps any byte-order mark in the text.
    ''' </summary>
    Private Function GetFileInString2(ByVal szfile As String) As String
        Dim encoding As System.Text.Encoding = System.Text.Encoding.Default
        Dim rbuffer() As Byte = My.Computer.FileSystem.ReadAllBytes(RutaLocal(szfile))
        Dim strResult As String = ""
        strResult = encoding.GetString(rbuffer)
        Return strResult
    End Function
    ''' <summary>
    ''' Doubles each single quote for use inside a quoted SQL literal: it's becomes it''s.
    ''' </summary>
    Public Function FormatMysqlText(ByVal sTexto As String) As String
        FormatMysqlText = Replace(sTexto, "'", "''")
    End Function

End Module
