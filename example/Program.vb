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
        Dim name As String = "World"
        If args.Length > 2 Then name = args(2)
        doc.FDFAddField("name", name)
        doc.FDFAddField("date", DateTime.Today.ToString("yyyy-MM-dd"))

        Dim fdfFile As String = Path.Combine(folder, "data.fdf")
        If doc.FDFSavetoFile(fdfFile, FDFDoc_Class.FDFType.FDF) Then Console.WriteLine("wrote " & fdfFile)
        Dim xfdfFile As String = Path.Combine(folder, "data.xfdf")
        If doc.FDFSavetoFile(xfdfFile, FDFDoc_Class.FDFType.xFDF) Then Console.WriteLine("wrote " & xfdfFile)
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
