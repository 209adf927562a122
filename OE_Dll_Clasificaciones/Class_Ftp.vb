Imports System.Net

''' <summary>
''' Subida de un fichero por FTP (los logs de 005 y 008 al servidor OE_FTP_LOG).
''' </summary>
Public Class Class_Ftp

    ''' <summary>
    ''' Sube fichero a ftp://ftpAdd/ficheroDestino. Devuelve 0 si el servidor lo acepta, o 1 con
    ''' el motivo en sMensaje.
    ''' </summary>
    Public Function subirFichero(ByVal fichero As String, ByVal ftpAdd As String, ByVal ftpUser As String, ByVal ftpPassword As String, ByVal ficheroDestino As String, ByVal bPasivo As Boolean, ByRef sMensaje As String) As Integer
        sMensaje = ""
        Try
            Dim reqFTP As FtpWebRequest = CType(WebRequest.Create(New Uri("ftp://" & ftpAdd & "/" & ficheroDestino.TrimStart("/"c))), FtpWebRequest)
            reqFTP.Credentials = New NetworkCredential(ftpUser, ftpPassword)
            reqFTP.Method = WebRequestMethods.Ftp.UploadFile
            reqFTP.UseBinary = True
            reqFTP.UsePassive = bPasivo
            reqFTP.Proxy = Nothing
            Dim bDatos() As Byte = IO.File.ReadAllBytes(RutaLocal(fichero))
            Using s As IO.Stream = reqFTP.GetRequestStream()
                s.Write(bDatos, 0, bDatos.Length)
            End Using
            Using respFTP As FtpWebResponse = CType(reqFTP.GetResponse(), FtpWebResponse)
                sMensaje = respFTP.StatusDescription
            End Using
            Return 0
        Catch ex As Exception
            sMensaje = ex.Message
            Return 1
        End Try
    End Function

End Class
