' Stand-in for the program's update server, for machines that cannot reach it. It is not that
' server: an HTTP server on 127.0.0.1, on a free port, that serves the files of one folder with
' their length and answers 404 for anything else.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Public NotInheritable Class StandInUpdateServer
    Implements IDisposable

    Private ReadOnly _folder As String
    Private ReadOnly _listener As New HttpListener()

    ''' <summary>The server's address, ending in a slash.</summary>
    Public ReadOnly Property BaseUrl As String

    Public Sub New(folder As String)
        _folder = folder
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        BaseUrl = $"http://127.0.0.1:{CType(probe.LocalEndpoint, IPEndPoint).Port}/"
        probe.Stop()

        _listener.Prefixes.Add(BaseUrl)
        _listener.Start()
        Task.Run(AddressOf ServeAsync)
    End Sub

    Private Async Function ServeAsync() As Task
        Do
            Dim context As HttpListenerContext
            Try
                context = Await _listener.GetContextAsync()
            Catch When Not _listener.IsListening
                Return
            End Try

            ' Uri.AbsolutePath has its dot segments resolved, so the path stays inside the folder.
            Using response = context.Response
                Dim file = Path.Combine(_folder, context.Request.Url.AbsolutePath.TrimStart("/"c))
                If IO.File.Exists(file) Then
                    Dim content = IO.File.ReadAllBytes(file)
                    response.ContentLength64 = content.Length
                    Await response.OutputStream.WriteAsync(content)
                Else
                    response.StatusCode = 404
                End If
            End Using
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
