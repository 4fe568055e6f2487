' Stand-in for the maker's download server: serves the files of a folder over HTTP.
' Usage: DownloadServer FOLDER PORT. The patcher reaches it through http_proxy.
Public Module Program
    Sub Main(args As String())
        Dim listener As New Net.HttpListener()
        listener.Prefixes.Add("http://*:" & args(1) & "/")
        listener.Start()
        Do
            Dim context = listener.GetContext()
            Dim file = IO.Path.Combine(args(0), Uri.UnescapeDataString(context.Request.Url.AbsolutePath).TrimStart("/"c))
            If IO.File.Exists(file) Then
                Dim data = IO.File.ReadAllBytes(file)
                context.Response.ContentLength64 = data.Length
                context.Response.OutputStream.Write(data, 0, data.Length)
            Else
                context.Response.StatusCode = 404
            End If
            context.Response.Close()
        Loop
    End Sub
End Module
