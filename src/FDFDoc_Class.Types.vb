Imports System.Text

Partial Public Class FDFDoc_Class
    Implements IDisposable

#Region "Enumerations"
    ''' <summary>
    ''' Picks the output format: the Writers code branches on FDF, xFDF, XML and XDP, and
    ''' ForceDownload maps each member to a content type and a file extension.
    ''' </summary>
    Public Enum FDFType
        FDF
        xFDF
        XML
        XDP
        PDF
        XPDF
    End Enum

    ''' <summary>
    ''' Trigger of an FDF action; FDFActions, FDFHideAction, FDFImportDataAction and FDFNamedAction
    ''' each carry one.
    ''' </summary>
    Public Enum FDFActionTrigger
        FDFEnter
        FDFExit
        FDFDown
        FDFUp
        FDFFormat
        FDFValidate
        FDFKeystroke
        FDFCalculate
        FDFOnFocus
        FDFOnBlur
    End Enum

    ''' <summary>
    ''' Trigger of an XDP action, held in XDPActions.Trigger.
    ''' </summary>
    Public Enum XDPActionTrigger
        Clicked
        MouseDown
        MouseUp
        OnBlur
        OnFocus
        OnHover
        OnMouseEnter
        OnMouseExit
    End Enum

    ''' <summary>
    ''' 0 means a plain FDF document, neither an XDP form nor a template.
    ''' </summary>
    Public Enum FDFDocType
        XDPForm = 1
        FDFTemplate = 2
    End Enum

    ''' <summary>
    ''' FldMultiSelect values are kept as one string such as "(a)(b)", which WriteFields writes as
    ''' an FDF array. A FldLiveCycleImage field's XDP element takes its content from ImageBase64 and
    ''' its content type from the first FieldValue, defaulting to image/jpg.
    ''' </summary>
    Public Enum FieldType
        FldTextual
        FldMultiSelect
        FldOption
        FldLiveCycleImage
    End Enum

    Public Enum ImageFieldMime
        JPG
        PNG
        GIF
        BMP
        EMF
    End Enum

    ''' <summary>
    ''' The values are iTextSharp's encryption types, as SetEncryption takes them.
    ''' </summary>
    Public Enum EncryptionStrength
        STRENGTH40BITS = iTextSharp.text.pdf.PdfWriter.STANDARD_ENCRYPTION_40
        STRENGTH128BITS = iTextSharp.text.pdf.PdfWriter.STANDARD_ENCRYPTION_128
    End Enum

    Public Enum ExportFormat
        CSV
        CUSTOM
        HTML
        TSV
        XLS
        XML
    End Enum

    Public Enum ActionTypes
        JavaScript
        Reset
        URL
        Submit
    End Enum
#End Region

#Region "Form data records"
    ''' <summary>
    ''' One form's data: its fields, actions and scripts, and for XDP its place among the forms.
    ''' </summary>
    Public Class FDFDoc
        ''' <summary>
        ''' Several records may share a FieldName, for instance one per option or per numbered
        ''' occurrence; WriteFields merges them into one field when writing FDF.
        ''' </summary>
        Public struc_FDFFields As New List(Of FDFField)
        Public struc_FDFActions As New List(Of FDFActions)
        Public struc_XDPActions As New List(Of XDPActions)
        Public struc_HideActions As New List(Of FDFHideAction)
        Public struc_ImportDataAction As New List(Of FDFImportDataAction)
        Public struc_NamedActions As New List(Of FDFNamedAction)
        Public struc_ImportScripts As New List(Of FDFImportScript)
        Public struc_DocScript As New List(Of FDFScripts)
        ''' <summary>
        ''' Nested forms, each a full FDFDoc with its own lists.
        ''' </summary>
        Public XDPSubForms As New List(Of FDFDoc)
        Public FormName As String
        Public FormLevel As String
        Public FormNumber As Integer
        Public FileName As String
        Public DocType As FDFDocType
        Public WrittenXDP As Boolean
        Public Version As String
        Public Status As String
        Public TargetFrame As String
        Public Annotations As String
        Public Differences As String
        Public AppendSaves As String
        Public HasChanges As Boolean
        Public FDFData As String
        Public XDPData As String
        Public PDFData As Byte()
        Public TmpNewPage As Boolean
        Public TmpRename As Boolean
        Public TmpTemplateName As String
    End Class

    Public Class FDFField
        Public FieldName As String
        ''' <summary>
        ''' Each entry is one value. In FDF output a single entry is written as a string and several
        ''' as an array, and values come only from the first same-named record that has any.
        ''' </summary>
        Public FieldValue As New List(Of String)
        ''' <summary>
        ''' Paired by index with DisplayName into /Opt entries; when the two lists differ in length,
        ''' the extra entries are not written.
        ''' </summary>
        Public DisplayValue As New List(Of String)
        Public DisplayName As New List(Of String)
        Public FieldType As FieldType
        Public FieldEnabled As Boolean
        ''' <summary>
        ''' Occurrence index among fields of the same name; the XDPAddField overload that takes
        ''' FieldNumber matches on it when replacing.
        ''' </summary>
        Public FieldNum As Integer
        ''' <summary>
        ''' Base64 content of an image field; when it is Nothing, the XDP writer leaves the field
        ''' out.
        ''' </summary>
        Public ImageBase64 As String
    End Class

    ''' <summary>
    ''' Sorted by field name, as FDFAddSubmitAction sorts them.
    ''' </summary>
    Public Class FDFActions
        Implements IComparable
        Public FieldName As String
        Public ActionType As ActionTypes
        ''' <summary>
        ''' FDFExportString resets this to False in every document before each FDF export.
        ''' </summary>
        Public Exported As Boolean
        Public JavaScript_URL As String
        Public Trigger As FDFActionTrigger

        ''' <summary>
        ''' The comparison is ordinal, so case-sensitive: "Zip" sorts before "name". A Nothing
        ''' FieldName sorts first, and comparing with anything but an FDFActions throws
        ''' InvalidCastException.
        ''' </summary>
        Public Function CompareTo(ByVal other As Object) As Integer Implements IComparable.CompareTo
            Return String.Compare(FieldName, DirectCast(other, FDFActions).FieldName, StringComparison.Ordinal)
        End Function
    End Class

    Public Class XDPActions
        Public FieldName As String
        Public ActionType As ActionTypes
        Public Exported As Boolean
        Public JavaScript_URL As String
        Public Trigger As XDPActionTrigger
        Public Format As String
        Public xdpContent As String
        Public EmbedPDF As Boolean
        Public Lock As Boolean
        ''' <summary>
        ''' ID and use start as "" rather than Nothing.
        ''' </summary>
        Public ID As String = ""
        Public use As String = ""
    End Class

    Public Class FDFHideAction
        Public FieldName As String
        Public Target As String
        Public Hide As Boolean
        Public Trigger As FDFActionTrigger
        Public Exported As Boolean
    End Class

    Public Class FDFImportDataAction
        Public FieldName As String
        Public FileName As String
        Public Trigger As FDFActionTrigger
        Public Exported As Boolean
    End Class

    Public Class FDFNamedAction
        Public FieldName As String
        Public Name As String
        Public Trigger As FDFActionTrigger
        Public Exported As Boolean
    End Class

    Public Class FDFImportScript
        Public ScriptCode As String
        Public Before As Boolean
    End Class

    Public Class FDFScripts
        Public ScriptName As String
        Public ScriptCode As String
    End Class

    ''' <summary>
    ''' An object of an FDF file's appended saves; an entry without objNum marks an empty list.
    ''' </summary>
    Public Class FDFObjects
        Public objNum As String
        Public objData As String
        Public objDifferences As String
        Public objAnnotations As String
        Public objVersion As String
    End Class

    Public Class PDFDoc
        Public FileName As String
    End Class
#End Region

    ''' <summary>
    ''' Starts with one unnamed FDFDoc and one empty FDFObjects, so index 0 is valid for code that
    ''' reads _FDF(0), such as the status in WriteEnd. Because FormName is Nothing, the XDPAddField
    ''' overloads add nothing until a form is named.
    ''' </summary>
    Public Sub New()
        _FDF = New List(Of FDFDoc)
        _FDF.Add(New FDFDoc)
        _FDFErrors = New FDFErrors
        ' One byte a character both ways, so PDF bytes survive a trip through a String.
        _defaultEncoding = Encoding.GetEncoding("iso-8859-1")
        ' FileName stays Nothing until it is set, and XDPGetFile then returns "".
        _PDF = New PDFDoc
        _FDFObjects = New List(Of FDFObjects)
        _FDFObjects.Add(New FDFObjects)
    End Sub

    ''' <summary>
    ''' Only empties the two lists; afterwards the XDPAddField overloads exit at their _FDF.Count
    ''' check instead of adding.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _FDF.Clear()
        _FDFObjects.Clear()
    End Sub

    Private Function String_IsNullOrEmpty(ByVal value As String) As Boolean
        Return String.IsNullOrEmpty(value)
    End Function

End Class
