Imports FDFApp
Imports iTextSharp.text.pdf

Public Class PdfJoinTests

    ''' <summary>
    ''' Counts pages, opening the file with the user password when one is given.
    ''' </summary>
    Private Shared Function Pages(ByVal pdf As Byte(), Optional ByVal password As String = Nothing) As Integer
        Return OpenPdf(pdf, password).NumberOfPages
    End Function

    <Fact>
    Public Sub FormsAreJoined()
        ' Different field prefixes keep the two forms' fields apart after the join, so b.name can
        ' still be found.
        Dim forms As Byte()() = {AcroForm("a."), AcroForm("b.")}
        Dim paths As String() = {SaveTemp(forms(0)), SaveTemp(forms(1))}
        Dim doc As New FDFDoc_Class
        Dim outFiles As String() = Enumerable.Range(0, 3).Select(Function(i) SaveTemp({}, ".out.pdf")).ToArray()

        Assert.True(doc.PDFConcatenateForms2File(paths, outFiles(0)))
        Assert.True(doc.PDFConcatenateForms2File(forms, outFiles(1)))
        ' Encrypted output with the user password open.
        Assert.True(doc.PDFConcatenateForms2File(paths, outFiles(2), "open", "owner", PdfWriter.ALLOW_PRINTING))
        For Each pdf In {doc.PDFConcatenateForms2Buf(paths), doc.PDFConcatenateForms2Buf(forms), File.ReadAllBytes(outFiles(0)), File.ReadAllBytes(outFiles(1))}
            Assert.Equal(2, Pages(pdf))
            Assert.NotNull(Fields(pdf).GetFieldItem("b.name"))
        Next
        For Each locked In {doc.PDFConcatenateForms2Buf(paths, "open", "owner", PdfWriter.ALLOW_PRINTING), File.ReadAllBytes(outFiles(2))}
            ' Without the user password the joined file cannot be opened.
            Assert.ThrowsAny(Of Exception)(Function() Pages(locked))
            Assert.Equal(2, Pages(locked, "open"))
        Next
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())

        ' The buffers' trailing zero bytes go, their last byte stays.
        Assert.Equal(New Byte() {1, 2}, doc.GetUsedBytesOnly(New Byte() {1, 2, 0, 0}))

        ' An unreadable path, or nothing to join, is an error and no document.
        Assert.False(doc.PDFConcatenateForms2File({paths(0), paths(0) & ".missing"}, outFiles(0)))
        ' A Nothing path gives Nothing and records an error.
        Assert.Null(doc.PDFConcatenateForms2Buf(New String() {Nothing}))
        Assert.True(doc.FDFHasErrors())
    End Sub

    <Fact>
    Public Sub EachDocumentFillsItsFormBeforeTheJoin()
        Dim docs As FDFDoc_Class() = {New FDFDoc_Class, New FDFDoc_Class}
        Dim paths As String() = {SaveTemp(AcroForm("a.")), SaveTemp(AcroForm("b."))}
        docs(0).FDFAddField("a.name", "Ann")
        docs(1).FDFAddField("b.name", "Bo")
        ' Each document names its own template. The joiner fills each one with that document's
        ' fields before joining the pages.
        docs(0).FDFSetFile(paths(0))
        docs(1).FDFSetFile(paths(1))
        Dim joiner As New FDFDoc_Class
        Dim outFiles As String() = {SaveTemp({}, ".out.pdf"), SaveTemp({}, ".out.pdf")}
        Assert.True(joiner.PDFMergeFDFConcatenateForms2File(docs, outFiles(0)))
        Assert.True(joiner.PDFMergeFDFConcatenateForms2File(paths, docs, outFiles(1)))

        ' A Nothing entry in the document list is skipped. When paths are given, a Nothing path
        ' falls back to that document's own file, so both forms still give two pages with both
        ' values.
        For Each pdf In {joiner.PDFMergeFDFConcatenateForms2Buf({docs(0), Nothing, docs(1)}), joiner.PDFMergeFDFConcatenateForms2Buf({paths(0), Nothing}, docs),
                         File.ReadAllBytes(outFiles(0)), File.ReadAllBytes(outFiles(1))}
            Assert.Equal(2, Pages(pdf))
            Assert.Equal("Ann", Fields(pdf).GetField("a.name"))
            Assert.Equal("Bo", Fields(pdf).GetField("b.name"))
        Next
        ' True flattens every joined form, so no fields remain.
        Assert.Empty(Fields(joiner.PDFMergeFDFConcatenateForms2Buf(docs, True)).Fields)
        Assert.False(joiner.FDFHasErrors(), joiner.FDFDocErrorsStr())
    End Sub

End Class
