' Stand-in: the OLE DB classes that GetDataFromExcel uses, in place of the Jet OLE DB provider, a
' Windows driver that cannot be had here. They read the sheet of the workbook named by the
' connection string's Data Source through the NuGet package ExcelDataReader, the first row giving
' the column names, as Jet does by default.
Imports System.IO
Imports ExcelDataReader

Namespace Global.System.Data.OleDb

    Friend Class OleDbConnection
        Private _FileName As String
        Private _Stream As Stream
        Friend Workbook As IExcelDataReader

        Public Sub New(ByVal ConnectionString As String)
            For Each part As String In ConnectionString.Split(";"c)
                Dim pair() As String = part.Split(New Char() {"="c}, 2)
                If pair.Length = 2 AndAlso pair(0).Trim().ToLower() = "data source" Then
                    _FileName = pair(1).Trim()
                End If
            Next
        End Sub

        Public Sub Open()
            _Stream = File.OpenRead(_FileName)
            Workbook = ExcelReaderFactory.CreateReader(_Stream)
        End Sub

        Public Sub Close()
            If Workbook IsNot Nothing Then Workbook.Dispose()
            If _Stream IsNot Nothing Then _Stream.Dispose()
        End Sub
    End Class

    Friend Class OleDbCommand
        Public CommandText As String
        Public Connection As OleDbConnection

        Public Sub New(ByVal CommandText As String, ByVal Connection As OleDbConnection)
            Me.CommandText = CommandText
            Me.Connection = Connection
        End Sub
    End Class

    Friend Class OleDbDataAdapter
        Public SelectCommand As OleDbCommand

        ''' <summary>
        ''' Adds the sheet named by "SELECT * FROM [Name$]" to the DataSet as one table and returns
        ''' its row count; a sheet that is not in the workbook throws.
        ''' </summary>
        Public Function Fill(ByVal DataSet As DataSet) As Integer
            Dim text As String = SelectCommand.CommandText
            Dim sheetName As String = text.Substring(text.ToUpper().LastIndexOf(" FROM ") + 6).Trim()
            sheetName = sheetName.TrimStart("["c).TrimEnd("]"c)
            If sheetName.EndsWith("$") Then sheetName = sheetName.Substring(0, sheetName.Length - 1)
            Dim workbook As IExcelDataReader = SelectCommand.Connection.Workbook
            workbook.Reset()
            Do
                If workbook.Name.ToLower() = sheetName.ToLower() Then
                    Return FillSheet(DataSet, workbook)
                End If
            Loop While workbook.NextResult()
            Throw New ArgumentException("The workbook has no sheet named " & sheetName & ".")
        End Function

        Private Function FillSheet(ByVal DataSet As DataSet, ByVal workbook As IExcelDataReader) As Integer
            Dim names() As Object = Nothing
            Dim rows As New List(Of Object())
            Dim i As Integer
            While workbook.Read()
                Dim values(workbook.FieldCount - 1) As Object
                For i = 0 To values.Length - 1
                    values(i) = workbook.GetValue(i)
                Next
                If names Is Nothing Then
                    names = values
                Else
                    rows.Add(values)
                End If
            End While
            Dim table As New DataTable("Table")
            If names IsNot Nothing Then
                For i = 0 To names.Length - 1
                    ' A column takes the type of its values, or String where they differ.
                    Dim columnType As Type = Nothing
                    For Each values As Object() In rows
                        If values(i) IsNot Nothing Then
                            If columnType Is Nothing Then
                                columnType = values(i).GetType()
                            ElseIf Not columnType Is values(i).GetType() Then
                                columnType = GetType(String)
                            End If
                        End If
                    Next
                    table.Columns.Add(IIf(names(i) Is Nothing, "F" & (i + 1), names(i) & ""), IIf(columnType Is Nothing, GetType(String), columnType))
                Next
            End If
            For Each values As Object() In rows
                Dim row As DataRow = table.NewRow()
                For i = 0 To values.Length - 1
                    row(i) = IIf(values(i) Is Nothing, DBNull.Value, values(i))
                Next
                table.Rows.Add(row)
            Next
            DataSet.Tables.Add(table)
            Return rows.Count
        End Function
    End Class

End Namespace
