' Gzips each visible, non-.gz file of a directory, uploads the archive by FTP with the strFtpLog
' settings, then deletes the local archive. Leer_Configuracion_EnvioLogs has to run first so that
' strFtpLog holds the server, credentials and remote directory that Compress reads. Both routines
' log or swallow their exceptions instead of passing them up.
Imports System.IO
Imports System.IO.Compression

Module Mdl_EnviarLogs

  ''' <summary>
  ''' Loads strFtpLog from the Configuracion/OE_FTP_LOG node (@Add, @User, @Password, @Dir). Without
  ''' the file or the node ftpAdd stays empty and no log is sent.
  ''' </summary>
  Public Sub Leer_Configuracion_EnvioLogs()
    strFtpLog.ftpAdd = ""
    Try
      Dim archivoxml As New Xml.XmlDocument
      archivoxml.Load(RutaLocal("C:\Drasara\Config\CFG_MYSQL_CONNECTION.Xml"))
      Dim nodexml As Xml.XmlNode = archivoxml.SelectSingleNode("Configuracion/OE_FTP_LOG")
      If nodexml IsNot Nothing Then
        ' Attributes are read in this order; a missing one makes .Value throw on Nothing, which is
        ' logged and leaves the fields assigned before it already set.
        strFtpLog.ftpAdd = Trim(nodexml.SelectSingleNode("@Add").Value)
        strFtpLog.ftpUser = Trim(nodexml.SelectSingleNode("@User").Value)
        strFtpLog.ftpPassword = Trim(nodexml.SelectSingleNode("@Password").Value)
        strFtpLog.ftpDirectorioLog = Trim(nodexml.SelectSingleNode("@Dir").Value)
      End If
    Catch ex As Exception
      WriteLog("Leer_Configuracion_EnvioLogs, err: " & ex.ToString)
    End Try
  End Sub

  Sub Compress(ByVal directorySelected As System.IO.DirectoryInfo)
    Dim cfptTmp As New Class_Ftp
    Dim iRes As Integer
    Dim remoteFileName As String
    Dim errMsg As String

    Try
      For Each fileToCompress As FileInfo In directorySelected.GetFiles()
        Try
          Using originalFileStream As FileStream = fileToCompress.OpenRead()
            ' The file is opened before this check, so an unreadable file fails the open and is
            ' skipped by the per-file Catch; hidden files and existing .gz archives are passed
            ' over.
            If (File.GetAttributes(RutaLocal(fileToCompress.FullName)) And FileAttributes.Hidden) <> FileAttributes.Hidden And fileToCompress.Extension <> ".gz" Then
              Using compressedFileStream As FileStream = File.Create(RutaLocal(fileToCompress.FullName & ".gz"))
                Using compressionStream As GZipStream = New GZipStream(compressedFileStream, CompressionMode.Compress)
                  originalFileStream.CopyTo(compressionStream)
                End Using
              End Using
              errMsg = ""
              Try
                ' The remote path is plain concatenation, so ftpDirectorioLog must carry its own
                ' trailing separator: Dir "logs/" with app.log gives "logs/app.log.gz".
                remoteFileName = Mdl_Globales.strFtpLog.ftpDirectorioLog & fileToCompress.Name & ".gz"
                iRes = cfptTmp.subirFichero(fileToCompress.FullName & ".gz", Mdl_Globales.strFtpLog.ftpAdd, Mdl_Globales.strFtpLog.ftpUser, Mdl_Globales.strFtpLog.ftpPassword, remoteFileName, True, errMsg)
              Catch ex As Exception

              End Try

              Try
                ' Only the temporary archive is removed; the original file stays, and the delete
                ' runs whether or not the upload succeeded.
                My.Computer.FileSystem.DeleteFile(RutaLocal(fileToCompress.FullName & ".gz"))
              Catch ex As Exception
              End Try

            End If
          End Using
        Catch ex As Exception

        End Try

      Next
    Catch ex As Exception
    End Try

  End Sub

End Module
