Imports FDFApp
Imports iTextSharp.text.pdf

Public Class PdfToolsTests

    <Fact>
    Public Sub FlattenKeepsOnlyTheExcludedFields()
        Dim doc As New FDFDoc_Class
        Dim path As String = SaveTemp(AcroForm())
        ' Flattens every field except those named, so only city remains.
        Assert.Equal({"city"}, Fields(ReadAll(doc.PDFFlatten2Stream(path, {"city"}))).Fields.Keys.ToArray())
        ' Nothing excludes no field, so every field goes.
        Assert.Empty(Fields(ReadAll(doc.PDFFlatten2Stream(path, Nothing))).Fields)
        ' The third argument False leaves the form unflattened, so all five fields stay.
        Assert.Equal(5, Fields(ReadAll(doc.PDFFlatten2Stream(path, Nothing, False))).Fields.Count)
    End Sub

    <Fact>
    Public Sub UsageRightsAreFoundAndRemovedFromEverySource()
        Dim form As Byte() = WithUsageRights(AcroForm())
        Dim doc As New FDFDoc_Class
        ' Usage rights are found from a path and from a stream alike.
        Assert.True(doc.HasUsageRights_PDF(SaveTemp(form)))
        Assert.True(doc.HasUsageRights_PDF(New MemoryStream(form)))
        Using server As New TestServer(form)
            ' Four sources (path, bytes, stream and URL) must each give bytes without rights that
            ' still end with the end-of-file marker and keep the name field.
            For Each stripped In {doc.RemoveUsageRights_PDF(SaveTemp(form)), doc.RemoveUsageRights_PDF(form),
                                  doc.RemoveUsageRights_PDF(New MemoryStream(form)), doc.RemoveUsageRights_PDF(server.Url)}
                Assert.False(doc.HasUsageRights_PDF(stripped))
                Assert.Equal("%%EOF" & vbLf, Text.Encoding.ASCII.GetString(stripped, stripped.Length - 6, 6))
                Assert.NotNull(Fields(stripped).GetFieldItem("name"))
            Next
        End Using
        Dim plain As Byte() = AcroForm()
        ' A form without rights comes back as the very same array, not a copy.
        Assert.Same(plain, doc.RemoveUsageRights_PDF(plain))
        Dim path As String = SaveTemp(plain)
        ' The file is held open for reading with read sharing, and ReadFileToBytes must still read
        ' it whole.
        Using held As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
            Assert.Equal(plain, doc.ReadFileToBytes(path))
        End Using
    End Sub

    <Fact>
    Public Sub SubmitButtonGetsTheNewUrlAndFormat()
        Dim form As Byte() = AcroForm()
        Dim doc As New FDFDoc_Class
        ' Each source gets the new URL on the button's submit action, and the xFDF type sets the
        ' SUBMIT_XFDF flag.
        For Each changed In {doc.Change_SubmitButtonURL(SaveTemp(form), "", SubmitButton, "http://127.0.0.1/xfdf", FDFDoc_Class.FDFType.xFDF),
                             doc.Change_SubmitButtonURL(form, "", SubmitButton, "http://127.0.0.1/xfdf", FDFDoc_Class.FDFType.xFDF),
                             doc.Change_SubmitButtonURL(New MemoryStream(form), "", SubmitButton, "http://127.0.0.1/xfdf", FDFDoc_Class.FDFType.xFDF)}
            Dim action As PdfDictionary = Fields(changed).GetFieldItem(SubmitButton).GetWidget(0).GetAsDict(PdfName.A)
            Assert.Equal("http://127.0.0.1/xfdf", action.GetAsDict(PdfName.F).GetAsString(PdfName.F).ToString())
            Assert.Equal(PdfAction.SUBMIT_XFDF, action.GetAsNumber(PdfName.Flags).IntValue)
        Next
        ' nowhere is no field, and name is a field but not the submit button. Either way every
        ' source gives Nothing.
        For Each missing In {"nowhere", "name"}
            Assert.Null(doc.Change_SubmitButtonURL(SaveTemp(form), "", missing, "http://127.0.0.1/xfdf", FDFDoc_Class.FDFType.xFDF))
            Assert.Null(doc.Change_SubmitButtonURL(form, "", missing, "http://127.0.0.1/xfdf", FDFDoc_Class.FDFType.xFDF))
            Assert.Null(doc.Change_SubmitButtonURL(New MemoryStream(form), "", missing, "http://127.0.0.1/xfdf", FDFDoc_Class.FDFType.xFDF))
        Next
    End Sub

    <Fact>
    Public Sub TypeIsFoundFromContentPathOrUrl()
        Dim doc As New FDFDoc_Class
        doc.FDFAddField("name", "Ann")
        ' Each format the document saves must be recognized from its own text.
        For Each xType In {FDFDoc_Class.FDFType.FDF, FDFDoc_Class.FDFType.xFDF, FDFDoc_Class.FDFType.XML, FDFDoc_Class.FDFType.XDP}
            Assert.Equal(xType, doc.Determine_Type(doc.FDFSavetoStr(xType)))
        Next
        Assert.Equal(FDFDoc_Class.FDFType.PDF, doc.Determine_Type(AcroForm()))
        ' A form with XFA is reported as XPDF, while a plain AcroForm is reported as PDF.
        Assert.Equal(FDFDoc_Class.FDFType.XPDF, doc.Determine_Type(XfaForm()))
        Assert.Equal(FDFDoc_Class.FDFType.PDF, doc.Determine_Type(SaveTemp(AcroForm())))
        Assert.Equal(FDFDoc_Class.FDFType.XPDF, doc.Determine_Type(SaveTemp(XfaForm())))
        Assert.Equal(FDFDoc_Class.FDFType.XPDF, doc.Determine_Type(New MemoryStream(XfaForm())))
        Using server As New TestServer(XfaForm())
            Assert.Equal(FDFDoc_Class.FDFType.XPDF, doc.Determine_Type(server.Url))
            ' A query string on the URL must not hide the type.
            Assert.Equal(FDFDoc_Class.FDFType.XPDF, doc.Determine_Type(server.Url & "?copy=1"))
        End Using
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
    End Sub

    <Fact>
    Public Sub RestrictedFileIsDownloadedWithItsCredentials()
        Dim form As Byte() = AcroForm()
        Dim doc As New FDFDoc_Class
        Using open As New TestServer(form)
            ' With no credentials, an open server returns the file unchanged.
            Assert.Equal(form, ReadAll(doc.Download_RestrictedFile(open.Url)))
        End Using
        Using locked As New TestServer(form, "user", "secret")
            Assert.Equal(form, ReadAll(doc.Download_RestrictedFile(locked.Url, "user", "secret")))
            ' The domain argument is accepted alongside the user name and password.
            Assert.Equal(form, ReadAll(doc.Download_RestrictedFile(locked.Url, "user", "secret", "domain")))
            ' A wrong password must throw rather than return content.
            Assert.ThrowsAny(Of Exception)(Function() doc.Download_RestrictedFile(locked.Url, "user", "wrong"))
        End Using
    End Sub

End Class
