Imports System.Xml
Imports FDFApp

Public Class XdpTests

    ''' <summary>
    ''' In saved XDP the first child of xfa:data is the root form element.
    ''' </summary>
    Private Shared Function DataRoot(ByVal doc As FDFDoc_Class) As XmlNode
        Dim xdp As New XmlDocument
        xdp.LoadXml(doc.FDFSavetoStr(FDFDoc_Class.FDFType.XDP))
        Return xdp.GetElementsByTagName("xfa:data")(0).FirstChild
    End Function

    ''' <summary>
    ''' form1 (name) holding page1 (city), which holds detail (item).
    ''' </summary>
    Private Shared Function NestedDoc() As FDFDoc_Class
        ' A subform added by name alone nests under the current form, giving level form1/page1.
        ' The array overload names the parent path explicitly.
        Dim doc As New FDFDoc_Class
        doc.XDPAddForm("form1", "form.pdf")
        ' The "&" must be escaped in the saved XML, and the checks below read it back unescaped.
        doc.XDPAddField("name", "Ann & Bo", "form1")
        doc.XDPAddSubForm("page1", "form.pdf")
        doc.XDPAddField("city", "Oslo", "page1")
        doc.XDPAddSubForm({"form1", "page1"}, "detail", "form.pdf")
        doc.XDPAddField("item", "Pen", "detail")
        Return doc
    End Function

    <Fact>
    Public Sub FormsAndSubformsNestInTheSavedData()
        Dim doc As FDFDoc_Class = NestedDoc()
        Assert.Equal("Ann & Bo", doc.XDPGetValue("name", "form1"))
        ' Without a form name the value is still found, here in page1.
        Assert.Equal("Oslo", doc.XDPGetValue("city"))
        ' A form level is the chain of form names joined with "/".
        Assert.Equal("Pen", doc.XDPGetValue_FormLevel("item", "form1/page1/detail"))
        Dim root As XmlNode = DataRoot(doc)
        Assert.Equal("form1", root.Name)
        Assert.Equal("Ann & Bo", root("name").InnerText)
        Assert.Equal("Oslo", root("page1")("city").InnerText)
        Assert.Equal("Pen", root("page1")("detail")("item").InnerText)

        Dim xml As New XmlDocument
        xml.LoadXml(doc.FDFSavetoStr(FDFDoc_Class.FDFType.XML))
        Assert.Equal("Pen", xml.DocumentElement("page1")("detail")("item").InnerText)

        Assert.NotNull(doc.FDFData)
        Assert.Contains("<item>Pen</item>", doc.XDPData)
        ' XDPData can be set directly and reads back exactly as set.
        doc.XDPData = "<form1/>"
        Assert.Equal("<form1/>", doc.XDPData)
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())

        ' Forms that repeat one level are each closed.
        Dim orders As New FDFDoc_Class
        For Each value In {"1", "2"}
            ' Each pass adds a new top-level "order" form. The field call without a form name
            ' fills that latest form, so each order keeps its own qty.
            orders.XDPAddSubForm({"order"}, "form.pdf")
            orders.XDPAddField("qty", value)
        Next
        For Each xType In {FDFDoc_Class.FDFType.XDP, FDFDoc_Class.FDFType.XML}
            xml.LoadXml(orders.FDFSavetoStr(xType))
            ' Both saved formats must close each repeated "order" element, so the two qty values
            ' come out in order.
            Assert.Equal({"1", "2"}, xml.GetElementsByTagName("order").Cast(Of XmlNode).Select(Function(n) n("qty").InnerText))
        Next
    End Sub

    <Fact>
    Public Sub FormsAreFoundByNameNumberAndLevel()
        Dim doc As FDFDoc_Class = NestedDoc()
        Dim page As Integer = doc.XDPFormNumber("page1")
        ' A form found by name or by its path of names gives the same number, and name lookup
        ' ignores case ("PAGE1").
        Assert.Equal(page, doc.XDPFormNumber({"form1", "page1"}))
        Assert.Equal("page1", doc.XDPForm(page).FormName)
        Assert.Equal("form1/page1", doc.XDPForm("PAGE1").FormLevel)
        Assert.Equal("detail", doc.XDPForm_FormLevel("form1/page1/detail").FormName)
        Assert.Equal({"page1"}, doc.XDPGetForms({"page1"}).Select(Function(f) f.FormName))
        Assert.Equal({"form1/page1"}, doc.XDPGetForm("form1/page1").Select(Function(f) f.FormLevel))
        ' With True the result holds the form and the forms beneath it: page1 and detail, which
        ' makes 2.
        Assert.Equal(2, doc.XDPGetForm("form1/page1", True).Length)
        Assert.Equal(2, doc.XDPGetAllForms_FormLevel("form1/page1").Length)
        Assert.Equal({"city"}, doc.XDPGetFields("page1").Select(Function(f) f.FieldName))
        ' Three fields in all: name, city and item across the nested forms.
        Assert.Equal(3, doc.XDPFieldCount())
        Assert.Equal({"Oslo"}, doc.FDFGetValues("city", "page1"))
        Assert.Equal({"Oslo"}, doc.FDFGetValues("city", page))
        Assert.Equal("Oslo", doc.XDPGetValue("city", page))
    End Sub

    <Fact>
    Public Sub IndexedFieldsKeepTheirNumbers()
        Dim doc As New FDFDoc_Class
        doc.XDPAddForm("form1", "form.pdf")
        ' The index written in the name ("[0]", "[1]") decides the entry's number.
        doc.XDPAddField("line[0]", "first", "form1", FDFDoc_Class.FieldType.FldTextual, True, False)
        doc.XDPAddField("line[1]", "second", "form1", FDFDoc_Class.FieldType.FldTextual, True, False)
        ' A name with no index gets the next number after the highest one, 2 here, which
        ' XDPGetLastFieldNumber then reports.
        doc.XDPAddField("line", "third", doc.XDPFormNumber("form1"), FDFDoc_Class.FieldType.FldTextual, True, False)
        Assert.Equal(2, doc.XDPGetLastFieldNumber("line"))
        Assert.Equal("second", doc.XDPGetValue("line", 1, "form1"))
        Assert.Equal("third", doc.XDPGetValue("line", 2, "form1"))

        ' This overload takes the number separately and names no form, so it adds index 3 to the
        ' current form, form1.
        doc.XDPAddField("line", 3, "fourth", FDFDoc_Class.FieldType.FldTextual, True, False)
        Assert.Equal(3, doc.XDPGetLastFieldNumber("line"))
        doc.XDPSetValue("line", 1, "SECOND")
        Assert.Equal("SECOND", doc.XDPGetValue("line", 1, "form1"))
        Assert.Equal("first", doc.XDPGetValue("line", 0, "form1"))
        ' Although 0 is passed, the expected result shows the "[2]" in the name choosing which
        ' entry gets the value.
        doc.XDPAddField("line[2]", 0, "THIRD")
        Assert.Equal("THIRD", doc.XDPGetValue("line", 2, "form1"))
        Assert.Equal("first", doc.XDPGetValue("line", 0, "form1"))

        ' Replacing overwrites the first field of the name; adding appends another.
        doc.XDPAddField("line", "new first", "form1")
        Assert.Equal("new first", doc.XDPGetValue("line", 0, "form1"))
        Assert.Equal(4, doc.XDPGetFields("form1", "line").Length)

        ' From the unnamed first entry, a number is looked for in every form that has the name,
        ' and the current form stays.
        doc.XDPAddForm("form2", "form.pdf")
        ' form2 gets only index 5. Form entry 0 has no name, and the current form name reads "".
        doc.XDPAddField("line[5]", "sixth", "form2", FDFDoc_Class.FieldType.FldTextual, True, False)
        Assert.Null(doc.XDPForm(0).FormName)
        ' From that unnamed entry the setter searches every form holding "line" for index 5. It
        ' changes form2's entry, and form1 keeps four fields.
        doc.XDPSetValue("line", 5, "SIXTH")
        Assert.Equal("", doc.XDPFormName)
        Assert.Equal("SIXTH", doc.XDPGetValue("line", 5, "form2"))
        Assert.Equal(4, doc.XDPGetFields("form1", "line").Length)

        ' The first field of an empty form keeps the number in its name.
        doc.XDPAddForm("form3", "form.pdf")
        ' In the empty form3 the first call creates line index 2 and the second overwrites it,
        ' leaving a single field holding "b".
        doc.XDPAddField("line[2]", 0, "a")
        doc.XDPAddField("line[2]", 0, "b")
        Assert.Equal("b", doc.XDPGetValue("line", 2, "form3"))
        Assert.Single(doc.XDPGetFields("form3", "line"))
    End Sub

    <Fact>
    Public Sub SetValueUpdatesOrAddsFields()
        Dim doc As FDFDoc_Class = NestedDoc()
        doc.XDPSetValue("city", "Bergen", "page1")
        Assert.Equal("Bergen", doc.XDPGetValue("city", "page1"))
        ' Setting a field that does not exist adds it to the named form.
        doc.XDPSetValue("zip", "5003", "page1")
        Assert.Equal("5003", doc.XDPGetValue("zip", "page1"))
        doc.XDPSetValue("item", "Ink", doc.XDPFormNumber("detail"))
        Assert.Equal("Ink", doc.XDPGetValue("item", "detail"))
        doc.XDPSetValue("name", "Cy")
        Assert.Equal("Cy", doc.XDPGetValue("name", "form1"))
        ' The value is set in the named level and the forms beneath it. "city" did not exist in
        ' detail, yet it reads "Rome" there afterwards, so missing fields are added.
        doc.XDPSetAllSubformValues("item", "Pad", "form1/page1")
        Assert.Equal("Pad", doc.XDPGetValue("item", "detail"))
        doc.XDPSetAllSubformValues("city", "Rome", "form1/page1")
        Assert.Equal("Rome", doc.XDPGetValue("city", "detail"))
        Assert.Equal("Pad", DataRoot(doc)("page1")("detail")("item").InnerText)
    End Sub

    <Fact>
    Public Sub FieldsAndSubformsAreAddedThroughEachOverload()
        Dim doc As FDFDoc_Class = NestedDoc()
        ' The form name plus its parent path picks detail under form1/page1.
        doc.XDPAddField("qty", "2", "detail", {"form1", "page1"})
        Assert.Equal("2", doc.XDPGetValue("qty", "detail"))
        ' No form is named, and the field lands in detail, the form last added by NestedDoc.
        doc.XDPAddField("note", "hi")
        Assert.Equal("hi", doc.XDPGetValue("note", "detail"))
        ' In this overload the array is the full path and its last element is the new form's name,
        ' so the level is form1/page2.
        doc.XDPAddSubForm({"form1", "page2"}, "form.pdf")
        Assert.Equal("form1/page2", doc.XDPForm("page2").FormLevel)

        Dim detail As FDFDoc_Class.FDFDoc = doc.XDPForm("detail")
        ' The call returns detail's form number and puts "extra" first in detail's subform list.
        Assert.Equal(doc.XDPFormNumber("detail"), doc.XDPAddSubForm3D(detail, "extra", "form.pdf"))
        Assert.Equal("extra", detail.XDPSubForms(0).FormName)
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
    End Sub

End Class
