' Copies form-field values from the current FDF document (_FDF(_CurFDFDoc)) into ADO.NET data,
' converting each value to its column's type. One function fills a chosen row of a DataSet's first
' table, and the other fills a single DataRow. Both walk the columns and look up the form field
' with the same name. They skip auto-increment columns, unknown fields and fields whose first
' match is disabled, then write through the same type switch. Any exception is logged through
' _FDFErrors, and the caller gets back the object it passed in, filled only up to the failing
' column.
#Region "Imports"

Imports System
Imports System.Data
Imports System.Collections.Generic

#End Region

Partial Public Class FDFDoc_Class

#Region "Enumerations"

#End Region

#Region "Structures"

#End Region

#Region "Member Variables"
#End Region


#Region "Public Functions And Subs"

#Region "DataSets"

    ''' <summary>
    ''' Fills row Row_Number (default 0, the first row) of Ds.Tables(0) in place and returns the
    ''' same DataSet. Only the first table is used. If Ds has no tables, the exception is caught and
    ''' Ds comes back unchanged.
    ''' </summary>
    Public Function FDFSetDataSetFromValues(ByVal Ds As System.Data.DataSet, Optional ByVal Row_Number As Integer = 0) As System.Data.DataSet
        Try
            ' Each column is handled on its own. A column whose name matches no form field is left
            ' with whatever value the row already held.
            For Each col As DataColumn In Ds.Tables(0).Columns
                ' FoundField is class state, and it is reset for every column before the field
                ' lookups below.
                FoundField = False
                Dim FieldName As String = col.ColumnName & ""
                ' The document's field count is checked again for each column, so a document with
                ' no fields leaves every column untouched. Auto-increment columns are never
                ' overwritten, which keeps their keys as the table generated them.
                If _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 And Not col.AutoIncrement = True Then
                    If Not col.DataType Is Nothing Then
                        ' A Row_Number past the last row skips the column instead of throwing. On
                        ' an empty table this skips every column, and Ds is returned unchanged.
                        If Row_Number < Ds.Tables(0).Rows.Count Then
                            Dim flds As FDFField() = Me.FDFGetFields(FieldName)
                            ' Only the first field returned for this name decides. If it is
                            ' disabled, the column keeps its current value even when other fields
                            ' share the name.
                            If flds.Length > 0 AndAlso flds(0).FieldEnabled = True Then
                                ' The switch keys on the lower-cased full type name, for example
                                ' "system.int32" for an Integer column. A type with no Case here,
                                ' such as Guid, is left untouched.
                                Select Case LCase(col.DataType.ToString & "")
                                    Case "system.dbnull"
                                        ' This branch alone reads through XDPGetValue. Appending
                                        ' "" turns a Nothing result into an empty string.
                                        Ds.Tables(0).Rows(Row_Number)(FieldName) = XDPGetValue(FieldName) & ""
                                    Case "system.sbyte"
                                        ' A blank field stores DBNull rather than 0. This lets a
                                        ' nullable numeric column tell "left empty" apart from
                                        ' "entered zero".
                                        If FDFGetValue(FieldName) = "" Then
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = DBNull.Value
                                        Else
                                            ' IIf evaluates both branches, so FDFGetValue runs
                                            ' again here. A non-numeric value becomes 0. The
                                            ' Object + 0 step turns a numeric string into a Double
                                            ' first, so "-5" becomes -5.0 and CSByte gives -5. A
                                            ' value such as "200" overflows, and the Catch below
                                            ' ends the whole loop.
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = CSByte(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.empty"
                                        Ds.Tables(0).Rows(Row_Number)(FieldName) = FDFGetValue(FieldName) & ""
                                    Case "system.object"
                                        ' An Object column gets the raw return of FDFGetValue,
                                        ' with no conversion and no "" appended.
                                        Ds.Tables(0).Rows(Row_Number)(FieldName) = FDFGetValue(FieldName)
                                    Case "system.string"
                                        Ds.Tables(0).Rows(Row_Number)(FieldName) = FDFGetValue(FieldName) & ""
                                    Case "system.char"
                                        Ds.Tables(0).Rows(Row_Number)(FieldName) = FDFGetValue(FieldName) & ""
                                    Case "system.character"
                                        Ds.Tables(0).Rows(Row_Number)(FieldName) = FDFGetValue(FieldName) & ""
                                    Case "system.boolean"
                                        ' CheckBoxValue("True") + 0 gives -1, which the Boolean
                                        ' column stores back as True. "False" gives 0, which is
                                        ' stored as False.
                                        Ds.Tables(0).Rows(Row_Number)(FieldName) = CheckBoxValue(FDFGetValue(FieldName)) + 0
                                    Case "system.datetime"
                                        ' Every numeric and date branch first tests for a blank
                                        ' value. When FDFGetValue returns Nothing, the VB string
                                        ' comparison treats it as "", so the column is set to
                                        ' DBNull.
                                        If FDFGetValue(FieldName) = "" Then
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = DBNull.Value
                                        Else
                                            ' A value IsDate rejects becomes Nothing, and
                                            ' CDate(Nothing) gives the default Date value.
                                            ' Unreadable text is therefore stored as that default
                                            ' date, not as DBNull.
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = CDate(IIf(IsDate(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), Nothing))
                                        End If
                                    Case "system.date"
                                        If FDFGetValue(FieldName) = "" Then
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = DBNull.Value
                                        Else
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = CDate(IIf(IsDate(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), Nothing))
                                        End If
                                    Case "system.time"
                                        If FDFGetValue(FieldName) = "" Then
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = DBNull.Value
                                        Else
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = CDate(IIf(IsDate(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), Nothing))
                                        End If
                                    Case "system.single"
                                        If FDFGetValue(FieldName) = "" Then
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = DBNull.Value
                                        Else
                                            ' Example: "3.75" passes IsNumeric, becomes the Double
                                            ' 3.75 and is stored as the Single 3.75. Text such as
                                            ' "abc" becomes 0.
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = CSng(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.byte"
                                        If FDFGetValue(FieldName) = "" Then
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = DBNull.Value
                                        Else
                                            ' CByte rounds to even at .5, so "2.5" gives 2 and
                                            ' "3.5" gives 4. Negative values and values over 255
                                            ' throw, and the Catch ends the loop.
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = CByte(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.double"
                                        If FDFGetValue(FieldName) = "" Then
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = DBNull.Value
                                        Else
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = CDbl(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.int16"
                                        If FDFGetValue(FieldName) = "" Then
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = DBNull.Value
                                        Else
                                            ' An Int16 column is given an Int32 value, and the
                                            ' DataColumn narrows it on storing. A value such as
                                            ' "40000" fails there instead of in CInt, and the
                                            ' error lands in the Catch.
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = CInt(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.int32"
                                        If FDFGetValue(FieldName) = "" Then
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = DBNull.Value
                                        Else
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = CInt(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.int64"
                                        If FDFGetValue(FieldName) = "" Then
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = DBNull.Value
                                        Else
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = CLng(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.uint16"
                                        If FDFGetValue(FieldName) = "" Then
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = DBNull.Value
                                        Else
                                            ' A UInt16 column is likewise given an Int32 value, so
                                            ' it relies on the column's own conversion when the
                                            ' value is stored.
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = CInt(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.uint32"
                                        If FDFGetValue(FieldName) = "" Then
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = DBNull.Value
                                        Else
                                            ' CUInt rejects negatives, so "-1" throws here and
                                            ' stops the loop with the columns before it already
                                            ' written.
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = CUInt(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.uint64"
                                        If FDFGetValue(FieldName) = "" Then
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = DBNull.Value
                                        Else
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = CULng(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.decimal"
                                        If FDFGetValue(FieldName) = "" Then
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = DBNull.Value
                                        Else
                                            ' CDec receives the Double made by the + 0 step, so a
                                            ' decimal string passes through Double precision
                                            ' before it is stored.
                                            Ds.Tables(0).Rows(Row_Number)(FieldName) = CDec(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                End Select
                            End If
                        End If
                    End If
                End If
            Next
            ' Ds is the caller's object, changed in place. The return value is the same DataSet
            ' and is there for chaining.
            Return Ds
        Catch ex As Exception
            ' The error is recorded as an internal error rather than rethrown. Columns written
            ' before the failure keep their new values, and later columns keep their old ones.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Ds
        End Try
    End Function

    ''' <summary>
    ''' Reads a field value for a Boolean column: "True", "False" and numbers as CBool reads them,
    ''' a blank value, "Off" or "No" as False and any other checkbox state, such as "Yes", as True.
    ''' </summary>
    Private Function CheckBoxValue(ByVal Value As String) As Boolean
        ' Example: "2" gives True and "0" gives False, and "TRUE" is read like "true". Any other
        ' text falls through to the state check below.
        If IsNumeric(Value) Or LCase(Value) = "true" Or LCase(Value) = "false" Then Return CBool(Value)
        ' Example: "Yes" and "1Off" give True, while "" and "OFF" give False. The comparisons are
        ' case-insensitive because each side is lower-cased first.
        Return Value <> "" And LCase(Value) <> "off" And LCase(Value) <> "no"
    End Function

    ''' <summary>
    ''' Fills the given DataRow in place, using the same column and field rules as
    ''' FDFSetDataSetFromValues. There is no row index to check. The row's table supplies the
    ''' columns, so a detached row still works through its Table.
    ''' </summary>
    Public Function FDFSetDataRowFromValues(ByRef Dr As System.Data.DataRow) As System.Data.DataRow
        Try
            For Each col As DataColumn In Dr.Table.Columns
                FoundField = False
                Dim FieldName As String = col.ColumnName & ""
                If _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 And Not col.AutoIncrement = True Then
                    ' Unlike the DataSet version, a field whose value is Nothing leaves the column
                    ' as it is. In FDFSetDataSetFromValues the same case would write "" or DBNull.
                    If Not FDFGetValue(FieldName) Is Nothing Then
                        If Not col.DataType Is Nothing Then
                            Dim flds As FDFField() = Me.FDFGetFields(FieldName)
                            If flds.Length > 0 AndAlso flds(0).FieldEnabled = True Then
                                ' Same type switch as above. Keep both copies in step when a type
                                ' is added or changed, or the two functions will convert the same
                                ' field differently.
                                Select Case LCase(col.DataType.ToString & "")
                                    Case "system.dbnull"
                                        ' Here the value comes from FDFGetValue, not XDPGetValue
                                        ' as in the DataSet version.
                                        Dr(FieldName) = FDFGetValue(FieldName) & ""
                                    Case "system.sbyte"
                                        If FDFGetValue(FieldName) = "" Then
                                            Dr(FieldName) = DBNull.Value
                                        Else
                                            Dr(FieldName) = CSByte(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.empty"
                                        Dr(FieldName) = FDFGetValue(FieldName) & ""
                                    Case "system.object"
                                        Dr(FieldName) = FDFGetValue(FieldName)
                                    Case "system.string"
                                        Dr(FieldName) = FDFGetValue(FieldName) & ""
                                    Case "system.char"
                                        Dr(FieldName) = FDFGetValue(FieldName) & ""
                                    Case "system.character"
                                        Dr(FieldName) = FDFGetValue(FieldName) & ""
                                    Case "system.boolean"
                                        ' CheckBoxValue's True + 0 gives -1, which the Boolean
                                        ' column reads back as True, and False gives 0, read as
                                        ' False.
                                        Dr(FieldName) = CheckBoxValue(FDFGetValue(FieldName)) + 0
                                    Case "system.datetime"
                                        If FDFGetValue(FieldName) = "" Then
                                            Dr(FieldName) = DBNull.Value
                                        Else
                                            ' Text that fails IsDate is stored as the default Date
                                            ' value, not as DBNull.
                                            Dr(FieldName) = CDate(IIf(IsDate(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), Nothing))
                                        End If
                                    Case "system.date"
                                        If FDFGetValue(FieldName) = "" Then
                                            Dr(FieldName) = DBNull.Value
                                        Else
                                            Dr(FieldName) = CDate(IIf(IsDate(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), Nothing))
                                        End If
                                    Case "system.time"
                                        If FDFGetValue(FieldName) = "" Then
                                            Dr(FieldName) = DBNull.Value
                                        Else
                                            Dr(FieldName) = CDate(IIf(IsDate(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), Nothing))
                                        End If
                                    Case "system.single"
                                        If FDFGetValue(FieldName) = "" Then
                                            Dr(FieldName) = DBNull.Value
                                        Else
                                            Dr(FieldName) = CSng(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.byte"
                                        If FDFGetValue(FieldName) = "" Then
                                            Dr(FieldName) = DBNull.Value
                                        Else
                                            Dr(FieldName) = CByte(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.double"
                                        If FDFGetValue(FieldName) = "" Then
                                            Dr(FieldName) = DBNull.Value
                                        Else
                                            Dr(FieldName) = CDbl(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.int16"
                                        If FDFGetValue(FieldName) = "" Then
                                            Dr(FieldName) = DBNull.Value
                                        Else
                                            Dr(FieldName) = CInt(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.int32"
                                        If FDFGetValue(FieldName) = "" Then
                                            Dr(FieldName) = DBNull.Value
                                        Else
                                            ' Example: "7.5" becomes the Double 7.5, and CInt
                                            ' rounds to even, giving 8. "abc" gives 0, and a blank
                                            ' value gives DBNull.
                                            Dr(FieldName) = CInt(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.int64"
                                        If FDFGetValue(FieldName) = "" Then
                                            Dr(FieldName) = DBNull.Value
                                        Else
                                            Dr(FieldName) = CLng(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.uint16"
                                        If FDFGetValue(FieldName) = "" Then
                                            Dr(FieldName) = DBNull.Value
                                        Else
                                            Dr(FieldName) = CInt(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.uint32"
                                        If FDFGetValue(FieldName) = "" Then
                                            Dr(FieldName) = DBNull.Value
                                        Else
                                            Dr(FieldName) = CUInt(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.uint64"
                                        If FDFGetValue(FieldName) = "" Then
                                            Dr(FieldName) = DBNull.Value
                                        Else
                                            ' CULng rejects negative values, and the exception
                                            ' ends the loop through the Catch below.
                                            Dr(FieldName) = CULng(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                    Case "system.decimal"
                                        If FDFGetValue(FieldName) = "" Then
                                            Dr(FieldName) = DBNull.Value
                                        Else
                                            Dr(FieldName) = CDec(IIf(IsNumeric(FDFGetValue(FieldName)) = True, FDFGetValue(FieldName), 0) + 0)
                                        End If
                                End Select
                            End If
                        End If
                    End If
                End If
            Next
            ' The returned row is the one passed in. ByRef is never reassigned here, so the
            ' caller's variable still refers to that row.
            Return Dr
        Catch ex As Exception
            ' As in the DataSet version, the error is logged and the partly filled row is returned
            ' rather than rethrown.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Dr
        End Try
    End Function

#End Region


#End Region

End Class
