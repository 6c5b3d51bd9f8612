' Fills PDF AcroForm fields from FDF data held by this class and returns the finished PDF as a
' byte array, using iTextSharp's PdfReader, PdfStamper and AcroFields. Each public PDFMergeFDF2Buf
' overload opens the source PDF from a stream, a byte array or a file path, with an optional owner
' password. It then strips or keeps usage rights, builds a stamper that writes into a
' MemoryStream, and hands the reader and stamper to Set_PDF_Fields_Merge. That helper adds
' document-level JavaScript, writes field values and list options, and updates submit buttons. The
' caller then sets flattening, closes the stamper and copies the buffer out, and failures during
' the merge are logged in _FDFErrors and returned as Nothing instead of being thrown.
Imports System.IO
Imports System.Text

Partial Public Class FDFDoc_Class
    Implements IDisposable

#Region "Class Properties/Fields"
    ''' <summary>
    ''' Parsed FDF documents of this instance; element 0 supplies the fallback PDF file name when a
    ''' merge overload is given no source of its own.
    ''' </summary>
    Private _FDF As List(Of FDFDoc)
    ''' <summary>
    ''' Encoding that turns owner password strings into the byte array PdfReader expects; the same
    ''' password yields different bytes under another encoding, so it must match how the PDF was
    ''' protected.
    ''' </summary>
    Private _defaultEncoding As Encoding
#End Region

    ''' <summary>
    ''' Merges this instance's fields into a PDF read from PDFStream or, when the stream is Nothing,
    ''' from the file named in _FDF(0).FileName. Usage-rights handling follows the RemoveUsageRights
    ''' and PreserveUsageRights properties. The result is Nothing when there is no source or the
    ''' merge fails.
    ''' </summary>
    Public Function PDFMergeFDF2Buf(PDFStream As Stream, Optional Flatten As Boolean = False, Optional ownerPassword As String = "") As Byte()
        ' Starts empty, so the ElseIf below is taken whenever PDFStream is Nothing; it then
        ' receives the fallback file name.
        Dim xOpenFileX As String = ""
        Dim pdf_reader As iTextSharp.text.pdf.PdfReader
        Dim pdf_stamper As iTextSharp.text.pdf.PdfStamper
        Dim fout As MemoryStream


        Dim aOut() As Byte

        pdf_reader = Nothing

        If PDFStream IsNot Nothing Then
            ' Rewinds so a stream the caller has already written or read is parsed from its first
            ' byte; this needs a seekable stream.
            PDFStream.Position = 0
            ' With no owner password a plain reader is used; otherwise the password bytes let the
            ' reader open a document whose permissions are restricted.
            If String_IsNullOrEmpty(ownerPassword) Then
                pdf_reader = New iTextSharp.text.pdf.PdfReader(PDFStream)
            Else
                pdf_reader = New iTextSharp.text.pdf.PdfReader(PDFStream, Me._defaultEncoding.GetBytes(ownerPassword))
            End If
        ElseIf xOpenFileX = "" Then
            ' Without a stream and without a stored file name there is nothing to open, so the
            ' method returns before creating a reader or buffer.
            If _FDF(0).FileName = "" Then Return Nothing
            xOpenFileX &= _FDF(0).FileName & ""
            If String_IsNullOrEmpty(ownerPassword) Then
                pdf_reader = New iTextSharp.text.pdf.PdfReader(xOpenFileX)
            Else
                pdf_reader = New iTextSharp.text.pdf.PdfReader(xOpenFileX, Me._defaultEncoding.GetBytes(ownerPassword))
            End If
        End If

        ' Output buffer for the stamper. The reader is built before the Try, so an exception while
        ' opening the PDF (wrong password, damaged file) reaches the caller instead of being
        ' logged.
        fout = New IO.MemoryStream

        Try
            ' Strips usage rights from the reader before any stamping, so the stamper works on a
            ' document without them.
            If pdf_reader IsNot Nothing AndAlso RemoveUsageRights Then
                pdf_reader.RemoveUsageRights()
            End If

            ' The fourth argument True puts the stamper in append mode, which writes changes as an
            ' incremental update after the original bytes and so leaves a usage-rights signature
            ' intact; this path is chosen only when not flattening.
            If PreserveUsageRights And Not Flatten Then
                pdf_stamper = New iTextSharp.text.pdf.PdfStamper(pdf_reader, fout, "\"c, True)
                Flatten = False
            Else
                pdf_stamper = New iTextSharp.text.pdf.PdfStamper(pdf_reader, fout)
            End If

            ' Fields and scripts must be written before Close, because the stamper produces the
            ' output when closed; FormFlattening is set here for the same reason.
            Set_PDF_Fields_Merge(pdf_reader, pdf_stamper)
            pdf_stamper.FormFlattening = Flatten
            ' Keeps the MemoryStream open after Close so its contents can still be read below.
            pdf_stamper.Writer.CloseStream = False
            pdf_stamper.Close()

            If fout IsNot Nothing Then
                ' Only flattened output is passed through RemoveUsageRights_PDF; unflattened
                ' output is returned as the stamper wrote it.
                If Flatten Then
                    aOut = RemoveUsageRights_PDF(GetUsedBytesOnly(fout, True))
                Else
                    aOut = GetUsedBytesOnly(fout, True)
                End If

            Else
                aOut = Nothing
            End If
        Catch x As Exception

            ' The exception is recorded as an internal error and the caller gets Nothing, so
            ' callers must inspect _FDFErrors to learn why.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, x)

            aOut = Nothing
        End Try

        Return aOut
    End Function
    ''' <summary>
    ''' Stream variant that also encrypts the output. There is no file-name fallback here: an empty
    ''' stream returns Nothing straight away.
    ''' </summary>
    Public Function PDFMergeFDF2Buf(PDFStream As Stream,
                                    OpenPassword As String, ModificationPassword As String, Permissions As Integer,
                                    Optional Flatten As Boolean = False,
                                    Optional EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS,
                                    Optional ownerPassword As String = "") As Byte()

        If PDFStream.Length = 0 Then Return Nothing

        PDFStream.Position = 0

        Dim pdf_reader As iTextSharp.text.pdf.PdfReader
        Dim pdf_stamper As iTextSharp.text.pdf.PdfStamper
        Dim fout As MemoryStream

        Dim aOut() As Byte

        If String_IsNullOrEmpty(ownerPassword) Then
            pdf_reader = New iTextSharp.text.pdf.PdfReader(PDFStream)
        Else
            pdf_reader = New iTextSharp.text.pdf.PdfReader(PDFStream, Me._defaultEncoding.GetBytes(ownerPassword))
        End If

        fout = New MemoryStream

        Try
            If pdf_reader IsNot Nothing AndAlso RemoveUsageRights Then
                pdf_reader.RemoveUsageRights()
            End If

            ' Usage rights are removed whenever HasUsageRights_PDF finds them in the source,
            ' whatever the properties say; both branches below then build a normal, non-append
            ' stamper.
            If HasUsageRights_PDF(PDFStream) Then pdf_reader.RemoveUsageRights()

            If PreserveUsageRights And Not Flatten Then
                pdf_stamper = New iTextSharp.text.pdf.PdfStamper(pdf_reader, fout)
                Flatten = False
            Else
                pdf_stamper = New iTextSharp.text.pdf.PdfStamper(pdf_reader, fout)
            End If

            ' Encryption is set before the fields are written and before Close. OpenPassword
            ' becomes the password needed to open the file, ModificationPassword the password for
            ' full rights, and Permissions limits what other users may do.
            pdf_stamper.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)

            Set_PDF_Fields_Merge(pdf_reader, pdf_stamper)
            pdf_stamper.FormFlattening = Flatten
            pdf_stamper.Writer.CloseStream = False
            pdf_stamper.Close()

            ' Output handling matches the unencrypted overloads: flattened output goes through
            ' RemoveUsageRights_PDF, other output is copied as written.
            If fout IsNot Nothing Then
                If Flatten Then
                    aOut = RemoveUsageRights_PDF(GetUsedBytesOnly(fout, True))
                Else
                    aOut = GetUsedBytesOnly(fout, True)
                End If
            Else
                aOut = Nothing
            End If
        Catch x As Exception

            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, x)

            aOut = Nothing
        End Try

        Return aOut


    End Function

#Region "Merge"

    ''' <summary>
    ''' Merges the fields and scripts of another FDFDoc_Class instance into a PDF given as bytes;
    ''' errors still go to this instance's _FDFErrors.
    ''' </summary>
    Public Function PDFMergeFDF2Buf(FDFDocument As FDFDoc_Class,
                                    PDFForm() As Byte,
                                    Optional Flatten As Boolean = False,
                                    Optional ownerPassword As String = "") As Byte()

        ' An empty array returns Nothing; a byte-array reader needs no rewind.
        If PDFForm.Length = 0 Then Return Nothing

        Dim pdf_reader As iTextSharp.text.pdf.PdfReader
        Dim pdf_stamper As iTextSharp.text.pdf.PdfStamper
        Dim fout As MemoryStream

        Dim aOut() As Byte
        If String_IsNullOrEmpty(ownerPassword) Then
            pdf_reader = New iTextSharp.text.pdf.PdfReader(PDFForm)
        Else
            pdf_reader = New iTextSharp.text.pdf.PdfReader(PDFForm, Me._defaultEncoding.GetBytes(ownerPassword))
        End If

        fout = New IO.MemoryStream

        Try
            If pdf_reader IsNot Nothing AndAlso RemoveUsageRights Then
                pdf_reader.RemoveUsageRights()
            End If

            ' Same rule as the stream overload: append mode only when preserving rights and not
            ' flattening.
            If PreserveUsageRights And Not Flatten Then
                pdf_stamper = New iTextSharp.text.pdf.PdfStamper(pdf_reader, fout, "\"c, True)
                Flatten = False
            Else
                pdf_stamper = New iTextSharp.text.pdf.PdfStamper(pdf_reader, fout)
            End If

            ' Passing FDFDocument makes the helper read fields and scripts from that object
            ' instead of this one.
            Set_PDF_Fields_Merge(FDFDocument, pdf_reader, pdf_stamper)
            pdf_stamper.FormFlattening = Flatten
            pdf_stamper.Writer.CloseStream = False
            pdf_stamper.Close()

            If fout IsNot Nothing Then
                If Flatten Then
                    aOut = RemoveUsageRights_PDF(GetUsedBytesOnly(fout, True))
                Else
                    aOut = GetUsedBytesOnly(fout, True)
                End If
            Else
                aOut = Nothing
            End If
        Catch x As Exception

            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, x)

            aOut = Nothing
        End Try

        Return aOut
    End Function

    ''' <summary>
    ''' Encrypted variant of the previous overload; the data again comes from FDFDocument.
    ''' </summary>
    Public Function PDFMergeFDF2Buf(FDFDocument As FDFApp.FDFDoc_Class,
                                     PDFForm() As Byte,
                                     OpenPassword As String, ModificationPassword As String, Permissions As Integer,
                                     Optional Flatten As Boolean = False,
                                     Optional EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS,
                                     Optional ownerPassword As String = "") As Byte()

        If PDFForm.Length = 0 Then Return Nothing

        Dim pdf_reader As iTextSharp.text.pdf.PdfReader
        Dim pdf_stamper As iTextSharp.text.pdf.PdfStamper
        Dim fout As MemoryStream

        Dim aOut() As Byte

        If String_IsNullOrEmpty(ownerPassword) Then
            pdf_reader = New iTextSharp.text.pdf.PdfReader(PDFForm)
        Else
            pdf_reader = New iTextSharp.text.pdf.PdfReader(PDFForm, Me._defaultEncoding.GetBytes(ownerPassword))
        End If

        fout = New IO.MemoryStream

        Try
            If pdf_reader IsNot Nothing AndAlso RemoveUsageRights Then
                pdf_reader.RemoveUsageRights()
            End If

            ' Checks the input bytes and removes any usage rights found, so an encrypted copy
            ' never keeps them.
            If HasUsageRights_PDF(PDFForm) Then pdf_reader.RemoveUsageRights()

            If PreserveUsageRights And Not Flatten Then
                pdf_stamper = New iTextSharp.text.pdf.PdfStamper(pdf_reader, fout)
                Flatten = False
            Else
                pdf_stamper = New iTextSharp.text.pdf.PdfStamper(pdf_reader, fout)
            End If

            ' Encryption is applied before the merge and before Close, as in the stream variant.
            pdf_stamper.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)

            Set_PDF_Fields_Merge(FDFDocument, pdf_reader, pdf_stamper)
            pdf_stamper.FormFlattening = Flatten
            pdf_stamper.Writer.CloseStream = False
            pdf_stamper.Close()

            If fout IsNot Nothing Then
                If Flatten Then
                    aOut = RemoveUsageRights_PDF(GetUsedBytesOnly(fout, True))
                Else
                    aOut = GetUsedBytesOnly(fout, True)
                End If
            Else
                aOut = Nothing
            End If
        Catch x As Exception

            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, x)

            aOut = Nothing
        End Try

        Return aOut


    End Function

    ''' <summary>
    ''' Writes this instance's data into the stamper in three stages (document JavaScript, field
    ''' values, submit buttons). Each stage has its own Try, so a failure is logged and the later
    ''' stages still run. The outer Try covers getting AcroFields and the field list.
    ''' </summary>
    Private Sub Set_PDF_Fields_Merge(ByRef reader As iTextSharp.text.pdf.PdfReader, ByRef stamper As iTextSharp.text.pdf.PdfStamper)

        Try

            Dim xAcro As iTextSharp.text.pdf.AcroFields = stamper.AcroFields
            Dim xFDFDoc As FDFDoc = _FDF(0)
            Dim FDFAppX As New FDFApp_Class

            ' Field list of this instance; the loop below runs over it.
            Dim xDocFields() As FDFField = FDFGetFields("")
            Dim field As iTextSharp.text.pdf.AcroFields.Item = New iTextSharp.text.pdf.AcroFields.Item
            Dim DocJsScript As String = ""
            Try
                ' When document scripts exist they come first, followed by the import actions
                ' fetched with (False, False). When only import actions exist they are fetched
                ' with (True, True). For example, script text "A" and import text "B" become one
                ' action with "AB", added once as document-level JavaScript through the stamper's
                ' writer.
                If (HasDocJavaScripts() Or HasDocOnImportJavaScripts()) Then
                    DocJsScript = ""
                    If HasDocJavaScripts() Then
                        DocJsScript &= GetDocJavaScripts(True)
                        If HasDocOnImportJavaScripts() Then
                            DocJsScript &= FDFGetImportJSActions(False, False)
                        End If
                        ' Script text goes through FDFCheckCharReverse before embedding, as field
                        ' values do below.
                        DocJsScript = FDFCheckCharReverse(DocJsScript)
                        Dim xpdfwrt As iTextSharp.text.pdf.PdfWriter = stamper.Writer
                        Dim xEvent As iTextSharp.text.pdf.PdfAction = iTextSharp.text.pdf.PdfAction.JavaScript(DocJsScript, xpdfwrt)
                        xpdfwrt.AddJavaScript(xEvent)

                    ElseIf HasDocOnImportJavaScripts() Then
                        DocJsScript = FDFGetImportJSActions(True, True)
                        DocJsScript = FDFCheckCharReverse(DocJsScript)

                        Dim xpdfwrt As iTextSharp.text.pdf.PdfWriter = stamper.Writer
                        Dim xEvent As iTextSharp.text.pdf.PdfAction = iTextSharp.text.pdf.PdfAction.JavaScript(DocJsScript, xpdfwrt)

                        xpdfwrt.AddJavaScript(xEvent)
                    End If
                End If
            Catch ex As Exception
                ' A script failure is logged, and field filling still goes ahead.
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            End Try

            Try
                ' Fields with no name are skipped. GetFieldItem returns Nothing for names the form
                ' does not contain, so those FDF entries are also skipped without an error.
                For Each xField As FDFField In xDocFields
                    field = New iTextSharp.text.pdf.AcroFields.Item
                    If String_IsNullOrEmpty(xField.FieldName) Then Continue For
                    field = xAcro.GetFieldItem(xField.FieldName)
                    If field IsNot Nothing AndAlso Not String_IsNullOrEmpty(xField.FieldName) Then

                        ' The branch depends on which of FieldValue, DisplayValue and DisplayName
                        ' are filled. For example, FieldValue {"AL","AR"}, two DisplayValue
                        ' entries and DisplayName {"Alabama","Arizona"} make the counts match. The
                        ' list options are then replaced with export values AL/AR and labels
                        ' Alabama/Arizona, and no value is selected.
                        If xField.FieldValue.Count > 0 Then
                            If xField.FieldValue.Count > 0 And xField.DisplayValue.Count > 0 And xField.DisplayName.Count > 0 Then
                                ' When FieldValue and DisplayValue counts differ, nothing is
                                ' written for this field.
                                If xField.FieldValue.Count = xField.DisplayValue.Count Then
                                    xAcro.SetListOption(xField.FieldName & "", FDFCheckCharReverse2(xField.FieldValue.ToArray()), FDFCheckCharReverse2(xField.DisplayName.ToArray()))
                                End If
                            ElseIf xField.DisplayValue.Count > 0 And xField.DisplayName.Count > 0 Then
                                'only disply values are in FDF; i.e. A0=Al&DV=Alabama&A1=AR&DV=Arizona
                                If xField.DisplayName.Count = xField.DisplayValue.Count Then
                                    ' Types 5 and 6 are iTextSharp's AcroFields list-box and
                                    ' combo-box codes; options are replaced only on those and only
                                    ' when values and names pair one to one.
                                    If (xAcro.GetFieldType(xField.FieldName) = 5 Or xAcro.GetFieldType(xField.FieldName) = 6) _
                                    And xField.FieldValue.Count = xField.DisplayName.Count _
                                    And xField.FieldValue.Count >= 1 Then
                                        xAcro.SetListOption(xField.FieldName & "", FDFCheckCharReverse2(xField.FieldValue.ToArray()), FDFCheckCharReverse2(xField.DisplayName.ToArray()))
                                    End If
                                    xAcro.SetField(xField.FieldName & "", FDFCheckCharReverse(xField.FieldValue.Item(0)))
                                Else
                                    'only the field value is provided in the FDF; i.e. A0=Al&A1=AR
                                    If xField.FieldValue.Count > 0 Then
                                        If xField.FieldValue.Count = 1 Then
                                            xAcro.SetField(xField.FieldName & "", FDFCheckCharReverse(xField.FieldValue.Item(0) & ""))
                                        ElseIf xField.FieldValue.Count > 0 Then
                                            If (xAcro.GetFieldType(xField.FieldName) = 5 Or xAcro.GetFieldType(xField.FieldName) = 6) _
                                               And xField.FieldValue.Count = xField.DisplayName.Count _
                                               And xField.FieldValue.Count >= 1 Then
                                                xAcro.SetListOption(xField.FieldName & "", FDFCheckCharReverse2(xField.FieldValue.ToArray()), FDFCheckCharReverse2(xField.DisplayName.ToArray()))
                                            End If
                                            xAcro.SetField(xField.FieldName & "", FDFCheckCharReverse(xField.FieldValue.Item(0)))
                                        End If
                                    End If
                                End If
                            Else
                                If xField.FieldValue.Count > 0 And xField.DisplayValue.Count > 0 And xField.DisplayName.Count > 0 Then
                                    If xField.FieldValue.Count = xField.DisplayValue.Count Then
                                        If (xAcro.GetFieldType(xField.FieldName) = 5 Or xAcro.GetFieldType(xField.FieldName) = 6) _
                                               And xField.FieldValue.Count = xField.DisplayName.Count _
                                               And xField.FieldValue.Count >= 1 Then
                                            xAcro.SetListOption(xField.FieldName & "", FDFCheckCharReverse2(xField.FieldValue.ToArray()), FDFCheckCharReverse2(xField.DisplayName.ToArray()))
                                        End If
                                        xAcro.SetField(xField.FieldName & "", FDFCheckCharReverse(xField.FieldValue.Item(0)))
                                    End If
                                Else
                                    ' Handles values without a full set of display lists. One
                                    ' value is written directly: {"AL"} sets the field to AL. With
                                    ' several values on a list or combo field whose DisplayName
                                    ' count matches, the options are replaced first and then the
                                    ' first value is selected. Other field types just get the
                                    ' first value.
                                    If xField.FieldValue.Count > 0 Then
                                        If xField.FieldValue.Count = 1 Then
                                            xAcro.SetField(xField.FieldName & "", FDFCheckCharReverse(xField.FieldValue.Item(0) & ""))
                                        ElseIf xField.FieldValue.Count > 0 Then
                                            If (xAcro.GetFieldType(xField.FieldName) = 5 Or xAcro.GetFieldType(xField.FieldName) = 6) _
                                            And xField.FieldValue.Count = xField.DisplayName.Count _
                                            And xField.FieldValue.Count >= 1 Then
                                                xAcro.SetListOption(xField.FieldName & "", FDFCheckCharReverse2(xField.FieldValue.ToArray()), FDFCheckCharReverse2(xField.DisplayName.ToArray()))
                                            End If
                                            xAcro.SetField(xField.FieldName & "", FDFCheckCharReverse(xField.FieldValue.Item(0)))
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' With no field values, equal-count DisplayValue and DisplayName lists
                            ' on a list or combo field become export values and labels, and no
                            ' selection is made.
                            If xField.DisplayValue.Count > 0 And xField.DisplayName.Count > 0 Then
                                If xField.DisplayName.Count = xField.DisplayValue.Count Then
                                    If (xAcro.GetFieldType(xField.FieldName) = 5 Or xAcro.GetFieldType(xField.FieldName) = 6) _
                                    And xField.DisplayValue.Count = xField.DisplayName.Count _
                                    And xField.DisplayValue.Count >= 1 Then
                                        xAcro.SetListOption(xField.FieldName & "", FDFCheckCharReverse2(xField.DisplayValue.ToArray()), FDFCheckCharReverse2(xField.DisplayName.ToArray()))
                                    End If
                                Else
                                    If xField.FieldValue.Count > 0 Then
                                        If xField.FieldValue.Count = 1 Then
                                            xAcro.SetField(xField.FieldName & "", FDFCheckCharReverse(xField.FieldValue.Item(0) & ""))
                                        ElseIf xField.FieldValue.Count > 0 Then
                                            If (xAcro.GetFieldType(xField.FieldName) = 5 Or xAcro.GetFieldType(xField.FieldName) = 6) _
                                            And xField.FieldValue.Count = xField.DisplayName.Count _
                                            And xField.FieldValue.Count >= 1 Then
                                                xAcro.SetListOption(xField.FieldName & "", FDFCheckCharReverse2(xField.FieldValue.ToArray()), FDFCheckCharReverse2(xField.DisplayName.ToArray()))
                                            End If
                                            xAcro.SetField(xField.FieldName & "", FDFCheckCharReverse(xField.FieldValue.Item(0)))
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                Next

            Catch ex As Exception
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            End Try

            Try
                ' Submit-button URLs are updated after the fields; a failure here is logged but
                ' the field changes stay.
                PDF_iTextSharp_SetSubmitButtonURLs(stamper, reader)
            Catch ex As Exception
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            End Try




        Catch x As Exception
            ' Catches failures outside the staged Trys, such as reading stamper.AcroFields.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, x)
        End Try

    End Sub

    ''' <summary>
    ''' Same three stages as the helper above, but the scripts and the loop's fields come from
    ''' FDFDocX; character conversion of values and error logging use this instance.
    ''' </summary>
    Private Sub Set_PDF_Fields_Merge(FDFDocX As FDFApp.FDFDoc_Class, ByRef reader As iTextSharp.text.pdf.PdfReader, ByRef stamper As iTextSharp.text.pdf.PdfStamper)

        Try

            Dim xAcro As iTextSharp.text.pdf.AcroFields = stamper.AcroFields
            Dim xFDFDoc As FDFDoc_Class = FDFDocX
            Dim FDFAppX As New FDFApp_Class

            Dim xDocFields() As FDFField = FDFGetFields("")
            Dim field As iTextSharp.text.pdf.AcroFields.Item = New iTextSharp.text.pdf.AcroFields.Item
            Dim DocJsScript As String = ""
            Try
                ' Script assembly follows the same order as the other helper, with FDFDocX
                ' supplying both doc scripts and import actions.
                If (FDFDocX.HasDocJavaScripts() Or FDFDocX.HasDocOnImportJavaScripts()) Then
                    DocJsScript = ""
                    If FDFDocX.HasDocJavaScripts() Then
                        DocJsScript &= FDFDocX.GetDocJavaScripts(True)
                        If FDFDocX.HasDocOnImportJavaScripts() Then
                            DocJsScript &= FDFDocX.FDFGetImportJSActions(False, False)
                        End If
                        ' Here FDFDocX's own FDFCheckCharReverse converts the combined script,
                        ' while the import-only branch below uses this instance's.
                        DocJsScript = FDFDocX.FDFCheckCharReverse(DocJsScript)
                        Dim xpdfwrt As iTextSharp.text.pdf.PdfWriter = stamper.Writer
                        Dim xEvent As iTextSharp.text.pdf.PdfAction = iTextSharp.text.pdf.PdfAction.JavaScript(DocJsScript, xpdfwrt)
                        xpdfwrt.AddJavaScript(xEvent)

                    ElseIf FDFDocX.HasDocOnImportJavaScripts() Then
                        DocJsScript = FDFDocX.FDFGetImportJSActions(True, True)
                        DocJsScript = FDFCheckCharReverse(DocJsScript)

                        Dim xpdfwrt As iTextSharp.text.pdf.PdfWriter = stamper.Writer
                        Dim xEvent As iTextSharp.text.pdf.PdfAction = iTextSharp.text.pdf.PdfAction.JavaScript(DocJsScript, xpdfwrt)

                        xpdfwrt.AddJavaScript(xEvent)
                    End If
                End If
            Catch ex As Exception
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            End Try

            Try
                ' Loops over FDFDocX's fields; a name the form lacks yields Nothing from
                ' GetFieldItem and is skipped.
                For Each xField As FDFField In FDFDocX.FDFFields
                    field = New iTextSharp.text.pdf.AcroFields.Item
                    If String_IsNullOrEmpty(xField.FieldName) Then Continue For
                    field = xAcro.GetFieldItem(xField.FieldName)
                    'bug: NullRef Exception error if field is not directly in a select button or list box field
                    If field IsNot Nothing AndAlso Not String_IsNullOrEmpty(xField.FieldName) Then

                        ' Same decision tree as the other helper: all three lists with matching
                        ' FieldValue/DisplayValue counts replace list options. Otherwise a single
                        ' value is set, or several values set options (list/combo with matching
                        ' name count) and then select the first value.
                        If xField.FieldValue.Count > 0 Then
                            If xField.FieldValue.Count > 0 And xField.DisplayValue.Count > 0 And xField.DisplayName.Count > 0 Then
                                If xField.FieldValue.Count = xField.DisplayValue.Count Then
                                    xAcro.SetListOption(xField.FieldName & "", FDFCheckCharReverse2(xField.FieldValue.ToArray()), FDFCheckCharReverse2(xField.DisplayName.ToArray()))
                                End If
                            ElseIf xField.DisplayValue.Count > 0 And xField.DisplayName.Count > 0 Then
                                'only disply values are in FDF; i.e. A0=Al&DV=Alabama&A1=AR&DV=Arizona
                                If xField.DisplayName.Count = xField.DisplayValue.Count Then
                                    ' DisplayName.ToArray.Length equals DisplayName.Count; the
                                    ' comparison works as in the other helper.
                                    If (xAcro.GetFieldType(xField.FieldName) = 5 Or xAcro.GetFieldType(xField.FieldName) = 6) _
                                    And xField.FieldValue.Count = xField.DisplayName.ToArray.Length _
                                    And xField.FieldValue.Count >= 1 Then
                                        xAcro.SetListOption(xField.FieldName & "", FDFCheckCharReverse2(xField.FieldValue.ToArray()), FDFCheckCharReverse2(xField.DisplayName.ToArray()))
                                    End If
                                    xAcro.SetField(xField.FieldName & "", FDFCheckCharReverse(xField.FieldValue.Item(0)))
                                Else
                                    'only the field value is provided in the FDF; i.e. A0=Al&A1=AR
                                    If xField.FieldValue.Count > 0 Then
                                        If xField.FieldValue.Count = 1 Then
                                            xAcro.SetField(xField.FieldName & "", FDFCheckCharReverse(xField.FieldValue.Item(0) & ""))
                                        ElseIf xField.FieldValue.Count > 0 Then
                                            If (xAcro.GetFieldType(xField.FieldName) = 5 Or xAcro.GetFieldType(xField.FieldName) = 6) _
                                               And xField.FieldValue.Count = xField.DisplayName.ToArray.Length _
                                               And xField.FieldValue.Count >= 1 Then
                                                xAcro.SetListOption(xField.FieldName & "", FDFCheckCharReverse2(xField.FieldValue.ToArray()), FDFCheckCharReverse2(xField.DisplayName.ToArray()))
                                            End If
                                            xAcro.SetField(xField.FieldName & "", FDFCheckCharReverse(xField.FieldValue.Item(0)))
                                        End If
                                    End If
                                End If
                            Else
                                If xField.FieldValue.Count > 0 And xField.DisplayValue.Count > 0 And xField.DisplayName.Count > 0 Then
                                    If xField.FieldValue.Count = xField.DisplayValue.Count Then
                                        If (xAcro.GetFieldType(xField.FieldName) = 5 Or xAcro.GetFieldType(xField.FieldName) = 6) _
                                               And xField.FieldValue.Count = xField.DisplayName.ToArray.Length _
                                               And xField.FieldValue.Count >= 1 Then
                                            xAcro.SetListOption(xField.FieldName & "", FDFCheckCharReverse2(xField.FieldValue.ToArray()), FDFCheckCharReverse2(xField.DisplayName.ToArray()))
                                        End If
                                        xAcro.SetField(xField.FieldName & "", FDFCheckCharReverse(xField.FieldValue.Item(0)))
                                    End If
                                Else
                                    If xField.FieldValue.Count > 0 Then
                                        If xField.FieldValue.Count = 1 Then
                                            xAcro.SetField(xField.FieldName & "", FDFCheckCharReverse(xField.FieldValue.Item(0) & ""))
                                        ElseIf xField.FieldValue.Count > 0 Then
                                            If (xAcro.GetFieldType(xField.FieldName) = 5 Or xAcro.GetFieldType(xField.FieldName) = 6) _
                                            And xField.FieldValue.Count = xField.DisplayName.ToArray.Length _
                                            And xField.FieldValue.Count >= 1 Then
                                                xAcro.SetListOption(xField.FieldName & "", FDFCheckCharReverse2(xField.FieldValue.ToArray()), FDFCheckCharReverse2(xField.DisplayName.ToArray()))
                                            End If
                                            xAcro.SetField(xField.FieldName & "", FDFCheckCharReverse(xField.FieldValue.Item(0)))
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' No field values: matching DisplayValue and DisplayName lists on a
                            ' list or combo field become export values and labels.
                            If xField.DisplayValue.Count > 0 And xField.DisplayName.Count > 0 Then
                                If xField.DisplayName.Count = xField.DisplayValue.Count Then
                                    If (xAcro.GetFieldType(xField.FieldName) = 5 Or xAcro.GetFieldType(xField.FieldName) = 6) _
                                    And xField.DisplayValue.Count = xField.DisplayName.ToArray.Length _
                                    And xField.DisplayValue.Count >= 1 Then
                                        xAcro.SetListOption(xField.FieldName & "", FDFCheckCharReverse2(xField.DisplayValue.ToArray()), FDFCheckCharReverse2(xField.DisplayName.ToArray()))
                                    End If
                                Else
                                    If xField.FieldValue.Count > 0 Then
                                        If xField.FieldValue.Count = 1 Then
                                            xAcro.SetField(xField.FieldName & "", FDFCheckCharReverse(xField.FieldValue.Item(0) & ""))
                                        ElseIf xField.FieldValue.Count > 0 Then
                                            If (xAcro.GetFieldType(xField.FieldName) = 5 Or xAcro.GetFieldType(xField.FieldName) = 6) _
                                            And xField.FieldValue.Count = xField.DisplayName.ToArray.Length _
                                            And xField.FieldValue.Count >= 1 Then
                                                xAcro.SetListOption(xField.FieldName & "", FDFCheckCharReverse2(xField.FieldValue.ToArray()), FDFCheckCharReverse2(xField.DisplayName.ToArray()))
                                            End If
                                            xAcro.SetField(xField.FieldName & "", FDFCheckCharReverse(xField.FieldValue.Item(0)))
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                Next

            Catch ex As Exception
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            End Try

            Try
                ' Runs after all fields are set, as in the other helper, with its own logging.
                PDF_iTextSharp_SetSubmitButtonURLs(stamper, reader)
            Catch ex As Exception
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            End Try




        Catch x As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, x)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Merges this instance's fields into a PDF given as bytes, using the RemoveUsageRights and
    ''' PreserveUsageRights properties; there is no file-name fallback and an empty array returns
    ''' Nothing.
    ''' </summary>
    Public Function PDFMergeFDF2Buf(PDFForm() As Byte, Optional Flatten As Boolean = False, Optional ownerPassword As String = "") As Byte()

        If PDFForm.Length = 0 Then Return Nothing

        Dim pdf_reader As iTextSharp.text.pdf.PdfReader
        Dim pdf_stamper As iTextSharp.text.pdf.PdfStamper
        Dim fout As MemoryStream

        Dim aOut() As Byte
        If String_IsNullOrEmpty(ownerPassword) Then
            pdf_reader = New iTextSharp.text.pdf.PdfReader(PDFForm)
        Else
            ' Password bytes come from _defaultEncoding, as in the other overloads.
            pdf_reader = New iTextSharp.text.pdf.PdfReader(PDFForm, Me._defaultEncoding.GetBytes(ownerPassword))
        End If

        fout = New IO.MemoryStream

        Try
            If pdf_reader IsNot Nothing AndAlso RemoveUsageRights Then
                pdf_reader.RemoveUsageRights()
            End If

            ' Append mode only when preserving rights and not flattening, so a flatten request
            ' always gets a full rewrite.
            If PreserveUsageRights And Not Flatten Then
                pdf_stamper = New iTextSharp.text.pdf.PdfStamper(pdf_reader, fout, "\"c, True)
                Flatten = False
            Else
                pdf_stamper = New iTextSharp.text.pdf.PdfStamper(pdf_reader, fout)
            End If

            ' Data source is this instance, through the helper without an FDFDoc_Class argument.
            Set_PDF_Fields_Merge(pdf_reader, pdf_stamper)
            pdf_stamper.FormFlattening = Flatten
            pdf_stamper.Writer.CloseStream = False
            pdf_stamper.Close()

            If fout IsNot Nothing Then
                If Flatten Then
                    ' Flattened output goes through RemoveUsageRights_PDF; otherwise the buffer is
                    ' returned as written.
                    aOut = RemoveUsageRights_PDF(GetUsedBytesOnly(fout, True))
                Else
                    aOut = GetUsedBytesOnly(fout, True)
                End If
            Else
                aOut = Nothing
            End If
        Catch x As Exception

            ' Logged as an internal error; the caller receives Nothing.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, x)

            aOut = Nothing
        End Try

        Return aOut
    End Function


    ''' <summary>
    ''' Insert the data from the FDF file to the PDF file
    ''' </summary>
    ''' <param name="PDFFormPath">Full Application path of the PDF file to be merged</param>
    ''' <param name="Flatten">Indicates if the PDF fields will be flatten (noned updatables)</param>
    ''' <returns>Byte array with the new PDF file with the data of the FDF file</returns>
    Public Function PDFMergeFDF2Buf(ByVal PDFFormPath As String, Flatten As Boolean, ownerPassword As String, preserveExtendedRights As Boolean, removeExtendedRights As Boolean) As Byte()

        ' Path variant whose usage-rights handling comes from the preserveExtendedRights and
        ' removeExtendedRights parameters instead of the class properties. Select Case "" matches
        ' when PDFFormPath is empty, and then _FDF(0).FileName is used; if that is also empty the
        ' method returns Nothing.
        Select Case ""
            Case PDFFormPath
                If _FDF(0).FileName = "" Then Return Nothing
                PDFFormPath = _FDF(0).FileName & ""
        End Select
        ' Guards the case where the fallback produced no usable path.
        If PDFFormPath.Length = 0 Then Return Nothing

        Dim pdf_reader As iTextSharp.text.pdf.PdfReader
        Dim pdf_stamper As iTextSharp.text.pdf.PdfStamper
        Dim fout As MemoryStream

        Dim aOut() As Byte
        If String_IsNullOrEmpty(ownerPassword) Then
            ' The reader opens the file by path, so a missing or unreadable file throws here,
            ' before the Try, and reaches the caller.
            pdf_reader = New iTextSharp.text.pdf.PdfReader(PDFFormPath)
        Else
            pdf_reader = New iTextSharp.text.pdf.PdfReader(PDFFormPath, Me._defaultEncoding.GetBytes(ownerPassword))
        End If

        fout = New IO.MemoryStream

        Try
            ' Uses the removeExtendedRights argument; the RemoveUsageRights property has no effect
            ' in this overload.
            If pdf_reader IsNot Nothing AndAlso removeExtendedRights Then
                pdf_reader.RemoveUsageRights()
            End If

            ' Append mode is chosen from preserveExtendedRights, and only when not flattening, so
            ' an existing rights signature can survive an unflattened merge.
            If preserveExtendedRights And Not Flatten Then
                pdf_stamper = New iTextSharp.text.pdf.PdfStamper(pdf_reader, fout, "\"c, True)
                Flatten = False
            Else
                pdf_stamper = New iTextSharp.text.pdf.PdfStamper(pdf_reader, fout)
            End If

            ' Fills fields from this instance, then flattening is set before Close so it applies
            ' when the output is written.
            Set_PDF_Fields_Merge(pdf_reader, pdf_stamper)
            pdf_stamper.FormFlattening = Flatten
            pdf_stamper.Writer.CloseStream = False
            pdf_stamper.Close()

            If fout IsNot Nothing Then
                ' Flattened output passes through RemoveUsageRights_PDF; unflattened output is
                ' copied out as written.
                If Flatten Then
                    aOut = RemoveUsageRights_PDF(GetUsedBytesOnly(fout, True))
                Else
                    aOut = GetUsedBytesOnly(fout, True)
                End If
            Else
                aOut = Nothing
            End If
        Catch x As Exception

            ' Failures after the reader opened are logged; the method then returns Nothing.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, x)

            aOut = Nothing
        End Try

        Return aOut
    End Function

End Class
