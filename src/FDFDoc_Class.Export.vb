' Turns the class's form data into bytes, streams, strings or char arrays in FDF, XFDF, XML, XDP
' or PDF form, and manages the list of XDP form entries held in _FDF. Each public exporter picks a
' format and calls one of the class's string, Char() or PDF builders. Text results are encoded
' with _defaultEncoding, while PDF results come back as the raw bytes of PDFExportByte or
' PDFExportStream. When FDFData is itself PDF or XPDF, toBuffer, toStream, FDFSavetoStream and
' FDFSavetoArray ignore the requested format and emit PDF output. Every public to... and
' ...Save... method catches exceptions, records them in _FDFErrors and returns Nothing, an empty
' string or an empty array. The XDP methods append entries to _FDF and move _CurFDFDoc to the new
' entry, which DocType then reads and writes.
Option Strict Off

Imports System.xml
Imports System.data
Imports System.Web
Imports System.IO
Imports System.Text
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions

Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports PDFNet = iTextSharp.text.pdf

Partial Public Class FDFDoc_Class
Implements IDisposable

#Region "Member Variables"
    'PDF Library Implementation

    'FDF Data

    'FDF Error handling

#End Region

#Region "Public Data I/O Methods"

#Region "ToBuffer Methods"

    ''' <summary>
    ''' Encodes the export in the requested format with _defaultEncoding, except PDF output, which
    ''' is returned as PDFExportByte's bytes untouched. When FDFData is already PDF or XPDF,
    ''' eFDFType is ignored and PDFExportString is encoded instead. A format with no Case leaves
    ''' strExport empty, which gives a zero-length array. Any exception is logged as
    ''' FDFErcInternalError and Nothing is returned.
    ''' </summary>
    Public Function toBuffer(Optional ByVal eFDFType As FDFType = FDFType.FDF) As Byte()
        Dim strExport As String = ""
        Try

            If FDFData IsNot Nothing Then
                ' Determine_Type may be evaluated twice on the same FDFData. The PDF and XPDF
                ' branches produce identical output.
                If Determine_Type(FDFData) = FDFDoc_Class.FDFType.PDF Then
                    strExport = PDFExportString()
                ElseIf Determine_Type(FDFData) = FDFDoc_Class.FDFType.XPDF Then
                    strExport = PDFExportString()
                Else
                    Select Case eFDFType
                        Case FDFType.FDF : strExport = FDFExportString(True)
                        Case FDFType.xFDF : strExport = XFDFExportString()
                        Case FDFType.XML : strExport = XMLExportString()
                        Case FDFType.XDP : strExport = XDPExportString()
                        ' Returning here skips the encoding step at the end, so the PDF bytes
                        ' never pass through _defaultEncoding.
                        Case FDFType.PDF : Return PDFExportByte()
                        Case FDFType.XPDF : Return PDFExportByte()
                    End Select
                End If
            Else
                ' With no FDFData, the requested format alone decides the output, using the same
                ' builders as the branch above.
                Select Case eFDFType
                    Case FDFType.FDF : strExport = FDFExportString(True)
                    Case FDFType.xFDF : strExport = XFDFExportString()
                    Case FDFType.XML : strExport = XMLExportString()
                    Case FDFType.XDP : strExport = XDPExportString()
                    Case FDFType.PDF : Return PDFExportByte()
                    Case FDFType.XPDF : Return PDFExportByte()
                End Select
            End If
            Return _defaultEncoding.GetBytes(strExport)

        Catch excp As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, excp)
            Return Nothing
        End Try

    End Function

#End Region

#Region "ToStream Methods"
    ''' <summary>
    ''' Mirrors toBuffer but returns a MemoryStream. PDF output, whether detected in FDFData or
    ''' requested, comes from PDFExportByte or PDFExportStream as bytes rather than through
    ''' PDFExportString. On failure the error is logged and Nothing is returned, so callers must
    ''' check the result before reading.
    ''' </summary>
    Public Function toStream(Optional ByVal eFDFType As FDFType = FDFType.FDF) As Stream
        Dim strExport As String = ""
        Try
            If FDFData IsNot Nothing Then
                If Determine_Type(FDFData) = FDFDoc_Class.FDFType.PDF Then
                    Return New IO.MemoryStream(PDFExportByte)
                ElseIf Determine_Type(FDFData) = FDFDoc_Class.FDFType.XPDF Then
                    Return New IO.MemoryStream(PDFExportByte)
                Else
                    Select Case eFDFType
                        Case FDFType.FDF : strExport = FDFExportString(True)
                        Case FDFType.xFDF : strExport = XFDFExportString()
                        Case FDFType.XML : strExport = XMLExportString()
                        Case FDFType.XDP : strExport = XDPExportString()
                        Case FDFType.PDF : Return PDFExportStream()
                        Case FDFType.XPDF : Return PDFExportStream()
                    End Select
                End If

            Else
                Select Case eFDFType
                    Case FDFType.FDF : strExport = FDFExportString(True)
                    Case FDFType.xFDF : strExport = XFDFExportString()
                    Case FDFType.XML : strExport = XMLExportString()
                    Case FDFType.XDP : strExport = XDPExportString()
                    Case FDFType.PDF : Return PDFExportStream()
                    Case FDFType.XPDF : Return PDFExportStream()
                End Select
            End If

            Dim ms As MemoryStream = New MemoryStream(_defaultEncoding.GetBytes(strExport))
            ' Readers of the returned stream start at its first byte. A MemoryStream created over
            ' an array is already at 0, and this line sets that position regardless.
            If (ms.CanSeek) Then ms.Position = 0

            Return ms

        Catch excp As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, excp)
            Return Nothing
        End Try

    End Function

#End Region

#Region "toX Methods"
    ''' <summary>
    ''' Always builds FDF with appended saves (the True argument) and does not look at FDFData's
    ''' type, unlike toBuffer.
    ''' </summary>
    Public Function toFDF() As Byte()
        Dim strExport As String = ""
        Try
            strExport = FDFExportString(True)
            Return _defaultEncoding.GetBytes(strExport)
        Catch excp As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, excp)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' toPDF, toXPDF and toXFA all call PDFExportByte, so their parameterless forms return the same
    ''' bytes. The two-flag overloads pass preserveExtendedRights and removeExtendedRights through
    ''' unchanged.
    ''' </summary>
    Public Function toPDF() As Byte()
        Dim strExport As String = ""
        Try
            Return PDFExportByte()
        Catch excp As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, excp)
            Return Nothing
        End Try
    End Function
    Public Function toPDF(ByVal preserveExtendedRights As Boolean, ByVal removeExtendedRights As Boolean) As Byte()
        Dim strExport As String = ""
        Try
            Return PDFExportByte(preserveExtendedRights, removeExtendedRights)
        Catch excp As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, excp)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Encodes XDPExportString with _defaultEncoding without checking FDFData's type. toXFDF and
    ''' toXML below do the same with their own builders.
    ''' </summary>
    Public Function toXDP() As Byte()
        Dim strExport As String = ""
        Try
            Return _defaultEncoding.GetBytes(XDPExportString)
        Catch excp As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, excp)
            Return Nothing
        End Try
    End Function

    Public Function toXFDF() As Byte()
        Dim strExport As String = ""
        Try
            Return _defaultEncoding.GetBytes(XFDFExportString)
        Catch excp As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, excp)
            Return Nothing
        End Try
    End Function

    Public Function toXML() As Byte()
        Dim strExport As String = ""
        Try
            Return _defaultEncoding.GetBytes(XMLExportString)
        Catch excp As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, excp)
            Return Nothing
        End Try
    End Function

    Public Function toXPDF() As Byte()
        Dim strExport As String = ""
        Try
            Return PDFExportByte()
        Catch excp As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, excp)
            Return Nothing
        End Try
    End Function

    Public Function toXPDF(ByVal preserveExtendedRights As Boolean, ByVal removeExtendedRights As Boolean) As Byte()
        Dim strExport As String = ""
        Try
            Return PDFExportByte(preserveExtendedRights, removeExtendedRights)
        Catch excp As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, excp)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' This is the same call as toXPDF; no XFA-specific handling happens here.
    ''' </summary>
    Public Function toXFA() As Byte()
        Dim strExport As String = ""
        Try
            Return PDFExportByte()
        Catch excp As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, excp)
            Return Nothing
        End Try
    End Function

    Public Function toXFA(ByVal preserveExtendedRights As Boolean, ByVal removeExtendedRights As Boolean) As Byte()
        Dim strExport As String = ""
        Try
            Return PDFExportByte(preserveExtendedRights, removeExtendedRights)
        Catch excp As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, excp)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Save Methods"
    ''' <summary>
    ''' Uses toBuffer's dispatch, except that AppendSaves reaches FDFExportString. PDF and XPDF have
    ''' no Case here, so unless FDFData is itself PDF, those requests yield an empty stream rather
    ''' than PDF bytes. The returned stream starts at position 0.
    ''' </summary>
    Public Function FDFSavetoStream(Optional ByVal eFDFType As FDFType = FDFType.FDF, Optional ByVal AppendSaves As Boolean = True) As Stream    ' Returns an export stream in the specified file export format
        Dim strExport As String = ""
        Try
            If FDFData IsNot Nothing Then
                If Determine_Type(FDFData) = FDFDoc_Class.FDFType.PDF Then
                    Return New IO.MemoryStream(PDFExportByte)
                ElseIf Determine_Type(FDFData) = FDFDoc_Class.FDFType.XPDF Then
                    Return New IO.MemoryStream(PDFExportByte)
                Else
                    Select Case eFDFType
                        Case FDFType.FDF : strExport = FDFExportString(AppendSaves)
                        Case FDFType.xFDF : strExport = XFDFExportString()
                        Case FDFType.XML : strExport = XMLExportString()
                        Case FDFType.XDP : strExport = XDPExportString()
                    End Select
                End If
            Else
                Select Case eFDFType
                    Case FDFType.FDF : strExport = FDFExportString(AppendSaves)
                    Case FDFType.xFDF : strExport = XFDFExportString()
                    Case FDFType.XML : strExport = XMLExportString()
                    Case FDFType.XDP : strExport = XDPExportString()
                End Select
            End If
            Return New IO.MemoryStream(_defaultEncoding.GetBytes(strExport))
        Catch excp As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, excp)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tests FDFGetFile rather than FDFData, so the template's type decides whether PDF bytes come
    ''' back.
    ''' </summary>
    Public Function PDFSavetoBuf(Optional ByVal eFDFType As FDFType = FDFType.PDF, Optional ByVal AppendSaves As Boolean = True) As Byte()
        Try
            ' Only a PDF or XPDF template (FDFGetFile) produces output. Any other type falls through to Nothing.
            If Determine_Type(FDFGetFile) = FDFDoc_Class.FDFType.PDF Then
                Return PDFExportByte()
            ElseIf Determine_Type(FDFGetFile) = FDFDoc_Class.FDFType.XPDF Then
                Return PDFExportByte()
            End If
        Catch excp As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, excp)
            Return Nothing
        End Try
        ' Reached when FDFGetFile is neither PDF nor XPDF. This Nothing is returned without
        ' logging an error, unlike the Catch path.
        Return Nothing
    End Function

    ''' <summary>
    ''' Stream counterpart of PDFSavetoBuf with the same FDFGetFile test. It wraps PDFExportByte's
    ''' array in a new MemoryStream and returns Nothing, without logging, for any other type.
    ''' </summary>
    Public Function PDFSavetoStream(Optional ByVal eFDFType As FDFType = FDFType.PDF, Optional ByVal AppendSaves As Boolean = True) As Stream
        Try
            If Determine_Type(FDFGetFile) = FDFDoc_Class.FDFType.PDF Then
                Return New IO.MemoryStream(PDFExportByte)
            ElseIf Determine_Type(FDFGetFile) = FDFDoc_Class.FDFType.XPDF Then
                Return New IO.MemoryStream(PDFExportByte)
            End If
        Catch excp As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, excp)
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Never looks at FDFData, so a PDF held there does not change the output. Requests for PDF or
    ''' XPDF fall through to an empty string.
    ''' </summary>
    Public Function FDFSavetoStr(Optional ByVal eFDFType As FDFType = FDFType.FDF, Optional ByVal AppendSaves As Boolean = True) As String
        Dim strExport As String = ""
        Try
            Select Case eFDFType                                       ' Depending on the specified file export format
                Case FDFType.FDF : strExport = FDFExportString(AppendSaves)
                Case FDFType.xFDF : strExport = XFDFExportString()
                Case FDFType.XML : strExport = XMLExportString()
                Case FDFType.XDP : strExport = XDPExportString()
            End Select
            ' The export is encoded with _defaultEncoding and decoded back, so the returned text
            ' holds only what survives that encoding's round trip.
            Return ByteArrayToStr(_defaultEncoding.GetBytes(strExport)) & ""
        Catch excp As Exception
            ' Unlike the other exporters, this one logs the message text with a location label and
            ' a trailing 1 rather than the exception object. It returns an empty string instead of
            ' Nothing.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & excp.Message, "FDFDoc.FDFSavetoStr", 1)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds the text formats from the Char() ...ExportBuffer methods, builds PDF from
    ''' PDFExportString, and accepts PDF or XPDF as a requested format. CType turns the final string
    ''' into its characters, and a failure yields a zero-length array rather than Nothing.
    ''' </summary>
    Public Function FDFSavetoArray(Optional ByVal eFDFType As FDFType = FDFType.FDF, Optional ByVal AppendSaves As Boolean = True) As Char()
        Dim strExport As String = ""
        Try
            If FDFData IsNot Nothing Then
                If Determine_Type(FDFData) = FDFDoc_Class.FDFType.PDF Then
                    strExport = PDFExportString()
                ElseIf Determine_Type(FDFData) = FDFDoc_Class.FDFType.XPDF Then
                    strExport = PDFExportString()
                Else
                    Select Case eFDFType                                       ' Depending on the specified file export format
                        Case FDFType.PDF, FDFType.XPDF : strExport = PDFExportString()
                        Case FDFType.FDF : strExport = New String(FDFExportBuffer(AppendSaves))
                        Case FDFType.xFDF : strExport = New String(XFDFExportBuffer())
                        Case FDFType.XML : strExport = New String(XMLExportBuffer())
                        Case FDFType.XDP : strExport = New String(XDPExportBuffer())
                    End Select

                End If
            Else
                Select Case eFDFType                                       ' Depending on the specified file export format
                    Case FDFType.PDF, FDFType.XPDF : strExport = PDFExportString()
                    Case FDFType.FDF : strExport = New String(FDFExportBuffer(AppendSaves))
                    Case FDFType.xFDF : strExport = New String(XFDFExportBuffer())
                    Case FDFType.XML : strExport = New String(XMLExportBuffer())
                    Case FDFType.XDP : strExport = New String(XDPExportBuffer())
                End Select
            End If
            Return CType(strExport & "", Char())
        Catch excp As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, excp)
            Return CType("", Char())
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Encodes str into a fresh MemoryStream and rewinds it. Without the reset to 0, a reader would
    ''' start after the written bytes and read nothing. A Nothing str makes GetBytes throw.
    ''' </summary>
    Private Function ExportStream(ByVal str As String) As Stream
        Dim ms As New MemoryStream

        Dim afByte() As Byte
        afByte = _defaultEncoding.GetBytes(str)

        ms.Write(afByte, 0, afByte.Length)
        ms.Position = 0

        Return ms
    End Function

    ''' <summary>
    ''' Uses the same encoding that ByteArrayToStr decodes with, so the two round-trip any text
    ''' _defaultEncoding can represent.
    ''' </summary>
    Private Function StrToByteArray(ByVal str As String) As Byte()
        Return _defaultEncoding.GetBytes(str)
    End Function

    ''' <summary>
    ''' Method to convert a byte array into a string using the default encoding.
    ''' </summary>
    ''' <param name="dBytes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ByteArrayToStr(ByVal dBytes() As Byte) As String
        Dim Out As String = _defaultEncoding.GetString(dBytes)
        Return Out
    End Function

    ''' <summary>
    ''' Method to generate a document in excel/csv/tsv format that can be opened in a spreadsheet .
    ''' </summary>
    ''' <param name="OutResponse">The web response object in which the encoded document will be streamed</param>
    ''' <param name="dsImport">The dataset with the data that needs to be exported to Excel</param>
    ''' <param name="enFormat">The export format XLS/TSV/CSV/CUSTOM/XML/HTML</param>
    ''' <param name="strColDelim">The delimitor string</param>
    ''' <param name="strRowDelim">The new line delimiter</param>
    ''' <param name="strFileName">The name of the file </param>
    ''' <returns>True/False</returns>
    ''' <remarks></remarks>
    Private Function ExportDataset(ByRef OutResponse As System.Web.HttpResponse, ByVal dsImport As DataSet, ByVal enFormat As ExportFormat, ByVal strColDelim As String, ByVal strRowDelim As String, ByVal strFileName As String) As Boolean
        Dim Exported As Boolean
        ' Only the first table is bound, and Tables(0) throws when the DataSet has none. Paging is
        ' off, so the grid renders every row into one HTML table.
        Dim oDg As New System.Web.UI.WebControls.DataGrid
        oDg.AllowPaging = False
        oDg.DataSource = dsImport
        ' Renaming the DataSet sets the root element GetXml writes in the XML case, so that output
        ' opens with ExportDataset. The caller's DataSet keeps the new name afterwards.
        dsImport.DataSetName = "ExportDataset"
        oDg.DataMember = dsImport.Tables(0).TableName
        oDg.DataBind()

        ' Clearing and buffering the response before any header is written keeps earlier output
        ' from reaching the client. UTF-8 then governs how every Write below is encoded.
        OutResponse.Clear()
        OutResponse.Buffer = True
        OutResponse.ContentEncoding = Encoding.UTF8
        OutResponse.Charset = ""

        ' strFileName goes into the header as given, without quotes or encoding.
        OutResponse.AddHeader("Content-Disposition", "attachment; filename=" & strFileName)
        Select Case enFormat
            ' XLS output is the grid's HTML table sent under the Excel MIME type; no spreadsheet
            ' binary is produced.
            Case ExportFormat.XLS
                OutResponse.ContentType = "application/vnd.ms-excel"
                Dim objStringWriter As New IO.StringWriter
                Dim objHtmlTextWriter As New System.Web.UI.HtmlTextWriter(objStringWriter)
                oDg.RenderControl(objHtmlTextWriter)
                OutResponse.Write(objStringWriter.ToString())

            ' CUSTOM is the only format that uses the caller's delimiters, flattening the rendered
            ' HTML through ParseToDelim.
            Case ExportFormat.CUSTOM
                OutResponse.ContentType = "text/txt"
                Dim objStringWriter As New IO.StringWriter
                Dim objHtmlTextWriter As New System.Web.UI.HtmlTextWriter(objStringWriter)
                oDg.RenderControl(objHtmlTextWriter)
                Dim strOut As String = objStringWriter.ToString()
                strOut = ParseToDelim(strOut, strRowDelim, strColDelim)
                OutResponse.Write(strOut)

            Case ExportFormat.CSV
                ' CSV and TSV override whatever delimiters the caller passed. Only CUSTOM uses
                ' strRowDelim and strColDelim. Every CSV cell is quoted, and a quote in a cell,
                ' plain or as &quot;, is doubled before the delimiters go in, so commas and line
                ' breaks stay inside their cell.
                strRowDelim = Chr(34) & Environment.NewLine & Chr(34)
                strColDelim = Chr(34) & "," & Chr(34)
                OutResponse.ContentType = "text/txt"
                Dim objStringWriter As New IO.StringWriter
                Dim objHtmlTextWriter As New System.Web.UI.HtmlTextWriter(objStringWriter)
                oDg.RenderControl(objHtmlTextWriter)
                ' Worked example: a cell rendered as He said &quot;hi&quot; becomes He said
                ' &quot;&quot;hi&quot;&quot;. HtmlDecode in ParseToDelim then turns it into He
                ' said ""hi"", the CSV escape for embedded quotes. Quotes inside tag attributes
                ' are doubled too, but they vanish when ParseToDelim strips the tags.
                Dim strOut As String = objStringWriter.ToString().Replace(Chr(34), Chr(34) & Chr(34)).Replace("&quot;", "&quot;&quot;")
                ' Joining cells with "," and rows with quote-newline-quote leaves out the very
                ' first and last quote, so they are added here. Grid cells a and b in one row come
                ' out as "a","b".
                strOut = Chr(34) & ParseToDelim(strOut, strRowDelim, strColDelim) & Chr(34)
                OutResponse.Write(strOut)

            ' TSV uses newline rows and tab columns and, unlike CSV, adds no quoting around cells.
            Case ExportFormat.TSV
                strRowDelim = Environment.NewLine
                strColDelim = vbTab
                OutResponse.ContentType = "text/txt"
                Dim objStringWriter As New IO.StringWriter
                Dim objHtmlTextWriter As New System.Web.UI.HtmlTextWriter(objStringWriter)
                oDg.RenderControl(objHtmlTextWriter)
                Dim strOut As String = objStringWriter.ToString()
                strOut = ParseToDelim(strOut, strRowDelim, strColDelim)
                OutResponse.Write(strOut)

            ' XML skips the grid and writes the DataSet's own XML, which covers all its tables,
            ' not only the first.
            Case ExportFormat.XML
                OutResponse.ContentType = "text/xml"
                OutResponse.Write(dsImport.GetXml())

            ' HTML writes the rendered grid markup unchanged.
            Case ExportFormat.HTML
                OutResponse.ContentType = "text/html"
                Dim objStringWriter As New IO.StringWriter
                Dim objHtmlTextWriter As New System.Web.UI.HtmlTextWriter(objStringWriter)
                oDg.RenderControl(objHtmlTextWriter)
                OutResponse.Write(objStringWriter.ToString())

        End Select
        Return Exported
    End Function

    ''' <summary>
    ''' Flattens a DataGrid's rendered HTML table into delimited text by string and regex
    ''' replacement. It relies on the literal markup &lt;/td&gt;&lt;td&gt; between cells and
    ''' &lt;/td&gt;&lt;/tr&gt;&lt;tr&gt;&lt;td&gt; between rows. Example with a comma and a newline:
    ''' an indented table of a,b and c,d first collapses to
    ''' &lt;table&gt;&lt;tr&gt;&lt;td&gt;a&lt;/td&gt;&lt;td&gt;b&lt;/td&gt;&lt;/tr&gt;&lt;tr&gt;&lt;td&gt;c&lt;/td&gt;&lt;td&gt;d&lt;/td&gt;&lt;/tr&gt;&lt;/table&gt;.
    ''' The row and column replacements then give &lt;table&gt;&lt;tr&gt;&lt;td&gt;a,b, a newline,
    ''' c,d&lt;/td&gt;&lt;/tr&gt;&lt;/table&gt;, and tag stripping leaves a,b over c,d.
    ''' </summary>
    Private Function ParseToDelim(ByVal strText As String, ByVal strRowDelim As String, ByVal strColDelim As String) As String
        ' remove any format indicies in the data grid output
        Dim objRegExp As New System.Text.RegularExpressions.Regex("(>\s+<)", RegexOptions.IgnoreCase)
        ' Collapsing whitespace between tags first is what lets the literal row and column
        ' patterns below match across the grid's indentation. The newline removal that follows
        ' also drops line breaks inside cell text.
        strText = objRegExp.Replace(strText, "><")

        ' Remove the newlines
        strText = strText.Replace(Environment.NewLine, "")

        ' Replace the newlines with requested row delimiters
        strText = strText.Replace("</td></tr><tr><td>", strRowDelim)

        ' Replace the column delimiters with requested column delimiters
        strText = strText.Replace("</td><td>", strColDelim)

        ' Remove everything enclosed in angle brackets (typically html tags)
        objRegExp = New System.Text.RegularExpressions.Regex("<[^>]*>", RegexOptions.IgnoreCase)
        ' Tags are stripped before HtmlDecode runs, so &lt; and &gt; in cell data survive as text
        ' and only become angle brackets afterwards.
        strText = objRegExp.Replace(strText, "")

        'Decode html entities
        strText = HttpUtility.HtmlDecode(strText)
        Return strText
    End Function

    ''' <summary>
    ''' Sizes the buffer to the character count and fills it from _defaultEncoding. It therefore
    ''' holds the result only when that encoding writes at most one byte per character; otherwise
    ''' GetBytes throws ArgumentException for lack of room. An empty string gives an empty array.
    ''' </summary>
    Private Function ExportByte(ByVal str As String) As Byte()
        Dim afByte() As Byte

        Dim unicode As New UTF8Encoding()
        ReDim afByte(str.Length - 1)

        _defaultEncoding.GetBytes(str, 0, str.Length, afByte, 0)

        Return afByte

    End Function

    ''' <summary>
    ''' Encodes str with code page 1252, converts those bytes to UTF-8, and decodes them as UTF-8.
    ''' The returned string keeps every character code page 1252 can represent; other characters
    ''' pass through the 1252 encoder's fallback.
    ''' </summary>
    Public Function ConvertString_ISO88591_UTF8(ByVal str As String) As String
        Dim bytes() As Byte = System.Text.Encoding.GetEncoding(1252).GetBytes(str)
        Dim utf8Bytes() As Byte = System.Text.Encoding.Convert(System.Text.Encoding.GetEncoding(1252), System.Text.Encoding.UTF8, bytes)

        Return System.Text.Encoding.UTF8.GetString(utf8Bytes)
    End Function

    ''' <summary>
    ''' Runs the reverse path: UTF-8 bytes are converted to code page 1252 and decoded with it, so
    ''' again only characters 1252 can hold come back unchanged. The variable utf8Bytes holds 1252
    ''' bytes here.
    ''' </summary>
    Public Function ConvertString_UTF8_ISO88591(ByVal str As String) As String
        Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(str)

        Dim utf8Bytes() As Byte = System.Text.Encoding.Convert(System.Text.Encoding.UTF8, System.Text.Encoding.GetEncoding(1252), bytes)

        Return System.Text.Encoding.GetEncoding(1252).GetString(utf8Bytes)
    End Function

    ''' <summary>
    ''' Returns the string's characters as a new array. A Nothing argument throws
    ''' NullReferenceException.
    ''' </summary>
    Private Function ExportBuffer(ByVal str As String) As Char()
        Dim strBuffer() As Char

        strBuffer = str.ToCharArray()

        Return strBuffer
    End Function

#End Region

#Region "Manage XDP Methods"
    Public Property DocType() As FDFDocType
        Get
            ' Reads the entry at _CurFDFDoc, so it reflects whichever entry the XDP add methods
            ' last selected.
            Return _FDF(_CurFDFDoc).DocType
        End Get
        Set(ByVal Value As FDFDocType)
            ' The entry is copied out, changed and stored back, so the change reaches the list
            ' even when FDFDoc is a value type. Both get and set throw if _FDF is empty or
            ' _CurFDFDoc is out of range.
            Dim sFDFData As FDFDoc = _FDF(_CurFDFDoc)
            sFDFData.DocType = Value
            _FDF(_CurFDFDoc) = sFDFData
        End Set
    End Property
    ''' <summary>
    ''' ToArray copies the list into a new array, so adding to or removing from the result does not
    ''' change _FDF.
    ''' </summary>
    Public Function GetXDPForms() As FDFDoc()
        Return _FDF.ToArray
    End Function

    ''' <summary>
    ''' Nests a new XDP form under the last entry when that entry is an XDPForm. Otherwise it takes
    ''' its level from entry 0, or uses bstrFormName alone when that lookup fails. In both cases the
    ''' entry is appended with FormNumber equal to its index and becomes current, and _PDF.FileName
    ''' is set to bstrFileName.
    ''' </summary>
    Public Sub XDPAddForm(ByVal bstrFormName As String, ByVal bstrFileName As String)
        Dim sFormLevel As String = ""

        Dim sFDFData As New FDFDoc

        If (_FDF.Count > 0) Then
            If (_FDF(_FDF.Count - 1).DocType <> 0 AndAlso _FDF(_FDF.Count - 1).DocType = FDFDoc_Class.FDFDocType.XDPForm) Then
                Try
                    sFDFData.FileName = bstrFileName

                    _CurFDFDoc = _FDF.Count - 1

                    _PDF.FileName = bstrFileName

                    Try
                        ' TrimEnd before joining keeps a single separator, so a parent level of
                        ' form1/ or form1 with name page1 both give form1/page1. A failure here,
                        ' such as a Nothing FormLevel, falls back to the bare form name.
                        sFormLevel = _FDF.Item(_CurFDFDoc).FormLevel.TrimEnd("/"c) & "/" & bstrFormName
                    Catch ex As Exception
                        sFormLevel = bstrFormName
                    End Try
                    sFDFData.FormLevel = sFormLevel
                    sFDFData.FormName = bstrFormName
                    sFDFData.DocType = FDFDocType.XDPForm
                Catch

                End Try
                ' Reached even if the block above failed, so a partly filled entry is still
                ' appended. FormNumber equals the index the entry takes.
                sFDFData.FormNumber = _FDF.Count
                _FDF.Add(sFDFData)
                _CurFDFDoc = _FDF.Count - 1
                Exit Sub

            End If
        End If

        _CurFDFDoc = 0
        sFDFData.FileName = bstrFileName
        _PDF.FileName = bstrFileName

        sFDFData.FormName = bstrFormName
        sFDFData.DocType = FDFDocType.XDPForm

        Try
            ' With _FDF empty, Item(0) throws ArgumentOutOfRangeException and the level is just
            ' bstrFormName. Otherwise entry 0's level becomes the parent, whatever that entry's
            ' DocType.
            sFormLevel = _FDF.Item(_CurFDFDoc).FormLevel.TrimEnd("/"c) & "/" & bstrFormName
        Catch ex As Exception
            sFormLevel = bstrFormName
        End Try
        sFDFData.FormLevel = sFormLevel
        sFDFData.FormNumber = _FDF.Count
        _FDF.Add(sFDFData)
        _CurFDFDoc = _FDF.Count - 1
    End Sub

    ''' <summary>
    ''' Builds the level from explicit parent names rather than from existing entries. For example,
    ''' {"form1","page1"} with "field" gives form1/page1/field, and an empty array gives /field,
    ''' which is trimmed to field. A Nothing array makes String.Join throw before the Try. An empty
    ''' SubFormName adds nothing and returns 0; otherwise the new entry's index is returned and made
    ''' current.
    ''' </summary>
    Public Function XDPAddSubForm(ByVal ParentFormNames() As String, ByVal SubFormName As String, ByVal PDFFilePath As String) As Integer
        Dim FormPath As String = String.Join("/", ParentFormNames) & "/" & SubFormName

        Dim sFDFData As New FDFDoc

        If (String_IsNullOrEmpty(SubFormName) = False) Then
            Try
                sFDFData.FileName = PDFFilePath
                _PDF.FileName = PDFFilePath
                sFDFData.FormName = SubFormName
                sFDFData.DocType = FDFDocType.XDPForm
                sFDFData.FormLevel = FormPath.ToString
                sFDFData.FormLevel = sFDFData.FormLevel.TrimStart("/"c)
                sFDFData.FormLevel = sFDFData.FormLevel.TrimEnd("/"c)
                sFDFData.FormLevel = sFDFData.FormLevel.Replace("//", "/")
            Catch

            End Try
            sFDFData.FormNumber = _FDF.Count
            _FDF.Add(sFDFData)
            _CurFDFDoc = _FDF.Count - 1
            Return _CurFDFDoc
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Adds a subform only when the current entry is an XDPForm, yet it takes the parent level from
    ''' the last entry and makes that entry current before appending. With an empty list, a non-XDP
    ''' current entry or an empty name, nothing is added and 0 is returned. An out-of-range
    ''' _CurFDFDoc throws from the check, outside any Try. Example: last level form1/page1 and name
    ''' field give form1/page1/field, and the new index is returned.
    ''' </summary>
    Public Function XDPAddSubForm(ByVal SubFormName As String, ByVal PDFFilePath As String) As Integer

        Dim sFDFData As New FDFDoc

        If (_FDF.Count >= 1) Then
            If (_FDF(_CurFDFDoc).DocType <> 0 AndAlso _FDF(_CurFDFDoc).DocType = FDFDoc_Class.FDFDocType.XDPForm) Then
                If String_IsNullOrEmpty(SubFormName) = False Then
                    Dim FormPath As String = ""
                    Try
                        If _FDF.Count <= 0 Then
                            _CurFDFDoc = _FDF.Count - 1
                            FormPath = SubFormName

                        Else
                            _CurFDFDoc = _FDF.Count - 1
                            Try
                                FormPath = _FDF.Item(_CurFDFDoc).FormLevel.TrimEnd("/"c) & "/" & SubFormName
                            Catch ex As Exception
                                FormPath = SubFormName
                            End Try

                        End If

                        sFDFData.FileName = PDFFilePath
                        _PDF.FileName = PDFFilePath
                        sFDFData.FormName = SubFormName
                        sFDFData.DocType = FDFDocType.XDPForm
                        sFDFData.FormLevel = FormPath.ToString
                        sFDFData.FormLevel = sFDFData.FormLevel.TrimStart("/"c)
                        sFDFData.FormLevel = sFDFData.FormLevel.TrimEnd("/"c)
                        sFDFData.FormLevel = sFDFData.FormLevel.Replace("//", "/")
                    Catch

                    End Try
                    ' Runs even when building the entry failed, so the entry is still appended
                    ' with FormNumber equal to its index.
                    sFDFData.FormNumber = _FDF.Count
                    _FDF.Add(sFDFData)
                    _CurFDFDoc = _FDF.Count - 1
                    Return _CurFDFDoc
                End If
            End If
        End If
        Return 0
    End Function

#End Region
End Class
