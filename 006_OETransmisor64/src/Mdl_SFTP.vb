' A client's key file is rebuilt from the database. Any existing
' DiscoBase\drasara\keys\<idCliente>.ppk is removed first. The first matching Noticias row
' (idSeccion 101, idAccion equal to the client id) is then written to that path in the system
' default encoding. Errors are logged or silently ignored, and nothing is returned.
Imports System.Data.Odbc
Imports System.IO

Module Mdl_SFTP

    Public Sub ObtenerFicheroKeySFTP(ByVal odbcMySqlTmp As OdbcConnection, ByVal idCliente As Integer)

        Dim sSs As DataTable
        Dim sssSql As OdbcDataAdapter
        Dim sSql, FicheroKey As String

        ' For example, client 57 with DiscoBase "c:" gives "c:\drasara\keys\57.ppk".
        FicheroKey = DiscoBase & "\drasara\keys\" & Trim(idCliente) & ".ppk"
        Try
            If My.Computer.FileSystem.FileExists(RutaLocal(FicheroKey)) = True Then
                Try
                    My.Computer.FileSystem.DeleteFile(RutaLocal(FicheroKey))
                Catch ex2 As Exception
                    ' If the delete fails, the file is overwritten with a single line instead, and
                    ' any error there is ignored.
                    Try
                        Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(RutaLocal(FicheroKey), False)
                        sw.WriteLine("a")
                        sw.Close()
                    Catch ex3 As Exception
                    End Try
                End Try
            End If
        Catch ex5 As Exception
        End Try

        Try

            sSql = "SELECT * FROM Noticias WHERE idSeccion  = " & Trim(101) & " AND idAccion = " & Trim(idCliente)
            sSs = New DataTable
            Try
                sssSql = New OdbcDataAdapter(sSql, odbcMySqlTmp)
                sssSql.Fill(sSs)
                sssSql.Dispose()
            Catch ex As Exception
                WriteLog(" ObtenerFicheroKeySFTP: SQL sentence " & sSql & ". ERR: " & ex.ToString(), 0)
                ' A failed query leaves without writing, so the file is either absent or holds the
                ' placeholder.
                Exit Sub
            End Try
            sssSql = Nothing

            ' Only the first row's Noticia column is written. With no matching row, nothing is
            ' written after the earlier removal.
            If sSs.Rows.Count > 0 Then
                Dim TextStream As System.IO.Stream = IO.File.OpenWrite(RutaLocal(FicheroKey))
                Dim Ascii As New StreamWriter(TextStream, System.Text.Encoding.Default)
                Dim strStream As String = sSs.Rows(0)("Noticia")
                Ascii.Write(strStream)
                Ascii.Close()
                Ascii = Nothing
                TextStream.Close()
            End If
            sSs = Nothing


        Catch ex As Exception
            WriteLog("ObtenerFicheroKeySFTP, error recuperando un archivo. Err: " & ex.ToString(), 0)
        End Try


    End Sub

End Module
