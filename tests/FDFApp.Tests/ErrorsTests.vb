Imports System.Text
Imports FDFApp

Public Class ErrorsTests

    <Fact>
    Public Sub ErrorsAreRecordedReportedAndReset()
        Dim doc As New FDFDoc_Class
        ' Bytes that are neither FDF nor PDF still report FDF as the type, but they record an
        ' error.
        Assert.Equal(FDFDoc_Class.FDFType.FDF, doc.Determine_Type(Encoding.ASCII.GetBytes("not a form")))
        Assert.True(doc.FDFHasErrors())
        ' True asks for the report with HTML line breaks, as the <br> after the module name shows.
        Dim report As String = doc.FDFDocErrorsStr(True)
        Assert.Contains("Message: Error: Bad FDF/PDF or Unknown Data Type", report)
        Assert.Contains("Module: FDFDoc.FDFType<br>", report)

        doc.ResetErrors()
        Assert.False(doc.FDFHasErrors())
        Assert.DoesNotContain("Message:", doc.FDFDocErrorsStr())
    End Sub

End Class
