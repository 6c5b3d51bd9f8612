' Copies form field values into the columns of a DataRow, matching each column to a field of the
' same name. FDFSetDataRowFromValues reads from the current FDF document through FDFGetValue, and
' XDPSetDataRowFromValues reads from XDP data through XDPGetValue. Both convert the text to the
' column's DataType: for numeric and date columns, empty text becomes DBNull and non-numeric text
' becomes 0. A column keeps its existing value when it has no matching field or is an
' auto-increment column, and in the FDF method also when its field is disabled. Each method fills
' the passed row in place and returns it. Any exception goes to _FDFErrors instead of being
' raised, so the returned row may be only partly filled.
#Region "Imports"
Imports System.Data
Imports System.Collections.Generic
#End Region

Partial Public Class FDFDoc_Class : Implements IDisposable

#Region "Variables"

#End Region

    ''' <summary>
    ''' A column is written only when all of these hold: the current FDF document holds at least one
    ''' field, the column name differs from AutoIncrementField ignoring case (so column "ID" is
    ''' skipped for "id"), FDFGetValue returns a value, and the first entry that FDFGetFields
    ''' returns for the name is enabled.
    ''' </summary>
    Public Function FDFSetDataRowFromValues(Dr As DataRow, AutoIncrementField As String) As DataRow
        Try
            Dim column As DataColumn
            For Each column In Dr.Table.Columns
                ' Cleared at the top of every column, so whatever an earlier column left in
                ' FoundField does not carry into this column's lookups.
                Me.FoundField = False
                ' Appending "" gives a String even if ColumnName were Nothing, so the later
                ' ToLower and lookups get a real string.
                Dim wField As String = column.ColumnName & ""
                ' And evaluates both sides, so AutoIncrementField.ToLower runs for every column.
                ' Passing Nothing throws on the first column, lands in the Catch, and returns the
                ' row untouched.
                If (Me._FDF(Me._CurFDFDoc).struc_FDFFields.Count > 0) And (wField.ToLower <> AutoIncrementField.ToLower) Then
                    If Not column.DataType Is Nothing Then
                        ' Nothing means no such field, and the column keeps its current value. An
                        ' empty string is a found but blank field, which the typed branches below
                        ' turn into DBNull.
                        If Me.FDFGetValue(wField) IsNot Nothing Then
                            Dim tmpFDFFields = Me.FDFGetFields((wField))
                            ' Only the first field returned for the name is checked for
                            ' FieldEnabled, even when several fields share it.
                            If Not tmpFDFFields Is Nothing And tmpFDFFields(0).FieldEnabled = True Then
                                ' DataType.ToString gives the full type name, so an Int32 column
                                ' matches "system.int32". A type with no Case here, such as Guid,
                                ' matches nothing and the column is left as it was.
                                Select Case LCase(column.DataType.ToString & "")
                                    Case "system.dbnull" : Dr(wField) = Me.FDFGetValue(wField) & "" 'Already Handled.
                                    ' IIf evaluates both arguments and then picks one, and "+ 0"
                                    ' turns numeric text into a number before the cast. So "-5"
                                    ' stores -5 and "x" stores 0. "200" overflows CSByte, which
                                    ' ends the loop in the Catch and leaves later columns
                                    ' unfilled.
                                    Case "system.sbyte" : If Me.FDFGetValue(wField) = "" Then Dr(wField) = System.DBNull.Value Else Dr(wField) = CSByte(IIf(IsNumeric(Me.FDFGetValue(wField)), Me.FDFGetValue(wField), 0) + 0)
                                    Case "system.empty" : Dr(wField) = Me.FDFGetValue(wField) & "" 'Already Handled.
                                    ' The value is stored as returned, without the "" append used
                                    ' for the string types.
                                    Case "system.object" : Dr(wField) = Me.FDFGetValue(wField) 'Already Handled.
                                    Case "system.string" : Dr(wField) = Me.FDFGetValue(wField) & ""
                                    Case "system.char" : Dr(wField) = Me.FDFGetValue(wField) & ""
                                    Case "system.character" : Dr(wField) = Me.FDFGetValue(wField) & ""
                                    ' This branch has no empty-to-DBNull step: CheckBoxValue
                                    ' reads "" and "Off" as False and other checkbox states as True.
                                    Case "system.boolean" : Dr(wField) = CheckBoxValue(Me.FDFGetValue(wField)) + 0

                                    ' Text that IsDate rejects, such as "abc", makes IIf yield
                                    ' Nothing. CDate(Nothing) is the default Date value, so that
                                    ' value is stored rather than DBNull.
                                    Case "system.datetime"
                                        If Me.FDFGetValue(wField) = "" Then
                                            Dr(wField) = System.DBNull.Value
                                        Else
                                            Dr(wField) = CDate(IIf(IsDate(Me.FDFGetValue(wField)), Me.FDFGetValue(wField), Nothing))
                                        End If
                                    Case "system.date" ' Same as DateTime
                                        If Me.FDFGetValue(wField) = "" Then
                                            Dr(wField) = System.DBNull.Value
                                        Else
                                            Dr(wField) = CDate(IIf(IsDate(Me.FDFGetValue(wField)), Me.FDFGetValue(wField), Nothing))
                                        End If
                                    Case "system.time" ' Same as DateTime
                                        If Me.FDFGetValue(wField) = "" Then
                                            Dr(wField) = System.DBNull.Value
                                        Else
                                            Dr(wField) = CDate(IIf(IsDate(Me.FDFGetValue(wField)), Me.FDFGetValue(wField), Nothing))
                                        End If

                                    ' "1.5" stores 1.5, and text like "n/a" stores 0, because
                                    ' IsNumeric fails and IIf supplies 0.
                                    Case "system.single"
                                        If Me.FDFGetValue(wField) = "" Then
                                            Dr(wField) = System.DBNull.Value
                                        Else
                                            Dr(wField) = CSng(IIf(IsNumeric(Me.FDFGetValue(wField)), Me.FDFGetValue(wField), 0) + 0)
                                        End If
                                    ' "255" fits, but "256" overflows CByte. The exception goes to
                                    ' the Catch and no later column is filled.
                                    Case "system.byte"
                                        If Me.FDFGetValue(wField) = "" Then
                                            Dr(wField) = System.DBNull.Value
                                        Else
                                            Dr(wField) = CByte(IIf(IsNumeric(Me.FDFGetValue(wField)), Me.FDFGetValue(wField), 0) + 0)
                                        End If
                                    Case "system.double"
                                        If Me.FDFGetValue(wField) = "" Then
                                            Dr(wField) = System.DBNull.Value
                                        Else
                                            Dr(wField) = CDbl(IIf(IsNumeric(Me.FDFGetValue(wField)), Me.FDFGetValue(wField), 0) + 0)
                                        End If
                                    ' CInt produces an Integer, and the DataRow converts it to
                                    ' Int16 when storing. "40000" passes CInt but is out of range
                                    ' for the column, so the store throws and the Catch ends the
                                    ' loop.
                                    Case "system.int16"
                                        If Me.FDFGetValue(wField) = "" Then
                                            Dr(wField) = System.DBNull.Value
                                        Else
                                            Dr(wField) = CInt(IIf(IsNumeric(Me.FDFGetValue(wField)), Me.FDFGetValue(wField), 0) + 0)
                                        End If
                                    Case "system.int32"
                                        If Me.FDFGetValue(wField) = "" Then
                                            Dr(wField) = System.DBNull.Value
                                        Else
                                            Dr(wField) = CInt(IIf(IsNumeric(Me.FDFGetValue(wField)), Me.FDFGetValue(wField), 0) + 0)
                                        End If
                                    Case "system.int64"
                                        If Me.FDFGetValue(wField) = "" Then
                                            Dr(wField) = System.DBNull.Value
                                        Else
                                            Dr(wField) = CLng(IIf(IsNumeric(Me.FDFGetValue(wField)), Me.FDFGetValue(wField), 0) + 0)
                                        End If
                                    ' As with Int16, CInt accepts "-1", and the range check
                                    ' against UInt16 happens only when the DataRow stores the
                                    ' value.
                                    Case "system.uint16"
                                        If Me.FDFGetValue(wField) = "" Then
                                            Dr(wField) = System.DBNull.Value
                                        Else
                                            Dr(wField) = CInt(IIf(IsNumeric(Me.FDFGetValue(wField)), Me.FDFGetValue(wField), 0) + 0)
                                        End If
                                    Case "system.uint32"
                                        If Me.FDFGetValue(wField) = "" Then
                                            Dr(wField) = System.DBNull.Value
                                        Else
                                            ' "-1" overflows CUInt at once, so a negative entry in
                                            ' an unsigned column always ends in the Catch.
                                            Dr(wField) = CUInt(IIf(IsNumeric(Me.FDFGetValue(wField)), Me.FDFGetValue(wField), 0) + 0)
                                        End If
                                    Case "system.uint64"
                                        If Me.FDFGetValue(wField) = "" Then
                                            Dr(wField) = System.DBNull.Value
                                        Else
                                            Dr(wField) = CULng(IIf(IsNumeric(Me.FDFGetValue(wField)), Me.FDFGetValue(wField), 0) + 0)
                                        End If
                                    ' Decimal follows the same pattern: "" gives DBNull,
                                    ' non-numeric text gives 0, and numeric text is cast with
                                    ' CDec.
                                    Case "system.decimal"
                                        If Me.FDFGetValue(wField) = "" Then
                                            Dr(wField) = System.DBNull.Value
                                        Else
                                            Dr(wField) = CDec(IIf(IsNumeric(Me.FDFGetValue(wField)), Me.FDFGetValue(wField), 0) + 0)
                                        End If
                                End Select
                            End If
                        End If
                    End If
                End If
            Next
            ' The row handed in is the one that was changed. Since DataRow is a reference type,
            ' the caller sees the new values even though Dr is passed ByVal.
            Return Dr
        Catch ex As Exception
            ' The error is recorded rather than rethrown. Columns written before the failure keep
            ' their new values, and the rest keep their old ones, so callers should check
            ' _FDFErrors.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Dr
        End Try
    End Function
    ''' <summary>
    ''' Works like FDFSetDataRowFromValues but skips columns whose DataColumn.AutoIncrement flag is
    ''' set, instead of taking a column name. It does not require a non-empty field list or an
    ''' enabled field. Dr is ByRef but never reassigned, so the caller's variable still points at
    ''' the same row, changed in place.
    ''' </summary>
    Public Function XDPSetDataRowFromValues(ByRef Dr As DataRow) As DataRow
        Try
            Dim column As DataColumn
            For Each column In Dr.Table.Columns
                ' Reset per column just as in the FDF method, so one column's lookups start
                ' without a leftover flag.
                Me.FoundField = False
                Dim wField As String = column.ColumnName & ""
                ' AndAlso stops at the first failing test, so XDPGetValue is never called for an
                ' auto-increment column. A Nothing result leaves the column's current value in
                ' place.
                If Not column.AutoIncrement AndAlso Me.XDPGetValue(wField) IsNot Nothing AndAlso Not column.DataType Is Nothing Then
                    ' Type names are compared lowercased. Any type without a Case here leaves the
                    ' column unchanged.
                    Select Case LCase(column.DataType.ToString & "")
                        Case "system.dbnull" : Dr(wField) = Me.XDPGetValue(wField) & "" 'Already Handled.
                        Case "system.sbyte"
                            If Me.XDPGetValue(wField) = "" Then
                                Dr(wField) = System.DBNull.Value
                            Else
                                ' "" becomes DBNull, numeric text is cast with CSByte, and other
                                ' text becomes 0. A value outside -128 to 127 throws and is caught
                                ' below.
                                Dr(wField) = CSByte(IIf(IsNumeric(Me.XDPGetValue(wField)), Me.XDPGetValue(wField), 0) + 0)
                            End If
                        Case "system.empty" : Dr(wField) = Me.XDPGetValue(wField) & "" 'Already Handled.
                        Case "system.object" : Dr(wField) = Me.XDPGetValue(wField) 'Already Handled.
                        Case "system.string" : Dr(wField) = Me.XDPGetValue(wField) & ""
                        Case "system.char" : Dr(wField) = Me.XDPGetValue(wField) & ""
                        Case "system.character" : Dr(wField) = Me.XDPGetValue(wField) & ""
                        ' This branch has no empty check: CheckBoxValue reads "" as False.
                        Case "system.boolean" : Dr(wField) = CheckBoxValue(Me.XDPGetValue(wField)) + 0
                        ' As in the FDF method, non-date text stores the default Date value
                        ' through CDate(Nothing). Only empty text gives DBNull.
                        Case "system.datetime"
                            If Me.XDPGetValue(wField) = "" Then
                                Dr(wField) = System.DBNull.Value
                            Else
                                Dr(wField) = CDate(IIf(IsDate(Me.XDPGetValue(wField)), Me.XDPGetValue(wField), Nothing))
                            End If
                        Case "system.date" ' Same as DateTime
                            If Me.XDPGetValue(wField) = "" Then
                                Dr(wField) = System.DBNull.Value
                            Else
                                Dr(wField) = CDate(IIf(IsDate(Me.XDPGetValue(wField)), Me.XDPGetValue(wField), Nothing))
                            End If
                        Case "system.time" ' Same as DateTime
                            If Me.XDPGetValue(wField) = "" Then
                                Dr(wField) = System.DBNull.Value
                            Else
                                Dr(wField) = CDate(IIf(IsDate(Me.XDPGetValue(wField)), Me.XDPGetValue(wField), Nothing))
                            End If
                        Case "system.single"
                            If Me.XDPGetValue(wField) = "" Then
                                Dr(wField) = System.DBNull.Value
                            Else
                                Dr(wField) = CSng(IIf(IsNumeric(Me.XDPGetValue(wField)), Me.XDPGetValue(wField), 0) + 0)
                            End If
                        Case "system.byte"
                            If Me.XDPGetValue(wField) = "" Then
                                Dr(wField) = System.DBNull.Value
                            Else
                                ' CByte throws on "256" or "-1", and that ends the whole loop
                                ' through the Catch.
                                Dr(wField) = CByte(IIf(IsNumeric(Me.XDPGetValue(wField)), Me.XDPGetValue(wField), 0) + 0)
                            End If
                        Case "system.double"
                            If Me.XDPGetValue(wField) = "" Then
                                Dr(wField) = System.DBNull.Value
                            Else
                                Dr(wField) = CDbl(IIf(IsNumeric(Me.XDPGetValue(wField)), Me.XDPGetValue(wField), 0) + 0)
                            End If
                        Case "system.int16"
                            If Me.XDPGetValue(wField) = "" Then
                                Dr(wField) = System.DBNull.Value
                            Else
                                ' The Integer from CInt is narrowed by the DataRow on store, so
                                ' out-of-range text fails there rather than in CInt.
                                Dr(wField) = CInt(IIf(IsNumeric(Me.XDPGetValue(wField)), Me.XDPGetValue(wField), 0) + 0)
                            End If
                        Case "system.int32"
                            If Me.XDPGetValue(wField) = "" Then
                                Dr(wField) = System.DBNull.Value
                            Else
                                Dr(wField) = CInt(IIf(IsNumeric(Me.XDPGetValue(wField)), Me.XDPGetValue(wField), 0) + 0)
                            End If
                        Case "system.int64"
                            If Me.XDPGetValue(wField) = "" Then
                                Dr(wField) = System.DBNull.Value
                            Else
                                Dr(wField) = CLng(IIf(IsNumeric(Me.XDPGetValue(wField)), Me.XDPGetValue(wField), 0) + 0)
                            End If
                        Case "system.uint16"
                            If Me.XDPGetValue(wField) = "" Then
                                Dr(wField) = System.DBNull.Value
                            Else
                                ' An unsigned 16-bit column gets an Integer here, and the DataRow
                                ' rejects negative or too-large results when storing it.
                                Dr(wField) = CInt(IIf(IsNumeric(Me.XDPGetValue(wField)), Me.XDPGetValue(wField), 0) + 0)
                            End If
                        Case "system.uint32"
                            If Me.XDPGetValue(wField) = "" Then
                                Dr(wField) = System.DBNull.Value
                            Else
                                Dr(wField) = CUInt(IIf(IsNumeric(Me.XDPGetValue(wField)), Me.XDPGetValue(wField), 0) + 0)
                            End If
                        Case "system.uint64"
                            If Me.XDPGetValue(wField) = "" Then
                                Dr(wField) = System.DBNull.Value
                            Else
                                Dr(wField) = CULng(IIf(IsNumeric(Me.XDPGetValue(wField)), Me.XDPGetValue(wField), 0) + 0)
                            End If
                        Case "system.decimal"
                            If Me.XDPGetValue(wField) = "" Then
                                Dr(wField) = System.DBNull.Value
                            Else
                                Dr(wField) = CDec(IIf(IsNumeric(Me.XDPGetValue(wField)), Me.XDPGetValue(wField), 0) + 0)
                            End If
                    End Select
                End If
            Next
            ' The same DataRow is returned, now holding every value converted before the loop
            ' finished.
            Return Dr
        Catch ex As Exception
            ' Errors from XDP rows are recorded in the same _FDFErrors list with the same internal
            ' error code, and the partly filled row is returned.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Dr
        End Try
    End Function
End Class
