Imports System.Data
Imports FDFApp

Public Class DataTests

    ''' <summary>
    ''' Shared so that the row People builds and the checks in AssertCopied compare against the same
    ''' instant.
    ''' </summary>
    Private Shared ReadOnly Born As New DateTime(1990, 5, 1)

    ''' <summary>
    ''' One row: id (auto-increment), name, age, born, score, active, state and note (long text).
    ''' </summary>
    Private Shared Function People() As DataTable
        Dim table As New DataTable("people")
        table.Columns.Add("id", GetType(Integer)).AutoIncrement = True
        table.Columns.Add("name", GetType(String))
        table.Columns.Add("age", GetType(Integer))
        table.Columns.Add("born", GetType(DateTime))
        table.Columns.Add("score", GetType(Double))
        table.Columns.Add("active", GetType(Boolean))
        table.Columns.Add("state", GetType(String))
        table.Columns.Add("note", GetType(String)).MaxLength = 1000
        table.Columns.Add("price", GetType(Decimal))
        ' Values follow the column order. Nothing for id lets the auto-increment column assign it,
        ' and note gets empty text.
        table.Rows.Add(Nothing, "Ann", 30, Born, 2.5, True, "CA", "", 12.75D)
        Return table
    End Function

    ''' <summary>
    ''' Checks a row filled from fields where only name and age were changed, to Bo and 31. born,
    ''' score, active and price must still hold Ann's values, so the copy has to cover every typed
    ''' column and not just the two edited ones.
    ''' </summary>
    Private Shared Sub AssertCopied(ByVal row As DataRow)
        Assert.Equal("Bo", row("name"))
        Assert.Equal(31, row("age"))
        Assert.Equal(Born, row("born"))
        Assert.Equal(2.5, row("score"))
        Assert.Equal(True, row("active"))
        Assert.Equal(12.75D, row("price"))
    End Sub

    <Fact>
    Public Sub RowsAndFieldsAreCopiedBothWays()
        Dim ds As New DataSet
        ds.Tables.Add(People())
        Dim doc As New FDFDoc_Class
        ' The string array names the columns that become option fields rather than text fields,
        ' which the FieldType checks below confirm. The returned FDF text already holds each
        ' column as a /T name and /V value pair.
        Dim fdf As String = doc.FDFSetValuesFromDataSet(ds, {"state"})
        Assert.Contains("/T (name) /V (Ann)", fdf)
        Assert.Equal(FDFDoc_Class.FieldType.FldOption, doc.FDFGetFields("state")(0).FieldType)
        Assert.Equal(FDFDoc_Class.FieldType.FldTextual, doc.FDFGetFields("name")(0).FieldType)

        doc.FDFSetValue("name", "Bo")
        doc.FDFSetValue("age", "31")
        Dim row As DataRow = ds.Tables(0).NewRow()
        ' A new row already carries its auto-increment id. The copy must leave that id unchanged
        ' even when no column is excluded. The later call names id to exclude it explicitly.
        Dim id As Object = row("id")
        doc.FDFSetDataRowFromValues(row)
        AssertCopied(row)
        Assert.Equal(id, row("id"))
        AssertCopied(doc.FDFSetDataRowFromValues(ds.Tables(0).NewRow(), "id"))
        ' Writes into the table's existing first row instead of adding a row, and returns the same
        ' DataSet.
        AssertCopied(doc.FDFSetDataSetFromValues(ds).Tables(0).Rows(0))
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
    End Sub

    <Fact>
    Public Sub XdpFieldsAreCopiedFromAndToRows()
        Dim table As DataTable = People()
        Dim doc As New FDFDoc_Class
        ' Adds the form named form1, which starts with no fields. XDP calls made without a form
        ' name act on it, while XDPGetValue below names the form explicitly.
        doc.XDPAddForm("form1", "form.pdf")
        Assert.Equal(0, doc.XDPFieldCount())
        ' Fills form1's fields from the row, with state made an option field.
        doc.XDPSetValuesFromDataRow(table.Rows(0), {"state"})
        Assert.Equal("Ann", doc.XDPGetValue("name", "form1"))
        Assert.Equal(FDFDoc_Class.FieldType.FldOption, doc.XDPGetFields("form1", "state")(0).FieldType)
        doc.XDPSetValue("name", "Bo")
        doc.XDPSetValue("age", "31")
        Dim row As DataRow = table.NewRow()
        doc.XDPSetDataRowFromValues(row)
        AssertCopied(row)
        AssertCopied(doc.XDPSetDataRowFromValues(table.NewRow(), "id"))
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
    End Sub

    <Fact>
    Public Sub EmptyValuesBecomeDBNullAndTextStaysText()
        Dim table As DataTable = People()
        Dim doc As New FDFDoc_Class
        ' Creates one field per column of Ann's row, so each field cleared below meets a typed
        ' column.
        doc.FDFSetValuesFromDataRow(table.Rows(0))
        For Each name In {"age", "born", "score", "name"}
            doc.FDFSetValue(name, "")
        Next
        ' Empty text cannot become an Integer, DateTime or Double, so those columns get DBNull,
        ' while the String column keeps the empty string.
        Dim row As DataRow = doc.FDFSetDataRowFromValues(table.NewRow(), "id")
        Assert.Equal(DBNull.Value, row("age"))
        Assert.Equal(DBNull.Value, row("born"))
        Assert.Equal(DBNull.Value, row("score"))
        Assert.Equal("", row("name"))
    End Sub

    <Fact>
    Public Sub ColumnsWithoutFieldsAreSkipped()
        Dim ds As New DataSet
        ds.Tables.Add(People())
        Dim doc As New FDFDoc_Class
        ' Only age has a field. Every other column of the existing row keeps its value, so name
        ' stays Ann.
        doc.FDFAddField("age", "44")
        doc.FDFSetDataSetFromValues(ds)
        Assert.Equal(44, ds.Tables(0).Rows(0)("age"))
        Assert.Equal("Ann", ds.Tables(0).Rows(0)("name"))
        Assert.Equal(44, doc.FDFSetDataRowFromValues(ds.Tables(0).NewRow(), "id")("age"))
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())
    End Sub

    ''' <summary>
    ''' Numbers past Int32, a negative signed byte, checkbox states and text that is no date reach
    ''' every row copy, FDF and XDP, without stopping it; the last column shows the copy went on.
    ''' </summary>
    <Fact>
    Public Sub WideNumbersCheckboxesAndNonDatesAreCopied()
        ' The columns are id, then one column per key in values, each typed from the list below.
        Dim table As New DataTable("t")
        table.Columns.Add("id", GetType(Integer)).AutoIncrement = True
        Dim values As New Dictionary(Of String, String) From {
            {"big", "5000000000"}, {"count", "3000000000"}, {"total", "6000000000"}, {"delta", "-5"},
            {"agree", "Yes"}, {"optout", "Off"}, {"blank", ""}, {"born", "soon"}, {"last", "end"}}
        For Each t In {GetType(Long), GetType(UInteger), GetType(ULong), GetType(SByte), GetType(Boolean),
                       GetType(Boolean), GetType(Boolean), GetType(DateTime), GetType(String)}
            ' Columns.Count is one more than the number of typed columns so far because id comes
            ' first. On the first pass it is 1, so index 0 picks big and gives it Long. On the
            ' last pass it is 9, so index 8 picks last and gives it String.
            table.Columns.Add(values.Keys(table.Columns.Count - 1), t)
        Next
        Dim fdf As New FDFDoc_Class
        Dim xdp As New FDFDoc_Class
        xdp.XDPAddForm("form1", "")
        For Each pair In values
            fdf.FDFAddField(pair.Key, pair.Value)
            xdp.XDPAddField(pair.Key, pair.Value, "form1")
        Next
        Dim ds As New DataSet
        ds.Tables.Add(table)
        ' FDFSetDataSetFromValues fills a row that already exists, so the table needs one before
        ' the copy.
        table.Rows.Add(table.NewRow())
        ' Five ways of copying the same fields, each of which must give identical typed values.
        Dim rows As New List(Of DataRow) From {
            fdf.FDFSetDataSetFromValues(ds).Tables(0).Rows(0),
            fdf.FDFSetDataRowFromValues(table.NewRow()),
            fdf.FDFSetDataRowFromValues(table.NewRow(), "id"),
            xdp.XDPSetDataRowFromValues(table.NewRow()),
            xdp.XDPSetDataRowFromValues(table.NewRow(), "id")}
        For Each row In rows
            Assert.Equal(5000000000L, row("big"))
            ' 3000000000 does not fit in Int32, so the UInteger column shows whether parsing goes
            ' past Integer. 5000000000 and 6000000000 test the same for Long and ULong.
            Assert.Equal(3000000000UI, row("count"))
            Assert.Equal(6000000000UL, row("total"))
            Assert.Equal(CSByte(-5), row("delta"))
            ' Yes becomes True. Off and an empty value both become False rather than DBNull,
            ' unlike the empty numbers in the test above.
            Assert.Equal(True, row("agree"))
            Assert.Equal(False, row("optout"))
            Assert.Equal(False, row("blank"))
            ' soon is no date, so the column gets Date.MinValue instead of the copy stopping.
            ' last, filled after it, shows the copy went on.
            Assert.Equal(Date.MinValue, row("born"))
            Assert.Equal("end", row("last"))
        Next
        Assert.False(fdf.FDFHasErrors(), fdf.FDFDocErrorsStr())
        Assert.False(xdp.FDFHasErrors(), xdp.FDFDocErrorsStr())
    End Sub

    ''' <summary>
    ''' people.xls: a sheet "People" with the columns name, age and city and the rows Ann, 30, Oslo
    ''' and Bo, 41, Bergen.
    ''' </summary>
    <Fact>
    Public Sub ExcelSheetsAreReadIntoDataSets()
        ' people.xls must sit beside the test assembly.
        Dim path As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "people.xls")
        Dim doc As New FDFDoc_Class
        Dim table As DataTable = doc.GetDataFromExcel(path, "People$").Tables(0)
        Assert.Equal({"name", "age", "city"}, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(2, table.Rows.Count)
        ' The numeric cell comes back as a Double, 41.0, not as an Integer.
        Assert.Equal(41.0, table.Rows(1)("age"))
        Assert.Equal("Bergen", table.Rows(1)("city"))

        ' The first row fills the fields, and the Double 30 becomes the text 30 with no decimal
        ' part.
        doc.FDFSetValuesFromDataSet(table.DataSet)
        Assert.Equal("Ann", doc.FDFGetValue("name"))
        Assert.Equal("30", doc.FDFGetValue("age"))
        Assert.False(doc.FDFHasErrors(), doc.FDFDocErrorsStr())

        ' An unknown sheet name gives Nothing and records an error instead of throwing.
        Assert.Null(doc.GetDataFromExcel(path, "Sheet1$"))
        Assert.True(doc.FDFHasErrors())
    End Sub

    <Fact>
    Public Sub HtmlFormsHoldOneControlPerFieldOrColumn()
        Dim table As DataTable = People()
        Dim doc As New FDFDoc_Class
        doc.FDFAddField("name", "Ann <B>")
        doc.FDFAddField("memo", "line 1" & vbCrLf & "line 2")
        doc.FDFAddOptField("state", {"CA", "MA"}, {"California", "Massachusetts"})
        doc.FDFAddOptField("size", "M", "Medium")
        ' An option whose only display text is empty.
        doc.FDFAddOptField("color", {"R"}, {""})
        Dim html As String = doc.FDFCreateHTMLFormFromFDF("POST", "/save")
        ' color, whose display text is empty, comes out as a plain text input with an empty value
        ' rather than a select.
        Assert.Contains("<input type=""text"" id=""color"" name=""color"" value=""""", html)
        ' The value is HTML-encoded, so <B> cannot open a tag.
        Assert.Contains("<input type=""text"" id=""name"" name=""name"" value=""Ann &lt;B&gt;""", html)
        ' A value holding a line break becomes a textarea.
        Assert.Contains("<textarea id=""memo""", html)
        Assert.Contains("<option value=""MA"">Massachusetts</option>", html)
        Assert.Contains("<option value=""M"">Medium</option>", html)

        ' Built from the row's columns instead of the fields. No method or action is passed, so
        ' the action attribute comes out empty.
        html = doc.FDFCreateHTMLFormFromDataRow(table.Rows(0))
        Assert.Contains("<input type=""text"" id=""age"" name=""age"" value=""30""", html)
        ' A Boolean column becomes a select with its current value selected.
        Assert.Contains("<select id=""active"" name=""active"" runat=""server""><option SELECTED>True</option>", html)
        ' note, the one String column given a MaxLength, becomes a textarea even though its value
        ' is empty.
        Assert.Contains("<textarea id=""note""", html)
        Assert.Contains("action=""""", html)
    End Sub

End Class
