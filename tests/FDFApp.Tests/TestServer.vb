Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks

''' <summary>
''' Serves one body on 127.0.0.1 for the tests that read URLs; with a user it asks for Basic
''' authentication and answers 401 to any other credentials (a user sent as domain\user counts
''' as user).
''' </summary>
Public Class TestServer
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener
    Public ReadOnly Url As String

    ''' <summary>
    ''' Binding a TcpListener to port 0 lets the system choose a free port, which is then released
    ''' and used for the HttpListener.
    ''' </summary>
    Public Sub New(ByVal body As Byte(), Optional ByVal user As String = Nothing, Optional ByVal password As String = Nothing)
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' Every path under the prefix gets the same body, so tests may change the extension in Url
        ' and still receive it.
        Url = "http://127.0.0.1:" & port & "/form.pdf"
        _listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        ' Basic authentication is required only when a user is given. Otherwise each request is
        ' answered anonymously.
        If user IsNot Nothing Then _listener.AuthenticationSchemes = AuthenticationSchemes.Basic
        _listener.Start()
        ' The serving loop runs on the thread pool, so the constructor returns as soon as the
        ' listener is started.
        Task.Run(Sub() Serve(body, user, password))
    End Sub

    Private Sub Serve(ByVal body As Byte(), ByVal user As String, ByVal password As String)
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                ' GetContext blocks until a request arrives. Closing the listener in Dispose makes
                ' it throw, which ends the loop.
                context = _listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim identity = If(context.User Is Nothing, Nothing, TryCast(context.User.Identity, HttpListenerBasicIdentity))
            ' With "corp\joe" sent as the user name, Split("\").Last() gives "joe", so only the
            ' part after the last backslash is compared.
            If user IsNot Nothing AndAlso (identity Is Nothing OrElse identity.Name.Split("\"c).Last() <> user OrElse identity.Password <> password) Then
                context.Response.StatusCode = 401
            Else
                context.Response.ContentType = "application/pdf"
                context.Response.OutputStream.Write(body, 0, body.Length)
            End If
            ' Closing each response sends it to the client and frees the connection for the next
            ' request.
            context.Response.Close()
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub

End Class
