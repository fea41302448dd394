' Stand-in for the RallaTix release server (https://rallatix.com), which can't be reached from here.
' Usage: ReleaseServer.exe FOLDER PORT. Serves the files of FOLDER under their relative paths on
' http://127.0.0.1:PORT/ (FOLDER/freeupdater/RallaTix.zip at /freeupdater/RallaTix.zip), 404 for anything else.
Imports System.IO
Imports System.Net

Module ReleaseServer

    Sub Main(args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{args(1)}/")
        listener.Start()
        Console.WriteLine($"Serving {args(0)} on http://127.0.0.1:{args(1)}/")
        While True
            Dim context As HttpListenerContext = listener.GetContext()
            Dim requested As String = Path.Combine(args(0), context.Request.Url.AbsolutePath.TrimStart("/"c))
            If File.Exists(requested) Then
                Using content As FileStream = File.OpenRead(requested)
                    context.Response.ContentLength64 = content.Length
                    content.CopyTo(context.Response.OutputStream)
                End Using
            Else
                context.Response.StatusCode = 404
            End If
            context.Response.Close()
        End While
    End Sub
End Module
