Imports System.IO
Imports FDFApp

''' <summary>
''' Fills a PDF form: sets its "name" field from the command line and its "date" field to today,
''' saves the data as FDF and XFDF and writes the filled PDF, all into the output folder.
''' </summary>
Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: FDFApp.Example.exe <form.pdf> <output folder> [name]")
            Return 2
        End If
        Dim form As String = Path.GetFullPath(args(0))
        Dim folder As String = args(1)
        Directory.CreateDirectory(folder)

        Dim doc As New FDFDoc_Class
        doc.FDFSetFile(form)
        doc.FDFAddField("name", If(args.Length > 2, args(2), "World"))
        doc.FDFAddField("date", DateTime.Today.ToString("yyyy-MM-dd"))

        For Each saved In {(FDFDoc_Class.FDFType.FDF, "data.fdf"), (FDFDoc_Class.FDFType.xFDF, "data.xfdf")}
            Dim target As String = Path.Combine(folder, saved.Item2)
            If doc.FDFSavetoFile(target, saved.Item1) Then Console.WriteLine("wrote " & target)
        Next
        Dim filled As Byte() = doc.PDFMergeFDF2Buf(File.ReadAllBytes(form))
        If filled IsNot Nothing Then
            Dim target As String = Path.Combine(folder, "filled.pdf")
            File.WriteAllBytes(target, filled)
            Console.WriteLine("wrote " & target)
        End If

        If doc.FDFHasErrors() Then
            Console.WriteLine(doc.FDFDocErrorsStr())
            Return 1
        End If
        Return 0
    End Function

End Module
