' Fills PDF forms with FDF field values, rewrites the submit action of a push button, and joins
' several forms into one document. The result comes back as a byte array or is written to a file.
' Each routine follows the same path: open the source with PdfReader (with the owner password when
' one is given) and optionally strip usage rights. It then wraps the reader in a PdfStamper or
' PdfCopyFields that writes into a MemoryStream or FileStream, applies encryption, field values
' and flattening, closes the writer and collects the bytes. The class-wide RemoveUsageRights and
' PreserveUsageRights settings steer these steps. Failures inside the Try blocks come back as
' Nothing or False, and the merge and concatenate routines also record the exception through
' _FDFErrors.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml.xmp

Partial Public Class FDFDoc_Class
    Implements IDisposable

    '-------------------------------------------------
    '   Merge/Delete-Routines
    '-------------------------------------------------

    Public Function PDFMergeFDF2Buf(ByVal PDFForm() As Byte, ByVal OpenPassword As String, ByVal ModificationPassword As String, ByVal Permissions As Integer, Optional ByVal Flatten As Boolean = False, Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS, Optional ByVal ownerPassword As String = "") As Byte()
        ' Fills the form passed as bytes with this instance's field data and returns the encrypted
        ' result; an empty array returns Nothing. When Flatten is set, the fields become fixed
        ' page content and the finished bytes make one more pass through RemoveUsageRights_PDF.
        If PDFForm.Length = 0 Then Return Nothing
        Dim pdfr As PdfReader
        Dim outputPDFStream As MemoryStream
        Dim resultBuf() As Byte
        ' A supplied owner password is turned into bytes with _defaultEncoding so PdfReader can
        ' open an owner-protected form; a null or empty password opens the form without one.
        If String_IsNullOrEmpty(ownerPassword) Then
            pdfr = New PdfReader(PDFForm)
        Else
            pdfr = New PdfReader(PDFForm, _defaultEncoding.GetBytes(ownerPassword))
        End If
        ' The stamper writes into memory, and the bytes are read out only after the stamper is
        ' closed.
        outputPDFStream = New MemoryStream

        ' Only errors after the reader is opened are caught here; a damaged form or a wrong
        ' password fails in the PdfReader constructor above and reaches the caller as an
        ' exception.
        Try
            ' Usage rights are removed from the reader when the class-wide switch is on. The check
            ' below removes them again, whatever the switch, whenever HasUsageRights_PDF finds
            ' them in the input bytes.
            If pdfr IsNot Nothing AndAlso RemoveUsageRights Then
                pdfr.RemoveUsageRights()
            End If

            'only remove usage rights, if they exists
            If HasUsageRights_PDF(PDFForm) Then pdfr.RemoveUsageRights()

            Dim pdfs As PdfStamper

            ' Both branches build a stamper without append mode, so the whole document is
            ' rewritten into outputPDFStream.
            If PreserveUsageRights And Not Flatten Then
                pdfs = New PdfStamper(pdfr, outputPDFStream)
                Flatten = False
            Else
                pdfs = New PdfStamper(pdfr, outputPDFStream)
            End If

            ' Encryption must be set before Close, because the stamper applies it while writing
            ' the document. OpenPassword becomes the user password needed to open the file,
            ' ModificationPassword the owner password, and Permissions is the bit mask of
            ' operations a user may perform. The enum value is passed as the integer encryption
            ' type.
            pdfs.SetEncryption(CType(EncryptionStrength, Integer), OpenPassword, ModificationPassword, Permissions)
            ' This overload passes no FDF document, so the values come from this instance rather
            ' than from another FDFDoc_Class.
            Set_PDF_Fields_Merge(pdfr, pdfs)
            pdfs.FormFlattening = Flatten
            ' CloseStream = False stops Close from closing outputPDFStream, so its bytes can still
            ' be read after the stamper has finished writing.
            pdfs.Writer.CloseStream = False
            pdfs.Close()
            If outputPDFStream IsNot Nothing Then
                ' Flattened output makes one more pass through RemoveUsageRights_PDF; unflattened
                ' output is returned as the stamper wrote it.
                If Flatten Then
                    resultBuf = RemoveUsageRights_PDF(GetUsedBytesOnly(outputPDFStream, True))
                Else
                    resultBuf = GetUsedBytesOnly(outputPDFStream, True)
                End If
            Else
                resultBuf = Nothing
            End If
        Catch e As Exception
            ' The exception is recorded as an internal error and the caller gets Nothing instead
            ' of an exception.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, e)
            resultBuf = Nothing
        End Try
        Return resultBuf
    End Function

    ''' <summary>
    ''' Fills a form read from disk with the field values of the given FDFDocument, without
    ''' encryption. The form path is PDFFormPath, or FDFDocument.FDFGetFile when PDFFormPath is
    ''' empty. When both are empty, the method returns Nothing.
    ''' </summary>
    Public Function PDFMergeFDF2Buf(ByVal FDFDocument As FDFDoc_Class, Optional ByVal PDFFormPath As String = "", Optional ByVal Flatten As Boolean = False, Optional ByVal ownerPassword As String = "") As Byte()
        Dim pdfr As PdfReader
        Dim outputPDFStream As MemoryStream
        Dim resultBuf() As Byte
        ' Appending "" turns a Nothing argument into an empty string, so the test below treats
        ' Nothing and "" alike.
        Dim filePath As String = PDFFormPath & ""
        If filePath = "" Then
            If FDFDocument.FDFGetFile = "" Then
                Return Nothing
            Else
                filePath = FDFDocument.FDFGetFile & ""
            End If
        End If

        If String_IsNullOrEmpty(ownerPassword) Then
            pdfr = New PdfReader(filePath)
        Else
            pdfr = New PdfReader(filePath, _defaultEncoding.GetBytes(ownerPassword))
        End If
        outputPDFStream = New MemoryStream

        Try
            If pdfr IsNot Nothing AndAlso RemoveUsageRights Then
                pdfr.RemoveUsageRights()
            End If
            Dim pdfs As PdfStamper
            ' When rights are kept and nothing is flattened, the stamper opens in append mode
            ' (last argument True). It writes the changes as an incremental update after the
            ' original bytes, so the existing usage-rights data stays as it was. Otherwise the
            ' whole document is rewritten.
            If PreserveUsageRights And Not Flatten Then
                pdfs = New PdfStamper(pdfr, outputPDFStream, "\"c, True)
                Flatten = False
            Else
                pdfs = New PdfStamper(pdfr, outputPDFStream)
            End If
            ' Here the values to merge come from the FDFDocument argument rather than from this
            ' instance.
            Set_PDF_Fields_Merge(FDFDocument, pdfr, pdfs)
            pdfs.FormFlattening = Flatten
            pdfs.Writer.CloseStream = False
            pdfs.Close()
            If outputPDFStream IsNot Nothing Then
                If Flatten Then
                    resultBuf = RemoveUsageRights_PDF(GetUsedBytesOnly(outputPDFStream, True))
                Else
                    resultBuf = GetUsedBytesOnly(outputPDFStream, True)
                End If
            Else
                resultBuf = Nothing
            End If
        Catch e As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, e)
            resultBuf = Nothing
        End Try
        Return resultBuf
    End Function

    ''' <summary>
    ''' Rewrites the action of the named push button so it submits to submitURL in the chosen
    ''' format, and returns the changed PDF. Returns Nothing when the form cannot be opened, or
    ''' when the form has no push button of that name or replacing it fails.
    ''' </summary>
    Public Function Change_SubmitButtonURL(ByVal formFile As String,
                                           ByVal ownerPassword As String,
                                           ByVal fieldname As String,
                                           ByVal submitURL As String,
                                           ByVal submitDataType As FDFType) As Byte()
        Dim reader As PdfReader
        Dim output As MemoryStream
        ' If the form cannot be opened, for example because of a wrong path or password, the
        ' method returns Nothing at once and records nothing.
        Try
            If String_IsNullOrEmpty(ownerPassword) Then
                reader = New PdfReader(formFile)
            Else
                reader = New PdfReader(formFile, _defaultEncoding.GetBytes(ownerPassword))
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        output = New MemoryStream

        Try
            If reader IsNot Nothing AndAlso RemoveUsageRights Then
                reader.RemoveUsageRights()
            End If
            Dim stamp As PdfStamper

            ' Append mode is chosen only when HasUsageRights_PDF finds rights in the file at
            ' formFile and PreserveUsageRights is on. The check is given the path, not the reader,
            ' so removing rights from the reader just above does not change its answer.
            If HasUsageRights_PDF(formFile) And PreserveUsageRights Then
                stamp = New PdfStamper(reader, output, "\"c, True)
            Else
                stamp = New PdfStamper(reader, output)
            End If
            Dim form As AcroFields = stamp.AcroFields
            Dim fields = form.Fields
            Dim field As PushbuttonField
            Dim field2 As PdfFormField

            Try
                ' Only a push button that exists in the form is changed.
                If form.Fields(fieldname) IsNot Nothing Then
                    ' The button is rebuilt from the existing field, and .Field turns it into a
                    ' form-field dictionary that can take a new action before it replaces the
                    ' original.
                    field = form.GetNewPushbuttonFromField(fieldname)
                    field2 = field.Field
                    ' Each case builds a submit action to submitURL with no list of field names
                    ' (Nothing), so all fields are submitted. PDF sends the whole document and
                    ' xFDF sends XFDF. FDF and any other value send FDF with the flag that also
                    ' includes fields that have no value.
                    Select Case submitDataType
                        Case FDFType.FDF
                            field2.Action = PdfAction.CreateSubmitForm(submitURL, Nothing, PdfAction.SUBMIT_INCLUDE_NO_VALUE_FIELDS)
                        Case FDFType.PDF
                            field2.Action = PdfAction.CreateSubmitForm(submitURL, Nothing, PdfAction.SUBMIT_PDF)
                        Case FDFType.xFDF
                            field2.Action = PdfAction.CreateSubmitForm(submitURL, Nothing, PdfAction.SUBMIT_XFDF)
                        Case Else
                            field2.Action = PdfAction.CreateSubmitForm(submitURL, Nothing, PdfAction.SUBMIT_INCLUDE_NO_VALUE_FIELDS)
                    End Select
                    ' A False result from the replacement returns Nothing at once, before the
                    ' stamper is closed.
                    If Not stamp.AcroFields.ReplacePushbuttonField(fieldname, field2) Then Return Nothing
                    stamp.Writer.CloseStream = False
                    stamp.Close()
                    ' The output is rewound after Close, and GetUsedBytesOnly then builds the
                    ' returned array from it.
                    If output.CanSeek Then output.Position = 0
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
            Return GetUsedBytesOnly(output, True)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same steps as the path overload, but the form arrives as bytes, and HasUsageRights_PDF
    ''' checks the same array.
    ''' </summary>
    Public Function Change_SubmitButtonURL(ByVal formFile() As Byte,
                                   ByVal ownerPassword As String,
                                   ByVal fieldname As String,
                                   ByVal submitURL As String,
                                   ByVal submitDataType As FDFType) As Byte()
        Dim reader As PdfReader
        Dim output As MemoryStream
        Try
            If String_IsNullOrEmpty(ownerPassword) Then
                reader = New PdfReader(formFile)
            Else
                reader = New PdfReader(formFile, _defaultEncoding.GetBytes(ownerPassword))
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        output = New MemoryStream

        Try
            If reader IsNot Nothing AndAlso RemoveUsageRights Then
                reader.RemoveUsageRights()
            End If
            Dim stamp As PdfStamper
            If HasUsageRights_PDF(formFile) And PreserveUsageRights Then
                stamp = New PdfStamper(reader, output, "\"c, True)
            Else
                stamp = New PdfStamper(reader, output)
            End If
            Dim form As AcroFields = stamp.AcroFields
            Dim fields = form.Fields
            Dim field As PushbuttonField
            Dim field2 As PdfFormField
            Try
                If form.Fields(fieldname) IsNot Nothing Then
                    field = form.GetNewPushbuttonFromField(fieldname)
                    field2 = field.Field
                    Select Case submitDataType
                        Case FDFType.FDF
                            field2.Action = PdfAction.CreateSubmitForm(submitURL, Nothing, PdfAction.SUBMIT_INCLUDE_NO_VALUE_FIELDS)
                        Case FDFType.PDF
                            field2.Action = PdfAction.CreateSubmitForm(submitURL, Nothing, PdfAction.SUBMIT_PDF)
                        Case FDFType.xFDF
                            field2.Action = PdfAction.CreateSubmitForm(submitURL, Nothing, PdfAction.SUBMIT_XFDF)
                        Case Else
                            field2.Action = PdfAction.CreateSubmitForm(submitURL, Nothing, PdfAction.SUBMIT_INCLUDE_NO_VALUE_FIELDS)
                    End Select
                    If Not stamp.AcroFields.ReplacePushbuttonField(fieldname, field2) Then Return Nothing
                    stamp.Writer.CloseStream = False
                    stamp.Close()
                    If output.CanSeek Then output.Position = 0
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
            Return GetUsedBytesOnly(output, True)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Stream overload of the same routine; the caller's stream is read as the form and is not
    ''' closed here.
    ''' </summary>
    Public Function Change_SubmitButtonURL(ByVal formFile As Stream,
                                   ByVal ownerPassword As String,
                                   ByVal fieldname As String,
                                   ByVal submitURL As String,
                                   ByVal submitDataType As FDFType) As Byte()
        ' The stream is rewound first so PdfReader parses the form from its start, even if the
        ' caller has already read from it or written to it.
        If formFile.CanSeek Then formFile.Position = 0
        Dim reader As PdfReader
        Dim output As MemoryStream

        Try
            If String_IsNullOrEmpty(ownerPassword) Then
                reader = New PdfReader(formFile)
            Else
                reader = New PdfReader(formFile, _defaultEncoding.GetBytes(ownerPassword))
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        output = New MemoryStream

        Try
            If reader IsNot Nothing AndAlso RemoveUsageRights Then
                reader.RemoveUsageRights()
            End If
            Dim stamp As PdfStamper
            If HasUsageRights_PDF(formFile) And PreserveUsageRights Then
                stamp = New PdfStamper(reader, output, "\"c, True)
            Else
                stamp = New PdfStamper(reader, output)
            End If
            Dim form As AcroFields = stamp.AcroFields
            Dim fields = form.Fields
            Dim field As PushbuttonField
            Dim field2 As PdfFormField
            Try
                If form.Fields(fieldname) IsNot Nothing Then
                    field = form.GetNewPushbuttonFromField(fieldname)
                    field2 = field.Field
                    Select Case submitDataType
                        Case FDFType.FDF
                            field2.Action = PdfAction.CreateSubmitForm(submitURL, Nothing, PdfAction.SUBMIT_INCLUDE_NO_VALUE_FIELDS)
                        Case FDFType.PDF
                            field2.Action = PdfAction.CreateSubmitForm(submitURL, Nothing, PdfAction.SUBMIT_PDF)
                        Case FDFType.xFDF
                            field2.Action = PdfAction.CreateSubmitForm(submitURL, Nothing, PdfAction.SUBMIT_XFDF)
                        Case Else
                            field2.Action = PdfAction.CreateSubmitForm(submitURL, Nothing, PdfAction.SUBMIT_INCLUDE_NO_VALUE_FIELDS)
                    End Select
                    If Not stamp.AcroFields.ReplacePushbuttonField(fieldname, field2) Then Return Nothing
                    stamp.Writer.CloseStream = False
                    stamp.Close()
                    stamp.Writer.CloseStream = False
                    stamp.Close()
                    If output.CanSeek Then output.Position = 0
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
            Return GetUsedBytesOnly(output, True)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Combines the two earlier merge paths. The form comes from PDFFormPath or
    ''' FDFDocument.FDFGetFile, the values come from FDFDocument, and the result is encrypted with
    ''' the given passwords, permissions and strength. Flattened output also passes through
    ''' RemoveUsageRights_PDF.
    ''' </summary>
    Public Function PDFMergeFDF2Buf(ByVal FDFDocument As FDFDoc_Class,
                                    ByVal OpenPassword As String,
                                    ByVal ModificationPassword As String,
                                    ByVal Permissions As Integer,
                                    Optional ByVal PDFFormPath As String = "",
                                    Optional ByVal Flatten As Boolean = False,
                                    Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS,
                                    Optional ByVal ownerPassword As String = "") As Byte()
        Dim pdfr As PdfReader
        Dim outputPDFStream As MemoryStream
        Dim resultBuf() As Byte
        ' No "" is appended here, but Visual Basic's string equality treats Nothing as equal to
        ' "", so a Nothing path still falls through to FDFGetFile.
        Dim filePath As String = PDFFormPath
        If filePath = "" Then
            If FDFDocument.FDFGetFile = "" Then
                Return Nothing
            Else
                filePath = FDFDocument.FDFGetFile & ""
            End If
        End If

        If String_IsNullOrEmpty(ownerPassword) Then
            pdfr = New PdfReader(filePath)
        Else
            pdfr = New PdfReader(filePath, _defaultEncoding.GetBytes(ownerPassword))
        End If

        outputPDFStream = New MemoryStream

        ' This removal runs before the Try, so an exception from the check or the removal reaches
        ' the caller and is not recorded in _FDFErrors.
        If HasUsageRights_PDF(filePath) Then
            pdfr.RemoveUsageRights()
        End If
        Try
            If pdfr IsNot Nothing AndAlso RemoveUsageRights Then
                pdfr.RemoveUsageRights()
            End If
            Dim pdfs As PdfStamper

            ' Neither branch opens the stamper in append mode, so the whole document is rewritten
            ' with the new encryption.
            If PreserveUsageRights And Not Flatten Then
                pdfs = New PdfStamper(pdfr, outputPDFStream)
                Flatten = False
            Else
                pdfs = New PdfStamper(pdfr, outputPDFStream)
            End If
            pdfs.SetEncryption(CType(EncryptionStrength, Integer), OpenPassword, ModificationPassword, Permissions)

            ' The FDFDocument argument supplies the values; SetEncryption above must come before
            ' Close, and the merge runs in between.
            Set_PDF_Fields_Merge(FDFDocument, pdfr, pdfs)
            pdfs.FormFlattening = Flatten
            pdfs.Writer.CloseStream = False
            pdfs.Close()
            If outputPDFStream IsNot Nothing Then
                If Flatten Then
                    resultBuf = RemoveUsageRights_PDF(GetUsedBytesOnly(outputPDFStream, True))
                Else
                    resultBuf = GetUsedBytesOnly(outputPDFStream, True)
                End If
            Else
                resultBuf = Nothing
            End If
        Catch e As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, e)
            resultBuf = Nothing
        End Try
        Return resultBuf
    End Function

    ''' <summary>
    ''' Writes the merged, encrypted form straight to newPDFFile and returns True when the stamper
    ''' and file close without error. The form path falls back to the file name of the first _FDF
    ''' entry, and the values come from this instance.
    ''' </summary>
    Private Function PDFMergeFDF2File_PwProtected(ByVal newPDFFile As String,
                                 ByVal OpenPassword As String,
                                 ByVal ModificationPassword As String,
                                 ByVal oldModificationPassword As String,
                                 ByVal Permissions As Integer,
                                 Optional ByVal PDFFormPath As String = "",
                                 Optional ByVal Flatten As Boolean = False,
                                 Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS,
                                 Optional ByVal ownerPassword As String = "") As Boolean
        Dim pdfr As PdfReader
        Dim outputPDFStream As MemoryStream
        Dim filePath As String = PDFFormPath

        If filePath = "" Then
            ' _FDF(0) is the first FDF entry held by this instance; when PDFFormPath is empty, its
            ' FileName becomes the form path, and an empty name ends the call with False.
            If _FDF(0).FileName = "" Then
                Return False
            Else
                filePath = _FDF(0).FileName & ""
            End If
        End If
        Dim newPDFFilename = newPDFFile
        If String_IsNullOrEmpty(ownerPassword) Then
            pdfr = New PdfReader(filePath)
        Else
            pdfr = New PdfReader(filePath, _defaultEncoding.GetBytes(ownerPassword))
        End If
        outputPDFStream = New MemoryStream

        Try
            If pdfr IsNot Nothing AndAlso RemoveUsageRights Then
                pdfr.RemoveUsageRights()
            End If
            ' FileMode.Create overwrites any file already at newPDFFile, and FileShare.None keeps
            ' other openers out while it is written.
            Dim outFileStream As New FileStream(newPDFFile, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
            Dim pdfs As PdfStamper
            If PreserveUsageRights And Not Flatten Then
                pdfs = New PdfStamper(pdfr, outFileStream)
                Flatten = False
            Else
                pdfs = New PdfStamper(pdfr, outFileStream)
            End If
            pdfs.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)

            Set_PDF_Fields_Merge(pdfr, pdfs)
            pdfs.FormFlattening = Flatten
            ' With CloseStream False the stamper leaves outFileStream open, so the file stream is
            ' closed and disposed explicitly afterwards.
            pdfs.Writer.CloseStream = False
            pdfs.Close()
            pdfs = Nothing
            outFileStream.Close()
            outFileStream.Dispose()
            Return True
        Catch e As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, e)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Public version of the file merge: same path fallback, encryption and field merge. It also
    ''' strips usage rights whenever the form file carries them, before the RemoveUsageRights switch
    ''' is checked.
    ''' </summary>
    Public Function PDFMergeFDF2File(ByVal newPDFFile As String,
                                     ByVal OpenPassword As String,
                                     ByVal ModificationPassword As String,
                                     ByVal Permissions As Integer,
                                     Optional ByVal PDFFormPath As String = "",
                                     Optional ByVal Flatten As Boolean = False,
                                     Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS,
                                     Optional ByVal ownerPassword As String = "") As Boolean
        Dim pdfr As PdfReader
        Dim outputPDFStream As MemoryStream
        Dim filePath As String = PDFFormPath
        If filePath = "" Then
            If _FDF(0).FileName = "" Then
                Return False
            Else
                filePath = _FDF(0).FileName & ""
            End If
        End If
        Dim newPDFFilename = newPDFFile

        If String_IsNullOrEmpty(ownerPassword) Then
            pdfr = New PdfReader(filePath)
        Else
            pdfr = New PdfReader(filePath, _defaultEncoding.GetBytes(ownerPassword))
        End If
        outputPDFStream = New MemoryStream

        Try
            ' This check runs inside the Try, so a failure here is recorded in _FDFErrors and
            ' returns False.
            If HasUsageRights_PDF(filePath) Then
                pdfr.RemoveUsageRights()
            End If
            If pdfr IsNot Nothing AndAlso RemoveUsageRights Then
                pdfr.RemoveUsageRights()
            End If
            ' The target file is created or overwritten only after the reader has opened the form,
            ' so a bad form path leaves newPDFFile untouched.
            Dim outFileStream As New FileStream(newPDFFile, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
            Dim pdfs As PdfStamper

            If PreserveUsageRights And Not Flatten Then
                pdfs = New PdfStamper(pdfr, outFileStream)
                Flatten = False
            Else
                pdfs = New PdfStamper(pdfr, outFileStream)
            End If
            pdfs.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)

            Set_PDF_Fields_Merge(pdfr, pdfs)
            pdfs.FormFlattening = Flatten
            pdfs.Writer.CloseStream = False
            pdfs.Close()
            pdfs = Nothing
            outFileStream.Close()
            outFileStream.Dispose()
            Return True
        Catch e As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, e)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Joins the forms named in FileNames into one file in two passes. PdfCopyFields first appends
    ''' each form's pages and fields into cpyStream. A PdfStamper then reopens that result to apply
    ''' encryption and optional flattening to the combined document. Finally the bytes are written
    ''' to newPDFFile. Returns True on success and False when the second pass or the write fails.
    ''' </summary>
    Public Function PDFConcatenateForms2File(ByVal FileNames() As String,
                                            ByVal newPDFFile As String,
                                            ByVal OpenPassword As String,
                                            ByVal ModificationPassword As String,
                                            ByVal Permissions As Integer,
                                            Optional ByVal Flatten As Boolean = False,
                                            Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS) As Boolean
        Dim copy As PdfCopyFields
        Dim cpyStream As MemoryStream
        Dim newPDFFilename = newPDFFile
        cpyStream = New MemoryStream

        ' When rights are kept and nothing is flattened, the copier is built with the overload
        ' that also takes a character argument; otherwise the plain constructor is used.
        If PreserveUsageRights And Not Flatten Then
            copy = New PdfCopyFields(cpyStream, "\"c)
        Else
            copy = New PdfCopyFields(cpyStream)
        End If
        Try
            Dim r As PdfReader
            ' Null or empty names are skipped and the rest are added in array order, so the pages
            ' of the result follow FileNames; for example, {"a.pdf", "", "b.pdf"} yields a's pages
            ' followed by b's.
            For Each f As String In FileNames
                If f IsNot Nothing AndAlso f.Length > 0 Then
                    r = New PdfReader(f)
                    If r IsNot Nothing AndAlso RemoveUsageRights Then
                        r.RemoveUsageRights()
                    End If
                    If r IsNot Nothing Then
                        copy.AddDocument(r)
                    End If
                End If
            Next
            ' CloseStream False keeps cpyStream open after Close so the second pass can read the
            ' combined document.
            copy.Writer.CloseStream = False
            copy.Close()
        Catch e As Exception
            ' A failure while copying is recorded, and the method still continues with the second
            ' pass over whatever cpyStream holds.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, e)
        End Try

        Dim outputPDFStream As MemoryStream = New MemoryStream
        Dim PdfStamperIN As PdfStamper
        If (cpyStream.CanSeek) Then cpyStream.Position = 0
        ' The second reader parses the combined document from cpyStream's backing array.
        Dim pdfr As PdfReader = New PdfReader(cpyStream.GetBuffer)
        PdfStamperIN = New PdfStamper(pdfr, outputPDFStream)
        Try
            ' Encryption and flattening are applied once, to the combined document, so every input
            ' ends up under the same passwords and permissions.
            PdfStamperIN.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)
            PdfStamperIN.Writer.CloseStream = False
            PdfStamperIN.FormFlattening = Flatten
            PdfStamperIN.Close()
        Catch pdfe As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, pdfe)
            Return False
        End Try

        Try
            Dim data() As Byte = GetUsedBytesOnly(outputPDFStream, False)
            ' File.WriteAllBytes creates or overwrites newPDFFile with the whole output in one
            ' step.
            System.IO.File.WriteAllBytes(newPDFFile, data)
            outputPDFStream.Close()
            outputPDFStream.Dispose()
            cpyStream.Close()
            cpyStream.Dispose()
            Return True
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Memory version of the concatenation: the same two passes, returning the bytes instead of
    ''' writing a file. It returns Nothing when adding the forms, encrypting or reading out the
    ''' result fails.
    ''' </summary>
    Public Function PDFConcatenateForms2Buf(ByVal FileNames() As String,
                                               ByVal OpenPassword As String,
                                               ByVal ModificationPassword As String,
                                               ByVal Permissions As Integer,
                                               Optional ByVal Flatten As Boolean = False,
                                               Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS) As Byte()
        Dim copy As PdfCopyFields
        Dim cpyStream As New MemoryStream
        ' This copier always uses the plain constructor; PreserveUsageRights is not consulted
        ' here.
        copy = New PdfCopyFields(cpyStream)
        Try
            Dim r As PdfReader
            For Each filepath As String In FileNames
                If filepath IsNot Nothing AndAlso filepath.Length > 0 Then
                    r = New PdfReader(filepath)
                    ' Rights are stripped from each input when the RemoveUsageRights switch is on
                    ' or when the result will be flattened.
                    If (r IsNot Nothing) AndAlso (RemoveUsageRights Or Flatten) Then
                        r.RemoveUsageRights()
                    End If
                    If r IsNot Nothing Then
                        copy.AddDocument(r)
                    End If
                End If
            Next
            copy.Writer.CloseStream = False
        Catch e As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, e)
            Return Nothing
        End Try
        Try
            ' Close runs in its own Try, so a failure while finishing the copy is recorded without
            ' ending the method, and the second pass reads what cpyStream holds.
            copy.Close()
        Catch e As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, e)
        End Try

        ' The copy stream is rewound so the second PdfReader starts at the beginning of the
        ' combined document.
        If (cpyStream.CanSeek) Then cpyStream.Position = 0

        Dim pdfr As PdfReader
        pdfr = New PdfReader(cpyStream)

        Dim outputPDFStream As New MemoryStream
        Dim pdfs As PdfStamper
        pdfs = New PdfStamper(pdfr, outputPDFStream)
        Try
            ' As in the merge routines, SetEncryption and FormFlattening must be set before Close,
            ' which writes the encrypted, optionally flattened document into outputPDFStream.
            pdfs.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)
            pdfs.FormFlattening = Flatten
            pdfs.Writer.CloseStream = False
            pdfs.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try
        Try
            If outputPDFStream IsNot Nothing Then
                ' As in the merge routines, flattened output makes one more pass through
                ' RemoveUsageRights_PDF before it is returned.
                If Flatten Then
                    Return RemoveUsageRights_PDF(GetUsedBytesOnly(outputPDFStream, True))
                Else
                    Return GetUsedBytesOnly(outputPDFStream, True)
                End If
            Else
                Return Nothing
            End If

        Catch e As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, e)
            Return Nothing
        End Try
    End Function

End Class
