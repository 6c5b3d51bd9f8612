' Builds the nested XML and XDP data text for a document's subforms from the form list _FDF, where
' each form has a slash-separated FormLevel path, a FormNumber, its fields and a WrittenXDP flag.
' Each writer fetches the forms under a level, opens an element for each qualifying form, writes
' its field values or base64 images, then calls itself one level deeper before closing the
' element. WrittenXDP on the _FDF entries is the shared state that keeps a form from being emitted
' twice; nothing here clears it, so a form flagged by one call is skipped by every later one. The
' one-argument WriteXMLSubforms starts a FormIndexSequence counter at zero, and the by-reference
' overloads carry that counter through the recursion, so after the first form each written form
' must repeat the last number or take the next one. Any error is logged through _FDFErrors and
' turns that call's result into an empty string.
#Region "Imports"

Imports System
Imports System.Collections.Generic
Imports System.Xml
Imports System.Text.RegularExpressions
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml
Imports iTextSharp.text

#End Region

Partial Public Class FDFDoc_Class

    Implements System.IDisposable

#Region "Variables/Properties"

#End Region

#Region "Read XML"

    ''' <summary>
    ''' Write FDFDoc to XML format
    ''' </summary>
    Private Function WriteXMLSubforms(ByVal formLevel As String, ByRef FormIndexSequence As Integer) As String
        ' Recursive worker for XML output. It writes each qualifying, unflagged form under
        ' formLevel as an element holding its field elements, then appends that form's children by
        ' calling itself with the form's level plus a slash. FormIndexSequence is shared by
        ' reference across every level of the recursion, so the last number accepted deep in a
        ' subtree decides which siblings the caller may still write afterwards.
        Try
            ' Counts the unflagged matching forms met at this level. It only feeds the fallback
            ' name below and restarts at zero in every recursive call.
            Dim subFormCount As Integer = 0
            Dim xmlSubForms As String = ""

            ' With no forms there is nothing to nest, so an empty string is returned and
            ' FormIndexSequence is left untouched.
            If _FDF Is Nothing OrElse _FDF.Count <= 0 Then
                Return ""
            End If

            ' The level is normalized to end in exactly one slash before the lookup, because
            ' TrimEnd strips every trailing slash first. For example, "a", "a/" and "a//" all ask
            ' for "a/".
            For Each forms As FDFDoc In Me.XDPGetAllForms_FormLevel(formLevel.TrimEnd("/") & "/")

                ' An unnamed form is renamed subform1 on the form object itself, before any
                ' filtering, so every element written later has a name.
                If String.IsNullOrEmpty(forms.FormName & "") Then
                    forms.FormName = "subform1"
                End If

                ' The prefix test uses formLevel as passed, not the normalized string, and it is
                ' case-sensitive. For example, a form at "Top/Sub" passes for "Top/" but not for
                ' "top/".
                If forms.FormLevel.StartsWith(formLevel) Then
                    'Either has a match or a match with children

                    If Not forms.WrittenXDP Then

                        ' A form qualifies when it has fields of its own or when the lookup on its
                        ' own level returns more than one form. An empty form that fails both
                        ' tests writes nothing but is still counted below. Or evaluates both
                        ' sides, so the second lookup always runs.
                        If forms.struc_FDFFields.Count > 0 Or Me.XDPGetAllForms_FormLevel(forms.FormLevel).Length > 1 Then
                            If String.IsNullOrEmpty(forms.FormName & "") Then
                                forms.FormName = "subform" & (subFormCount + 1)
                            End If
                            ' A form with no level takes its name as its level, so the recursive
                            ' call below searches under "<name>/".
                            If String.IsNullOrEmpty(forms.FormLevel & "") Then
                                forms.FormLevel = forms.FormName & ""
                            End If
                            'Now write out this forms children

                            If Not forms.WrittenXDP Then
                                ' Forms are accepted only as the next number, a repeat of the
                                ' current number, or any number while the sequence is 0. Example:
                                ' with FormIndexSequence 3, form 4 is written and the sequence
                                ' becomes 4, but form 6 ends this level's loop at once, leaving it
                                ' and all later forms at this level unwritten by this call.
                                If forms.FormNumber = FormIndexSequence + 1 Then
                                    FormIndexSequence = forms.FormNumber
                                ElseIf forms.FormNumber = FormIndexSequence Then
                                    FormIndexSequence = forms.FormNumber
                                ElseIf FormIndexSequence = 0 Then
                                    FormIndexSequence = forms.FormNumber
                                Else
                                    Exit For
                                End If


                                ' The form's element name passes through ReplaceBracketsString,
                                ' while field names below are written exactly as stored.
                                xmlSubForms &= "<" & ReplaceBracketsString(forms.FormName) & ">"
                                ' Fields are written before the recursive child call, so a form's
                                ' own values always come ahead of its nested subforms inside its
                                ' element.
                                Try
                                    For Each field As FDFField In forms.struc_FDFFields
                                        ' Named fields take one of two paths. Image fields go out
                                        ' with their base64 payload, and other fields are written
                                        ' only when they hold at least one value, using just the
                                        ' first value.
                                        If Not (field.FieldName Is Nothing) Then
                                            If field.FieldType = FieldType.FldLiveCycleImage Then
                                                ' An image field without base64 data produces no
                                                ' element at all.
                                                If Not (field.ImageBase64 Is Nothing) Then
                                                    ' The content type is taken from the first value and
                                                    ' defaults to image/jpg when that is empty or missing. The href
                                                    ' attribute stays empty because the image travels
                                                    ' inline as base64 text.
                                                    xmlSubForms &= "<" & field.FieldName & " contentType=""" & If(field.FieldValue.Count = 0 OrElse String.IsNullOrEmpty(field.FieldValue.Item(0)), "image/jpg", field.FieldValue.Item(0)) & """ href=""" & """>"
                                                    xmlSubForms &= field.ImageBase64

                                                    xmlSubForms &= "</" & field.FieldName & ">"
                                                End If
                                            Else

                                                If field.FieldValue.Count > 0 Then
                                                    ' An empty first value still yields an empty
                                                    ' element, so the field stays present in the output.
                                                    ' A non-empty value passes through XDPCheckChar
                                                    ' before it is placed between the tags.
                                                    If String.IsNullOrEmpty(field.FieldValue.Item(0).ToString()) Then
                                                        xmlSubForms &= "<" & field.FieldName & "></" & field.FieldName & ">"
                                                    Else
                                                        xmlSubForms &= "<" & field.FieldName & ">" & XDPCheckChar(field.FieldValue.Item(0)) & "</" & field.FieldName & ">"
                                                    End If
                                                End If
                                            End If
                                        ElseIf field.FieldType = FieldType.FldLiveCycleImage Then
                                            ' A field whose name is Nothing is still written when
                                            ' it is an image with base64 data, and any other
                                            ' unnamed field is dropped.
                                            If Not (field.ImageBase64 Is Nothing) Then
                                                xmlSubForms &= "<" & field.FieldName & " contentType=""" & If(field.FieldValue.Count = 0 OrElse String.IsNullOrEmpty(field.FieldValue.Item(0)), "image/jpg", field.FieldValue.Item(0)) & """ href=""" & """>"
                                                xmlSubForms &= field.ImageBase64

                                                xmlSubForms &= "</" & field.FieldName & ">"
                                            End If
                                        End If
                                    Next
                                    ' The flag is set on the _FDF entry at index FormNumber, so
                                    ' FormNumber is what ties this form to its slot. It is set
                                    ' before recursing so that any nested pass meeting this form
                                    ' again skips it.
                                    Me._FDF(forms.FormNumber).WrittenXDP = True

                                    ' The counter goes down by reference, so numbers accepted
                                    ' inside the children advance the sequence that this loop
                                    ' checks its next sibling against.
                                    xmlSubForms &= Me.WriteXMLSubforms(forms.FormLevel & "/", FormIndexSequence)
                                Catch ex As Exception
                                    ' Rewrapping keeps the message and the inner exception.
                                    ' Finally still runs, so the element is closed and flagged
                                    ' before the outer handler discards this level's whole result.
                                    Throw New Exception(ex.Message, ex)
                                Finally
                                    ' The element is closed and the form flagged even when field
                                    ' writing or recursion failed, so a failed form is not retried
                                    ' by a later pass.
                                    xmlSubForms &= "</" & ReplaceBracketsString(forms.FormName) & ">"
                                    Me._FDF(forms.FormNumber).WrittenXDP = True
                                End Try
                            End If


                        End If
                        ' Counted for each unflagged matching form that gets this far, written or
                        ' not. An Exit For above leaves the count unchanged.
                        subFormCount += 1
                    End If
                End If
            Next

            'Return the XML
            Return xmlSubForms & ""


        Catch ex As Exception
            ' Any error at this level, including one rethrown from the field loop, is logged as an
            ' internal error and drops all text built so far. A parent call receives the empty
            ' string and carries on with its own siblings.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Entry point for XML output. It follows the same walk as the by-reference overload but keeps
    ''' its own counter starting at 0, so the first qualifying form is accepted whatever its number.
    ''' From the first child level on, it hands that counter to the by-reference overload.
    ''' </summary>
    Private Function WriteXMLSubforms(ByVal formLevel As String) As String
        Try
            Dim subFormCount As Integer = 0
            Dim xmlSubForms As String = ""

            If _FDF Is Nothing OrElse _FDF.Count <= 0 Then
                Return ""
            End If

            ' Starting at 0 lets the first qualifying form set the sequence. For example, a first
            ' form numbered 2 makes the sequence 2, so only form 2 or 3 can be written next.
            Dim FormIndexSequence As Integer = 0

            ' Same one-slash normalization as the by-reference overload, so a trailing slash on
            ' the argument does not change the lookup.
            For Each forms As FDFDoc In Me.XDPGetAllForms_FormLevel(formLevel.TrimEnd("/") & "/")

                If String.IsNullOrEmpty(forms.FormName & "") Then
                    forms.FormName = "subform1"
                End If

                If forms.FormLevel.StartsWith(formLevel) Then
                    'Either has a match or a match with children

                    If Not forms.WrittenXDP Then

                        If forms.struc_FDFFields.Count > 0 Or Me.XDPGetAllForms_FormLevel(forms.FormLevel).Length > 1 Then
                            If String.IsNullOrEmpty(forms.FormName & "") Then
                                forms.FormName = "subform" & (subFormCount + 1)
                            End If
                            If String.IsNullOrEmpty(forms.FormLevel & "") Then
                                forms.FormLevel = forms.FormName & ""
                            End If
                            'Now write out this forms children

                            If Not forms.WrittenXDP Then
                                ' A form numbered 0 leaves the sequence at 0, so the "any number"
                                ' case stays open after it. For example, forms 0 and then 5 are
                                ' both accepted.
                                If forms.FormNumber = FormIndexSequence + 1 Then
                                    FormIndexSequence = forms.FormNumber
                                ElseIf forms.FormNumber = FormIndexSequence Then
                                    FormIndexSequence = forms.FormNumber
                                ElseIf FormIndexSequence = 0 Then
                                    FormIndexSequence = forms.FormNumber
                                Else
                                    Exit For
                                End If


                                xmlSubForms &= "<" & ReplaceBracketsString(forms.FormName) & ">"
                                Try
                                    For Each field As FDFField In forms.struc_FDFFields
                                        If Not (field.FieldName Is Nothing) Then
                                            If field.FieldType = FieldType.FldLiveCycleImage Then
                                                If Not (field.ImageBase64 Is Nothing) Then
                                                    xmlSubForms &= "<" & field.FieldName & " contentType=""" & If(field.FieldValue.Count = 0 OrElse String.IsNullOrEmpty(field.FieldValue.Item(0)), "image/jpg", field.FieldValue.Item(0)) & """ href=""" & """>"
                                                    xmlSubForms &= field.ImageBase64

                                                    xmlSubForms &= "</" & field.FieldName & ">"
                                                End If
                                            Else

                                                If field.FieldValue.Count > 0 Then
                                                    If String.IsNullOrEmpty(field.FieldValue.Item(0).ToString()) Then
                                                        xmlSubForms &= "<" & field.FieldName & "></" & field.FieldName & ">"
                                                    Else
                                                        xmlSubForms &= "<" & field.FieldName & ">" & XDPCheckChar(field.FieldValue.Item(0)) & "</" & field.FieldName & ">"
                                                    End If
                                                End If
                                            End If
                                        ElseIf field.FieldType = FieldType.FldLiveCycleImage Then
                                            If Not (field.ImageBase64 Is Nothing) Then
                                                xmlSubForms &= "<" & field.FieldName & " contentType=""" & If(field.FieldValue.Count = 0 OrElse String.IsNullOrEmpty(field.FieldValue.Item(0)), "image/jpg", field.FieldValue.Item(0)) & """ href=""" & """>"
                                                xmlSubForms &= field.ImageBase64

                                                xmlSubForms &= "</" & field.FieldName & ">"
                                            End If
                                        End If
                                    Next
                                    Me._FDF(forms.FormNumber).WrittenXDP = True

                                    ' Children are written by the by-reference overload with this
                                    ' call's counter, so numbering continues through the subtree
                                    ' and back to this loop.
                                    xmlSubForms &= Me.WriteXMLSubforms(forms.FormLevel & "/", FormIndexSequence)
                                Catch ex As Exception
                                    Throw New Exception(ex.Message, ex)
                                Finally
                                    xmlSubForms &= "</" & ReplaceBracketsString(forms.FormName) & ">"
                                    Me._FDF(forms.FormNumber).WrittenXDP = True
                                End Try
                            End If


                        End If
                        subFormCount += 1
                    End If
                End If
            Next

            'Return the XML
            Return xmlSubForms & ""


        Catch ex As Exception
            ' On error the whole output is lost: an internal error is logged and the caller
            ' receives an empty string.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' XDP variant of the by-reference XML walker, with the same filtering, number gate, flagging
    ''' and nesting. Image elements carry an xfa:contentType attribute instead of contentType, and
    ''' the recursion stays within this method, so a whole XDP subtree shares one FormIndexSequence.
    ''' </summary>
    Private Function WriteXDPSubforms(ByVal formLevel As String, ByRef FormIndexSequence As Integer) As String
        Try
            Dim subFormCount As Integer = 0
            Dim xmlSubForms As String = ""

            If _FDF Is Nothing OrElse _FDF.Count <= 0 Then
                Return ""
            End If

            ' Each level looks up forms under "<level>/", while the prefix check below still
            ' compares against the string exactly as passed.
            For Each forms As FDFDoc In Me.XDPGetAllForms_FormLevel(formLevel.TrimEnd("/") & "/")


                If String.IsNullOrEmpty(forms.FormName & "") Then
                    forms.FormName = "subform1"
                End If

                If forms.FormLevel.StartsWith(formLevel) Then
                    'Either has a match or a match with children

                    If Not forms.WrittenXDP Then

                        ' Same qualifying test as the XML writers: fields of its own, or more than
                        ' one form returned for its level.
                        If forms.struc_FDFFields.Count > 0 Or Me.XDPGetAllForms_FormLevel(forms.FormLevel).Length > 1 Then
                            If String.IsNullOrEmpty(forms.FormName & "") Then
                                forms.FormName = "subform" & (subFormCount + 1)
                            End If
                            If String.IsNullOrEmpty(forms.FormLevel & "") Then
                                forms.FormLevel = forms.FormName & ""
                            End If
                            'Now write out this forms children

                            If Not forms.WrittenXDP Then
                                ' Same number gate as the XML writers. For example, sequence 5
                                ' accepts form 5 or 6 and stops this level's loop on form 9.
                                If forms.FormNumber = FormIndexSequence + 1 Then
                                    FormIndexSequence = forms.FormNumber
                                ElseIf forms.FormNumber = FormIndexSequence Then
                                    FormIndexSequence = forms.FormNumber
                                ElseIf FormIndexSequence = 0 Then
                                    FormIndexSequence = forms.FormNumber
                                Else
                                    Exit For
                                End If


                                xmlSubForms &= "<" & ReplaceBracketsString(forms.FormName) & ">"
                                Try
                                    For Each field As FDFField In forms.struc_FDFFields
                                        If Not (field.FieldName Is Nothing) Then
                                            If field.FieldType = FieldType.FldLiveCycleImage Then
                                                If Not (field.ImageBase64 Is Nothing) Then
                                                    ' The xfa prefix on the attribute is only
                                                    ' namespace-valid if an enclosing element of the
                                                    ' final document declares that prefix. The href
                                                    ' stays empty, as in the XML writers.
                                                    xmlSubForms &= "<" & field.FieldName & " xfa:contentType=""" & If(field.FieldValue.Count = 0 OrElse String.IsNullOrEmpty(field.FieldValue.Item(0)), "image/jpg", field.FieldValue.Item(0)) & """ href=""" & """>"
                                                    xmlSubForms &= field.ImageBase64

                                                    xmlSubForms &= "</" & field.FieldName & ">"
                                                End If
                                            Else

                                                If field.FieldValue.Count > 0 Then
                                                    If String.IsNullOrEmpty(field.FieldValue.Item(0).ToString()) Then
                                                        xmlSubForms &= "<" & field.FieldName & "></" & field.FieldName & ">"
                                                    Else
                                                        ' Only the first value is used, and it passes
                                                        ' through XDPCheckChar before being placed between
                                                        ' the tags.
                                                        xmlSubForms &= "<" & field.FieldName & ">" & XDPCheckChar(field.FieldValue.Item(0)) & "</" & field.FieldName & ">"
                                                    End If
                                                End If
                                            End If
                                        ElseIf field.FieldType = FieldType.FldLiveCycleImage Then
                                            If Not (field.ImageBase64 Is Nothing) Then
                                                xmlSubForms &= "<" & field.FieldName & " xfa:contentType=""" & If(field.FieldValue.Count = 0 OrElse String.IsNullOrEmpty(field.FieldValue.Item(0)), "image/jpg", field.FieldValue.Item(0)) & """ href=""" & """>"
                                                xmlSubForms &= field.ImageBase64

                                                xmlSubForms &= "</" & field.FieldName & ">"
                                            End If
                                        End If
                                    Next
                                    ' Flagged before the child call so the nested lookup does not
                                    ' write this form a second time.
                                    Me._FDF(forms.FormNumber).WrittenXDP = True

                                    ' The same by-reference counter goes into the child call, so
                                    ' numbers accepted below advance the gate for this level's
                                    ' remaining siblings.
                                    xmlSubForms &= Me.WriteXDPSubforms(forms.FormLevel & "/", FormIndexSequence)
                                Catch ex As Exception
                                    Throw New Exception(ex.Message, ex)
                                Finally
                                    ' The closing tag is added even when an exception escapes, and
                                    ' the form stays flagged.
                                    xmlSubForms &= "</" & ReplaceBracketsString(forms.FormName) & ">"
                                    Me._FDF(forms.FormNumber).WrittenXDP = True
                                End Try
                            End If
                        End If
                        subFormCount += 1
                    End If
                End If
            Next

            'Return the XML
            Return xmlSubForms & ""


        Catch ex As Exception
            ' On error this level's text is dropped and an internal error is recorded. A parent
            ' call continues with the empty string.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Walks every entry of _FDF by position instead of using a level lookup. It writes forms whose
    ''' level contains formLevel, nests their children through WriteXDPSubforms, and finally flags
    ''' every form as written. FormIndexStart follows the position of the current entry and is used
    ''' to read that entry's flag.
    ''' </summary>
    Private Function WriteXDPSubforms_3D_Works_Good(ByVal formLevel As String) As String
        ' Declared outside the Try so the text accumulates over the whole loop. The Catch still
        ' returns an empty string rather than this partial text.
        Dim xmlSubForms As String = ""

        Try

            Dim subFormCount As Integer = 0
            ' Advanced by one for each entry, so it mirrors the index of the current form in _FDF.
            Dim FormIndexStart As Integer = 0

            ' There is no empty-list guard here. An empty list just skips the loop, and For Each
            ' over Nothing throws, which ends in the Catch with an empty result.
            For Each forms As FDFDoc In _FDF
                If String.IsNullOrEmpty(forms.FormName & "") Then
                    forms.FormName = "subform1"
                End If

                'Process all forms and write ONLY forms matching the provided formLevel

                'Start with ALL main level forms
                If formLevel = forms.FormLevel And FormIndexStart = -100 Then
                    If Not _FDF(FormIndexStart).WrittenXDP Then
                        If forms.struc_FDFFields.Count > 0 Then
                            If String.IsNullOrEmpty(forms.FormName & "") Then
                                forms.FormName = "subform" & (subFormCount + 1)
                            End If
                            If String.IsNullOrEmpty(forms.FormLevel & "") Then
                                forms.FormLevel = forms.FormName & ""
                            End If

                            'Now write out this forms children

                            If Not _FDF(FormIndexStart).WrittenXDP Then
                                If formLevel.ToLower <> forms.FormLevel.ToLower Then
                                    xmlSubForms &= "<" & forms.FormName & ">"
                                End If
                                Try
                                    For Each field As FDFField In forms.struc_FDFFields
                                        If Not (field.FieldName Is Nothing) Then
                                            If field.FieldType = FieldType.FldLiveCycleImage Then
                                                If Not (field.ImageBase64 Is Nothing) Then
                                                    xmlSubForms &= "<" & field.FieldName & " xfa:contentType=""" & If(field.FieldValue.Count = 0 OrElse String.IsNullOrEmpty(field.FieldValue.Item(0)), "image/jpg", field.FieldValue.Item(0)) & """ href=""" & """>"
                                                    xmlSubForms &= field.ImageBase64

                                                    xmlSubForms &= "</" & field.FieldName & ">"
                                                End If
                                            Else

                                                If field.FieldValue.Count > 0 Then
                                                    If String.IsNullOrEmpty(field.FieldValue.Item(0).ToString()) Then
                                                        xmlSubForms &= "<" & field.FieldName & "></" & field.FieldName & ">"
                                                    Else
                                                        xmlSubForms &= "<" & field.FieldName & ">" & XDPCheckChar(field.FieldValue.Item(0)) & "</" & field.FieldName & ">"
                                                    End If
                                                End If
                                            End If
                                        ElseIf field.FieldType = FieldType.FldLiveCycleImage Then
                                            If Not (field.ImageBase64 Is Nothing) Then
                                                xmlSubForms &= "<" & field.FieldName & " xfa:contentType=""" & If(field.FieldValue.Count = 0 OrElse String.IsNullOrEmpty(field.FieldValue.Item(0)), "image/jpg", field.FieldValue.Item(0)) & """ href=""" & """>"
                                                xmlSubForms &= field.ImageBase64

                                                xmlSubForms &= "</" & field.FieldName & ">"
                                            End If
                                        End If
                                    Next
                                    xmlSubForms &= Me.WriteXDPSubforms(forms.FormLevel)
                                Catch ex As Exception
                                    Throw New Exception(ex.Message, ex)
                                Finally
                                    If formLevel.ToLower <> forms.FormLevel.ToLower Then
                                        xmlSubForms &= "</" & forms.FormName & ">"
                                    End If
                                End Try
                            End If

                        End If
                        subFormCount += 1
                    End If
                ElseIf (Not String.IsNullOrEmpty(forms.FormLevel & "")) And (Not forms.FormLevel = "") Then
                    ' Forms already flagged are skipped, for example those written by the nested
                    ' WriteXDPSubforms call made for an earlier entry.
                    If Not forms.WrittenXDP Then

                        ' Matching is a case-sensitive substring test plus a depth test. For
                        ' example, formLevel "a/b" (two segments) matches "a/b", "a/b/c" and also
                        ' "x/a/b", but not "a". And evaluates both sides.
                        If forms.FormLevel.IndexOf(formLevel) >= 0 And forms.FormLevel.Split("/").Length >= formLevel.Split("/").Length Then

                            ' Only forms with fields of their own are written here. Unlike the
                            ' other writers, having children alone does not qualify a form.
                            If forms.struc_FDFFields.Count > 0 Then
                                If String.IsNullOrEmpty(forms.FormName & "") Then
                                    forms.FormName = "subform" & (subFormCount + 1)
                                End If
                                If String.IsNullOrEmpty(forms.FormLevel & "") Then
                                    forms.FormLevel = forms.FormName & ""
                                End If

                                'Now write out this forms children

                                If Not _FDF(FormIndexStart).WrittenXDP Then
                                    ' A form whose level equals formLevel, ignoring case, gets no
                                    ' wrapper element, so its fields land directly in the
                                    ' enclosing output. Deeper forms are wrapped in an element
                                    ' named by FormName as stored, without ReplaceBracketsString.
                                    If formLevel.ToLower <> forms.FormLevel.ToLower Then
                                        xmlSubForms &= "<" & forms.FormName & ">"
                                    End If
                                    Try
                                        For Each field As FDFField In forms.struc_FDFFields
                                            If Not (field.FieldName Is Nothing) Then
                                                If field.FieldType = FieldType.FldLiveCycleImage Then
                                                    If Not (field.ImageBase64 Is Nothing) Then
                                                        xmlSubForms &= "<" & field.FieldName & " xfa:contentType=""" & If(field.FieldValue.Count = 0 OrElse String.IsNullOrEmpty(field.FieldValue.Item(0)), "image/jpg", field.FieldValue.Item(0)) & """ href=""" & """>"
                                                        xmlSubForms &= field.ImageBase64

                                                        xmlSubForms &= "</" & field.FieldName & ">"
                                                    End If
                                                Else

                                                    If field.FieldValue.Count > 0 Then
                                                        If String.IsNullOrEmpty(field.FieldValue.Item(0).ToString()) Then
                                                            xmlSubForms &= "<" & field.FieldName & "></" & field.FieldName & ">"
                                                        Else
                                                            xmlSubForms &= "<" & field.FieldName & ">" & XDPCheckChar(field.FieldValue.Item(0)) & "</" & field.FieldName & ">"
                                                        End If
                                                    End If
                                                End If
                                            ElseIf field.FieldType = FieldType.FldLiveCycleImage Then
                                                If Not (field.ImageBase64 Is Nothing) Then
                                                    xmlSubForms &= "<" & field.FieldName & " xfa:contentType=""" & If(field.FieldValue.Count = 0 OrElse String.IsNullOrEmpty(field.FieldValue.Item(0)), "image/jpg", field.FieldValue.Item(0)) & """ href=""" & """>"
                                                    xmlSubForms &= field.ImageBase64

                                                    xmlSubForms &= "</" & field.FieldName & ">"
                                                End If
                                            End If
                                        Next
                                        ' Children come from WriteXDPSubforms on the form's own
                                        ' level. The forms it writes are flagged there, so later
                                        ' entries in this loop skip them.
                                        xmlSubForms &= Me.WriteXDPSubforms(forms.FormLevel)
                                    Catch ex As Exception
                                        Throw New Exception(ex.Message, ex)
                                    Finally
                                        ' The close mirrors the open: it is added only when a
                                        ' wrapper was opened, and also when field writing failed.
                                        If formLevel.ToLower <> forms.FormLevel.ToLower Then
                                            xmlSubForms &= "</" & forms.FormName & ">"
                                        End If
                                    End Try
                                End If

                            End If
                            ' Counted for every unflagged form with a non-empty level, whether or
                            ' not it passed the level and field tests.
                            subFormCount += 1
                        End If

                    End If
                End If

                ' Advanced for every entry, matched or not, so it keeps equal to the entry's
                ' index.
                FormIndexStart += 1
            Next

            Try
                ' After the walk every form is flagged as written, including forms that did not
                ' match, so any later writer call skips all of them.
                For FormIndexStart = 0 To _FDF.Count - 1
                    _FDF(FormIndexStart).WrittenXDP = True
                Next
                FormIndexStart = 0
            Catch ex As Exception
                ' A failure while flagging is cleared and ignored, so the text built by the loop
                ' is still returned.
                Err.Clear()
            End Try


            Return xmlSubForms & ""


        Catch ex As Exception
            ' Errors from the loop are logged as internal, and the text built so far is discarded
            ' in favour of an empty string.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return ""
        End Try

    End Function


#End Region

End Class
