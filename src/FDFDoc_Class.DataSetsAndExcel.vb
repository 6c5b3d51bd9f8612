' Moves form field data between the FDF and XDP documents held by this class and ADO.NET data, and
' renders the loaded fields as HTML. XDPSetDataRowFromValues pulls XDP values into a DataRow,
' converting each one to its column's type. FDFSetValuesFromDataSet pushes the first row of a
' DataSet's first table into the current FDF document (_FDF(_CurFDFDoc)) and returns the
' serialized FDF, which is also kept in FDFData. GetDataFromExcel reads a worksheet range through
' OLE DB into a DataSet of the shape FDFSetValuesFromDataSet reads. FDFCreateHTMLFormFromFDF walks
' every document in _FDF and emits form markup. Each method catches its own exceptions, records
' them in _FDFErrors and returns a fallback value, so callers must inspect that error collection.
Option Explicit On
Imports System
Imports System.Web
Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Partial Public Class FDFDoc_Class
    Implements IDisposable


    ''' <summary>
    ''' Fills each column of Dr with the XDP value of the same name, converted according to the
    ''' column's DataType. It skips the auto-increment column and any column for which XDPGetValue
    ''' returns Nothing. The same row object is returned even when an error occurs, and columns
    ''' assigned before the failure keep their new values.
    ''' </summary>
    Public Function XDPSetDataRowFromValues(ByVal Dr As DataRow, ByVal AutoIncrementField As String) As DataRow
        Try
            Dim column As DataColumn
            Dim CurFieldName, CurDataType As String
            For Each column In Dr.Table.Columns
                FoundField = False
                CurFieldName = column.ColumnName & ""
                ' The comparison lowercases both sides, so "ID" skips a column named "id". A
                ' Nothing AutoIncrementField throws on ToLower, the Catch logs it and the row
                ' comes back untouched.
                If CurFieldName.ToLower <> AutoIncrementField.ToLower Then
                    If Not column.DataType Is Nothing Then
                        ' Columns with no matching XDP value keep whatever the row already held.
                        If Not Me.XDPGetValue(CurFieldName) Is Nothing Then

                            ' DataType.ToString yields the full type name, e.g. "System.Int32",
                            ' which becomes "system.int32" to match the Case labels. A type with
                            ' no label here, such as System.Guid, leaves the column unchanged.
                            CurDataType = LCase(column.DataType.ToString & "")
                            Select Case CurDataType
                                Case "system.dbnull"
                                    Dr(CurFieldName) = Me.XDPGetValue(CurFieldName) & ""
                                Case "system.sbyte"
                                    ' An empty value is stored as DBNull rather than 0, so blank
                                    ' form fields become null columns; the other numeric and date
                                    ' cases follow the same rule.
                                    If Me.XDPGetValue(CurFieldName) = "" Then
                                        Dr(CurFieldName) = DBNull.Value
                                    Else
                                        ' IIf evaluates both arms, then text that is not numeric
                                        ' is replaced by 0. For example "abc" stores 0, while "12"
                                        ' + 0 gives 12 before CSByte.
                                        Dr(CurFieldName) = CSByte(IIf(IsNumeric(Me.XDPGetValue(CurFieldName)), Me.XDPGetValue(CurFieldName), 0) + 0)
                                    End If
                                Case "system.empty"
                                    Dr(CurFieldName) = Me.XDPGetValue(CurFieldName) & ""
                                Case "system.object"
                                    ' Object columns receive the value exactly as XDPGetValue
                                    ' returned it, with no conversion.
                                    Dr(CurFieldName) = Me.XDPGetValue(CurFieldName)
                                Case "system.string"
                                    Dr(CurFieldName) = Me.XDPGetValue(CurFieldName) & ""
                                Case "system.char"
                                    Dr(CurFieldName) = Me.XDPGetValue(CurFieldName) & ""
                                Case "system.character"
                                    Dr(CurFieldName) = Me.XDPGetValue(CurFieldName) & ""
                                Case "system.boolean"
                                    ' The raw text goes through CheckBoxValue before storing.
                                    ' Unlike the numeric cases there is no empty-to-DBNull branch,
                                    ' so an empty value is still passed to CheckBoxValue.
                                    Dr(CurFieldName) = CheckBoxValue(Me.XDPGetValue(CurFieldName)) + 0
                                Case "system.datetime"
                                    If Me.XDPGetValue(CurFieldName) = "" Then
                                        Dr(CurFieldName) = DBNull.Value
                                    Else
                                        ' Text that IsDate rejects becomes CDate(Nothing), which
                                        ' is the default Date value, so "hello" stores that
                                        ' default rather than DBNull.
                                        Dr(CurFieldName) = CDate(IIf(IsDate(Me.XDPGetValue(CurFieldName)), Me.XDPGetValue(CurFieldName), Nothing))
                                    End If
                                Case "system.date"
                                    If Me.XDPGetValue(CurFieldName) = "" Then
                                        Dr(CurFieldName) = DBNull.Value
                                    Else
                                        Dr(CurFieldName) = CDate(IIf(IsDate(Me.XDPGetValue(CurFieldName)), Me.XDPGetValue(CurFieldName), Nothing))
                                    End If
                                Case "system.time"
                                    If Me.XDPGetValue(CurFieldName) = "" Then
                                        Dr(CurFieldName) = DBNull.Value
                                    Else
                                        Dr(CurFieldName) = CDate(IIf(IsDate(Me.XDPGetValue(CurFieldName)), Me.XDPGetValue(CurFieldName), Nothing))
                                    End If
                                Case "system.single"
                                    If Me.XDPGetValue(CurFieldName) = "" Then
                                        Dr(CurFieldName) = DBNull.Value
                                    Else
                                        Dr(CurFieldName) = CSng(IIf(IsNumeric(Me.XDPGetValue(CurFieldName)), Me.XDPGetValue(CurFieldName), 0) + 0)
                                    End If
                                Case "system.byte"
                                    If Me.XDPGetValue(CurFieldName) = "" Then
                                        Dr(CurFieldName) = DBNull.Value
                                    Else
                                        ' A numeric value outside the target range, e.g. "300" for
                                        ' a byte column, makes CByte throw OverflowException. The
                                        ' Catch then logs it and returns the row with only the
                                        ' earlier columns filled.
                                        Dr(CurFieldName) = CByte(IIf(IsNumeric(Me.XDPGetValue(CurFieldName)), Me.XDPGetValue(CurFieldName), 0) + 0)
                                    End If
                                Case "system.double"
                                    If Me.XDPGetValue(CurFieldName) = "" Then
                                        Dr(CurFieldName) = DBNull.Value
                                    Else
                                        Dr(CurFieldName) = CDbl(IIf(IsNumeric(Me.XDPGetValue(CurFieldName)), Me.XDPGetValue(CurFieldName), 0) + 0)
                                    End If
                                Case "system.int16"
                                    If Me.XDPGetValue(CurFieldName) = "" Then
                                        Dr(CurFieldName) = DBNull.Value
                                    Else
                                        ' The value is converted with CInt and the DataRow then
                                        ' stores it in the column's own type.
                                        Dr(CurFieldName) = CInt(IIf(IsNumeric(Me.XDPGetValue(CurFieldName)), Me.XDPGetValue(CurFieldName), 0) + 0)
                                    End If
                                Case "system.int32"
                                    If Me.XDPGetValue(CurFieldName) = "" Then
                                        Dr(CurFieldName) = DBNull.Value
                                    Else
                                        Dr(CurFieldName) = CInt(IIf(IsNumeric(Me.XDPGetValue(CurFieldName)), Me.XDPGetValue(CurFieldName), 0) + 0)
                                    End If
                                Case "system.int64"
                                    If Me.XDPGetValue(CurFieldName) = "" Then
                                        Dr(CurFieldName) = DBNull.Value
                                    Else
                                        Dr(CurFieldName) = CLng(IIf(IsNumeric(Me.XDPGetValue(CurFieldName)), Me.XDPGetValue(CurFieldName), 0) + 0)
                                    End If
                                Case "system.uint16"
                                    If Me.XDPGetValue(CurFieldName) = "" Then
                                        Dr(CurFieldName) = DBNull.Value
                                    Else
                                        Dr(CurFieldName) = CInt(IIf(IsNumeric(Me.XDPGetValue(CurFieldName)), Me.XDPGetValue(CurFieldName), 0) + 0)
                                    End If
                                Case "system.uint32"
                                    If Me.XDPGetValue(CurFieldName) = "" Then
                                        Dr(CurFieldName) = DBNull.Value
                                    Else
                                        Dr(CurFieldName) = CUInt(IIf(IsNumeric(Me.XDPGetValue(CurFieldName)), Me.XDPGetValue(CurFieldName), 0) + 0)
                                    End If
                                Case "system.uint64"
                                    If Me.XDPGetValue(CurFieldName) = "" Then
                                        Dr(CurFieldName) = DBNull.Value
                                    Else
                                        Dr(CurFieldName) = CULng(IIf(IsNumeric(Me.XDPGetValue(CurFieldName)), Me.XDPGetValue(CurFieldName), 0) + 0)
                                    End If
                                Case "system.decimal"
                                    If Me.XDPGetValue(CurFieldName) = "" Then
                                        Dr(CurFieldName) = DBNull.Value
                                    Else
                                        Dr(CurFieldName) = CDec(IIf(IsNumeric(Me.XDPGetValue(CurFieldName)), Me.XDPGetValue(CurFieldName), 0) + 0)
                                    End If
                            End Select
                        End If
                    End If
                End If
            Next
            ' The caller gets back the very DataRow it passed in, now modified in place.
            XDPSetDataRowFromValues = Dr
        Catch ex As Exception
            ' The exception is recorded rather than rethrown, so a partial update is only visible
            ' through _FDFErrors.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            XDPSetDataRowFromValues = Dr
        End Try
    End Function
    ''' <summary>
    ''' Copies the first row of Ds.Tables(0) into the current FDF document, one field per column,
    ''' with every value turned into a string. A field that already exists has its value replaced,
    ''' and a missing field is added. Names listed in OptionNames are typed FldOption and all others
    ''' FldTextual. The whole document is then saved to an FDF string, stored in FDFData and
    ''' returned. A table with no rows throws on Rows(0), which is logged, and the method returns
    ''' Nothing.
    ''' </summary>
    Public Function FDFSetValuesFromDataSet(ByVal Ds As DataSet, Optional ByVal OptionNames() As String = Nothing) As String
        Try
            Dim column As DataColumn
            Dim RedoField As Boolean
            Dim FoundOptionName As Boolean
            Dim CurFieldName, CurDataType, CurFieldValue As String
            Dim CurFields As String = ""
            For Each column In Ds.Tables(0).Columns
                FoundField = False

                CurFieldName = column.ColumnName & ""
                If Not IsDBNull(Ds.Tables(0).Rows(0)(CurFieldName)) Then
                    ' DBNull becomes "". Other values go through CStr, so dates and decimals are
                    ' formatted by the current culture.
                    CurFieldValue = CStr(Ds.Tables(0).Rows(0)(CurFieldName)) & ""
                Else
                    CurFieldValue = ""
                End If

                If Not column.DataType Is Nothing Then
                    CurDataType = column.DataType.ToString & ""
                    ' CurFields accumulates one "name;value;type" line per column, e.g.
                    ' "Age;42;System.Int32".
                    CurFields = CurFields & CurFieldName & ";" & CurFieldValue & ";" & CurDataType & vbNewLine
                Else
                    CurDataType = "UNKNOWN"
                    CurFields = CurFields & CurFieldName & ";" & CurFieldValue & ";" & CurDataType & vbNewLine
                End If
                ' RedoField is always True here, so every field this method touches or creates
                ' ends up enabled.
                RedoField = True
                If _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 Then
                    For Each CurFDFField As FDFField In _FDF(_CurFDFDoc).struc_FDFFields
                        ' Field names must match the column name exactly, including case, unlike
                        ' the case-insensitive check in XDPSetDataRowFromValues.
                        If CurFDFField.FieldName = CurFieldName Then
                            ' Clearing before adding leaves the field with exactly one value, even
                            ' if it previously held a multi-value list.
                            CurFDFField.FieldValue.Clear()
                            CurFDFField.FieldValue.Add(CurFieldValue)
                            CurFDFField.FieldEnabled = RedoField
                            ' The whole OptionNames list is scanned each time, so a duplicate
                            ' entry has the same effect as a single one.
                            If Not OptionNames Is Nothing Then
                                For Each Item As String In OptionNames
                                    If Item = CurFieldName Then
                                        FoundOptionName = True
                                    End If
                                Next
                            End If
                            If FoundOptionName Then
                                CurFDFField.FieldType = FieldType.FldOption
                                ' The flag is cleared after use so the next column starts
                                ' unmarked.
                                FoundOptionName = False
                            Else
                                CurFDFField.FieldType = FieldType.FldTextual
                            End If
                            ' Stops at the first matching field, so only one field per name is
                            ' updated.
                            FoundField = True
                            Exit For
                        Else
                            FoundOptionName = False
                            FoundField = False
                        End If
                    Next
                End If
                ' No field of this name exists in the current document, so one is appended through
                ' FDFAddField using the same option-or-text rule.
                If Not FoundField Then
                    If Not OptionNames Is Nothing Then
                        For Each Item As String In OptionNames
                            If Item = CurFieldName Then
                                FoundOptionName = True
                            End If
                        Next
                    End If
                    If FoundOptionName Then
                        Me.FDFAddField(CurFieldName, CurFieldValue, FieldType.FldOption, RedoField, True)
                        FoundOptionName = False
                    Else
                        Me.FDFAddField(CurFieldName, CurFieldValue, FieldType.FldTextual, RedoField, True)
                    End If
                End If
            Next
            ' The document is serialized only after all columns are applied, and the result is
            ' kept in FDFData as well as returned.
            FDFData = Me.FDFSavetoStr(FDFType.FDF, True)
            FDFSetValuesFromDataSet = Me.FDFData
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            FDFSetValuesFromDataSet = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens the workbook named by FileName through the Jet OLE DB provider with Excel 8.0 extended
    ''' properties. It runs SELECT * against the given range or sheet and returns the filled
    ''' DataSet. On any failure, such as a missing file or an unknown range, the error is logged and
    ''' Nothing is returned.
    ''' </summary>
    Public Function GetDataFromExcel(ByVal FileName As String, ByVal RangeName As String) As DataSet
        Try
            Dim strConn As String
            Dim objCmdSelect As System.Data.OleDb.OleDbCommand
            Dim objConn As System.Data.OleDb.OleDbConnection
            Dim objAdapter1 As System.Data.OleDb.OleDbDataAdapter
            Dim objDataset1 As DataSet
            strConn = "Provider=Microsoft.Jet.OLEDB.4.0;" _
            & "Data Source=" & FileName & "; " _
             & "Extended Properties=Excel 8.0;"

            'Creating the connection
            objConn = New System.Data.OleDb.OleDbConnection(strConn)
            ' The connection is opened before the command is built, so a bad path or provider
            ' fails here and goes to the Catch.
            objConn.Open()

            'Quoting the range name as a single identifier
            Dim SafeRangeName As String = RangeName.Trim()
            ' Removes one surrounding pair of brackets if the caller already supplied them, e.g.
            ' "[Sheet1$]" becomes "Sheet1$".
            If SafeRangeName.StartsWith("[") AndAlso SafeRangeName.EndsWith("]") AndAlso SafeRangeName.Length >= 2 Then
                SafeRangeName = SafeRangeName.Substring(1, SafeRangeName.Length - 2)
            End If
            ' Strips any remaining brackets and wraps the name once. For example " Sheet1$ "
            ' becomes "[Sheet1$]" and "My[Range]" becomes "[MyRange]", so the text after FROM is a
            ' single bracketed identifier.
            SafeRangeName = "[" & SafeRangeName.Replace("[", "").Replace("]", "") & "]"

            'Creating the command object
            objCmdSelect = New System.Data.OleDb.OleDbCommand("SELECT * FROM " & SafeRangeName, objConn)

            'Creating the DataAdapter object
            objAdapter1 = New System.Data.OleDb.OleDbDataAdapter
            ' The adapter reuses the already open connection, and Fill leaves it open, so the
            ' explicit Close below is what releases it.
            objAdapter1.SelectCommand = objCmdSelect

            ''Creating and filling the dataset
            objDataset1 = New DataSet()
            ' Fill creates one DataTable with the adapter's default table name, and that table is
            ' what Tables(0) refers to downstream.
            objAdapter1.Fill(objDataset1)
            'Closing the connection
            objConn.Close()
            GetDataFromExcel = objDataset1
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            GetDataFromExcel = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds an HTML form string from the fields of every loaded FDF document, one table row per
    ''' field, followed by submit and reset buttons. Fields carrying display names or display values
    ''' are rendered as option lists. Other fields become a text input, or a textarea when the value
    ''' is long or multi-line. The four parameters are copied into the form tag, and runat is also
    ''' copied onto each control. Returns Nothing if an exception occurs.
    ''' </summary>
    Public Function FDFCreateHTMLFormFromFDF(Optional ByVal method As String = "POST", Optional ByVal action As String = "", Optional ByVal target As String = "_self", Optional ByVal runat As String = "server") As String
        FDFCreateHTMLFormFromFDF = Nothing
        Try
            Dim Result As String = ""
            Dim CurDoc, j, k, l As Integer
            Dim FieldName, FieldValue As String
            ' The form's name and id are fixed as "fdfappnet", so two forms built this way on one
            ' page share them.
            Result = "<form name=""fdfappnet"" id=""fdfappnet"" method=""" & method & """ action=""" & action & """ target=""" & target & """ runat=""" & runat & """>"
            Result = Result & "<table>"

            ' Documents are walked in list order, so fields from every document end up in one
            ' form, not just those of _CurFDFDoc.
            For CurDoc = 0 To _FDF.Count - 1
                If _FDF(CurDoc).struc_FDFFields.Count > 0 Then
                For Each item As FDFField In _FDF(CurDoc).struc_FDFFields
                    FoundField = False
                    ' The name is HTML-encoded once and reused as label text, id and name, so a
                    ' field "a<b" appears as "a&lt;b" in all three places.
                    FieldName = HttpUtility.HtmlEncode(item.FieldName & "")
                    ' This is the choice-list path: taken when the field has display names, or has
                    ' display values but no field values.
                    If item.DisplayName.Count > 0 Or (item.DisplayValue.Count > 0 And item.FieldValue.Count <= 0) Then
                        ' A select element is opened only when the first display name is
                        ' non-empty.
                        If item.DisplayName.Count > 0 AndAlso item.DisplayName(0).Length > 0 Then
                            Result = Result & Environment.NewLine & "<tr><td>" & FieldName & "</td><td>"
                            Result = Result & Environment.NewLine & "<select id=""" & FieldName & """ name=""" & FieldName & """ runat=""" & runat & """>"
                            If item.DisplayName.Count > 0 Then
                                ' Option pairing: when DisplayName and DisplayValue counts match,
                                ' values come from DisplayValue. Otherwise, when they match
                                ' FieldValue, values come from FieldValue. Otherwise, with more
                                ' than one name and at most one entry in either other list, each
                                ' name serves as both value and text. For example names
                                ' {"Yes","No"} with values {"Y","N"} give <option
                                ' value="Y">Yes</option>. Any other mix of counts yields no
                                ' options.
                                If item.DisplayName.Count = item.DisplayValue.Count Then
                                    For j = 0 To item.DisplayName.Count - 1
                                        Result = Result & Environment.NewLine & "<option value=""" & HttpUtility.HtmlEncode(item.DisplayValue(j) & "") & """>" & HttpUtility.HtmlEncode(item.DisplayName((j)) & "") & "</option>"
                                    Next
                                ElseIf item.DisplayName.Count = item.FieldValue.Count Then
                                    For k = 0 To item.DisplayName.Count - 1
                                        Result = Result & Environment.NewLine & "<option value=""" & HttpUtility.HtmlEncode(item.FieldValue(k) & "") & """>" & HttpUtility.HtmlEncode(item.DisplayName(k) & "") & "</option>"
                                    Next
                                ElseIf item.DisplayName.Count > 1 And (item.DisplayValue.Count <= 1 Or item.FieldValue.Count <= 1) Then
                                    For l = 0 To item.DisplayName.Count - 1
                                        Result = Result & Environment.NewLine & "<option value=""" & HttpUtility.HtmlEncode(item.DisplayName(l) & "") & """>" & HttpUtility.HtmlEncode(item.DisplayName(l) & "") & "</option>"
                                    Next
                                End If
                            End If
                        Else
                            ' This path is reached when the first display name is empty or only
                            ' display values exist. A field with several values is listed as
                            ' options using the same count-matching order as above, with
                            ' FieldValue used for both value and text as the last choice.
                            If item.FieldValue.Count > 1 Then
                                If item.DisplayName.Count = item.DisplayValue.Count Then
                                    For j = 0 To item.DisplayName.Count - 1
                                        Result = Result & Environment.NewLine & "<option value=""" & HttpUtility.HtmlEncode(item.DisplayValue(j) & "") & """>" & HttpUtility.HtmlEncode(item.DisplayName((j)) & "") & "</option>"
                                    Next
                                ElseIf item.DisplayName.Count = item.FieldValue.Count Then
                                    For k = 0 To item.DisplayName.Count - 1
                                        Result = Result & Environment.NewLine & "<option value=""" & HttpUtility.HtmlEncode(item.FieldValue(k) & "") & """>" & HttpUtility.HtmlEncode(item.DisplayName(k) & "") & "</option>"
                                    Next
                                ElseIf item.FieldValue.Count > 1 And (item.DisplayName.Count <= 1 Or item.DisplayValue.Count <= 1) Then
                                    For l = 0 To item.DisplayName.Count - 1
                                        Result = Result & Environment.NewLine & "<option value=""" & HttpUtility.HtmlEncode(item.FieldValue(l) & "") & """>" & HttpUtility.HtmlEncode(item.FieldValue(l) & "") & "</option>"
                                    Next
                                End If
                            Else
                                ' Only the first value is shown, and DBNull is treated as an empty
                                ' string.
                                If item.FieldValue.Count > 0 AndAlso Not IsDBNull(item.FieldValue(0)) Then
                                    FieldValue = item.FieldValue(0) & ""
                                Else
                                    FieldValue = ""
                                End If
                                ' Values longer than 255 characters, or containing CR or LF
                                ' anywhere, get a 10-row, 50-column textarea. For example a
                                ' 300-character string or "a" & vbCrLf & "b" becomes a textarea,
                                ' while "abc" becomes a single-line input.
                                If FieldValue.Length > 255 Then
                                    Result = Result & Environment.NewLine & "<tr><td>" & FieldName & "</td><td><textarea id=""" & FieldName & """ rows=""10"" cols=""50"" name=""" & FieldName & """ runat=""" & runat & """>" & HttpUtility.HtmlEncode(FieldValue) & "</textarea></td></tr>"

                                ElseIf InStr(FieldValue & "", Chr(10)) Or InStr(FieldValue & "", Chr(13)) Or InStr(FieldValue & "", vbNewLine) Or InStr(FieldValue & "", vbCrLf) Then
                                    Result = Result & Environment.NewLine & "<tr><td>" & FieldName & "</td><td><textarea id=""" & FieldName & """ rows=""10"" cols=""50"" name=""" & FieldName & """ runat=""" & runat & """>" & HttpUtility.HtmlEncode(FieldValue) & "</textarea></td></tr>"
                                Else
                                    Result = Result & Environment.NewLine & "<tr><td>" & FieldName & "</td><td><input type=""text"" id=""" & FieldName & """ name=""" & FieldName & """ value=""" & HttpUtility.HtmlEncode(FieldValue) & """ runat=""" & runat & """></td></tr>"
                                End If
                            End If
                        End If
                        ' This closing markup is appended for every field on the choice-list path,
                        ' whichever inner branch ran.
                        Result = Result & Environment.NewLine & "</select></td></tr>"
                    Else
                        ' This is the plain-field path: only the first value is used, and a field
                        ' with no values shows as empty.
                        If item.FieldValue.Count > 0 Then
                            FieldValue = item.FieldValue(0) & ""
                        Else
                            FieldValue = ""
                        End If
                        ' Fields whose name String_IsNullOrEmpty reports as empty produce no row
                        ' at all.
                        If Not String_IsNullOrEmpty(item.FieldName) Then
                            If FieldValue.Length > 255 Then
                                Result = Result & Environment.NewLine & "<tr><td>" & FieldName & "</td><td><textarea id=""" & FieldName & """ rows=""10"" cols=""50"" name=""" & FieldName & """ runat=""" & runat & """>" & HttpUtility.HtmlEncode(FieldValue) & "</textarea></td></tr>"
                            ElseIf InStr(FieldValue & "", Chr(10)) Or InStr(FieldValue & "", Chr(13)) Or InStr(FieldValue & "", vbNewLine) Or InStr(FieldValue & "", vbCrLf) Then
                                Result = Result & Environment.NewLine & "<tr><td>" & FieldName & "</td><td><textarea id=""" & FieldName & """ rows=""10"" cols=""50"" name=""" & FieldName & """ runat=""" & runat & """>" & HttpUtility.HtmlEncode(FieldValue) & "</textarea></td></tr>"
                            Else
                                Result = Result & Environment.NewLine & "<tr><td>" & FieldName & "</td><td><input type=""text"" id=""" & FieldName & """ name=""" & FieldName & """ value=""" & HttpUtility.HtmlEncode(FieldValue) & """ runat=""" & runat & """></td></tr>"
                            End If
                        End If
                    End If
                Next
                End If
            Next
            ' The buttons are appended once, after all documents, so they sit at the end of the
            ' combined form.
            Result = Result & Environment.NewLine & "<tr colspan=2><td><input type=""submit"" id=""submit"" name=""submit"" value=""Submit"" runat=""" & runat & """>   <input type=""reset"" id=""reset"" name=""reset"" value=""Reset"" runat=""" & runat & """></td></tr>"
            Result = Result & Environment.NewLine & "</table>"
            Result = Result & Environment.NewLine & "</form>"

            ' The result is a markup fragment that can be embedded directly in a page. Its values
            ' and labels are HTML-encoded, but the form-tag parameters are inserted as given.
            FDFCreateHTMLFormFromFDF = Result
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            ' On error the caller gets Nothing, and the exception details are in _FDFErrors.
            FDFCreateHTMLFormFromFDF = Nothing
        End Try
    End Function
End Class
