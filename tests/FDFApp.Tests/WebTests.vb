Imports FDFApp

Public Class WebTests

    <Fact>
    Public Sub PostedFormBecomesFields()
        Dim doc As New FDFDoc_Class
        doc.FDFAddField("name", "old")
        ' The form body is URL-encoded, and Run hands the page to the callback while that request
        ' is in progress.
        Dim request As New PostedPage("name=Ann&state=MA&submit=Send")
        Dim result As Boolean
        ' Only "state" is listed as an option field. The expected result is that "name" is
        ' overwritten, "state" becomes FldOption and the "submit" button is left out.
        request.Run(Sub(page) result = doc.FDFCreateFDFFromHTMLForm(page, {"state"}))
        Assert.True(result, doc.FDFDocErrorsStr())
        Assert.Equal("Ann", doc.FDFGetValue("name"))
        Assert.Equal(FDFDoc_Class.FieldType.FldOption, doc.FDFGetFields("state")(0).FieldType)
        Assert.Null(doc.FDFGetValue("submit"))
    End Sub

    <Fact>
    Public Sub PostedFormBecomesXdpFields()
        Dim doc As New FDFDoc_Class
        ' The "customer" form and its "name" field already exist when the posted fields go into a
        ' new form, "order".
        doc.XDPAddForm("customer", "")
        doc.XDPAddField("name", "Zed", "customer")
        Dim request As New PostedPage("name=Ann&state=MA&submit=Send")
        request.Run(Sub(page) doc.FDFCreateXDPFromHTMLForm(page, {"state"}, "order"))
        Assert.Equal("Zed", doc.XDPGetValue("name", "customer"))
        Assert.Equal("Ann", doc.XDPGetValue("name", "order"))
        Assert.Equal(FDFDoc_Class.FieldType.FldOption, doc.XDPGetFields("order", "state")(0).FieldType)
        ' The three fields are name in customer plus name and state in order. The submit button
        ' adds none.
        Assert.Equal(3, doc.XDPFieldCount())
    End Sub

    <Fact>
    Public Sub DownloadsCarryBytesContentTypeAndFileName()
        Dim doc As New FDFDoc_Class
        doc.FDFAddField("name", "Ann")
        Dim fdf As Byte() = doc.FDFSavetoBuf()
        Dim pdf As Byte() = AcroForm()
        Dim mimes As New FDFApp_Class
        ' Each case pairs a download call with its expected body, MIME type and file name. Name
        ' "data" plus the FDF type gives "data.fdf", no name gives "DownloadFile.xfdf", a name
        ' with its own extension is kept, and a PDF name gets ".pdf".
        Dim cases As New List(Of (Run As Action(Of Web.UI.Page), Body As Byte(), Type As String, File As String)) From {
            (Sub(page) doc.ForceDownload(page, fdf, FDFDoc_Class.FDFType.FDF, "data"), fdf, mimes.MimeFDF, "data.fdf"),
            (Sub(page) doc.ForceDownload(page, fdf, FDFDoc_Class.FDFType.xFDF), fdf, mimes.MimeXFDF, "DownloadFile.xfdf"),
            (Sub(page) doc.ForceDownload(page, fdf, "form.xdp"), fdf, mimes.MimeXDP, "form.xdp"),
            (Sub(page) doc.PDFForceDownload(page, pdf, "filled"), pdf, mimes.MimePDF, "filled.pdf")}
        For Each c In cases
            ' A fresh page for each case keeps headers and body from one download out of the next.
            Dim request As New PostedPage("")
            request.Run(c.Run)
            Assert.Equal(c.Body, request.Body.ToArray())
            ' StartsWith allows a charset or other parameter after the MIME type.
            Assert.StartsWith(c.Type, request.Headers("Content-Type"))
            Assert.Equal("attachment; filename=""" & c.File & """", request.Headers("Content-Disposition"))
        Next
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
    End Sub

End Class
