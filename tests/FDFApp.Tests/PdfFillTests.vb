Imports FDFApp
Imports iTextSharp.text.pdf

Public Class PdfFillTests

    ''' <summary>
    ''' Sets Ann, Oslo and MA for the name, city and state fields that the template form is expected
    ''' to hold.
    ''' </summary>
    Private Shared Function FilledDoc() As FDFDoc_Class
        Dim doc As New FDFDoc_Class
        doc.FDFAddField("name", "Ann")
        doc.FDFAddField("city", "Oslo")
        doc.FDFAddField("state", "MA")
        Return doc
    End Function

    <Fact>
    Public Sub SetFileThenToPdfFillsTheForm()
        Dim doc As FDFDoc_Class = FilledDoc()
        ' The template path is stored on the document, so the output calls below merge into it
        ' without being handed a form.
        doc.FDFSetFile(SaveTemp(AcroForm()))
        Dim saved As String = SaveTemp({}, ".out.pdf")
        Assert.True(doc.FDFSavetoFile(saved, FDFDoc_Class.FDFType.PDF))
        Dim written As String = SaveTemp({}, ".out.pdf")
        Assert.True(doc.toFile(written, FDFDoc_Class.FDFType.PDF))
        ' Seven outputs of the same merge, through the byte, stream, string and file writers, must
        ' all carry the same values.
        For Each pdf In {doc.toPDF(), doc.PDFSavetoBuf(), ReadAll(doc.PDFSavetoStream()), doc.FDFSavetoBuf(FDFDoc_Class.FDFType.PDF),
                         doc.DefaultEncoding.GetBytes(doc.FDFSavetoArray(FDFDoc_Class.FDFType.PDF)), File.ReadAllBytes(saved), File.ReadAllBytes(written)}
            Assert.Equal("Ann", Fields(pdf).GetField("name"))
            Assert.Equal("MA", Fields(pdf).GetField("state"))
        Next
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
    End Sub

    <Fact>
    Public Sub EveryMergeOverloadFillsTheForm()
        Dim form As Byte() = AcroForm()
        Dim path As String = SaveTemp(form)
        Dim doc As FDFDoc_Class = FilledDoc()
        doc.FDFSetFile(path)
        ' state gets three options, which must reach the form's list as its export values.
        doc.FDFAddOptField("state", {"CA", "MA", "NY"}, {"California", "Massachusetts", "New York"})
        ' The doubled backslash in this VB string must appear as a single backslash in the PDF's
        ' document script, as checked below.
        doc.FDFAddDocJavaScript("init", "var started = 'C:\\reports';")
        Dim other As New FDFDoc_Class
        Dim outFile As String = SaveTemp({}, ".out.pdf")
        Dim results As New List(Of Byte()) From {
            doc.PDFMergeFDF2Buf(form),
            doc.PDFMergeFDF2Buf(New MemoryStream(form)),
            doc.PDFMergeFDF2Buf(path, False, "", False, False),
            doc.PDFMergeFDF2Buf(CType(Nothing, Stream)),
            other.PDFMergeFDF2Buf(doc, form),
            other.PDFMergeFDF2Buf(doc, path),
            ReadAll(doc.PDFMergeFDF2Stream("", "owner", PdfWriter.ALLOW_PRINTING, path)),
            doc.PDFMergeFDF2Buf("", "owner", PdfWriter.ALLOW_PRINTING, path),
            doc.PDFMergeFDF2Buf(form, "", "owner", PdfWriter.ALLOW_PRINTING),
            doc.PDFMergeFDF2Buf(New MemoryStream(form), "", "owner", PdfWriter.ALLOW_PRINTING),
            other.PDFMergeFDF2Buf(doc, form, "", "owner", PdfWriter.ALLOW_PRINTING),
            other.PDFMergeFDF2Buf(doc, "", "owner", PdfWriter.ALLOW_PRINTING, path)}
        ' The file overload returns True on success. It takes an empty user password and an owner
        ' password.
        Assert.True(doc.PDFMergeFDF2File(outFile, "", "owner", PdfWriter.ALLOW_PRINTING, path))
        results.Add(File.ReadAllBytes(outFile))
        For Each pdf In results
            Dim reader As PdfReader = OpenPdf(pdf)
            Assert.Equal("Ann", reader.AcroFields.GetField("name"))
            Assert.Equal("Oslo", reader.AcroFields.GetField("city"))
            Assert.Equal({"CA", "MA", "NY"}, reader.AcroFields.GetListOptionExport("state"))
            Assert.Contains("var started = 'C:\reports';", reader.JavaScript)
            ' Every output must end with the end-of-file marker and a single line feed, so no
            ' padding follows it.
            Assert.Equal("%%EOF" & vbLf, Text.Encoding.ASCII.GetString(pdf, pdf.Length - 6, 6))
        Next
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
        Assert.False(other.FDFHasErrors(), other.FDFDocErrorsStr())
    End Sub

    <Fact>
    Public Sub FlattenLeavesNoFields()
        Dim doc As FDFDoc_Class = FilledDoc()
        ' True flattens the form, so no fields remain.
        Dim flat As Byte() = doc.PDFMergeFDF2Buf(AcroForm(), True)
        Assert.Empty(Fields(flat).Fields)
        Assert.Empty(Fields(doc.PDFMergeFDF2Buf(AcroForm(), "", "owner", 0, True)).Fields)
    End Sub

    <Fact>
    Public Sub EncryptedFormOpensOnlyWithItsPassword()
        Dim doc As FDFDoc_Class = FilledDoc()
        ' The user password is open, with 40-bit encryption.
        Dim locked As Byte() = doc.PDFMergeFDF2Buf(AcroForm(), "open", "owner", PdfWriter.ALLOW_PRINTING, False, FDFDoc_Class.EncryptionStrength.STRENGTH40BITS)
        ' Without the user password the reader refuses the file.
        Assert.ThrowsAny(Of Exception)(Function() New PdfReader(locked))
        Assert.Equal("Ann", Fields(locked, "open").GetField("name"))

        ' An encrypted form is filled again with its owner password.
        doc.FDFSetValue("name", "Bo")
        ' The third argument is the owner password that opens the locked form. The output then
        ' reads with no password, so it is not encrypted again.
        Dim refilled As Byte() = doc.PDFMergeFDF2Buf(locked, False, "owner")
        Assert.Equal("Bo", Fields(refilled).GetField("name"))
    End Sub

    <Fact>
    Public Sub OptionsSubmitUrlAndDocumentScriptReachThePdf()
        Dim doc As New FDFDoc_Class
        doc.FDFAddOptField("state", {"NY", "TX"}, {"New York", "Texas"})
        ' Sets the URL on the button's mouse-up submit action. The check below reads it from /A,
        ' then /F, then its /F string.
        doc.FDFSetSubmitFormAction(SubmitButton, FDFDoc_Class.FDFActionTrigger.FDFUp, "http://127.0.0.1/new")
        doc.FDFAddDocJavaScript("init", "var started = 'C:\\reports';")
        doc.FDFAddDocJavaScript("more", "var more = true;")
        Dim pdf As Byte() = doc.PDFMergeFDF2Buf(AcroForm())

        Dim reader As New PdfReader(pdf)
        Assert.Equal({"NY", "TX"}, reader.AcroFields.GetListOptionExport("state"))
        Dim action As PdfDictionary = reader.AcroFields.GetFieldItem(SubmitButton).GetWidget(0).GetAsDict(PdfName.A)
        Assert.Equal("http://127.0.0.1/new", action.GetAsDict(PdfName.F).GetAsString(PdfName.F).ToString())
        Assert.Contains("var started = 'C:\reports';", reader.JavaScript)
        Assert.Contains("var more = true;", reader.JavaScript)
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
    End Sub

    <Fact>
    Public Sub MissingTemplateGivesNothingAndAnError()
        Dim doc As FDFDoc_Class = FilledDoc()
        ' The path does not exist, so toPDF has no template and returns Nothing with an error
        ' recorded.
        doc.FDFSetFile(IO.Path.Combine(IO.Path.GetTempPath(), "no-such-form.pdf"))
        Assert.Null(doc.toPDF())
        Assert.True(doc.FDFHasErrors())
        ' A document that never had a file set has no template for a Nothing stream to fall back
        ' on.
        Assert.Null(New FDFDoc_Class().PDFMergeFDF2Buf(CType(Nothing, Stream)))
    End Sub

    <Fact>
    Public Sub UsageRightsAreKeptOnlyWhenAsked()
        Dim form As Byte() = WithUsageRights(AcroForm())
        Dim doc As FDFDoc_Class = FilledDoc()
        Assert.True(doc.HasUsageRights_PDF(form))
        ' Flattening drops the usage rights.
        Assert.False(doc.HasUsageRights_PDF(doc.PDFMergeFDF2Buf(form, True)))
        ' The path overload, called with these flags, also returns a form without usage rights.
        Assert.False(doc.HasUsageRights_PDF(doc.PDFMergeFDF2Buf(SaveTemp(form), False, "", False, True)))

        ' Kept by an incremental update after the original bytes.
        doc.PreserveUsageRights = True
        Dim kept As Byte() = doc.PDFMergeFDF2Buf(form)
        Assert.True(doc.HasUsageRights_PDF(kept))
        ' Only the first form.Length - 1 bytes are compared, and they must start the output
        ' unchanged.
        Assert.Equal(form.Take(form.Length - 1), kept.Take(form.Length - 1))
        Assert.Equal("Ann", Fields(kept).GetField("name"))
        ' Encrypting rewrites the file, so the rights cannot stay, but the form is still filled.
        Assert.Equal("Ann", Fields(ReadAll(doc.PDFMergeFDF2Stream("", "owner", PdfWriter.ALLOW_PRINTING, SaveTemp(form)))).GetField("name"))

        doc.PreserveUsageRights = False
        doc.RemoveUsageRights = True
        ' With preservation off and RemoveUsageRights set, a plain merge leaves no usage rights.
        Assert.False(doc.HasUsageRights_PDF(doc.PDFMergeFDF2Buf(form)))
    End Sub

End Class
