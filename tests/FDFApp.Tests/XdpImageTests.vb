Imports System.Drawing
Imports System.Xml
Imports FDFApp

Public Class XdpImageTests

    ''' <summary>
    ''' A 2×3 bitmap with one red pixel is encoded as PNG, giving small but real image bytes.
    ''' </summary>
    Private Shared Function Png() As Byte()
        Using bitmap As New Bitmap(2, 3), ms As New MemoryStream
            bitmap.SetPixel(1, 1, Color.Red)
            bitmap.Save(ms, Imaging.ImageFormat.Png)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Re-encodes an Image and returns Base64. It gives the expected value where the library stores
    ''' an Image object rather than original bytes.
    ''' </summary>
    Private Shared Function Saved(ByVal image As Image, ByVal format As Imaging.ImageFormat) As String
        Using ms As New MemoryStream
            image.Save(ms, format)
            Return Convert.ToBase64String(ms.ToArray())
        End Using
    End Function

    <Fact>
    Public Sub ImageFieldsAreAddedAndSaved()
        Dim png As Byte() = XdpImageTests.Png()
        Dim base64 As String = Convert.ToBase64String(png)
        Dim path As String = SaveTemp(png, ".png")
        Dim doc As New FDFDoc_Class
        doc.XDPAddForm("form1", "form.pdf")
        ' Image fields are added from bytes, Base64 text, an Image, a file path, and later a URL.
        ' "badge" and "stamp" name no form, and the lookups below find them in form1.
        doc.XDP_Add_ImageField("logo", "form1", FDFDoc_Class.ImageFieldMime.PNG, png)
        doc.XDP_Add_ImageField("photo", "form1", FDFDoc_Class.ImageFieldMime.GIF, base64)
        Dim drawn As Image = Image.FromStream(New MemoryStream(png))
        doc.XDP_Add_ImageField("drawn", "form1", FDFDoc_Class.ImageFieldMime.PNG, drawn)
        doc.XDP_Add_ImageField("file", "form1", path)
        doc.XDP_Add_ImageField("badge", FDFDoc_Class.ImageFieldMime.BMP, png)
        doc.XDP_Add_ImageField("stamp", FDFDoc_Class.ImageFieldMime.EMF, base64)
        Using server As New TestServer(png)
            doc.XDP_Add_ImageField("remote", "form1", server.Url.Replace(".pdf", ".png"))
            ' Url ends in form.pdf, but the server returns the PNG body for any path.
            Assert.Equal(base64, doc.XDP_OpenImageToBase64String(server.Url))
            Assert.Equal(png, doc.XDP_OpenImageToBuf(server.Url, False))
        End Using

        ' All six were added from the same PNG bytes, so each reads back as the same Base64. That
        ' includes "photo", which is labelled GIF, so the MIME is stored and not applied to the
        ' data.
        For Each name In {"logo", "photo", "file", "badge", "stamp", "remote"}
            Assert.Equal(base64, doc.XDP_GetImageBase64(name, "form1"))
        Next
        ' The Image was re-encoded as PNG, so the expected value comes from Saved and not from the
        ' original bytes.
        Assert.Equal(Saved(drawn, Imaging.ImageFormat.Png), doc.XDP_GetImageBase64("drawn", "form1"))
        ' The index in the name adds entry 2 of "logo" next to entry 0, which keeps the PNG data.
        doc.XDP_Add_ImageField("logo[2]", "form1", FDFDoc_Class.ImageFieldMime.JPG, {1, 2, 3})
        Dim form As Integer = doc.XDPFormNumber("form1")
        Assert.Equal("AQID", doc.XDP_GetImageBase64("logo", 2, "form1"))
        Assert.Equal(base64, doc.XDP_GetImageBase64("logo", form))
        Assert.Equal(base64, doc.XDP_GetImageBase64("photo"))
        Assert.Equal(FDFDoc_Class.ImageFieldMime.GIF, doc.XDP_GetImageMime("photo", "form1"))
        Assert.Equal(FDFDoc_Class.ImageFieldMime.PNG, doc.XDP_GetImageMime("file"))
        Assert.Equal(FDFDoc_Class.ImageFieldMime.BMP, doc.XDP_GetImageMime("badge", form))
        Assert.Equal(FDFDoc_Class.ImageFieldMime.JPG, doc.XDP_GetImageMime("logo", 2, "form1"))
        Assert.Equal(FDFDoc_Class.ImageFieldMime.PNG, doc.XDP_GetImageMime("logo", 0, "form1"))
        ' With True the entry at index 2 is replaced, both data and MIME, while entry 0 stays
        ' unchanged.
        doc.XDP_Add_ImageField("logo[2]", "form1", FDFDoc_Class.ImageFieldMime.GIF, {4, 5, 6}, True)
        Assert.Equal("BAUG", doc.XDP_GetImageBase64("logo", 2, "form1"))
        Assert.Equal(base64, doc.XDP_GetImageBase64("logo", 0, "form1"))
        ' The same replace rule holds for the overload without a form name, acting on the current
        ' form.
        doc.XDP_Add_ImageField("badge[1]", FDFDoc_Class.ImageFieldMime.JPG, {1, 2, 3})
        doc.XDP_Add_ImageField("badge[1]", FDFDoc_Class.ImageFieldMime.GIF, {4, 5, 6}, True)
        Assert.Equal("BAUG", doc.XDP_GetImageBase64("badge", 1, "form1"))
        Assert.Equal(base64, doc.XDP_GetImageBase64("badge", 0, "form1"))
        ' Replacing an existing field with True also changes its MIME, from GIF to PNG here.
        doc.XDP_Add_ImageField("photo", "form1", FDFDoc_Class.ImageFieldMime.PNG, png, True)
        Assert.Equal(FDFDoc_Class.ImageFieldMime.PNG, doc.XDP_GetImageMime("photo", "form1"))
        doc.XDP_Add_ImageField("badge", FDFDoc_Class.ImageFieldMime.GIF, png, True)
        Assert.Equal(FDFDoc_Class.ImageFieldMime.GIF, doc.XDP_GetImageMime("badge", form))

        Dim xdp As New XmlDocument
        xdp.LoadXml(doc.FDFSavetoStr(FDFDoc_Class.FDFType.XDP))
        ' In the saved XDP the image field holds the Base64 text, and its MIME is a contentType
        ' attribute in the xfa-data namespace.
        Dim logo As XmlElement = xdp.GetElementsByTagName("xfa:data")(0).FirstChild("logo")
        Assert.Equal(base64, logo.InnerText)
        Assert.Equal("image/png", logo.GetAttribute("contentType", "http://www.xfa.org/schema/xfa-data/1.0/"))
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())

        ' An image field handed in without a content type is written as image/jpg, in a form and
        ' in its subform.
        Dim plain As New FDFDoc_Class
        ' This field is built directly, with no MIME set. Each FDFFields assignment fills the form
        ' added just before it, first form1 and then subform page1.
        Dim bare As New FDFDoc_Class.FDFField
        bare.FieldName = "seal"
        bare.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage
        bare.ImageBase64 = "AQID"
        plain.XDPAddForm("form1", "form.pdf")
        plain.FDFFields = {bare}
        plain.XDPAddSubForm("page1", "form.pdf")
        plain.FDFFields = {bare}
        Dim xfa As String = "http://www.xfa.org/schema/xfa-data/1.0/"
        xdp.LoadXml(plain.FDFSavetoStr(FDFDoc_Class.FDFType.XDP))
        Dim data As XmlNode = xdp.GetElementsByTagName("xfa:data")(0).FirstChild
        Assert.Equal({"image/jpg", "image/jpg"}, {data("seal").GetAttribute("contentType", xfa), data("page1")("seal").GetAttribute("contentType", xfa)})
        xdp.LoadXml(plain.FDFSavetoStr(FDFDoc_Class.FDFType.XML))
        data = xdp.DocumentElement
        ' Plain XML output writes the same contentType attribute without a namespace.
        Assert.Equal({"image/jpg", "image/jpg"}, {data("seal").GetAttribute("contentType"), data("page1")("seal").GetAttribute("contentType")})
        Assert.False(plain.FDFHasErrors(), plain.FDFDocErrorsStr())
    End Sub

    <Fact>
    Public Sub ImagesAreReadAndConvertedThroughBase64()
        Dim png As Byte() = XdpImageTests.Png()
        Dim path As String = SaveTemp(png, ".png")
        Dim doc As New FDFDoc_Class
        Assert.Equal(png, doc.XDP_OpenImageToBuf(path, False))
        Assert.Equal(Convert.ToBase64String(png), doc.XDP_OpenImageToBase64String(path))
        ' Without the False flag, the file's bytes are returned converted to Base64 bytes, as
        ' ConvertToBase64Byte does.
        Assert.Equal(doc.ConvertToBase64Byte(png), doc.XDP_OpenImageToBuf(path))
        Assert.Equal(Convert.ToBase64String(png), doc.ConvertToBase64String(png))
        Using image As Image = Image.FromStream(New MemoryStream(png))
            ' An Image is encoded in its own RawFormat (PNG here) before Base64, which matches
            ' Saved with that format.
            Assert.Equal(Saved(image, image.RawFormat), doc.ConvertToBase64String(image))
        End Using
        Dim encoded As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("Grüße"))
        Assert.Equal("Grüße", doc.ConvertFromBase64ToString(encoded, System.Text.Encoding.UTF8))
        ' The decoded text is returned re-encoded in the encoding passed, UTF-16 here, rather than
        ' as the raw decoded UTF-8 bytes.
        Assert.Equal(System.Text.Encoding.Unicode.GetBytes("Grüße"), doc.ConvertFromBase64ToByte(encoded, System.Text.Encoding.Unicode))
        ' A missing file gives Nothing instead of an exception.
        Assert.Null(doc.XDP_OpenImageToBuf(path & ".missing"))
    End Sub

End Class
