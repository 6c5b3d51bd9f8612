Imports System.Collections.Generic
Imports System.Text
Imports System.Xml.XPath
Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Partial Public Class FDFDoc_Class
    Implements IDisposable

#Region "Class Objects"


#End Region

#Region "Class Properties - Private"

    ''' <summary>
    ''' Matching is always case-insensitive, and the first named field whose lowercased name equals
    ''' the lowercased FieldName wins. A miss or an empty field list returns Nothing without a
    ''' FieldNotFound record; only exceptions are recorded.
    ''' </summary>
    Public Function FDFGetValue(ByVal FieldName As String) As String
        ' returns the value of the requested field name
        ' The first occurence of the fieldname is returned and is case 
        ' insensitive.
        Dim bErrorTrap As Boolean = False
        Try
            ' If _CurFDFDoc is not a valid index into _FDF, the exception is caught and recorded
            ' as an internal error.
            If (_FDF(_CurFDFDoc).struc_FDFFields.Count > 0) Then
                For Each pdfField In _FDF(_CurFDFDoc).struc_FDFFields
                    If Not (String_IsNullOrEmpty(pdfField.FieldName) = True) Then
                        If ("" & LCase(pdfField.FieldName)) = LCase(FieldName) Then
                            ' "" & turns a Nothing value into "", so FDFCheckCharReverse always
                            ' receives a string. A field with no values at all makes FieldValue(0)
                            ' throw, which is recorded.
                            Return FDFCheckCharReverse("" & pdfField.FieldValue(0))
                        End If
                    End If
                Next
            Else
                Return Nothing
            End If
            Return Nothing
        Catch myError As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, myError)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' A miss returns Nothing with no FieldNotFound record, as in FDFGetValue.
    ''' </summary>
    Public Function FDFGetValueEnc(ByVal FieldName As String, ByVal outEncoding As Encoding, Optional ByVal CaseSensitive As Boolean = False) As String
        ' returns the value of the requested field name
        Dim bErrorTrap As Boolean = False
        Try
            If (_FDF(_CurFDFDoc).struc_FDFFields.Count > 0) Then
                For Each pdfField In _FDF(_CurFDFDoc).struc_FDFFields
                    ' CaseSensitive selects exact comparison. Otherwise both names are lowercased
                    ' with LCase before comparing.
                    If CaseSensitive Then
                        If Not (String_IsNullOrEmpty(pdfField.FieldName) = True) Then
                            If ("" & pdfField.FieldName) = FieldName Then
                                Dim tmp As String

                                tmp = FDFCheckCharReverse("" & pdfField.FieldValue(0))

                                Return tmp
                            End If
                        End If
                    Else
                        If Not (String_IsNullOrEmpty(pdfField.FieldName) = True) Then
                            If ("" & LCase(pdfField.FieldName)) = LCase(FieldName) Then
                                Dim tmp As String

                                tmp = FDFCheckCharReverse("" & pdfField.FieldValue(0))

                                Return tmp
                            End If
                        End If
                    End If
                Next
            Else
                Return Nothing
            End If
            Return Nothing
        Catch myError As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, myError)
            Return Nothing
        End Try
    End Function
    Public Function XDPGetValue(ByVal FieldName As String, ByVal xdpFormName As String, Optional ByVal CaseSensitive As Boolean = False) As String
        ' returns the value of the requested field name
        ' The first occurence of the fieldname is returned.
        ' Flexible case sensitivity.
        Dim bErrorTrap As Boolean = False
        Dim myForm As New FDFDoc
        ' XDPForm runs outside the Try. An exception it throws reaches the caller and is not
        ' recorded in _FDFErrors.
        myForm = XDPForm(xdpFormName)
        Try
            ' An empty form returns Nothing without a FieldNotFound record. Only a form that has
            ' fields but no matching name reaches the record after the Try.
            If (myForm.struc_FDFFields.Count > 0) Then
                If myForm.struc_FDFFields.Count >= 1 Then
                    For Each pdfField In myForm.struc_FDFFields
                        ' Unnamed fields are skipped, so a FieldName of "" or Nothing never
                        ' matches here.
                        If (String_IsNullOrEmpty(pdfField.FieldName) = True) Then
                            GoTo GetNextField
                        End If
                        If CaseSensitive Then
                            If ("" & pdfField.FieldName) = FieldName Then
                                ' FieldValue(0) throws when the matched field has no values. The
                                ' Catch records that as an internal error instead of moving on to
                                ' the next field.
                                Return XDPCheckCharReverse("" & pdfField.FieldValue(0))
                            End If
                        Else
                            If ("" & LCase(pdfField.FieldName)) = LCase(FieldName) Then
                                Return XDPCheckCharReverse("" & pdfField.FieldValue(0))
                            End If
                        End If
GetNextField:

                    Next
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch myError As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, myError)
            Return Nothing
        End Try
        _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetValue", 1)
        Return Nothing
    End Function

    Public Function XDPGetValue_FormLevel(ByVal FieldName As String, ByVal xmlFormLevel As String, Optional ByVal CaseSensitive As Boolean = False) As String
        ' returns the value of the requested field name
        ' The first occurence of the fieldname is returned.
        ' Flexible case sensitivity.
        Dim bErrorTrap As Boolean = False
        Dim myForm As New FDFDoc
        ' As in XDPGetValue, the form lookup runs outside the Try, so its exceptions are not
        ' recorded.
        myForm = XDPForm_FormLevel(xmlFormLevel)
        Try
            If (myForm.struc_FDFFields.Count > 0) Then
                If myForm.struc_FDFFields.Count >= 1 Then
                    For Each pdfField In myForm.struc_FDFFields
                        If (String_IsNullOrEmpty(pdfField.FieldName) = True) Then
                            GoTo GetNextField
                        End If
                        If CaseSensitive Then
                            If ("" & pdfField.FieldName) = FieldName Then
                                Return XDPCheckCharReverse("" & pdfField.FieldValue(0))
                            End If
                        Else
                            If ("" & LCase(pdfField.FieldName)) = LCase(FieldName) Then
                                Return XDPCheckCharReverse("" & pdfField.FieldValue(0))
                            End If
                        End If
GetNextField:

                    Next
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch myError As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, myError)
            Return Nothing
        End Try
        _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetValue", 1)
        Return Nothing
    End Function
    Public Function XDPGetValue(ByVal FieldName As String, ByVal FieldNumber As Integer, ByVal xdpFormName As String, Optional ByVal CaseSensitive As Boolean = False) As String
        ' returns the value of the requested field name
        ' The first occurence of the fieldname with the field number is returned.
        ' Flexible case sensitivity.
        Dim bErrorTrap As Boolean = False
        Dim myForm As New FDFDoc
        ' Form lookup by name happens outside the Try; only failures while scanning the fields are
        ' recorded.
        myForm = XDPForm(xdpFormName)
        Try
            If (myForm.struc_FDFFields.Count > 0) Then
                If myForm.struc_FDFFields.Count >= 1 Then
                    For Each pdfField In myForm.struc_FDFFields
                        If (String_IsNullOrEmpty(pdfField.FieldName) = True) Then
                            GoTo GetNextField
                        End If
                        If CaseSensitive Then
                            If ("" & pdfField.FieldName) = FieldName Then
                                ' Name and FieldNum must both match. A field with the right name
                                ' but another number is passed over and the scan continues.
                                If pdfField.FieldNum = FieldNumber Then
                                    Return XDPCheckCharReverse("" & pdfField.FieldValue(0))
                                End If
                            End If
                        Else
                            If ("" & LCase(pdfField.FieldName)) = LCase(FieldName) Then
                                If pdfField.FieldNum = FieldNumber Then
                                    Return XDPCheckCharReverse("" & pdfField.FieldValue(0))
                                End If
                            End If
                        End If
GetNextField:

                    Next
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch myError As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, myError)
            Return Nothing
        End Try
        _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetValue", 1)
        Return Nothing
    End Function
    Public Function XDPGetValue(ByVal FieldName As String, ByVal xdpFormNumber As Integer, Optional ByVal CaseSensitive As Boolean = False) As String
        ' returns the value of the requested field name
        ' The first occurence of the fieldname is returned.
        ' Flexible case sensitivity.
        Dim bErrorTrap As Boolean = False
        Dim myForm As New FDFDoc
        ' Form lookup by number happens outside the Try; only failures while scanning the fields
        ' are recorded.
        myForm = XDPForm(xdpFormNumber)
        Try
            If (myForm.struc_FDFFields.Count > 0) Then
                If myForm.struc_FDFFields.Count >= 1 Then
                    For Each pdfField In myForm.struc_FDFFields
                        If (String_IsNullOrEmpty(pdfField.FieldName) = True) Then
                            GoTo GetNextField
                        End If
                        If CaseSensitive Then
                            If ("" & pdfField.FieldName) = FieldName Then
                                Return XDPCheckCharReverse("" & pdfField.FieldValue(0))
                            End If
                        Else
                            If ("" & LCase(pdfField.FieldName)) = LCase(FieldName) Then
                                Return XDPCheckCharReverse("" & pdfField.FieldValue(0))
                            End If
                        End If
GetNextField:

                    Next
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch myError As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, myError)
            Return Nothing
        End Try
        _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetValue", 1)
        Return Nothing
    End Function
    Public Function XDPGetValue(ByVal FieldName As String, Optional ByVal CaseSensitive As Boolean = False) As String
        ' returns the value of the requested field name
        ' The first occurence of the fieldname in any form is returned.
        ' Flexible case sensitivity.
        Dim bErrorTrap As Boolean = False
        Dim myForm As New FDFDoc
        Try
            ' Forms are searched in _FDF order, and the first match in any form wins. A miss
            ' returns Nothing without a FieldNotFound record. Passing a Boolean as the second
            ' argument selects this overload rather than the form-number one.
            For Each myForm In _FDF
                If (myForm.struc_FDFFields.Count > 0) Then
                    If myForm.struc_FDFFields.Count >= 1 Then
                        For Each pdfField In myForm.struc_FDFFields
                            If (String_IsNullOrEmpty(pdfField.FieldName) = True) Then
                                GoTo GetNextField
                            End If
                            If CaseSensitive Then
                                If ("" & pdfField.FieldName) = FieldName Then
                                    Return XDPCheckCharReverse("" & pdfField.FieldValue(0))
                                End If
                            Else
                                If ("" & LCase(pdfField.FieldName)) = LCase(FieldName) Then
                                    Return XDPCheckCharReverse("" & pdfField.FieldValue(0))
                                End If
                            End If
GetNextField:

                        Next
                    End If
                End If
            Next
            Return Nothing
        Catch myError As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, myError)
            Return Nothing
        End Try

    End Function

    Public Function FDFGetValueCharArray(ByVal FieldName As String, Optional ByVal CaseSensitive As Boolean = False) As Char()
        ' returns the value as a character array of the requested field name
        ' The first occurence of the fieldname is returned.
        ' Flexible case sensitivity.
        Dim bErrorTrap As Boolean = False
        Try
            If (_FDF(_CurFDFDoc).struc_FDFFields.Count > 0) Then
                For Each pdfField In _FDF(_CurFDFDoc).struc_FDFFields
                    If CaseSensitive Then
                        ' There is no empty-name check. "" & turns a Nothing name into "", so a
                        ' FieldName of "" or Nothing can match an unnamed field.
                        If ("" & pdfField.FieldName) = FieldName Then
                            ' Unlike the string getters, this returns the raw value without
                            ' FDFCheckCharReverse. A Nothing value makes ToCharArray throw, which
                            ' is recorded as an internal error.
                            Return pdfField.FieldValue(0).ToCharArray
                        End If
                    Else
                        If ("" & LCase(pdfField.FieldName)) = LCase(FieldName) Then
                            Return pdfField.FieldValue(0).ToCharArray
                        End If
                    End If
                Next
            Else
                Return Nothing
            End If
        Catch myError As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, myError)
            Return Nothing
        End Try
        ' Reached only after a full scan of a non-empty field list finds no match. An empty list
        ' returns Nothing with no record.
        _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetValue", 1)
        Return Nothing
    End Function
    Public Function FDFGetValueByteArray(ByVal FieldName As String, Optional ByVal CaseSensitive As Boolean = False) As Byte()
        ' returns the value as a byte array of the requested field name
        ' The first occurence of the fieldname is returned.
        ' Flexible case sensitivity.
        Dim bErrorTrap As Boolean = False
        Try
            If (_FDF(_CurFDFDoc).struc_FDFFields.Count > 0) Then
                For Each pdfField In _FDF(_CurFDFDoc).struc_FDFFields
                    If CaseSensitive Then
                        If ("" & pdfField.FieldName) = FieldName Then
                            ' StrToByteArray gets the raw value without FDFCheckCharReverse. A
                            ' Nothing value makes ToString throw, which is recorded as an internal
                            ' error.
                            Return StrToByteArray(pdfField.FieldValue(0).ToString())
                        End If
                    Else
                        If ("" & LCase(pdfField.FieldName)) = LCase(FieldName) Then
                            Return StrToByteArray(pdfField.FieldValue(0).ToString())
                        End If
                    End If
                Next
            Else
                Return Nothing
            End If
        Catch myError As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, myError)
            Return Nothing
        End Try
        _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetValue", 1)
        Return Nothing
    End Function
    Public Function FDFGetValues(ByVal FieldName As String, Optional ByVal CaseSensitive As Boolean = False) As String()
        ' returns the values of the requested field in the current .FDF doc
        ' Flexible case sensitivity.
        Dim v As Integer
        Dim bErrorTrap As Boolean = False
        Dim rtnArrayStringValue(0) As String
        Try
            If (_FDF(_CurFDFDoc).struc_FDFFields.Count > 0) Then
                For Each pdfField In _FDF(_CurFDFDoc).struc_FDFFields
                    If CaseSensitive Then
                        ' There is no empty-name check here. VB string equality treats a Nothing
                        ' field name as "", so an unnamed field matches a FieldName of "" or
                        ' Nothing.
                        If Not (pdfField.FieldName = FieldName) Then
                            GoTo GetNextField
                        End If
                        rtnArrayStringValue = pdfField.FieldValue.ToArray
                        ' ** To get pdfField.FieldValue as an Array
                        ' the FieldValue needs to be trimmed as it contains more than just the FieldValues **
                        If rtnArrayStringValue.Length = 1 And (Not rtnArrayStringValue(0) = "") Then
                            ' TrimStart and TrimEnd remove every leading "(" and every trailing
                            ' ")", not just one pair. "((x))" becomes "x", and a value that really
                            ' begins with "(" or ends with ")" loses those characters too.
                            rtnArrayStringValue(0) = rtnArrayStringValue(0).TrimStart("(".ToCharArray)
                            rtnArrayStringValue(0) = rtnArrayStringValue(0).TrimEnd(")".ToCharArray)
                            ' *** Don't add if ArraySize <1: may be okay to add empty values
                            Return rtnArrayStringValue
                        ElseIf rtnArrayStringValue.Length > 1 Then
                            ' Elements can be reassigned by index inside For
                            ' Each because the loop walks a fixed-size array. v starts at 0 and is
                            ' used by this one loop only, since the function returns right after
                            ' it.
                            For Each strTrim In rtnArrayStringValue
                                ' trim parentheses
                                rtnArrayStringValue(v) = rtnArrayStringValue(v).TrimStart("(".ToCharArray)
                                rtnArrayStringValue(v) = rtnArrayStringValue(v).TrimEnd(")".ToCharArray)
                                v = v + 1
                            Next
                            ' *** Don't add if ArraySize <1: may be okay to add empty values
                            Return rtnArrayStringValue
                        Else
                            ' A name match whose value list is empty, or holds a single empty
                            ' string, ends the search with Nothing. Later fields with the same
                            ' name are not tried.
                            Return Nothing
                        End If

                    Else
                        ' This branch passes over name matches that have no values and keeps
                        ' looking. The case-sensitive branch stops at the first name match
                        ' whatever its values hold.
                        If Not (LCase(pdfField.FieldName) = LCase(FieldName)) Or pdfField.FieldValue.Count < 1 Then
                            GoTo GetNextField
                        End If
                        rtnArrayStringValue = pdfField.FieldValue.ToArray
                        ' ** To get pdfField.FieldValue as an Array
                        ' the FieldValue needs to be trimmed as it contains more than just the FieldValues **
                        If rtnArrayStringValue.Length > 0 Then
                            If rtnArrayStringValue.Length = 1 And (Not rtnArrayStringValue(0) = "") Then
                                rtnArrayStringValue(0) = rtnArrayStringValue(0).TrimStart("(".ToCharArray)
                                rtnArrayStringValue(0) = rtnArrayStringValue(0).TrimEnd(")".ToCharArray)
                                ' *** Don't add if ArraySize <1: may be okay to add empty values
                                Return rtnArrayStringValue
                            ElseIf rtnArrayStringValue.Length > 1 Then
                                ' Same trimming as the case-sensitive branch: each element loses
                                ' its leading "(" and trailing ")" characters.
                                For Each strTrim In rtnArrayStringValue
                                    ' trim parentheses
                                    rtnArrayStringValue(v) = rtnArrayStringValue(v).TrimStart("(".ToCharArray)
                                    rtnArrayStringValue(v) = rtnArrayStringValue(v).TrimEnd(")".ToCharArray)
                                    v = v + 1
                                Next
                                ' *** Don't add if ArraySize <1: may be okay to add empty values
                                Return rtnArrayStringValue
                            Else
                                Return Nothing
                            End If
                        End If
                    End If
GetNextField:
                Next
                ' When no field matches, this returns the one-element array declared at the top,
                ' whose only element is Nothing. It does not return Nothing itself, so callers
                ' that test the result for Nothing will not see a miss.
                Return rtnArrayStringValue
            Else
                Return Nothing
            End If
        Catch myError As Exception
            ' Errors here are not recorded in _FDFErrors. The caller gets whatever the array held
            ' when the exception was thrown: the initial one-element array, or a value list that
            ' is already partly trimmed.
            Return rtnArrayStringValue
        End Try
    End Function
    Public Function FDFGetValues(ByVal FieldName As String, ByVal FormNumber As Integer, Optional ByVal CaseSensitive As Boolean = False) As String()
        ' returns the values of the requested field in the requested form
        ' Flexible case sensitivity.
        Dim v As Integer
        Dim bErrorTrap As Boolean = False
        Dim rtnArrayStringValue(0) As String
        Try
            ' XDPForm runs inside the Try here, so a failed form lookup is caught and returns
            ' the initial one-element array, with nothing recorded.
            If (XDPForm(FormNumber).struc_FDFFields.Count > 0) Then
                ' XDPForm is called again rather than reusing the form from the count check.
                ' Both calls must resolve to the same form for that check to describe the fields
                ' being walked.
                For Each pdfField In XDPForm(FormNumber).struc_FDFFields
                    If CaseSensitive Then
                        If Not (pdfField.FieldName = FieldName) Then
                            GoTo GetNextField
                        End If
                        rtnArrayStringValue = pdfField.FieldValue.ToArray
                        ' ** To get pdfField.FieldValue as an Array
                        ' the FieldValue needs to be trimmed as it contains more than just the FieldValues **
                        If rtnArrayStringValue.Length = 1 And (Not rtnArrayStringValue(0) = "") Then
                            rtnArrayStringValue(0) = rtnArrayStringValue(0).TrimStart("(".ToCharArray)
                            rtnArrayStringValue(0) = rtnArrayStringValue(0).TrimEnd(")".ToCharArray)
                            ' *** Don't add if ArraySize <1: may be okay to add empty values
                            Return rtnArrayStringValue
                        ElseIf rtnArrayStringValue.Length > 1 Then
                            For Each strTrim In rtnArrayStringValue
                                ' trim parentheses
                                rtnArrayStringValue(v) = rtnArrayStringValue(v).TrimStart("(".ToCharArray)
                                rtnArrayStringValue(v) = rtnArrayStringValue(v).TrimEnd(")".ToCharArray)
                                v = v + 1
                            Next
                            ' *** Don't add if ArraySize <1: may be okay to add empty values
                            Return rtnArrayStringValue
                        Else
                            Return Nothing
                        End If

                    Else
                        If Not (LCase(pdfField.FieldName) = LCase(FieldName)) Or pdfField.FieldValue.Count < 1 Then
                            GoTo GetNextField
                        End If
                        rtnArrayStringValue = pdfField.FieldValue.ToArray
                        ' ** To get pdfField.FieldValue as an Array
                        ' the FieldValue needs to be trimmed as it contains more than just the FieldValues **
                        If rtnArrayStringValue.Length > 0 Then
                            If rtnArrayStringValue.Length = 1 And (Not rtnArrayStringValue(0) = "") Then
                                rtnArrayStringValue(0) = rtnArrayStringValue(0).TrimStart("(".ToCharArray)
                                rtnArrayStringValue(0) = rtnArrayStringValue(0).TrimEnd(")".ToCharArray)
                                ' *** Don't add if ArraySize <1: may be okay to add empty values
                                Return rtnArrayStringValue
                            ElseIf rtnArrayStringValue.Length > 1 Then
                                For Each strTrim In rtnArrayStringValue
                                    ' trim parentheses
                                    rtnArrayStringValue(v) = rtnArrayStringValue(v).TrimStart("(".ToCharArray)
                                    rtnArrayStringValue(v) = rtnArrayStringValue(v).TrimEnd(")".ToCharArray)
                                    v = v + 1
                                Next
                                ' *** Don't add if ArraySize <1: may be okay to add empty values
                                Return rtnArrayStringValue
                            Else
                                Return Nothing
                            End If
                        End If
                    End If
GetNextField:
                Next
                ' A miss returns the initial one-element array holding Nothing, as in the
                ' current-document overload.
                Return rtnArrayStringValue
            Else
                Return Nothing
            End If
        Catch myError As Exception
            Return rtnArrayStringValue
        End Try
    End Function
    Public Function FDFGetValues(ByVal FieldName As String, ByVal FormName As String, Optional ByVal CaseSensitive As Boolean = False) As String()
        ' returns the values of the requested field in the requested form
        ' Flexible case sensitivity.
        Dim v As Integer
        Dim bErrorTrap As Boolean = False
        Dim rtnArrayStringValue(0) As String
        Try
            If (XDPForm(FormName).struc_FDFFields.Count > 0) Then
                For Each pdfField In XDPForm(FormName).struc_FDFFields
                    If CaseSensitive Then
                        If Not (String_IsNullOrEmpty(pdfField.FieldName) = True) Then
                            ' Unlike the case-insensitive branch, this one has no value-count
                            ' check. A name match with an empty value list yields a zero-length
                            ' array and returns Nothing.
                            If (pdfField.FieldName = FieldName) Then
                                rtnArrayStringValue = pdfField.FieldValue.ToArray
                                ' ** To get pdfField.FieldValue as an Array
                                ' the FieldValue needs to be trimmed as it contains more than just the FieldValues **
                                If rtnArrayStringValue.Length = 1 And (Not rtnArrayStringValue(0) = "") Then
                                    rtnArrayStringValue(0) = rtnArrayStringValue(0).TrimStart("(".ToCharArray)
                                    rtnArrayStringValue(0) = rtnArrayStringValue(0).TrimEnd(")".ToCharArray)
                                    ' *** Don't add if ArraySize <1: may be okay to add empty values
                                    Return rtnArrayStringValue
                                ElseIf rtnArrayStringValue.Length > 1 Then
                                    For Each strTrim In rtnArrayStringValue
                                        ' trim parentheses
                                        rtnArrayStringValue(v) = rtnArrayStringValue(v).TrimStart("(".ToCharArray)
                                        rtnArrayStringValue(v) = rtnArrayStringValue(v).TrimEnd(")".ToCharArray)
                                        v = v + 1
                                    Next
                                    ' *** Don't add if ArraySize <1: may be okay to add empty values
                                    Return rtnArrayStringValue
                                Else
                                    Return Nothing
                                End If
                            End If
                        End If

                    Else
                        If Not (String_IsNullOrEmpty(pdfField.FieldName) = True) Then
                            ' Matches with no values are passed over, so the search goes on to
                            ' later fields with the same name.
                            If (LCase(pdfField.FieldName) = LCase(FieldName)) And pdfField.FieldValue.Count > 0 Then
                                rtnArrayStringValue = pdfField.FieldValue.ToArray
                                ' ** To get pdfField.FieldValue as an Array
                                ' the FieldValue needs to be trimmed as it contains more than just the FieldValues **
                                If rtnArrayStringValue.Length > 0 Then
                                    If rtnArrayStringValue.Length = 1 And (Not rtnArrayStringValue(0) = "") Then
                                        rtnArrayStringValue(0) = rtnArrayStringValue(0).TrimStart("(".ToCharArray)
                                        rtnArrayStringValue(0) = rtnArrayStringValue(0).TrimEnd(")".ToCharArray)
                                        ' *** Don't add if ArraySize <1: may be okay to add empty values
                                        Return rtnArrayStringValue
                                    ElseIf rtnArrayStringValue.Length > 1 Then
                                        For Each strTrim In rtnArrayStringValue
                                            ' trim parentheses
                                            rtnArrayStringValue(v) = rtnArrayStringValue(v).TrimStart("(".ToCharArray)
                                            rtnArrayStringValue(v) = rtnArrayStringValue(v).TrimEnd(")".ToCharArray)
                                            v = v + 1
                                        Next
                                        ' *** Don't add if ArraySize <1: may be okay to add empty values
                                        Return rtnArrayStringValue
                                    Else
                                        Return Nothing
                                    End If

                                End If
                            End If
                        End If
                    End If
                Next
            Else
                Return Nothing
            End If
            ' Reached only when no field matches. It returns the initial one-element array holding
            ' Nothing.
            Return rtnArrayStringValue
        Catch myError As Exception
            Return rtnArrayStringValue
        End Try
    End Function

#End Region

End Class
