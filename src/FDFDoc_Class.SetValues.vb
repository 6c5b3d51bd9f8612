' Sets field values, option lists and actions on the FDF and XDP documents held in _FDF. Each
' method updates a matching entry if it finds one and otherwise hands the data to an add method
' (FDFAddField, XDPAddField, FDFAddOptField, FDFAddJSAction or FDFAddSubmitAction). The FDF
' methods work on the document at index _CurFDFDoc and compare field names exactly. The XDP
' methods reach forms through XDPForm, XDPGetAllForms_FormLevel or a scan of all of _FDF, and
' compare field names ignoring case. Almost all of each set method runs inside a Try whose Catch
' logs the exception to _FDFErrors as FDFErcInternalError, so callers learn of failure from that
' list rather than from a thrown exception.
Imports System
Imports System.Text
Imports System.Xml.XPath
Imports Microsoft.VisualBasic

Partial Public Class FDFDoc_Class
    Implements IDisposable

#Region "Private functions "
    ''' <summary>
    ''' Undoes the backslash escapes in one string: escaped parentheses and apostrophes lose their
    ''' backslash, and "\r" or a backslash before a line break becomes vbCrLf. An empty input
    ''' returns "" at once.
    ''' </summary>
    Private Function FDFCheckCharReverse(strINPUT As String) As String

        If strINPUT.Length <= 0 Then
            Return ""
        End If

        Dim strOUTPUT As String = strINPUT

        ''''''' the order of this is important!!!!
        ' An escaped backslash is held as Chr(0) until the end, so the backslash it leaves is not
        ' read again as the start of "\r" or another escape.
        strOUTPUT = strOUTPUT.Replace("\\", Chr(0))
        ' Example: "f\(x\)" becomes "f(x)". A doubled backslash, already hidden as Chr(0), cannot
        ' pair with the parenthesis here.
        strOUTPUT = strOUTPUT.Replace("\" & "(", "(")
        strOUTPUT = strOUTPUT.Replace("\" & ")", ")")
        strOUTPUT = strOUTPUT.Replace("\r", vbCrLf)
        strOUTPUT = strOUTPUT.Replace("\" & Environment.NewLine, vbCrLf)
        strOUTPUT = strOUTPUT.Replace("\" & vbCr, vbCrLf)
        strOUTPUT = strOUTPUT.Replace("\" & vbLf, vbCrLf)
        strOUTPUT = strOUTPUT.Replace("\" & "'" & "", "'" & "")
        ' A backslash before the typographic apostrophe yields a plain apostrophe, so both
        ' apostrophe forms come out the same.
        strOUTPUT = strOUTPUT.Replace("\" & "’", "'")
        Return strOUTPUT.Replace(Chr(0), "\")
    End Function
    ''' <summary>
    ''' Array form of FDFCheckCharReverse. It returns a new array of the same length with each
    ''' element unescaped in order, and returns Nothing for an empty array. Here "\r" is replaced
    ''' after the line-break escapes rather than before them.
    ''' </summary>
    Private Function FDFCheckCharReverse2(strINPUT As String()) As String()
        Dim i As Integer
        If strINPUT.Length <= 0 Then
            Return Nothing
        End If

        ' i starts at 0 by default and rises with the For Each, so output element i lines up with
        ' input element i.
        Dim strOUTPUT(strINPUT.Length - 1) As String
        Dim strOUTPut2 As String
        For Each strINPUT2 As String In strINPUT
            strOUTPut2 = strINPUT2
            ''''''' the order of this is important!!!!
            strOUTPut2 = strOUTPut2.Replace("\\", Chr(0))
            strOUTPut2 = strOUTPut2.Replace("\" & "(", "(")
            strOUTPut2 = strOUTPut2.Replace("\" & ")", ")")
            strOUTPut2 = strOUTPut2.Replace("\" & "'" & "", "'" & "")
            strOUTPut2 = strOUTPut2.Replace("\" & "’", "'")
            strOUTPut2 = strOUTPut2.Replace("\" & Environment.NewLine, vbCrLf)
            strOUTPut2 = strOUTPut2.Replace("\" & vbCr, vbCrLf)
            strOUTPut2 = strOUTPut2.Replace("\" & vbLf, vbCrLf)
            strOUTPut2 = strOUTPut2.Replace("\r", vbCrLf)
            ' Example: the element a, backslash, backslash, r becomes a, Chr(0), r; no "\r" is
            ' left to match; the result is a, backslash, r.
            strOUTPUT(i) = strOUTPut2.Replace(Chr(0), "\") & ""
            i += 1
        Next strINPUT2

        Return strOUTPUT
    End Function

#End Region

#Region " FDF Methods dealing with Acrobat Specific Fields and Values "

    ''' <summary>
    ''' Stores a JavaScript action for a field in the current document. The script is first
    ''' unescaped by FDFCheckCharReverse and then passed through FDFCheckChar, so the stored text is
    ''' FDFCheckChar's form of the unescaped script. These two calls run before the Try, so an
    ''' exception from them reaches the caller.
    ''' </summary>
    Public Sub FDFSetJavaScriptAction(FieldName As String, whichTrigger As FDFActionTrigger, theScript As String)
        Dim theScript2 = FDFCheckCharReverse(theScript)
        theScript2 = FDFCheckChar(theScript2)
        theScript = theScript2
        Dim Found As Boolean = False
        Try
            If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
                For Each f As FDFActions In _FDF(_CurFDFDoc).struc_FDFActions
                    ' An existing action is updated only when its field name matches and both the
                    ' requested and the stored trigger are FDFUp. Any other trigger always ends in
                    ' FDFAddJSAction, which gives the field a further action.
                    If f.FieldName = FieldName And (whichTrigger = FDFActionTrigger.FDFUp And f.Trigger = whichTrigger) Then
                        f.Trigger = whichTrigger
                        f.JavaScript_URL = theScript
                        f.ActionType = ActionTypes.JavaScript
                        Found = True
                        ' Exit Sub ends the method at the first match, so a later action with the
                        ' same field and trigger is left unchanged.
                        Exit Sub
                    End If
                Next f
            End If

            If Found = False Then
                FDFAddJSAction(FieldName, whichTrigger, theScript)
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same update-or-add pattern as FDFSetJavaScriptAction, but it stores a submit URL with
    ''' ActionType Submit. The URL is stored as given, with no escaping step.
    ''' </summary>
    Public Sub FDFSetSubmitFormAction(FieldName As String, whichTrigger As FDFActionTrigger, ByVal URL As String)
        Dim Found As Boolean = False
        Try
            If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
                For Each f As FDFActions In _FDF(_CurFDFDoc).struc_FDFActions
                    ' Both the requested trigger and the stored one must be FDFUp for an update; a
                    ' non-FDFUp trigger always adds a new submit action.
                    If f.FieldName = FieldName And (whichTrigger = FDFActionTrigger.FDFUp And f.Trigger = FDFActionTrigger.FDFUp) Then
                        f.Trigger = whichTrigger
                        f.JavaScript_URL = URL
                        f.ActionType = ActionTypes.Submit
                        Found = True
                        Exit Sub
                    End If
                Next f
            End If ''' if the count >0 thing is not executed in case it is 0 then execute the FDFAddAction

            If Found = False Then
                FDFAddSubmitAction(FieldName, whichTrigger, URL)
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try

    End Sub
    ''' <summary>
    ''' Searches the current document's XDP action list rather than its FDF action list. The
    ''' requested trigger is paired with the stored XDP trigger: FDFUp matches a stored MouseDown,
    ''' and any other requested trigger matches any stored trigger that is not MouseDown.
    ''' </summary>
    Private Sub XDPSetSubmitFormAction(FieldName As String, whichTrigger As FDFActionTrigger, ByVal URL As String)
        Dim Found As Boolean = False
        Try
            ' A Nothing action list skips the search and goes straight to the add.
            If _FDF(_CurFDFDoc).struc_XDPActions IsNot Nothing Then
                For Each f As XDPActions In _FDF(_CurFDFDoc).struc_XDPActions
                    If f.FieldName = FieldName And (whichTrigger = FDFActionTrigger.FDFUp And f.Trigger = XDPActionTrigger.MouseDown) Then
                        f.Trigger = whichTrigger
                        f.JavaScript_URL = URL
                        f.ActionType = ActionTypes.Submit
                        Found = True
                        Exit Sub
                    ElseIf f.FieldName = FieldName And ((Not whichTrigger = FDFActionTrigger.FDFUp) And (Not f.Trigger = XDPActionTrigger.MouseDown)) Then
                        f.Trigger = whichTrigger
                        f.JavaScript_URL = URL
                        f.ActionType = ActionTypes.Submit
                        Found = True
                        Exit Sub
                    End If
                Next f
            End If ''' if the count >0 thing is not executed in case it is 0 then execute the FDFAddAction

            If Found = False Then
                ' When nothing matches, the new action is added through FDFAddSubmitAction, the
                ' same add method FDFSetSubmitFormAction uses.
                FDFAddSubmitAction(FieldName, whichTrigger, URL)
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sets a single text value on the first field in the current document whose name matches
    ''' exactly. The matched field's value list is emptied and given the FDFCheckChar form of the
    ''' value. FDFEmpty is not read.
    ''' </summary>
    Public Sub FDFSetValue(FieldName As String, FieldValue As String, Optional FDFEmpty As Boolean = False, Optional FieldEnabled As Boolean = True)
        Dim Found As Boolean = False
        Try
            ' With no fields yet, the loop is skipped and the value goes straight to FDFAddField
            ' as a new textual field.
            If _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 Then
                For Each f As FDFField In _FDF(_CurFDFDoc).struc_FDFFields
                    If f.FieldName = FieldName Then
                        f.FieldValue.Clear()
                        f.FieldValue.Add(FDFCheckChar(FieldValue))
                        f.FieldEnabled = FieldEnabled
                        Found = True
                        Exit Sub
                    End If
                Next f
            End If ''' if the count >0 thing is not executed in case it is 0 then the value is not sent to the fdf
            If Found = False Then
                ' The new field is always added as enabled (the True after FldTextual), whatever
                ' FieldEnabled holds. The value is passed without the FDFCheckChar call used on
                ' the update path.
                FDFAddField(FieldName, FieldValue, FieldType.FldTextual, True, True)
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Object overload. The value is turned into a string for the update path, and an updated field
    ''' is always set enabled.
    ''' </summary>
    Public Sub FDFSetValue(FieldName As String, FieldValue As Object)
        Dim Found As Boolean = False
        Try

            ' Concatenating with "" turns Nothing into "" before CStr, so a Nothing value stores
            ' an empty string rather than throwing.
            Dim strFieldValue As String = CStr(FieldValue & "") & ""
            If _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 Then
                For Each f As FDFField In _FDF(_CurFDFDoc).struc_FDFFields
                    If f.FieldName = FieldName Then
                        f.FieldValue.Clear()
                        f.FieldValue.Add(FDFCheckChar(strFieldValue))
                        f.FieldEnabled = True
                        Found = True
                        Exit Sub
                    End If
                Next f
            End If ''' if the count >0 thing is not executed in case it is 0 then the value is not sent to the fdf
            If Found = False Then
                ' The add path passes the original object, not strFieldValue, to the Object
                ' overload of FDFAddField.
                FDFAddField(FieldName, FieldValue)
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the value of a field in the XDP form returned by XDPForm(FormName). Field names are
    ''' compared without regard to case, and the value is stored unescaped.
    ''' </summary>
    Public Sub XDPSetValue(FieldName As String, FieldValue As String, FormName As String, Optional FDFEmpty As Boolean = False, Optional FieldEnabled As Boolean = True)
        Dim Found As Boolean = False
        Dim tmpStruc_XDPForms As FDFDoc
        Dim tmpCount As Integer
        Try
            tmpStruc_XDPForms = New FDFDoc
            tmpStruc_XDPForms = XDPForm(FormName)
            ' A Nothing FormName is read as "no such form": the method then neither updates nor
            ' adds, and it logs no error.
            If tmpStruc_XDPForms.FormName IsNot Nothing Then
                If tmpStruc_XDPForms.struc_FDFFields IsNot Nothing Then
                    If tmpStruc_XDPForms.struc_FDFFields.Count >= 1 Then
                        For tmpCount = 0 To tmpStruc_XDPForms.struc_FDFFields.Count - 1
                            ' Fields with an empty or Nothing name are passed over, so ToLower is
                            ' never called on a Nothing name.
                            If Not String_IsNullOrEmpty(XDPForm(FormName).struc_FDFFields(tmpCount).FieldName) Then
                                ' Example: "Total" matches a stored "TOTAL". Only the first such
                                ' field in the form is changed before Exit Sub.
                                If XDPForm(FormName).struc_FDFFields(tmpCount).FieldName.ToLower() = FieldName.ToLower() Then
                                    XDPForm(FormName).struc_FDFFields(tmpCount).FieldValue.Clear()
                                    XDPForm(FormName).struc_FDFFields(tmpCount).FieldValue.Add(FieldValue)
                                    XDPForm(FormName).struc_FDFFields(tmpCount).FieldEnabled = FieldEnabled
                                    Found = True
                                    Exit Sub
                                End If
                            End If
                        Next
                    End If ''' if the count >=1 thing is not executed in case it is 0 then adds the new field ---
                End If
                If Found = False Then
                    ' The add targets the form by the FormName that XDPForm returns, not by the
                    ' FormName argument, so the stored spelling of the name is used.
                    XDPAddField(FieldName, FieldValue, XDPForm(FormName).FormName, FieldType.FldTextual, True, True)
                End If
            End If ''' in case this form doesn't exist

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the value of every field, in every document in _FDF, whose name matches without regard
    ''' to case. Unlike the other overloads, the loop does not stop at the first match.
    ''' </summary>
    Public Sub XDPSetValue(FieldName As String, FieldValue As String, Optional FDFEmpty As Boolean = False, Optional FieldEnabled As Boolean = True)
        Dim Found As Boolean = False
        Dim tmpStruc_XDPForms As FDFDoc
        Dim tmpCountForms As Integer
        Dim StartIndex As Integer
        Try
            tmpStruc_XDPForms = New FDFDoc
            tmpCountForms = 0


            If _FDF.Count > 0 Then

                ' StartIndex runs alongside the For Each, so _FDF(StartIndex) is the same document
                ' as tmpStruc_XDPForms. It is used to write back into the list.
                StartIndex = -1 '--- need to start at 0

                For Each tmpStruc_XDPForms In _FDF
                    StartIndex += 1
                    If tmpStruc_XDPForms.struc_FDFFields IsNot Nothing Then
                        If (tmpStruc_XDPForms.struc_FDFFields.Count >= 1) Then '---- for every form there can be more fields that "should" have the same name
                            Dim tmpCount As Integer
                            For tmpCount = 0 To _FDF(StartIndex).struc_FDFFields.Count - 1
                                If Not String_IsNullOrEmpty(_FDF(StartIndex).struc_FDFFields(tmpCount).FieldName) Then
                                    If _FDF(StartIndex).struc_FDFFields(tmpCount).FieldName.ToLower() = FieldName.ToLower() Then
                                        _FDF(StartIndex).struc_FDFFields(tmpCount).FieldValue.Clear()
                                        _FDF(StartIndex).struc_FDFFields(tmpCount).FieldValue.Add(FieldValue)
                                        _FDF(StartIndex).struc_FDFFields(tmpCount).FieldEnabled = FieldEnabled
                                        ' Found stays True once set, and the scan goes on, so a
                                        ' name used in three forms gets all three values replaced.
                                        Found = True
                                    End If
                                End If
                            Next

                        End If ''' if the count >=1 thing is not executed in case it is 0 it does not need to add a field with the same name over and over
                    End If
                Next tmpStruc_XDPForms
                If Found = True Then
                    Exit Sub
                End If
            Else

                ' This Else runs only when _FDF is empty. A non-XDP document type logs
                ' FDFErcFieldNotFound and returns; an XDP type falls through to the add below.
                If (_FDF(_CurFDFDoc).DocType <> FDFDocType.XDPForm) Then
                    _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field (" & FieldName & ") Not Found", "FDFDoc.FDFSetValue", 1)
                    Exit Sub
                End If
            End If

            If (Found = False) Then
                ' When _FDF has documents but none holds the name, the field is added to the form
                ' named by the current document.
                XDPAddField(FieldName, FieldValue, _FDF(_CurFDFDoc).FormName, FieldType.FldTextual, True, True)
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the field that matches both the name (ignoring case) and FieldNum. If none matches, it
    ''' adds one through XDPAddField with the name, number and value. As the comment inside
    ''' explains, the add may first change _CurFDFDoc.
    ''' </summary>
    Public Sub XDPSetValue(FieldName As String, FieldNumber As Integer, FieldValue As String, Optional FDFEmpty As Boolean = False, Optional FieldEnabled As Boolean = True)
        Dim Found As Boolean = False
        Dim tmpStruc_XDPForms As FDFDoc
        Dim tmpCountForms As Integer
        Dim StartIndex As Integer
        ' Starts as the current document so that, when no name matched anywhere, the assignment at
        ' skip2 leaves _CurFDFDoc unchanged.
        Dim AddToFDFDoc As Integer = _CurFDFDoc
        Try
            tmpStruc_XDPForms = New FDFDoc
            tmpCountForms = 0

            If _FDF.Count > 0 Then
                ' When the current document has a FormName and is an XDP form, no search is made:
                ' control falls through to skip2, where the current form is updated or added to.
                If Not String_IsNullOrEmpty(_FDF(_CurFDFDoc).FormName) Then
                    If (_FDF(_CurFDFDoc).DocType <> FDFDocType.XDPForm) Then
                        ' A current document that has a FormName but is not an XDP form jumps to
                        ' skip. There it logs FDFErcFieldNotFound and returns without any search.
                        GoTo skip
                    End If
                Else
                    StartIndex = -1 '--- need to start at 0
                    For Each tmpStruc_XDPForms In _FDF
                        StartIndex += 1
                        If tmpStruc_XDPForms.struc_FDFFields IsNot Nothing Then
                            If (tmpStruc_XDPForms.struc_FDFFields.Count >= 1) Then '---- for every form there can be more fields that "should" have the same name
                                Dim tmpCount As Integer
                                For tmpCount = 0 To _FDF(StartIndex).struc_FDFFields.Count - 1
                                    If Not String_IsNullOrEmpty(_FDF(StartIndex).struc_FDFFields(tmpCount).FieldName) Then
                                        If _FDF(StartIndex).struc_FDFFields(tmpCount).FieldName.ToLower() = FieldName.ToLower() Then
                                            If _FDF(StartIndex).struc_FDFFields(tmpCount).FieldNum = FieldNumber Then
                                                _FDF(StartIndex).struc_FDFFields(tmpCount).FieldValue.Clear()
                                                _FDF(StartIndex).struc_FDFFields(tmpCount).FieldValue.Add(FieldValue)
                                                _FDF(StartIndex).struc_FDFFields(tmpCount).FieldEnabled = FieldEnabled
                                                Found = True
                                                ' The first field that matches both name and number
                                                ' is updated, and the method ends with _CurFDFDoc
                                                ' untouched.
                                                Exit Sub
                                            Else
                                                ' A field whose name matches but whose FieldNum
                                                ' differs marks its form and the search goes on;
                                                ' when no form holds the number, skip2 makes the
                                                ' last such form current and adds the field there.
                                                ' An update leaves the current form as it was.
                                                AddToFDFDoc = StartIndex 'this will set the current reference object to the index of this foreach loop to add a new field
                                                '---- this MUST be set to so theXDPAddField will add to the right "Document" child.
                                            End If
                                        End If
                                    End If
                                Next

                            End If ''' if the count >=1 thing is not executed in case it is 0 it does not need to add a field with the same name over and over
                        End If
                    Next tmpStruc_XDPForms
                    ' After a full scan with no exact match, control joins the path taken when the
                    ' current document is a named XDP form.
                    GoTo skip2


                End If
            Else
skip:
                ' Also reached when _FDF is empty. The error's source text reads
                ' FDFDoc.FDFSetValue although this is XDPSetValue.
                _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field (" & FieldName & ") Not Found", "FDFDoc.FDFSetValue", 1)
                Return
            End If
skip2:
            ' Updates the field of this name and number in the current form, or adds it there.
            If (Found = False) Then
                ' Example: forms 0 to 2 hold the name with other numbers in forms 0 and 2, so
                ' AddToFDFDoc ends at 2. _CurFDFDoc becomes 2, stays 2 after the call, and later
                ' FDF calls act on that form.
                _CurFDFDoc = AddToFDFDoc
                XDPAddField(FieldName, FieldNumber, FieldValue)
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the FormName overload, but the form is picked by XDPForm(FormNumber). Again, a
    ''' Nothing FormName means the form is absent, and nothing is done and no error logged.
    ''' </summary>
    Public Sub XDPSetValue(FieldName As String, FieldValue As String, FormNumber As Integer, Optional FDFEmpty As Boolean = False, Optional FieldEnabled As Boolean = True)
        Dim Found As Boolean = False
        Dim tmpStruc_XDPForms As FDFDoc
        Dim tmpCount As Integer
        Try
            tmpStruc_XDPForms = New FDFDoc

            tmpStruc_XDPForms = XDPForm(FormNumber)
            If tmpStruc_XDPForms.FormName IsNot Nothing Then
                If tmpStruc_XDPForms.struc_FDFFields IsNot Nothing Then
                    If tmpStruc_XDPForms.struc_FDFFields.Count >= 1 Then
                        ' The count for the loop is read again through XDPForm(FormNumber), and
                        ' each write goes through that call, not through tmpStruc_XDPForms.
                        For tmpCount = 0 To XDPForm(FormNumber).struc_FDFFields.Count - 1
                            If Not String_IsNullOrEmpty(XDPForm(FormNumber).struc_FDFFields(tmpCount).FieldName) Then
                                If XDPForm(FormNumber).struc_FDFFields(tmpCount).FieldName.ToLower() = FieldName.ToLower() Then
                                    XDPForm(FormNumber).struc_FDFFields(tmpCount).FieldValue.Clear()
                                    XDPForm(FormNumber).struc_FDFFields(tmpCount).FieldValue.Add(FieldValue)
                                    XDPForm(FormNumber).struc_FDFFields(tmpCount).FieldEnabled = FieldEnabled
                                    Found = True
                                    Exit Sub
                                End If
                            End If
                        Next
                    End If ''' if the count >=1 thing is not executed in case it is 0 then adds the new field ---
                End If
                If Found = False Then
                    XDPAddField(FieldName, FieldValue, XDPForm(FormNumber).FormName, FieldType.FldTextual, True, True)
                End If
            End If '' in case it doesn't exist the form on the FormNumber specified
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub
    ''' <summary>
    ''' For each form that XDPGetAllForms_FormLevel returns for FormLevel, it replaces every
    ''' matching field's value or adds the field. Each change is written back through XDPForm(form's
    ''' FormNumber).
    ''' </summary>
    Public Sub XDPSetAllSubformValues(FieldName As String, FieldValue As String, FormLevel As String, Optional FDFEmpty As Boolean = False, Optional FieldEnabled As Boolean = True)
        Dim Found As Boolean = False
        Dim tmpStruc_XDPForms As FDFDoc
        Dim tmpCount As Integer
        Try
            tmpStruc_XDPForms = New FDFDoc

            For Each tmpStruc_XDPForms In XDPGetAllForms_FormLevel(FormLevel)
                ' Found is reset for each form, so the decision to add is made per form and not
                ' for the whole set.
                Found = False
                If tmpStruc_XDPForms.FormName IsNot Nothing Then
                    If tmpStruc_XDPForms.struc_FDFFields IsNot Nothing Then
                        ' A form with a Nothing or empty field list skips the search and so always
                        ' gets the field added.
                        If tmpStruc_XDPForms.struc_FDFFields.Count >= 1 Then
                            ' StartsWith is case-sensitive. Example: FormLevel "form1" passes
                            ' "form1.sub2" but not "Form1.sub2", and a form that fails this test
                            ' gets the field added even if it already holds it.
                            If (tmpStruc_XDPForms.FormLevel.StartsWith(FormLevel)) Then
                                For tmpCount = 0 To tmpStruc_XDPForms.struc_FDFFields.Count - 1
                                    If Not String_IsNullOrEmpty(tmpStruc_XDPForms.struc_FDFFields(tmpCount).FieldName) Then
                                        If tmpStruc_XDPForms.struc_FDFFields(tmpCount).FieldName.ToLower() = FieldName.ToLower() Then
                                            XDPForm(tmpStruc_XDPForms.FormNumber).struc_FDFFields(tmpCount).FieldValue.Clear()
                                            XDPForm(tmpStruc_XDPForms.FormNumber).struc_FDFFields(tmpCount).FieldValue.Add(FieldValue)
                                            XDPForm(tmpStruc_XDPForms.FormNumber).struc_FDFFields(tmpCount).FieldEnabled = FieldEnabled
                                            Found = True
                                        End If
                                    End If
                                Next
                            End If
                        End If ''' if the count >=1 thing is not executed in case it is 0 then adds the new field ---
                    End If
                    ' A form without the field gets a new one, including forms whose FormLevel
                    ' fails the prefix test.
                    If Found = False Then
                        XDPAddField(FieldName, FieldValue, XDPForm(tmpStruc_XDPForms.FormNumber).FormName, FieldType.FldTextual, True, True)
                    End If
                End If ''' in case this form doesn't exist
            Next
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Byte-array variant of FDFSetValue for the current document. Each byte is turned into one
    ''' character with Chr, and the joined text goes through FDFCheckChar on both the update and the
    ''' add path.
    ''' </summary>
    Private Sub FDFSetValueByte(FieldName As String, FieldValue As Byte(), Optional FDFEmpty As Boolean = False, Optional FieldEnabled As Boolean = True)
        Dim Found As Boolean = False
        Try
            Dim strFieldValue As New StringBuilder()
            Dim strFieldValue2 As String = ""
            If _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 Then
                For Each f As FDFField In _FDF(_CurFDFDoc).struc_FDFFields
                    If f.FieldName = FieldName Then
                        f.FieldValue.Clear()
                        ' The bytes are converted only after a match, and the update path exits,
                        ' so the builder is still empty when the add path below fills it.
                        For Each bIn In FieldValue
                            ' Chr maps bytes above 127 through the current ANSI code page, so the
                            ' characters stored for those bytes depend on the machine's settings.
                            ' An empty array gives an empty string.
                            strFieldValue2 = Chr(bIn)
                            strFieldValue.Append(strFieldValue2)
                        Next
                        f.FieldValue.Add(FDFCheckChar(strFieldValue.ToString()))
                        f.FieldEnabled = FieldEnabled
                        Found = True
                        Exit Sub
                    End If
                Next f
            End If ''' if the count >0 thing is not executed in case it is 0 then the value is not sent to the fdf
            If Found = False Then
                For Each bIn In FieldValue
                    strFieldValue2 = Chr(bIn)
                    strFieldValue.Append(strFieldValue2)
                Next
                FDFAddField(FieldName, FDFCheckChar(strFieldValue.ToString()), FieldType.FldTextual, True, True)
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Replaces a field's value list with several values and marks the field FldMultiSelect. The
    ''' values are stored as given, without FDFCheckChar.
    ''' </summary>
    Public Sub FDFSetValues(FieldName As String, FieldValues() As String, Optional FieldEnabled As Boolean = True)
        Dim tmpFieldValue As String
        Dim Found As Boolean = False
        Dim strFieldValue As String = ""
        Try
            ' Fields are searched only when the current document has no actions. If it has any,
            ' the method goes straight to the add, which can give the document a second field of
            ' the same name.
            If _FDF(_CurFDFDoc).struc_FDFActions.Count <= 0 And _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 Then
                For Each f As FDFField In _FDF(_CurFDFDoc).struc_FDFFields
                    If f.FieldName = FieldName Then
                        ' An empty FieldValues array matches nothing and also fails the add test
                        ' below, so the call then changes nothing.
                        If FieldValues.Length > 0 Then
                            f.FieldValue.Clear()
                            ' Example: {"A","B"} leaves the field's value list as exactly "A" and
                            ' "B", whatever it held before.
                            f.FieldValue.AddRange(FieldValues)
                            f.FieldEnabled = FieldEnabled
                            f.FieldType = FieldType.FldMultiSelect
                            Found = True
                            Exit Sub
                        Else
                            Found = False
                        End If
                    End If
                Next f
            End If ''' if the count >0 thing is not executed in case it is 0 then the value is not sent to the fdf
            If Found = False And FieldValues.Length > 0 Then
                tmpFieldValue = strFieldValue
                FDFAddField(FieldName, FieldValues, FieldType.FldMultiSelect, FieldEnabled, True)
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Appends one option, a value with its display name, to a field of the current document. If
    ''' the name or the value is empty, it takes the other's text.
    ''' </summary>
    Public Sub FDFSetOpt(FieldName As String, FieldValue As String, DisplayName As String, Optional FieldEnabled As Boolean = True)
        Dim Found As Boolean = False
        Try
            ' Example: FieldName "" and FieldValue "Red" give both as "Red", so the option list is
            ' named after its first value. Both empty ends the method.
            If (FieldName.Length > 0) Then
                FieldName = FieldName & ""
            Else
                FieldName = FieldValue & ""
            End If
            If (FieldValue.Length > 0) Then
                FieldValue = FieldValue & ""
            Else
                FieldValue = FieldName & ""
            End If
            If FieldValue = "" And FieldName = "" Then
                Exit Sub
            End If
            ' As in FDFSetValues, a document with any actions is not searched, and the option goes
            ' to FDFAddOptField.
            If _FDF(_CurFDFDoc).struc_FDFActions.Count <= 0 And _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 Then
                For Each f As FDFField In _FDF(_CurFDFDoc).struc_FDFFields
                    If f.FieldName = FieldName Then
                        ' A field of this name is extended only if it already holds option values.
                        ' One with an empty DisplayValue list goes to FDFAddOptField as well.
                        If (f.DisplayValue.Count > 0) Then
                            f.DisplayValue.Add(FieldValue)
                            f.DisplayName.Add(DisplayName)
                            f.FieldEnabled = FieldEnabled
                            f.FieldType = FieldType.FldOption
                            Found = True
                            Exit Sub
                        Else
                            Found = False
                        End If
                    End If
                Next f
            End If ''' if the count >0 thing is not executed in case it is 0 then the value is not sent to the fdf
            If Found = False Then
                FDFAddOptField(FieldName, FieldValue, DisplayName, FieldEnabled)
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try

    End Sub
    ''' <summary>
    ''' Array form of FDFSetOpt: replaces the whole option list of a field that already has options.
    ''' If either array is Nothing, it does nothing.
    ''' </summary>
    Public Sub FDFSetOpt(FieldName As String, Optional FieldValue() As String = Nothing, Optional DisplayName() As String = Nothing, Optional FieldEnabled As Boolean = True)
        Dim Found As Boolean = False

        Try
            If (DisplayName Is Nothing Or FieldValue Is Nothing) Then
                Exit Sub
            End If
            If (FieldName.Length > 0) Then
                FieldName = FieldName & ""
            Else
                ' With an empty FieldName the first display name is used; an empty DisplayName
                ' array then throws here, and the Catch logs it.
                FieldName = DisplayName(0) & ""
            End If
            If FieldValue Is Nothing And FieldName = "" Then
                Exit Sub
            End If

            If _FDF(_CurFDFDoc).struc_FDFActions.Count <= 0 And _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 Then
                For Each f As FDFField In _FDF(_CurFDFDoc).struc_FDFFields
                    If f.FieldName = FieldName Then
                        If (f.DisplayValue.Count > 0) Then
                            ' The two arrays must be the same length to replace an existing list.
                            ' Example: 3 values with 2 display names leave the field unchanged,
                            ' and nothing is added.
                            If Not (FieldValue.Length = DisplayName.Length) Then
                                Exit Sub
                            End If
                            f.DisplayValue.Clear()
                            f.DisplayName.Clear()
                            f.DisplayValue.AddRange(FieldValue)
                            f.DisplayName.AddRange(DisplayName)
                            f.FieldEnabled = FieldEnabled
                            f.FieldType = FieldType.FldOption
                            Found = True
                            Exit Sub
                        Else
                            Found = False
                        End If
                    End If
                Next f
            End If ''' if the count >0 thing is not executed in case it is 0 then the value is not sent to the fdf
            If Found = False Then
                ' When the name is not found, has no options yet, or the document has actions, the
                ' arrays go to FDFAddOptField without the length check above.
                FDFAddOptField(FieldName, FieldValue, DisplayName, FieldEnabled)
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try

    End Sub
#End Region

End Class
