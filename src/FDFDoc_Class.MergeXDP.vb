' Builds XDP markup for nested subforms, and merges this document's XDP data into a PDF form,
' returning the filled PDF as a byte array. The PDFMergeXDP2Buf overloads differ in where the PDF
' comes from (a path, a byte array or a stream), whether they encrypt, and how they handle usage
' rights. Each one follows the same path: open a PdfReader, wrap it in a PdfStamper that writes to
' a MemoryStream, turn FDFSavetoStr output into an XFA data element, merge it, close the stamper
' and return the stream's used bytes. WriteXDPSubforms_Good reads the shared _FDF list and
' afterwards marks every entry WrittenXDP, so the order of calls matters: entries it skipped are
' then also treated as written. Failures inside the Try blocks are recorded through _FDFErrors and
' reach the caller as Nothing or an empty string rather than as an exception.
Imports System.IO
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml.xmp
Imports iTextSharp.text
Imports iTextSharp.text.xml
Imports System.Xml
Imports System.Drawing


Imports System.Xml.XPath

Partial Public Class FDFDoc_Class
    Implements IDisposable

    ''' <summary>
    ''' Declared WithEvents, so this partial class can handle events raised by the object it holds;
    ''' errors in this file are recorded through _FDFErrors.
    ''' </summary>
    Private WithEvents FDFErrors As FDFErrors


#Region "XDP Subroutines"
    ''' <summary>
    ''' Builds the XDP markup for the direct child subforms of formLevel. Each child becomes an
    ''' element named after its FormName, holding one element per field followed by whatever
    ''' WriteXDPSubforms returns for the child's own level. A doc qualifies only if its FormLevel is
    ''' set, is not "root", is not already WrittenXDP, sits exactly one level below formLevel and
    ''' has at least one field. Returns the markup, or an empty string after recording an error.
    ''' </summary>
    Private Function WriteXDPSubforms_Good(ByVal FDFDocs() As FDFDoc, ByVal formLevel As String) As String
        ' iform counts docs that passed the child-level test, whether or not they had fields.
        ' iidxForm is the current doc's position in FDFDocs and serves as the index into _FDF at
        ' the written check.
        Dim iform As Integer = 0
        Dim iidxForm As Integer = 0
        Dim XDPstr As String = ""
        Try
            For Each XFADoc As FDFDoc In FDFDocs
                ' A doc with no FormName gets "subform1" before any test, so every nameless doc is
                ' written under that same element name.
                If String_IsNullOrEmpty(XFADoc.FormName & "") Then
                    XFADoc.FormName = "subform1"
                End If
                Dim parentforms() As String = formLevel.Split("/")
                ' Appending "" turns a Nothing FormLevel into an empty string, so the tests don't
                ' fail on a missing level; docs at "root" are never emitted as subforms here.
                If Not String_IsNullOrEmpty(XFADoc.FormLevel & "") And (XFADoc.FormLevel & "" <> "root") And Not XFADoc.WrittenXDP Then

                    ' A child contains the parent path and sits exactly one segment deeper.
                    ' For example, formLevel "root/a" (2 segments) takes "root/a/b" (3
                    ' segments) but not "root/a/b/c" (4), nor "root/ab/c", since the level
                    ' must start with the parent path and a "/".
                    If (XFADoc.FormLevel.StartsWith(formLevel & "/")) And (XFADoc.FormLevel.Split("/").Length = formLevel.Split("/").Length + 1) Then
                        If XFADoc.struc_FDFFields.Count > 0 Then
                            If String_IsNullOrEmpty(XFADoc.FormName & "") Then
                                XFADoc.FormName = "subform" & (iform + 1)
                            End If
                            If String_IsNullOrEmpty(XFADoc.FormLevel & "") Then
                                XFADoc.FormLevel = XFADoc.FormName & ""
                            End If
                            ' This check reads the _FDF entry at the same position as the doc in
                            ' FDFDocs, not the doc itself; the doc is skipped when that entry is
                            ' already marked written.
                            If (_FDF(iidxForm).WrittenXDP = False) Then
                                ' The opening tag is written here and the matching closing tag in
                                ' the Finally block, so both are appended together.
                                XDPstr &= "<" & XFADoc.FormName & ">"
                                Try
                                    For Each FDFField As FDFField In XFADoc.struc_FDFFields
                                        If Not FDFField.FieldName Is Nothing Then
                                            If FDFField.FieldType = FieldType.FldLiveCycleImage Then
                                                If Not FDFField.ImageBase64 Is Nothing Then
                                                    ' Image fields become an element carrying
                                                    ' xfa:contentType and an empty href, with the Base64
                                                    ' data as its text. The content type is the first
                                                    ' FieldValue, or "image/jpg" when there are no
                                                    ' values or the first is empty; for example
                                                    ' FieldValue = {"image/png"} gives
                                                    ' xfa:contentType="image/png". An image field with
                                                    ' no ImageBase64 writes nothing.
                                                    XDPstr &= "<" & FDFField.FieldName & " xfa:contentType=""" & If(FDFField.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(FDFField.FieldValue(0)), "image/jpg", FDFField.FieldValue(0)) & """ href="""">"
                                                    XDPstr &= FDFField.ImageBase64
                                                    XDPstr &= "</" & FDFField.FieldName & ">"
                                                End If
                                            ElseIf FDFField.FieldValue.Count > 0 Then
                                                ' Non-image fields use only their first value;
                                                ' further values are not written, and a field with
                                                ' no values writes nothing. An empty first value
                                                ' gives an empty element such as <Name></Name>; any
                                                ' other value goes through XDPCheckChar before it is
                                                ' placed between the tags.
                                                If String_IsNullOrEmpty(FDFField.FieldValue(0).ToString) Then
                                                    XDPstr &= "<" & FDFField.FieldName & "></" & FDFField.FieldName & ">"
                                                Else
                                                    XDPstr &= "<" & FDFField.FieldName & ">" & XDPCheckChar(FDFField.FieldValue(0)) & "</" & FDFField.FieldName & ">"
                                                End If
                                            End If

                                        Else
                                            ' A field without a FieldName is written only when it
                                            ' is an image with Base64 data; unnamed fields of
                                            ' other types are dropped.
                                            If FDFField.FieldType = FieldType.FldLiveCycleImage Then
                                                If Not FDFField.ImageBase64 Is Nothing Then
                                                    XDPstr &= "<" & FDFField.FieldName & " xfa:contentType=""" & If(FDFField.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(FDFField.FieldValue(0)), "image/jpg", FDFField.FieldValue(0)) & """ href="""">"
                                                    XDPstr &= FDFField.ImageBase64
                                                    XDPstr &= "</" & FDFField.FieldName & ">"
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' The child's own FormLevel is passed down, so its nested
                                    ' subforms land inside its element, before the closing tag.
                                    XDPstr &= WriteXDPSubforms(XFADoc.FormLevel)
                                    ' Exit Try still runs the Finally block, so the closing tag is
                                    ' appended on the normal path.
                                    Exit Try
                                Catch ex As Exception
                                    ' The error is rethrown with the same message and the original
                                    ' as inner exception. The Finally still appends the closing
                                    ' tag, but the outer handler then discards the whole string
                                    ' and returns an empty one.
                                    Throw New Exception(ex.Message, ex)
                                Finally
                                    XDPstr &= "</" & XFADoc.FormName & ">"
                                End Try
                            End If
                        End If
                        iform += 1
                    End If
                End If
                iidxForm += 1
            Next
            Try
                ' After the scan every entry in _FDF is marked WrittenXDP, including ones that
                ' were not emitted, so a later call over the same list writes nothing for them.
                ' Each entry is read, changed and assigned back at its index.
                For iidxForm = 0 To _FDF.Count - 1
                    Dim tmpForm As FDFDoc = _FDF(iidxForm)
                    tmpForm.WrittenXDP = True
                    _FDF(iidxForm) = tmpForm
                Next
                iidxForm = 0
            Catch ex As Exception
                ' A failure while marking is cleared and ignored; the markup built so far is still
                ' returned.
                Err.Clear()
            End Try
            Return XDPstr & ""
        Catch ex As Exception
            ' Any other failure is recorded as an internal error and yields an empty string, the
            ' same result as a level with no qualifying children.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Fills a PDF given by path, or by FDFGetFile when the path is empty, then encrypts it and
    ''' returns the bytes. If both the path and FDFGetFile are empty, Nothing is returned before any
    ''' file is opened.
    ''' </summary>
    Public Function PDFMergeXDP2Buf(OpenPassword As String, ModificationPassword As String, Permissions As Integer, Optional ByVal PDFFormPath As String = "", Optional ByVal Flatten As Boolean = False, Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS, Optional ByVal ownerPassword As String = "") As Byte()
        Dim PDFForm As String = PDFFormPath & ""
        If PDFForm = "" Then
            If FDFGetFile = "" Then
                Return Nothing
            End If
            PDFForm = FDFGetFile & ""
        End If
        Dim pdfReader As PdfReader
        ' An owner password is turned into bytes with _defaultEncoding. The reader is created
        ' outside the Try, so a missing file or a wrong password raises to the caller instead of
        ' being recorded.
        If String_IsNullOrEmpty(ownerPassword) Then
            pdfReader = New PdfReader(PDFForm)
        Else
            pdfReader = New PdfReader(PDFForm, _defaultEncoding.GetBytes(ownerPassword))
        End If
        Dim memStream As New System.IO.MemoryStream()
        Try
            ' Usage rights are removed when HasUsageRights_PDF reports them for the file or when
            ' the RemoveUsageRights member is set, so the filled file no longer carries the
            ' original usage-rights entry.
            If HasUsageRights_PDF(PDFForm) Then
                pdfReader.RemoveUsageRights()
            End If
            If pdfReader IsNot Nothing AndAlso RemoveUsageRights Then pdfReader.RemoveUsageRights()
            If HasUsageRights_PDF(PDFForm) Then
                pdfReader.RemoveUsageRights()
            End If

            Dim stamper As PdfStamper
            If PreserveUsageRights And Not Flatten Then
                stamper = New PdfStamper(pdfReader, memStream)
                Flatten = False
            Else
                stamper = New PdfStamper(pdfReader, memStream)
            End If
            ' The document's data is serialized as XDP by FDFSavetoStr and reduced by
            ' getXFADataElement to the element that gets merged. When that yields Nothing, the
            ' call returns Nothing without recording an error.
            Dim xfaDataElement As XmlElement = getXFADataElement(FDFSavetoStr(FDFType.XDP, False))
            If xfaDataElement Is Nothing Then Return Nothing
            ' Encryption is set on the stamper before the merge and takes effect when Close writes
            ' the output.
            stamper.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)

            Try
                ' A form with AcroForm fields is filled field by field through MergeXfaData, after
                ' being told whether flattening will follow. A form without such fields is treated
                ' as pure XFA: its XFA is replaced by the serialized data element and marked
                ' changed so the stamper writes it. If no XFA is present either, nothing is merged
                ' and the output is the unfilled form.
                If stamper.AcroFields.Fields.Count > 0 Then
                    With stamper.AcroFields
                        .IsGoingTobeFlattened(Flatten)
                        .MergeXfaData(xfaDataElement)
                    End With
                Else
                    Dim xfaForm As New XfaForm(stamper.Reader)
                    If xfaForm.XfaPresent AndAlso xfaForm IsNot Nothing Then
                        xfaForm.Changed = True
                        XfaForm.SetXfa(XfaForm.SerializeDoc(xfaDataElement), stamper.Reader, stamper.Writer)
                    End If
                End If
            Catch ex As Exception
                ' On failure, the AcroFields merge is tried once more. When there are no
                ' fields, or the retry fails too, the error goes to the outer handler, which
                ' records it and returns Nothing.
                If stamper.AcroFields.Fields.Count > 0 Then
                    With stamper.AcroFields
                        .IsGoingTobeFlattened(Flatten)
                        .MergeXfaData(xfaDataElement)
                    End With
                Else
                    Throw
                End If
            End Try
            ' Flattening is set only after the merge, so it bakes in the filled values.
            stamper.FormFlattening = Flatten
            ' Keeping the writer from closing its stream leaves memStream readable after Close,
            ' and Close must run before the bytes are taken.
            stamper.Writer.CloseStream = False
            stamper.Close()

            If memStream IsNot Nothing Then
                If Flatten Then
                    ' Flattened output also passes through RemoveUsageRights_PDF; unflattened
                    ' output is returned exactly as the stamper wrote it.
                    Return RemoveUsageRights_PDF(GetUsedBytesOnly(memStream, True))

                Else
                    Return GetUsedBytesOnly(memStream, True)
                End If
            End If
            Return Nothing

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Fills a PDF held in a byte array, with no encryption. Here RemoveUsageRights is a parameter,
    ''' so the caller's value, default False, decides removal, and HasUsageRights_PDF is not
    ''' consulted.
    ''' </summary>
    Public Function PDFMergeXDP2Buf(PDFForm() As Byte, Optional ByVal Flatten As Boolean = False, Optional ByVal ownerPassword As String = "", Optional ByVal RemoveUsageRights As Boolean = False) As Byte()
        Dim pdfReader As PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            pdfReader = New PdfReader(PDFForm)
        Else
            pdfReader = New PdfReader(PDFForm, _defaultEncoding.GetBytes(ownerPassword))
        End If
        Dim memStream As New System.IO.MemoryStream()
        Try
            If pdfReader IsNot Nothing Then
                If RemoveUsageRights Then
                    pdfReader.RemoveUsageRights()
                End If
            End If
            Dim stamper As PdfStamper
            If PreserveUsageRights And Not Flatten Then
                ' With PreserveUsageRights set and no flattening, the four-argument constructor
                ' with True opens the stamper in append mode. Changes are then written after the
                ' original bytes as an incremental update, leaving the original content, including
                ' its usage rights, in place.
                stamper = New PdfStamper(pdfReader, memStream, "\"c, True)
                Flatten = False
            Else
                stamper = New PdfStamper(pdfReader, memStream)
            End If
            Dim xfaDataElement As XmlElement = getXFADataElement(FDFSavetoStr(FDFType.XDP, False))
            If xfaDataElement Is Nothing Then Return Nothing

            Try
                If stamper.AcroFields.Fields.Count > 0 Then
                    With stamper.AcroFields
                        .IsGoingTobeFlattened(Flatten)
                        .MergeXfaData(xfaDataElement)
                    End With
                Else
                    Dim xfaForm As New XfaForm(stamper.Reader)
                    If xfaForm.XfaPresent AndAlso xfaForm IsNot Nothing Then
                        xfaForm.Changed = True
                        XfaForm.SetXfa(XfaForm.SerializeDoc(xfaDataElement), stamper.Reader, stamper.Writer)
                    End If
                End If
            Catch ex As Exception
                If stamper.AcroFields.Fields.Count > 0 Then
                    With stamper.AcroFields
                        .IsGoingTobeFlattened(Flatten)
                        .MergeXfaData(xfaDataElement)
                    End With
                Else
                    Throw
                End If
            End Try

            stamper.FormFlattening = Flatten
            stamper.Writer.CloseStream = False
            stamper.Close()

            If memStream IsNot Nothing Then
                If Flatten Then
                    Return RemoveUsageRights_PDF(GetUsedBytesOnly(memStream, True))
                Else
                    Return GetUsedBytesOnly(memStream, True)
                End If
            End If
            Return Nothing

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Fills a PDF given by path without encryption. It falls back to FDFGetFile when the path is
    ''' empty and returns Nothing when both are empty; only the RemoveUsageRights member decides
    ''' removal here.
    ''' </summary>
    Public Function PDFMergeXDP2Buf(PDFForm As String, Optional ByVal Flatten As Boolean = False, Optional ByVal ownerPassword As String = "") As Byte()
        Dim PDFForm1 As String = PDFForm
        If PDFForm1 = "" Then
            If FDFGetFile = "" Then
                Return Nothing
            End If
            PDFForm1 = FDFGetFile & ""
        End If
        Dim pdfReader As PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            pdfReader = New PdfReader(PDFForm1)
        Else
            pdfReader = New PdfReader(PDFForm1, _defaultEncoding.GetBytes(ownerPassword))
        End If
        Dim memStream As New System.IO.MemoryStream()
        Try
            If pdfReader IsNot Nothing AndAlso RemoveUsageRights Then pdfReader.RemoveUsageRights()
            Dim stamper As PdfStamper
            If PreserveUsageRights And Not Flatten Then
                ' Append mode is used here too when usage rights are to be preserved, whereas the
                ' encrypting overloads open a plain stamper on both branches.
                stamper = New PdfStamper(pdfReader, memStream, "\"c, True)
                Flatten = False
            Else
                stamper = New PdfStamper(pdfReader, memStream)
            End If
            Dim xfaDataElement As XmlElement = getXFADataElement(FDFSavetoStr(FDFType.XDP, False))
            If xfaDataElement Is Nothing Then Return Nothing

            Try
                If stamper.AcroFields.Fields.Count > 0 Then
                    With stamper.AcroFields
                        .IsGoingTobeFlattened(Flatten)
                        .MergeXfaData(xfaDataElement)
                    End With
                Else
                    Dim xfaForm As New XfaForm(stamper.Reader)
                    If xfaForm.XfaPresent AndAlso xfaForm IsNot Nothing Then
                        xfaForm.Changed = True
                        XfaForm.SetXfa(XfaForm.SerializeDoc(xfaDataElement), stamper.Reader, stamper.Writer)
                    End If
                End If
            Catch ex As Exception
                If stamper.AcroFields.Fields.Count > 0 Then
                    With stamper.AcroFields
                        .IsGoingTobeFlattened(Flatten)
                        .MergeXfaData(xfaDataElement)
                    End With
                Else
                    Throw
                End If
            End Try

            stamper.FormFlattening = Flatten
            stamper.Writer.CloseStream = False
            stamper.Close()

            If memStream IsNot Nothing Then
                If Flatten Then
                    Return RemoveUsageRights_PDF(GetUsedBytesOnly(memStream, True))
                Else
                    Return GetUsedBytesOnly(memStream, True)
                End If
            End If
            Return Nothing

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Fills and encrypts a PDF held in a byte array; every parameter except ownerPassword must be
    ''' given. Usage rights are removed when the RemoveUsageRights member is set or
    ''' HasUsageRights_PDF finds them in the bytes.
    ''' </summary>
    Public Function PDFMergeXDP2Buf(PDFForm() As Byte, OpenPassword As String, ModificationPassword As String, Permissions As Integer, Flatten As Boolean, EncryptionStrength As EncryptionStrength, Optional ByVal ownerPassword As String = "") As Byte()
        Dim pdfReader As PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            pdfReader = New PdfReader(PDFForm)
        Else
            pdfReader = New PdfReader(PDFForm, _defaultEncoding.GetBytes(ownerPassword))
        End If
        Dim memStream As New System.IO.MemoryStream()
        Try
            If pdfReader IsNot Nothing AndAlso RemoveUsageRights Then pdfReader.RemoveUsageRights()
            If HasUsageRights_PDF(PDFForm) Then
                pdfReader.RemoveUsageRights()
            End If

            Dim stamper As PdfStamper
            If PreserveUsageRights And Not Flatten Then
                stamper = New PdfStamper(pdfReader, memStream)
                Flatten = False
            Else
                stamper = New PdfStamper(pdfReader, memStream)
            End If
            Dim xfaDataElement As XmlElement = getXFADataElement(FDFSavetoStr(FDFType.XDP, False))
            If xfaDataElement Is Nothing Then Return Nothing

            stamper.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)

            Try
                If stamper.AcroFields.Fields.Count > 0 Then
                    With stamper.AcroFields
                        .IsGoingTobeFlattened(Flatten)
                        .MergeXfaData(xfaDataElement)
                    End With
                Else
                    Dim xfaForm As New XfaForm(stamper.Reader)
                    If xfaForm.XfaPresent AndAlso xfaForm IsNot Nothing Then
                        xfaForm.Changed = True
                        XfaForm.SetXfa(XfaForm.SerializeDoc(xfaDataElement), stamper.Reader, stamper.Writer)
                    End If
                End If
            Catch ex As Exception
                If stamper.AcroFields.Fields.Count > 0 Then
                    With stamper.AcroFields
                        .IsGoingTobeFlattened(Flatten)
                        .MergeXfaData(xfaDataElement)
                    End With
                Else
                    Throw
                End If
            End Try
            stamper.FormFlattening = Flatten
            stamper.Writer.CloseStream = False
            stamper.Close()

            If memStream IsNot Nothing Then
                If Flatten Then
                    Return RemoveUsageRights_PDF(GetUsedBytesOnly(memStream, True))
                Else
                    Return GetUsedBytesOnly(memStream, True)
                End If
            End If
            Return Nothing

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Fills a PDF given by path and encrypts it. As in the other encrypting overloads, the
    ''' default strength is 128 bits; Permissions defaults to 0, which grants none of the optional
    ''' permissions. The path is used as given, with no FDFGetFile fallback.
    ''' </summary>
    Public Function PDFMergeXDP2Buf(PDFForm As String, OpenPassword As String, ModificationPassword As String, Optional Permissions As Integer = 0, Optional ByVal Flatten As Boolean = False, Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS, Optional ByVal ownerPassword As String = "") As Byte()

        Dim pdfReader As PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            pdfReader = New PdfReader(PDFForm)
        Else
            pdfReader = New PdfReader(PDFForm, _defaultEncoding.GetBytes(ownerPassword))
        End If
        Dim memStream As New System.IO.MemoryStream()
        Try
            If pdfReader IsNot Nothing AndAlso RemoveUsageRights Then pdfReader.RemoveUsageRights()
            ' The usage-rights check reads the same path the reader opened, and the removal
            ' happens before the stamper is created.
            If HasUsageRights_PDF(PDFForm) Then
                pdfReader.RemoveUsageRights()
            End If
            Dim stamper As PdfStamper
            If PreserveUsageRights And Not Flatten Then
                stamper = New PdfStamper(pdfReader, memStream)
                Flatten = False
            Else
                stamper = New PdfStamper(pdfReader, memStream)
            End If
            Dim xfaDataElement As XmlElement = getXFADataElement(FDFSavetoStr(FDFType.XDP, False))
            If xfaDataElement Is Nothing Then Return Nothing

            stamper.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)


            Try
                If stamper.AcroFields.Fields.Count > 0 Then
                    With stamper.AcroFields
                        .IsGoingTobeFlattened(Flatten)
                        .MergeXfaData(xfaDataElement)
                    End With
                Else
                    Dim xfaForm As New XfaForm(stamper.Reader)
                    If xfaForm.XfaPresent AndAlso xfaForm IsNot Nothing Then
                        xfaForm.Changed = True
                        XfaForm.SetXfa(XfaForm.SerializeDoc(xfaDataElement), stamper.Reader, stamper.Writer)
                    End If
                End If
            Catch ex As Exception
                If stamper.AcroFields.Fields.Count > 0 Then
                    With stamper.AcroFields
                        .IsGoingTobeFlattened(Flatten)
                        .MergeXfaData(xfaDataElement)
                    End With
                Else
                    Throw
                End If
            End Try
            stamper.FormFlattening = Flatten
            stamper.Writer.CloseStream = False
            stamper.Close()

            If memStream IsNot Nothing Then
                If Flatten Then
                    Return RemoveUsageRights_PDF(GetUsedBytesOnly(memStream, True))
                Else
                    Return GetUsedBytesOnly(memStream, True)
                End If
            End If
            Return Nothing

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Fills a PDF read from a stream, without encryption. A seekable stream is rewound first, so a
    ''' stream that was already read or written can be passed in; a non-seekable stream is read from
    ''' its current position.
    ''' </summary>
    Public Function PDFMergeXDP2Buf(PDFForm As System.IO.Stream, Optional ByVal Flatten As Boolean = False, Optional ByVal ownerPassword As String = "") As Byte()
        If PDFForm.CanSeek Then PDFForm.Position = 0
        Dim pdfReader As PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            pdfReader = New PdfReader(PDFForm)
        Else
            pdfReader = New PdfReader(PDFForm, _defaultEncoding.GetBytes(ownerPassword))
        End If
        Dim memStream As New System.IO.MemoryStream()
        Try
            If pdfReader IsNot Nothing AndAlso RemoveUsageRights Then pdfReader.RemoveUsageRights()
            Dim stamper As PdfStamper
            If PreserveUsageRights And Not Flatten Then
                stamper = New PdfStamper(pdfReader, memStream, "\"c, True)
                Flatten = False
            Else
                stamper = New PdfStamper(pdfReader, memStream)
            End If
            Dim xfaDataElement As XmlElement = getXFADataElement(FDFSavetoStr(FDFType.XDP, False))
            If xfaDataElement Is Nothing Then Return Nothing

            Try
                If stamper.AcroFields.Fields.Count > 0 Then
                    With stamper.AcroFields
                        .IsGoingTobeFlattened(Flatten)
                        .MergeXfaData(xfaDataElement)
                    End With
                Else
                    Dim xfaForm As New XfaForm(stamper.Reader)
                    If xfaForm.XfaPresent AndAlso xfaForm IsNot Nothing Then
                        xfaForm.Changed = True
                        XfaForm.SetXfa(XfaForm.SerializeDoc(xfaDataElement), stamper.Reader, stamper.Writer)
                    End If
                End If
            Catch ex As Exception
                If stamper.AcroFields.Fields.Count > 0 Then
                    With stamper.AcroFields
                        .IsGoingTobeFlattened(Flatten)
                        .MergeXfaData(xfaDataElement)
                    End With
                Else
                    Throw
                End If
            End Try
            stamper.FormFlattening = Flatten
            stamper.Writer.CloseStream = False
            stamper.Close()

            If memStream IsNot Nothing Then
                If Flatten Then
                    Return RemoveUsageRights_PDF(GetUsedBytesOnly(memStream, True))
                Else
                    Return GetUsedBytesOnly(memStream, True)
                End If
            End If
            Return Nothing

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            ' As in every overload, the error is recorded and Nothing is returned, the same result
            ' as when no data element was produced.
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Stream counterpart of the encrypting overloads. It rewinds a seekable stream, removes usage
    ''' rights when the member is set or HasUsageRights_PDF finds them in the stream, and sets
    ''' encryption before merging.
    ''' </summary>
    Public Function PDFMergeXDP2Buf(PDFForm As System.IO.Stream, OpenPassword As String, ModificationPassword As String, Permissions As Integer, Optional ByVal Flatten As Boolean = False, Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS, Optional ByVal ownerPassword As String = "") As Byte()
        If PDFForm.CanSeek Then PDFForm.Position = 0
        Dim pdfReader As PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            pdfReader = New PdfReader(PDFForm)
        Else
            pdfReader = New PdfReader(PDFForm, _defaultEncoding.GetBytes(ownerPassword))
        End If
        Dim memStream As New System.IO.MemoryStream()
        Try
            If pdfReader IsNot Nothing AndAlso RemoveUsageRights Then pdfReader.RemoveUsageRights()
            If HasUsageRights_PDF(PDFForm) Then
                pdfReader.RemoveUsageRights()
            End If
            Dim stamper As PdfStamper
            If PreserveUsageRights And Not Flatten Then
                stamper = New PdfStamper(pdfReader, memStream)
                Flatten = False
            Else
                stamper = New PdfStamper(pdfReader, memStream)
            End If
            Dim xfaDataElement As XmlElement = getXFADataElement(FDFSavetoStr(FDFType.XDP, False))
            If xfaDataElement Is Nothing Then Return Nothing

            stamper.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)
            Try
                If stamper.AcroFields.Fields.Count > 0 Then
                    With stamper.AcroFields
                        .IsGoingTobeFlattened(Flatten)
                        .MergeXfaData(xfaDataElement)
                    End With
                Else
                    Dim xfaForm As New XfaForm(stamper.Reader)
                    If xfaForm.XfaPresent AndAlso xfaForm IsNot Nothing Then
                        xfaForm.Changed = True
                        XfaForm.SetXfa(XfaForm.SerializeDoc(xfaDataElement), stamper.Reader, stamper.Writer)
                    End If
                End If
            Catch ex As Exception
                If stamper.AcroFields.Fields.Count > 0 Then
                    With stamper.AcroFields
                        .IsGoingTobeFlattened(Flatten)
                        .MergeXfaData(xfaDataElement)
                    End With
                Else
                    Throw
                End If
            End Try
            stamper.FormFlattening = Flatten
            stamper.Writer.CloseStream = False
            stamper.Close()

            If memStream IsNot Nothing Then
                If Flatten Then
                    Return RemoveUsageRights_PDF(GetUsedBytesOnly(memStream, True))
                Else
                    ' The caller receives the array from GetUsedBytesOnly, not memStream itself.
                    Return GetUsedBytesOnly(memStream, True)
                End If
            End If
            Return Nothing

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try

    End Function

#End Region

End Class
