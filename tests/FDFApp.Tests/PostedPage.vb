Imports System.Web
Imports System.Web.Hosting
Imports System.Web.UI

''' <summary>
''' Runs a page in process for a request that posts a form; what the page sends back, headers and
''' body, is kept.
''' </summary>
Public Class PostedPage
    Inherits SimpleWorkerRequest

    ''' <summary>
    ''' The posted request body, set once in the constructor.
    ''' </summary>
    Private ReadOnly _body As Byte()
    ''' <summary>
    ''' Collects the response bytes the page sends. Headers collects the response headers with
    ''' case-insensitive names.
    ''' </summary>
    Public ReadOnly Body As New MemoryStream
    Public ReadOnly Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Private Class ActionPage
        Inherits Page
        Public OnLoadAction As Action(Of Page)
        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            OnLoadAction(Me)
        End Sub
    End Class

    Public Sub New(ByVal form As String)
        ' Sets the application at the root, the temp folder as its physical path, the page
        ' form.aspx and an empty query. The StringWriter gets no body because
        ' SendResponseFromMemory is overridden.
        MyBase.New("/", IO.Path.GetTempPath(), "form.aspx", "", New StringWriter)
        ' The form text must already be URL-encoded ASCII.
        _body = Text.Encoding.ASCII.GetBytes(form)
    End Sub

    ''' <summary>
    ''' Runs action as the page loads, then sends the response.
    ''' </summary>
    Public Sub Run(ByVal action As Action(Of Page))
        Dim page As New ActionPage With {.OnLoadAction = action}
        Dim context As New HttpContext(Me)
        ' Runs the page life cycle, which calls the action from OnLoad.
        page.ProcessRequest(context)
        ' Flush pushes the headers and the buffered body through the Send overrides into Headers
        ' and Body.
        context.Response.Flush()
    End Sub

    Public Overrides Function GetHttpVerbName() As String
        Return "POST"
    End Function

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        ' This content type makes ASP.NET parse the body into Request.Form, and the length tells
        ' it how many bytes to take.
        If index = HeaderContentType Then Return "application/x-www-form-urlencoded"
        If index = HeaderContentLength Then Return _body.Length.ToString()
        Return MyBase.GetKnownRequestHeader(index)
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return _body
    End Function

    ''' <summary>
    ''' The whole body is preloaded, so ASP.NET never asks to read more.
    ''' </summary>
    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Sub SendResponseFromMemory(ByVal data As Byte(), ByVal length As Integer)
        Body.Write(data, 0, length)
    End Sub

    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        Headers(GetKnownResponseHeaderName(index)) = value
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        Headers(name) = value
    End Sub

End Class
