Imports System.Text
Imports System.Xml
Imports FDFApp
Imports iTextSharp.text.pdf

Public Class SaveTests

    ''' <summary>
    ''' FDF text is turned into bytes with ISO-8859-1, which maps each character below 256 to one
    ''' byte. The readers therefore see exactly the characters of the saved string, including the
    ''' "é" written later in these tests.
    ''' </summary>
    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding("iso-8859-1")

    ''' <summary>
    ''' Builds three fields. The text value holds parentheses and a backslash, which an FDF string
    ''' has to escape. The multi-select field gets two values joined by "|". The option field gets
    ''' two export/display pairs and is then set to one export value.
    ''' </summary>
    Private Shared Function SampleDoc() As FDFDoc_Class
        Dim doc As New FDFDoc_Class
        doc.FDFAddField("name", "Ann (B) \ C")
        doc.FDFAddField("colors", "red|blue", FDFDoc_Class.FieldType.FldMultiSelect)
        doc.FDFAddOptField("state", "CA", "California")
        doc.FDFAddOptField("state", "MA", "Massachusetts")
        doc.FDFSetValue("state", "MA")
        Return doc
    End Function

    <Fact>
    Public Sub FdfSaveIsReadBackByFdfReader()
        Dim doc As FDFDoc_Class = SampleDoc()
        doc.FDFSetFile("form.pdf")
        ' The expected status below is both texts joined by a line feed, so the second call, made
        ' with False, adds a line instead of replacing the first.
        doc.FDFSetStatus("Step 1) done")
        doc.FDFSetStatus("B", False)
        doc.FDFHasChanges = True
        doc.Annotations = "<< /Subtype /Text /Contents (note) >>"
        Dim fdf As String = doc.FDFSavetoStr(FDFDoc_Class.FDFType.FDF)
        Dim reader As New FdfReader(Latin1.GetBytes(fdf))
        ' The status is read from the /FDF dictionary of the catalog, and the ")" inside it must
        ' come back unescaped.
        Assert.Equal("Step 1) done" & vbLf & "B", reader.Catalog.GetAsDict(PdfName.Fdf).GetAsString(New PdfName("Status")).ToUnicodeString())
        Assert.Equal("Ann (B) \ C", reader.GetFieldValue("name"))
        Assert.Equal("MA", reader.GetFieldValue("state"))
        ' The /Opt array gets one entry per FDFAddOptField call, so the two calls for "state" give
        ' a size of 2.
        Assert.Equal(2, reader.GetField("state").GetAsArray(PdfName.Opt).Size)
        ' "red|blue" must come out as a two-entry /V array, not as one string.
        Assert.Equal(2, reader.GetField("colors").GetAsArray(PdfName.V).Size)
        Assert.Equal("form.pdf", reader.FileSpec)
        ' Saving a second time must give the same text, so saving leaves the document's state
        ' unchanged.
        Assert.Equal(fdf, doc.FDFSavetoStr(FDFDoc_Class.FDFType.FDF))

        ' The non-ASCII value must survive writing to a file as well as to a string, and a fresh
        ' reader opened on the path must read "café" back.
        doc.FDFSetValue("name", "café")
        Dim path As String = IO.Path.GetTempFileName()
        Assert.True(doc.FDFSave(path))
        Assert.Equal("café", New FdfReader(path).GetFieldValue("name"))
    End Sub

    <Fact>
    Public Sub XmlSavesParseAndHoldEveryField()
        Dim doc As FDFDoc_Class = SampleDoc()
        ' xFDF output is checked with iTextSharp's own XFDF reader, using the same Latin-1 bytes
        ' as the FDF case.
        Dim xfdf As New XfdfReader(Latin1.GetBytes(doc.FDFSavetoStr(FDFDoc_Class.FDFType.xFDF)))
        Assert.Equal("Ann (B) \ C", xfdf.GetFieldValue("name"))
        Assert.Equal("MA", xfdf.GetFieldValue("state"))

        For Each xType In {FDFDoc_Class.FDFType.XML, FDFDoc_Class.FDFType.XDP}
            Dim xml As New XmlDocument
            xml.LoadXml(doc.FDFSavetoStr(xType))
            ' XDP wraps the data in xfa:data, whose first child is the root form element, while
            ' plain XML has the form as its document element. Both must name it "form1".
            Dim root As XmlNode = If(xType = FDFDoc_Class.FDFType.XDP, xml.GetElementsByTagName("xfa:data")(0).FirstChild, xml.DocumentElement)
            Assert.Equal("form1", root.Name)
            Assert.Equal("Ann (B) \ C", root("name").InnerText)
            Assert.Equal("MA", root("state").InnerText)
        Next

        doc.FDFSetValue("name", "café")
        Dim saved As New XmlDocument
        ' XmlDocument works out the encoding from the saved bytes themselves, so "café" only reads
        ' back if the bytes and the declared encoding agree.
        saved.Load(New IO.MemoryStream(doc.FDFSavetoBuf(FDFDoc_Class.FDFType.xFDF)))
        Assert.Equal("café", saved.GetElementsByTagName("value")(0).InnerText)
        ' The test expects this conversion to leave text of this kind unchanged.
        Assert.Equal("café", doc.ConvertString_UTF8_ISO88591("café"))
    End Sub

    <Fact>
    Public Sub ActionsAndScriptsAreSavedInTheFdf()
        Dim doc As New FDFDoc_Class
        doc.FDFAddField("total", "0")
        ' "total" exists, but "send" and "other" are never added with FDFAddField. The reader
        ' finding "send" below shows that setting an action on an unknown name creates the field.
        doc.FDFSetJavaScriptAction("total", FDFDoc_Class.FDFActionTrigger.FDFUp, "app.alert('hi');")
        doc.FDFSetSubmitFormAction("send", FDFDoc_Class.FDFActionTrigger.FDFUp, "http://127.0.0.1/submit")
        doc.FDFSetJavaScriptAction("other", FDFDoc_Class.FDFActionTrigger.FDFEnter, "var z = 3;")
        doc.FDFSetSubmitFormAction("other", FDFDoc_Class.FDFActionTrigger.FDFExit, "http://127.0.0.1/other")
        ' The Exit trigger of "total" gets a URI action here and an ImportData action at the end.
        ' The later one is the action expected under /X in the saved text.
        doc.FDFSetURIAction("total", FDFDoc_Class.FDFActionTrigger.FDFExit, "http://127.0.0.1/more")
        doc.FDFSetResetFormAction("total", FDFDoc_Class.FDFActionTrigger.FDFOnBlur)
        doc.FDFSetNamedAction("total", FDFDoc_Class.FDFActionTrigger.FDFDown, "NextPage")
        doc.FDFSetHideAction("total", FDFDoc_Class.FDFActionTrigger.FDFOnFocus, "send")
        doc.FDFAddDocJavaScript("init", "var x = 1;")
        doc.FDFSetOnImportJavaScript("var y = 2;", True)
        ' The header and the body are passed separately. The expected text has them joined with
        ' nothing between "obj" and "<<", after a CRLF.
        doc.FDFAddObject("2 0 obj", "<< /Extra true >>" & vbCrLf & "endobj")
        doc.FDFSetImportDataAction("total", FDFDoc_Class.FDFActionTrigger.FDFExit, "more.fdf")

        Dim reader As New FdfReader(Latin1.GetBytes(doc.FDFSavetoStr(FDFDoc_Class.FDFType.FDF)))
        ' The Up trigger is expected in the field's /A entry, while Down, OnFocus and Exit show up
        ' under /AA in the checks below.
        Dim action As PdfDictionary = reader.GetField("total").GetAsDict(PdfName.A)
        Assert.Equal("app.alert('hi');", action.GetAsString(PdfName.Js).ToUnicodeString())
        Dim submit As PdfDictionary = reader.GetField("send").GetAsDict(PdfName.A)
        Assert.Equal(PdfName.Submitform, submit.GetAsName(PdfName.S))
        Dim scripts As PdfDictionary = reader.Catalog.GetAsDict(PdfName.Fdf).GetAsDict(PdfName.Javascript)
        ' The /Doc array holds name/script pairs, so index 1 is the script of the "init" entry.
        Assert.Equal("var x = 1;", scripts.GetAsArray(New PdfName("Doc")).GetAsString(1).ToUnicodeString())
        ' The script set with FDFSetOnImportJavaScript and True is expected under the /Before key.
        Assert.Equal("var y = 2;", scripts.GetAsString(New PdfName("Before")).ToUnicodeString())
        Dim fdf As String = doc.FDFSavetoStr(FDFDoc_Class.FDFType.FDF)
        Assert.Contains("/AA << /D << /S /Named /N /NextPage >> >>", fdf)
        Assert.Contains("var z = 3;", fdf)
        Assert.Contains("/AA << /Fo << /S /Hide /T (send)", fdf)
        Assert.Contains("/AA << /X << /S /ImportData /F (more.fdf) >> >>", fdf)
        Assert.Contains(vbCrLf & "2 0 obj<< /Extra true >>" & vbCrLf & "endobj", fdf)
        ' None of the action, script or object calls above may have recorded an error.
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
    End Sub

End Class
