' Stand-in: members of the iTextSharp that this library was written for, which the served port
' iTextSharp.LGPLv2.Core lacks, added as extension methods that do their work through the port.
Imports System.Runtime.CompilerServices
Imports System.Xml
Imports iTextSharp.text.pdf

Public Module iTextSharpExtensions

    ''' <summary>
    ''' Tells the fields whether the stamper will flatten them; flattened fields need their
    ''' appearances built when their values are set.
    ''' </summary>
    <Extension()>
    Public Sub IsGoingTobeFlattened(ByVal Fields As AcroFields, ByVal Flatten As Boolean)
        If Flatten Then Fields.GenerateAppearances = True
    End Sub

    ''' <summary>
    ''' True when the document carries usage rights (a /UR or /UR3 entry in the catalog's /Perms).
    ''' </summary>
    <Extension()>
    Public Function HasUsageRights(ByVal Reader As PdfReader) As Boolean
        Dim perms As PdfDictionary = Reader.Catalog.GetAsDict(PdfName.Perms)
        Return perms IsNot Nothing AndAlso (perms.Contains(New PdfName("UR")) OrElse perms.Contains(New PdfName("UR3")))
    End Function

    <Extension()>
    Public Function widget_refs(ByVal Field As AcroFields.Item) As List(Of PdfIndirectReference)
        Return Field.WidgetRefs
    End Function

    ''' <summary>
    ''' Puts the serialized xfa:data element XfaData into the datasets of Form and writes the XFA
    ''' of the document that Reader and Writer stamp.
    ''' </summary>
    <Extension()>
    Public Sub SetXfa(ByVal Form As XfaForm, ByVal XfaData As Byte(), ByVal Reader As PdfReader, ByVal Writer As PdfWriter)
        Dim data As New XmlDocument
        data.Load(New IO.MemoryStream(XfaData))
        Dim datasets As XmlNode = Form.DatasetsNode
        Dim newData As XmlNode = Form.DomDocument.ImportNode(data.DocumentElement, True)
        Dim oldData As XmlNode = Nothing
        For Each child As XmlNode In datasets.ChildNodes
            If child.LocalName = "data" Then oldData = child
        Next
        If oldData Is Nothing Then datasets.AppendChild(newData) Else datasets.ReplaceChild(newData, oldData)
        XfaForm.SetXfa(Form, Reader, Writer)
    End Sub

End Module
