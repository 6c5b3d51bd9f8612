' Turns the form entries held in _FDF into XML text. Each entry that has fields becomes an element
' named after its form, with one child element per field. Text values go through XDPCheckChar, and
' images are written as base64 content with a content-type attribute. Entries without a name get a
' generated one ("Page" or "form" plus their 1-based position in _FDF), and the nested writers
' read an entry's FormLevel, split on "/", as its depth. WriteXMLFormFields is the public entry
' point: it omits the wrapper for forms named "root" or "form1", strips bracketed indexes from
' form names, and pulls deeper levels in through WriteXMLSubforms. The WrittenXDP flag on each
' entry gates what may still be written, and any error caught by an outer handler is logged
' through _FDFErrors and yields an empty string.
#Region "Imports"

Imports System
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Web
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices.Marshal
#End Region

Partial Public Class FDFDoc_Class
    Implements IDisposable

#Region "Private members"

#End Region

    ''' <summary>
    ''' Writes every entry that has fields as a flat sibling element and ignores FormLevel entirely.
    ''' An unnamed entry is renamed on the entry itself to "Page" plus its 1-based position, so the
    ''' name persists after the call; the third entry in _FDF becomes Page3 even when earlier
    ''' entries were skipped.
    ''' </summary>
    Private Function WriteXDPFormFields_OLD2() As String
        Dim strTemp As String
        Dim sXDP As String
        Dim i As Integer
        sXDP = ""
        Try
            If _FDF.Count > 0 Then
                i = 0
                For Each f As FDFDoc In _FDF
                    ' i counts every entry, including ones skipped below for having no fields, so
                    ' generated names follow list position rather than output order.
                    i = i + 1
                    If f.struc_FDFFields.Count > 0 AndAlso f.struc_FDFFields.Count >= 1 Then
                        If (String.Concat(f.FormName, "") = "") Then
                            f.FormName = "Page" & i
                        End If
                        sXDP += "<" & f.FormName & ">"
                        For Each fld As FDFField In f.struc_FDFFields
                            If Not fld.FieldName Is Nothing Then
                                If fld.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage Then
                                    If Not fld.ImageBase64 Is Nothing Then ' for Livecycle Designer ES2
                                        ' The content type comes from the first value. It falls
                                        ' back to "image/jpg" when there is no value or the first
                                        ' one is empty, and an image field without ImageBase64
                                        ' writes nothing at all.
                                        sXDP += "<" & fld.FieldName & " xfa:contentType=""" & If(fld.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(fld.FieldValue(0)), "image/jpg", fld.FieldValue(0)) & """ href="""">"
                                        sXDP += fld.ImageBase64
                                        sXDP += ("</" & fld.FieldName & ">")
                                    End If
                                Else
                                    ' A non-image field with no values writes nothing, one with an
                                    ' empty first value writes an empty element, and any other
                                    ' first value is escaped through XDPCheckChar; later values
                                    ' are never written.
                                    If fld.FieldValue.Count > 0 Then
                                        If String_IsNullOrEmpty(fld.FieldValue(0).ToString) Then
                                            sXDP = sXDP & "<" & fld.FieldName & "></" & fld.FieldName & ">"
                                        Else
                                            sXDP = sXDP & "<" & fld.FieldName & ">" & XDPCheckChar(fld.FieldValue(0)) & "</" & fld.FieldName & ">"
                                        End If
                                    End If
                                End If
                            Else
                                ' For a field whose name is Nothing, only image content is
                                ' written; a non-image field without a name is dropped.
                                If fld.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage Then
                                    If Not fld.ImageBase64 Is Nothing Then ' for Livecycle Designer ES2
                                        sXDP += "<" & fld.FieldName & " xfa:contentType=""" & If(fld.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(fld.FieldValue(0)), "image/jpg", fld.FieldValue(0)) & """ href="""">"
                                        sXDP += fld.ImageBase64
                                        sXDP += ("</" & fld.FieldName & ">")
                                    End If
                                End If
                            End If
                        Next
                        sXDP = sXDP & "</" & f.FormName & ">"
                    End If
                Next
            End If
            strTemp = sXDP & ""
        Catch ex As Exception
            ' Any exception discards everything built so far, logs under the source label
            ' "FDFDoc.WriteTemplates", and the caller receives an empty string.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.WriteTemplates", 1)
            strTemp = ""
        End Try
        Return strTemp
    End Function

    ''' <summary>
    ''' Produces the same flat, level-free layout as WriteXDPFormFields_OLD2, with identical naming,
    ''' field and image rules; on failure it logs the exception object itself and returns an empty
    ''' string.
    ''' </summary>
    Private Function WriteXDPFormFields_Original() As String
        Dim strTemp As String
        Dim sXDP As String
        Dim i As Integer
        sXDP = ""
        Try
            If _FDF.Count > 0 Then
                i = 0
                For Each f As FDFDoc In _FDF
                    i = i + 1
                    If f.struc_FDFFields.Count > 0 AndAlso f.struc_FDFFields.Count >= 1 Then
                        If (String.Concat(f.FormName, "") = "") Then
                            f.FormName = "Page" & i
                        End If
                        sXDP += "<" & f.FormName & ">"
                        For Each fld As FDFField In f.struc_FDFFields
                            If Not fld.FieldName Is Nothing Then
                                If fld.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage Then
                                    If Not fld.ImageBase64 Is Nothing Then ' for Livecycle Designer ES2
                                        sXDP += "<" & fld.FieldName & " xfa:contentType=""" & If(fld.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(fld.FieldValue(0)), "image/jpg", fld.FieldValue(0)) & """ href="""">"
                                        sXDP += fld.ImageBase64
                                        sXDP += ("</" & fld.FieldName & ">")
                                    End If
                                Else
                                    If fld.FieldValue.Count > 0 Then
                                        If String_IsNullOrEmpty(fld.FieldValue(0).ToString) Then
                                            sXDP = sXDP & "<" & fld.FieldName & "></" & fld.FieldName & ">"
                                        Else
                                            sXDP = sXDP & "<" & fld.FieldName & ">" & XDPCheckChar(fld.FieldValue(0)) & "</" & fld.FieldName & ">"
                                        End If
                                    End If
                                End If
                            Else
                                If fld.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage Then
                                    If Not fld.ImageBase64 Is Nothing Then ' for Livecycle Designer ES2
                                        sXDP += "<" & fld.FieldName & " xfa:contentType=""" & If(fld.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(fld.FieldValue(0)), "image/jpg", fld.FieldValue(0)) & """ href="""">"
                                        sXDP += fld.ImageBase64
                                        sXDP += ("</" & fld.FieldName & ">")
                                    End If
                                End If
                            End If
                        Next
                        sXDP = sXDP & "</" & f.FormName & ">"
                    End If
                Next
            End If
            strTemp = sXDP & ""
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            strTemp = ""
        End Try
        Return strTemp
    End Function

    ''' <summary>
    ''' Writes entries nested by FormLevel depth. It tracks the open elements in sPrevLevel, appends
    ''' deeper levels through WriteXDPSubforms, and after each entry closes elements down to the
    ''' depth of the next entry still to be written.
    ''' </summary>
    Private Function WriteXDPFormFields_Errors() As String
        Dim strTemp As String
        Dim sXDP As String
        Dim i As Integer
        Dim iCountFormName As Integer
        Dim iLevel As Integer
        Dim iPrevLevel As Integer
        Dim sPrevLevel As String()
        Dim sPrevForm As String()
        Dim iEndLevel As Integer
        Dim sEndLevel As String()

        ' Clears WrittenXDP on every entry first, so marks left by an earlier call do not suppress
        ' entries in this pass.
        For iLevel = 0 To _FDF.Count - 1
            Dim tmp As FDFDoc = _FDF.Item(iLevel)
            tmp.WrittenXDP = False
            _FDF.Item(iLevel) = tmp
        Next

        strTemp = ""
        Dim bIsAdded As Boolean = False
        iEndLevel = -1
        iPrevLevel = 0

        sXDP = ""
        Dim locForm As FDFDoc

        Try
            If _FDF.Count > 0 Then
                i = 0
                iCountFormName = 0

                sPrevForm = New String() {}
                sPrevLevel = New String() {}

                For Each f As FDFDoc In _FDF
                    ' The fallback name uses the list position: the entry at index 0 becomes
                    ' form1.
                    If String_IsNullOrEmpty(String.Concat(f.FormName, "")) Then
                        f.FormName = "form" & (i + 1)
                    End If
                    ' With no level set, the level is the form name alone, which gives depth 1.
                    If String_IsNullOrEmpty(String.Concat(f.FormLevel, "")) Then
                        f.FormLevel = String.Concat(f.FormName, "")
                    End If
                    'write form
                    If _FDF.Item(i).WrittenXDP = False AndAlso _FDF.Item(i).struc_FDFFields.Count > 0 Then
                        ' An error while writing this form is swallowed: text already appended for
                        ' it stays in sXDP, and the closing logic below still runs.
                        Try
                            iPrevLevel = iEndLevel
                            sPrevForm = sPrevLevel
                            ' Depth is the number of "/"-separated parts; for example,
                            ' "form1/page/sub" gives 3.
                            iEndLevel = f.FormLevel.Split("/").Length

                            ' Every written form opens its element, also after a deeper one.
                            sXDP = sXDP & "<" & f.FormName & ">"
                            ReDim Preserve sPrevLevel(iEndLevel - 1)
                            ' sPrevLevel holds, by depth, the elements still open: forms written
                            ' above this depth, Nothing where a path level opened none, and this
                            ' form last, so the closing loop below emits only opened names.
                            sPrevLevel(sPrevLevel.Length - 1) = f.FormName

                            strTemp = f.FormName
                            If f.struc_FDFFields.Count >= 1 Then
                                For Each fld As FDFField In f.struc_FDFFields
                                    If Not fld.FieldName Is Nothing Then
                                        If fld.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage Then
                                            If Not fld.ImageBase64 Is Nothing Then ' for Livecycle Designer ES2
                                                sXDP += "<" & fld.FieldName & " xfa:contentType=""" & If(fld.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(fld.FieldValue(0)), "image/jpg", fld.FieldValue(0)) & """ href="""">"
                                                sXDP += fld.ImageBase64
                                                sXDP += ("</" & fld.FieldName & ">")
                                            End If
                                        Else
                                            If fld.FieldValue.Count > 0 Then
                                                If String_IsNullOrEmpty(fld.FieldValue(0).ToString) Then
                                                    sXDP = sXDP & "<" & fld.FieldName & "></" & fld.FieldName & ">"
                                                Else
                                                    sXDP = sXDP & "<" & fld.FieldName & ">" & XDPCheckChar(fld.FieldValue(0)) & "</" & fld.FieldName & ">"
                                                End If
                                            End If
                                        End If
                                    Else
                                        If fld.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage Then
                                            If Not fld.ImageBase64 Is Nothing Then ' for Livecycle Designer ES2
                                                sXDP += "<" & fld.FieldName & " xfa:contentType=""" & If(fld.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(fld.FieldValue(0)), "image/jpg", fld.FieldValue(0)) & """ href="""">"
                                                sXDP += fld.ImageBase64
                                                sXDP += ("</" & fld.FieldName & ">")
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                            'insert subforms
                            sXDP += WriteXDPSubforms(f.FormLevel)
                        Catch ex As Exception
                        Finally

                        End Try

                        ' iNextNodes is the depth the output must return to before the next entry
                        ' opens its own element.
                        Dim iNextNodes As Integer = 0
                        Dim sNextLevel As String()
                        sNextLevel = New String() {}

                        ' The next entry's level may still be unset; it then counts as depth 1, the
                        ' depth its form name gets. On the last entry, or when the next one was
                        ' already written as a subform above or has no fields to write, every open
                        ' level is closed, down to depth 1.
                        If _FDF.Count - 1 > i AndAlso Not _FDF.Item(i + 1).WrittenXDP AndAlso _FDF.Item(i + 1).struc_FDFFields.Count > 0 Then
                            sNextLevel = (_FDF.Item(i + 1).FormLevel & "").Split("/")
                            iNextNodes = sNextLevel.Length
                        Else
                            iNextNodes = 1
                        End If

                        ' Closes from the current depth down to the next entry's depth. For
                        ' example, depth 3 followed by depth 2 closes sPrevLevel(2), then
                        ' sPrevLevel(1), each only if it was opened.
                        If iEndLevel >= iNextNodes Then
                            ' For example, at depth 2 with a next entry of depth 1, the loop
                            ' closes sPrevLevel(1) and then sPrevLevel(0), which also closes this
                            ' form's parent.
                            For iL = iEndLevel To iNextNodes Step -1
                                If sPrevLevel(iL - 1) IsNot Nothing Then sXDP = sXDP & "</" & sPrevLevel(iL - 1) & ">"
                                sPrevLevel(iL - 1) = Nothing
                            Next
                        End If
                    End If
                    ' The entry is marked written even when it had no fields and was skipped.
                    ' FDFDoc is a class, so the flag reaches the list entry without storing it
                    ' back, which would end the For Each over _FDF.
                    locForm = _FDF.Item(i)
                    locForm.WrittenXDP = True
                    i = i + 1
                Next

            End If
            ' Only a failure outside the per-form Try reaches the Catch below, and that discards
            ' the whole output.
            strTemp = sXDP & ""
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            strTemp = ""
        End Try
        Return strTemp
    End Function

#Region "XDP FormFields"
    ''' <summary>
    ''' Writes the XML form fields.
    ''' </summary>
    ''' <returns>String.</returns>
    Public Function WriteXMLFormFields() As String
        ' Runs in three steps: it numbers and unflags every entry, writes each eligible entry with
        ' its fields and any subforms, and finally flags every entry as written. Entry order in
        ' _FDF fixes the output order.
        Dim i As Integer = 0
        Dim iCountFormName As Integer = 0
        Dim strTemp As String = ""
        Dim ex As Exception
        Dim sXDP As String
        Dim sPrevFormLevel As String
        Dim sPrevWorkingFormLevel As String

        Try
            ' FormNumber is set to the list index on every entry, and any failure in this setup
            ' loop is cleared and ignored.
            For i = 0 To _FDF.Count - 1
                _FDF(i).FormNumber = i
                _FDF(i).WrittenXDP = False
            Next
            i = 0
        Catch ex
            Err.Clear()
        End Try

        i = 0

        Try
            For iLevel As Integer = 0 To _FDF.Count - 1
                Dim tmp As FDFDoc = _FDF.Item(iLevel)
                tmp.WrittenXDP = False
                _FDF.Item(iLevel) = tmp
            Next

            sXDP = ""
            sPrevFormLevel = ""

            If Me._FDF.Count > 0 Then
                For iLevel As Integer = 0 To _FDF.Count - 1
                    If (sPrevFormLevel = "" Or String_IsNullOrEmpty(_FDF.Item(iLevel).FormLevel) Or iLevel >= 0) Then
                        ' An entry is written when it has fields, or when XDPGetAllForms_FormLevel
                        ' returns more than one item for its level, and only if it is not already
                        ' flagged.
                        If (_FDF.Item(iLevel).struc_FDFFields.Count > 0 Or XDPGetAllForms_FormLevel(_FDF.Item(iLevel).FormLevel).Length > 1) And (_FDF.Item(iLevel).WrittenXDP = False) Then

                            If String_IsNullOrEmpty(String.Concat(_FDF.Item(iLevel).FormName, "")) Then
                                ' An unnamed first entry becomes "form1" here, so by the rule
                                ' below it gets no wrapper element and its fields land directly in
                                ' the output.
                                _FDF.Item(iLevel).FormName = "form" & (iLevel + 1)
                            End If

                            If String_IsNullOrEmpty(String.Concat(_FDF.Item(iLevel).FormLevel, "")) Then
                                _FDF.Item(iLevel).FormLevel = String.Concat(_FDF.Item(iLevel).FormName, "")
                            End If

                            'write form
                            If (_FDF.Item(iLevel).FormLevel Is Nothing) = False And iLevel >= 0 Then
                                Try
                                    ' Names "root" and "form1" get no wrapper. Other names lose
                                    ' their first bracketed index, so "Page1[0]" opens as <Page1>.
                                    If _FDF.Item(iLevel).FormName <> "root" And _FDF.Item(iLevel).FormName <> "form1" Then
                                        sXDP += "<" & ReplaceBracketsString(_FDF.Item(iLevel).FormName) & ">"
                                    End If
                                    strTemp = _FDF.Item(iLevel).FormName

                                    If _FDF.Item(iLevel).struc_FDFFields.Count >= 1 Then
                                        For Each fld As FDFField In _FDF.Item(iLevel).struc_FDFFields
                                            If Not fld.FieldName Is Nothing Then
                                                If fld.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage Then
                                                    If Not fld.ImageBase64 Is Nothing Then ' for Livecycle Designer ES2
                                                        ' The XML output uses a plain contentType attribute,
                                                        ' unlike the xfa:contentType of the XDP writers. An
                                                        ' empty or missing first value falls back to "image/jpg".
                                                        sXDP += "<" & fld.FieldName & " contentType=""" & If(fld.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(fld.FieldValue(0)), "image/jpg", fld.FieldValue(0)) & """ href="""">"
                                                        sXDP += fld.ImageBase64
                                                        sXDP += ("</" & fld.FieldName & ">")
                                                    End If
                                                Else
                                                    If fld.FieldValue.Count > 0 Then
                                                        ' Unlike the XDP writers, the first value is tested
                                                        ' directly rather than through ToString.
                                                        If String_IsNullOrEmpty(fld.FieldValue(0)) Then
                                                            sXDP = sXDP & "<" & fld.FieldName & "></" & fld.FieldName & ">"
                                                        Else
                                                            sXDP = sXDP & "<" & fld.FieldName & ">" & XDPCheckChar(fld.FieldValue(0)) & "</" & fld.FieldName & ">"
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                If fld.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage Then
                                                    If Not fld.ImageBase64 Is Nothing Then ' for Livecycle Designer ES2
                                                        sXDP += "<" & fld.FieldName & " contentType=""" & If(fld.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(fld.FieldValue(0)), "image/jpg", fld.FieldValue(0)) & """ href="""">"
                                                        sXDP += fld.ImageBase64
                                                        sXDP += ("</" & fld.FieldName & ">")
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If

                                Catch ex
                                    ' The rethrow runs the Finally block first, which still
                                    ' appends subforms and the closing tag, but the outer Catch
                                    ' then logs the error and returns an empty string.
                                    Throw New Exception(ex.Message, ex)
                                Finally
                                    'Add XSD blank code to force XML structure to close in proper order
                                    Try
                                        ' Looks one entry ahead: if the next level contains this
                                        ' level plus "/", for example "form1/page" followed by
                                        ' "form1/page/sub", the subforms are written inside this
                                        ' element before it closes. On the last entry, the
                                        ' out-of-range lookup is caught and cleared, so nothing is
                                        ' inserted.
                                        If ((_FDF.Item(iLevel + 1).FormLevel.Contains(_FDF.Item(iLevel).FormLevel & "/"))) Then
                                            sXDP = sXDP & WriteXMLSubforms(_FDF.Item(iLevel).FormLevel & "/")
                                        End If
                                    Catch ex
                                        Err.Clear()
                                    End Try

                                    ' A closing tag is written for every form but "root" and
                                    ' "form1", in step with the opening rule, also when the
                                    ' previous entry had the same level.
                                    If (_FDF.Item(iLevel).FormName <> "root") And (_FDF.Item(iLevel).FormName <> "form1") Then
                                        sXDP += "</" & ReplaceBracketsString(_FDF.Item(iLevel).FormName) & ">"
                                        ' The flag is set only for forms that received a closing
                                        ' tag, so "root" and "form1" entries stay unflagged until
                                        ' the final loop.
                                        _FDF.Item(iLevel).WrittenXDP = True
                                    End If
                                    sPrevFormLevel = _FDF.Item(iLevel).FormLevel
                                    sPrevWorkingFormLevel = _FDF.Item(iLevel).FormLevel
                                End Try
                            End If
                        End If
                    End If
                    i = i + 1
                Next
            End If

            Try
                ' Flags every entry as written, including skipped ones and "root" or "form1"
                ' entries, whatever WriteXMLSubforms did to the flags along the way.
                For i = 0 To _FDF.Count - 1
                    _FDF(i).WrittenXDP = True
                Next
                i = 0
            Catch ex
                Err.Clear()
            End Try

            ' Appending "" keeps the result a String even if sXDP were Nothing.
            strTemp = sXDP & ""
        Catch ex
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            strTemp = ""
        End Try

        Return strTemp
    End Function

    ''' <summary>
    ''' Replaces the brackets string.
    ''' </summary>
    ''' <param name="str">The string.</param>
    ''' <returns>String.</returns>
    Private Function ReplaceBracketsString(str As String) As String
        ' Removes the first bracketed part, matched lazily, so "item[2].x[3]" becomes "item.x[3]".
        ' Because String.Replace removes every copy of that exact text, "a[0]b[0]" becomes "ab".
        ' Input without brackets comes back unchanged, and if the regex call throws, for instance
        ' on Nothing, the input is returned as given.
        Dim sDefaultStr As String = str
        Try
            Dim rx As Regex = New Regex("\[(.*?)\]")
            Dim Matchres As Match = rx.Match(str)

            If Matchres.Success Then
                str = str.Replace("[" & Matchres.Groups(1).ToString & "]", "")
            End If

            Matchres = Nothing
            rx = Nothing

            Return str
        Catch ex As Exception
            Return sDefaultStr
        End Try
    End Function

    ''' <summary>
    ''' Get the number within the brackets.
    ''' </summary>
    ''' <param name="str">The string.</param>
    ''' <returns>String.</returns>
    Private Function GetNumberInBracketsString(str As String) As String
        ' Returns the text between the first pair of brackets without checking that it is numeric:
        ' "Page[2]" gives "2", "x[ab]" gives "ab", and input without brackets or a failing match
        ' gives "".
        Dim sDefaultStr As String = str
        Try
            Dim rx As Regex = New Regex("\[(.*?)\]")
            Dim Matchres As Match = rx.Match(str)
            If Matchres.Success Then
                Return Matchres.Groups(1).ToString
            Else
                Return ""
            End If

        Catch ex As Exception
            Return ""
        End Try
    End Function

#End Region

End Class
