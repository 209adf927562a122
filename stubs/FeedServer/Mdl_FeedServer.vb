' STAND-IN: the outside HTTP servers of the system, which cannot be reached here: the feeds the
' programs download (OMO/Elvitra F1, F26, F45; tennis; SDAPI; STATS; GSM; 005's program files) and
' the clients' HTTP endpoints the transmitter posts to. It serves and stores files; it answers
' nothing of its own.
'
' GET /path?query answers with the file <feeds>/path@query (the query with / \ : * ? " < > |
' turned into _), or else <feeds>/path; 404 when neither exists. A path that ends in / stands
' for the file "index" in that folder.
' POST (and PUT) stores the body as <recibidos>/<n>.body and the request line and headers as
' <recibidos>/<n>.headers, and answers 200 "OK".
'
' Usage: FeedServer.exe <prefix> <feeds folder> <recibidos folder>
'        e.g. FeedServer.exe http://127.0.0.1:8099/ run/stub/feeds run/stub/recibidos
Imports System.Net

Module Mdl_FeedServer

    Private sCarpetaFeeds As String
    Private sCarpetaRecibidos As String
    Private iRecibidos As Integer

    Sub Main(ByVal args() As String)
        sCarpetaFeeds = IO.Path.GetFullPath(args(1))
        sCarpetaRecibidos = IO.Path.GetFullPath(args(2))
        IO.Directory.CreateDirectory(sCarpetaFeeds)
        IO.Directory.CreateDirectory(sCarpetaRecibidos)
        Dim listener As New HttpListener
        listener.Prefixes.Add(args(0))
        listener.Start()
        Console.WriteLine("FeedServer en " & args(0))
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Atender(ctx))
        Loop
    End Sub

    Private Function NombreSeguro(ByVal s As String) As String
        For Each c As Char In "/\:*?""<>|"
            s = s.Replace(c, "_"c)
        Next
        Return s
    End Function

    Private Sub Atender(ByVal ctx As HttpListenerContext)
        Try
            Dim bRespuesta() As Byte
            If ctx.Request.HttpMethod = "GET" Then
                Dim sRuta As String = Uri.UnescapeDataString(ctx.Request.Url.AbsolutePath).TrimStart("/"c)
                If sRuta.EndsWith("/") Then sRuta &= "index"
                Dim sQuery As String = ctx.Request.Url.Query.TrimStart("?"c)
                Dim sFichero As String = Nothing
                For Each sCandidato As String In {sRuta & "@" & NombreSeguro(Uri.UnescapeDataString(sQuery)), sRuta}
                    Dim sCompleto As String = IO.Path.Combine(sCarpetaFeeds, sCandidato)
                    If sCandidato <> "" AndAlso IO.File.Exists(sCompleto) Then sFichero = sCompleto : Exit For
                Next
                If sFichero Is Nothing Then
                    ctx.Response.StatusCode = 404
                    bRespuesta = Text.Encoding.UTF8.GetBytes("Not found")
                Else
                    bRespuesta = IO.File.ReadAllBytes(sFichero)
                End If
            Else
                Dim n As Integer = Threading.Interlocked.Increment(iRecibidos)
                Dim sBase As String = IO.Path.Combine(sCarpetaRecibidos, Now.ToString("yyyyMMddHHmmss") & "_" & n.ToString("00000"))
                Using fs As IO.FileStream = IO.File.Create(sBase & ".body")
                    ctx.Request.InputStream.CopyTo(fs)
                End Using
                Dim sCabeceras As String = ctx.Request.HttpMethod & " " & ctx.Request.Url.PathAndQuery & vbLf
                For Each sClave As String In ctx.Request.Headers.AllKeys
                    sCabeceras &= sClave & ": " & ctx.Request.Headers(sClave) & vbLf
                Next
                IO.File.WriteAllText(sBase & ".headers", sCabeceras)
                bRespuesta = Text.Encoding.UTF8.GetBytes("OK")
            End If
            ctx.Response.OutputStream.Write(bRespuesta, 0, bRespuesta.Length)
            ctx.Response.Close()
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
            Try
                ctx.Response.Abort()
            Catch
            End Try
        End Try
    End Sub

End Module
