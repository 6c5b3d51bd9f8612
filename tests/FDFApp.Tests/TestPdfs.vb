Imports iTextSharp.text
Imports iTextSharp.text.pdf

''' <summary>
''' Small PDF forms made with iTextSharp for the tests.
''' </summary>
Public Module TestPdfs

    ''' <summary>
    ''' The button name is exposed so tests can refer to the submit button without repeating the
    ''' literal.
    ''' </summary>
    Public Const SubmitButton As String = "send"

    ''' <summary>
    ''' Text fields "name" and "city" (between prefix and suffix), a combo box "state" (CA, MA), a
    ''' check box "agree" and a push button "send" that submits to a URL.
    ''' </summary>
    Public Function AcroForm(Optional ByVal prefix As String = "", Optional ByVal suffix As String = "") As Byte()
        ' Each field is an annotation added through the writer, so it joins the AcroForm when the
        ' document closes. The rectangles step 30 points down the page (name 700–720, city
        ' 670–690, state 640–660, agree 610–630, button 570–600), so no two fields overlap.
        Using ms As New MemoryStream
            Dim document As New Document(PageSize.A4)
            Dim writer As PdfWriter = PdfWriter.GetInstance(document, ms)
            document.Open()
            document.Add(New Paragraph("Test form"))
            For Each name In {"name", "city"}
                ' Only the text field names get the prefix and suffix. For example, prefix
                ' "form1[0]." and suffix "[0]" turn "name" into "form1[0].name[0]", the XFA-style
                ' names the fill tests look up. The other fields keep plain names.
                Dim text As New TextField(writer, New Rectangle(50, If(name = "name", 700, 670), 250, If(name = "name", 720, 690)), prefix & name & suffix)
                writer.AddAnnotation(text.GetTextField())
            Next
            Dim state As New TextField(writer, New Rectangle(50, 640, 250, 660), "state")
            ' Choices are the display texts and ChoiceExports the export values at the same index,
            ' so "CA" is shown as "California".
            state.Choices = {"California", "Massachusetts"}
            state.ChoiceExports = {"CA", "MA"}
            writer.AddAnnotation(state.GetComboField())
            Dim agree As New RadioCheckField(writer, New Rectangle(50, 610, 70, 630), "agree", "Yes")
            writer.AddAnnotation(agree.CheckField)
            Dim button As New PushbuttonField(writer, New Rectangle(50, 570, 150, 600), SubmitButton)
            button.Text = "Send"
            Dim buttonField As PdfFormField = button.Field
            ' The button gets a submit-form action in HTML format, so the form already carries a
            ' submit action before any test changes it.
            buttonField.Action = PdfAction.CreateSubmitForm("http://127.0.0.1/old", Nothing, PdfAction.SUBMIT_HTML_FORMAT)
            writer.AddAnnotation(buttonField)
            ' The writer finishes the PDF only on Close, so ToArray must come after it.
            document.Close()
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Same page as AcroForm() but with no form fields, for XFA forms that need no AcroForm fields.
    ''' </summary>
    Private Function Blank() As Byte()
        Using ms As New MemoryStream
            Dim document As New Document(PageSize.A4)
            PdfWriter.GetInstance(document, ms)
            document.Open()
            document.Add(New Paragraph("XFA form"))
            document.Close()
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The PDF with a usage rights entry (/Perms /UR3) in its catalog.
    ''' </summary>
    Public Function WithUsageRights(ByVal pdf As Byte()) As Byte()
        ' The /Perms dictionary is put into the reader's catalog before the stamper writes, so the
        ' stamped copy carries it.
        Dim reader As New PdfReader(pdf)
        Dim perms As New PdfDictionary
        perms.Put(New PdfName("UR3"), New PdfDictionary)
        reader.Catalog.Put(PdfName.Perms, perms)
        Using ms As New MemoryStream
            Dim stamper As New PdfStamper(reader, ms)
            stamper.Close()
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' A PDF with an XFA packet whose template has a root subform "form1" holding fields "name" and
    ''' "city", and empty datasets or none; its AcroForm holds the fields of AcroForm() or none.
    ''' </summary>
    Public Function XfaForm(Optional ByVal withAcroFields As Boolean = True, Optional ByVal withDatasets As Boolean = True) As Byte()
        ' The packet is built as text. With withDatasets False it has no datasets element at all,
        ' which the fill tests use to force a merge failure.
        Dim xdp As String = "<xdp:xdp xmlns:xdp=""http://ns.adobe.com/xdp/"">" &
            "<template xmlns=""http://www.xfa.org/schema/xfa-template/2.5/""><subform name=""form1""><field name=""name""/><field name=""city""/></subform></template>" &
            If(withDatasets, "<xfa:datasets xmlns:xfa=""http://www.xfa.org/schema/xfa-data/1.0/""><xfa:data><form1><name/><city/></form1></xfa:data></xfa:datasets>", "") & "</xdp:xdp>"
        Dim reader As New PdfReader(If(withAcroFields, AcroForm(), Blank()))
        Using ms As New MemoryStream
            Dim stamper As New PdfStamper(reader, ms)
            ' The packet is written as its own stream object in the stamped body, and only its
            ' reference is kept for the /XFA entry.
            Dim packet As PdfIndirectReference = stamper.Writer.AddToBody(New PdfStream(Text.Encoding.UTF8.GetBytes(xdp))).IndirectReference
            Dim form As PdfDictionary = reader.Catalog.GetAsDict(PdfName.Acroform)
            ' Blank() has no AcroForm dictionary, so one with an empty /Fields array is created to
            ' hold the /XFA entry.
            If form Is Nothing Then
                form = New PdfDictionary
                form.Put(PdfName.Fields, New PdfArray)
                reader.Catalog.Put(PdfName.Acroform, form)
            End If
            ' Catalog changes made before stamper.Close are written into the stamped output.
            form.Put(PdfName.Xfa, packet)
            stamper.Close()
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The root data element (form1) of the PDF's XFA datasets.
    ''' </summary>
    Public Function XfaData(ByVal pdf As Byte(), Optional ByVal password As String = Nothing) As System.Xml.XmlNode
        ' The "data" child is matched by local name, so its namespace prefix does not matter. Its
        ' first child is the root data element. A password lets an encrypted PDF be read.
        Dim datasets As System.Xml.XmlNode = New XfaForm(OpenPdf(pdf, password)).DatasetsNode
        Return datasets.ChildNodes.Cast(Of System.Xml.XmlNode).First(Function(n) n.LocalName = "data").FirstChild
    End Function

    ''' <summary>
    ''' Copies from the stream's current position to its end, so a stream that has already been read
    ''' returns fewer bytes.
    ''' </summary>
    Public Function ReadAll(ByVal s As Stream) As Byte()
        Using ms As New MemoryStream
            s.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    Public Function SaveTemp(ByVal pdf As Byte(), Optional ByVal extension As String = ".pdf") As String
        ' A GUID without hyphens gives a new file for each call. Called with empty bytes, it
        ' yields an empty file used only as an output path.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & extension)
        File.WriteAllBytes(path, pdf)
        Return path
    End Function

    Public Function Fields(ByVal pdf As Byte(), Optional ByVal password As String = Nothing) As AcroFields
        Return OpenPdf(pdf, password).AcroFields
    End Function

    Public Function OpenPdf(ByVal pdf As Byte(), Optional ByVal password As String = Nothing) As PdfReader
        ' The password text is passed as ASCII bytes, and PdfReader accepts either the user or the
        ' owner password this way.
        Return If(password Is Nothing, New PdfReader(pdf), New PdfReader(pdf, Text.Encoding.ASCII.GetBytes(password)))
    End Function

End Module
