' Stand-in for the update site updates.example, which can't be reached here: a small HTTP server that
' serves the files of a folder and is reached as the HTTP proxy (Settings\proxySetting.xml, http_proxy).
' UpdateSite.exe FOLDER PORT serves FOLDER on PORT until it is stopped.
Imports System.IO
Imports System.Net
Imports System.Threading

Public Module UpdateSite

    Sub Main(ByVal args As String())
        Serve(args(0), CInt(args(1)))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Function Serve(ByVal folder As String, ByVal port As Integer) As HttpListener
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://*:" & port & "/")
        listener.Start()
        Dim worker As New Thread(Sub() Answer(listener, folder))
        worker.IsBackground = True
        worker.Start()
        Return listener
    End Function

    Private Sub Answer(ByVal listener As HttpListener, ByVal folder As String)
        Do While listener.IsListening
            Dim context As HttpListenerContext = listener.GetContext()
            Dim filePath As String = Path.Combine(folder, Uri.UnescapeDataString(context.Request.Url.AbsolutePath).TrimStart("/"c))
            If File.Exists(filePath) Then
                Dim data As Byte() = File.ReadAllBytes(filePath)
                context.Response.ContentLength64 = data.Length
                context.Response.OutputStream.Write(data, 0, data.Length)
            Else
                context.Response.StatusCode = 404
            End If
            context.Response.Close()
        Loop
    End Sub

End Module
