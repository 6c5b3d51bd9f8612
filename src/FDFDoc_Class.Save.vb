' Turns the form data held by FDFDoc_Class into FDF, XFDF, XML, XDP or merged PDF output and
' writes it to a file or byte buffer. It also detects a document's format from a path, URL,
' string, byte array or stream. The save methods pick an export routine from the requested
' FDFType, or from the type Determine_Type finds in FDFData, then encode the resulting string with
' _defaultEncoding. The PDF exports merge into FDFGetFile and store the merged bytes in the shared
' PDFData field. FDFSavetoFile and toFile also leave the written bytes in PDFData. The remaining
' helpers convert between streams, byte arrays and strings for these paths.
Option Strict Off
Option Explicit On

Imports System
Imports System.Text
Imports System.Xml
Imports System.IO
Imports System.Net
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Web
Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml

Partial Public Class FDFDoc_Class : Implements IDisposable

#Region "Forms Data Format"

    ''' <summary>
    ''' Round-trips a string through bytes so the text is read back as ISO-8859-1, unless the reader
    ''' finds a byte order mark at the start, which selects that encoding instead.
    ''' </summary>
    Private Function getEncodedString(ByVal str As String) As String
        ' Each char becomes one byte holding its code, so "Aé" gives bytes 65 and 233. Any char
        ' above 255 makes StringCharToByteArray throw before the reader is created.
        Dim ms As MemoryStream = New MemoryStream(StringCharToByteArray(str))
        Dim win1252 = System.Text.Encoding.GetEncoding("iso-8859-1")
        Dim sr As StreamReader = Nothing
        Try
            sr = New StreamReader(ms, win1252, True)
        Catch ex As Exception

        Finally
            getEncodedString = sr.ReadToEnd()
            sr.Close()
        End Try
    End Function

    ''' <summary>
    ''' Decodes the whole stream as text, detecting a byte order mark and otherwise reading UTF-8,
    ''' then closes the stream. The caller's stream is unusable afterwards, which is why
    ''' Determine_Type(Stream) passes a copy.
    ''' </summary>
    Private Function ReadStream_New(ByVal InStream As IO.Stream, Optional ByVal omitReturn As Boolean = True) As String
        ' Read the input stream as bytes
        Dim sSourceData As String = ""
        Dim iByte As Long = 0
        Dim iNumBytes As Long = 0
        Dim cReturn As Long = 0
        Dim sr As New IO.StreamReader(InStream, True)
        ' ReadToEnd runs outside the Try, so a read failure reaches the caller instead of being
        ' logged.
        sSourceData = sr.ReadToEnd()
        Try
            sr.Close()
            InStream.Close()
            sr = Nothing
            InStream = Nothing
            Return sSourceData
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return sSourceData
        End Try
    End Function

    ''' <summary>
    ''' Decodes a byte array through a MemoryStream and StreamReader, detecting a byte order mark
    ''' and otherwise reading UTF-8. This differs from ByteArray2String, which always uses
    ''' _defaultEncoding.
    ''' </summary>
    Private Function ReadBytes(ByVal byteArray As Byte(), Optional ByVal omitReturn As Boolean = True) As String
        ' Read the input stream as bytes
        Dim ms As MemoryStream
        Dim sSourceData As String = ""
        Dim iByte As Long = 0
        Dim iNumBytes As Long = 0
        ms = New MemoryStream(byteArray)
        Dim sr As New IO.StreamReader(ms, True)
        sSourceData = sr.ReadToEnd()
        Try
            sr.Close()
            ms.Close()
            ms = Nothing
            sr = Nothing
            Return sSourceData
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return sSourceData
        End Try
    End Function

    ''' <summary>
    ''' Merges the current data into the document named by FDFGetFile and returns the result as a
    ''' stream. Determine_Type picks the merge: FDF merge for plain PDF, XDP merge for XFA PDF. Any
    ''' other type returns Nothing.
    ''' </summary>
    Private Function PDFExportStream() As IO.Stream

        Dim b() As Byte = PDFData
        Select Case Determine_Type(FDFGetFile)
            Case FDFType.PDF 'FDF PDF Merge
                ' The merged bytes are stored in PDFData before wrapping, so the field and the
                ' returned stream hold the same output.
                PDFData = PDFMergeFDF2Buf(FDFGetFile, False, "", PreserveUsageRights, RemoveUsageRights)
                Dim st As IO.Stream = ByteArray2Stream(PDFData)
                Return st

            Case FDFType.XPDF 'XDP PDF Merge
                PDFData = PDFMergeXDP2Buf(FDFGetFile, False, "")
                Dim st As IO.Stream = ByteArray2Stream(PDFData)
                Return st

            Case Else ' other error
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Copies the bytes into a new MemoryStream. After Write the stream's Position is at its end,
    ''' so a reader must set Position to 0 before reading.
    ''' </summary>
    Private Function ByteArray2Stream(ByVal Bytes() As Byte) As IO.Stream
        Dim cSourceBytes() As Byte
        Dim iByte As Long = 0
        Dim cSourceData As String = ""
        Dim cReturn As Long = 0
        Dim destinationStream As New IO.MemoryStream
        Dim iNumBytes As Long = Bytes.Length()
        ReDim cSourceBytes(iNumBytes)
        Try
            destinationStream.Write(Bytes, 0, iNumBytes)
            Return destinationStream
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same dispatch as PDFExportStream, but returns the merged bytes, which are also kept in
    ''' PDFData. It uses whatever PreserveUsageRights and RemoveUsageRights already hold.
    ''' </summary>
    Private Function PDFExportByte() As Byte()
        Dim b() As Byte = PDFData
        Select Case Determine_Type(FDFGetFile)

            Case FDFType.PDF 'FDF PDF Merge
                PDFData = PDFMergeFDF2Buf(FDFGetFile, False, "", PreserveUsageRights, RemoveUsageRights)
                Return PDFData

            Case FDFType.XPDF 'XDP PDF Merge
                PDFData = PDFMergeXDP2Buf(FDFGetFile, False, "")
                Return PDFData

            Case Else ' other error
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Stores both flags in the class properties before merging, so they also stay in effect for
    ''' later calls to the parameterless overload. The XDP branch does not pass them.
    ''' </summary>
    Private Function PDFExportByte(preserveRights As Boolean, removeRights As Boolean) As Byte()
        PreserveUsageRights = preserveRights
        RemoveUsageRights = removeRights

        Dim b() As Byte = PDFData
        Select Case Determine_Type(FDFGetFile)

            Case FDFType.PDF 'FDF PDF Merge
                PDFData = PDFMergeFDF2Buf(FDFGetFile, False, "", PreserveUsageRights, RemoveUsageRights)
                Return PDFData

            Case FDFType.XPDF 'XDP PDF Merge
                PDFData = PDFMergeXDP2Buf(FDFGetFile, False, "")
                Return PDFData

            Case Else ' other error
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Reads the stream as raw bytes and maps each byte to a char with Chr, skipping line feeds
    ''' (byte 10) when omitReturn is True. For example, bytes 65 10 66 give "AB", or "A" &amp; vbLf
    ''' &amp; "B" when omitReturn is False.
    ''' </summary>
    Private Function ReadStream(ByVal InStream As IO.Stream, Optional ByVal omitReturn As Boolean = True) As String
        ' Read the input stream as bytes
        Dim cSourceBytes() As Byte
        Dim i As Long = 0
        Dim sSourceData As String = ""
        Dim iByte As Long = 0
        Dim iNumBytes As Long = 0

        ' CInt fails for streams of 2 GB or more, and this happens outside the Try, so that
        ' exception reaches the caller.
        iNumBytes = CInt(InStream.Length())
        ' ReDim takes an upper bound, so the array holds Length + 1 elements. The loop below only
        ' visits the first Length of them.
        ReDim cSourceBytes(iNumBytes)

        Try
            Dim iSourceData As Integer = 0
            iSourceData = InStream.Read(cSourceBytes, 0, iNumBytes)
            ' The caller's stream is closed here, whether or not the conversion below succeeds.
            InStream.Close()
            ' Convert to windows encoded text
            Dim iIndex As Long = 0
            Dim cReturn As Long = 0
            For iByte = 0 To iNumBytes - 1
                If cSourceBytes(iByte) = 10 And omitReturn = True Then
                Else
                    sSourceData = sSourceData + Chr(cSourceBytes(iByte))
                End If
            Next
            ReadStream = sSourceData
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Decodes the whole array with _defaultEncoding. On a decoding error it logs
    ''' FDFErcInternalError and returns Nothing instead of throwing.
    ''' </summary>
    Private Function ByteArray2String(ByVal bytearray As Byte(), Optional ByVal omitReturn As Boolean = True) As String
        Try
            Dim sSourceData As String
            sSourceData = _defaultEncoding.GetString(bytearray)
            Return sSourceData
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts bytes to string, omitting line endings
    ''' </summary>
    ''' <param name="bytearray">string to convert</param>
    ''' <param name="omitReturn">Indicates whether to remove line ending characters</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ByteArray2CharArray(ByVal bytearray As Byte(), Optional ByVal omitReturn As Boolean = True) As Char()
        Try
            Dim sSourceData As String
            Dim iByte As Long = 0
            Dim cSourceData As String = ""
            Dim cReturn As Long = 0

            Dim iNumBytes As Long = bytearray.Length()

            ' Builds the string byte by byte with Chr, so each byte maps to one char. With
            ' omitReturn True, bytes 13 10 become just a carriage return, since only 10 is
            ' dropped.
            For iByte = 0 To iNumBytes - 1
                If bytearray(iByte) = 10 And omitReturn = True Then
                Else
                    cSourceData = cSourceData + Chr(bytearray(iByte))
                End If
            Next
            Return cSourceData.ToCharArray()
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the stream's bytes and closes the stream. Because ReDim takes an upper bound, the
    ''' array has Length + 1 elements, and the last one stays 0.
    ''' </summary>
    Private Function WriteStream(ByVal InStream As IO.Stream) As Byte()
        ' Read the input stream as bytes
        Dim cSourceBytes() As Byte
        Dim i As Long = 0
        Dim cSourceData As String = ""
        Dim iByte As Long = 0
        Dim iNumBytes As Long = 0
        Dim iReturn As Long = 0
        iNumBytes = CInt(InStream.Length())
        ReDim cSourceBytes(iNumBytes)
        Try
            iReturn = InStream.Read(cSourceBytes, 0, iNumBytes)
            InStream.Close()
            Return cSourceBytes
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps each char to the byte with the same code. Convert.ToByte throws OverflowException for
    ''' any char above 255, and that exception is not caught here. An empty string gives an empty
    ''' array.
    ''' </summary>
    Private Function StringCharToByteArray(ByVal str As String) As Byte()
        Dim charelements As Char() = str.ToCharArray()
        Dim byteElements(charelements.Length() - 1) As Byte

        Dim C As Integer
        For C = 0 To charelements.Length() - 1
            byteElements(C) = Convert.ToByte(charelements(C))
        Next
        Return byteElements
    End Function


    ''' <summary>
    ''' Parses space-separated decimal numbers into bytes, so "70 68 70" gives 70, 68, 70. Empty
    ''' tokens from doubled spaces, non-numbers and values above 255 make Convert.ToByte throw.
    ''' </summary>
    Private Function StringToByteArray(ByVal str As String) As Byte()
        Dim sTemp() As String = str.Split(" "c)
        Dim byteElements(sTemp.Length() - 1) As Byte

        Dim C As Integer

        For C = 0 To sTemp.Length() - 1
            byteElements(C) = Convert.ToByte(sTemp(C))
        Next

        Return byteElements

    End Function
    Private Function ByteArrayToString(ByVal b As Byte()) As String
        Dim s As String = _defaultEncoding.GetString(b)
        Return s
    End Function
    ''' <summary>
    ''' Writes each byte as its Chr character followed by a space. The last byte gets no trailing
    ''' space and is left out entirely when it is a line feed. For example, 65 66 10 gives "A B ",
    ''' and 65 66 gives "A B". An empty array gives "".
    ''' </summary>
    Private Function ByteArrayToASCII(ByVal b As Byte()) As String
        Dim sb As New System.Text.StringBuilder()
        For i As Integer = 0 To b.Length - 1
            If i <> b.Length - 1 Then
                sb.Append(Chr(b(i)) + " ")
            Else
                If b(i) <> 10 Then
                    sb.Append(Chr(b(i)))
                End If
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Output is head, then fields, then end, all generated for FDFType.XML. ExportByte then turns
    ''' the assembled string into bytes.
    ''' </summary>
    Private Function XMLExportByte() As Byte()
        Dim s As String
        s = WriteHead(FDFType.XML, False)
        s = s + WriteFields(FDFType.XML)
        s = s + WriteEnd(FDFType.XML, False)
        Return ExportByte(s)
    End Function

    ' XFDF Output Functions
    Private Function XFDFExportStream() As IO.Stream
        Dim s As String
        s = WriteHead(FDFType.xFDF, False)
        s = s + WriteFields(FDFType.xFDF)
        s = s + WriteEnd(FDFType.xFDF, False)
        Return ExportStream(s)
    End Function
    Private Function XFDFExportByte() As Byte()
        Dim s As String
        s = WriteHead(FDFType.xFDF, False)
        s = s + WriteFields(FDFType.xFDF)
        s = s + WriteEnd(FDFType.xFDF, False)
        Return ExportByte(s)
    End Function

#Region "File Detection"

    ''' <summary>
    ''' The argument may be a URL, an existing file path or the document text itself. URLs are
    ''' downloaded and files are read into sourceBytes, and their content replaces the argument for
    ''' the signature checks. If the download or read throws, the original argument is checked as
    ''' text.
    ''' </summary>
    Public Function Determine_Type(ByVal PDFData As String) As FDFType
        ' The parameter shadows the class's PDFData member, so the reassignments below change only
        ' this local value.
        Dim psResult As String = PDFData
        Dim webPath As String = ""
        Dim sourceBytes As Byte() = Nothing

        Try
            If IsValidUrl(PDFData) Then
                Dim webClient As New System.Net.WebClient()
                webPath = PDFData
                Dim cli As New System.Net.WebClient()
                Dim bytesInMemory As New IO.MemoryStream()
                sourceBytes = GetUsedBytesOnly(cli.DownloadData(PDFData))
                PDFData = _defaultEncoding.GetString(sourceBytes)
            ElseIf IO.File.Exists(PDFData) Then
                webPath = PDFData
                Dim fs As New IO.FileStream(PDFData, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                Dim sR As New IO.StreamReader(fs)
                ' The buffer is one byte longer than the file because ReDim takes an upper bound.
                ' The extra zero byte is at the end, so it does not affect the StartsWith tests
                ' below.
                ReDim sourceBytes(fs.Length)
                sR.BaseStream.Read(sourceBytes, 0, sR.BaseStream.Length)
                fs.Close()
                PDFData = _defaultEncoding.GetString(sourceBytes)
            End If
        Catch ex As Exception
            PDFData = psResult
        End Try

        ' Checks run in order: %FDF prefix, %PDF prefix, then the XDP namespace anywhere in the
        ' text, then an XML declaration prefix. For a PDF, the checks tell XFA and plain forms
        ' apart by whether iTextSharp reports XFA content.
        If PDFData.StartsWith("%FDF") = True Then
            Return FDFType.FDF
        ElseIf PDFData.StartsWith("%PDF") = True Then
            Try
                Dim PDFReader As iTextSharp.text.pdf.PdfReader

                Dim XFAForm As iTextSharp.text.pdf.XfaForm

                Dim ba As Boolean = False

                ' Bytes are preferred when a download or file read succeeded. Otherwise the reader
                ' is given webPath.
                If sourceBytes IsNot Nothing Then
                    PDFReader = New iTextSharp.text.pdf.PdfReader(sourceBytes)
                Else
                    PDFReader = New iTextSharp.text.pdf.PdfReader(webPath)
                End If
                XFAForm = New iTextSharp.text.pdf.XfaForm(PDFReader)
                ba = False
                ba = XFAForm.XfaPresent

                PDFReader.Close()
                PDFReader = Nothing
                XFAForm = Nothing

                If ba = True Then
                    Return FDFType.XPDF
                Else
                    Return FDFType.PDF
                End If
            Catch ex As Exception
                ' Any failure opening or parsing the PDF, including a password-protected file, is
                ' reported as plain PDF instead of an error.
                Return FDFType.PDF
            End Try
        Else
            If InStr(PDFData, "<xdp:xdp xmlns:xdp=""http://ns.adobe.com/xdp/""") <> 0 Then
                Return FDFType.XDP
            ElseIf PDFData.StartsWith("<?xml version=""1.0""") Then
                ' Among XML documents, an "<xfdf" tag anywhere in the text (matched
                ' case-insensitively via CompareMethod.Text) makes it xFDF; any other XML is plain
                ' XML.
                If InStrRev(PDFData, "<xfdf", , CompareMethod.Text) > 0 Then
                    Return FDFType.xFDF
                Else
                    Return FDFType.XML
                End If
            Else
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcBadFDF, "Error: Bad FDF/PDF or Unknown Data Type", "FDFApp.FDFType", 1)
                ' Unlike the byte and stream overloads, which return FDFType.FDF here, this
                ' overload returns the enum's zero value after logging FDFErcBadFDF.
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Decodes the bytes with _defaultEncoding only for the text signature checks. The original
    ''' bytes are what PdfReader parses.
    ''' </summary>
    Public Function Determine_Type(ByVal PDFData As Byte()) As FDFType
        Dim psResult As String = _defaultEncoding.GetString(PDFData)
        If psResult.ToString.StartsWith("%FDF") = True Then
            Return FDFType.FDF
        ElseIf psResult.ToString.StartsWith("%PDF") = True Then
            Try
                Dim PDFReader As iTextSharp.text.pdf.PdfReader
                Dim XFAForm As iTextSharp.text.pdf.XfaForm
                PDFReader = New iTextSharp.text.pdf.PdfReader(PDFData)
                XFAForm = New iTextSharp.text.pdf.XfaForm(PDFReader)

                Dim ba As Boolean = False
                ba = False
                ba = XFAForm.XfaPresent

                PDFReader.Close()
                PDFReader = Nothing
                XFAForm = Nothing

                If ba = True Then
                    Return FDFType.XPDF
                Else
                    Return FDFType.PDF
                End If
            Catch ex As Exception
                Return FDFType.PDF
            End Try
        Else
            If InStr(psResult.ToString, "<xdp:xdp xmlns:xdp=""http://ns.adobe.com/xdp/""") <> 0 Then
                Return FDFType.XDP
            ElseIf psResult.ToString.StartsWith("<?xml version=""1.0""") Then
                If InStrRev(psResult.ToString, "<xfdf", , CompareMethod.Text) > 0 Then
                    Return FDFType.xFDF
                Else
                    Return FDFType.XML
                End If
            Else
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcBadFDF, "Error: Bad FDF/PDF or Unknown Data Type", "FDFDoc.FDFType", 1)
                Return FDFType.FDF
            End If
        End If
    End Function

    ''' <summary>
    ''' Same as the byte overload, except that a non-empty owner password is encoded with
    ''' _defaultEncoding and passed to PdfReader. This lets encrypted PDFs be opened and checked for
    ''' XFA.
    ''' </summary>
    Public Function Determine_Type(ByVal PDFData As Byte(), ownerPassword As String) As FDFType
        Dim psResult As String = _defaultEncoding.GetString(PDFData)
        If psResult.ToString.StartsWith("%FDF") = True Then
            Return FDFType.FDF
        ElseIf psResult.ToString.StartsWith("%PDF") = True Then
            Try
                Dim PDFReader As iTextSharp.text.pdf.PdfReader
                Dim XFAForm As iTextSharp.text.pdf.XfaForm

                If Not String_IsNullOrEmpty(ownerPassword) Then
                    PDFReader = New iTextSharp.text.pdf.PdfReader(PDFData, _defaultEncoding.GetBytes(ownerPassword))
                Else
                    PDFReader = New iTextSharp.text.pdf.PdfReader(PDFData)
                End If

                XFAForm = New iTextSharp.text.pdf.XfaForm(PDFReader)

                Dim ba As Boolean = False
                ba = False
                ba = XFAForm.XfaPresent

                PDFReader.Close()
                PDFReader = Nothing
                XFAForm = Nothing

                If ba = True Then
                    Return FDFType.XPDF
                Else
                    Return FDFType.PDF
                End If
            Catch ex As Exception
                ' A wrong password or parse error falls through to plain PDF, just as in the other
                ' overloads.
                Return FDFType.PDF
            End Try
        Else
            If InStr(psResult.ToString, "<xdp:xdp xmlns:xdp=""http://ns.adobe.com/xdp/""") <> 0 Then
                Return FDFType.XDP
            ElseIf psResult.ToString.StartsWith("<?xml version=""1.0""") Then
                If InStrRev(psResult.ToString, "<xfdf", , CompareMethod.Text) > 0 Then
                    Return FDFType.xFDF
                Else
                    Return FDFType.XML
                End If
            Else
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcBadFDF, "Error: Bad FDF/PDF or Unknown Data Type", "FDFApp.FDFType", 1)
                Return FDFType.FDF
            End If
        End If
    End Function

    ''' <summary>
    ''' Only the bytes from the caller's current Position onward are examined. The caller's stream
    ''' is left at its end but not closed.
    ''' </summary>
    Public Function Determine_Type(ByVal PDFData As System.IO.Stream) As FDFType
        ' ReadStream_New closes the stream it reads, so it reads a copy; ToArray still gives the
        ' copied bytes to the PdfReader below after that.
        Dim PDFCopy As New MemoryStream
        PDFData.CopyTo(PDFCopy)
        PDFCopy.Position = 0
        Dim psResult As String = ReadStream_New(PDFCopy, False)

        If psResult.StartsWith("%FDF") = True Then
            Return FDFType.FDF
        ElseIf psResult.StartsWith("%PDF") = True Then
            Try
                Dim PDFReader As iTextSharp.text.pdf.PdfReader
                Dim XFAForm As iTextSharp.text.pdf.XfaForm
                PDFReader = New iTextSharp.text.pdf.PdfReader(PDFCopy.ToArray())
                XFAForm = New iTextSharp.text.pdf.XfaForm(PDFReader)

                Dim ba As Boolean = False
                ba = False
                ba = XFAForm.XfaPresent

                PDFReader.Close()
                PDFReader = Nothing
                XFAForm = Nothing

                If ba = True Then
                    Return FDFType.XPDF
                Else
                    Return FDFType.PDF
                End If
            Catch ex As Exception
                Return FDFType.PDF
            End Try
        Else
            If InStr(psResult, "<xdp:xdp xmlns:xdp=""http://ns.adobe.com/xdp/""") <> 0 Then
                Return FDFType.XDP
            ElseIf psResult.StartsWith("<?xml version=""1.0""") Then
                If InStrRev(psResult, "<xfdf", , CompareMethod.Text) > 0 Then
                    Return FDFType.xFDF
                Else
                    Return FDFType.XML
                End If
            Else
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcBadFDF, "Error: Bad FDF/PDF or Unknown Data Type", "FDFDoc.FDFType", 1)
                Return FDFType.FDF
            End If
        End If
    End Function

#End Region

    ''' <summary>
    ''' When FDFData holds a PDF or XFA PDF, the merged PDF is written whatever eFDFType asks for.
    ''' Otherwise eFDFType chooses the export. A type with no matching case leaves FSdata empty, so
    ''' the method returns False without logging anything.
    ''' </summary>
    Public Function FDFSave(ByVal FileName As String, Optional ByVal eFDFType As FDFType = FDFType.FDF, Optional ByVal AppendSaves As Boolean = True) As Boolean
        ' Saves the FDF Data to a file.
        Dim FSdata As String = ""
        Try
            ' Determine_Type runs twice when the first test fails, and each run may download or
            ' reread FDFData.
            If Determine_Type(FDFData) = FDFType.PDF Then

                FSdata = PDFExportString()

            ElseIf Determine_Type(FDFData) = FDFType.XPDF Then

                FSdata = PDFExportString()

            Else
                Select Case eFDFType
                    Case FDFType.FDF
                        FSdata = FDFExportString(AppendSaves)

                    Case FDFType.xFDF
                        FSdata = XFDFExportString()

                    Case FDFType.XML
                        FSdata = XMLExportString()

                    Case FDFType.XDP
                        FSdata = XDPExportString()

                End Select
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            ' An export failure jumps past the write, so the function returns its default, False.
            GoTo exitFunction
        End Try
        Dim sw As IO.StreamWriter
        Dim bResult As Boolean
        bResult = False
        Try
            If FSdata <> "" Then
                Try
                    ' StreamWriter overwrites the file and, like FDFSavetoFile and toFile,
                    ' encodes with _defaultEncoding.
                    sw = New IO.StreamWriter(FileName, False, _defaultEncoding)
                    sw.Write(FSdata)
                    sw.Close()
                    bResult = True
                    Return (True)
                Catch ex As Exception
                    _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
                    Return (False)
                End Try
            Else
                Return (False)
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
exitFunction:
    End Function

    ''' <summary>
    ''' Unlike FDFSave, the format comes only from eFDFType, and FDFData is never inspected. The
    ''' encoded bytes are kept in PDFData as well as written to FileName, which is overwritten.
    ''' </summary>
    Public Function FDFSavetoFile(ByVal FileName As String, Optional ByVal eFDFType As FDFType = FDFType.FDF, Optional ByVal AppendSaves As Boolean = True) As Boolean
        ' Saves the FDF Data to a file.
        Dim FSdata As String = ""
        Try
            Select Case eFDFType
                Case FDFType.PDF
                    FSdata = PDFExportString()
                Case FDFType.XPDF
                    FSdata = PDFExportString()
                Case FDFType.FDF
                    FSdata = FDFExportString(AppendSaves)
                Case FDFType.xFDF
                    FSdata = XFDFExportString()
                Case FDFType.XML
                    FSdata = XMLExportString()
                Case FDFType.XDP
                    FSdata = XDPExportString()
                Case Else
                    Return (False)
            End Select
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            GoTo exitFunction
        End Try
        Dim bResult As Boolean
        bResult = False
        Try
            ' An empty export is logged as FDFErcFileSysErr and returns False, even though no file
            ' access was tried.
            If FSdata <> "" Then
                Try
                    Try
                        PDFData = _defaultEncoding.GetBytes(FSdata)
                        IO.File.WriteAllBytes(FileName, PDFData)
                        bResult = True
                    Catch ex As Exception
                        _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
                    Finally
                    End Try
                    ' bResult stays False when the inner write failed and the error was logged, so
                    ' that case returns False without reaching the outer Catch.
                    Return (bResult)
                Catch ex As Exception
                    _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
                    Return (False)
                End Try
            Else
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: File Path Error", "FDFDoc.FDFSavetoFile", 1)
                Return (False)
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
exitFunction:
    End Function

    ''' <summary>
    ''' Returns the chosen export encoded with _defaultEncoding. When FDFData is set and detects as
    ''' PDF or XFA PDF, that overrides eFDFType, as in FDFSave. An eFDFType with no case gives a
    ''' zero-length array, not Nothing. Nothing is returned only after an exception is logged.
    ''' </summary>
    Public Function FDFSavetoBuf(Optional ByVal eFDFType As FDFType = FDFType.FDF, Optional ByVal AppendSaves As Boolean = True) As Byte()
        ' Return the FDF Data as a byte buffer
        Dim FSdata As String = ""
        Try
            If Not FDFData Is Nothing Then

                If Determine_Type(FDFData) = FDFType.PDF Then
                    FSdata = PDFExportString()
                ElseIf Determine_Type(FDFData) = FDFType.XPDF Then
                    FSdata = PDFExportString()
                Else
                    Select Case eFDFType
                        Case FDFType.PDF, FDFType.XPDF
                            FSdata = PDFExportString()
                        Case FDFType.FDF
                            FSdata = FDFExportString(AppendSaves)
                        Case FDFType.xFDF
                            FSdata = XFDFExportString()
                        Case FDFType.XML
                            FSdata = XMLExportString()
                        Case FDFType.XDP
                            FSdata = XDPExportString()
                    End Select
                End If
            Else
                Select Case eFDFType
                    Case FDFType.PDF, FDFType.XPDF
                        FSdata = PDFExportString()
                    Case FDFType.FDF
                        FSdata = FDFExportString(AppendSaves)
                    Case FDFType.xFDF
                        FSdata = XFDFExportString()
                    Case FDFType.XML
                        FSdata = XMLExportString()
                    Case FDFType.XDP
                        FSdata = XDPExportString()
                End Select
            End If
            Return _defaultEncoding.GetBytes(FSdata)
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Behaves like FDFSavetoFile, but FDF output always appends saves (FDFExportString(True)).
    ''' Errors are logged under the FDFSavetoFile name. The written bytes are also left in PDFData.
    ''' </summary>
    Public Function toFile(ByVal FileName As String, Optional ByVal eFDFType As FDFType = FDFType.FDF) As Boolean
        Dim psData As String = ""
        Try
            Select Case eFDFType
                Case FDFType.PDF, FDFType.XPDF
                    psData = PDFExportString()
                Case FDFType.FDF
                    psData = FDFExportString(True)
                Case FDFType.xFDF
                    psData = XFDFExportString()
                Case FDFType.XML
                    psData = XMLExportString()
                Case FDFType.XDP
                    psData = XDPExportString()
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            ' A failed export skips the write, so toFile returns False.
            GoTo exitFunction
        End Try
        Dim bResult As Boolean
        bResult = False
        Try
            If psData <> "" Then
                Try
                    PDFData = _defaultEncoding.GetBytes(psData)
                    IO.File.WriteAllBytes(FileName, PDFData)
                    Return (True)
                Catch ex As Exception
                    _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
                    Return (False)
                End Try
            Else
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: File Path Error", "FDFDoc.FDFSavetoFile", 1)
                Return (False)
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
exitFunction:
    End Function

#End Region

End Class
