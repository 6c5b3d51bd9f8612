' Keeps form field data for XDP output in the shared _FDF list of forms, where each form holds a
' struc_FDFFields list, and streams finished files to an ASP.NET response. The three XDPAddField
' overloads pick a form, either a given index or _CurFDFDoc, and split a trailing "[n]" off the
' field name into FieldNum. They then either overwrite a matching field's value or append a new
' FDFField, and XDPGetLastFieldNumber uses the same name parsing to report a field's last number.
' XDPCheckChar and XDPCheckCharReverse convert between plain text and XML entities, and
' WriteXDPFormFields_Original_Keep uses them while concatenating the stored fields into XML.
' PDFForceDownload and the ForceDownload overloads set a content type and an attachment header,
' then write and flush the bytes, and most methods record failures through _FDFErrors instead of
' throwing.
Option Strict Off
Option Explicit On
Imports System, System.IO, System.Text
Imports System.Xml
Imports System.Collections.Generic
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml
Imports System.Xml.Serialization


Partial Public Class FDFDoc_Class
    Implements IDisposable


#Region "XDP_AddField"

    ''' <summary>
    ''' Adds or updates a field in the form at FormNumber. If that form's FormName is Nothing the
    ''' call falls back to form 0, and if form 0 has no name either, nothing is stored.
    ''' </summary>
    Public Sub XDPAddField(ByVal FieldName As String, ByVal FieldValue As String, ByVal FormNumber As Integer, Optional ByVal FieldType As FieldType = FieldType.FldTextual, Optional ByVal FieldEnabled As Boolean = True, Optional ByVal ReplaceField As Boolean = True)
        Try
            Dim FieldCount As Integer = 0
            Dim ValCounter As Integer = 0
            Dim xFDFField As FDFField
            Dim CurMaxFields As Integer = 0
            Dim PageIndex As Integer

            ' An empty _FDF list means there is no form to write to, so the call returns without
            ' recording an error.
            If _FDF.Count > 0 Then
                If _FDF(FormNumber).FormName IsNot Nothing Then
                    FormNumber = FormNumber
                Else
                    FormNumber = 0
                End If
            Else
                Exit Sub
            End If

            Dim _Fieldname As String = FieldName
            Try
                ' FieldCount becomes the new field's FieldNum. It is only worked out when
                ' appending is requested; with ReplaceField True it stays 0.
                If ReplaceField = False Then
                    Dim StartIndex As Integer
                    ' An index suffix wins: for "Item[3]" StartIndex is 5, and the text between
                    ' the last brackets, "3", gives FieldCount 3. A "[" at position 0 is not
                    ' treated as a suffix.
                    If FieldName.LastIndexOf("[") > 0 Then
                        StartIndex = FieldName.LastIndexOf("[") + 1
                        FieldCount = CInt(FieldName.Substring(StartIndex, FieldName.LastIndexOf("]") - StartIndex))
                    Else
                        ' Without a suffix the number is the count of stored fields whose name
                        ' matches exactly, case included; with two "Phone" fields already stored,
                        ' the new one gets FieldNum 2.
                        For Each xFDFField In _FDF(FormNumber).struc_FDFFields
                            If xFDFField.FieldName Is Nothing Then
                            Else
                                If xFDFField.FieldName = FieldName Then
                                    FieldCount = FieldCount + 1
                                End If
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                ' A suffix with no closing "]" makes Substring throw, and non-numeric text makes
                ' CInt throw; either way numbering falls back to 0.
                FieldCount = 0
            End Try

            Try
                ' The stored name never carries the suffix: "Item[3]" is kept as "Item", and the
                ' number lives only in FieldNum.
                If FieldName.LastIndexOf("[") > 0 Then
                    Dim StartIndex As Integer
                    StartIndex = FieldName.LastIndexOf("[") + 1
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch ex As Exception
                FieldName = _Fieldname
            End Try

            If _FDF(FormNumber).FormName Is Nothing Then
            ElseIf _FDF(FormNumber).struc_FDFFields.Count <= 0 Then
                ' For a form with no fields yet, the first field is stored directly. Its value is
                ' escaped by XDPCheckChar and skips the multi-select formatting below, and an
                ' empty name stores nothing.
                If FieldName <> "" Then
                    Dim emptyField = New FDFField()
                    emptyField.FieldName = FieldName
                    emptyField.FieldNum = FieldCount
                    emptyField.FieldValue.Add(XDPCheckChar(FieldValue))
                    emptyField.FieldType = FieldType
                    emptyField.FieldEnabled = FieldEnabled
                    _FDF(FormNumber).struc_FDFFields.Add(emptyField)
                End If
            Else

                Dim FieldFound As Boolean = False

                'Find Field in FDF
                If ReplaceField AndAlso _FDF(FormNumber).struc_FDFFields.Count > 0 AndAlso _FDF(FormNumber).struc_FDFFields.Count > 0 Then
                    ' Replacement matches on name alone, ignoring case and FieldNum, and changes
                    ' only the first match. Every earlier value of that field is dropped, and the
                    ' new value is stored escaped.
                    For Each xField In _FDF(FormNumber).struc_FDFFields
                        If String_IsNullOrEmpty(xField.FieldName) = False AndAlso FieldName.ToLower = xField.FieldName.ToLower Then
                            xField.FieldValue.Clear()
                            xField.FieldValue.Add(XDPCheckChar(FieldValue))
                            xField.FieldEnabled = FieldEnabled
                            xField.FieldType = FieldType
                            FieldFound = True
                            Exit For
                        End If
                    Next
                End If
                ' When a match was updated nothing is appended, so a replacing call never grows
                ' the field list.
                If FieldFound Then Exit Sub

                'Add Field
                Dim newField = New FDFField()
                newField.FieldName = FieldName
                newField.FieldType = FieldType
                newField.FieldNum = FieldCount
                Dim thisfield As String = ""
                Dim resultfield As String = ""
                ' Values of appended fields are stored as given, without XDPCheckChar. A FieldType
                ' other than the three listed gets no value, and its FieldEnabled is not set here.
                Select Case FieldType
                    Case FieldType.FldMultiSelect
                        ' Each "|"-separated choice is wrapped in parentheses and joined into one
                        ' value: "Red|Blue" becomes "(Red)(Blue)", and an empty value becomes
                        ' "()".
                        If FieldValue.Split("|"c).Length > 0 Then
                            Dim arrFieldValue As String() = FieldValue.Split("|"c)
                            For Each thisfield In arrFieldValue
                                resultfield += "(" + thisfield + ")"
                            Next
                            newField.FieldValue.Add(resultfield)
                            newField.FieldEnabled = FieldEnabled
                        Else
                            newField.FieldValue.Add(FieldValue)
                            newField.FieldEnabled = FieldEnabled
                        End If
                    Case FieldType.FldOption
                        newField.FieldValue.Add(FieldValue)
                        newField.FieldEnabled = FieldEnabled
                    Case FieldType.FldTextual
                        newField.FieldValue.Add(FieldValue)
                        newField.FieldEnabled = FieldEnabled
                End Select

                _FDF(FormNumber).struc_FDFFields.Add(newField)
            End If


            PageIndex = 0

            Exit Sub
        Catch ex As Exception
            ' Exceptions are logged as internal errors and swallowed, so a caller learns of a
            ' failure only through _FDFErrors.
            Me._FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds or updates a field in the current form, _FDF(_CurFDFDoc), using the same name parsing
    ''' and replace-or-append steps as the FormNumber overload. It returns quietly when there are no
    ''' forms or when the current form's name is missing or empty.
    ''' </summary>
    Public Sub XDPAddField(ByVal FieldName As String, ByVal FieldValue As String, Optional ByVal FieldType As FieldType = FieldType.FldTextual, Optional ByVal FieldEnabled As Boolean = True, Optional ByVal ReplaceField As Boolean = True)
        Try
            Dim FieldCount As Integer = 0
            Dim ValCounter As Integer = 0
            Dim xFDFField As FDFField
            Dim PageIndex As Integer
            Dim CurFDFDoc As Integer = 0


            ' String_IsNullOrEmpty rejects both Nothing and "", a stricter test than the Is
            ' Nothing check in the FormNumber overload; both DocType branches select the current
            ' form.
            If _FDF.Count > 0 AndAlso String_IsNullOrEmpty(_FDF(_CurFDFDoc).FormName) = False Then
                If _FDF(_CurFDFDoc).DocType = FDFDocType.XDPForm Then
                    CurFDFDoc = _CurFDFDoc
                Else
                    CurFDFDoc = _CurFDFDoc
                End If
            Else
                Exit Sub
            End If


            Dim _Fieldname As String = FieldName
            Try
                ' As in the other overload, FieldCount is only derived when ReplaceField is False.
                ' It comes from a "[n]" suffix, otherwise from the count of exact-case name
                ' matches, and is 0 after a parse failure.
                If ReplaceField = False Then
                    Dim StartIndex As Integer
                    If FieldName.LastIndexOf("[") > 0 Then
                        StartIndex = FieldName.LastIndexOf("[") + 1
                        FieldCount = CInt(FieldName.Substring(StartIndex, FieldName.LastIndexOf("]") - StartIndex))
                    Else
                        For Each xFDFField In _FDF(CurFDFDoc).struc_FDFFields
                            If xFDFField.FieldName Is Nothing Then
                            Else
                                If xFDFField.FieldName = FieldName Then
                                    FieldCount = FieldCount + 1
                                End If
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                FieldCount = 0
            End Try

            Try
                ' Trailing index text is cut off, so "Row[1]" is stored and matched as "Row".
                If FieldName.LastIndexOf("[") > 0 Then
                    Dim StartIndex As Integer
                    StartIndex = FieldName.LastIndexOf("[") + 1
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch ex As Exception
                FieldName = _Fieldname
            End Try

            If String_IsNullOrEmpty(_FDF(CurFDFDoc).FormName) = True Then
            ElseIf _FDF(CurFDFDoc).struc_FDFFields.Count <= 0 Then
                ' The first field of an empty form stores FieldValue unescaped here, whereas the
                ' FormNumber overload escapes it.
                If FieldName <> "" Then
                    Dim emptyField = New FDFField()
                    emptyField.FieldName = FieldName
                    emptyField.FieldNum = FieldCount
                    emptyField.FieldType = FieldType
                    emptyField.FieldValue.Add(FieldValue)
                    emptyField.FieldEnabled = FieldEnabled
                    _FDF(CurFDFDoc).struc_FDFFields.Add(emptyField)
                End If
            Else

                Dim FieldFound As Boolean = False

                'Find Field in FDF
                If ReplaceField AndAlso _FDF(CurFDFDoc).struc_FDFFields.Count > 0 AndAlso _FDF(CurFDFDoc).struc_FDFFields.Count > 0 Then
                    ' Matching ignores case and FieldNum, so "Row[1]" overwrites whichever "Row"
                    ' field comes first in the list.
                    For Each xField In _FDF(CurFDFDoc).struc_FDFFields
                        If String_IsNullOrEmpty(xField.FieldName) = False AndAlso FieldName.ToLower = xField.FieldName.ToLower Then
                            xField.FieldValue.Clear()
                            xField.FieldValue.Add(XDPCheckChar(FieldValue))
                            xField.FieldEnabled = FieldEnabled
                            xField.FieldType = FieldType
                            FieldFound = True
                            Exit For
                        End If
                    Next
                End If
                If FieldFound Then Exit Sub

                'Add Field
                Dim newField = New FDFField()
                newField.FieldName = FieldName
                newField.FieldType = FieldType
                newField.FieldNum = FieldCount
                Dim thisfield As String = ""
                Dim resultfield As String = ""
                ' Appended values are stored unescaped, and "|" splits multi-select choices into
                ' parenthesised parts such as "(A)(B)".
                Select Case FieldType
                    Case FieldType.FldMultiSelect
                        If FieldValue.Split("|"c).Length > 0 Then
                            Dim arrFieldValue As String() = FieldValue.Split("|"c)
                            For Each thisfield In arrFieldValue
                                resultfield += "(" + thisfield + ")"
                            Next
                            newField.FieldValue.Add(resultfield)
                            newField.FieldEnabled = FieldEnabled
                        Else
                            newField.FieldValue.Add(FieldValue)
                            newField.FieldEnabled = FieldEnabled
                        End If
                    Case FieldType.FldOption
                        newField.FieldValue.Add(FieldValue)
                        newField.FieldEnabled = FieldEnabled
                    Case FieldType.FldTextual
                        newField.FieldValue.Add(FieldValue)
                        newField.FieldEnabled = FieldEnabled
                End Select

                _FDF(CurFDFDoc).struc_FDFFields.Add(newField)
            End If


            PageIndex = 0

            Exit Sub
        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds or updates a numbered instance of a field in the current form. FieldNumber sets
    ''' FieldNum unless the name carries a parsable "[n]" suffix, and, unlike the other overloads,
    ''' FieldCount is resolved whatever ReplaceField is.
    ''' </summary>
    Public Sub XDPAddField(ByVal FieldName As String, ByVal FieldNumber As Integer, ByVal FieldValue As String, Optional ByVal FieldType As FieldType = FieldType.FldTextual, Optional ByVal FieldEnabled As Boolean = True, Optional ByVal ReplaceField As Boolean = True)
        Try
            ' With no suffix, FieldNumber is used as is: XDPAddField("Row", 4, v) works on Row
            ' number 4.
            Dim FieldCount As Integer = FieldNumber
            Dim ValCounter As Integer = 0
            Dim PageIndex As Integer

            Dim CurFDFDoc As Integer = 0

            If _FDF.Count > 0 AndAlso String_IsNullOrEmpty(_FDF(_CurFDFDoc).FormName) = False Then
                If _FDF(_CurFDFDoc).DocType = FDFDocType.XDPForm Then
                    CurFDFDoc = _CurFDFDoc
                Else
                    CurFDFDoc = _CurFDFDoc
                End If
            Else
                Exit Sub
            End If

            Dim _Fieldname = FieldName

            Try

                ' A suffix overrides FieldNumber: for ("Row[2]", 5, v) StartIndex is 4, the
                ' bracketed text is "2", and number 2 is used.
                If FieldName.LastIndexOf("[") > 0 Then
                    Dim StartIndex As Integer
                    StartIndex = FieldName.LastIndexOf("[") + 1
                    FieldCount = CInt(FieldName.Substring(StartIndex, FieldName.LastIndexOf("]") - StartIndex))
                End If
            Catch ex As Exception
                'field not indexed
                'set to value equal to parameter
                FieldCount = FieldNumber
            End Try

            Try

                If FieldName.LastIndexOf("[") > 0 Then
                    Dim StartIndex As Integer
                    StartIndex = FieldName.LastIndexOf("[") + 1
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch ex As Exception
                FieldName = _Fieldname
            End Try

            If String_IsNullOrEmpty(_FDF(CurFDFDoc).FormName) = True Then
            ElseIf _FDF(CurFDFDoc).struc_FDFFields.Count <= 0 Then
                ' The first field of an empty form is stored unescaped, with its FieldNum already
                ' resolved from the suffix or FieldNumber.
                If FieldName <> "" Then
                    Dim emptyField = New FDFField()
                    emptyField.FieldName = FieldName
                    emptyField.FieldNum = FieldCount
                    emptyField.FieldValue.Add(FieldValue)
                    emptyField.FieldType = FieldType
                    emptyField.FieldEnabled = FieldEnabled
                    _FDF(CurFDFDoc).struc_FDFFields.Add(emptyField)
                End If
            Else

                Dim FieldFound As Boolean = False

                'Find Field in FDF
                If ReplaceField AndAlso _FDF(CurFDFDoc).struc_FDFFields.Count > 0 AndAlso _FDF(CurFDFDoc).struc_FDFFields.Count > 0 Then
                    For Each xField In _FDF(CurFDFDoc).struc_FDFFields
                        ' A match also needs FieldNum to equal FieldCount, the index parsed from
                        ' the name or else FieldNumber. So "Item[2]" replaces the field numbered 2,
                        ' and if there is none it adds one.
                        If String_IsNullOrEmpty(xField.FieldName) = False AndAlso FieldName.ToLower = xField.FieldName.ToLower AndAlso FieldCount = xField.FieldNum Then
                            xField.FieldValue.Clear()
                            xField.FieldValue.Add(XDPCheckChar(FieldValue))
                            xField.FieldEnabled = FieldEnabled
                            xField.FieldType = FieldType
                            FieldFound = True
                            Exit For
                        End If
                    Next
                End If
                ' A name match with a different number falls through to the append below, so
                ' several instances of one name can sit side by side.
                If FieldFound Then Exit Sub

                'Add Field
                Dim newField = New FDFField()

                newField.FieldName = FieldName
                newField.FieldNum = FieldCount
                newField.FieldType = FieldType
                Dim thisfield As String = ""
                Dim resultfield As String = ""
                ' New values are stored as given, and multi-select choices are wrapped the same
                ' way, so "x|y" becomes "(x)(y)".
                Select Case FieldType
                    Case FieldType.FldMultiSelect
                        If FieldValue.Split("|"c).Length > 0 Then
                            Dim arrFieldValue As String() = FieldValue.Split("|"c)
                            For Each thisfield In arrFieldValue
                                resultfield += "(" + thisfield + ")"
                            Next
                            newField.FieldValue.Add(resultfield)
                            newField.FieldEnabled = FieldEnabled
                        Else
                            newField.FieldValue.Add(FieldValue)
                            newField.FieldEnabled = FieldEnabled
                        End If
                    Case FieldType.FldOption
                        newField.FieldValue.Add(FieldValue)
                        newField.FieldEnabled = FieldEnabled
                    Case FieldType.FldTextual
                        newField.FieldValue.Add(FieldValue)
                        newField.FieldEnabled = FieldEnabled
                End Select

                _FDF(CurFDFDoc).struc_FDFFields.Add(newField)
            End If


            PageIndex = 0

            Exit Sub
        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub


#End Region


#Region "XDP_GetField"
    ''' <summary>
    ''' Reports a field's last instance number in the current form. The count of exact-case name
    ''' matches starts from -1, so 3 matches give 2 and no matches give -1.
    ''' </summary>
    Public Function XDPGetLastFieldNumber(ByVal FieldName As String) As Integer
        Dim FieldCount = -1
        Try
            Dim xFDFField As FDFField
            Dim PageIndex As Integer = 0
            Dim CurFDFDoc As Integer = 0

            If _FDF.Count > 0 AndAlso String_IsNullOrEmpty(_FDF(_CurFDFDoc).FormName) = False Then
                If _FDF(_CurFDFDoc).DocType = FDFDocType.XDPForm Then
                    CurFDFDoc = _CurFDFDoc
                Else
                    CurFDFDoc = _CurFDFDoc
                End If
            Else
                ' With no usable current form, the jump skips Return FieldCount; the function then
                ' ends without a return value and yields 0, the Integer default.
                GoTo CloseHere
            End If

            Dim _Fieldname As String = FieldName
            Try
                Dim StartIndex As Integer
                ' A "[n]" suffix returns n itself without searching: "Row[7]" gives 7.
                If FieldName.LastIndexOf("[") > 0 Then
                    StartIndex = FieldName.LastIndexOf("[") + 1
                    FieldCount = CInt(FieldName.Substring(StartIndex, FieldName.LastIndexOf("]") - StartIndex))
                Else
                    For Each xFDFField In _FDF(CurFDFDoc).struc_FDFFields
                        If xFDFField.FieldName Is Nothing Then
                        Else
                            If xFDFField.FieldName = FieldName Then
                                FieldCount = FieldCount + 1
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                ' A malformed suffix such as "Row[x]" gives 0 rather than -1.
                FieldCount = 0
            End Try
            Return FieldCount
CloseHere:
        Catch ex As Exception
            ' After an exception is logged, the function also ends without a return value and
            ' yields 0.
            Me._FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Function
#End Region

#Region "Force Download"
    ''' <summary>
    ''' Returns the file name held by _PDF; appending "" turns a Nothing name into an empty string.
    ''' </summary>
    Public ReadOnly Property XDPGetFile() As String
        Get
            Return _PDF.FileName & ""
        End Get

    End Property

    ''' <summary>
    ''' Sends FileBytes to the browser as a PDF attachment and returns True once the bytes are
    ''' written and flushed. It returns False without writing for an empty FileName or an empty
    ''' array, and returns False after logging when any step throws, for example on a Nothing array.
    ''' </summary>
    Public Function PDFForceDownload(ByRef AspxPage As System.Web.UI.Page, ByVal FileBytes As Byte(), Optional ByVal FileName As String = "PDFDownloadForm.pdf") As Boolean
        Try


            If FileName = "" Then
                Exit Function
            End If

            If FileBytes.Length > 0 Then
                ' Clear drops any page output buffered so far, so the response body holds only the
                ' file.
                AspxPage.Response.Clear()
                AspxPage.Response.ContentType = "application/pdf"
                ' The extension test ignores case, so "Form.PDF" is kept while "Form" becomes
                ' "Form.pdf".
                If FileName.ToString().ToLower().EndsWith(".pdf") = False Then
                    FileName = FileName & ".pdf"
                End If
                ' A name passed as just ".pdf" would have a blank base name, so it is replaced.
                If FileName = ".pdf" Then
                    FileName = "DownloadFile.pdf"
                End If
                ' An attachment disposition asks the browser to save the file under FileName
                ' instead of showing it inline; the name is placed between double quotes exactly
                ' as given.
                AspxPage.Response.AppendHeader("Content-Disposition", "attachment; filename=""" + FileName + """")
                AspxPage.Response.BinaryWrite(FileBytes)
                ' Flush sends the buffered headers and bytes to the client at this point.
                AspxPage.Response.Flush()
                Return True
            End If
        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like PDFForceDownload, but the content type and required extension come from FileType,
    ''' with the MIME strings read from a new FDFApp_Class instance. A FileType outside the six
    ''' cases sets no content type and adds no extension.
    ''' </summary>
    Public Function ForceDownload(ByRef AspxPage As System.Web.UI.Page, ByVal FileBytes As Byte(), Optional ByVal FileType As FDFType = FDFType.PDF, Optional ByVal FileName As String = "DownloadFile") As Boolean
        Try


            If FileName = "" Then
                Exit Function
            End If

            Dim _fdf As FDFApp_Class = New FDFApp_Class()
            If FileBytes.Length > 0 Then
                AspxPage.Response.Clear()


                ' Each case appends its extension only when the name does not already end with it,
                ' ignoring case: ("Data", XDP) gives "Data.xdp". XPDF uses the same type and
                ' extension as PDF.
                Select Case FileType
                    Case FDFType.FDF
                        AspxPage.Response.ContentType = _fdf.MimeFDF
                        If FileName.ToString().ToLower().EndsWith(".fdf") = False Then
                            FileName = FileName & ".fdf"
                        End If
                    Case FDFType.PDF
                        AspxPage.Response.ContentType = _fdf.MimePDF
                        If FileName.ToString().ToLower().EndsWith(".pdf") = False Then
                            FileName = FileName & ".pdf"
                        End If
                    Case FDFType.XPDF
                        AspxPage.Response.ContentType = _fdf.MimePDF
                        If FileName.ToString().ToLower().EndsWith(".pdf") = False Then
                            FileName = FileName & ".pdf"
                        End If
                    Case FDFType.XDP
                        AspxPage.Response.ContentType = _fdf.MimeXDP
                        If FileName.ToString().ToLower().EndsWith(".xdp") = False Then
                            FileName = FileName & ".xdp"
                        End If
                    Case FDFType.xFDF
                        AspxPage.Response.ContentType = _fdf.MimeXFDF
                        If FileName.ToString().ToLower().EndsWith(".xfdf") = False Then
                            FileName = FileName & ".xfdf"
                        End If
                    Case FDFType.XML
                        AspxPage.Response.ContentType = _fdf.MimeXML
                        If FileName.ToString().ToLower().EndsWith(".xml") = False Then
                            FileName = FileName & ".xml"
                        End If
                End Select

                AspxPage.Response.AppendHeader("Content-Disposition", "attachment; filename=""" + FileName + """")
                AspxPage.Response.BinaryWrite(FileBytes)
                AspxPage.Response.Flush()
                Return True
            End If
        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Chooses the content type from FileName's extension, ignoring case, and sends the name
    ''' unchanged. An unrecognised extension is sent as application/octet-stream.
    ''' </summary>
    Public Function ForceDownload(ByRef AspxPage As System.Web.UI.Page, ByVal FileBytes As Byte(), ByVal FileName As String) As Boolean
        Try

            If FileName = "" Then
                Exit Function
            End If

            Dim _fdf As FDFApp_Class = New FDFApp_Class()
            If FileBytes.Length > 0 Then
                AspxPage.Response.Clear()

                ' "report.xfdf" does not end in ".fdf", since its last four characters are "xfdf",
                ' so an XFDF name cannot be taken for FDF here.
                If FileName.ToString().ToLower().EndsWith(".fdf") Then
                    AspxPage.Response.ContentType = _fdf.MimeFDF
                ElseIf FileName.ToString().ToLower().EndsWith(".pdf") Then
                    AspxPage.Response.ContentType = _fdf.MimePDF
                ElseIf FileName.ToString().ToLower().EndsWith(".xdp") Then
                    AspxPage.Response.ContentType = _fdf.MimeXDP
                ElseIf FileName.ToString().ToLower().EndsWith(".xfdf") Then
                    AspxPage.Response.ContentType = _fdf.MimeXFDF
                ElseIf FileName.ToString().ToLower().EndsWith(".xml") Then
                    AspxPage.Response.ContentType = _fdf.MimeXML
                Else
                    AspxPage.Response.ContentType = "application/octet-stream"
                End If


                AspxPage.Response.AppendHeader("Content-Disposition", "attachment; filename=""" + FileName + """")
                AspxPage.Response.BinaryWrite(FileBytes)
                AspxPage.Response.Flush()
                Return True
            End If
        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Escapes XML special characters for element text. Running XDPCheckCharReverse first gives the
    ''' same result for plain and already escaped input: "a &amp; b" and "a &amp;amp; b" both come
    ''' out as "a &amp;amp; b".
    ''' </summary>
    Private Function XDPCheckChar(ByVal strINPUT As String) As String
        ' An empty input returns "" at once; a Nothing input throws when Length is read.
        If strINPUT.Length <= 0 Then Return ""
        '& 	None 	&amp; 	38 	26 	0x26 	&amp; 	U+0026
        '< 	None 	&lt; 	60 	3C 	0x3c 	&lt; 	U+003C
        '> 	None 	&gt; 	62 	3E 	0x3e 	&gt; 	U+003E
        '" 	None 	&quot; 	34 	22 	0x22 	&quot; 	U+0022
        '' 	None 	&apos; 	39 	27 	0x27 	&apos; 	U+0027
        ' Values stored already escaped are collapsed first, so they are not escaped twice.
        strINPUT = XDPCheckCharReverse(strINPUT)
        strINPUT = strINPUT.Replace("&", "&amp;")
        ' The ampersand is replaced first, on the line above, so the entities added below are not
        ' escaped again. For example, "a<b" becomes "a&lt;b", whereas escaping "&" afterwards
        ' would give "a&amp;lt;b".
        strINPUT = strINPUT.Replace("<", "&lt;")
        strINPUT = strINPUT.Replace(">", "&gt;")
        ' Double quotes become &quot;, so the value can also sit inside a quoted attribute.
        strINPUT = strINPUT.Replace(Chr(34), "&quot;")
        strINPUT = strINPUT.Replace("'", "&apos;")
        strINPUT = strINPUT.Replace("'", "&apos;")
        ' Backticks and right single quotes are also written as &apos;.
        strINPUT = strINPUT.Replace("`", "&apos;")
        strINPUT = strINPUT.Replace(Chr(34), "&apos;")
        strINPUT = strINPUT.Replace("’", "&apos;")
        Return strINPUT & ""
    End Function

    ''' <summary>
    ''' Turns the five named entities back into characters, for example "x &amp;lt; y" into "x &lt;
    ''' y". Numeric references such as "&amp;#60;" are left as they are.
    ''' </summary>
    Private Function XDPCheckCharReverse(ByVal strINPUT As String) As String
        If strINPUT.Length <= 0 Then Return ""
        ' The ampersand goes last, so "&amp;lt;" becomes "&lt;", not "<".
        strINPUT = strINPUT.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", Chr(34)).Replace("&apos;", "'")
        strINPUT = strINPUT.Replace("&amp;", "&")
        Return strINPUT & ""
    End Function

    ''' <summary>
    ''' Parses an XDP string and returns its first element named exactly "xfa:data", or Nothing when
    ''' there is none. The prefix is matched as written, so a document that uses another prefix for
    ''' that element yields Nothing, and malformed XML throws an XmlException to the caller.
    ''' </summary>
    Private Function getXFADataElement(ByVal strXDP As String) As XmlElement
        Dim _xmlXDP As New XmlDocument
        ' With no resolver, LoadXml does not fetch DTDs or other external resources that the text
        ' refers to.
        _xmlXDP.XmlResolver = Nothing
        _xmlXDP.LoadXml(strXDP)

        ' Find the data node
        Dim _xnlXFAData As XmlNodeList
        _xnlXFAData = _xmlXDP.GetElementsByTagName("xfa:data")

        If Not _xnlXFAData Is Nothing And _xnlXFAData.Count > 0 Then
            Return _xnlXFAData(0)
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' Serialises every form that has fields into one XML string, with a wrapper element named
    ''' after the form and one element per field inside it. It returns "" after logging if anything
    ''' throws.
    ''' </summary>
    Private Function WriteXDPFormFields_Original_Keep() As String
        Dim strXML As String = ""
        Try
            If _FDF.Count > 0 Then
                Dim FormCount As Integer = 0
                For Each FDFDoc As FDFDoc In _FDF
                    FormCount = FormCount + 1
                    Dim xField As FDFField
                    If FDFDoc.struc_FDFFields.Count > 0 AndAlso FDFDoc.struc_FDFFields.Count >= 1 Then

                        ' An unnamed form is written as "Page" plus its 1-based position in _FDF.
                        ' Forms without fields still advance the count, so the third form becomes
                        ' "Page3" even when the second was skipped.
                        If CStr(FDFDoc.FormName) & "" = "" Then
                            FDFDoc.FormName = "Page" & CStr(FormCount)
                        End If

                        strXML = strXML & "<" & FDFDoc.FormName & ">"
                        For Each xField In FDFDoc.struc_FDFFields
                            If xField.FieldName Is Nothing Then
                                If xField.FieldType = FieldType.FldLiveCycleImage Then
                                    If xField.ImageBase64 Is Nothing Then

                                    Else
                                        ' An empty value list, or an empty first value, gives
                                        ' "image/jpg".
                                        strXML = strXML & "<" & xField.FieldName & " xfa:contentType=""" & If(xField.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(xField.FieldValue(0)) = True, "image/jpg", xField.FieldValue(0)) & """ href="""">"
                                        strXML = strXML & xField.ImageBase64
                                        strXML = strXML & "</" & xField.FieldName & ">"
                                    End If
                                End If
                            Else
                                ' Image fields are written with their base64 data as content and
                                ' the first value as xfa:contentType; an image with no ImageBase64
                                ' is left out.
                                If xField.FieldType = FieldType.FldLiveCycleImage Then
                                    If xField.ImageBase64 Is Nothing Then

                                    Else
                                        strXML = strXML & "<" & xField.FieldName & " xfa:contentType=""" & If(xField.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(xField.FieldValue(0)) = True, "image/jpg", xField.FieldValue(0)) & """ href="""">"
                                        strXML = strXML & xField.ImageBase64
                                        strXML = strXML & "</" & xField.FieldName & ">"
                                    End If
                                ElseIf xField.FieldValue.Count > 0 Then
                                    If String_IsNullOrEmpty(xField.FieldValue.Item(0).ToString) Then
                                        ' An empty first value still writes an opening and closing
                                        ' tag pair, so the field appears with no content.
                                        strXML = strXML + "<" + xField.FieldName + "></" + xField.FieldName + ">"
                                    Else
                                        ' The field name is used as the tag name as it stands;
                                        ' only the value passes through XDPCheckChar.
                                        strXML = strXML + "<" + xField.FieldName + ">" + XDPCheckChar(xField.FieldValue.Item(0)) + "</" + xField.FieldName + ">"
                                    End If
                                End If
                            End If
                        Next
                        strXML = strXML & "</" & FDFDoc.FormName & ">"
                    End If
                Next
            End If

            WriteXDPFormFields_Original_Keep = strXML & ""
        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
            WriteXDPFormFields_Original_Keep = ""
        End Try
    End Function

End Class
