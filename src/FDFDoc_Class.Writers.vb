Imports System.Text

Partial Public Class FDFDoc_Class
    Implements IDisposable

#Region "Writers"
    ''' <summary>
    ''' XML and XDP data hang under one root element, named as XFA names its default root subform;
    ''' forms named "form1" or "root" are written without an element of their own.
    ''' </summary>
    Private Const XMLRootName As String = "form1"

    ''' <summary>
    ''' Builds the complete FDF text of the current document, after the Exported flags are cleared
    ''' in every document.
    ''' </summary>
    Private Function FDFExportString(ByVal AppendSaves As Boolean) As String
        ' The action getters mark what they write as exported; every export writes all of them.
        For Each doc As FDFDoc In _FDF
            For Each xAction As FDFActions In doc.struc_FDFActions
                xAction.Exported = False
            Next
            For Each xHide As FDFHideAction In doc.struc_HideActions
                xHide.Exported = False
            Next
            For Each xImport As FDFImportDataAction In doc.struc_ImportDataAction
                xImport.Exported = False
            Next
            For Each xNamed As FDFNamedAction In doc.struc_NamedActions
                xNamed.Exported = False
            Next
        Next
        ' Concatenation evaluates left to right, so WriteFields and the per-field action calls
        ' inside it run after the flags are cleared and before WriteEnd adds the scripts, status
        ' and trailer.
        Return WriteHead(FDFType.FDF, AppendSaves) & WriteFields(FDFType.FDF) & WriteEnd(FDFType.FDF, AppendSaves)
    End Function

    Private Function XFDFExportString() As String
        Return WriteHead(FDFType.xFDF) & WriteFields(FDFType.xFDF) & WriteEnd(FDFType.xFDF, False)
    End Function

    Private Function XMLExportString() As String
        Return WriteHead(FDFType.XML) & WriteFields(FDFType.XML) & WriteEnd(FDFType.XML, False)
    End Function

    Private Function XDPExportString() As String
        Return WriteHead(FDFType.XDP) & WriteFields(FDFType.XDP) & WriteEnd(FDFType.XDP, False)
    End Function

    Private Function PDFExportString() As String
        Return ByteArrayToStr(PDFExportByte())
    End Function

    ''' <summary>
    ''' Each buffer function returns the same text as the matching ExportString function, passed
    ''' through ExportBuffer.
    ''' </summary>
    Private Function FDFExportBuffer(ByVal AppendSaves As Boolean) As Char()
        Return ExportBuffer(FDFExportString(AppendSaves))
    End Function

    Private Function XFDFExportBuffer() As Char()
        Return ExportBuffer(XFDFExportString())
    End Function

    Private Function XMLExportBuffer() As Char()
        Return ExportBuffer(XMLExportString())
    End Function

    Private Function XDPExportBuffer() As Char()
        Return ExportBuffer(XDPExportString())
    End Function

    ''' <summary>
    ''' The field names of the list, each once, in the order they first appear.
    ''' </summary>
    Private Function DistinctFieldNames(ByVal fields As List(Of FDFField)) As List(Of String)
        Dim names As New List(Of String)
        For Each f As FDFField In fields
            ' Appending "" groups Nothing names with "". Contains is a linear search, so the cost
            ' grows with the square of the field count; fields A, B, A give [A, B].
            If Not names.Contains(f.FieldName & "") Then names.Add(f.FieldName & "")
        Next
        Return names
    End Function

    ''' <summary>
    ''' The body of the current document. Records that share a field name, such as the options
    ''' FDFAddOptField adds one at a time, are written as one field.
    ''' </summary>
    Private Function WriteFields(ByVal xType As FDFType) As String
        ' Only the current document _CurFDFDoc is written here, whereas WriteEnd takes the status
        ' from _FDF(0).
        Dim fields As List(Of FDFField) = _FDF(_CurFDFDoc).struc_FDFFields
        Dim s As New StringBuilder
        Try
            Select Case xType
                Case FDFType.FDF
                    s.Append(" /Fields [ ")
                    ' For each name, every record that carries it is gathered in named, and valued
                    ' becomes the first of them with at least one value; values of later records
                    ' are not written.
                    For Each fieldName As String In DistinctFieldNames(fields)
                        Dim named As New List(Of FDFField)
                        Dim valued As FDFField = Nothing
                        For Each f As FDFField In fields
                            If f.FieldName & "" = fieldName Then
                                named.Add(f)
                                If valued Is Nothing And f.FieldValue.Count > 0 Then valued = f
                            End If
                        Next
                        s.Append("<< /T (" & FDFCheckChar(fieldName) & ") ")
                        If valued IsNot Nothing Then
                            Dim value As String = valued.FieldValue(0) & ""
                            ' Several values are written as an array: the values a and b give "/V
                            ' [(a)(b)] ".
                            If valued.FieldValue.Count > 1 Then
                                s.Append("/V [")
                                For Each v As String In valued.FieldValue
                                    s.Append("(" & FDFCheckChar(v & "") & ")")
                                Next
                                s.Append("] ")
                            ElseIf valued.FieldType = FieldType.FldMultiSelect AndAlso value.StartsWith("(") AndAlso value.EndsWith(")") Then
                                ' FDFAddField keeps "CA|MA" as the one value "(CA)(MA)".
                                s.Append("/V [" & value & "] ")
                            Else
                                s.Append("/V (" & FDFCheckChar(value) & ") ")
                            End If
                        End If
                        ' Options come from every record of the name, so three records with one
                        ' pair each give one /Opt of three pairs. A record with two DisplayValue
                        ' entries and one DisplayName entry gives one pair.
                        Dim options As New StringBuilder
                        For Each opt As FDFField In named
                            For i As Integer = 0 To Math.Min(opt.DisplayValue.Count, opt.DisplayName.Count) - 1
                                options.Append("[(" & FDFCheckChar(opt.DisplayValue(i) & "") & ")(" & FDFCheckChar(opt.DisplayName(i) & "") & ")]")
                            Next
                        Next
                        If options.Length > 0 Then s.Append("/Opt [" & options.ToString & "] ")
                        ' The name's actions are written inside its dictionary, just before the
                        ' closing >>.
                        s.Append(FDFGetAllActions(fieldName) & ">> ")
                    Next
                    ' Actions of names that hold no field.
                    s.Append(FDFGetRemainingActions() & "] ")
                Case FDFType.xFDF
                    ' The target file reference comes before the fields element.
                    If FDFGetFile <> "" Then s.Append("<f href=""" & XDPCheckChar(FDFGetFile) & """/>")
                    s.Append("<fields>")
                    For Each fieldName As String In DistinctFieldNames(fields)
                        Dim valued As FDFField = Nothing
                        For Each f As FDFField In fields
                            ' Same rule as the FDF branch: only the first same-named record with a
                            ' value supplies the values.
                            If valued Is Nothing And f.FieldName & "" = fieldName And f.FieldValue.Count > 0 Then valued = f
                        Next
                        s.Append("<field name=""" & XDPCheckChar(fieldName) & """>")
                        If valued IsNot Nothing Then
                            For Each value As String In valued.FieldValue
                                ' Each value is first turned back from FDF escaping with
                                ' FDFCheckCharReverse and then XML-escaped; a multiselect string
                                ' such as "(a)(b)" stays one value element.
                                s.Append("<value>" & XDPCheckChar(FDFCheckCharReverse(value & "")) & "</value>")
                            Next
                        End If
                        s.Append("</field>")
                    Next
                    s.Append("</fields>")
                Case FDFType.XML
                    ' The XML and XDP bodies come from WriteXMLFormFields and WriteXDPFormFields
                    ' and are wrapped in the one root element.
                    s.Append("<" & XMLRootName & ">" & WriteXMLFormFields() & "</" & XMLRootName & ">")
                Case FDFType.XDP
                    s.Append("<" & XMLRootName & ">" & WriteXDPFormFields() & "</" & XMLRootName & ">")
            End Select
            Return s.ToString
        Catch ex As Exception
            ' The error is recorded and an empty body is returned, so the export still holds the
            ' head and end around it.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Closes what WriteHead opened; the FDF end also carries the document's scripts, file, status
    ''' and target, and with AppendSaves the appended objects.
    ''' </summary>
    Private Function WriteEnd(ByVal xType As FDFType, ByVal AppendSaves As Boolean) As String
        Dim s As String = ""
        Try
            Select Case xType
                Case FDFType.FDF
                    ' Document scripts go under /Doc and import scripts follow them. With both
                    ' empty, no /JavaScript entry is written, and with only import scripts the
                    ' entry has no /Doc array.
                    Dim docScripts As String = GetDocJavaScripts(False)
                    Dim importScripts As String = FDFGetImportJSActions(False, False)
                    If docScripts & importScripts <> "" Then
                        s &= "/JavaScript << " & IIf(docScripts = "", "", "/Doc [" & docScripts & "] ") & importScripts & ">> "
                    End If
                    If FDFGetFile <> "" Then s &= "/F (" & FDFCheckChar(FDFGetFile) & ") "
                    ' The status always comes from the first document, whatever _CurFDFDoc is.
                    If _FDF(0).Status & "" <> "" Then
                        ' FDFSetStatus joins statuses with the escape "\n", which stays as it is.
                        Dim statusParts() As String = Split(_FDF(0).Status, "\n")
                        ' Example: a status "Done\nSent" splits into Done and Sent, each part is
                        ' escaped by FDFCheckChar, and they are joined again with the same
                        ' two-character \n.
                        For i As Integer = 0 To statusParts.Length - 1
                            statusParts(i) = FDFCheckChar(statusParts(i))
                        Next
                        s &= "/Status (" & Join(statusParts, "\n") & ") "
                    End If
                    If FDFGetTargetFrame <> "" Then s &= "/Target (" & FDFCheckChar(FDFGetTargetFrame) & ") "
                    ' Two >> close the dictionaries still open after the fields and JavaScript
                    ' entries, and endobj closes the object; the trailer below names object 1 as
                    ' /Root.
                    s &= ">> >>" & vbCrLf & "endobj" & vbCrLf
                    ' Appended objects go between that object and the trailer, so the trailer and
                    ' %%EOF stay last.
                    If AppendSaves Then s &= WriteAppendSaves(xType) & vbCrLf
                    s &= "trailer" & vbCrLf & "<< /Root 1 0 R >>" & vbCrLf & "%%EOF" & vbCrLf
                Case FDFType.xFDF
                    ' Only the root closes here; WriteFields closes its own fields element.
                    s = "</xfdf>"
                Case FDFType.XDP
                    ' Closes data and datasets, and the optional pdf reference follows them inside
                    ' xdp:xdp.
                    s = "</xfa:data></xfa:datasets>"
                    If FDFGetFile <> "" Then s &= "<pdf href=""" & XDPCheckChar(FDFGetFile) & """ xmlns=""http://ns.adobe.com/xdp/pdf/""/>"
                    s &= "</xdp:xdp>"
            End Select
            Return s
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return ""
        End Try
    End Function
#End Region

End Class
