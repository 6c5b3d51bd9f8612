Imports FDFApp
Imports iTextSharp.text.pdf

Public Class XfaFillTests

    ''' <summary>
    ''' One form1 holding name and city, tied to the PDF path. Callers that pass the PDF bytes
    ''' themselves give "".
    ''' </summary>
    Private Shared Function FormDoc(ByVal path As String) As FDFDoc_Class
        Dim doc As New FDFDoc_Class
        doc.XDPAddForm("form1", path)
        doc.XDPAddField("name", "Ann", "form1")
        doc.XDPAddField("city", "Oslo", "form1")
        Return doc
    End Function

    <Fact>
    Public Sub XdpDataFillsXfaAndAcroForms()
        ' This XFA packet has no AcroForm fields behind it, so the data can only land in the
        ' datasets.
        Dim xfaOnly As Byte() = XfaForm(False)
        Dim doc As FDFDoc_Class = FormDoc(SaveTemp(xfaOnly))
        ' Merging into bytes, toXPDF and toXFA must all write name and city into the datasets.
        For Each pdf In {doc.PDFMergeXDP2Buf(xfaOnly), doc.toXPDF(), doc.toXFA()}
            Assert.Equal("Ann", XfaData(pdf)("name").InnerText)
            Assert.Equal("Oslo", XfaData(pdf)("city").InnerText)
        Next
        ' AcroForm fields named the XFA way (form1[0].name[0]) are filled from form1's "name"
        ' field.
        Dim acroForm As Byte() = TestPdfs.AcroForm("form1[0].", "[0]")
        Assert.Equal("Ann", Fields(doc.PDFMergeXDP2Buf(acroForm)).GetField("form1[0].name[0]"))
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
    End Sub

    <Fact>
    Public Sub EveryXdpMergeOverloadFillsTheXfa()
        Dim form As Byte() = XfaForm(False)
        Dim path As String = SaveTemp(form)
        Dim doc As FDFDoc_Class = FormDoc(path)
        Dim other As New FDFDoc_Class
        Dim xdp As String = doc.FDFSavetoStr(FDFDoc_Class.FDFType.XDP)
        ' Every unencrypted overload, including those run from a second document given the first
        ' one or its XDP text, must fill the XFA.
        Dim open As New List(Of Byte()) From {
            doc.PDFMergeXDP2Buf(form), doc.PDFMergeXDP2Buf(path), doc.PDFMergeXDP2Buf(New MemoryStream(form)),
            other.PDFMergeXDP2Buf(doc, path), other.PDFMergeXDP2Buf(xdp, doc),
            ReadAll(other.PDFMergeXDP2Stream(doc)), ReadAll(other.PDFMergeXDP2Stream(xdp, doc))}
        ' Each call encrypts with user password "open", owner password "owner" and permissions 0.
        Dim locked As New List(Of Byte()) From {
            doc.PDFMergeXDP2Buf("open", "owner", 0, path),
            doc.PDFMergeXDP2Buf(form, "open", "owner", 0, False, FDFDoc_Class.EncryptionStrength.STRENGTH128BITS),
            doc.PDFMergeXDP2Buf(path, "open", "owner"),
            doc.PDFMergeXDP2Buf(New MemoryStream(form), "open", "owner", 0),
            doc.PDFMergeXDP2Buf("open", "owner", 0, New MemoryStream(form)),
            ReadAll(doc.PDFMergeXDP2Stream("open", "owner", 0, path)),
            ReadAll(other.PDFMergeXDP2Stream(xdp, "open", "owner", 0, path))}
        For Each pdf In open
            Assert.Equal("Ann", XfaData(pdf)("name").InnerText)
        Next
        For Each pdf In locked
            ' Without the password the file cannot be opened, and with "open" its data must read
            ' back.
            Assert.ThrowsAny(Of Exception)(Function() New PdfReader(pdf))
            Assert.Equal("Oslo", XfaData(pdf, "open")("city").InnerText)
        Next
        ' And 7 keeps the low bits of the crypto mode, which hold the encryption type. locked(2)
        ' passes no strength and is expected to use 128-bit.
        Assert.Equal(PdfWriter.STANDARD_ENCRYPTION_128, OpenPdf(locked(2), "open").GetCryptoMode() And 7)
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
        Assert.False(other.FDFHasErrors(), other.FDFDocErrorsStr())

        ' Data that cannot be written into the XFA is an error, not an unfilled PDF.
        Assert.Null(doc.PDFMergeXDP2Buf("open", "owner", 0, SaveTemp(XfaForm(False, False))))
        Assert.True(doc.FDFHasErrors())
    End Sub

    <Fact>
    Public Sub AcroFormsAreFlattenedAndOpenedWithTheirOwnerPassword()
        Dim doc As FDFDoc_Class = FormDoc("")
        Dim form As Byte() = AcroForm("form1[0].", "[0]")
        ' Flattening with True leaves no form fields in the output.
        Assert.Empty(Fields(doc.PDFMergeXDP2Buf(form, True)).Fields)
        ' Opened with "open", this 40-bit encrypted copy still holds name filled from form1.
        Dim locked As Byte() = doc.PDFMergeXDP2Buf(form, "open", "owner", 0, False, FDFDoc_Class.EncryptionStrength.STRENGTH40BITS)
        Assert.Equal("Ann", Fields(locked, "open").GetField("form1[0].name[0]"))
        doc.XDPSetValue("name", "Bo", "form1")
        ' Reopened with the owner password and not flattened, the already filled form takes the
        ' new value.
        Assert.Equal("Bo", Fields(doc.PDFMergeXDP2Buf(locked, False, "owner")).GetField("form1[0].name[0]"))
    End Sub

    <Fact>
    Public Sub EachDocumentFillsItsXfaFormBeforeTheJoin()
        Dim docs As New List(Of FDFDoc_Class)
        Dim paths As New List(Of String)
        For Each part In {"a", "b"}
            ' Each part's fields sit under form1[0].a[0]. or form1[0].b[0]., matching the form
            ' name given to its document.
            paths.Add(SaveTemp(AcroForm("form1[0]." & part & "[0].", "[0]")))
            Dim doc As New FDFDoc_Class
            doc.XDPAddForm(part, paths.Last())
            doc.XDPAddField("name", part.ToUpper(), part)
            docs.Add(doc)
        Next
        Dim joiner As New FDFDoc_Class
        ' Empty temp files serve as output paths for the two file overloads.
        Dim outFiles As String() = {SaveTemp({}, ".out.pdf"), SaveTemp({}, ".out.pdf")}
        Assert.True(joiner.PDFMergeXDPConcatenateForms2File(docs.ToArray(), outFiles(0)))
        Assert.True(joiner.PDFMergeXDPConcatenateForms2File(paths.ToArray(), docs.ToArray(), outFiles(1)))
        ' Every overload, whether it gets the paths from each document or from an explicit list,
        ' must give two pages with each part's own value.
        For Each pdf In {joiner.PDFMergeXDPConcatenateForms2Buf(docs.ToArray()), joiner.PDFMergeXDPConcatenateForms2Buf(paths.ToArray(), docs.ToArray()),
                         File.ReadAllBytes(outFiles(0)), File.ReadAllBytes(outFiles(1))}
            Assert.Equal(2, New PdfReader(pdf).NumberOfPages)
            Assert.Equal("A", Fields(pdf).GetField("form1[0].a[0].name[0]"))
            Assert.Equal("B", Fields(pdf).GetField("form1[0].b[0].name[0]"))
        Next
        Assert.False(joiner.FDFHasErrors(), joiner.FDFDocErrorsStr())
    End Sub

End Class
