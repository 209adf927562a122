''' <summary>
''' Saves an outgoing file and its send record to the database, using a shared STR_DATOS_ENVIO that
''' callers fill before calling SalvarFicheroAEnviar and can clear with ResetStrArchivoEnviar.
''' SalvarFicheroAEnviar reads the file as UTF-8 text through GetFileInString3 and builds a numeric
''' key from the GMT time and the machine id. It stores the file text under that key in
''' Envios_Ficheros. It then inserts a row into Envios_Resultados that links the key to a quoted,
''' "###"-separated summary of strDatosEnvio. The function reports its outcome through a return code
''' and a message, not through exceptions.
''' </summary>
Module Mdl_Envios

    ' Key of the last file saved by SalvarFicheroAEnviar in this process.
    Private sUltimoIdFicheroEnviado As String = ""
    ''' <summary>
    ''' Shared send data read by SalvarFicheroAEnviar; it stays between calls until
    ''' ResetStrArchivoEnviar clears it.
    ''' </summary>
    Public strDatosEnvio As STR_DATOS_ENVIO
    ''' <summary>
    ''' Written into the SQL text as a literal idCliente value, not as a parameter.
    ''' </summary>
    Public ID_CLIENTE_TRANSMISOR As Integer = 1000

    ''' <summary>
    ''' Of these fields, SalvarFicheroAEnviar reads only nbServicio, the two Siglas fields, the id
    ''' fields, FG, FN and the two Valde fields; Archivo, ArchivoCopia and ClaveArchivo are only
    ''' cleared here.
    ''' </summary>
    Public Structure STR_DATOS_ENVIO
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
        Dim idDep As Int16
        Dim FG As String
        Dim FN As String
        Dim ClaveArchivo As String
        Dim ValdeGameId As String
        Dim ValdeMatchDay As String
    End Structure

    ''' <summary>
    ''' Returns 0 on success or -5300 on any failure, with sMensaje holding either a success text or
    ''' the full exception text.
    ''' </summary>
    Public Function SalvarFicheroAEnviar(idMaquina As String, szFile As String, ByRef sMensaje As String) As Integer
        Dim iRes As Integer = 0
        Dim comm As Odbc.OdbcCommand
        Dim sSql As String
        Dim iControl As Integer
        Try
            sMensaje = ""
            Dim sFichero As String = GetFileInString3(szFile)
            sSql = ""

            Dim sFecha As String
            Dim sHora As String
            ' The key uses GMT, while FechaEnvio below uses local time, so the two need not show
            ' the same hour.
            Dim dGmt As Date = My.Computer.Clock.GmtTime
            sFecha = String.Format("{0:0000}", dGmt.Year)
            sFecha = sFecha + String.Format("{0:00}", dGmt.Month)
            sFecha = sFecha + String.Format("{0:00}", dGmt.Day)

            sHora = String.Format("{0:00}", dGmt.Hour)
            sHora = sHora + String.Format("{0:00}", dGmt.Minute)
            sHora = sHora + String.Format("{0:00}", dGmt.Second)
            sHora = sHora + String.Format("{0:000}", dGmt.Millisecond)

            If Not IsNumeric(idMaquina) Then idMaquina = 0
            ' The key is yyyyMMdd, then HHmmssfff, then the machine id padded to three digits,
            ' e.g. machine "7" gives a 20-digit key ending in "007", and a non-numeric id ends in
            ' "000"; an id above 999 makes the key longer.
            Dim sIdFicheroEnviado As String = sFecha & sHora & String.Format("{0:000}", CDbl(idMaquina))
            ' Two files saved in the same millisecond would share the key: the next one is used.
            If sUltimoIdFicheroEnviado <> "" AndAlso CDec(sIdFicheroEnviado) <= CDec(sUltimoIdFicheroEnviado) Then sIdFicheroEnviado = (CDec(sUltimoIdFicheroEnviado) + 1).ToString()
            sUltimoIdFicheroEnviado = sIdFicheroEnviado


            ' sFecha is reused here as a local timestamp of the form yyyy-MM-ddTHH:mm:ss for the
            ' FechaEnvio column.
            Dim dLocal As Date = My.Computer.Clock.LocalTime
            sFecha = String.Format("{0:0000}", dLocal.Year)
            sFecha = sFecha & "-" & String.Format("{0:00}", dLocal.Month)
            sFecha = sFecha & "-" & String.Format("{0:00}", dLocal.Day)

            sFecha = sFecha & "T" & String.Format("{0:00}", dLocal.Hour)
            sFecha = sFecha & ":" & String.Format("{0:00}", dLocal.Minute)
            sFecha = sFecha & ":" & String.Format("{0:00}", dLocal.Second)

            sSql = "INSERT INTO Envios_Ficheros (idFicheroEnviado, FicheroEnviado)"
            sSql = sSql & " VALUES ("
            sSql = sSql & "?"
            sSql = sSql & ",?"

            sSql = sSql & ")"

            comm = New Odbc.OdbcCommand(sSql, odbcMysql)
            comm.Parameters.AddWithValue("?", If(sIdFicheroEnviado, ""))
            comm.Parameters.AddWithValue("?", If(sFichero, ""))
            ' A failed insert is logged and returns -5300.
            Try
                iControl = comm.ExecuteNonQuery()
            Catch ex As Exception
                Mdl_Generales.WriteLog("Salvarr Fichero a Enviar, sql= " & sSql & vbNewLine & ex.ToString)
                Throw
            End Try

            Dim sSsEnSvR As String

            ' Each field becomes "name"="value" and the pairs are joined by "###"; Trim turns the
            ' numeric ids into text, so zero ids appear as "0".
            sSsEnSvR = "" & Chr(34) & "SS" & Chr(34) & "=" & Chr(34) & strDatosEnvio.SiglasServicio & Chr(34)
            sSsEnSvR = sSsEnSvR & "###" & Chr(34) & "SSH" & Chr(34) & "=" & Chr(34) & strDatosEnvio.SiglasServicioEnHeader & Chr(34)

            sSsEnSvR = sSsEnSvR & "###" & Chr(34) & "idC" & Chr(34) & "=" & Chr(34) & Trim(strDatosEnvio.idCompe) & Chr(34)
            sSsEnSvR = sSsEnSvR & "###" & Chr(34) & "idU" & Chr(34) & "=" & Chr(34) & Trim(strDatosEnvio.idCompeUnico) & Chr(34)
            sSsEnSvR = sSsEnSvR & "###" & Chr(34) & "idS" & Chr(34) & "=" & Chr(34) & Trim(strDatosEnvio.idTemp) & Chr(34)
            sSsEnSvR = sSsEnSvR & "###" & Chr(34) & "idD" & Chr(34) & "=" & Chr(34) & Trim(strDatosEnvio.idDep) & Chr(34)
            sSsEnSvR = sSsEnSvR & "###" & Chr(34) & "idL" & Chr(34) & "=" & Chr(34) & Trim(strDatosEnvio.idLoc) & Chr(34)
            sSsEnSvR = sSsEnSvR & "###" & Chr(34) & "idV" & Chr(34) & "=" & Chr(34) & Trim(strDatosEnvio.idVis) & Chr(34)
            sSsEnSvR = sSsEnSvR & "###" & Chr(34) & "idT" & Chr(34) & "=" & Chr(34) & Trim(strDatosEnvio.idTabla) & Chr(34)
            sSsEnSvR = sSsEnSvR & "###" & Chr(34) & "FG" & Chr(34) & "=" & Chr(34) & Trim(strDatosEnvio.FG) & Chr(34)
            sSsEnSvR = sSsEnSvR & "###" & Chr(34) & "FN" & Chr(34) & "=" & Chr(34) & Trim(strDatosEnvio.FN) & Chr(34)

            sSsEnSvR = sSsEnSvR & "###" & Chr(34) & "VG" & Chr(34) & "=" & Chr(34) & Trim(strDatosEnvio.ValdeGameId) & Chr(34)
            sSsEnSvR = sSsEnSvR & "###" & Chr(34) & "VD" & Chr(34) & "=" & Chr(34) & Trim(strDatosEnvio.ValdeMatchDay) & Chr(34)

            Dim lstParametros As New List(Of String)

            ' ODBC parameters are positional, so each "?" appended below must be added to
            ' lstParametros in the same order.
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
            sSql = sSql & Trim(ID_CLIENTE_TRANSMISOR)

            sSql = sSql & ",?"
            lstParametros.Add(sFecha)
            sSql = sSql & ",0"
            sSql = sSql & ",?"
            lstParametros.Add(sSsEnSvR)
            sSql = sSql & ",?"
            lstParametros.Add(sIdFicheroEnviado)
            ' A name of more than 20 characters is split, e.g. 25 characters put the first 20 in
            ' Horainicio and the last 5 in HoraUltimoMal; shorter names leave HoraUltimoMal empty.
            If Len(strDatosEnvio.nbServicio) > 20 Then
                sSql = sSql & ",?"
                lstParametros.Add(Mid(strDatosEnvio.nbServicio, 1, 20))
                sSql = sSql & ",?"
                lstParametros.Add(Mid(strDatosEnvio.nbServicio, 21))
            Else
                sSql = sSql & ",?"
                lstParametros.Add(strDatosEnvio.nbServicio)
                sSql = sSql & ",''"
            End If
            Try
                ' The value is added before its "?" is appended, so if CStr fails, neither is
                ' added and an empty literal takes its place, which keeps placeholders and values
                ' aligned.
                lstParametros.Add(CStr(Maquina))
                sSql = sSql & ",?"
            Catch ex As Exception
                sSql = sSql & ",''"
            End Try
            Try
                lstParametros.Add(My.Application.Info.ProductName)
                sSql = sSql & ",?"
            Catch ex As Exception
                sSql = sSql & ",''"
            End Try
            sSql = sSql & ")"

            comm = New Odbc.OdbcCommand(sSql, odbcMysql)
            For Each sValor As String In lstParametros
                ' Nothing values are sent as empty strings.
                comm.Parameters.AddWithValue("?", If(sValor, ""))
            Next
            Try
                iControl = comm.ExecuteNonQuery()
            Catch ex As Exception
                Mdl_Generales.WriteLog("Salvarr Fichero a Enviar, sql= " & sSql & vbNewLine & ex.ToString)
                Throw
            End Try
            sMensaje = "FICHEROS GENERADOS Y GUARDADOS EN LA BASE DE DATOS PARA SU ENVIO"
        Catch ex As Exception
            ' Any exception is caught here, including those rethrown after logging and a failure
            ' while reading the file.
            sMensaje = ex.ToString
            iRes = -5300
        End Try
        Return iRes
    End Function


    ''' <summary>
    ''' Decodes the bytes with the system default encoding and keeps any byte-order mark as text.
    ''' </summary>
    Private Function GetFileInString2(szfile As String) As String
        Dim aEncoding As System.Text.Encoding = System.Text.Encoding.Default

        Dim bContents As Byte() = My.Computer.FileSystem.ReadAllBytes(RutaLocal(szfile))
        Dim strContents As String = ""
        strContents = aEncoding.GetString(bContents)
        Return strContents
    End Function

    ''' <summary>
    ''' Returns the file text decoded as UTF-8 from the path resolved by RutaLocal.
    ''' </summary>
    Public Function GetFileInString3(szfile As String) As String
        Dim aEncoding As System.Text.Encoding = System.Text.Encoding.UTF8


        Dim bContents As Byte() = My.Computer.FileSystem.ReadAllBytes(RutaLocal(szfile))
        Dim strContents As String

        strContents = New String(aEncoding.GetChars(bContents))
        ' A leading byte of 239 is taken as a UTF-8 byte-order mark; it decodes to one character,
        ' which Mid then drops. An empty file has no byte 0, so this index throws.
        If bContents(0) = 239 Then

            strContents = Mid(strContents, 2)
        End If
        Return strContents
    End Function

    ''' <summary>
    ''' Sets every field to an empty string or zero so that values from an earlier send do not carry
    ''' into the next summary string.
    ''' </summary>
    Public Sub ResetStrArchivoEnviar()
        strDatosEnvio.Archivo = ""
        strDatosEnvio.ArchivoCopia = ""
        strDatosEnvio.ClaveArchivo = ""
        strDatosEnvio.FG = ""
        strDatosEnvio.FN = ""
        strDatosEnvio.idCompe = 0
        strDatosEnvio.idCompeUnico = 0
        strDatosEnvio.idDep = 0
        strDatosEnvio.idLoc = 0
        strDatosEnvio.idTabla = 0
        strDatosEnvio.idTemp = 0
        strDatosEnvio.idVis = 0
        strDatosEnvio.nbServicio = ""
        strDatosEnvio.SiglasServicio = ""
        strDatosEnvio.SiglasServicioEnHeader = ""
        strDatosEnvio.ValdeMatchDay = ""
        strDatosEnvio.ValdeGameId = ""
    End Sub

End Module
