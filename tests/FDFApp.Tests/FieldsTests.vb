Imports FDFApp

Public Class FieldsTests

    <Fact>
    Public Sub FieldsGoInAndComeOut()
        Dim doc As New FDFDoc_Class
        doc.FDFAddField("name", "Ann")
        ' FDFSetValue adds the field when it does not exist yet.
        doc.FDFSetValue("city", "Oslo (old)")
        doc.FDFSetValue("name", "Bo")
        doc.FDFAddOptField("state", "CA", "California")
        doc.FDFAddOptField("state", "MA", "Massachusetts")

        Assert.Equal("Bo", doc.FDFGetValue("name"))
        ' Names match regardless of case by default. The True argument below asks for an exact
        ' match, so CITY finds nothing.
        Assert.Equal("Oslo (old)", doc.FDFGetValue("CITY"))
        Assert.Null(doc.FDFGetValue("CITY", True))
        ' Adding an option field under an existing name adds a second field rather than another
        ' option.
        Assert.Equal(2, doc.FDFGetFields("state").Length)
        Assert.Equal("Massachusetts", doc.FDFGetFields("state")(1).DisplayName(0))
        doc.FDFSetValues("colors", {"red", "green", "blue"})
        Assert.Equal({"red", "green", "blue"}, doc.FDFGetValues("colors"))
        ' FDFSetOpt, by contrast, appends each option to the one size field.
        doc.FDFSetOpt("size", "S", "Small")
        doc.FDFSetOpt("size", "L", "Large")
        Assert.Equal({"S", "L"}, doc.FDFGetFields("size")(0).DisplayValue.ToArray())

        doc.FDFRemoveField("name")
        Assert.Null(doc.FDFGetValue("name"))
        Assert.Null(doc.FDFGetValue("nowhere"))
        Assert.False(doc.FDFHasErrors())
    End Sub

    <Fact>
    Public Sub AddFieldKeepsOrReplacesAnExistingField()
        Dim doc As New FDFDoc_Class
        doc.FDFAddField("a", "1")
        ' The last two arguments keep the existing value 1. The plain call below replaces it, and
        ' the field is never duplicated.
        doc.FDFAddField("a", "2", FDFDoc_Class.FieldType.FldTextual, True, False)
        Assert.Equal("1", doc.FDFGetValue("a"))
        doc.FDFAddField("a", "3")
        Assert.Equal("3", doc.FDFGetValue("a"))
        Assert.Equal(1, doc.FDFFieldCount())
    End Sub

End Class
