' Stand-in for the helpdesk's PHP web application at HTTPURL, which is the product's other program
' and is not rebuilt: it answers every request with 200 and appends a line
' "METHOD path?query<TAB>body" for it to the record file.
' Usage: WebApp.exe <prefix, e.g. http://127.0.0.1:8080/> <record file>
Imports System.IO
Imports System.Net

Module WebApp

    Sub Main(ByVal args() As String)
        Dim listener As New HttpListener()
        listener.Prefixes.Add(args(0))
        listener.Start()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim body As String
            Using reader As New StreamReader(context.Request.InputStream)
                body = reader.ReadToEnd()
            End Using
            File.AppendAllText(args(1), context.Request.HttpMethod & " " & context.Request.Url.PathAndQuery & vbTab & body & vbLf)
            Dim answer As Byte() = Text.Encoding.UTF8.GetBytes("OK")
            context.Response.StatusCode = HttpStatusCode.OK
            context.Response.OutputStream.Write(answer, 0, answer.Length)
            context.Response.Close()
        Loop
    End Sub

End Module
