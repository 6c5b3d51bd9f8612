''' <summary>
''' The content types under which each document type is sent to a browser.
''' </summary>
Public Class FDFApp_Class
    Public ReadOnly MimeFDF As String = "application/vnd.fdf"
    Public ReadOnly MimePDF As String = "application/pdf"
    Public ReadOnly MimeXDP As String = "application/vnd.adobe.xdp+xml"
    Public ReadOnly MimeXFDF As String = "application/vnd.adobe.xfdf"
    Public ReadOnly MimeXML As String = "text/xml"
End Class
