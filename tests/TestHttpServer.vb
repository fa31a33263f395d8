Imports System.Net
Imports System.Threading

''' <summary>
''' A small HTTP server on 127.0.0.1 for the tests: serves fixed pages by path and notes each
''' request as "METHOD path?query body".
''' </summary>
Public Class TestHttpServer
    Implements IDisposable
    Private ReadOnly Listener As New HttpListener
    Private ReadOnly Pages As Dictionary(Of String, String)
    Private ReadOnly Seen As New List(Of String)
    Public ReadOnly Port As Integer

    Public Sub New(ByVal pages As Dictionary(Of String, String))
        Me.Pages = pages
        ' Picks a free port by binding a TcpListener to port 0 and reading the port the OS
        ' assigned, then releases it so HttpListener can claim it.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Listener.Start()
        ' A background thread, so a running Serve loop does not keep the test process alive.
        Dim t As New Thread(AddressOf Serve)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Function Url(ByVal path As String) As String
        Return "http://127.0.0.1:" & Port & path
    End Function

    Public ReadOnly Property Requests As String()
        Get
            ' Serve adds entries from its own thread, so reads lock too and return a copy.
            SyncLock Seen
                Return Seen.ToArray()
            End SyncLock
        End Get
    End Property

    Private Sub Serve()
        Try
            Do
                ' GetContext blocks until a request arrives; once Dispose closes the listener it
                ' throws, and the empty Catch ends the loop and the thread.
                Dim ctx As HttpListenerContext = Listener.GetContext()
                Dim body As String = New IO.StreamReader(ctx.Request.InputStream).ReadToEnd()
                SyncLock Seen
                    ' Trim drops the trailing space when there is no body, e.g. "GET /a?x=1".
                    Seen.Add((ctx.Request.HttpMethod & " " & ctx.Request.Url.PathAndQuery & " " & body).Trim())
                End SyncLock
                Dim page As String = Nothing
                ' Lookup uses AbsolutePath without the query, so "/a?x=1" finds key "/a"; a miss
                ' leaves page Nothing and gives 404.
                ctx.Response.StatusCode = If(Pages.TryGetValue(ctx.Request.Url.AbsolutePath, page), 200, 404)
                Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(If(page, "<html><title>404</title></html>"))
                ctx.Response.ContentType = "text/html; charset=utf-8"
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                ctx.Response.Close()
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub
End Class
