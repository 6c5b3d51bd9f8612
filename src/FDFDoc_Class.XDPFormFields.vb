' Builds the XFA data part of an XDP document as one string of XML elements from the form records
' in _FDF. Each chosen record becomes an element named after its FormName, holding one element per
' field; FldLiveCycleImage fields carry base64 content and an xfa:contentType attribute. Records
' nested under another record's FormLevel plus "/" are written inside that parent through
' WriteXDPSubforms. The WrittenXDP flag on each record is shared between the writers: it is
' cleared first, set as records are emitted so none is written twice, and set on all records at
' the end. Errors are logged to _FDFErrors and give an empty string.
Imports System.Web

Imports System.Xml.Serialization
Imports System.Drawing.Bitmap
Imports System.Drawing.Image
Imports System.Drawing.Imaging
Imports System.Drawing

Imports iTextSharp.text
Imports iTextSharp.text.pdf

Partial Public Class FDFDoc_Class
  Implements IDisposable


  ''' <summary>
  ''' Walks _FDF in list order and writes each record that has fields, or whose level
  ''' XDPGetAllForms_FormLevel reports more than one entry for, and that is not yet flagged
  ''' WrittenXDP. A record's children are written inside its wrapper before the wrapper is closed.
  ''' The result is the concatenated XML text, or "" if anything fails outside the inner handlers.
  ''' </summary>
  Private Function WriteXDPFormFields() As String

    Dim FormIndex As Integer = 0
    Dim b As Integer = 0
    Dim FormLevelName As String
    Dim LastFormName As String
    Dim CurrentFormLevel As String

        Dim strFields As String = ""
        Const FDFNoCheckForRequired As Integer = 0

        Dim WriteXDPFormFieldsReturn As String

        Try

            ' Each record is numbered with its list index, so WriteXDPSubforms can later reach the
            ' same list entry through _FDF(FormNumber). Any error in this pass is swallowed.
            For b = 0 To _FDF.Count - 1

                _FDF(b).FormNumber = b
                _FDF(b).WrittenXDP = False
            Next b
            b = 0

        Catch ex As Exception
            Err.Clear()

        End Try
        b = 0

        Try
            ' Reset the written flag on every form

            For FormCounter = 0 To _FDF.Count - 1

                ' The record is read, changed and stored back, which keeps the change in the list
                ' also when FDFDoc is a value type.
                Dim TempFDFForm As FDFDoc = _FDF(FormCounter)
                TempFDFForm.WrittenXDP = False
                _FDF(FormCounter) = TempFDFForm

            Next FormCounter

            ' fill all the subforms wiith 
            LastFormName = ""
            FormLevelName = ""
            If _FDF.Count > 0 Then
                ' Start at the root
                For writeFormPtr = 0 To _FDF.Count - 1
                    ' writeFormPtr is never negative in this loop, so this test passes for every
                    ' record; which records get written is decided by the fields, subform and
                    ' WrittenXDP test that follows.
                    If (LastFormName = "" Or String_IsNullOrEmpty(_FDF(writeFormPtr).FormLevel) Or
                    writeFormPtr >= 0) Then
                        ' Write the fields
                        If ((_FDF(writeFormPtr).struc_FDFFields.Count > 0 Or
                             XDPGetAllForms_FormLevel(_FDF(writeFormPtr).FormLevel).Length > 1) And
                             _FDF(writeFormPtr).WrittenXDP = False) Then

                            ' A record with no FormName is named "form" plus its 1-based position,
                            ' e.g. writeFormPtr 2 gives "form" & 3 = "form3", since + binds
                            ' tighter than &. A missing FormLevel then takes that name, making the
                            ' record top-level.
                            If String_IsNullOrEmpty((_FDF(writeFormPtr).FormName & "")) Then _FDF(writeFormPtr).FormName = "form" & writeFormPtr + 1
                            If String_IsNullOrEmpty((_FDF(writeFormPtr).FormLevel & "")) Then _FDF(writeFormPtr).FormLevel = _FDF(writeFormPtr).FormName & ""

                            If Not _FDF(writeFormPtr).FormLevel Is Nothing And writeFormPtr >= 0 Then

                                Try
                                    ' Records named exactly "root" or "form1" (case-sensitive) get
                                    ' no wrapper element; their fields are written straight into
                                    ' the output at the current depth.
                                    If _FDF(writeFormPtr).FormName <> "root" And
                                        _FDF(writeFormPtr).FormName <> "form1" Then strFields += "<" & ReplaceBracketsString(_FDF(writeFormPtr).FormName) & ">"

                                    FormLevelName = _FDF(writeFormPtr).FormName
                                    ' build the variables
                                    If _FDF(writeFormPtr).struc_FDFFields.Count >= 1 Then
                                        For Each resField In _FDF(writeFormPtr).struc_FDFFields
                                            ' A field with no name is written only if it is an
                                            ' image field carrying base64 data; every other
                                            ' unnamed field is skipped.
                                            If (resField.FieldName Is Nothing) Then
                                                If (resField.FieldType = FieldType.FldLiveCycleImage) Then
                                                    If (Not resField.ImageBase64 Is Nothing) Then
                                                        strFields &= "<" & resField.FieldName & " xfa:contentType="""
                                                        ' For image fields FieldValue(0) holds the content
                                                        ' type, and an empty or missing entry falls back to
                                                        ' "image/jpg".
                                                        strFields &= If(resField.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(resField.FieldValue(0)), "image/jpg", resField.FieldValue(0))
                                                        strFields &= """ href="""">"
                                                        ' Base64 text contains no XML special characters, so
                                                        ' it is appended as it is, without XDPCheckChar.
                                                        strFields &= resField.ImageBase64
                                                        strFields &= "</" & resField.FieldName & ">"
                                                    End If
                                                End If
                                            Else
                                                ' For a named non-image field only FieldValue(0) is
                                                ' written; further values are ignored and a field
                                                ' with no values writes nothing at all.
                                                If (resField.FieldType = FieldType.FldLiveCycleImage) Then
                                                    If (Not resField.ImageBase64 Is Nothing) Then
                                                        strFields &= "<" & resField.FieldName & " xfa:contentType="""
                                                        strFields &= If(resField.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(resField.FieldValue(0)), "image/jpg", resField.FieldValue(0))
                                                        strFields &= """ href="""">"
                                                        strFields &= resField.ImageBase64
                                                        strFields &= "</" & resField.FieldName & ">"
                                                    End If
                                                ElseIf resField.FieldValue.Count > 0 Then

                                                    ' A Nothing or empty first value still produces an
                                                    ' element pair, e.g. <Phone></Phone>, so the field
                                                    ' is present but empty.
                                                    If String_IsNullOrEmpty(resField.FieldValue(0)) Then
                                                        ' Then punch in a blank
                                                        strFields = strFields & "<" & resField.FieldName & "></" & resField.FieldName & ">"
                                                    Else

                                                        ' Only the value goes through XDPCheckChar; the
                                                        ' field name is inserted unchanged, so it has to be
                                                        ' usable as an element name already.
                                                        strFields = strFields & "<" & resField.FieldName & ">" & XDPCheckChar(resField.FieldValue(0)) & "</" & resField.FieldName & ">"
                                                    End If

                                                End If
                                            End If
                                        Next resField
                                    End If
                                Catch ex As Exception

                                    ' The exception is rethrown with the same message and the
                                    ' original as inner exception; the Finally block still runs,
                                    ' then the outer Catch logs it and the method returns "".
                                    Throw New Exception(ex.Message, ex)

                                Finally

                                    ' Children are detected by looking only at the next record: if
                                    ' its FormLevel contains this level plus "/", e.g.
                                    ' "form1/page" followed by "form1/page/sub",
                                    ' WriteXDPSubforms("form1/page/") is called. The match is by
                                    ' substring, not by prefix. For the last record the next index
                                    ' lies past the end of the list and the exception is cleared,
                                    ' so the record is just closed.
                                    Try
                                        If _FDF(writeFormPtr + 1).FormLevel.Contains(_FDF(writeFormPtr).FormLevel & "/") Then strFields &= WriteXDPSubforms(_FDF(writeFormPtr).FormLevel & "/")
                                    Catch ex As Exception
                                        Err.Clear()
                                    End Try

                                    ' The closing tag follows the opening rule, so every wrapper
                                    ' that was opened is closed, also when the last record had the
                                    ' same level. WrittenXDP is set here only for forms that got a
                                    ' wrapper; the loop after this flags every record anyway.
                                    If _FDF(writeFormPtr).FormName <> "root" And
                                        _FDF(writeFormPtr).FormName <> "form1" Then
                                        strFields += "</" & ReplaceBracketsString(_FDF(writeFormPtr).FormName) & ">"

                                        ' Flagging the record keeps WriteXDPSubforms, which skips
                                        ' flagged records, from writing it again.
                                        _FDF(writeFormPtr).WrittenXDP = True
                                    End If

                                    ' LastFormName carries this level on to the next written
                                    ' record.
                                    LastFormName = _FDF(writeFormPtr).FormLevel
                                    CurrentFormLevel = _FDF(writeFormPtr).FormLevel
                                End Try
                            End If
                        End If
                        b += 1
                    End If

                Next

            End If

            Try
                ' Every record ends flagged as written, so a later WriteXDPSubforms call made
                ' before the flags are cleared again finds nothing unwritten and returns "".
                For b = 0 To _FDF.Count - 1
                    Dim TempFDFForm As FDFDoc = _FDF(b)
                    TempFDFForm.WrittenXDP = True
                    _FDF(b) = TempFDFForm

                Next b
                b = 0
            Catch ex As Exception
                Err.Clear()
            End Try


            WriteXDPFormFieldsReturn = strFields & ""

        Catch ex As Exception
            ' Any failure outside the inner handlers is logged as FDFErcInternalError, and all
            ' text built so far is dropped in favour of "".
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)

            WriteXDPFormFieldsReturn = ""

        End Try

        Return WriteXDPFormFieldsReturn

  End Function


        ''' <summary>
        ''' Writes the same field elements as WriteXDPFormFields but chooses records differently.
        ''' After the first record is written LastFormName is non-empty, so later top-level records
        ''' are visited only if their FormLevel is empty; deeper records are reached through
        ''' WriteXDPSubforms. Only "root" is left without a wrapper, and a wrapper is opened only
        ''' when the level changes from LastFormName.
        ''' </summary>
        Private Function WriteXDPFormFields_OLD() As String

            Dim FormIndex As Integer = 0
            Dim b As Integer = 0

            Dim FormLevelName As String
            Dim LastFormName As String
            Dim strFields As String = ""
            Const FDFNoCheckForRequired As Integer = 0

            Dim WriteXDPFormFieldsReturn As String

            Try

                For b = 0 To _FDF.Count - 1
                    ' As in WriteXDPFormFields, FormNumber must equal the list index for
                    ' WriteXDPSubforms to update the right entry; WrittenXDP is cleared in the
                    ' next pass instead.
                    _FDF(b).FormNumber = b
                Next b
                b = 0

            Catch ex As Exception
                Err.Clear()

            End Try
            b = 0

            Try

                ' Reset the written flag on every form

                For FormCounter = 0 To _FDF.Count - 1

                    Dim TempFDFForm As FDFDoc = _FDF(FormCounter)
                    TempFDFForm.WrittenXDP = False
                    _FDF(FormCounter) = TempFDFForm

                Next FormCounter

                ' fill all the subforms wiith 
                LastFormName = ""
                FormLevelName = ""
                If _FDF.Count > 0 Then
                    ' Start at the root
                    For writeFormPtr = 0 To _FDF.Count - 1
                        ' LastFormName holds the FormLevel of the last written record, or ""
                        ' before the first one.
                        If LastFormName = "" Or String_IsNullOrEmpty(_FDF(writeFormPtr).FormLevel) Then
                            ' Write the fields
                            If (_FDF(writeFormPtr).struc_FDFFields.Count > 0 Or
                                    XDPGetAllForms_FormLevel(_FDF(writeFormPtr).FormLevel).Length > 1) And _FDF(b).WrittenXDP = False Then

                                ' b counts the records that passed the level test so far, not the
                                ' list position, e.g. the first such record with no name becomes
                                ' "form1".
                                If String_IsNullOrEmpty((_FDF(writeFormPtr).FormName & "")) Then _FDF(writeFormPtr).FormName = "form" & b + 1
                                If String_IsNullOrEmpty((_FDF(writeFormPtr).FormLevel & "")) Then _FDF(writeFormPtr).FormLevel = _FDF(writeFormPtr).FormName & ""

                                Try
                                    ' The level comparison ignores case. The Finally block repeats
                                    ' the same test before LastFormName is updated, so each
                                    ' opening tag gets its closing tag.
                                    If _FDF(writeFormPtr).FormLevel.ToLower <> LastFormName.ToLower Then
                                        If _FDF(writeFormPtr).FormName <> "root" Then strFields += "<" & ReplaceBracketsString(_FDF(writeFormPtr).FormName) & ">"
                                    End If

                                    FormLevelName = _FDF(writeFormPtr).FormName
                                    ' build the variables
                                    If _FDF(writeFormPtr).struc_FDFFields.Count >= 1 Then
                                        For Each resField In _FDF(writeFormPtr).struc_FDFFields
                                            If (resField.FieldName Is Nothing) Then
                                                If (resField.FieldType = FieldType.FldLiveCycleImage) Then
                                                    If (Not resField.ImageBase64 Is Nothing) Then
                                                        strFields &= "<" & resField.FieldName & " xfa:contentType="""
                                                        strFields &= If(resField.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(resField.FieldValue(0)), "image/jpg", resField.FieldValue(0))
                                                        strFields &= """ href="""">"
                                                        strFields &= resField.ImageBase64
                                                        strFields &= "</" & resField.FieldName & ">"
                                                    End If
                                                End If
                                            Else
                                                If (resField.FieldType = FieldType.FldLiveCycleImage) Then
                                                    If (Not resField.ImageBase64 Is Nothing) Then
                                                        strFields &= "<" & resField.FieldName & " xfa:contentType="""
                                                        strFields &= If(resField.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(resField.FieldValue(0)), "image/jpg", resField.FieldValue(0))
                                                        strFields &= """ href="""">"
                                                        strFields &= resField.ImageBase64
                                                        strFields &= "</" & resField.FieldName & ">"
                                                    End If
                                                ElseIf resField.FieldValue.Count > 0 Then

                                                    If String_IsNullOrEmpty(resField.FieldValue(0)) Then
                                                        ' Then punch in a blank
                                                        strFields = strFields & "<" & resField.FieldName & "></" & resField.FieldName & ">"
                                                    Else

                                                        strFields = strFields & "<" & resField.FieldName & ">" & XDPCheckChar(resField.FieldValue(0)) & "</" & resField.FieldName & ">"
                                                    End If

                                                End If
                                            End If
                                        Next resField
                                    End If


                                    ' Children are requested for every written record;
                                    ' WriteXDPSubforms appends the "/" itself, so a level without
                                    ' a trailing slash works.
                                    strFields &= WriteXDPSubforms(_FDF(writeFormPtr).FormLevel)
                                Catch ex As Exception

                                    Throw New Exception(ex.Message, ex)

                                Finally
                                    If _FDF(writeFormPtr).FormLevel.ToLower <> LastFormName.ToLower Then
                                        If _FDF(writeFormPtr).FormName <> "root" Then
                                            strFields += "</" & ReplaceBracketsString(_FDF(writeFormPtr).FormName) & ">"

                                            ' Only records that got a wrapper are flagged here;
                                            ' the pass after the loop flags the others.
                                            _FDF(writeFormPtr).WrittenXDP = True
                                        End If
                                    End If
                                    LastFormName = _FDF(writeFormPtr).FormLevel
                                End Try
                            End If
                            b += 1
                        End If

                    Next

                End If

                ' All records are flagged as written before returning, as in WriteXDPFormFields.
                Try
                    For b = 0 To _FDF.Count - 1
                        Dim TempFDFForm As FDFDoc = _FDF(b)
                        TempFDFForm.WrittenXDP = True
                        _FDF(b) = TempFDFForm

                    Next b
                    b = 0
                Catch ex As Exception
                    Err.Clear()
                End Try


                WriteXDPFormFieldsReturn = strFields & ""

            Catch ex As Exception
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)

                WriteXDPFormFieldsReturn = ""

            End Try

            Return WriteXDPFormFieldsReturn

        End Function



        ''' <summary>
        ''' Walks _FDF with For Each and writes a record only while LastFormName is empty or equals
        ''' the record's FormLevel, and only if it has fields; subform-only records are not chosen
        ''' here. Wrapper names are written without ReplaceBracketsString, and "root" alone is left
        ''' unwrapped.
        ''' </summary>
        Private Function WriteXDPFormFields_3D_Works_Good() As String

            Dim x As Integer = 0
            Dim b As Integer = 0

            Dim FormLevelName As String
            Dim LastFormName As String
            Dim strFields As String = ""
            Const FDFNoCheckForRequired As Integer = 0

            Dim WriteXDPFormFieldsReturn As String

            Try

                ' Clears WrittenXDP on every record before writing.
                For i = 0 To _FDF.Count - 1
                    ' Reset the written flag on every form

                    Dim TempFDFForm As FDFDoc = _FDF(i)
                    TempFDFForm.WrittenXDP = False
                    _FDF(i) = TempFDFForm

                Next i

                ' fill all the subforms wiith 
                LastFormName = ""
                FormLevelName = ""
                If _FDF.Count > 0 Then
                    ' Start at the root
                    For Each TempFDFForm As FDFDoc In _FDF
                        ' LastFormName is stored lower-cased, but this comparison is
                        ' case-sensitive, so after "Page1" is written a later record matches only
                        ' if its FormLevel is "page1", not "Page1".
                        If LastFormName = "" Or LastFormName = TempFDFForm.FormLevel Then
                            ' Write the fields
                            If TempFDFForm.struc_FDFFields.Count > 0 And _FDF(b).WrittenXDP = False Then

                                ' b counts the records that passed the level test, so the first
                                ' unnamed one becomes "form1".
                                If String_IsNullOrEmpty((TempFDFForm.FormName & "")) Then TempFDFForm.FormName = "form" & b + 1
                                If String_IsNullOrEmpty((TempFDFForm.FormLevel & "")) Then TempFDFForm.FormLevel = TempFDFForm.FormName & ""

                                Try
                                    ' The wrapper opens only when the level differs from
                                    ' LastFormName ignoring case; the Finally block closes it
                                    ' under the same test.
                                    If TempFDFForm.FormLevel.ToLower <> LastFormName.ToLower Then
                                        If TempFDFForm.FormName <> "root" Then strFields += "<" & TempFDFForm.FormName & ">"
                                    End If

                                    FormLevelName = TempFDFForm.FormName
                                    ' build the variables
                                    If TempFDFForm.struc_FDFFields.Count >= 1 Then
                                        For Each resField In TempFDFForm.struc_FDFFields
                                            If (resField.FieldName Is Nothing) Then
                                                If (resField.FieldType = FieldType.FldLiveCycleImage) Then
                                                    If (Not resField.ImageBase64 Is Nothing) Then
                                                        strFields &= "<" & resField.FieldName & " xfa:contentType="""
                                                        strFields &= If(resField.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(resField.FieldValue(0)), "image/jpg", resField.FieldValue(0))
                                                        strFields &= """ href="""">"
                                                        strFields &= resField.ImageBase64
                                                        strFields &= "</" & resField.FieldName & ">"
                                                    End If
                                                End If
                                            Else
                                                If (resField.FieldType = FieldType.FldLiveCycleImage) Then
                                                    If (Not resField.ImageBase64 Is Nothing) Then
                                                        strFields &= "<" & resField.FieldName & " xfa:contentType="""
                                                        strFields &= If(resField.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(resField.FieldValue(0)), "image/jpg", resField.FieldValue(0))
                                                        strFields &= """ href="""">"
                                                        strFields &= resField.ImageBase64
                                                        strFields &= "</" & resField.FieldName & ">"
                                                    End If
                                                ElseIf resField.FieldValue.Count > 0 Then

                                                    ' A Nothing or empty first value still writes an
                                                    ' empty element pair.
                                                    If String_IsNullOrEmpty(resField.FieldValue(0).ToString) Then
                                                        ' Then punch in a blank
                                                        strFields = strFields & "<" & resField.FieldName & "></" & resField.FieldName & ">"
                                                    Else

                                                        strFields = strFields & "<" & resField.FieldName & ">" & XDPCheckChar(resField.FieldValue(0)) & "</" & resField.FieldName & ">"
                                                    End If

                                                End If
                                            End If
                                        Next resField
                                    End If


                                    ' Every written record is followed by its children from
                                    ' WriteXDPSubforms, inside its own wrapper.
                                    strFields &= WriteXDPSubforms(TempFDFForm.FormLevel)
                                Catch ex As Exception

                                    Throw New Exception(ex.Message, ex)

                                Finally
                                    If TempFDFForm.FormLevel.ToLower <> LastFormName.ToLower Then
                                        If TempFDFForm.FormName <> "root" Then strFields += "</" & TempFDFForm.FormName & ">"
                                    End If
                                    ' The level is saved lower-cased, which is what the
                                    ' case-sensitive test above compares against.
                                    LastFormName = TempFDFForm.FormLevel.ToLower
                                End Try

                            End If
                            b += 1
                        End If

                    Next

                End If

                ' Flags every record as written, as the other writers do.
                Try
                    For b = 0 To _FDF.Count - 1
                        Dim TempFDFForm As FDFDoc = _FDF(b)
                        TempFDFForm.WrittenXDP = True
                        _FDF(b) = TempFDFForm

                    Next b
                    b = 0
                Catch ex As Exception
                    Err.Clear()
                End Try


                WriteXDPFormFieldsReturn = strFields & ""

            Catch ex As Exception
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)

                WriteXDPFormFieldsReturn = ""

            End Try

            Return WriteXDPFormFieldsReturn

        End Function

        ' Called if a subform is found

        Private Function WriteXDPSubforms(ByVal formLevel As String) As String

            ' Writes the unwritten records below formLevel, each wrapped in an element named by
            ' ReplaceBracketsString(FormName), with its fields and its own children inside.
            ' Records are taken in the order XDPGetAllForms_FormLevel returns them, and writing
            ' stops at the first gap in FormNumber. Flags are set through _FDF(FormNumber), so the
            ' numbering set by WriteXDPFormFields must match the list positions.
            Dim LevelCounter As Integer = 0
            Dim b As Integer = 0
            Dim strFields As String = ""

            Dim bFoundStartFDF As Boolean = False

            Dim CurrentFDFForm As Integer = 0
            ' currentFDF is the FormNumber of the last record written in this call, 0 before the
            ' first one; it drives the run check below.
            Dim currentFDF As Integer = 0
            Dim bCurrentFDFFound As Integer

            Try

                ' An empty list gives an empty string.
                If _FDF Is Nothing Or _FDF.Count <= 0 Then Return ""

                ' The level is normalised to exactly one trailing slash, so "form1/page" and
                ' "form1/page/" both query "form1/page/".
                For Each TempFDFForm As FDFDoc In XDPGetAllForms_FormLevel(formLevel.TrimEnd("/"c) & "/")
                    ' find the subform
                    If String_IsNullOrEmpty((TempFDFForm.FormName & "")) Then TempFDFForm.FormName = "subform1"
                    ' This uses formLevel as passed, not trimmed: with "form1/page/" a record at
                    ' "form1/page/sub" is taken, but one at "form1/page" is not.
                    If TempFDFForm.FormLevel.StartsWith(formLevel) Then
                        ' check if this form has already been written
                        If Not TempFDFForm.WrittenXDP Then

                            ' CurrentFDFForm remembers the number of the last unwritten record met
                            ' in the loop.
                            CurrentFDFForm = TempFDFForm.FormNumber


                            ' A record is written if it has fields, or if XDPGetAllForms_FormLevel
                            ' finds more than one entry at its level, so a field-less record still
                            ' wraps its children.
                            If TempFDFForm.struc_FDFFields.Count > 0 Or
                                    XDPGetAllForms_FormLevel(TempFDFForm.FormLevel).Length > 1 Then

                                If String_IsNullOrEmpty((TempFDFForm.FormName & "")) Then TempFDFForm.FormName = "subform" & LevelCounter + 1
                                If String_IsNullOrEmpty((TempFDFForm.FormLevel & "")) Then TempFDFForm.FormLevel = TempFDFForm.FormName & ""

                                If TempFDFForm.WrittenXDP = False Then

                                    ' Records must form a run of consecutive FormNumbers: one is
                                    ' accepted if it is currentFDF + 1, equals currentFDF, or
                                    ' currentFDF is still 0. With numbers 3, 4, 6 the first two
                                    ' are written (0 to 3, then 3 + 1 = 4), and 6 ends the loop
                                    ' because it is not 5.
                                    If TempFDFForm.FormNumber = currentFDF + 1 Then
                                        currentFDF = TempFDFForm.FormNumber
                                    ElseIf TempFDFForm.FormNumber = currentFDF Then
                                        currentFDF = TempFDFForm.FormNumber
                                    ElseIf currentFDF = 0 Then
                                        currentFDF = TempFDFForm.FormNumber
                                    Else
                                        bCurrentFDFFound = 0
                                        bCurrentFDFFound = 1
                                        Exit For
                                    End If
                                    ' No name is exempt here: a subform called "root" or "form1"
                                    ' still gets its wrapper.
                                    strFields &= ("<" & ReplaceBracketsString(TempFDFForm.FormName) & ">")

                                    Try
                                        ' build the variables
                                        For Each resField In TempFDFForm.struc_FDFFields
                                            If (resField.FieldName Is Nothing) Then
                                                If (resField.FieldType = FieldType.FldLiveCycleImage) Then
                                                    If (Not resField.ImageBase64 Is Nothing) Then
                                                        strFields &= "<" & resField.FieldName & " xfa:contentType="""
                                                        strFields &= If(resField.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(resField.FieldValue(0)), "image/jpg", resField.FieldValue(0))
                                                        strFields &= """ href="""">"
                                                        strFields &= resField.ImageBase64
                                                        strFields &= "</" & resField.FieldName & ">"
                                                    End If
                                                End If
                                            Else
                                                If (resField.FieldType = FieldType.FldLiveCycleImage) Then
                                                    If (Not resField.ImageBase64 Is Nothing) Then
                                                        strFields &= "<" & resField.FieldName & " xfa:contentType="""
                                                        strFields &= If(resField.FieldValue.Count = 0 OrElse String_IsNullOrEmpty(resField.FieldValue(0)), "image/jpg", resField.FieldValue(0))
                                                        strFields &= """ href="""">"
                                                        strFields &= resField.ImageBase64
                                                        strFields &= "</" & resField.FieldName & ">"
                                                    End If
                                                ElseIf resField.FieldValue.Count > 0 Then

                                                    ' A Nothing or empty first value gives an empty
                                                    ' element pair, as in the top-level writers.
                                                    If String_IsNullOrEmpty(resField.FieldValue(0).ToString) Then
                                                        ' Then punch in a blank
                                                        strFields = strFields & "<" & resField.FieldName & "></" & resField.FieldName & ">"
                                                    Else

                                                        strFields = strFields & "<" & resField.FieldName & ">" & XDPCheckChar(resField.FieldValue(0)) & "</" & resField.FieldName & ">"
                                                    End If


                                                End If
                                            End If
                                        Next resField

                                        bFoundStartFDF = True
                                        ' The flag is set before descending, so the nested call
                                        ' below sees this record as written and cannot emit it a
                                        ' second time.
                                        _FDF(TempFDFForm.FormNumber).WrittenXDP = True
                                        ' The child level gets a trailing "/" and currentFDF is
                                        ' passed on, so the nested call writes only records deeper
                                        ' than this one.
                                        strFields &= WriteXDPSubforms(TempFDFForm.FormLevel + "/", currentFDF)

                                    Catch ex As Exception

                                        ' The exception is rethrown with the original as inner
                                        ' exception; the Finally block first closes the wrapper,
                                        ' then the outer Catch logs it and returns "".
                                        Throw New Exception(ex.Message, ex)

                                    Finally
                                        ' The closing tag is always added, matching the opening
                                        ' tag written above, even when building the fields failed.
                                        strFields &= ("</" & ReplaceBracketsString(TempFDFForm.FormName) & ">")
                                        strFields &= ""
                                        _FDF(TempFDFForm.FormNumber).WrittenXDP = True
                                    End Try

                                End If

                            End If
                            ' LevelCounter counts the unwritten records met under this level,
                            ' written or not.
                            LevelCounter += 1

                        Else
                            bFoundStartFDF = False
                            If CurrentFDFForm <> 0 And TempFDFForm.FormNumber <> CurrentFDFForm + 1 Then
                            End If
                        End If

                    End If

                    b += 1

                Next

                Try

                Catch ex As Exception
                    Err.Clear()
                End Try

                Return strFields & ""

            Catch ex As Exception
                ' Any failure here, including ones rethrown from the inner block, is logged as
                ' FDFErcInternalError and gives "" for the whole level, dropping children already
                ' built.
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)

                Return ""

            End Try

        End Function

    End Class
