Imports System
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Web
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports System.Security
Imports iTextSharp.text
Imports iTextSharp.text.pdf


Partial Public Class FDFDoc_Class
    Implements IDisposable

#Region "Members"

#End Region

#Region "Methods"

    ''' <summary>Concatenates the FDF file data to their PDF forms files applying the partial (specific to each FDF) form 
    ''' data imports. The method will create output new PDF in the new PDF file path.</summary>
    ''' <param name="FileNames">An array of string containing paths to PDF files</param>
    ''' <param name="newPDFFile">The new concatenated PDF file path</param>
    ''' <returns>True if no errors occured, False if any error is found. If false the caller should check the property FDFErrors.</returns>
    ''' <remarks></remarks>
    Public Function PDFConcatenateForms2File(ByVal FileNames() As String, ByVal newPDFFile As String) As Boolean
        ' The combined document is built in memory first, and newPDFFile is written only after
        ' copying has finished.
        Dim newPDFFileName As String = newPDFFile
        Dim Result As Boolean
        Dim pdfReader As PdfReader = Nothing
        Dim openStream As New MemoryStream
        Dim pdfCopyFields As PdfCopyFields
        ' PreserveUsageRights only selects the constructor overload that also takes a character.
        ' The byte array overload and the Buf overloads always use the one-argument constructor.
        If Me.PreserveUsageRights Then
            pdfCopyFields = New PdfCopyFields(openStream, "\"c)
        Else
            pdfCopyFields = New PdfCopyFields(openStream)
        End If
        Try
            For Each PdfFile As String In FileNames
                ' Nothing and empty entries are skipped without an error, so the output can hold
                ' fewer documents than FileNames has entries. A path that cannot be read throws
                ' from the PdfReader constructor and ends the whole loop.
                If PdfFile Is Nothing Then Continue For
                If PdfFile.Length = 0 Then Continue For
                pdfReader = New PdfReader(PdfFile)
                If pdfReader Is Nothing Then Continue For
                ' Usage rights are removed from each source reader before it is added, so the copy
                ' is taken from the stripped reader.
                If Me.RemoveUsageRights Then pdfReader.RemoveUsageRights()
                If pdfReader IsNot Nothing Then
                    pdfCopyFields.AddDocument(pdfReader)
                End If
            Next
            ' CloseStream is set to False before Close, so closing the copier leaves openStream
            ' open. GetUsedBytesOnly still has to read its buffer after the copier is closed.
            pdfCopyFields.Writer.CloseStream = False
            pdfCopyFields.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return False
        End Try
        If openStream.CanSeek Then openStream.Position = 0
        pdfReader = New PdfReader(openStream.GetBuffer)
        Try
            If openStream.CanSeek Then openStream.Position = 0
            ' False leaves the stream open here. It is closed on the next lines, only after
            ' newPDFFile has been written.
            Dim bUsedBytes As Byte() = GetUsedBytesOnly(openStream, False)
            File.WriteAllBytes(newPDFFile, bUsedBytes)
            openStream.Close()
            openStream.Dispose()
            Result = True
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Result = False
        End Try

        Return Result
    End Function

    ''' <summary>Concatenates the FDF file data to their PDF forms files applying the partial (specific to each FDF) form 
    ''' data imports. The method will create output new PDF in the new PDF file path.</summary>
    ''' <param name="PDFFiles">An array of Byte() containing PDF files buffers</param>
    ''' <param name="newPDFFile">The new concatenated PDF file path</param>
    ''' <returns>True if no errors occured, False if any error is found. If false the caller should check the property FDFErrors.</returns>
    ''' <remarks></remarks>
    Public Function PDFConcatenateForms2File(ByVal PDFFiles As Byte()(), ByVal newPDFFile As String) As Boolean
        ' Same flow as the path overload, but the sources are buffers already loaded by the
        ' caller. Each reader is closed as soon as its document has been added.
        Dim newPDFFileName As String = newPDFFile
        Dim pdfReader As PdfReader = Nothing
        Dim openStream As New MemoryStream
        Dim pdfCopyFields As PdfCopyFields
        Dim b2b() As Byte
        Dim Result As Boolean
        Try
            ' This overload does not consult PreserveUsageRights.
            pdfCopyFields = New PdfCopyFields(openStream)
            For Each b1b() As Byte In PDFFiles
                If b1b Is Nothing Then Continue For
                If b1b.Length = 0 Then Continue For
                ' A buffer that is not a readable PDF throws here. The outer catch records it and
                ' returns False without writing newPDFFile.
                pdfReader = New PdfReader(b1b)
                If pdfReader Is Nothing Then Continue For
                If Me.RemoveUsageRights Then pdfReader.RemoveUsageRights()
                If pdfReader IsNot Nothing Then
                    pdfCopyFields.AddDocument(pdfReader)
                End If
                ' An error while closing a source reader is ignored and does not stop the loop.
                Try
                    pdfReader.Close()
                Catch ex As Exception
                End Try
            Next


            ' Close runs in its own Try, so a failure while writing the combined document returns
            ' False at once and newPDFFile is not written.
            Try
                pdfCopyFields.Writer.CloseStream = False
                pdfCopyFields.Close()
                If openStream.CanSeek Then openStream.Position = 0
            Catch ex As Exception
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
                Return False
            End Try
            If openStream.CanSeek Then openStream.Position = 0
            b2b = GetUsedBytesOnly(openStream, False)
            File.WriteAllBytes(newPDFFile, b2b)
            openStream.Close()
            openStream.Dispose()
            openStream = Nothing
            Result = True
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Result = False
        End Try
        Return Result
    End Function

    ''' <summary>Retrieves the concatenated PDF file buffer after applying data from FDF files in the PDF form or forms. The form or forms
    ''' will remain intact.</summary>
    ''' <param name="FileNames">An array of string containing paths to PDF files. The path should be a full path (mandatory).</param>
    ''' <returns>On successful the method returns a Byte() containing the buffer of the new concatenated file, on failure it will return Nothing. 
    ''' You can check the errors in the property FDFErrors.</returns>
    ''' <remarks>
    ''' </remarks>
    Public Function PDFConcatenateForms2Buf(ByVal FileNames() As String) As Byte()
        Dim openStream As New MemoryStream
        ' The copier is built outside any Try, so a failure in its constructor reaches the caller
        ' as an exception rather than as an entry in FDFErrors.
        Dim pdfCopyFields As New PdfCopyFields(openStream)
        Dim b1b As Byte()
        Try
            For Each PdfFile As String In FileNames
                If PdfFile Is Nothing Then Continue For
                If PdfFile.Length = 0 Then Continue For
                Dim pdfReader As New PdfReader(PdfFile)
                If pdfReader Is Nothing Then Continue For
                If Me.RemoveUsageRights Then pdfReader.RemoveUsageRights()
                If pdfReader IsNot Nothing Then
                    pdfCopyFields.AddDocument(pdfReader)
                End If
            Next
            pdfCopyFields.Writer.CloseStream = False
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try

        ' Close is in a separate Try. Its failure is recorded and Nothing is returned, since the
        ' bytes gathered so far are no complete document.
        Try
            pdfCopyFields.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try

        Try
            If openStream IsNot Nothing Then
                ' True makes GetUsedBytesOnly close and dispose openStream, so nothing may use the
                ' stream after this call.
                b1b = GetUsedBytesOnly(openStream, True)
            Else
                Return Nothing
            End If
        Catch e As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, e)
            Return Nothing
        End Try

        Return b1b
    End Function

    ''' <summary>Retrieves the concatenated PDF file buffer after applying data from FDF files in the PDF form or forms. The form or forms
    ''' will remain intact in an preloaded array of PDF files buffers in the order the PDF forms should be concatenated.</summary>
    ''' <param name="PDFFiles">An array of Byte(). The path should be a full path (mandatory).</param>
    ''' <returns>On successful the method returns a Byte() containing the buffer of the new concatenated file, on failure it will return Nothing. 
    ''' You can check the errors in the property FDFErrors.</returns>
    ''' <remarks></remarks>
    Public Function PDFConcatenateForms2Buf(ByVal PDFFiles As Byte()()) As Byte()
        Dim openStream As New MemoryStream
        Dim pdfCopyFields As New PdfCopyFields(openStream)
        Dim b2b As Byte()

        Try
            For Each b1b As Byte() In PDFFiles
                If b1b Is Nothing Then Continue For
                If b1b.Length = 0 Then Continue For
                Dim pdfReader As New PdfReader(b1b)
                If pdfReader Is Nothing Then Continue For
                If Me.RemoveUsageRights Then pdfReader.RemoveUsageRights()
                If pdfReader IsNot Nothing Then
                    pdfCopyFields.AddDocument(pdfReader)
                End If
            Next
            pdfCopyFields.Writer.CloseStream = False
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try

        Try
            ' As in the path overload, a failure in Close is recorded and Nothing is returned.
            pdfCopyFields.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try

        Try
            If openStream IsNot Nothing Then
                b2b = GetUsedBytesOnly(openStream, True)
            Else
                Return Nothing
            End If
        Catch e As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, e)
            Return Nothing
        End Try

        Return b2b
    End Function

    ''' <summary>Removes the End Of File buffer null value Bytes</summary>
    ''' <param name="m"></param>
    ''' <param name="closeStream"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetUsedBytesOnly(ByRef m As System.IO.MemoryStream, Optional closeStream As Boolean = False) As Byte()
        If m.CanSeek Then m.Position = 0
        ' ToArray copies the Length bytes written, not the spare capacity past them, so zero
        ' bytes the data itself ends with are kept. The returned array is a separate copy.
        Dim usedByteArr() As Byte = m.ToArray()
        ' When closeStream is True the stream is closed and disposed here, so a caller passing
        ' True must not use m afterwards. The returned array stays valid because it was copied
        ' above.
        If closeStream Then
            m.Close()
            m.Dispose()
        End If

        Return usedByteArr
    End Function

    ''' <summary>Removes the End Of File buffer null value Bytes from the Byte() loaded array</summary>
    ''' <param name="b"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUsedBytesOnly(ByRef b As Byte()) As Byte()
        ' An array carries no written length, so the trailing zero bytes are trimmed by content.
        ' Although b is passed ByRef, it is neither reassigned nor modified, because ReDim below
        ' only rebinds tmpByteArr.
        Dim tmpByteArr() As Byte = b
        Dim I As Integer = 0
        I = tmpByteArr.Length - 1
        Do While I >= 1
            If tmpByteArr(I) <> 0 Then
                Exit Do
            End If
            I -= 1
        Loop
        ' I is the index of the last non-zero byte, which is kept.
        Dim usedByteArr(I) As Byte
        Array.Copy(tmpByteArr, usedByteArr, I + 1)
        ReDim tmpByteArr(0)
        tmpByteArr = Nothing

        Return usedByteArr
    End Function

    ''' <summary>Concatenates the FDF file data to their PDF forms files applying the partial (specific to each FDF) form 
    ''' data imports. The method will create output new PDF in the new PDF file path. This method should be used when 
    ''' after merging the FDF data more than one FDF file should be applied to their PDF forms</summary>
    ''' <param name="FDFDocs">An array of FDFDoc_Class Each element should have a FDFGetFile property that should contain 
    ''' the full path to the FDF files.</param>
    ''' <param name="newPDFFile">The new concatenated PDF file path.</param>
    ''' <param name="Flatten">A Boolean value that when True will flatten the PDF form.</param>
    ''' <returns>True if no errors occured, False if any error is found. If false the caller should check the property FDFErrors.</returns>
    ''' <remarks></remarks>
    Public Function PDFMergeFDFConcatenateForms2File(ByVal FDFDocs() As FDFDoc_Class, ByVal newPDFFile As String, Optional ByVal Flatten As Boolean = False) As Boolean
        ' FileMode.Create creates or truncates newPDFFile before any document is processed. If a
        ' later step fails, an empty or partial file is left at that path. FileShare.Write lets
        ' other writers open the file while this method holds it.
        Dim f As New IO.FileStream(newPDFFile, FileMode.Create, IO.FileAccess.Write, FileShare.Write)
        Dim pdfCopyFields As New PdfCopyFields(f)
        Dim pdfReader As PdfReader
        Dim I As Integer
        Try
            I = 0
            For Each FDFDoc As FDFDoc_Class In FDFDocs
                If FDFDoc.FDFGetFile IsNot Nothing AndAlso FDFDocs(I).FDFGetFile.Length > 0 Then
                    Dim openStream As New MemoryStream
                    Dim b() As Byte = PDFMergeFDF2Buf(FDFDocs(I), FDFDocs(I).FDFGetFile, Flatten, "")
                    openStream.Write(b, 0, b.Length)
                    ' ToArray copies only the bytes written, up to Length, not the spare capacity
                    ' that GetBuffer would expose.
                    pdfReader = New PdfReader(openStream.ToArray)
                    pdfCopyFields.AddDocument(pdfReader)
                End If
                I += 1
            Next
            ' CloseStream False keeps f open past pdfCopyFields.Close, so this method closes the
            ' file itself below.
            pdfCopyFields.Writer.CloseStream = False
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            ' On a failure while adding documents, the copier is never closed. Only the file
            ' handle is released, and False comes back.
            f.Close()
            Return False
        End Try
        Try
            pdfCopyFields.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            f.Close()
            Return False
        End Try
        Try
            If f IsNot Nothing Then
                f.Close()
                Return True
            Else
                Return False
            End If
        Catch e As System.Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: " & e.Message, "FDFDoc.PDFMergeFDFConcatenateForms2File", 2)
            f.Close()
            Return False
        End Try
    End Function

    ''' <summary>Concatenates the XDP file data to their PDF forms files applying the partial (specific to each XDP) form 
    ''' data imports. The method will create output new PDF in the new PDF file path. This method should be used when 
    ''' after merging the XDP data more than one XDP file should be applied to their PDF forms</summary>
    ''' <param name="FDFDocs">An array of FDFDoc_Class. Each element should have a XDPGetFile property that should contain 
    ''' the full path to the XDP files.</param>
    ''' <param name="newPDFFile">The new concatenated PDF file path.</param>
    ''' <param name="Flatten">A Boolean value that when True will flatten the PDF form.</param>
    ''' <returns>True if no errors occured, False if any error is found. If false the caller should check the property FDFErrors.</returns>
    ''' <remarks></remarks>
    Public Function PDFMergeXDPConcatenateForms2File(ByVal FDFDocs() As FDFDoc_Class, ByVal newPDFFile As String, Optional ByVal Flatten As Boolean = False) As Boolean
        Dim f As New IO.FileStream(newPDFFile, FileMode.Create, IO.FileAccess.Write, FileShare.Write)
        Dim PdfCopyFields As New PdfCopyFields(f)
        Dim PdfReader As PdfReader
        Dim I As Integer = 0
        Try
            For Each FDFDoc As FDFDoc_Class In FDFDocs
                If FDFDoc.FDFGetFile IsNot Nothing AndAlso FDFDocs(I).FDFGetFile.Length > 0 Then
                    Dim openStream As New MemoryStream
                    Dim b() As Byte = PDFMergeXDP2Buf(FDFDocs(I), FDFDocs(I).FDFGetFile, Flatten, "")
                    openStream.Write(b, 0, b.Length)
                    If openStream.CanSeek Then openStream.Position = 0
                    PdfReader = New PdfReader(openStream.ToArray)
                    PdfCopyFields.AddDocument(PdfReader)
                End If
                I += 1
            Next
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            f.Close()
            Return False
        End Try
        Try
            ' CloseStream is left at its default here, so Close on the copier also closes f. The
            ' Close and Dispose below then act on a stream that is already closed, which
            ' FileStream allows.
            PdfCopyFields.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            f.Close()
            Return False
        End Try
        Try
            If f IsNot Nothing Then
                f.Close()
                f.Dispose()
                Return True
            Else
                Return False
            End If
        Catch e As System.Exception
            PdfCopyFields.Writer.CloseStream = False
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, e)
            f.Close()
            Return False
        End Try
    End Function

    ''' <summary>This method should be used when more than one FDF file should be applied to the PDF forms. The method imports 
    ''' FDF data in PDF forms, concatenates the PDF form files and saves the new concatenated PDF file in the new PDF file 
    ''' path.</summary>
    ''' <param name="PDFFileNames">A string() array containing the full paths to the PDF files. The array should contain exactly 
    ''' as many elements as the number of FDF files, each element containing the full path to the PDF file to which the corresponding 
    ''' (same index in the arrays) FDF file will be imported. The concatenation will be done in the order of the arrays elements math.</param>
    ''' <param name="FDFDocs">A FDFDoc_Class containing loaded FDF documents with their FDF files names. Each FDFDoc_Class should be 
    ''' loaded with FDFLoadFromFile(path). (See member description above the method on the parameter PDFFileNames)</param>
    ''' <param name="newPDFFile">The new concatenated PDF file path.</param>
    ''' <param name="Flatten">A Boolean value that when True will flatten the PDF form.</param>
    ''' <returns>True if no errors occured, False if any error is found. If false the caller should check the property FDFErrors.</returns>
    ''' <remarks>In order for this method to work, the PDFFileNames and FDFDocs arrays should correspond.
    ''' If there is an absence of a PDF file for a given FDFDoc_Class the corresponding element in the PDFFileNames string() repeated
    ''' array should contain "".
    ''' If there is a PDF file, then the FDFDocs element should be Nothing. This is a possible options, however if when the
    ''' operation is completed and the number of generated PDF forms files is less or more than the FDF files an error for
    ''' missmatch will be raised.
    ''' In all other cases if the first array contains PDF file names and the second array the FDFDoc_Class loaded with the 
    ''' FDF files names, then it is assumed that the operation will result in a concatenated PDF that contains specific FDF
    ''' data applied to an existing PDF file.</remarks>
    Public Function PDFMergeFDFConcatenateForms2File(ByVal PDFFileNames() As String, ByVal FDFDocs() As FDFDoc_Class, ByVal newPDFFile As String, Optional ByVal Flatten As Boolean = False) As Boolean
        Dim f As New IO.FileStream(newPDFFile, FileMode.Create, IO.FileAccess.Write, FileShare.Write)
        Dim pdfCopyFields As New PdfCopyFields(f)
        Dim pdfReader As PdfReader
        Dim I As Integer = 0
        Try
            For Each FDFDoc As FDFDoc_Class In FDFDocs
                If PDFFileNames(I) IsNot Nothing Then
                    If PDFFileNames(I) IsNot Nothing And PDFFileNames(I).Length > 0 Then
                        Dim oMemStr As New MemoryStream
                        Dim b() As Byte = PDFMergeFDF2Buf(FDFDocs(I), PDFFileNames(I), Flatten, "")
                        oMemStr.Write(b, 0, b.Length)
                        ' Write leaves the position at the end of the stream. It is set back to 0
                        ' so that PdfReader reads the stream from its start.
                        If oMemStr.CanSeek Then oMemStr.Position = 0
                        pdfReader = New PdfReader(oMemStr)
                        pdfCopyFields.AddDocument(pdfReader)
                    ElseIf FDFDocs(I) IsNot Nothing AndAlso FDFDocs(I).FDFGetFile IsNot Nothing AndAlso FDFDocs(I).FDFGetFile.Length > 0 Then
                        Dim oMemStr As New MemoryStream
                        Dim b() As Byte = PDFMergeFDF2Buf(FDFDocs(I), FDFDocs(I).FDFGetFile, Flatten, "")
                        oMemStr.Write(b, 0, b.Length)
                        If oMemStr.CanSeek Then oMemStr.Position = 0
                        pdfReader = New PdfReader(oMemStr)
                        pdfCopyFields.AddDocument(pdfReader)
                    End If
                End If
                I += 1
            Next
            pdfCopyFields.Writer.CloseStream = False
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            f.Close()
            Return False
        End Try
        Try
            pdfCopyFields.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            f.Close()
            Return False
        End Try
        Try
            If f IsNot Nothing Then
                f.Close()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            f.Close()
            Return False
        End Try
    End Function

    ''' <summary>This method should be used when more than one XDP file should be applied to the PDF forms. The function imports 
    ''' XDP data in PDF forms, concatenates the PDF form files and saves the new concatenated PDF file in the new PDF file 
    ''' path.</summary>
    ''' <param name="PDFFileNames">A string() array containing the full paths to the PDF files. The array should contain exactly 
    ''' as many elements as the number of XDP files, each element containing the full path to the PDF file to which the corresponding 
    ''' (same index in the arrays) XDP file will be imported. The concatenation will be done in the order of the arrays elements math.</param>
    ''' <param name="FDFDocs">A FDFDoc_Class containing loaded FDF documents with their XDP files names. Each FDFDoc_Class should be 
    ''' loaded with FDFLoadFromFile(path). (See member description above the method on the parameter PDFFileNames)</param>
    ''' <param name="newPDFFile">The new concatenated PDF file path.</param>
    ''' <param name="Flatten">A Boolean value that when True will flatten the PDF form.</param>
    ''' <returns>True if no errors occured, False if any error is found. If false the caller should check the property FDFErrors.</returns>
    ''' <remarks>In order for this method to work, the PDFFileNames and FDFDocs arrays should correspond.
    ''' If there is an absence of a PDF file for a given FDFDoc_Class the corresponding element in the PDFFileNames string() repeated
    ''' array should contain "".
    ''' If there is a PDF file, then the FDFDocs element should be Nothing. This is a possible cases, however if when the
    ''' operation is completed and the number of generated PDF forms files is less or more than the XDP files an error for
    ''' missmatch will be raised.
    ''' In all other cases if the first array contains PDF file names and the second array the FDFDoc_Class loaded with the 
    ''' XDP files names, then it is assumed that the operation will result in a concatenated PDF that contains specific XDP
    ''' data applied to an existing PDF file.</remarks>
    Public Function PDFMergeXDPConcatenateForms2File(ByVal PDFFileNames() As String, ByVal FDFDocs() As FDFDoc_Class, ByVal newPDFFile As String, Optional ByVal Flatten As Boolean = False) As Boolean
        Dim f As New IO.FileStream(newPDFFile, FileMode.Create, IO.FileAccess.Write, FileShare.Write)
        Dim pdfCopyFields As New PdfCopyFields(f)
        Dim pdfReader As PdfReader
        Dim I As Integer = 0
        Try
            For Each FDFDoc As FDFDoc_Class In FDFDocs
                If PDFFileNames(I) IsNot Nothing Then
                    If PDFFileNames(I) IsNot Nothing And PDFFileNames(I).Length > 0 Then
                        Dim oMemStr As New MemoryStream
                        Dim b() As Byte = PDFMergeXDP2Buf(FDFDocs(I), PDFFileNames(I), Flatten, "")
                        oMemStr.Write(b, 0, b.Length)
                        ' The position is reset to 0 so that PdfReader reads the stream from its
                        ' start rather than from where Write stopped.
                        If oMemStr.CanSeek Then oMemStr.Position = 0
                        pdfReader = New PdfReader(oMemStr)
                        pdfCopyFields.AddDocument(pdfReader)
                    ElseIf FDFDocs(I) IsNot Nothing AndAlso FDFDocs(I).FDFGetFile IsNot Nothing AndAlso FDFDocs(I).FDFGetFile.Length > 0 Then
                        Dim oMemStr As New MemoryStream
                        Dim b() As Byte = PDFMergeXDP2Buf(FDFDocs(I), FDFDocs(I).FDFGetFile, Flatten, "")
                        oMemStr.Write(b, 0, b.Length)
                        If oMemStr.CanSeek Then oMemStr.Position = 0
                        pdfReader = New PdfReader(oMemStr.ToArray)
                        pdfCopyFields.AddDocument(pdfReader)
                    End If
                End If
                I += 1
            Next
            pdfCopyFields.Writer.CloseStream = False
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            f.Close()
            Return False
        End Try
        Try
            pdfCopyFields.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            f.Close()
            Return False
        End Try
        Try
            If f IsNot Nothing Then
                f.Close()
                f.Dispose()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            f.Close()
            Return False
        End Try
    End Function

    ''' <summary>This method should be used when more than one FDF file should be applied to the PDF forms. The function imports 
    ''' FDF data in PDF forms, concatenates the PDF form files and returns the new concatenated PDF files buffer.</summary>
    ''' <param name="FDFDocs">A FDFDoc_Class containing loaded FDF documents with their FDF files names. Each FDFDoc_Class should be 
    ''' loaded with FDFLoadFromFile(path).</param>
    ''' <param name="Flatten">A Boolean value that when True will flatten the PDF form.</param>
    ''' <returns>On successful the method returns a Byte() containing the buffer of the new concatenated file, on failure it will 
    ''' return Nothing.You can check the errors in the property FDFErrors.</returns>
    ''' <remarks>If there is an absence of a PDF file for a given FDFDoc_Class the corresponding string() repeated array 
    ''' should contain "" (empty string).
    ''' If there is a PDF file, then the FDFDocs element should be Nothing. This is a possible cases, however if when the
    ''' operation is completed and the number of generated PDF forms files is less or more than the FDF files an error for
    ''' missmatch will be raised.
    ''' In all other cases if array contains the FDFDoc_Class loaded with the 
    ''' FDF files names, then it is assumed that the operation will result in a concatenated PDF that contains specific FDF
    ''' data applied to an existing PDF file.</remarks>
    Public Function PDFMergeFDFConcatenateForms2Buf(ByVal FDFDocs() As FDFDoc_Class, Optional ByVal Flatten As Boolean = False) As Byte()
        ' The combined document is built in a MemoryStream owned by this method. GetUsedBytesOnly
        ' with True disposes it once the result has been taken.
        Dim openStreamToWrite As New MemoryStream
        Dim pdfCopyFields As New PdfCopyFields(openStreamToWrite)
        Dim pdfReader As PdfReader
        Dim I As Integer = 0

        Try
            For Each FDFDoc As FDFDoc_Class In FDFDocs
                ' Elements whose FDFGetFile is empty are skipped, so the output holds one document
                ' per element that carries a file name.
                If Not FDFDocs(I) Is Nothing AndAlso FDFDocs(I).FDFGetFile.Length > 0 Then
                    Dim b() As Byte = PDFMergeFDF2Buf(FDFDocs(I), FDFDocs(I).FDFGetFile, Flatten, "")
                    Dim oMemStr As New MemoryStream
                    oMemStr.Write(b, 0, b.Length)
                    If oMemStr.CanSeek Then oMemStr.Position = 0
                    pdfReader = New PdfReader(oMemStr.ToArray)
                    pdfCopyFields.AddDocument(pdfReader)
                    pdfReader.Close()
                End If
                I += 1
            Next
            pdfCopyFields.Writer.CloseStream = False
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try

        Try
            pdfCopyFields.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try

        Try
            If openStreamToWrite IsNot Nothing Then
                ' With Flatten set, the combined buffer also passes through RemoveUsageRights_PDF
                ' before it is returned. Without it, the trimmed buffer is returned as is.
                If Flatten = True Then
                    Return RemoveUsageRights_PDF(GetUsedBytesOnly(openStreamToWrite, True))
                Else
                    Return GetUsedBytesOnly(openStreamToWrite, True)
                End If
            Else
                Return Nothing
            End If
        Catch e As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, e)
            Return Nothing
        End Try
    End Function

    ''' <summary>This method should be used when more than on XDP file should be applied to the PDF forms. The function imports 
    ''' XDP data in PDF forms, concatenates the PDF form files and returns the new concatenated PDF files buffer.</summary>
    ''' <param name="FDFDocs">A FDFDoc_Class containing loaded FDF documents with their XDP files names. Each FDFDoc_Class should be 
    ''' loaded with FDFLoadFromFile(path).</param>
    ''' <param name="Flatten">A Boolean value that when True will flatten the PDF form.</param>
    ''' <returns>On successful the method returns a Byte() containing the buffer of the new concatenated file, on failure it will 
    ''' return Nothing.You can check the errors in the property FDFErrors.</returns>
    ''' <remarks>If there is an absence of a PDF file for a given FDFDoc_Class the corresponding string() repeated array 
    ''' should contain "" (empty string).
    ''' If there is a PDF file, then the FDFDocs element should be Nothing. This is a possible cases, however if when the
    ''' operation is completed and the number of generated PDF forms files is less or more than the XDP files an error for
    ''' missmatch will be raised.
    ''' In all other cases if array contains the FDFDoc_Class loaded with the 
    ''' XDP files names, then it is assumed that the operation will result in a concatenated PDF that contains specific XDP
    ''' data applied to an existing PDF file.</remarks>
    Public Function PDFMergeXDPConcatenateForms2Buf(ByVal FDFDocs() As FDFDoc_Class, Optional ByVal Flatten As Boolean = False) As Byte()
        Dim openStreamToWrite As New MemoryStream
        Dim pdfCopyFields As New PdfCopyFields(openStreamToWrite)
        Dim pdfReader As PdfReader
        Dim I As Integer = 0
        Try
            For Each FDFDoc As FDFDoc_Class In FDFDocs
                If Not FDFDocs(I) Is Nothing AndAlso FDFDocs(I).FDFGetFile.Length > 0 Then
                    Dim oMemStr As New MemoryStream
                    Dim b() As Byte = PDFMergeXDP2Buf(FDFDocs(I), FDFDocs(I).FDFGetFile, Flatten, "")
                    oMemStr.Write(b, 0, b.Length)
                    pdfReader = New PdfReader(oMemStr.ToArray)
                    pdfCopyFields.AddDocument(pdfReader)
                End If
                I += 1
            Next
            pdfCopyFields.Writer.CloseStream = False
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try
        Try
            pdfCopyFields.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try
        Try
            If openStreamToWrite IsNot Nothing Then
                ' Same rule as the FDF buffer overload: Flatten also routes the trimmed result
                ' through RemoveUsageRights_PDF.
                If Flatten = True Then
                    Return RemoveUsageRights_PDF(GetUsedBytesOnly(openStreamToWrite, True))
                Else
                    Return GetUsedBytesOnly(openStreamToWrite, True)
                End If
            Else
                Return Nothing
            End If
        Catch e As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, e)
            Return Nothing
        End Try
    End Function

    ''' <summary>This method should be used when more than on FDF file should be applied to the PDF forms. The function imports 
    ''' FDF data in PDF forms in a set of preloded PDF forms buffers in order to be concatenated 
    ''' and to return the new concatenated PDF files buffer.</summary>
    ''' <param name="PDFFileNames">An array of Byte() containing the PDF files buffers. The array elements should be in 
    ''' correspondance with the FDFDocs array in such way that for every FDFDoc_Class loaded with a FDF the PDF buffer 
    ''' array should contain a preloaded PDF buffer to which the FDF file will be imported.</param>
    ''' <param name="FDFDocs">A FDFDoc_Class containing loaded FDF documents with their FDF files names. Each FDFDoc_Class should be 
    ''' loaded with FDFLoadFromFile(path).</param>
    ''' <param name="Flatten">A Boolean value that when True will flatten the PDF form.</param>
    ''' <returns>On successful the method returns a Byte() containing the buffer of the new concatenated file, on failure it will 
    ''' return Nothing.You can check the errors in the property FDFErrors.</returns>
    ''' <remarks>If there is an absence of a PDF file for a given FDFDoc_Class the corresponding string() repeated array 
    ''' should contain "" (empty string).
    ''' If there is a PDF file, then the FDFDocs element should be Nothing. This is a possible cases, however if when the
    ''' operation is completed and the number of generated PDF forms files is less or more than the XDP files an error for
    ''' missmatch will be raised.
    ''' In all other cases if array contains the FDFDoc_Class loaded with the 
    ''' XDP files names, then it is assumed that the operation will result in a concatenated PDF that contains specific XDP
    ''' data applied to an existing PDF file.</remarks>
    Public Function PDFMergeFDFConcatenateForms2Buf(ByVal PDFFileNames() As String, ByVal FDFDocs() As FDFDoc_Class, Optional ByVal Flatten As Boolean = False) As Byte()
        Dim openStreamToWrite As New MemoryStream
        Dim pdfCopyFields As New PdfCopyFields(openStreamToWrite)
        Dim pdfReader As PdfReader
        Dim I As Integer = 0
        Try
            For Each PDFFileName As String In PDFFileNames
                If Not PDFFileName Is Nothing AndAlso PDFFileName.Length > 0 Then
                    Dim oMemStr As New MemoryStream
                    Dim b() As Byte = PDFMergeFDF2Buf(FDFDocs(I), PDFFileName, Flatten, "")
                    oMemStr.Write(b, 0, b.Length)
                    pdfReader = New PdfReader(oMemStr.ToArray)
                    pdfCopyFields.AddDocument(pdfReader)
                ElseIf Not FDFDocs(I) Is Nothing AndAlso FDFDocs(I).FDFGetFile.Length > 0 Then
                    Dim oMemStr As New MemoryStream
                    Dim b() As Byte = PDFMergeFDF2Buf(FDFDocs(I), FDFDocs(I).FDFGetFile, Flatten, "")
                    oMemStr.Write(b, 0, b.Length)
                    pdfReader = New PdfReader(oMemStr.ToArray)
                    pdfCopyFields.AddDocument(pdfReader)
                End If
                I += 1
            Next
            pdfCopyFields.Writer.CloseStream = False
        Catch ex As Exception
            ' This catch records nothing in FDFErrors, so a Nothing result from here leaves the
            ' error list as it was.
            Return Nothing
        End Try

        Try
            ' A failure in Close is recorded and Nothing is returned.
            pdfCopyFields.Close()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try

        Try
            If openStreamToWrite IsNot Nothing Then
                If Flatten = True Then
                    Return RemoveUsageRights_PDF(GetUsedBytesOnly(openStreamToWrite, True))
                Else
                    Return GetUsedBytesOnly(openStreamToWrite, True)
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try
    End Function

#End Region

End Class
