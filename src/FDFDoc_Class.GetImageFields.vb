' Reads and writes the image fields kept in the XDP form documents of the class's _FDF list. Each
' lookup picks one form and then returns the first field that matches in list order. A form can be
' picked by name or number through XDPForm, be the current document at _CurFDFDoc, or be every
' document in turn. The add routines work only on the current document. They split a name such as
' "Photo[2]" into a base name and a FieldNum, then replace or append an entry whose ImageBase64
' holds the picture and whose first FieldValue holds the MIME text. Failures are recorded in
' _FDFErrors rather than thrown, so callers get Nothing or JPG and must check the error list.
Imports System.IO.Path

Partial Public Class FDFDoc_Class
    Implements IDisposable

#Region "FDFDoc Public XDP Routines"

    ''' <summary>
    ''' Picks the form with XDPForm, then returns the ImageBase64 of the first FldLiveCycleImage
    ''' field whose name matches. Fields of any other type are skipped even when their names match,
    ''' so a text field called "Photo" never hides an image field called "Photo".
    ''' </summary>
    Public Function XDP_GetImageBase64(ByVal FieldName As String, ByVal xdpFormName As String, Optional ByVal CaseSensitive As Boolean = False) As String
        Dim blnCutShort As Boolean = False
        Dim _xdpBase64Doc As FDFDoc = New FDFDoc_Class.FDFDoc
        ' The form lookup is outside the Try, so anything XDPForm throws reaches the caller. If it
        ' returns Nothing, the Count on the next line fails inside the Try and is logged as an
        ' internal error.
        _xdpBase64Doc = Me.XDPForm(xdpFormName)
        Try
            ' An empty form returns Nothing here without logging FieldNotFound; only a form that
            ' has fields reaches the not-found report after the loop.
            If _xdpBase64Doc.struc_FDFFields.Count > 0 Then
                If _xdpBase64Doc.struc_FDFFields.Count >= 1 Then
                    For Each xField As FDFField In _xdpBase64Doc.struc_FDFFields
                        ' A field with an empty name never matches, even when the FieldName asked
                        ' for is empty too.
                        If Not String_IsNullOrEmpty(xField.FieldName) And xField.FieldType = FieldType.FldLiveCycleImage Then
                            If CaseSensitive Then
                                If xField.FieldName & "" = FieldName Then
                                    ' Concatenating "" turns an image that is Nothing into "". A
                                    ' field that is found but holds no image data therefore
                                    ' returns "", while a miss returns Nothing.
                                    Return xField.ImageBase64 & ""
                                Else
                                    Continue For
                                End If
                            Else
                                ' LCase on both sides makes "Photo" and "PHOTO" match. If several
                                ' fields differ only in case, the earliest one in the list wins.
                                If LCase(xField.FieldName) & "" = LCase(FieldName) Then
                                    Return xField.ImageBase64 & ""
                                Else
                                    Continue For
                                End If
                            End If
                        End If
                    Next xField
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try

        ' Reached only when the loop ends without a match. Since the form had fields, the miss is
        ' logged as FieldNotFound and Nothing is returned.
        If Not blnCutShort And _xdpBase64Doc.struc_FDFFields.Count >= 1 Then
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetImageBase64", 1)

            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same search as the form-name overload, but the field must also have FieldNum equal to
    ''' FieldNumber. This is how repeated entries such as "Photo[0]" and "Photo[1]" are told apart,
    ''' since XDP_Add_ImageField stores both under the name "Photo".
    ''' </summary>
    Public Function XDP_GetImageBase64(ByVal FieldName As String, ByVal FieldNumber As Int32, ByVal xdpFormName As String, Optional ByVal CaseSensitive As Boolean = False) As String
        Dim blnCutShort As Boolean = False
        Dim _xdpBase64Doc As FDFDoc = New FDFDoc_Class.FDFDoc
        _xdpBase64Doc = Me.XDPForm(xdpFormName)
        Try
            If _xdpBase64Doc.struc_FDFFields.Count > 0 Then
                If _xdpBase64Doc.struc_FDFFields.Count >= 1 Then
                    For Each xField As FDFField In _xdpBase64Doc.struc_FDFFields
                        If Not String_IsNullOrEmpty(xField.FieldName) And xField.FieldType = FieldType.FldLiveCycleImage Then
                            If CaseSensitive Then
                                If xField.FieldName & "" = FieldName Then
                                    ' A name match with the wrong FieldNum drops out of the If and
                                    ' the loop goes on. Asking for number 1 skips a "Photo" with
                                    ' FieldNum 0 and returns the next "Photo" whose FieldNum is 1.
                                    If xField.FieldNum = FieldNumber Then
                                        Return xField.ImageBase64 & ""
                                    End If
                                Else
                                    Continue For
                                End If
                            Else
                                If LCase(xField.FieldName) & "" = LCase(FieldName) Then
                                    If xField.FieldNum = FieldNumber Then
                                        Return xField.ImageBase64 & ""
                                    End If
                                Else
                                    Continue For
                                End If
                            End If
                        End If
                    Next xField
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try
        ' As in the form-name overload, a miss on a form that has fields logs FieldNotFound.
        If Not blnCutShort And _xdpBase64Doc.struc_FDFFields.Count >= 1 Then
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetImageBase64", 1)
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same search as the form-name overload, but the form is picked by number through XDPForm.
    ''' </summary>
    Public Function XDP_GetImageBase64(ByVal FieldName As String, ByVal xdpFormNumber As Int32, Optional ByVal CaseSensitive As Boolean = False) As String
        Dim blnCutShort As Boolean = False
        Dim _xdpBase64Doc As FDFDoc = New FDFDoc_Class.FDFDoc
        ' The form number is handed to XDPForm here, outside the Try, just as the name is in the
        ' first overload.
        _xdpBase64Doc = Me.XDPForm(xdpFormNumber)
        Try
            If _xdpBase64Doc.struc_FDFFields.Count > 0 Then
                If _xdpBase64Doc.struc_FDFFields.Count >= 1 Then
                    For Each xField As FDFField In _xdpBase64Doc.struc_FDFFields
                        If Not String_IsNullOrEmpty(xField.FieldName) And xField.FieldType = FieldType.FldLiveCycleImage Then
                            If CaseSensitive Then
                                If xField.FieldName & "" = FieldName Then
                                    Return xField.ImageBase64 & ""
                                Else
                                    Continue For
                                End If
                            Else
                                If LCase(xField.FieldName) & "" = LCase(FieldName) Then
                                    Return xField.ImageBase64 & ""
                                Else
                                    Continue For
                                End If
                            End If
                        End If
                    Next xField
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try
        ' Reached only after a full scan with no match on a form that has fields; an empty form
        ' has already returned Nothing without logging.
        If Not blnCutShort And _xdpBase64Doc.struc_FDFFields.Count >= 1 Then
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetImageBase64", 1)
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Searches every document in _FDF in list order rather than one form, so the first matching
    ''' image field in the earliest document that has one is returned. Unlike the other overloads,
    ''' it logs nothing on a miss.
    ''' </summary>
    Public Function XDP_GetImageBase64(ByVal FieldName As String, Optional ByVal CaseSensitive As Boolean = False) As String
        Dim blnCutShort As Boolean = False
        Dim _xdpBase64Doc As FDFDoc = New FDFDoc_Class.FDFDoc
        Try
            For Each _xdpBase64Doc In _FDF
                ' Documents with no fields are passed over by this check, and the outer loop moves
                ' on to the next document.
                If _xdpBase64Doc.struc_FDFFields.Count > 0 Then
                    If _xdpBase64Doc.struc_FDFFields.Count >= 1 Then
                        For Each xField As FDFField In _xdpBase64Doc.struc_FDFFields
                            If Not String_IsNullOrEmpty(xField.FieldName) And xField.FieldType = FieldType.FldLiveCycleImage Then
                                If CaseSensitive Then
                                    If xField.FieldName & "" = FieldName Then
                                        ' As in the other overloads, a found field with no image
                                        ' yields "" while a miss yields Nothing.
                                        Return xField.ImageBase64 & ""
                                    Else
                                        Continue For
                                    End If
                                Else
                                    If LCase(xField.FieldName) & "" = LCase(FieldName) Then
                                        Return xField.ImageBase64 & ""
                                    Else
                                        Continue For
                                    End If
                                End If
                            End If
                        Next xField

                    End If
                End If
            Next _xdpBase64Doc
            ' Reached only when no document holds a matching image field, so Nothing here means
            ' "not found anywhere" and nothing is added to _FDFErrors.
            Return Nothing

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads the MIME from the current document (_CurFDFDoc) rather than a chosen form. The first
    ''' FieldValue entry, which XDP_Add_ImageField fills with the MIME text, is mapped back to
    ''' ImageFieldMime through XDP_IMAGE_MIME_TYPES. Field type is not checked, so any field with a
    ''' matching name is used.
    ''' </summary>
    Public Function XDP_GetImageMime(ByVal FieldName As String, Optional ByVal CaseSensitive As Boolean = False) As ImageFieldMime
        Dim blnCutShort As Boolean = False
        Try
            If _FDF.Item(_CurFDFDoc).struc_FDFFields.Count > 0 Then
                For Each xField As FDFField In _FDF.Item(_CurFDFDoc).struc_FDFFields
                    If CaseSensitive Then
                        If Not String_IsNullOrEmpty(xField.FieldName) Then
                            If xField.FieldName & "" = FieldName Then
                                ' A matching field with an empty FieldValue list makes Item(0)
                                ' throw. The Catch below then logs an internal error and returns
                                ' JPG.
                                Return XDP_IMAGE_MIME_TYPES(xField.FieldValue.Item(0) & "")
                            End If
                        End If
                    Else
                        If Not String_IsNullOrEmpty(xField.FieldName) Then
                            If LCase(xField.FieldName) & "" = LCase(FieldName) Then
                                Return XDP_IMAGE_MIME_TYPES(xField.FieldValue.Item(0) & "")
                            End If
                        End If
                    End If
                Next
            End If
            ' JPG doubles as the not-found result and no FieldNotFound is logged. From the return
            ' value alone, a miss looks the same as a real JPG field.
            Return ImageFieldMime.JPG
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return ImageFieldMime.JPG
        End Try
    End Function

    ''' <summary>
    ''' Same as the current-document overload, but it searches the form found by XDPForm. Unlike
    ''' that overload, a miss on a form that has fields also logs FieldNotFound before returning
    ''' JPG.
    ''' </summary>
    Public Function XDP_GetImageMime(ByVal FieldName As String, ByVal xdpFormName As String, Optional ByVal CaseSensitive As Boolean = False) As ImageFieldMime
        Dim blnCutShort As Boolean = False
        Dim _xdpBase64Doc As FDFDoc = New FDFDoc_Class.FDFDoc
        _xdpBase64Doc = Me.XDPForm(xdpFormName)
        Try
            If _xdpBase64Doc.struc_FDFFields.Count > 0 Then
                If _xdpBase64Doc.struc_FDFFields.Count >= 1 Then
                    For Each xField As FDFField In _xdpBase64Doc.struc_FDFFields
                        ' There is no FldLiveCycleImage check here, unlike XDP_GetImageBase64, so
                        ' a non-image field with the same name earlier in the list supplies the
                        ' MIME.
                        If Not String_IsNullOrEmpty(xField.FieldName) Then
                            If CaseSensitive Then
                                If xField.FieldName & "" = FieldName Then
                                    Return XDP_IMAGE_MIME_TYPES(xField.FieldValue.Item(0) & "")
                                Else
                                    Continue For
                                End If
                            Else
                                If LCase(xField.FieldName) & "" = LCase(FieldName) Then
                                    Return XDP_IMAGE_MIME_TYPES(xField.FieldValue.Item(0) & "")
                                Else
                                    Continue For
                                End If
                            End If
                        End If
                    Next xField
                Else
                    ' An empty form gives JPG without any error being recorded.
                    Return ImageFieldMime.JPG
                End If
            Else
                Return ImageFieldMime.JPG
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return ImageFieldMime.JPG
        End Try
        ' Reached only after a full scan with no match; the error is logged and JPG is still
        ' returned, so callers must check _FDFErrors to tell a miss from a JPG.
        If Not blnCutShort And _xdpBase64Doc.struc_FDFFields.Count >= 1 Then
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetValue", 1)
            Return ImageFieldMime.JPG
        End If
    End Function

    ''' <summary>
    ''' Needs both the name and FieldNum to match. This mirrors the numbered XDP_GetImageBase64
    ''' overload, so the image and its MIME are read from the same field entry.
    ''' </summary>
    Public Function XDP_GetImageMime(ByVal FieldName As String, ByVal FieldNumber As Int32, ByVal xdpFormName As String, Optional ByVal CaseSensitive As Boolean = False) As ImageFieldMime
        Dim blnCutShort As Boolean = False
        Dim _xdpBase64Doc As FDFDoc = New FDFDoc_Class.FDFDoc
        _xdpBase64Doc = Me.XDPForm(xdpFormName)
        Try
            If _xdpBase64Doc.struc_FDFFields.Count > 0 Then
                If _xdpBase64Doc.struc_FDFFields.Count >= 1 Then
                    For Each xField As FDFField In _xdpBase64Doc.struc_FDFFields
                        If Not String_IsNullOrEmpty(xField.FieldName) Then
                            If CaseSensitive Then
                                If xField.FieldName & "" = FieldName Then
                                    ' A name match whose FieldNum differs drops out of this If and
                                    ' the scan goes on to later entries with the same name.
                                    If xField.FieldNum = FieldNumber Then
                                        Return XDP_IMAGE_MIME_TYPES(xField.FieldValue.Item(0) & "")
                                    End If
                                Else
                                    Continue For
                                End If
                            Else
                                If LCase(xField.FieldName) & "" = LCase(FieldName) Then
                                    If xField.FieldNum = FieldNumber Then
                                        Return XDP_IMAGE_MIME_TYPES(xField.FieldValue.Item(0) & "")
                                    End If
                                Else
                                    Continue For
                                End If
                            End If
                        End If
                    Next xField

                Else
                    Return ImageFieldMime.JPG
                End If
            Else
                Return ImageFieldMime.JPG
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return ImageFieldMime.JPG
        End Try
        ' A miss on a form that has fields logs FieldNotFound; an empty form has already returned
        ' JPG without logging.
        If Not blnCutShort And _xdpBase64Doc.struc_FDFFields.Count >= 1 Then
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetValue", 1)
            Return ImageFieldMime.JPG
        End If
    End Function

    ''' <summary>
    ''' Same as the form-name overload, but the form is picked by number through XDPForm.
    ''' </summary>
    Public Function XDP_GetImageMime(ByVal FieldName As String, ByVal xdpFormNumber As Int32, Optional ByVal CaseSensitive As Boolean = False) As ImageFieldMime
        Dim blnCutShort As Boolean = False
        Dim _xdpBase64Doc As FDFDoc = New FDFDoc_Class.FDFDoc
        ' XDPForm is called with the form number outside the Try, so its own exceptions are not
        ' caught here.
        _xdpBase64Doc = Me.XDPForm(xdpFormNumber)
        Try
            If _xdpBase64Doc.struc_FDFFields.Count > 0 Then
                If _xdpBase64Doc.struc_FDFFields.Count >= 1 Then
                    For Each xField As FDFField In _xdpBase64Doc.struc_FDFFields
                        If Not String_IsNullOrEmpty(xField.FieldName) Then
                            If CaseSensitive Then
                                If xField.FieldName & "" = FieldName Then
                                    Return XDP_IMAGE_MIME_TYPES(xField.FieldValue.Item(0) & "")
                                Else
                                    Continue For
                                End If
                            Else
                                If LCase(xField.FieldName) & "" = LCase(FieldName) Then
                                    Return XDP_IMAGE_MIME_TYPES(xField.FieldValue.Item(0) & "")
                                Else
                                    Continue For
                                End If
                            End If
                        End If
                    Next xField
                Else
                    Return ImageFieldMime.JPG
                End If
            Else
                Return ImageFieldMime.JPG
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return ImageFieldMime.JPG
        End Try
        ' As in the other form overloads, JPG is returned with a FieldNotFound entry on a miss,
        ' and without one when the form is empty.
        If Not blnCutShort And _xdpBase64Doc.struc_FDFFields.Count >= 1 Then
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetValue", 1)
            Return ImageFieldMime.JPG
        End If
    End Function

    ''' <summary>
    ''' Adds or replaces an image field in the current document, which must be an XDP form with a
    ''' non-empty FormName. The bytes are Base64-encoded by ConvertToBase64String before they are
    ''' stored. The MIME enum is turned into text by XDP_IMAGE_MIME_TYPES and kept as the field's
    ''' FieldValue entry, the slot XDP_GetImageMime reads back.
    ''' </summary>
    Public Sub XDP_Add_ImageField(ByVal FieldName As String, ByVal ImageMIME As ImageFieldMime, ByVal ImageFieldBytes() As Byte, Optional ByVal ReplaceField As Boolean = False)
        Dim _FieldIndice As Integer = 0
        Try
            Dim _strTempDS As String = ""
            Dim _FieldRecordNumber As Integer = 0
            _strTempDS = FieldName
            Try
                ' For "Photo[2]", LastIndexOf("[") is 5, so Start is 6; "]" is at 7, the substring
                ' is "2", and _FieldIndice becomes 2. Only the last bracket pair counts, so
                ' "Page[0].Photo[3]" gives 3. A "[" at position 0 is not read as an index.
                If FieldName.LastIndexOf("[") > 0 Then
                    Dim Start As Integer = FieldName.LastIndexOf("[") + 1
                    _FieldIndice = CInt(FieldName.Substring(Start, FieldName.LastIndexOf("]") - Start))
                End If
            Catch ex As Exception
                ' A non-numeric index such as "Photo[x]" lands here, and so does a missing "]",
                ' where LastIndexOf gives -1 and Substring gets a negative length. In both cases
                ' the index falls back to 0.
                _FieldIndice = 0
            End Try
            Try
                ' Cuts the name at the last "[", so "Photo[2]" is stored as "Photo" and
                ' "Page[0].Photo[3]" as "Page[0].Photo". The cut still happens when the index
                ' could not be parsed, so "Photo[x]" becomes "Photo" with FieldNum 0.
                If FieldName.LastIndexOf("[") > 0 Then
                    Dim Start As Integer = FieldName.LastIndexOf("[") + 1
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch ex As Exception
                FieldName = _strTempDS
            End Try
            ' Both this check and the DocType check apply to the current document. Failing either
            ' logs "XDP Form Needed" and adds nothing.
            If Not String_IsNullOrEmpty(_FDF(_CurFDFDoc).FormName) Then
                If _FDF.Item(_CurFDFDoc).DocType = FDFDocType.XDPForm Then
                    If _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 Then
                        Dim blnReplacedField As Boolean = False
                        ' Without ReplaceField the new field is appended even when one with the
                        ' same name and number exists. Lookups return the first entry in list
                        ' order, so the older entry is the one still found.
                        If ReplaceField Then
                            If _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 Then
                                If _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 Then
                                    'Replace Field
                                    For Each xField In _FDF.Item(_CurFDFDoc).struc_FDFFields
                                        If Not String_IsNullOrEmpty(xField.FieldName) Then
                                            ' Replacement ignores case and compares the base name
                                            ' and FieldNum. Field type is not checked, and only the
                                            ' first match is targeted.
                                            If FieldName.ToLower = xField.FieldName.ToLower AndAlso xField.FieldNum = _FieldIndice Then
                                                ' The existing entry's image, MIME, type and enabled
                                                ' flag are overwritten in place. FieldValue is
                                                ' cleared first so that Item(0) is the new MIME and
                                                ' not an older value.
                                                xField.ImageBase64 = ConvertToBase64String(ImageFieldBytes)
                                                xField.FieldEnabled = True
                                                xField.FieldNum = _FieldIndice
                                                xField.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage
                                                xField.FieldValue.Clear()
                                                xField.FieldValue.Add(XDP_IMAGE_MIME_TYPES(ImageMIME))
                                                blnReplacedField = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        ' After a replacement the method stops. When nothing matched it falls
                        ' through and appends, so ReplaceField means replace-or-add rather than
                        ' replace-only.
                        If blnReplacedField Then
                            Exit Sub
                        End If
                        ' When the list already has fields, the new entry is appended whatever
                        ' FieldName holds; the empty-name test exists only in the empty-list
                        ' branch below.
                        Dim newField As New FDFField
                        newField.FieldName = FieldName
                        newField.FieldNum = _FieldIndice
                        newField.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage
                        newField.FieldValue.Add(XDP_IMAGE_MIME_TYPES(ImageMIME))
                        newField.FieldEnabled = True
                        newField.ImageBase64 = ConvertToBase64String(ImageFieldBytes)
                        _FDF.Item(_CurFDFDoc).struc_FDFFields.Add(newField)
                    Else
                        ' When the list is empty and the base name is empty, for example from
                        ' FieldName "", nothing is added and nothing is logged.
                        If FieldName <> "" Then
                            Dim newField As New FDFField
                            newField.FieldName = FieldName
                            newField.FieldNum = _FieldIndice
                            newField.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage
                            newField.FieldValue.Add(XDP_IMAGE_MIME_TYPES(ImageMIME))
                            newField.FieldEnabled = True
                            newField.ImageBase64 = ConvertToBase64String(ImageFieldBytes)
                            _FDF.Item(_CurFDFDoc).struc_FDFFields.Add(newField)
                        End If
                    End If
                Else
                    _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: XDP Form Needed", "FDFDoc.XDP_Add_ImageField", 1)
                End If
            Else
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: XDP Form Needed", "FDFDoc.XDP_Add_ImageField", 1)
            End If
        Catch ex As Exception
            ' Exceptions are logged, not rethrown, so a failed add tells the caller nothing except
            ' through _FDFErrors.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the byte overload, but the image arrives already Base64-encoded. The string is
    ''' stored as given, without decoding or checking, so whatever text is passed is exactly what
    ''' XDP_GetImageBase64 later returns.
    ''' </summary>
    Public Sub XDP_Add_ImageField(ByVal FieldName As String, ByVal ImageMIME As ImageFieldMime, ByVal ImageFieldStringBase64 As String, Optional ByVal ReplaceField As Boolean = False)
        Dim _FieldIndice As Integer = 0
        Try
            Dim _strTempDS As String = ""
            Dim _FieldRecordNumber As Integer = 0
            _strTempDS = FieldName
            Try
                ' Same "[n]" parsing as the byte overload: "Sig[1]" gives base name "Sig" and
                ' _FieldIndice 1, while a bad or missing index falls back to 0.
                If FieldName.LastIndexOf("[") > 0 Then
                    Dim Start As Integer = FieldName.LastIndexOf("[") + 1
                    _FieldIndice = CInt(FieldName.Substring(Start, FieldName.LastIndexOf("]") - Start))
                End If
            Catch ex As Exception
                _FieldIndice = 0
            End Try
            Try
                If FieldName.LastIndexOf("[") > 0 Then
                    Dim Start As Integer = FieldName.LastIndexOf("[") + 1
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch ex As Exception
                FieldName = _strTempDS
            End Try
            ' Only the current document is written to; switch _CurFDFDoc first to add an image to
            ' another form.
            If Not String_IsNullOrEmpty(_FDF(_CurFDFDoc).FormName) Then
                If _FDF.Item(_CurFDFDoc).DocType = FDFDocType.XDPForm Then
                    If _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 Then
                        Dim blnReplacedField As Boolean = False
                        If ReplaceField Then
                            If _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 Then
                                If _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 Then
                                    'Replace Field
                                    For Each xField In _FDF.Item(_CurFDFDoc).struc_FDFFields
                                        If Not String_IsNullOrEmpty(xField.FieldName) Then
                                            ' Matching works as in the byte overload: case is
                                            ' ignored, the base name and FieldNum are compared,
                                            ' and only the first match is replaced.
                                            If FieldName.ToLower = xField.FieldName.ToLower AndAlso xField.FieldNum = _FieldIndice Then
                                                xField.ImageBase64 = ImageFieldStringBase64
                                                xField.FieldEnabled = True
                                                xField.FieldNum = _FieldIndice
                                                xField.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage
                                                xField.FieldValue.Clear()
                                                xField.FieldValue.Add(XDP_IMAGE_MIME_TYPES(ImageMIME))
                                                blnReplacedField = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        ' With no match found, control falls through and a new entry is appended,
                        ' as in the byte overload.
                        If blnReplacedField Then
                            Exit Sub
                        End If
                        Dim newField As New FDFField
                        newField.FieldName = FieldName
                        newField.FieldNum = _FieldIndice
                        newField.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage
                        newField.FieldValue.Add(XDP_IMAGE_MIME_TYPES(ImageMIME))
                        newField.FieldEnabled = True
                        newField.ImageBase64 = ImageFieldStringBase64
                        _FDF.Item(_CurFDFDoc).struc_FDFFields.Add(newField)
                    Else
                        ' An empty base name on an empty list adds nothing and records no error.
                        If FieldName <> "" Then
                            Dim newField As New FDFField
                            newField.FieldName = FieldName
                            newField.FieldNum = _FieldIndice
                            newField.FieldType = FDFDoc_Class.FieldType.FldLiveCycleImage
                            newField.FieldValue.Add(XDP_IMAGE_MIME_TYPES(ImageMIME))
                            newField.FieldEnabled = True
                            newField.ImageBase64 = ImageFieldStringBase64
                            _FDF.Item(_CurFDFDoc).struc_FDFFields.Add(newField)
                        End If
                    End If
                Else
                    _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: XDP Form Needed", "FDFDoc.XDP_Add_ImageField", 1)
                End If
            Else
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: XDP Form Needed", "FDFDoc.XDP_Add_ImageField", 1)
            End If
        Catch ex As Exception
            ' Any exception, such as _CurFDFDoc pointing past the end of _FDF, is only logged
            ' here, and the document is left as it was before the failing step.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub

#End Region

End Class
