' Reads FTP log-upload settings from an XML file into the shared strFtpLog structure, then
' processes pending log-send orders stored in the Seguridad table. Leer_Configuracion_EnvioLogs
' has to run before ComprobarSiEnvioLogs, which does nothing while strFtpLog.ftpAdd is empty. Each
' order row names a day, and that day's log folder goes to Compress. Compress gzips each file next
' to the original, uploads it through Class_Ftp and deletes the local archive. Errors are written
' with WriteLog rather than raised.
Imports System.IO
Imports System.IO.Compression
Imports System.Data.Odbc

Module Mdl_EnviarLogs
    Public Function Leer_Configuracion_EnvioLogs() As String

        ' Nothing assigns strPK, so every path returns the empty string; the settings reach
        ' callers only through strFtpLog.
        Dim strPK As String = ""

        Try

            ' Clearing first means a failed or partial read never leaves settings from an earlier
            ' call behind, and an empty ftpAdd makes ComprobarSiEnvioLogs skip.
            strFtpLog.ftpAdd = ""
            strFtpLog.ftpUser = ""
            strFtpLog.ftpPassword = ""
            strFtpLog.ftpDirectorioLog = ""

            Dim archivoxml As New Xml.XmlDocument
            Dim nodexml As Xml.XmlNodeList

            Try
                archivoxml.Load(RutaLocal("C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml"))
            Catch ex As Exception
                WriteLog("Leer_Configuracion_EnvioLogs, ERROR AL CARGAR EL FICHERO DE CONFIGURACIÓN" & vbCr & _
                         vbCr & "C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml err: " & ex.ToString)
                Return strPK
            End Try

            nodexml = archivoxml.SelectNodes("Configuracion/OE_FTP_LOG")

            If nodexml.Count > 0 Then

                ' Only the first OE_FTP_LOG node is used. A missing attribute makes
                ' SelectSingleNode return Nothing, so .Value throws into the outer handler and
                ' leaves the fields that follow still empty.
                strFtpLog.ftpAdd = Trim(nodexml.Item(0).SelectSingleNode("@Add").Value)
                strFtpLog.ftpUser = Trim(nodexml.Item(0).SelectSingleNode("@User").Value)
                strFtpLog.ftpPassword = Trim(nodexml.Item(0).SelectSingleNode("@Password").Value)
                strFtpLog.ftpDirectorioLog = Trim(nodexml.Item(0).SelectSingleNode("@Dir").Value)

                ' The password is logged as *** so it never reaches the log file.
                WriteLog("Leer_Configuracion_EnvioLogs, parametros leidos: Add:" & strFtpLog.ftpAdd & ", User:" & strFtpLog.ftpUser & " Passw: " & "***" & _
                         "dir := " & strFtpLog.ftpDirectorioLog)

            Else
                WriteLog("Leer_Configuracion_EnvioLogs, No existe nodo Configuracion/OE_FTP_LOG")
            End If

            nodexml = Nothing
            archivoxml = Nothing

        Catch ex As Exception
            WriteLog("Leer_Configuracion_EnvioLogs" & vbCr & _
                     vbCr & "C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml err: " & ex.ToString)
        End Try

        Return strPK

    End Function

    Public Sub ComprobarSiEnvioLogs()

        If strFtpLog.ftpAdd = "" Then
            WriteLog("ComprobarSiEnvioLogs: Configuracion de donde enviar logs vacia")
            Exit Sub
        End If

        Dim strSQL As String
        Dim sqlcmdSQLite As OdbcCommand
        Dim intRow As Int32
        Dim dtTable As DataTable
        Dim strFechaCopia(), strUid, strFullDirectorio As String
        Dim sqldaSQLite As OdbcDataAdapter

        ' The order key is built from the upper-cased machine name, for example "LOG##SRV01" on a
        ' machine named srv01, so each machine only picks up its own orders.
        Dim strCredential As String = "LOG##" & UCase(My.Computer.Name)

        Try

            strSQL = "SELECT * FROM Seguridad WHERE FinCopia = ?"
            dtTable = New DataTable

            Try
                Dim sqlcmdSelect As New OdbcCommand(strSQL, odbcMySQL)
                ' ODBC binds ? markers by position, so the parameter name is not used to match.
                sqlcmdSelect.Parameters.AddWithValue("@FinCopia", strCredential)
                sqldaSQLite = New OdbcDataAdapter(sqlcmdSelect)
                sqldaSQLite.Fill(dtTable)
                sqldaSQLite.Dispose()
            Catch ex As Exception
                WriteLog("ComprobarSiEnvioLogs: SQL sentence " & strSQL & ". ERR: " & ex.ToString)
                ' If the query fails, nothing is compressed or deleted, so the orders remain for a
                ' later call.
                Exit Sub
            End Try

            sqldaSQLite = Nothing

            If dtTable.Rows.Count > 0 Then
                WriteLog("ComprobarSiEnvioLogs: Hay " & Trim(dtTable.Rows.Count) & " ordenes")
                For intRow = 0 To dtTable.Rows.Count - 1

                    Try

                        strUid = Trim(dtTable.Rows(intRow)("InicioCopia"))
                        ' An InicioCopia of the form yyyy-MM-ddThh:mm:ss splits at "T", keeping
                        ' yyyy-MM-dd, and the dashes are then removed, giving the folder
                        ' c:\drasara\log\yyyyMMdd.
                        strFechaCopia = Split(strUid, "T")

                        strFullDirectorio = "c:\drasara\log\" & Replace(strFechaCopia(0), "-", "")
                        WriteLog("ComprobarSiEnvioLogs: voy a comprimir directorio " & strFullDirectorio)

                        Dim d As New DirectoryInfo(RutaLocal(strFullDirectorio))

                        Compress(d)

                        d = Nothing

                    Catch ex As Exception
                        ' A bad row or missing folder is logged and the loop moves on to the next
                        ' order.
                        WriteLog("ComprobarSiEnvioLogs, Err: " & ex.ToString)
                    End Try

                Next

                ' The delete runs after the loop whether or not each folder succeeded, removing
                ' every order for this machine in one statement.
                strSQL = "DELETE FROM Seguridad WHERE FinCopia = ?"

                Try
                    sqlcmdSQLite = New OdbcCommand(strSQL, odbcMySQL)
                    sqlcmdSQLite.Parameters.AddWithValue("@FinCopia", strCredential)
                    intRow = sqlcmdSQLite.ExecuteNonQuery
                    sqlcmdSQLite = Nothing
                Catch ex As Exception
                    WriteLog("ComprobarSiEnvioLogs: SQL sentence " & strSQL & "Err: " & ex.ToString)
                End Try
            Else
                WriteLog("ComprobarSiEnvioLogs: No hay ordenes, SQL sentence " & strSQL)
            End If

            dtTable = Nothing

        Catch ex As Exception
            WriteLog("ComprobarSiEnvioLogs, Err: " & ex.ToString)
        End Try

    End Sub

    Public Sub Compress(directorySelected As DirectoryInfo)

        Dim objFTP As New Class_Ftp
        Dim intRet As Integer
        Dim strName, strRet As String

        Try

            ' GetFiles() with no arguments lists only the folder's top level, so subfolders are
            ' not sent.
            For Each fileToCompress As FileInfo In directorySelected.GetFiles()
                Try
                    Using originalFileStream As FileStream = fileToCompress.OpenRead()
                        ' Hidden files are skipped, and the .gz check stops an archive left from
                        ' an earlier run from being compressed again.
                        If ((File.GetAttributes(RutaLocal(fileToCompress.FullName)) And FileAttributes.Hidden) _
                        <> FileAttributes.Hidden) And fileToCompress.Extension <> ".gz" Then
                            ' File.Create overwrites any existing archive of the same name.
                            Using compressedFileStream As FileStream = File.Create(RutaLocal(fileToCompress.FullName & ".gz"))

                                ' The nested Using blocks close the GZip stream before the file
                                ' stream, so the archive is complete on disk before the upload
                                ' reads it.
                                Using compressionStream = New GZipStream(compressedFileStream, CompressionMode.Compress)
                                    originalFileStream.CopyTo(compressionStream)

                                End Using
                            End Using

                            strRet = ""
                            Try
                                ' The remote path is plain concatenation, so Dir must end with its
                                ' separator; for example, "/logs/" and app.log give
                                ' "/logs/app.log.gz".
                                strName = strFtpLog.ftpDirectorioLog & fileToCompress.Name & ".gz"
                                intRet = objFTP.subirFichero((fileToCompress.FullName & ".gz"), strFtpLog.ftpAdd, strFtpLog.ftpUser, strFtpLog.ftpPassword, _
                                                                       strName, True, strRet)
                                WriteLog("Compress, subirFichero " & strName & " ret: " & intRet & ", msg: " & strRet)
                            Catch ex As Exception
                                WriteLog("Compress, Err: " & ex.ToString)
                            End Try

                            Try
                                ' The local archive is deleted whether or not the upload
                                ' succeeded. The original log file stays in place.
                                My.Computer.FileSystem.DeleteFile(RutaLocal(fileToCompress.FullName & ".gz"))
                            Catch ex As Exception
                                WriteLog("Compress, Err: " & ex.ToString)
                            End Try
                        End If
                    End Using
                Catch ex As Exception
                    WriteLog("Compress, Err: " & ex.ToString)
                End Try
            Next

        Catch ex As Exception
            WriteLog("Compress, Err: " & ex.ToString)
        End Try

    End Sub

End Module
