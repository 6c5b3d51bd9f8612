''' <summary>
''' The errors an FDFDoc_Class records instead of throwing them to its caller.
''' </summary>
Public Class FDFErrors

    ''' <summary>
    ''' FDFErcBadFDF starts at 1, so the later codes run from 2 to 5 and no code has the value 0.
    ''' </summary>
    Public Enum FDFErc
        FDFErcBadFDF = 1
        FDFErcBadParameter
        FDFErcFieldNotFound
        FDFErcFileSysErr
        FDFErcInternalError
    End Enum

    Public Class FDFError
        Public FDFError As FDFErc
        Public FDFError_Number As Integer
        Public FDFError_Module As String
        Public FDFError_Msg As String
    End Class

    ''' <summary>
    ''' Errors are appended in the order they are recorded, and ResetErrors empties the list.
    ''' </summary>
    Public FDFErrors As New List(Of FDFError)

    ''' <summary>
    ''' The module name is the exception's Source plus a dot, followed by the failing method's name
    ''' when TargetSite is known. HResult becomes the error number.
    ''' </summary>
    Public Sub FDFAddError(ByVal ErrorCode As FDFErc, ByVal ex As Exception)
        Dim ModuleName As String = ex.Source & "."
        If ex.TargetSite IsNot Nothing Then ModuleName = ModuleName & ex.TargetSite.Name
        FDFAddError(ErrorCode, ex.Message, ModuleName, ex.HResult)
    End Sub

    Public Sub FDFAddError(ByVal ErrorCode As FDFErc, ByVal Message As String, ByVal ModuleName As String, ByVal ErrorNumber As Integer)
        Dim xError As New FDFError
        xError.FDFError = ErrorCode
        xError.FDFError_Msg = Message
        xError.FDFError_Module = ModuleName
        xError.FDFError_Number = ErrorNumber
        FDFErrors.Add(xError)
    End Sub

    ''' <summary>
    ''' True once any error has been added since the list was last cleared.
    ''' </summary>
    Public Function FDFHasErrors() As Boolean
        Return FDFErrors.Count > 0
    End Function

    Public Sub ResetErrors()
        FDFErrors.Clear()
    End Sub

End Class
