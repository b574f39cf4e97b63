Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks

''' <summary>
''' An HttpListener on a free loopback port standing in for a web server the program calls: answer gives each
''' request's body (Nothing answers 404); Requests lists them as "METHOD path?query".
''' </summary>
Friend NotInheritable Class LocalWeb
    Implements IDisposable
    Private ReadOnly _listener As New HttpListener()
    Public ReadOnly Url As String
    Public ReadOnly Requests As New List(Of String)

    Public Sub New(answer As Func(Of HttpListenerRequest, Byte()))
        Dim tcp As New TcpListener(IPAddress.Loopback, 0)
        tcp.Start()
        Url = $"http://127.0.0.1:{CType(tcp.LocalEndpoint, IPEndPoint).Port}/"
        tcp.Stop()
        _listener.Prefixes.Add(Url)
        _listener.Start()
        Task.Run(Sub()
                     Try
                         Do
                             Dim c = _listener.GetContext()
                             SyncLock Requests : Requests.Add(c.Request.HttpMethod & " " & c.Request.Url.PathAndQuery) : End SyncLock
                             Dim body = answer(c.Request)
                             If body Is Nothing Then c.Response.StatusCode = 404 Else c.Response.OutputStream.Write(body, 0, body.Length)
                             c.Response.Close()
                         Loop
                     Catch ex As Exception
                     End Try
                 End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
