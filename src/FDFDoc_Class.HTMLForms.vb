' Converts between web form data, ADO.NET DataRows and the fields of the current document, which
' is _FDF at index _CurFDFDoc. One method renders a DataRow as an HTML form. The others read
' posted values or a row's columns and, for each name, either overwrite the first field of that
' name or add a new one, typing it as option or textual from OptionNames. The DataRow methods then
' serialize the document to an FDF string, store it in FDFData and return it. Failures are logged
' in _FDFErrors and reported as Nothing or False instead of being thrown.
Imports System.IO

Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.io
Imports System.Web
Imports System.Web.UI

Partial Public Class FDFDoc_Class
    Implements IDisposable

#Region "Private Property Variables"
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Builds the markup by string concatenation, one table row per column in the table's column
    ''' order. Each row holds a label cell and a control chosen by the column's data type. For
    ''' example, a String column "Notes" with MaxLength 500 becomes a 20x70 textarea. A String
    ''' column left at the DataColumn default MaxLength of -1 becomes a text input.
    ''' </summary>
    Public Function FDFCreateHTMLFormFromDataRow(ByVal Dr As DataRow, Optional ByVal method As String = "POST", Optional ByVal action As String = "", Optional ByVal target As String = "_self", Optional ByVal runat As String = "server") As String
        Dim dc As DataColumn
        Dim strColName As String
        Dim strColValue As String
        Dim strReturn As String = ""

        Try
            ' The form's name and id are always "fdfappnet". The method, action, target and runat
            ' attributes come straight from the parameters.
            strReturn = "<form name=""fdfappnet"" id=""fdfappnet"" method=""" & method & """ action=""" & action & """ target=""" & target & """ runat=""" & runat & """>"
            strReturn &= "<table>"
            For Each dc In Dr.Table.Columns
                FoundField = False

                ' Column values are read with the raw column name, before it is encoded below.
                strColName = "" & dc.ColumnName & ""
                ' A DBNull column becomes an empty string, so null and empty values render the
                ' same way.
                If Not IsDBNull(Dr(strColName)) Then
                    strColValue = "" & Dr(strColName) & ""
                Else
                    strColValue = ""
                End If

                ' Encoding happens after the lookup, so the encoded text is used only for the
                ' label, id and name. For example, a column "A&B" is written as "A&amp;B", and the
                ' browser posts it back as "A&B".
                strColName = HttpUtility.HtmlEncode(strColName)
                strColValue = HttpUtility.HtmlEncode(strColValue)

                ' The key is the full type name in lower case, so System.Int32 is matched as
                ' "system.int32". Any type not listed here, such as System.Guid, goes to Case
                ' Else.
                Select Case dc.DataType.ToString.ToLower
                    Case "system.string"
                        ' check for a memo column
                        If dc.MaxLength > 255 Then
                            ' creating text area
                            strReturn &= Environment.NewLine & "<tr><td>" & strColName & "</td><td><textarea id=""" & strColName & """ rows=""20"" cols=""70"" name=""" & strColName & """ runat=""" & runat & """>" & strColValue & "</textarea></td></tr>"
                        Else
                            ' creating input text box
                            strReturn &= Environment.NewLine & "<tr><td>" & strColName & "</td><td><input type=""text"" id=""" & strColName & """ name=""" & strColName & """ value=""" & strColValue & """ runat=""" & runat & """></td></tr>"
                        End If
                    Case "system.char"
                        ' creating input text box
                        strReturn &= Environment.NewLine & "<tr><td>" & strColName & "</td><td><input type=""text"" id=""" & strColName & """ name=""" & strColName & """ value=""" & strColValue & """ runat=""" & runat & """></td></tr>"
                    ' True is preselected only when the value's text equals "true" in any case. A
                    ' DBNull value gives "", so False is selected. The options have no value
                    ' attribute, so the browser posts their text, "True" or "False".
                    Case "system.boolean"
                        ' creating dropdown option box
                        strReturn &= Environment.NewLine & "<tr><td>" & strColName & "</td><td><select id=""" & strColName & """ name=""" & strColName & """ runat=""" & runat & """>" & IIf(strColValue.ToLower = "true", "<option SELECTED>True</option><option>False</option>", "<option>True</option><option SELECTED>False</option>") & "</select>" & "</td></tr>"
                    ' Numbers get a plain text input. The value is shown in its default string
                    ' form.
                    Case "system.integer", "system.int16", "system.int32", "system.int64", "system.long", "system.single", "system.byte", "system.bit", "system.short", "system.decimal", "system.double"
                        ' number column
                        strReturn &= Environment.NewLine & "<tr><td>" & strColName & "</td><td><input type=""text"" id=""" & strColName & """ name=""" & strColName & """ value=""" & strColValue & """ runat=""" & runat & """></td></tr>"
                    ' A file input cannot be prefilled, so no value attribute is written.
                    Case "system.binary"
                        ' blob field, displaying file browse button
                        strReturn &= Environment.NewLine & "<tr><td>" & strColName & "</td><td><input type=""file"" id=""" & strColName & """ name=""" & strColName & """ runat=""" & runat & """></td></tr>"
                    ' Dates are shown with their default string conversion, which depends on the
                    ' current culture.
                    Case "system.datetime", "system.date", "system.time"
                        ' date time column
                        strReturn &= Environment.NewLine & "<tr><td>" & strColName & "</td><td><input type=""text"" id=""" & strColName & """ name=""" & strColName & """ value=""" & strColValue & """ runat=""" & runat & """></td></tr>"
                    ' Unlisted types follow the same MaxLength rule as strings.
                    Case Else
                        ' check for a memo column
                        If dc.MaxLength > 255 Then
                            ' creating text area
                            strReturn &= Environment.NewLine & "<tr><td>" & strColName & "</td><td><textarea id=""" & strColName & """ rows=""20"" cols=""70"" name=""" & strColName & """ runat=""" & runat & """>" & strColValue & "</textarea></td></tr>"
                        Else
                            ' creating input text box
                            strReturn &= Environment.NewLine & "<tr><td>" & strColName & "</td><td><input type=""text"" id=""" & strColName & """ name=""" & strColName & """ value=""" & strColValue & """ runat=""" & runat & """></td></tr>"
                        End If
                End Select

            Next
            ' The submit button is named "submit". FDFCreateFDFFromHTMLForm and
            ' FDFCreateXDPFromHTMLForm skip that posted key unless a field of that name already
            ' exists, so the button does not become a field on the round trip.
            strReturn &= Environment.NewLine & "<tr colspan=2><td><input type=""submit"" id=""submit"" name=""submit"" value=""Submit"" runat=""" & runat & """>   <input type=""reset"" id=""reset"" name=""reset"" value=""Reset"" runat=""" & runat & """></td></tr>"
            strReturn &= Environment.NewLine & "</table>"
            strReturn &= Environment.NewLine & "</form>"

            Return strReturn
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            ' Callers must test for Nothing, not for an empty string, to detect a failure.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks every key in Page.Request.Form and merges it into the current document. An existing
    ''' field of the same name gets the posted value, is enabled and is retyped. An unknown name is
    ''' added through FDFAddField. Returns True once every key is processed, or False after logging
    ''' an exception.
    ''' </summary>
    Public Function FDFCreateFDFFromHTMLForm(ByVal Page As System.Web.UI.Page, Optional ByVal OptionNames() As String = Nothing) As Boolean
        Dim FoundOptionName As Boolean
        Dim FieldEnabled As Boolean
        Dim SelField As String
        Dim SelValue As String
        Dim ifield As FDFField
        Dim OptName As String

        Try
            ' Request.Form is a NameValueCollection. A key posted more than once, such as a
            ' multi-select list, yields its values joined with commas, e.g. "a,b".
            For Each SelField In Page.Request.Form
                ' Every field touched by this method ends up enabled.
                FieldEnabled = True
                SelValue = "" & Page.Request.Form(SelField) & ""
                ' For an empty field list the search is skipped and FoundField stays False, so
                ' every posted key is added as a new field.
                If Me._FDF(Me._CurFDFDoc).struc_FDFFields.Count > 0 Then
                    For Each ifield In Me._FDF(Me._CurFDFDoc).struc_FDFFields
                        ' Names are compared with exact case here, unlike FDFAddRemoveField, which
                        ' ignores case. A posted "Name" does not match an existing "name", and a
                        ' second field is added.
                        If ifield.FieldName = SelField Then
                            ' The list is cleared before adding, so a field that held several
                            ' values ends up with exactly one.
                            ifield.FieldValue.Clear()
                            ifield.FieldValue.Add(SelValue)
                            ifield.FieldEnabled = FieldEnabled

                            ' Any entry of OptionNames equal to the key marks the field as an
                            ' option. Duplicate entries have no extra effect.
                            If OptionNames IsNot Nothing Then
                                For Each OptName In OptionNames
                                    If OptName = SelField Then
                                        FoundOptionName = True
                                    End If
                                Next
                            End If

                            If FoundOptionName Then
                                ifield.FieldType = FieldType.FldOption
                                ' The flag is reset after use so it cannot carry over to the next
                                ' posted key.
                                FoundOptionName = False
                            Else
                                ' An existing field not named in OptionNames is forced back to
                                ' textual, even if it was an option before.
                                ifield.FieldType = FieldType.FldTextual
                            End If
                            ' FoundField is the class-level flag, not a local, so it is shared
                            ' with the other merge methods of this class.
                            FoundField = True
                            ' Only the first field of a given name is updated. Later duplicates
                            ' keep their old values.
                            Exit For
                        Else
                            ' Both flags are cleared for every non-matching field. Because the
                            ' loop exits on a match, FoundField is True afterwards only if some
                            ' field matched.
                            FoundOptionName = False
                            FoundField = False
                        End If
                    Next
                Else
                    FoundField = False
                End If
                If FoundField = False Then
                    ' The "submit" key is skipped only here, when no field of that name exists. An
                    ' existing field named "submit" is still updated above.
                    If "" & SelField & "" = "submit" Then
                        Continue For
                    End If
                    If OptionNames IsNot Nothing Then
                        For Each OptName In OptionNames
                            If OptName = SelField Then
                                FoundOptionName = True
                            End If
                        Next
                    End If

                    If FoundOptionName Then
                        ' The new field is added to the current document.
                        Me.FDFAddField(SelField, SelValue, FieldType.FldOption, FieldEnabled, True)
                        FoundOptionName = False
                    Else
                        Me.FDFAddField(SelField, SelValue, FieldType.FldTextual, FieldEnabled, True)
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does the same merge as FDFCreateFDFFromHTMLForm, but first makes the form named FormName
    ''' current. Names are compared ignoring case, and the form is added through XDPAddForm when no
    ''' document has that name. New fields are then added through XDPAddField with FormName.
    ''' </summary>
    Public Function FDFCreateXDPFromHTMLForm(ByVal Page As System.Web.UI.Page, Optional ByVal OptionNames() As String = Nothing, Optional ByVal FormName As String = "subform1") As Boolean
        Dim FoundOptionName As Boolean
        Dim FieldEnabled As Boolean
        Dim SelField As String
        Dim SelValue As String
        Dim ifield As FDFField
        Dim OptName As String
        Dim curX As Integer

        Try
            ' Any exception while scanning is swallowed, and _CurFDFDoc keeps whatever value it
            ' had before the scan.
            Try
                ' The first document whose name matches wins.
                For curX = 0 To (Me._FDF.Count - 1)
                    ' Documents without a form name are skipped, so ToLower is never called on
                    ' Nothing.
                    If Not String_IsNullOrEmpty(Me._FDF(curX).FormName) Then
                        If "" & Me._FDF(curX).FormName.ToLower & "" = "" & FormName.ToLower & "" Then
                            Me._CurFDFDoc = curX
                            Exit For
                        End If
                    End If
                Next
            Catch ex As Exception
                ' silently ignore a missing form name
            End Try
            ' If the current document is not the form named FormName, that form is added, and
            ' made current, before any fields are written.
            If LCase(Me._FDF(Me._CurFDFDoc).FormName & "") <> LCase(FormName) Then
                Me.XDPAddForm(FormName, "")
            End If

            For Each SelField In Page.Request.Form
                FieldEnabled = True
                SelValue = "" & Page.Request.Form(SelField) & ""
                ' From here on the search runs against the form selected or added above.
                If Me._FDF(Me._CurFDFDoc).struc_FDFFields.Count > 0 Then
                    For Each ifield In Me._FDF(Me._CurFDFDoc).struc_FDFFields
                        If ifield.FieldName = SelField Then
                            ifield.FieldValue.Clear()
                            ifield.FieldValue.Add(SelValue)
                            ifield.FieldEnabled = FieldEnabled

                            If OptionNames IsNot Nothing Then
                                For Each OptName In OptionNames
                                    If OptName = SelField Then
                                        FoundOptionName = True
                                    End If
                                Next
                            End If

                            If FoundOptionName Then
                                ifield.FieldType = FieldType.FldOption
                                FoundOptionName = False
                            Else
                                ifield.FieldType = FieldType.FldTextual
                            End If
                            FoundField = True
                            Exit For
                        Else
                            FoundOptionName = False
                            FoundField = False
                        End If
                    Next
                Else
                    FoundField = False
                End If
                If FoundField = False Then
                    ' As in the FDF variant, the submit button's key is dropped unless a field of
                    ' that name exists.
                    If "" & SelField & "" = "submit" Then
                        Continue For
                    End If
                    If OptionNames IsNot Nothing Then
                        For Each OptName In OptionNames
                            If OptName = SelField Then
                                FoundOptionName = True
                            End If
                        Next
                    End If

                    If FoundOptionName Then
                        ' FormName is passed explicitly, so new fields go to the named form.
                        Me.XDPAddField(SelField, SelValue, FormName, FieldType.FldOption, FieldEnabled, True)
                        FoundOptionName = False
                    Else
                        Me.XDPAddField(SelField, SelValue, FormName, FieldType.FldTextual, FieldEnabled, True)
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies each column of Dr into the field of the same name, compared case-sensitively, in the
    ''' current document, updating or adding as needed. It then serializes the whole document with
    ''' FDFSavetoStr. For example, a column Qty holding 5 with no matching field adds a textual,
    ''' enabled field "Qty" with value "5".
    ''' </summary>
    Public Function FDFSetValuesFromDataRow(ByVal Dr As DataRow, Optional ByVal OptionNames() As String = Nothing) As String
        Dim dc As DataColumn
        Dim strColName As String
        Dim strColValue As String
        Dim strColType As String
        Dim strFieldDef As String = ""
        Dim FieldEnabled As Boolean = True
        Dim CanEdit As Integer = 0
        Dim TmpOptName As String = ""
        Dim FoundOptionName As Boolean = False
        Dim ifield As FDFField
        Dim OptName As String

        Try
            strColName = ""
            strColValue = ""
            strColType = ""
            For Each dc In Dr.Table.Columns
                ' The class-level FoundField flag is reset per column before the search below sets
                ' it.
                FoundField = False

                strColName = "" & dc.ColumnName & ""
                ' A DBNull column yields "", so it clears the field's value rather than leaving it
                ' unchanged.
                If Not IsDBNull(Dr(strColName)) Then
                    strColValue = "" & Dr(strColName) & ""
                Else
                    strColValue = ""
                End If

                If Not dc.DataType Is Nothing Then
                    strColType = "" & dc.DataType.ToString() & ""
                    strFieldDef &= strColName & ";" & strColValue & ";" & strColType & Chr(13) & Chr(10)
                Else
                    strColType = "UNKNOWN"
                    strFieldDef &= strColName & ";" & strColValue & ";" & strColType & Chr(13) & Chr(10)
                End If

                FieldEnabled = True
                'do we need to create or simply update the array?
                If Me._FDF(Me._CurFDFDoc).struc_FDFFields.Count > 0 Then
                    ' Only the first field whose name equals the column name is updated.
                    For Each ifield In Me._FDF(Me._CurFDFDoc).struc_FDFFields
                        If ifield.FieldName = strColName Then
                            ' Any earlier values are dropped, leaving the single column value.
                            ifield.FieldValue.Clear()
                            ifield.FieldValue.Add(strColValue)
                            ifield.FieldEnabled = FieldEnabled

                            If OptionNames IsNot Nothing Then
                                For Each OptName In OptionNames
                                    If OptName = strColName Then
                                        FoundOptionName = True
                                    End If
                                Next
                            End If

                            ' A column listed in OptionNames becomes an option field, and any
                            ' other column becomes textual.
                            If FoundOptionName Then
                                ifield.FieldType = FieldType.FldOption
                                ' Reset so the option flag does not carry over to the next column.
                                FoundOptionName = False
                            Else
                                ifield.FieldType = FieldType.FldTextual
                            End If
                            FoundField = True
                            Exit For
                        Else
                            FoundOptionName = False
                            FoundField = False
                        End If
                    Next
                End If

                'add a new FDF field
                If FoundField = False Then

                    ' The same OptionNames scan decides the type of a newly added field.
                    If OptionNames IsNot Nothing Then
                        For Each OptName In OptionNames
                            If OptName = strColName Then
                                FoundOptionName = True
                            End If
                        Next
                    End If

                    If FoundOptionName Then
                        ' New fields are added to the current document.
                        Me.FDFAddField(strColName, strColValue, FieldType.FldOption, FieldEnabled, True)
                        FoundOptionName = False
                    Else
                        Me.FDFAddField(strColName, strColValue, FieldType.FldTextual, FieldEnabled, True)
                    End If
                End If
            Next

            'create the return data
            Me.FDFData = Me.FDFSavetoStr(FDFType.FDF, True)
            ' FDFData and the return value are the same string. If serialization throws, FDFData
            ' keeps its earlier content and Nothing is returned.
            Return Me.FDFData
        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works like FDFSetValuesFromDataRow, but looks for existing fields in the collection returned
    ''' by XDPGetFields("", ""). It updates the FDFField objects that collection yields. Columns
    ''' with no match are added with FDFAddField, and the result is an FDF serialization.
    ''' </summary>
    Public Function XDPSetValuesFromDataRow(ByVal Dr As DataRow, Optional ByVal OptionNames() As String = Nothing) As String
        Dim dc As DataColumn
        Dim strColName As String
        Dim strColValue As String
        Dim strColType As String
        Dim strFieldDef As String = ""
        Dim FieldEnabled As Boolean = True
        Dim CanEdit As Integer = 0
        Dim TmpOptName As String = ""
        Dim FoundOptionName As Boolean = False
        Dim OptName As String

        Try
            strColName = ""
            strColValue = ""
            strColType = ""
            For Each dc In Dr.Table.Columns
                FoundField = False

                strColName = "" & dc.ColumnName & ""
                If Not IsDBNull(Dr(strColName)) Then
                    strColValue = "" & Dr(strColName) & ""
                Else
                    strColValue = ""
                End If

                If Not dc.DataType Is Nothing Then
                    strColType = "" & dc.DataType.ToString() & ""
                    strFieldDef &= strColName & ";" & strColValue & ";" & strColType & Chr(13) & Chr(10)
                Else
                    strColType = "UNKNOWN"
                    strFieldDef &= strColName & ";" & strColValue & ";" & strColType & Chr(13) & Chr(10)
                End If

                FieldEnabled = True
                'do we need to create or simply update the array?
                For Each ifield As FDFField In XDPGetFields("", "")
                    If ifield.FieldName = strColName Then
                        ifield.FieldValue.Clear()
                        ' The field's values are replaced by the single column value. DBNull
                        ' columns arrive here as "".
                        ifield.FieldValue.Add(strColValue)
                        ifield.FieldEnabled = FieldEnabled

                        If OptionNames IsNot Nothing Then
                            For Each OptName In OptionNames
                                If OptName = strColName Then
                                    FoundOptionName = True
                                End If
                            Next
                        End If

                        ' Option or textual is decided per column from OptionNames, as in the FDF
                        ' variant.
                        If FoundOptionName Then
                            ifield.FieldType = FieldType.FldOption
                            FoundOptionName = False
                        Else
                            ifield.FieldType = FieldType.FldTextual
                        End If
                        FoundField = True
                        Exit For
                    Else
                        FoundOptionName = False
                        FoundField = False
                    End If
                Next

                'add a new FDF field
                If FoundField = False Then

                    If OptionNames IsNot Nothing Then
                        For Each OptName In OptionNames
                            If OptName = strColName Then
                                FoundOptionName = True
                            End If
                        Next
                    End If

                    If FoundOptionName Then
                        ' Unmatched columns go to the current document through FDFAddField, with
                        ' no form name.
                        Me.FDFAddField(strColName, strColValue, FieldType.FldOption, FieldEnabled, True)
                        FoundOptionName = False
                    Else
                        Me.FDFAddField(strColName, strColValue, FieldType.FldTextual, FieldEnabled, True)
                    End If
                End If
            Next

            'create the return data
            Me.FDFData = Me.FDFSavetoStr(FDFType.FDF, True)
            ' The returned string is also kept in FDFData.
            Return Me.FDFData
        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sets whether a field of the current document is enabled. An error is logged if no field matches FieldName (not case sensitive).
    ''' </summary>
    ''' <param name="FieldName">The name of the field to work with. (string)</param>
    ''' <param name="FieldEnabled">True to enable the field, False to disable it. (boolean)</param>
    ''' <remarks>Known Issues: No known issues.
    ''' </remarks>
    Public Sub FDFAddRemoveField(ByVal FieldName As String, Optional ByVal FieldEnabled As Boolean = False)
        ' This local FoundField hides the class-level flag, so this sub leaves the merge methods'
        ' shared state alone.
        Dim FoundField As Boolean
        Dim ifield As FDFField

        Try
            FoundField = False
            If Me._FDF(Me._CurFDFDoc).struc_FDFFields.Count > 0 Then
                For Each ifield In Me._FDF(Me._CurFDFDoc).struc_FDFFields
                    ' Names are compared ignoring case, so "Email" matches a field named "email".
                    If LCase(ifield.FieldName) = LCase(FieldName) Then
                        ifield.FieldEnabled = FieldEnabled
                        FoundField = True
                        ' Returns on the first match, so only that field changes. The not-found
                        ' check below runs only when nothing matched.
                        Exit Sub
                    End If
                Next
            End If

            If Not (FoundField) Then
                ' A missing field is logged with FDFErcFieldNotFound and nothing is thrown. With
                ' the default FieldEnabled of False, a call that passes only a name disables the
                ' field.
                Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found", "FDFAddRemoveField", 1)
            End If
        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub

    ''' <summary>
    ''' A function to look up a field name. If a field matches bstrFieldName (case sensitive only if CaseSensitive is True), then the name of that field is returned.
    ''' </summary>
    ''' <param name="bstrFieldName">The field name to look up. If this is empty, then Nothing is returned.</param>
    ''' <param name="CaseSensitive">Define whether a field name or field value is case sensitive. Within XFA forms, these values are usually true while PDF forms usually contain the CaseSensitive value set to False.</param>
    ''' <returns>The name of the matching field, or an empty string if no field matches.</returns>
    ''' <remarks>Known Issues: No known issues.
    ''' </remarks>
    Public Function FDFNextFieldName(ByVal bstrFieldName As String, Optional ByVal CaseSensitive As Boolean = False) As String
        ' Returns the stored name of the first field that matches, keeping the stored casing. For
        ' example, with fields "Name" and "Age", looking up "age" with CaseSensitive False returns
        ' "Age".
        Dim UseNext As Boolean = False
        Dim FDFField As FDFField

        Try
            Dim returnStr As String
            ' In VB, Nothing compares equal to "", so both an empty and a Nothing argument take
            ' the Else branch and return Nothing.
            If bstrFieldName <> "" Then
                For Each FDFField In Me._FDF(Me._CurFDFDoc).struc_FDFFields
                    If UseNext = True Then
                        returnStr = "" & FDFField.FieldName & ""
                        Return returnStr
                    End If
                    If CaseSensitive = True Then
                        If FDFField.FieldName = bstrFieldName Then
                            UseNext = True
                            returnStr = "" & FDFField.FieldName & ""
                            Return returnStr
                        End If
                    Else
                        ' LCase on both sides makes the comparison ignore case.
                        If LCase(FDFField.FieldName) = LCase(bstrFieldName) Then
                            UseNext = True
                            returnStr = "" & FDFField.FieldName & ""
                            Return returnStr
                        End If
                    End If
                Next
            Else
                Return Nothing
            End If
            ' When the loop finds no match, UseNext is still False, so an empty string is
            ' returned.
            If (UseNext = False Or Me._FDF(Me._CurFDFDoc).struc_FDFFields.Count > 0) Then
                Return ""
            End If
        Catch ex As Exception
            ' Exceptions, such as a _CurFDFDoc outside the document list, are logged and give
            ' Nothing.
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try

        Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFieldNotFound, "Error: Field Not Found.", "FDFDoc.FDFGetValue()", 1)
        Return Nothing
    End Function

    ''' <summary>
    ''' A function to return the value of the first field whose name matches FieldName.
    ''' </summary>
    ''' <param name="FieldName">The name of the field to work with. This must be an exact match to the field name. (string)</param>
    ''' <param name="CaseSensitive">Define whether a field name or field value is case sensitive. Within XFA forms, these values are usually true while PDF forms usually contain the CaseSensitive value set to False.</param>
    ''' <returns>A string containing the first value of the first field that matches FieldName, or Nothing if no field matches. If a field could have more than 1 value, then use the .Field() parameter instead.</returns>
    ''' <remarks>Known Issues: No known issues.
    ''' </remarks>
    Public Function FDFGetValue(ByVal FieldName As String, CaseSensitive As Boolean) As String
        ' Returns the first value of the first matching field, passed through FDFCheckCharReverse.
        ' Fields with empty names are skipped. Returns Nothing when the list is empty or no field
        ' matches.
        Dim FoundField As Boolean
        Dim ifield As FDFField

        Try
            FoundField = False
            If Me._FDF(Me._CurFDFDoc).struc_FDFFields.Count > 0 Then
                For Each ifield In Me._FDF(Me._CurFDFDoc).struc_FDFFields
                    If CaseSensitive = True Then
                        If Not (String_IsNullOrEmpty(ifield.FieldName)) Then
                            If "" & ifield.FieldName & "" = FieldName Then
                                ' A matched field with an empty value list makes FieldValue(0)
                                ' throw. That is logged as an internal error and also returns
                                ' Nothing.
                                Return FDFCheckCharReverse("" & ifield.FieldValue(0) & "")
                            End If
                        End If
                    Else
                        If Not (String_IsNullOrEmpty(ifield.FieldName)) Then
                            ' With CaseSensitive False, both names are lower-cased before
                            ' comparing.
                            If "" & LCase(ifield.FieldName) & "" = LCase(FieldName) Then
                                Return FDFCheckCharReverse("" & ifield.FieldValue(0) & "")
                            End If
                        End If
                    End If
                Next
            End If
            ' Nothing here means no field matched.
            Return Nothing
        Catch ex As Exception
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try
    End Function

#End Region

End Class
