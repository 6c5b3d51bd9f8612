Imports System.IO
Partial Public Class FDFDoc_Class : Implements IDisposable

    ''' <summary>
    ''' Adds a subform to the XDP form, subforms can be added by sequentially calling the method or by multi-level as a forward slash delimited string
    ''' </summary>
    ''' <param name="XDPDoc">The XDP document object to add the subform</param>
    ''' <param name="SubFormName">The subform name</param>
    ''' <param name="PDFFilePath">The PDF file path</param>
    ''' <remarks></remarks>
    Public Function XDPAddSubForm3D(ByRef XDPDoc As FDFDoc, SubFormName As String, PDFFilePath As String) As Integer
        Dim CurrentFormLevel As String = ""
        Dim TempFDFDoc As New FDFDoc
        ' In an Integer function Return Nothing gives 0, so every rejected call returns 0.
        If _FDF.Count < 1 Then Return Nothing
        If XDPDoc.DocType = Nothing Then Return Nothing
        If XDPDoc.DocType <> FDFDocType.XDPForm Then Return Nothing
        If String_IsNullOrEmpty(SubFormName) Then Return Nothing
        Try
            If _FDF.Count <= 0 Then
                _CurFDFDoc = _FDF.Count - 1
                CurrentFormLevel = SubFormName
            Else
                _CurFDFDoc = _FDF.Count - 1
                Try
                    ' The parent path comes from the entry before the last one, or from the only
                    ' entry when there is one. Example: with three entries whose second has
                    ' FormLevel "Main/Sub1/", the result is "Main/Sub1/NewSub".
                    CurrentFormLevel = _FDF(IIf(_CurFDFDoc > 0, _CurFDFDoc - 1, _CurFDFDoc)).FormLevel.TrimEnd("/") & "/" & SubFormName
                Catch ex As Exception
                    ' If that entry has no FormLevel, TrimEnd throws and the subform is placed at
                    ' the top level under its own name.
                    CurrentFormLevel = SubFormName
                End Try
            End If

            TempFDFDoc.FileName = PDFFilePath
            ' The shared PDF object takes the path of the most recently added subform.
            _PDF.FileName = PDFFilePath
            TempFDFDoc.FormName = SubFormName
            TempFDFDoc.DocType = FDFDoc_Class.FDFDocType.XDPForm
            TempFDFDoc.FormLevel = (CurrentFormLevel.ToString)
            ' Normalise the path. Example: "/Main//Sub/" becomes "Main//Sub" after the trims and
            ' "Main/Sub" after the Replace.
            TempFDFDoc.FormLevel = TempFDFDoc.FormLevel.TrimStart("/")
            TempFDFDoc.FormLevel = TempFDFDoc.FormLevel.TrimEnd("/")
            TempFDFDoc.FormLevel = TempFDFDoc.FormLevel.Replace("//", "/")

        Catch ex As Exception
        End Try


        ' The subform goes into XDPDoc.XDPSubForms, not into _FDF, so the XDPForm and
        ' XDPFormNumber lookups, which search only _FDF, do not find it. This line also runs when
        ' the block above threw, with whatever had been set by then.
        XDPDoc.XDPSubForms.Add(TempFDFDoc)
        ' This returns the number of the parent document, not a position in XDPSubForms.
        Return XDPDoc.FormNumber
    End Function
    ''' <summary>
    ''' Adds a subform to the XDP form, subforms can be added by sequentially calling the method or by multi-level as a forward slash delimited string
    ''' </summary>
    ''' <param name="SubFormNames">The subform name(s) in the array, where each element is a seperate nested subform</param>
    ''' <param name="PDFFilePath">The subform path in full path format You can construct subform paths recursively an array as such: "Initial subform\subform1\subform2\subform2A"</param>
    ''' <remarks></remarks>
    Public Function XDPAddSubForm(SubFormNames() As String, PDFFilePath As String) As Integer
        Dim TempFDFDoc As New FDFDoc
        Dim CurrentFormLevel As String = String.Join("/", SubFormNames)
        ' SubFormNames must hold at least one element, and its last element is the form name. An
        ' empty array throws here, outside the Try.
        If String_IsNullOrEmpty(SubFormNames(SubFormNames.Length - 1)) Then Return Nothing
        Try
            If _FDF.Count <= 0 Then
                _CurFDFDoc = _FDF.Count - 1
            Else
                _CurFDFDoc = _FDF.Count - 1
            End If
            TempFDFDoc.FileName = PDFFilePath
            _PDF.FileName = PDFFilePath
            TempFDFDoc.FormName = SubFormNames(SubFormNames.Length - 1)
            TempFDFDoc.DocType = FDFDoc_Class.FDFDocType.XDPForm
            ' Empty elements collapse once the path is normalised. Example: {"Main", "", "Sub"}
            ' gives "Main//Sub", then "Main/Sub".
            TempFDFDoc.FormLevel = String.Join("/", SubFormNames)
            TempFDFDoc.FormLevel = TempFDFDoc.FormLevel.TrimStart("/")
            TempFDFDoc.FormLevel = TempFDFDoc.FormLevel.TrimEnd("/")
            TempFDFDoc.FormLevel = TempFDFDoc.FormLevel.Replace("//", "/")


        Catch ex As Exception
        End Try

        ' Unlike XDPAddSubForm3D, the new form joins _FDF and becomes current, and the caller gets
        ' its index.
        TempFDFDoc.FormNumber = _FDF.Count
        _FDF.Add(TempFDFDoc)
        _CurFDFDoc = _FDF.Count - 1
        Return _CurFDFDoc
    End Function
    ''' <summary>
    ''' Gets a subform by name
    ''' </summary>
    ''' <param name="SubFormName">The subform name</param>
    ''' <param name="FDFDoc">The FDFDoc object</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Friend Function GetSubformByName(SubFormName As String, FDFDoc As FDFDoc) As FDFDoc
        ' _FDF must not be empty, because Item(0) throws on an empty list.
        If _FDF.Item(0).XDPSubForms Is Nothing Then Return Nothing
        For Each tmpFDFDoc As FDFDoc In _FDF
            ' The name match is case-sensitive, and the first form in list order wins.
            If tmpFDFDoc.FormName = SubFormName Then
                Return tmpFDFDoc
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the form(s) of the XDP document in the current FDF object, can be a subform or main XDP form
    ''' </summary>
    ''' <param name="intFormNumber">The index of the form in the FDFDoc object list of forms, should be current, if it does not exist, throws an exception</param>
    ReadOnly Property XDPForm(intFormNumber As Integer) As FDFDoc
        Get
            Dim iCount As Integer = 0
            If _FDF.Count > 0 Then
                For tmpFDFDocNumber = 0 To _FDF.Count - 1
                    ' This only moves the current form when intFormNumber is in range. Out of
                    ' range, the Item call below throws instead.
                    If intFormNumber = tmpFDFDocNumber Then _CurFDFDoc = tmpFDFDocNumber
                Next
                Return _FDF.Item(intFormNumber)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Gets the form(s) of the XDP document in the current FDF object, can be a subform or main XDP form
    ''' </summary>
    ''' <param name="FormName">The form name(s) in the array, where each element is a seperate nested subform, the index of the XDP Form is the last in the array, otherwise the first form is retrieved</param>
    ReadOnly Property XDPForm(FormName As String) As FDFDoc
        Get
            Dim iCount As Integer = 0
            If _FDF.Count > 0 Then
                For tmpFDFDocNumber = 0 To _FDF.Count - 1
                    If Not String_IsNullOrEmpty(_FDF(tmpFDFDocNumber).FormName) Then
                        ' The match ignores case, and forms with an empty name are skipped. On a
                        ' match, this form also becomes current.
                        If FormName.ToLower = _FDF(tmpFDFDocNumber).FormName.ToLower Then
                            _CurFDFDoc = tmpFDFDocNumber
                            Return _FDF.Item(tmpFDFDocNumber)
                        End If
                    End If
                Next
            Else
                Return Nothing
            End If
            ' With no match the first form is returned and the current form is left as it was.
            Return _FDF.Item(0)
        End Get
    End Property
    ''' <summary>
    ''' Gets the form(s) of the XDP document in the current FDF object, can be a subform or main XDP form
    ''' </summary>
    ''' <param name="FormLevel">The form name full path, if parents exist, Each element is delimited by a forward slash</param>
    ReadOnly Property XDPForm_FormLevel(FormLevel As String) As FDFDoc
        Get
            Dim iCount As Integer = 0
            If _FDF.Count > 0 Then
                For tmpFDFDocNumber = 0 To _FDF.Count - 1
                    If Not String_IsNullOrEmpty(_FDF(tmpFDFDocNumber).FormLevel) Then
                        ' This is a prefix match: "Main" finds "Main/Sub" as well as "Main", and
                        ' the first in list order wins.
                        If _FDF(tmpFDFDocNumber).FormLevel.ToLower.StartsWith(FormLevel.ToLower) Then
                            _CurFDFDoc = tmpFDFDocNumber
                            Return _FDF.Item(tmpFDFDocNumber)
                        End If
                    End If
                Next
            Else
                Return Nothing
            End If
            ' With no prefix match the first form is returned and the current form is left
            ' unchanged.
            Return _FDF.Item(0)
        End Get
    End Property

    ''' <summary>
    ''' Gets the first element in the FDFDoc array and returns the VDP form name, Determines if an XDP Document is loaded, PDF's only have one XDP container
    ''' </summary>
    ''' <value>string, The form(s) name in the array should contain a document class of type FDFApp.FDFDoc.FDFDocType.XDPForm</value>
    Property XDPFormName() As String
        Get
            If _FDF.Count > 0 Then
                ' Reads the current form, not always the first one.
                If Not String_IsNullOrEmpty(_FDF.Item(_CurFDFDoc).FormName) Then Return _FDF.Item(_CurFDFDoc).FormName & "" Else Return ""
            End If
            Return ""
        End Get
        Set(value As String)
            Dim iCount As Integer = 0
            If _FDF.Count > 0 Then
                ' A rename only happens when the current form already has a non-empty name.
                If Not String_IsNullOrEmpty(_FDF.Item(_CurFDFDoc).FormName) Then
                    ' Read, change and store back, so the change holds whether FDFDoc is a class
                    ' or a structure.
                    Dim tmpFDFDoc As FDFDoc = _FDF.Item(_CurFDFDoc)
                    tmpFDFDoc.FormName = value
                    _FDF.Item(_CurFDFDoc) = tmpFDFDoc
                End If
            Else
                Dim tmpFDFDoc As FDFDoc = _FDF.Item(_CurFDFDoc)
                tmpFDFDoc.FormName = value
                _FDF.Item(_CurFDFDoc) = tmpFDFDoc
            End If
        End Set
    End Property
    Property XDPFileName() As String
        Get
            If _FDF.Count > 0 Then
                If _FDF.Item(_CurFDFDoc).FileName IsNot Nothing Then Return _FDF.Item(_CurFDFDoc).FileName & "" Else Return ""
            End If
            Return ""
        End Get
        Set(value As String)
            Dim iCount As Integer = 0
            If _FDF.Count > 0 Then
                ' The file name is set only when the current form already has one that is not
                ' Nothing.
                If _FDF.Item(_CurFDFDoc).FileName IsNot Nothing Then
                    Dim tmpFDFDoc As FDFDoc = _FDF.Item(_CurFDFDoc)
                    tmpFDFDoc.FileName = value
                    _FDF.Item(_CurFDFDoc) = tmpFDFDoc
                End If
            Else
                Dim tmpFDFDoc As FDFDoc = _FDF.Item(_CurFDFDoc)
                tmpFDFDoc.FileName = value
                _FDF.Item(_CurFDFDoc) = tmpFDFDoc
            End If
        End Set
    End Property
    ''' <summary>
    ''' Finds the form name in the FDF for an XDP document.
    ''' See the XDPSubForm method for a deeper explanation for subforms
    ''' </summary>
    ''' <param name="FormName">String, the form name to see if it exists in the FDF file, If there are subforms, the last element in the array must have the name of the XDP subform
    ''' Otherwise the form name must be the first element in the array for the root XDP form, take a look at the examples and you will have it</param>
    ''' <returns>Returns the index number of the form in the collection</returns>
    ''' <remarks>You can use this number to reference the form via the main FDFDoc subforms collection directly</remarks>
    ReadOnly Property XDPFormNumber(FormName As String) As Integer
        Get
            Dim CurrentFDFDoc As Integer = 0
            If _FDF.Count > 0 Then
                For Each XDPDoc As FDFDoc In _FDF
                    ' The comparison ignores case. With no match the Get ends without Return and
                    ' yields 0, the same value as the first form.
                    If (XDPDoc.FormName & "").ToLower = FormName.ToLower Then _CurFDFDoc = CurrentFDFDoc : Return _CurFDFDoc
                    CurrentFDFDoc += 1
                Next
            End If
        End Get
    End Property
    ''' <summary>
    ''' Finds the form name in the FDF for an XDP document.
    ''' See the XDPSubForm method for a deeper explanation for subforms
    ''' </summary>
    ''' <param name="FormNames">String array, the form names to see if it exists in the FDF file, If there are subforms, the last element in the array must have the name of the XDP subform
    ''' Otherwise the form name must be the first element in the array for the root XDP form, take a look at the examples and you will have it</param>
    ''' <returns>Returns the index number of the form in the collection</returns>
    ''' <remarks>You can use this number to reference the form via the main FDFDoc subforms collection directly</remarks>
    ReadOnly Property XDPFormNumber(FormNames() As String) As Integer
        Get
            Dim CurrentFDFDoc As Integer = 0
            If _FDF.Count > 0 Then
                For Each XDPDoc As FDFDoc In _FDF
                    ' Joined and normalised the same way as in XDPAddSubForm, so that stored
                    ' levels compare equal. Example: {"Main", "Sub"} gives "Main/Sub".
                    Dim LevelName As String = String.Join("/", FormNames)
                    LevelName = LevelName.TrimStart("/")
                    LevelName = LevelName.TrimEnd("/")
                    LevelName = LevelName.Replace("//", "/")
                    Try
                        If Not String_IsNullOrEmpty(XDPDoc.FormLevel & "") Then
                            ' The full path must match, ignoring case. With no match the result is
                            ' 0, as in the other overload.
                            If XDPDoc.FormLevel.ToLower = LevelName.ToLower Then
                                _CurFDFDoc = CurrentFDFDoc
                                Return _CurFDFDoc
                            End If
                        End If
                    Catch ex As Exception
                        'Ignore the form level if it errors, that means there IS no formlevel
                    End Try
                    CurrentFDFDoc += 1
                Next
            End If
        End Get
    End Property

    ''' <summary>
    '''Use this to add a field to a form inside of the XDP
    ''' </summary>
    ''' <param name="FieldName">Field Name</param>
    ''' <param name="FieldValue">Field Values</param>
    ''' <param name="FormName">Form Name</param>
    ''' <param name="FieldType">The type of the field</param>
    ''' <param name="FieldEnabled"></param>
    ''' <param name="ReplaceField"></param>
    ''' <remarks></remarks>
    Public Sub XDPAddField(FieldName As String, FieldValue As String, FormName As String, Optional FieldType As FieldType = FDFDoc_Class.FieldType.FldTextual, Optional FieldEnabled As Boolean = True, Optional ReplaceField As Boolean = True)
        Dim iFieldnum As Integer = 0
        Try
            'get FDFDoc object
            Dim iForm As Integer = 0
            Dim intCurrentFDF As Integer = 0
            If _FDF.Count > 0 Then
                For intCurrentFDF = 0 To _FDF.Count - 1
                    If Not String_IsNullOrEmpty(_FDF(intCurrentFDF).FormName) Then
                        ' The first form whose name matches, ignoring case, becomes the target.
                        If FormName.ToLower = _FDF(intCurrentFDF).FormName.ToLower Then
                            _CurFDFDoc = intCurrentFDF
                            Exit For
                        End If
                    End If
                Next
                ' When the loop ends without Exit For its counter equals Count, so the last form
                ' is used. _CurFDFDoc is not moved in that case.
                If intCurrentFDF = _FDF.Count Then intCurrentFDF = _FDF.Count - 1
            Else
                Exit Sub
            End If

            Dim TempFieldName As String = FieldName
            Try
                ' The field number is only worked out when appending. When replacing it stays 0.
                If Not ReplaceField Then
                    If FieldName.LastIndexOf("[") > 0 Then
                        Dim iStart As Integer = FieldName.LastIndexOf("[") + 1
                        ' Example: "Addr[3]" gives 3. A "[" at position 0 is not treated as an
                        ' index. If the bracket text is not a number, the Catch sets 0.
                        iFieldnum = CType(FieldName.Substring(iStart, FieldName.LastIndexOf("]") - iStart), Integer)
                    Else 'If no field number provided, count the number of fields with the same name
                        For Each tmpField As FDFField In _FDF(intCurrentFDF).struc_FDFFields
                            If Not tmpField.FieldName Is Nothing Then
                                ' Without an index, the number is the count of existing fields
                                ' with exactly this name, compared case-sensitively. Example: two
                                ' existing "Addr" fields give 2.
                                If tmpField.FieldName = FieldName Then iFieldnum += 1
                            End If
                        Next
                    End If
                End If
            Catch
                iFieldnum = 0
            End Try
            Try
                ' The last "[...]" suffix is always removed from the stored name, whatever
                ' ReplaceField is. Example: "Addr[2]" is stored as "Addr".
                If FieldName.LastIndexOf("[") > 0 Then
                    Dim iStart As Integer = FieldName.LastIndexOf("[") + 1
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch
                FieldName = TempFieldName
            End Try

            Try
                If Not String_IsNullOrEmpty(_FDF(intCurrentFDF).FormName) Then
                    If _FDF(intCurrentFDF).struc_FDFFields.Count > 0 Then
                        Dim bFound As Boolean = False
                        If ReplaceField Then
                            If _FDF(intCurrentFDF).struc_FDFFields.Count > 0 Then
                                If _FDF(intCurrentFDF).struc_FDFFields.Count > 0 Then
                                    For Each xField In _FDF(intCurrentFDF).struc_FDFFields
                                        If Not String_IsNullOrEmpty(xField.FieldName) Then
                                            ' The first field whose name matches, ignoring case,
                                            ' is overwritten in place. Only its first value
                                            ' remains.
                                            If FieldName.ToLower = xField.FieldName.ToLower Then
                                                xField.FieldValue.Clear()
                                                ' Replaced values pass through XDPCheckChar. The
                                                ' typed branches below store the value as given.
                                                xField.FieldValue.Add(XDPCheckChar(FieldValue))
                                                xField.FieldEnabled = FieldEnabled
                                                xField.FieldNum = iFieldnum
                                                xField.FieldType = FieldType
                                                bFound = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        ' A replaced field does not also get appended.
                        If bFound Then Exit Sub
                        Dim newField As New FDFField
                        newField.FieldName = FieldName
                        newField.FieldNum = iFieldnum
                        newField.FieldType = FieldType
                        Dim sValue As String = ""
                        Dim sNewValue As String = ""
                        Select Case FieldType
                            Case FieldType.FldMultiSelect
                                ' Multi-select values are split on "|" and each is wrapped in
                                ' parentheses. Example: "A|B|C" is stored as the single value
                                ' "(A)(B)(C)", and an empty string becomes "()".
                                If FieldValue.Split("|").Length > 0 Then
                                    Dim FieldValues() As String = FieldValue.Split("|")
                                    For Each strfieldvalue As String In FieldValues
                                        sValue = strfieldvalue
                                        sNewValue += "(" & sValue & ")"
                                    Next
                                    newField.FieldValue.Clear()
                                    newField.FieldValue.Add(sNewValue)
                                    newField.FieldEnabled = FieldEnabled
                                Else      'single values
                                    newField.FieldValue.Clear()
                                    newField.FieldValue.Add(FieldValue)
                                    newField.FieldEnabled = FieldEnabled
                                End If
                            Case FieldType.FldOption
                                newField.FieldValue.Clear()
                                newField.FieldValue.Add(FieldValue)
                                newField.FieldEnabled = FieldEnabled
                            Case FieldType.FldTextual
                                newField.FieldValue.Clear()
                                newField.FieldValue.Add(FieldValue)
                                newField.FieldEnabled = FieldEnabled

                        End Select
                        _FDF(intCurrentFDF).struc_FDFFields.Add(newField)
                    Else
                        ' When the form has no fields yet, a blank field name adds nothing.
                        If Not FieldName = "" Then
                            Dim xField As New FDFField
                            xField.FieldName = FieldName
                            xField.FieldNum = iFieldnum
                            xField.FieldValue.Clear()
                            xField.FieldValue.Add(XDPCheckChar(FieldValue))
                            xField.FieldType = FieldType
                            xField.FieldEnabled = FieldEnabled
                            _FDF(intCurrentFDF).struc_FDFFields.Add(xField)
                        End If
                    End If
                Else
                    ' A form without a name takes the field without any replace check.
                    If Not FieldName = "" Then
                        Dim xField As New FDFField
                        xField.FieldName = FieldName
                        xField.FieldNum = iFieldnum
                        xField.FieldValue.Clear()
                        xField.FieldValue.Add(XDPCheckChar(FieldValue))
                        xField.FieldType = FieldType
                        xField.FieldEnabled = FieldEnabled
                        _FDF(intCurrentFDF).struc_FDFFields.Add(xField)
                    End If
                End If
            Catch ex As Exception
                Dim xField As New FDFField
                xField.FieldName = FieldName
                xField.FieldNum = iFieldnum
                xField.FieldValue.Clear()
                xField.FieldValue.Add(XDPCheckChar(FieldValue))
                xField.FieldType = FieldType
                xField.FieldEnabled = FieldEnabled
                _FDF(intCurrentFDF).struc_FDFFields.Add(xField)
            End Try
        Catch ex As Exception
            ' Errors are recorded in the error list and not rethrown, so the caller sees a normal
            ' return.
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try

    End Sub

    ''' <summary>
    '''Use this to add a field to any form that nests or has parent forms inside of the XDP
    ''' </summary>
    ''' <param name="FieldName">Field Name</param>
    ''' <param name="FieldValue">Field Values</param>
    ''' <param name="FormName">Form Name</param>
    ''' <param name="ParentFormNames">Parent Form Names as a string array, for subforms nested in other subforms. The hierarchy should be as follows: Dim sFormNames() As String = {"MasterForm", "SubFormParent", "SubFormParent2"} </param>
    ''' <param name="FieldType">The type of the field</param>
    ''' <param name="FieldEnabled"></param>
    ''' <param name="ReplaceField"></param>
    Public Sub XDPAddField(FieldName As String, FieldValue As String, FormName As String, ParentFormNames() As String, Optional FieldType As FieldType = FDFDoc_Class.FieldType.FldTextual, Optional FieldEnabled As Boolean = True, Optional ReplaceField As Boolean = True)
        Dim iFieldnum As Integer = 0
        Try
            Dim iForm As Integer = 0
            Dim intCurrentFDF As Integer
            If _FDF.Count > 0 Then
                For intCurrentFDF = 0 To _FDF.Count - 1
                    If Not String_IsNullOrEmpty(_FDF(intCurrentFDF).FormName) Then
                        If ParentFormNames.Length > 0 Then
                            ' An empty first parent name means the form is matched by its own name
                            ' only, as in the other overload.
                            If String_IsNullOrEmpty(ParentFormNames(0) & "") Then
                                If Not FormName.ToLower = _FDF(intCurrentFDF).FormName.ToLower Then Continue For
                                _CurFDFDoc = intCurrentFDF
                                Exit For
                            End If
                            Dim LevelName As String
                            If FormName.ToLower = _FDF(intCurrentFDF).FormName.ToLower Then 'is a parent form name
                                If Not String_IsNullOrEmpty(_FDF(intCurrentFDF).FormLevel) Then
                                    LevelName = String.Join("/", ParentFormNames).ToLower
                                    LevelName = LevelName.Replace("//", "/")
                                    LevelName = LevelName.TrimStart("/")
                                    LevelName = LevelName.TrimEnd("/")
                                    ' The form's FormLevel must equal the parent path plus the
                                    ' form name, ignoring case. Example: parents {"Master",
                                    ' "Parent"} with form "Child" need FormLevel
                                    ' "master/parent/child".
                                    If _FDF(intCurrentFDF).FormLevel.ToLower = (LevelName.ToLower & "/" & FormName.ToLower) Then _CurFDFDoc = intCurrentFDF : Exit For
                                End If
                            End If
                        Else
                            ' With an empty parent array the form is matched by name alone.
                            If FormName.ToLower = _FDF(intCurrentFDF).FormName.ToLower Then _CurFDFDoc = intCurrentFDF : Exit For
                        End If
                    End If
                Next
                ' With no match the counter equals Count and the last form is used. _CurFDFDoc
                ' keeps its previous value.
                If intCurrentFDF = _FDF.Count Then intCurrentFDF = _FDF.Count - 1
            Else
                Exit Sub
            End If
            Dim TempFieldName As String = FieldName
            Try
                If Not ReplaceField Then
                    If FieldName.LastIndexOf("[") > 0 Then
                        Dim iStart As Integer = FieldName.LastIndexOf("[") + 1
                        iFieldnum = CType(FieldName.Substring(iStart, FieldName.LastIndexOf("]") - iStart), Integer)
                    Else 'If no field number provided, count the number of fields with the same name
                        For Each tmpField As FDFField In _FDF(intCurrentFDF).struc_FDFFields
                            If Not tmpField.FieldName Is Nothing Then
                                If tmpField.FieldName = FieldName Then iFieldnum += 1
                            End If
                        Next
                    End If
                End If
            Catch
                iFieldnum = 0
            End Try
            Try
                If FieldName.LastIndexOf("[") > 0 Then
                    Dim iStart As Integer = FieldName.LastIndexOf("[") + 1
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch
                FieldName = TempFieldName
            End Try
            Try
                If Not String_IsNullOrEmpty(_FDF(intCurrentFDF).FormName) Then
                    If _FDF(intCurrentFDF).struc_FDFFields.Count > 0 Then
                        Dim bFound As Boolean = False
                        If ReplaceField Then
                            If _FDF(intCurrentFDF).struc_FDFFields.Count > 0 Then
                                If _FDF(intCurrentFDF).struc_FDFFields.Count > 0 Then
                                    For Each xField In _FDF(intCurrentFDF).struc_FDFFields
                                        If Not String_IsNullOrEmpty(xField.FieldName) Then
                                            If FieldName.ToLower = xField.FieldName.ToLower Then
                                                xField.FieldValue.Clear()
                                                xField.FieldValue.Add(XDPCheckChar(FieldValue))
                                                xField.FieldEnabled = FieldEnabled
                                                xField.FieldNum = iFieldnum
                                                xField.FieldType = FieldType
                                                bFound = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        If bFound Then Exit Sub
                        Dim newField As New FDFField
                        newField.FieldName = FieldName
                        newField.FieldNum = iFieldnum
                        newField.FieldType = FieldType
                        Dim sValue As String = ""
                        Dim sNewValue As String = ""
                        Select Case FieldType
                            Case FieldType.FldMultiSelect
                                If FieldValue.Split("|").Length > 0 Then
                                    Dim FieldValues() As String = FieldValue.Split("|")
                                    For Each strfieldvalue As String In FieldValues
                                        sValue = strfieldvalue
                                        sNewValue += "(" & sValue & ")"
                                    Next
                                    ' In this overload the new field's value list is not cleared
                                    ' before the value is added.
                                    newField.FieldValue.Add(sNewValue)
                                    newField.FieldEnabled = FieldEnabled
                                Else      'single values
                                    newField.FieldValue.Add(FieldValue)
                                    newField.FieldEnabled = FieldEnabled
                                End If
                            Case FieldType.FldOption
                                newField.FieldValue.Add(FieldValue)
                                newField.FieldEnabled = FieldEnabled
                            Case FieldType.FldTextual
                                newField.FieldValue.Add(FieldValue)
                                newField.FieldEnabled = FieldEnabled
                        End Select
                        _FDF(intCurrentFDF).struc_FDFFields.Add(newField)
                    Else
                        If Not FieldName = "" Then 'catch all for blank field names
                            Dim xField As New FDFField
                            xField.FieldName = FieldName
                            xField.FieldNum = iFieldnum
                            xField.FieldType = FieldType
                            xField.FieldValue.Add(XDPCheckChar(FieldValue))
                            xField.FieldType = FieldType
                            xField.FieldEnabled = FieldEnabled
                            _FDF(intCurrentFDF).struc_FDFFields.Add(xField)
                        End If
                    End If
                Else
                    If Not FieldName = "" Then
                        Dim xField As New FDFField
                        xField.FieldName = FieldName
                        xField.FieldNum = iFieldnum
                        xField.FieldType = FieldType
                        xField.FieldValue.Add(XDPCheckChar(FieldValue))
                        xField.FieldType = FieldType
                        xField.FieldEnabled = FieldEnabled
                        _FDF(intCurrentFDF).struc_FDFFields.Add(xField)
                    End If
                End If
            Catch ex As Exception
                ' After any failure above, the field is still appended, without a replace check.
                Dim xField As New FDFField
                xField.FieldName = FieldName
                xField.FieldNum = iFieldnum
                xField.FieldType = FieldType
                xField.FieldValue.Add(XDPCheckChar(FieldValue))
                xField.FieldType = FieldType
                xField.FieldEnabled = FieldEnabled
                _FDF(intCurrentFDF).struc_FDFFields.Add(xField)
            End Try
        Catch ex As Exception
            ' Errors, including a ParentFormNames of Nothing, are recorded in the error list and
            ' not rethrown.
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try

    End Sub

End Class
