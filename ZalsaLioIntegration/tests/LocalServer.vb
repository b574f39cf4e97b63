Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' HttpListener on a free loopback port; handle answers each request in turn. It waits with
''' BeginGetContext, so no thread is left blocked in GetContext (Mono aborts on that at unload).
''' </summary>
NotInheritable Class LocalServer
    Implements IDisposable
    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _handle As Action(Of HttpListenerContext)
    Public ReadOnly Url As String

    Public Sub New(handle As Action(Of HttpListenerContext))
        Dim tcp As New TcpListener(IPAddress.Loopback, 0)
        tcp.Start()
        Url = $"http://127.0.0.1:{CType(tcp.LocalEndpoint, IPEndPoint).Port}/"
        tcp.Stop()
        _handle = handle
        _listener.Prefixes.Add(Url)
        _listener.Start()
        _listener.BeginGetContext(AddressOf Serve, Nothing)
    End Sub

    Private Sub Serve(ar As IAsyncResult)
        Try
            Dim c = _listener.EndGetContext(ar)
            Try : _handle(c) : Catch : End Try
            c.Response.Close()
            _listener.BeginGetContext(AddressOf Serve, Nothing)
        Catch
        End Try
    End Sub

    Public Shared Function Body(c As HttpListenerContext) As String
        Return New IO.StreamReader(c.Request.InputStream, Encoding.UTF8).ReadToEnd()
    End Function

    Public Shared Sub Reply(c As HttpListenerContext, status As Integer, text As String)
        Dim b = Encoding.UTF8.GetBytes(text)
        c.Response.StatusCode = status
        c.Response.OutputStream.Write(b, 0, b.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
