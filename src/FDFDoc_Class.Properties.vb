' Exposes the state of the current FDF document entry and merges field data into PDF forms with
' iTextSharp. Most properties read or write the _FDF entry at index _CurFDFDoc, while status and
' file name use entry 0, so moving _CurFDFDoc changes what the first group sees but not the
' second. The merge methods resolve a template path and open it with PdfReader. They optionally
' strip usage rights, then either fill one template through a PdfStamper or append several merged
' results through PdfCopyFields, returning bytes or a rewound stream. Failures inside the merges
' are recorded in _FDFErrors and turned into a Nothing result rather than thrown. Two helpers at
' the end escape strings for FDF literals and reduce file names to a restricted character set.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Configuration
Imports System.Web

Imports System.Xml
Imports iTextSharp.text.xml
Imports iTextSharp.text.pdf
Imports iTextSharp.text.exceptions

Partial Public Class FDFDoc_Class
    Implements IDisposable

    ''' <summary>
    ''' Holds the file name that FDFGetFile returns; FDFSetFile keeps it in step with the FileName
    ''' of entry 0 of _FDF.
    ''' </summary>
    Private _PDF As PDFDoc
    ''' <summary>
    ''' Index into _FDF of the entry that most properties act on; FDFAddTemplate advances it by one
    ''' when it appends a template.
    ''' </summary>
    Private _CurFDFDoc As Integer

    ''' <summary>
    ''' Object list read by FDFObjectCount and FDFGetObject; a first entry whose objNum is Nothing
    ''' counts as an empty list.
    ''' </summary>
    Private _FDFObjects As List(Of FDFObjects)
    ''' <summary>
    ''' Also the loop variable of both xFDFField accessors, so after a call it holds the matched
    ''' field or, when nothing matched, the last field visited.
    ''' </summary>
    Private xField As FDFField ' global used by xFDFField property set/get
    Private FoundField As Boolean ' global used by xFDFField property set/get

    ''' <summary>
    ''' Optionally used when Form has xfa siganautures (unsigned very usual).
    ''' Interestingly, in a form with xfa signature, every field seems defined.
    ''' </summary>
    Public Function PDFMergeXDPConcatenateForms2Buf(ByVal PDFFileNames As String(), ByVal FDFDocs() As FDFDoc_Class, Optional ByVal Flatten As Boolean = False) As Byte()
        ' Receives the concatenated PDF; it stays open after sw.Close because CloseStream is set
        ' to False below, which is what lets GetUsedBytesOnly read it afterwards.
        Dim output As New System.IO.MemoryStream
        Dim sw As New PdfCopyFields(output)

        Try
            Dim Reader As PDFReader

            ' Position in FDFDocs paired with the current path; FDFDocs must have at least as many
            ' entries as PDFFileNames, or indexing throws and the first Catch returns Nothing.
            Dim ipoFDF As Integer = 0
            ' Paths are handled in array order, which becomes the order of the documents in the
            ' combined output.
            For Each strPDFFormPath As String In PDFFileNames
                ' A non-empty path is the template for FDFDocs(ipoFDF); an empty or Nothing path
                ' falls back to that document's own FDFGetFile path.
                If strPDFFormPath IsNot Nothing AndAlso strPDFFormPath.Length > 0 Then

                    ' Re-setting local memory stream - replacing reading formsPDF
                    Dim msTmpLocal As New System.IO.MemoryStream

                    ' Check for XFA and remove XML
                    Dim ByteArray As Byte() = PDFMergeXDP2Buf(FDFDocs(ipoFDF), strPDFFormPath, Flatten, "")

                    msTmpLocal.Write(ByteArray, 0, ByteArray.Length - 1)

                    ' Each merged result is reopened as a PdfReader so PdfCopyFields can append
                    ' its pages and form fields after those already added.
                    Reader = New PDFReader(msTmpLocal.ToArray)
                    sw.AddDocument(Reader)
                Else
                    ' FDFDoc Object is available, and by default it takes precedence
                    If FDFDocs(ipoFDF) IsNot Nothing AndAlso FDFDocs(ipoFDF).FDFGetFile.Length > 0 Then
                        ' Entries with neither a path nor a document file path add no pages and
                        ' are passed over.
                        Dim msTmpLocal As New System.IO.MemoryStream

                        ' First merge XFA - if available
                        ' Convert XDP into PDF
                        Dim ByteArray As Byte() = PDFMergeXDP2Buf(FDFDocs(ipoFDF), FDFDocs(ipoFDF).FDFGetFile, Flatten, "")

                        msTmpLocal.Write(ByteArray, 0, ByteArray.Length - 1)

                        ' Any Forms?
                        Reader = New PDFReader(msTmpLocal.ToArray)
                        sw.AddDocument(Reader)
                    End If
                End If
                ' Advanced for skipped entries too, so FDFDocs(i) always pairs with
                ' PDFFileNames(i).
                ipoFDF += 1
            Next
            ' Must be set before sw.Close so that closing the writer leaves output readable.
            sw.Writer.CloseStream = False

        Catch Exc As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, Exc)
            Return Nothing
        End Try

        ' A failure while closing is only logged; the method still goes on to return whatever
        ' bytes output holds.
        Try
            sw.Close()
        Catch Exc As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, Exc)

        End Try

        Try
            If Not output Is Nothing Then
                ' Flatten was already passed to each PDFMergeXDP2Buf call; here it only decides
                ' whether the combined bytes also pass through RemoveUsageRights_PDF.
                If Flatten Then
                    ' Complete XML removal - including Metadata
                    Return RemoveUsageRights_PDF(GetUsedBytesOnly(output, True))
                Else
                    Return GetUsedBytesOnly(output, True)
                End If

            Else
                Return Nothing
            End If
        Catch Exc As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, Exc)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Fills the template with the current document's fields and document-level JavaScript,
    ''' encrypts it, and returns a MemoryStream positioned at 0 that the caller must dispose.
    ''' Returns Nothing when no template path resolves or a step inside the Try throws, with the
    ''' error logged.
    ''' </summary>
    Public Function PDFMergeFDF2Stream(ByVal OpenPassword As String, ByVal ModificationPassword As String, ByVal Permissions As Integer, _
                                            Optional ByVal PDFFormPath As String = "", _
                                            Optional ByVal Flatten As Boolean = False, Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS, Optional ByVal ownerPassword As String = "") As System.IO.Stream

        Dim iFDFDoc As Integer = 0
        Dim strPDFFormPath As String = PDFFormPath

        ' Check if an FDFDoc object is avalaible. If the object is available, FDFDoc object takes precedence
        If strPDFFormPath = "" Then
            ' The fallback template is entry 0's FileName regardless of _CurFDFDoc; an empty name
            ' there returns Nothing before any file is opened.
            If _FDF(0).FileName = "" Then
                Return Nothing
            Else
                strPDFFormPath = _FDF(0).FileName & ""
            End If
        End If

        Dim Reader As PDFReader
        ' The reader is opened outside the Try, so a missing or unreadable template throws to the
        ' caller instead of being logged; an owner password is converted to bytes with
        ' _defaultEncoding.
        If String_IsNullOrEmpty(ownerPassword) Then
            Reader = New PDFReader(strPDFFormPath)
        Else
            Reader = New PDFReader(strPDFFormPath, _defaultEncoding.GetBytes(ownerPassword))
        End If

        ' Re-setting local memory stream - replacing reading formsPDF
        Dim msTmpLocal As New MemoryStream

        Dim TmpFieldName As String

        Dim SW As PdfStamper = Nothing
        Try
            If Not Reader Is Nothing Then
                ' Usage rights are stripped when RemoveUsageRights is set and again whenever
                ' HasUsageRights_PDF finds them in the file, so either condition alone removes
                ' them.
                If RemoveUsageRights Then
                    Reader.RemoveUsageRights()
                End If
            End If
            If HasUsageRights_PDF(strPDFFormPath) Then Reader.RemoveUsageRights()

            If PreserveUsageRights And Not Flatten Then
                ' Append mode cannot change the encryption, so this encrypting merge rewrites the
                ' file here too; the usage rights were removed above.
                SW = New PdfStamper(Reader, msTmpLocal)
                Flatten = False
            Else
                SW = New PdfStamper(Reader, msTmpLocal)
            End If

            ' Encryption is configured right after the stamper is created, before fields are
            ' filled and before Close writes the file.
            SW.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)
            ' Called before the JavaScript and field loop, so the values set below are applied
            ' after whatever it sets.
            Set_PDF_Fields_Merge(Reader, SW)
            Dim SWAF As AcroFields = SW.AcroFields

            Dim xFDF As FDFDoc = _FDF(iFDFDoc)
            Dim fdfA As New FDFApp_Class
            ' The fields come from the current document, requested with an empty name argument.
            Dim fields = FDFGetFields("")
            Dim itmfld As New AcroFields.Item
            Dim tmpJS As String = ""

            ' Checking for JavaScripts
            If _
                HasDocJavaScripts() Or HasDocOnImportJavaScripts() Then

                ' Get all javascripts and merge them
                tmpJS = ""
                ' When document scripts exist, import scripts are appended after them into one
                ' action; with only import scripts, FDFGetImportJSActions is called with True,
                ' True instead. Either way the text goes through FDFCheckCharReverse before
                ' becoming a document-level JavaScript action.
                If HasDocJavaScripts() Then
                    tmpJS &= GetDocJavaScripts(True)
                    If HasDocOnImportJavaScripts() Then
                        tmpJS &= FDFGetImportJSActions(False, False)
                    End If
                    tmpJS = FDFCheckCharReverse(tmpJS)
                    Dim pdfWriter = SW.Writer
                    Dim pdfActions = PdfAction.JavaScript(tmpJS, pdfWriter)

                    pdfWriter.AddJavaScript(pdfActions)
                Else
                    If HasDocOnImportJavaScripts() Then
                        tmpJS = FDFGetImportJSActions(True, True)
                        tmpJS = FDFCheckCharReverse(tmpJS)
                        Dim pdfWriter = SW.Writer
                        Dim pdfActions = PdfAction.JavaScript(tmpJS, pdfWriter)

                        pdfWriter.AddJavaScript(pdfActions)
                    End If
                End If

            End If
            ' Now Fill in Fields
            For Each fFDFField As FDFField In fields
                itmfld = New AcroFields.Item

                TmpFieldName = fFDFField.FieldName
                If Not String_IsNullOrEmpty(TmpFieldName) Then
                    ' Fields absent from the template get Nothing here and are skipped, so extra
                    ' FDF fields never add fields to the PDF.
                    itmfld = SWAF.GetFieldItem(TmpFieldName)

                    If Not itmfld Is Nothing Then
                        If Not String_IsNullOrEmpty(TmpFieldName) Then
                            ' Update Only if VALUE is different than original
                            If fFDFField.FieldValue.Count > 0 Then
                                ' Example: FieldValue {"A","B"}, DisplayValue {"A","B"},
                                ' DisplayName {"Alpha","Beta"} passes, 2 = 2, so the list gets
                                ' export values A and B labelled Alpha and Beta; this path calls
                                ' SetListOption only, with no SetField.
                                If fFDFField.FieldValue.Count > 0 And fFDFField.DisplayValue.Count > 0 And fFDFField.DisplayName.Count > 0 Then
                                    ' Confirm DisplayValues count equals FDF Values Count
                                    If fFDFField.FieldValue.Count = fFDFField.DisplayValue.Count Then
                                        ' Fill in 3 arrays - Field, Value, Displayed (Label)
                                        SWAF.SetListOption(TmpFieldName & "", FDFCheckCharReverse2(fFDFField.FieldValue.ToArray), FDFCheckCharReverse2(fFDFField.DisplayName.ToArray))
                                    End If
                                ElseIf fFDFField.DisplayValue.Count > 0 And fFDFField.DisplayName.Count > 0 Then
                                    If fFDFField.DisplayName.Count = fFDFField.DisplayValue.Count Then
                                        If (SWAF.GetFieldType(fFDFField.FieldName) = AcroFields.FIELD_TYPE_LIST Or SWAF.GetFieldType(fFDFField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And fFDFField.FieldValue.Count = fFDFField.DisplayName.Count And fFDFField.FieldValue.Count >= 1 Then SWAF.SetListOption(TmpFieldName & "", FDFCheckCharReverse2(fFDFField.DisplayValue.ToArray), FDFCheckCharReverse2(fFDFField.DisplayName.ToArray))
                                        SWAF.SetField(TmpFieldName & "", FDFCheckCharReverse(fFDFField.FieldValue(0)))
                                    Else
                                        If fFDFField.FieldValue.Count > 0 Then
                                            If fFDFField.FieldValue.Count = 1 Then
                                                SWAF.SetField(TmpFieldName & "", FDFCheckCharReverse(fFDFField.FieldValue(0) & ""))
                                            ElseIf fFDFField.FieldValue.Count > 0 Then
                                                If (SWAF.GetFieldType(fFDFField.FieldName) = AcroFields.FIELD_TYPE_LIST Or SWAF.GetFieldType(fFDFField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And fFDFField.FieldValue.Count = fFDFField.DisplayName.Count And fFDFField.FieldValue.Count >= 1 Then SWAF.SetListOption(TmpFieldName & "", FDFCheckCharReverse2(fFDFField.FieldValue.ToArray), FDFCheckCharReverse2(fFDFField.DisplayName.ToArray))
                                                SWAF.SetField(TmpFieldName & "", FDFCheckCharReverse(fFDFField.FieldValue(0)))
                                            End If
                                        End If
                                    End If
                                Else
                                    If fFDFField.FieldValue.Count > 0 And fFDFField.DisplayValue.Count > 0 And fFDFField.DisplayName.Count > 0 Then
                                        If fFDFField.FieldValue.Count = fFDFField.DisplayValue.Count Then
                                            If (SWAF.GetFieldType(fFDFField.FieldName) = AcroFields.FIELD_TYPE_LIST Or SWAF.GetFieldType(fFDFField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And fFDFField.FieldValue.Count = fFDFField.DisplayName.Count And fFDFField.FieldValue.Count >= 1 Then
                                                SWAF.SetListOption(TmpFieldName & "", FDFCheckCharReverse2(fFDFField.FieldValue.ToArray), FDFCheckCharReverse2(fFDFField.DisplayName.ToArray))
                                            Else
                                                SWAF.SetField(TmpFieldName & "", FDFCheckCharReverse(fFDFField.FieldValue(0)))
                                            End If
                                        End If
                                    Else
                                        ' Example: FieldValue {"x"} with no display data reaches
                                        ' here and sets "x". FieldValue {"A","B"} on a list with
                                        ' DisplayName {"Alpha","Beta"} and no display values first
                                        ' replaces the options, then selects "A"; with no names
                                        ' the options stay and only "A" is set.
                                        If fFDFField.FieldValue.Count > 0 Then
                                            If fFDFField.FieldValue.Count = 1 Then
                                                SWAF.SetField(TmpFieldName & "", FDFCheckCharReverse(fFDFField.FieldValue(0) & ""))
                                            ElseIf fFDFField.FieldValue.Count > 0 Then
                                                If (SWAF.GetFieldType(fFDFField.FieldName) = AcroFields.FIELD_TYPE_LIST Or SWAF.GetFieldType(fFDFField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And fFDFField.FieldValue.Count = fFDFField.DisplayName.Count And fFDFField.FieldValue.Count >= 1 Then SWAF.SetListOption(TmpFieldName & "", FDFCheckCharReverse2(fFDFField.FieldValue.ToArray), FDFCheckCharReverse2(fFDFField.DisplayName.ToArray))
                                                ' Only the first value is passed to SetField, so a
                                                ' multi-value field ends with a single selected
                                                ' value.
                                                SWAF.SetField(TmpFieldName & "", FDFCheckCharReverse(fFDFField.FieldValue(0)))
                                            End If
                                        End If
                                    End If

                                End If
                            Else
                                ' With no values, a list or combo field whose display values and
                                ' names match in count gets DisplayValue as export values and
                                ' DisplayName as labels, and its current selection is left as it
                                ' was.
                                If fFDFField.DisplayValue.Count > 0 And fFDFField.DisplayName.Count > 0 Then
                                    If fFDFField.DisplayName.Count = fFDFField.DisplayValue.Count Then
                                        If (SWAF.GetFieldType(fFDFField.FieldName) = AcroFields.FIELD_TYPE_LIST Or SWAF.GetFieldType(fFDFField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And fFDFField.DisplayValue.Count = fFDFField.DisplayName.Count And fFDFField.DisplayValue.Count >= 1 Then SWAF.SetListOption(TmpFieldName & "", FDFCheckCharReverse2(fFDFField.DisplayValue.ToArray), FDFCheckCharReverse2(fFDFField.DisplayName.ToArray))
                                    Else
                                        If fFDFField.FieldValue.Count > 0 Then
                                            If fFDFField.FieldValue.Count = 1 Then
                                                SWAF.SetField(TmpFieldName & "", FDFCheckCharReverse(fFDFField.FieldValue(0) & ""))
                                            ElseIf fFDFField.FieldValue.Count > 0 Then
                                                If (SWAF.GetFieldType(fFDFField.FieldName) = AcroFields.FIELD_TYPE_LIST Or SWAF.GetFieldType(fFDFField.FieldName) = AcroFields.FIELD_TYPE_COMBO) And fFDFField.FieldValue.Count = fFDFField.DisplayName.Count And fFDFField.FieldValue.Count >= 1 Then SWAF.SetListOption(TmpFieldName & "", FDFCheckCharReverse2(fFDFField.FieldValue.ToArray), FDFCheckCharReverse2(fFDFField.DisplayName.ToArray))
                                                SWAF.SetField(TmpFieldName & "", FDFCheckCharReverse(fFDFField.FieldValue(0)))
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If
            Next

            ' Set SubmitURL if needed
            PDF_iTextSharp_SetSubmitButtonURLs(SW, Reader)

            ' Flatten forms before Closing
            SW.FormFlattening = Flatten

            ' Keeps msTmpLocal open after SW.Close, which would otherwise close it and leave
            ' nothing to return.
            SW.Writer.CloseStream = False
            SW.Close()
            If Not msTmpLocal Is Nothing Then
                If msTmpLocal.CanSeek Then
                    ' Rewound so the caller reads from the first byte rather than from the end,
                    ' where the stamper stopped writing.
                    msTmpLocal.Position = 0
                End If
                Return msTmpLocal
            Else
                Return Nothing
            End If
        Catch Exc As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, Exc)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Same template resolution, usage-right handling and encryption as PDFMergeFDF2Stream, but
    ''' values are merged only through Set_PDF_Fields_Merge, no JavaScript is added, and the result
    ''' comes back as a byte array. Returns Nothing when no path resolves or a step fails.
    ''' </summary>
    Public Function PDFMergeFDF2Buf(ByVal OpenPassword As String, ByVal ModificationPassword As String, ByVal Permissions As Integer, _
                                            Optional ByVal PDFFormPath As String = "", _
                                            Optional ByVal Flatten As Boolean = False, Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS, Optional ByVal ownerPassword As String = "") As Byte()
        Dim strPDFFormPath As String = PDFFormPath

        ' Check if an FDFDoc object is avalaible. If the object is available, FDFDoc object takes precedence
        If strPDFFormPath = "" Then
            If _FDF(0).FileName = "" Then
                Return Nothing
            Else
                strPDFFormPath = _FDF(0).FileName & ""
            End If
        End If

        If strPDFFormPath.Length = 0 Then Return Nothing

        Dim Reader As PDFReader
        If String_IsNullOrEmpty(ownerPassword) Then
            Reader = New PDFReader(strPDFFormPath)
        Else
            Reader = New PDFReader(strPDFFormPath, _defaultEncoding.GetBytes(ownerPassword))
        End If

        ' Re-setting local memory stream - replacing reading formsPDF
        Dim msTmpLocal As New MemoryStream

        Try
            ' Checks the file on disk separately from the RemoveUsageRights setting; either
            ' condition strips the rights from the reader.
            If HasUsageRights_PDF(strPDFFormPath) Then Reader.RemoveUsageRights()
            If Not Reader Is Nothing Then
                If RemoveUsageRights Then
                    Reader.RemoveUsageRights()
                End If
            End If

            Dim SW As PdfStamper

            If PreserveUsageRights And Not Flatten And HasUsageRights_PDF(strPDFFormPath) Then
                SW = New PdfStamper(Reader, msTmpLocal)
                Flatten = False
            Else
                SW = New PdfStamper(Reader, msTmpLocal)
            End If

            ' Set Encryption
            SW.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)

            Set_PDF_Fields_Merge(Reader, SW)

            ' Flatten forms before Closing
            SW.FormFlattening = Flatten

            ' As in the stream version, the output stream must stay open after Close so
            ' GetUsedBytesOnly can read it.
            SW.Writer.CloseStream = False
            SW.Close()
            If Not msTmpLocal Is Nothing Then
                ' Flatten decides both whether the stamper flattened the fields and whether the
                ' bytes are post-processed by RemoveUsageRights_PDF.
                If Flatten Then
                    ' Complete XML removal - including Metadata
                    Return RemoveUsageRights_PDF(GetUsedBytesOnly(msTmpLocal, True))
                Else
                    Return GetUsedBytesOnly(msTmpLocal, True)
                End If

            Else
                Return Nothing
            End If
        Catch Exc As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, Exc)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the entry at _CurFDFDoc; an index outside the list makes List.Item throw
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public ReadOnly Property FDFDocument() As FDFDoc_Class.FDFDoc
        Get
            Return _FDF.Item(_CurFDFDoc)
        End Get
    End Property

    Public Function FDFHasErrors() As Boolean
        ' Return if the erros need to be writterb
        Return _FDFErrors.FDFHasErrors
    End Function

    Public Sub ResetErrors()
        _FDFErrors.ResetErrors()
    End Sub

    Public Property FDFDocErrors() As FDFErrors
        Get
            Return _FDFErrors
        End Get
        Set(ByVal value As FDFErrors)
            _FDFErrors = value
        End Set
    End Property

    ''' <summary>
    ''' Example: one error with HTMLFormat False gives a break, the "FDFDoc Errors:" header, then
    ''' tab-indented Error, #, Module and Message lines, each set off by a line break. HTMLFormat
    ''' swaps every break for "&lt;br&gt;" but keeps the tab characters; with no errors only the
    ''' break and header are returned.
    ''' </summary>
    Public Function FDFDocErrorsStr(Optional ByVal HTMLFormat As Boolean = False) As String

        ' Conversion
        Dim ConvError As FDFErrors.FDFError
        Dim strCompl As String

        strCompl = IIf(HTMLFormat, "<br>", vbCrLf) & "FDFDoc Errors:"
        For Each ConvError In _FDFErrors.FDFErrors
            strCompl = strCompl & IIf(HTMLFormat, "<br>", vbCrLf) & vbTab _
                                & "Error: " & ConvError.FDFError & IIf(HTMLFormat, "<br>", vbCrLf) & vbTab _
                                & "#: " & ConvError.FDFError_Number & IIf(HTMLFormat, "<br>", vbCrLf) & vbTab _
                                & "Module: " & ConvError.FDFError_Module & IIf(HTMLFormat, "<br>", vbCrLf) & vbTab _
                                & "Message: " & ConvError.FDFError_Msg _
                                & IIf(HTMLFormat, "<br>", vbCrLf)
        Next
        Return strCompl
    End Function
    Public Property FDFHasChanges() As Boolean
        Get
            Return _FDF.Item(_CurFDFDoc).HasChanges
        End Get
        Set(ByVal Value As Boolean)
            ' Read-modify-store: the entry is read, changed and written back into _FDF, so the
            ' change is held by the list whether or not reading the entry gave a copy.
            Dim FDFDocTmp = _FDF.Item(_CurFDFDoc)
            FDFDocTmp.HasChanges = Value
            _FDF.Item(_CurFDFDoc) = FDFDocTmp
        End Set
    End Property

    Public Property FDFAppendSaves() As String
        Get
            ' An empty stored value is never returned as is; the getter falls back to
            ' GetChanges(-1), with & "" turning Nothing into "", and does not store that result.
            If _FDF.Item(_CurFDFDoc).AppendSaves = "" Then
                Return GetChanges(-1) & ""
            Else
                Return _FDF.Item(_CurFDFDoc).AppendSaves
            End If
        End Get
        Set(ByVal Value As String)
            Dim FDFDocTmp = _FDF.Item(_CurFDFDoc)
            FDFDocTmp.AppendSaves = Value
            _FDF.Item(_CurFDFDoc) = FDFDocTmp
        End Set
    End Property

    Public Property Version() As String
        Get
            Return _FDF.Item(_CurFDFDoc).Version
        End Get
        Set(ByVal Value As String)
            Dim FDFDocTmp = _FDF.Item(_CurFDFDoc)
            FDFDocTmp.Version = Value
            _FDF.Item(_CurFDFDoc) = FDFDocTmp
        End Set
    End Property

    Public Property Differences() As String
        Get
            Return _FDF.Item(_CurFDFDoc).Differences
        End Get
        Set(ByVal Value As String)
            Dim FDFDocTmp = _FDF.Item(_CurFDFDoc)
            FDFDocTmp.Differences = Value
            _FDF.Item(_CurFDFDoc) = FDFDocTmp
        End Set
    End Property

    Public Property Annotations() As String
        Get
            Return _FDF.Item(_CurFDFDoc).Annotations
        End Get
        Set(ByVal Value As String)
            Dim FDFDocTmp = _FDF.Item(_CurFDFDoc)
            FDFDocTmp.Annotations = Value
            _FDF.Item(_CurFDFDoc) = FDFDocTmp
        End Set
    End Property

    Public Property FDFData() As String
        Get
            ' VB's Or evaluates both sides, and comparing Nothing with a string treats Nothing as
            ' "", so a missing value does not throw here. Data that is Nothing or only the bare
            ' FDF header from WriteHead is regenerated by FDFSavetoStr and cached in the entry
            ' until the setter replaces it.
            If _FDF.Item(_CurFDFDoc).FDFData Is Nothing Or _FDF.Item(_CurFDFDoc).FDFData = WriteHead(FDFType.FDF, False) Then
                Dim FDFDocTmp = _FDF.Item(_CurFDFDoc)
                FDFDocTmp.FDFData = FDFSavetoStr(FDFType.FDF, True)
                _FDF.Item(_CurFDFDoc) = FDFDocTmp
            End If
            Return _FDF.Item(_CurFDFDoc).FDFData

        End Get
        Set(ByVal Value As String)
            Dim FDFDocTmp = _FDF.Item(_CurFDFDoc)
            FDFDocTmp.FDFData = Value
            _FDF.Item(_CurFDFDoc) = FDFDocTmp
        End Set
    End Property

    Public Property XDPData() As String
        Get
            ' Same caching rule for XDP: the text is regenerated and stored when missing or equal
            ' to the bare XDP header.
            If _FDF.Item(_CurFDFDoc).XDPData Is Nothing Or _FDF.Item(_CurFDFDoc).XDPData = WriteHead(FDFType.XDP, False) Then
                Dim FDFDocTmp = _FDF.Item(_CurFDFDoc)
                FDFDocTmp.XDPData = FDFSavetoStr(FDFType.XDP, True)
                _FDF.Item(_CurFDFDoc) = FDFDocTmp
            End If
            Return _FDF.Item(_CurFDFDoc).XDPData
        End Get
        Set(ByVal Value As String)
            Dim FDFDocTmp = _FDF.Item(_CurFDFDoc)
            FDFDocTmp.XDPData = Value
            _FDF.Item(_CurFDFDoc) = FDFDocTmp
        End Set
    End Property

    Public Property PDFData() As Byte()
        Get
            Return _FDF.Item(_CurFDFDoc).PDFData
        End Get
        Set(ByVal Value As Byte())
            Dim FDFDocTmp = _FDF.Item(_CurFDFDoc)
            FDFDocTmp.PDFData = Value
            _FDF.Item(_CurFDFDoc) = FDFDocTmp

        End Set
    End Property

    ''' <summary>
    ''' Acts on the current entry, unlike FDFSetFile, which always writes entry 0 and _PDF.
    ''' </summary>
    Private Property FDFFileName() As String
        Get
            Return _FDF.Item(_CurFDFDoc).FileName
        End Get
        Set(ByVal Value As String)
            Dim FDFDocTmp = _FDF.Item(_CurFDFDoc)
            FDFDocTmp.FileName = Value
            _FDF.Item(_CurFDFDoc) = FDFDocTmp

        End Set
    End Property

    ''' <summary>
    ''' Status always lives on entry 0. Example: with status "Saved", appending "Sent" with
    ''' ReplaceStatus False stores "Saved\nSent".
    ''' </summary>
    Public Sub FDFSetStatus(ByVal Value As String, Optional ByVal ReplaceStatus As Boolean = True)

        If ReplaceStatus Then
            _FDF(0).Status = Value
        Else
            Dim FDFDocTmp = _FDF(0)
            ' VB does not process escape sequences, so "\n" is the two characters backslash and n,
            ' the PDF escape that the saved FDF reads as a line break.
            FDFDocTmp.Status = _FDF(0).Status & "\n" & Value
            _FDF.Item(0) = FDFDocTmp
        End If

    End Sub

    ''' <summary>
    ''' Appends a template entry with empty field, action and script lists and advances _CurFDFDoc;
    ''' the new entry becomes current only if _CurFDFDoc was the last index before the call.
    ''' </summary>
    Private Sub FDFAddTemplate(ByVal bNewPage As Boolean, ByVal bstrFileName As String, ByVal bstrTemplateName As String, ByVal bRename As Boolean)
        Dim FDFDocTmp As New FDFDoc
        FDFDocTmp.FileName = bstrFileName
        FDFDocTmp.TmpTemplateName = bstrTemplateName
        FDFDocTmp.TmpNewPage = bNewPage
        FDFDocTmp.TmpRename = bRename
        FDFDocTmp.DocType = FDFDocType.FDFTemplate
        _CurFDFDoc = _CurFDFDoc + 1
        FDFDocTmp.struc_FDFFields.Clear()
        FDFDocTmp.struc_FDFActions.Clear()
        FDFDocTmp.struc_DocScript.Clear()

        _FDF.Add(FDFDocTmp)

    End Sub

    Public Sub FDFSetFDFVersion(ByVal bstrVersion As String)
        Dim FDFDocTmp = _FDF.Item(_CurFDFDoc)

        FDFDocTmp.Version = bstrVersion
        _FDF.Item(_CurFDFDoc) = FDFDocTmp

    End Sub

    Public ReadOnly Property FDFGetStatus() As String
        Get
            Return _FDF(0).Status
        End Get
    End Property

    ''' <summary>
    ''' Both branches of the If yield Count, since Count is never negative; unnamed fields are
    ''' included, unlike in XDPFieldCount.
    ''' </summary>
    Public Function FDFFieldCount() As Integer
        Return If(_FDF(_CurFDFDoc).struc_FDFFields.Count > 0, _FDF(_CurFDFDoc).struc_FDFFields.Count, 0)
    End Function

    ''' <summary>
    ''' XDPGetFields is called twice, once for the Nothing check and once to iterate; only fields
    ''' whose name is neither Nothing nor empty are counted.
    ''' </summary>
    Public Function XDPFieldCount() As Integer
        If XDPGetFields("", "") Is Nothing Then
            Return 0
        End If
        Dim count As Integer = 0
        For Each fld As FDFField In XDPGetFields("", "")
            If fld.FieldName IsNot Nothing Then
                If Not String_IsNullOrEmpty(fld.FieldName & "") Then
                    count += 1
                End If
            End If
        Next
        Return count
    End Function


    Public Property FDFFields() As FDFField()
        Get
            Return _FDF(_CurFDFDoc).struc_FDFFields.ToArray
        End Get
        Set(ByVal Value As FDFField())
            ' Replaces the list contents in place; a Nothing array makes AddRange throw
            ' ArgumentNullException after the list has already been cleared.
            _FDF(_CurFDFDoc).struc_FDFFields.Clear()
            _FDF(_CurFDFDoc).struc_FDFFields.AddRange(Value)
        End Set

    End Property


    Public Function FDFObjectCount() As Integer
        ' Assumes _FDFObjects has at least one entry; on an empty list, index 0 throws.
        If _FDFObjects(0).objNum Is Nothing Then
            Return 0
        Else
            Return _FDFObjects.Count
        End If
    End Function

    Public Property FDFGetObjects() As FDFObjects()
        Get
            Return _FDFObjects.ToArray
        End Get
        Set(ByVal Value As FDFObjects())
            _FDFObjects.Clear()
            _FDFObjects.AddRange(Value)
        End Set

    End Property

    ''' <summary>
    ''' Matching ignores case by lowering both sides, and the first match wins; a Nothing objNum on
    ''' either side throws, which is caught, logged as field-not-found and yields Nothing.
    ''' </summary>
    Public Function FDFGetObject(ByVal objNum As String) As FDFObjects
        Dim index As Integer = 0
        Try
            For Each foundObj As FDFObjects In _FDFObjects

                If foundObj.objNum.ToLower = objNum.ToLower Then
                    ' index advances alongside the loop, so this is the same entry as foundObj.
                    Return _FDFObjects(index)
                End If
                index += 1
            Next
            Return Nothing
        Catch Exc As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: " & Exc.Message, "FDFDoc.FDFGetObject", 1)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Get returns the first field whose name matches; otherwise a FieldNum other than -1 selects
    ''' by position and must be a valid index. Set gives Value's FieldValue to each field with that
    ''' name and, if none matched, adds a textual field through FDFAddField.
    ''' </summary>
    Private Property xFDFField(ByVal FieldName As String, Optional ByVal FieldNum As Integer = -1) As FDFField

        Get
            FoundField = False

            For Each xField In _FDF(_CurFDFDoc).struc_FDFFields
                If xField.FieldName = FieldName Then
                    Return xField
                End If
            Next

            ' The getter loop returns on a match and leaves FoundField False, so this test holds
            ' whenever the loop found nothing.
            If Not FoundField Then
                If FieldNum > -1 Then
                    Return _FDF(_CurFDFDoc).struc_FDFFields(FieldNum)
                End If
            End If

            Return Nothing

        End Get

        Set(ByVal Value As FDFField)

            FoundField = False

            ' No Exit For, so duplicate fields sharing the name all receive the value.
            For Each xField In _FDF(_CurFDFDoc).struc_FDFFields
                If xField.FieldName = Value.FieldName Then
                    xField.FieldValue = Value.FieldValue
                    FoundField = True
                End If
            Next
            If Not FoundField Then
                ' ADD FIELD IF NOT FOUND
                FDFAddField(Value.FieldName, Value.FieldValue.ToArray, FieldType.FldTextual, True, True)
            End If

        End Set

    End Property


    Public WriteOnly Property FDFSetTargetFrame() As String
        Set(ByVal Value As String)
            Dim FDFDocTmp = _FDF.Item(_CurFDFDoc)
            ' & "" stores "" instead of Nothing, and the getter applies the same normalisation on
            ' the way out.
            FDFDocTmp.TargetFrame = Value & ""
            _FDF.Item(_CurFDFDoc) = FDFDocTmp
        End Set
    End Property

    Public ReadOnly Property FDFGetTargetFrame() As String
        Get
            Return _FDF.Item(_CurFDFDoc).TargetFrame & ""
        End Get
    End Property

    ''' <summary>
    ''' The file name is stored on _PDF and on entry 0 of _FDF. FDFGetFile reads the first, the
    ''' concatenate method uses it as the template path, and the merges given no form read the
    ''' second.
    ''' </summary>
    Public Sub FDFSetFile(ByVal bstrNewFile As String)
        ' & "" stores "" for a Nothing argument, so FDFGetFile and the empty-path checks in the
        ' merges always compare against a string.
        _PDF.FileName = bstrNewFile & ""
        _FDF(0).FileName = _PDF.FileName

    End Sub

    Public ReadOnly Property FDFGetFile() As String
        Get
            Return _PDF.FileName & ""
        End Get
    End Property


    ''' <summary>
    ''' Example: "My (File)-v2.pdf" loses the parentheses and the dot and gets an underscore for the
    ''' hyphen, giving "My File_v2pdf"; "/" becomes "\" and double spaces become one, before and
    ''' after the removals. An empty string returns "", and Nothing throws on Length.
    ''' </summary>
    Private Function FileNameCheck(ByVal strFileName As String) As String
        If strFileName.Length > 0 Then
            Dim strTmp As String = strFileName

            Dim REB As New System.Text.StringBuilder(strTmp)
            REB = REB.Replace("  ", " ")
            REB = REB.Replace("(", "")
            REB = REB.Replace(")", "")
            REB = REB.Replace(Chr(13), "")
            REB = REB.Replace(Chr(10), "")
            REB = REB.Replace(Chr(13) + Chr(10), "")
            REB = REB.Replace("'", "")
            REB = REB.Replace("’", "")
            REB = REB.Replace("*", "")
            REB = REB.Replace("|", "")
            REB = REB.Replace("{", "")
            REB = REB.Replace("}", "")
            REB = REB.Replace("!", "")
            REB = REB.Replace("@", "")
            REB = REB.Replace("#", "")
            REB = REB.Replace("$", "")
            REB = REB.Replace("%", "")
            REB = REB.Replace("^", "")
            REB = REB.Replace("&", "")
            REB = REB.Replace("*", "")
            REB = REB.Replace("(", "")
            REB = REB.Replace("_", "_")
            REB = REB.Replace("-", "_")
            REB = REB.Replace("+", "")
            REB = REB.Replace("=", "")
            REB = REB.Replace("[", "")
            REB = REB.Replace("]", "")
            REB = REB.Replace(":", "")
            REB = REB.Replace(";", "")
            REB = REB.Replace("/", "\")
            REB = REB.Replace(",", "")
            REB = REB.Replace("?", "")
            REB = REB.Replace("<", "")
            REB = REB.Replace(">", "")
            REB = REB.Replace(".", "")
            REB = REB.Replace("  ", " ")
            Return REB.ToString & ""
        Else
            Return ""
        End If
    End Function

    Private Function FDFCheckChar(ByVal strINPUT As String) As String
        If strINPUT.Length > 0 Then
            ' Convert into FDF Chars
            strINPUT = strINPUT.Replace("\(", "(")
            strINPUT = strINPUT.Replace("\)", ")")
            strINPUT = strINPUT.Replace("\'", "'")
            strINPUT = strINPUT.Replace("\’", "'")

            strINPUT = strINPUT.Replace("\\", "\")
            ' Backslashes are doubled before parentheses are escaped, so the backslashes added for
            ' "(" and ")" are not doubled as well.
            strINPUT = strINPUT.Replace("\", "\\")
            strINPUT = strINPUT.Replace("(", "\(")
            strINPUT = strINPUT.Replace(")", "\)")

            ' CRLF is replaced first so a Windows line break becomes one "\r" rather than two; any
            ' remaining lone CR or LF then becomes "\r" each.
            strINPUT = strINPUT.Replace(Chr(13) + Chr(10), "\r")
            strINPUT = strINPUT.Replace(Environment.NewLine, "\r")
            strINPUT = strINPUT.Replace(Chr(13), "\r")
            strINPUT = strINPUT.Replace(Chr(10), "\r")

            ' Apostrophes are escaped after backslash doubling, so their new backslash stays
            ' single; a curly apostrophe comes out as an escaped straight one.
            strINPUT = strINPUT.Replace("'", "\'")
            strINPUT = strINPUT.Replace("’", "\'")
            Return strINPUT & ""
        Else
            Return ""
        End If

    End Function

End Class ' Doc_Class
