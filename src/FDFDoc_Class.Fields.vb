#Region "Imported Libraries"

Imports System.IO
Imports System.Text

#End Region

Partial Public Class FDFDoc_Class : Implements IDisposable
#Region "Private variables"

    ' This is the main collection of fields and values we will
    ' be coveting back and forth to and from a browser

    ' Current FDFDocument
    ' This holds the collection of appended changes to a FDF file
    ' If this variable holds a value, then on a save or export the
    ' changes in it will be appended to the file. If it is not 
    ' instanced, then it will be used in its current state to save/export
    ' If it is empty, (class makes these changes and just returns the
    ' original file, or exports). If there are changes, just the changes
    ' are saved. This is the same as Adobe's append save option in Exchange

    ' This is just used to make the code easier to read.
    ' Note this "struc" was never meant to be scalable
    ' for multiple docs, so always use this with _FDF(0)

    ' keep track of errors

#End Region
#Region "Class code"
    ''' <summary>
    ''' Failures in this class are recorded in _FDFErrors and the call returns normally; nothing is
    ''' thrown to the caller.
    ''' </summary>
    Public Sub FDFAddOptField(ByVal FieldName As String, ByVal FieldValue As String, Optional ByVal DisplayName As String = "", Optional ByVal FieldEnabled As Boolean = True)
        '////////////////////////////////////////////////////////////////////////////////
        'Name:		FDFAddOptField
        'Inputs:	string
        'Returns:	None
        'Description:   	Adds an option field with a single display value and name
        'History:	05/07/2007 : Created
        '       [01] 05/13/2007 : Added option to remove versions duplicate fields based on name

        '////////////////////////////////////////////////////////////////////////////////
        Try
            Dim FieldType As FieldType
            FieldType = FieldType.FldOption
            ' The blanks fill from one another in this order: FieldName from FieldValue, then
            ' FieldValue from FieldName, then DisplayName from FieldName. For example, ("", "Yes")
            ' gives name, value and display name "Yes". So the all-empty check below is true only
            ' when all three arguments were empty.
            If FieldName = "" Then
                FieldName = FieldValue
            End If
            If FieldValue = "" Then
                FieldValue = FieldName
            End If
            If DisplayName = "" Then
                DisplayName = FieldName
            End If
            '*****************************************************************
            ' Process a FDF file
            '*****************************************************************
            ' [01] make sure that field name is not a blank and all fields being added
            ' are valid
            If _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 Then
                ' if fieldvalue, name and displayname are all empty, then we dont want to create an option field
                If FieldValue = "" And FieldName = "" And DisplayName = "" Then
                    Exit Sub
                End If
                Dim xField As New FDFField
                '*****************************************************************
                ' Add fields is the string value for the field to be added
                '*****************************************************************
                xField.FieldName = FieldName
                xField.FieldType = FieldType
                xField.DisplayValue.Add(FieldValue)
                xField.DisplayName.Add(DisplayName)
                xField.FieldEnabled = FieldEnabled
                _FDF(_CurFDFDoc).struc_FDFFields.Add(xField)
            Else
                ' Adding the first Field to the collection
                If FieldName <> "" Then
                    Dim xField As New FDFField
                    xField.FieldName = FieldName
                    xField.FieldType = FieldType
                    xField.DisplayValue.Add(FieldValue)
                    xField.DisplayName.Add(DisplayName)
                    xField.FieldEnabled = FieldEnabled
                    _FDF(_CurFDFDoc).struc_FDFFields.Add(xField)
                End If
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub
    Public Sub FDFAddOptField(ByVal FieldName As String, ByVal FieldValue() As String, ByVal DisplayName() As String, Optional ByVal FieldEnabled As Boolean = True)
        '////////////////////////////////////////////////////////////////////////////////
        'Name:		FDFAddOptField
        'Inputs:	string
        'Returns:	None
        'Description:   	Same as FDFAddOptField except this overload accepts an array
        'History:	05/07/2007 : Created
        '       [01] 05/13/2007 : Added option to remove versions duplicate fields based on name

        '////////////////////////////////////////////////////////////////////////////////
        Try
            Dim FieldType As FieldType
            FieldType = FieldType.FldOption
            '***********************************************
            ' Cant add a array for a displayvalue and a fieldvalue. These numbers match 
            '***********************************************
            If DisplayName.Length <> FieldValue.Length Then
                Exit Sub
            End If
            '*****************************************************************
            ' Process a FDF file
            '*****************************************************************
            ' [01] make sure that field name is not a blank and all fields being added
            ' are valid
            If _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 Then
                ' if fieldvalue, name and displayname are all empty, then we dont want to create an option field
                If FieldValue Is Nothing And FieldName = "" And DisplayName Is Nothing Then
                    Exit Sub
                End If
                Dim xField As New FDFField
                '*****************************************************************
                ' Add fields is the string value for the field to be added
                '*****************************************************************
                xField.FieldName = FieldName
                xField.FieldType = FieldType
                xField.DisplayValue.AddRange(FieldValue)
                xField.DisplayName.AddRange(DisplayName)
                xField.FieldEnabled = FieldEnabled
                _FDF(_CurFDFDoc).struc_FDFFields.Add(xField)
            Else
                ' Adding the first Field to the collection
                If FieldName <> "" Then
                    Dim xField As New FDFField
                    xField.FieldName = FieldName
                    xField.FieldType = FieldType
                    xField.DisplayValue.AddRange(FieldValue)
                    xField.DisplayName.AddRange(DisplayName)
                    xField.FieldEnabled = FieldEnabled
                    _FDF(_CurFDFDoc).struc_FDFFields.Add(xField)
                End If
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub
    Public Sub FDFAddField(ByVal FieldName As String, ByVal FieldValue As String, _
    Optional ByVal FieldType As FieldType = FieldType.FldTextual, Optional ByVal FieldEnabled As Boolean = True, Optional ByVal ReplaceField As Boolean = True)
        '////////////////////////////////////////////////////////////////////////////////
        'Name:		FDFAddField
        'Inputs:	string
        'Returns:	None
        'Description:   	Adds a field, or replaces the value of an existing field
        'History:	03/?/2007 : Created
        '               [01] 05/02/2007 : Added ReplaceField property. 
        '               [02] 06/25/2007 : Originally the Field string was being checked first rather
        '                       than FieldValue.Count. With an optional multiselect value being sent
        '                       in of "*" this was causing errors. Flipped the precedence of the If statement.
        '////////////////////////////////////////////////////////////////////////////////
        Try
            If _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 Then ' [02]
                Dim blnFoundField As Boolean
                blnFoundField = False
                '*****************************************************************
                ' Add fields is the string value for the field to be added
                '*****************************************************************
                ' [00]  verify that the field doesn't already exist before adding it
                If ReplaceField AndAlso _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 AndAlso _FDF(_CurFDFDoc).struc_FDFFields.Count >= 1 Then
                    ' The loop variable is the class field xField, not a local. After the loop it
                    ' still refers to the last field visited.
                    For Each xField In _FDF(_CurFDFDoc).struc_FDFFields
                        If Not String_IsNullOrEmpty(xField.FieldName) Then
                            If FieldName = xField.FieldName Then
                                ' replace the values of the field with the new field
                                xField.FieldValue.Clear()
                                ' The value is stored exactly as given; '|' is not split on this
                                ' replace path, even for multiselect.
                                xField.FieldValue.Add(FieldValue)
                                xField.FieldEnabled = FieldEnabled
                                xField.FieldType = FieldType
                                blnFoundField = True
                                Exit For
                            End If
                        End If
                    Next
                End If
                ' [01] only add a field if it isnt already in the collection
                If blnFoundField Then
                    Exit Sub
                End If
                ' The field wasnt found, but only proceed if the FieldValue being returned isnt nothing
                ' This function sometimes returns empty strings, so we do not want to process these
                If FDFGetValue(FieldName, True) IsNot Nothing And ReplaceField = False Then Exit Sub
                Dim fldmdl_Field As New FDFField
                fldmdl_Field.FieldName = FieldName
                fldmdl_Field.FieldType = FieldType
                '**********************************************************************************
                ' This section of code checks for a single select value and adds it if it exists
                ' If it has | like (CA|MA|PA) then each value gets wrapped in parentheses.
                '**********************************************************************************
                Dim array() As String = Nothing
                Dim fldval As String = ""
                Dim sngleval As String = ""
                ' For example, "CA|MA|PA" becomes the single value "(CA)(MA)(PA)", while a value
                ' without '|' is kept as is. A FieldType not listed here still adds the field, but
                ' with no value and FieldEnabled at its default.
                Select Case FieldType
                    Case FieldType.FldMultiSelect
                        If FieldValue.Split("|"c).Length > 1 Then
                            array = FieldValue.Split("|"c)

                            For Each fldval In array
                                sngleval += "(" & fldval & ")"
                            Next
                            fldmdl_Field.FieldValue.Add(sngleval)
                            fldmdl_Field.FieldEnabled = FieldEnabled

                        Else
                            fldmdl_Field.FieldValue.Add(FieldValue)
                            fldmdl_Field.FieldEnabled = FieldEnabled
                        End If
                    Case FieldType.FldOption
                        fldmdl_Field.FieldValue.Add(FieldValue)
                        fldmdl_Field.FieldEnabled = FieldEnabled
                    Case FieldType.FldTextual
                        fldmdl_Field.FieldValue.Add(FieldValue)
                        fldmdl_Field.FieldEnabled = FieldEnabled
                End Select
                '**********************************************************************************
                _FDF(_CurFDFDoc).struc_FDFFields.Add(fldmdl_Field)
            Else
                ' Adding the first Field to the collection
                If FieldName <> "" Then
                    ' if we do not want to replace the field if it exists then, make sure it doesnt
                    ' before adding a new field
                    If FDFGetValue(FieldName, True) IsNot Nothing And ReplaceField = False Then Exit Sub

                    Dim xField As New FDFField
                    xField.FieldName = FieldName
                    xField.FieldType = FieldType
                    xField.FieldValue.Add(FieldValue)
                    xField.FieldEnabled = FieldEnabled
                    _FDF(_CurFDFDoc).struc_FDFFields.Add(xField)
                End If
            End If
            Dim CurDoc As Integer
            CurDoc = 0

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try

    End Sub
    Public Sub FDFRemoveField(ByVal FieldName As String)
        Try
            Dim bolFoundField As Boolean
            Dim d As Integer
            For d = 0 To _FDF.Count - 1
                If _FDF(d).struc_FDFFields.Count > 0 Then
                    bolFoundField = False
                    If _FDF(d).struc_FDFFields.Count > 0 AndAlso _FDF(d).struc_FDFFields.Count >= 1 Then
                        Dim i As Integer = -1
                        ' i is counted in step with For Each, so RemoveAt gets the list index of
                        ' the current field. Exit For must follow RemoveAt, because enumerating a
                        ' List after it changes throws InvalidOperationException. Only the first
                        ' matching field in each document is removed.
                        For Each xField In _FDF(d).struc_FDFFields
                            i += 1
                            If Not String_IsNullOrEmpty(xField.FieldName) Then
                                If FieldName = xField.FieldName Then
                                    ' remove the field from the collection
                                    _FDF(d).struc_FDFFields.RemoveAt(i)
                                    bolFoundField = True
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub
    ''' <summary>
    ''' A cur outside the range of _FDF throws; the catch logs it.
    ''' </summary>
    Public Sub FDFRemoveField(ByVal FieldName As String, ByVal cur As Integer)
        Try
            If _FDF(cur).struc_FDFFields.Count > 0 Then
                Dim bolFoundField As Boolean
                bolFoundField = False
                If _FDF(cur).struc_FDFFields.Count > 0 AndAlso _FDF(cur).struc_FDFFields.Count >= 1 Then
                    Dim i As Integer = -1
                    For Each xField In _FDF(cur).struc_FDFFields
                        i += 1
                        If Not String_IsNullOrEmpty(xField.FieldName) Then
                            If FieldName = xField.FieldName Then
                                ' remove the field from the collection
                                _FDF(cur).struc_FDFFields.RemoveAt(i)
                                bolFoundField = True
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub
    Public Sub FDFAddField(ByVal FieldName As String, ByVal FieldValue() As String, _
    Optional ByVal FieldType As FieldType = FieldType.FldTextual, Optional ByVal FieldEnabled As Boolean = True, Optional ByVal ReplaceField As Boolean = True)
        '////////////////////////////////////////////////////////////////////////////////
        'Name:		FDFAddField
        'Inputs:	string
        'Returns:	None
        'Description:   	Adds a field with one or more values, or replaces the values of an existing field
        'History:	03/?/2007 : Created
        '               [01] 05/02/2007 : Added ReplaceField property. 
        '                   [02] 06/25/2007: Added proper handling of multiple values for multiselect
        '   fields on FDFAddField.
        '////////////////////////////////////////////////////////////////////////////////
        Try
            If _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 Then
                Dim bolFoundField As Boolean
                bolFoundField = False
                '*****************************************************************
                ' Add fields is the string value for the field to be added
                '*****************************************************************
                ' [00]  verify that the field doesn't already exist before adding it
                If ReplaceField AndAlso _FDF(_CurFDFDoc).struc_FDFFields.Count > 0 AndAlso _FDF(_CurFDFDoc).struc_FDFFields.Count >= 1 Then
                    For Each xField In _FDF(_CurFDFDoc).struc_FDFFields
                        If Not String_IsNullOrEmpty(xField.FieldName) Then
                            If FieldName = xField.FieldName Then
                                ' replace the values of the field with the new field
                                xField.FieldValue.Clear()
                                ' If FieldValue is Nothing, AddRange throws after Clear has run.
                                ' The catch logs it, and the matched field is left with an empty
                                ' value list.
                                xField.FieldValue.AddRange(FieldValue)
                                xField.FieldEnabled = FieldEnabled
                                xField.FieldType = FieldType
                                bolFoundField = True
                                Exit For
                            End If
                        End If
                    Next
                End If
                ' [01] only add a field if it isnt already in the collection
                If bolFoundField Then
                    Exit Sub
                End If
                ' The field wasnt found, but only proceed if the FieldValue being returned isnt nothing
                ' This function sometimes returns empty strings, so we do not want to process these
                If FDFGetValue(FieldName, True) IsNot Nothing And ReplaceField = False Then Exit Sub
                Dim fldmdl_Field As New FDFField
                fldmdl_Field.FieldName = FieldName
                fldmdl_Field.FieldType = FieldType
                '**********************************************************************************
                ' Multiselect fields take all values, option and textual fields take a single value
                '**********************************************************************************
                Select Case FieldType
                    Case FieldType.FldMultiSelect
                        If FieldValue.Length > 1 Then
                            fldmdl_Field.FieldValue.AddRange(FieldValue)
                        ElseIf FieldValue.Length = 1 Then
                            fldmdl_Field.FieldValue.AddRange(FieldValue)
                        End If
                    Case FieldType.FldOption
                        If FieldValue.Length = 1 Then
                            fldmdl_Field.FieldValue.AddRange(FieldValue)
                        End If
                    Case FieldType.FldTextual
                        If FieldValue.Length = 1 Then
                            fldmdl_Field.FieldValue.AddRange(FieldValue)
                        End If
                End Select
                fldmdl_Field.FieldEnabled = FieldEnabled
                '**********************************************************************************
                _FDF(_CurFDFDoc).struc_FDFFields.Add(fldmdl_Field)
            Else
                ' Adding the first Field to the collection
                If FieldName <> "" Then
                    ' if we do not want to replace the field if it exists then, make sure it doesnt
                    ' before adding a new field
                    If FDFGetValue(FieldName, True) IsNot Nothing And ReplaceField = False Then Exit Sub
                    Dim xField As New FDFField
                    xField.FieldName = FieldName
                    xField.FieldType = FieldType
                    xField.FieldEnabled = FieldEnabled
                    ' On an empty collection, arrays of any length are kept whatever the
                    ' FieldType, unlike the Select above.
                    If FieldValue.Length > 1 Then
                        xField.FieldValue.AddRange(FieldValue)
                    ElseIf FieldValue.Length = 1 Then
                        xField.FieldValue.AddRange(FieldValue)
                    End If
                    xField.FieldEnabled = FieldEnabled
                    _FDF(_CurFDFDoc).struc_FDFFields.Add(xField)
                End If
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try

    End Sub

    Public Sub FDFAddObject(ByVal objNum As String, Optional ByVal FDFObjectData As String = "", Optional ByVal Differences As String = "", Optional ByVal Version As String = "", Optional ByVal Annotations As String = "")
        '////////////////////////////////////////////////////////////////////////////////
        'Name:		FDFAddObject
        'Inputs:	string
        'Returns:	None
        'Description:   	Adds an object to the collection of appended changes
        'History:	03/?/2007 : Created
        '////////////////////////////////////////////////////////////////////////////////
        Try
            '*****************************************************************
            ' Process a FDF file
            '*****************************************************************
            If FDFObjectCount() > 0 Then
                ' append changes string 
                Dim xObject As New FDFObjects
                '*****************************************************************
                ' Add the object to the collection
                '*****************************************************************
                xObject.objNum = objNum
                xObject.objData = FDFObjectData
                _FDFObjects.Add(xObject)
            Else
                ' Adding the first object to the collection
                If objNum <> "" Then
                    Dim xobject As New FDFObjects
                    xobject.objNum = objNum
                    xobject.objData = FDFObjectData
                    xobject.objVersion = Version
                    xobject.objDifferences = Differences
                    xobject.objAnnotations = Annotations
                    _FDFObjects = New List(Of FDFObjects)
                    _FDFObjects.Add(xobject)
                End If
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try

    End Sub

    Private Function GetLengthIncrChanges(ByVal xStr As String) As Integer
        ' Len returns 0 for Nothing, whereas .Length would throw.
        GetLengthIncrChanges = Len(xStr)
    End Function
    Public Function GetChanges(Optional ByVal intObjNum As Integer = -1) As String
        Dim strmChanges As String = ""
        Dim xObject As FDFObjects
        Dim x As Integer = 0

        x = 0
        Try
            ' With -1, every object except object 1 is concatenated, each preceded by CRLF, and
            ' the result is also stored in FDFAppendSaves. The single-object path leaves
            ' FDFAppendSaves unchanged.
            If intObjNum = -1 Then
                If FDFObjectCount() > 0 Then

                    For Each xObject In _FDFObjects
                        ' Object 1 is skipped in any letter case because WriteHead always writes
                        ' "1 0 obj" itself. Emitting it here would put a second object 1 in the
                        ' file.
                        If xObject.objNum.ToLower <> "1 0 obj" Then
                            strmChanges += vbCrLf & xObject.objNum

                            strmChanges += xObject.objData
                        End If
                        x += 1
                    Next
                End If
                FDFAppendSaves = strmChanges
                Return strmChanges & ""
            Else
                ' intObjNum is 1-based. With 3 objects, 3 returns the third and 4 returns "". A
                ' value of 0, or anything below -1, indexes before the list and throws, so the
                ' catch logs it and returns Nothing.
                If FDFObjectCount() >= intObjNum Then
                    xObject = _FDFObjects.Item(intObjNum - 1)
                    strmChanges += vbCrLf & xObject.objNum

                    strmChanges += xObject.objData
                End If
                Return strmChanges & ""
            End If


        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try

    End Function

#Region "String_Converting"
    Public Property DefaultEncoding() As Encoding

        Get
            Return _defaultEncoding
        End Get
        Set(ByVal value As Encoding)
            _defaultEncoding = value
        End Set
    End Property


    Private Function Convert_Encoded_Data(ByVal str As String, ByVal codePage As Integer) As String
        Dim convStrBuilder As String = ""

        ' Obtain an Encoding object.
        Dim codePageEncoding As Encoding = System.Text.Encoding.GetEncoding(codePage)
        Dim data As Byte() = codePageEncoding.GetBytes(str)
        convStrBuilder += String.Format("Byte representation of '{0}' in Code Page  '{1}':", str, codePage)
        For i As Integer = 0 To data.Length - 1
            convStrBuilder += String.Format("Byte {0}: {1}", i, data(i))
        Next i
        Return convStrBuilder
    End Function
    Private Function Convert_Encoded_Data(ByVal data As Byte(), ByVal codePage As Integer) As String


        ' Obtain an Encoding object.
        Dim convStrBuilder As String = ""
        Dim codePageEncoding As Encoding = System.Text.Encoding.GetEncoding(codePage)
        ' The bytes are decoded and then encoded again, so the listing shows the round-tripped
        ' bytes. These can differ from the input wherever the code page cannot map a byte.
        Dim str As String = codePageEncoding.GetString(data)
        Dim data2 As Byte() = codePageEncoding.GetBytes(str)
        convStrBuilder += String.Format("Byte representation of '{0}' in Code Page  '{1}':", str, codePage)
        For i As Integer = 0 To data2.Length - 1
            convStrBuilder += String.Format("Byte {0}: {1}", i, data2(i))
        Next i
        Return convStrBuilder
    End Function
#End Region
    Private Function OpenFile(ByVal FullPath As String) As String
        '////////////////////////////////////////////////////////////////////////////////
        'Name:		OpenFile
        'Inputs:	string
        'Returns:	string
        'Description:   	open a file and return its contents
        'History:	06/07/2006 : Created
        '			01/07/2007 : Added check for file not found
        '////////////////////////////////////////////////////////////////////////////////
        Dim xstmr As StreamReader
        Try
            ' StreamReader decodes as UTF-8 unless a byte-order mark says otherwise, so the result
            ' is text, not raw bytes. A missing file returns "" and an exception returns Nothing,
            ' so callers can tell the two apart.
            If File.Exists(FullPath) Then
                xstmr = New StreamReader(FullPath)
                Dim strm As String = xstmr.ReadToEnd
                xstmr.Close()
                Return strm
            Else
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: Path Not Found", "FDFDoc.OpenFile", 1)
                Return ""
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try
    End Function
    Private Function PDFExportString(ByVal PDFPath As String) As String
        '////////////////////////////////////////////////////////////////////////////////
        'Name:		PDFExportString
        'Inputs:	string
        'Returns:	string
        'Description:   	Extract the pdf to memory
        'History:	08/14/2006 : Created
        '           10/06/2006 : Added Web file retrieval for pdfs
        '////////////////////////////////////////////////////////////////////////////////
        If IsValidUrl(PDFPath) Then
            Dim xrqst As System.Net.WebRequest
            Dim xresp As System.Net.WebResponse
            Dim xstmr As StreamReader

            xrqst = System.Net.WebRequest.Create(PDFPath)
            xresp = xrqst.GetResponse
            ' The PDF is read in _defaultEncoding, which ExportByte writes back, so its binary
            ' bytes are kept; the reader and the response are closed once it is read.
            xstmr = New StreamReader(xresp.GetResponseStream, _defaultEncoding)
            Dim mstr As String = xstmr.ReadToEnd
            xstmr.Close()
            xresp.Close()
            Return mstr
        Else
            If File.Exists(PDFPath) Then
                Return _defaultEncoding.GetString(File.ReadAllBytes(PDFPath))
            Else
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: PDF File Not Found", "FDFDoc.PDFExportString", 1)
                Return ""
            End If
        End If

    End Function
    Private Function PDFExportStream(ByVal PDFPath As String) As Stream
        '////////////////////////////////////////////////////////////////////////////////
        'Name:		PDFExportStream
        'Inputs:	string
        'Returns:	stream
        'Description:   	Extract the pdf to memory
        'History:	08/14/2006 : Created
        '           10/06/2006 : Added Web file retrieval for pdfs
        '////////////////////////////////////////////////////////////////////////////////
        If IsValidUrl(PDFPath) Then
            Dim xrqst As System.Net.WebRequest
            Dim xresp As System.Net.WebResponse
            Dim xstmr As Stream
            Dim strFDFPath As String
            strFDFPath = PDFPath
            xrqst = System.Net.WebRequest.Create(strFDFPath)
            xresp = xrqst.GetResponse
            xstmr = xresp.GetResponseStream
            Return xstmr
        Else
            If File.Exists(PDFPath) Then
                Dim fs As New FileStream(PDFPath, FileMode.Open, FileAccess.Read)
                Return fs
            Else
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: PDF File Not Found", "FDFDoc.PDFExportStream", 1)
                Return Nothing
            End If
        End If
    End Function
    Private Function PDFExportBuffer(ByVal PDFPath As String) As Char()
        '////////////////////////////////////////////////////////////////////////////////
        'Name:		PDFExportBuffer
        'Inputs:	string
        'Returns:	char()
        'Description:   	Extract the pdf to memory
        'History:	09/07/2007 : Created
        '           09/07/2007 : Added Web file retrieval for pdfs
        '////////////////////////////////////////////////////////////////////////////////
        If IsValidUrl(PDFPath) Then
            Dim xrqst As System.Net.WebRequest
            Dim xresp As System.Net.WebResponse
            Dim xstmr As StreamReader

            xrqst = System.Net.WebRequest.Create(PDFPath)
            xresp = xrqst.GetResponse
            xstmr = New StreamReader(xresp.GetResponseStream, _defaultEncoding)
            Dim mstr As String
            mstr = xstmr.ReadToEnd
            xstmr.Close()
            xresp.Close()
            Return ExportBuffer(mstr)
        Else
            If File.Exists(PDFPath) Then
                Dim mstr As String
                mstr = _defaultEncoding.GetString(File.ReadAllBytes(PDFPath))
                Return ExportBuffer(mstr)
            Else
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: PDF File Not Found", "FDFDoc.PDFExportBuffer", 1)
                Return Nothing
            End If
        End If
    End Function
    Private Function PDFExportByte(ByVal PDFPath As String) As Byte()
        '////////////////////////////////////////////////////////////////////////////////
        'Name:		PDFExportByte
        'Inputs:	string
        'Returns:	byte()
        'Description:   	Extract the pdf to memory
        'History:	09/07/2007 : Created
        '           09/07/2007 : Added Web file retrieval for pdfs
        '////////////////////////////////////////////////////////////////////////////////
        If IsValidUrl(PDFPath) Then
            Dim xrqst As System.Net.WebRequest
            Dim xresp As System.Net.WebResponse
            Dim xstmr As StreamReader

            xrqst = System.Net.WebRequest.Create(PDFPath)
            xresp = xrqst.GetResponse
            xstmr = New StreamReader(xresp.GetResponseStream, _defaultEncoding)
            Dim mstr As String
            mstr = xstmr.ReadToEnd
            xstmr.Close()
            xresp.Close()
            Return ExportByte(mstr)

        Else
            If File.Exists(PDFPath) Then
                Dim mstr As String
                mstr = _defaultEncoding.GetString(File.ReadAllBytes(PDFPath))
                Return ExportByte(mstr)
            Else
                _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, "Error: PDF File Not Found", "FDFDoc.PDFExportBuffer", 1)
                Return Nothing
            End If
        End If
    End Function
    Private Function IsValidUrl(ByVal url As String) As Boolean
        '////////////////////////////////////////////////////////////////////////////////
        'Name:		IsValidUrl
        'Inputs:	string
        'Returns:	boolean
        'Description:   	check to see if the url is valid
        'History:	10/06/2006 : Created
        '////////////////////////////////////////////////////////////////////////////////
        Dim xreg As New System.Text.RegularExpressions.Regex("^(ht|f)tp(s?)\:\/\/[0-9a-zA-Z]([-.\w]*[0-9a-zA-Z])*(:[0-9]*)*(\/?)([a-zA-Z0-9\-\.\?\,\'\/\\\+&amp;%\$#_=]*)?$")
        Return xreg.IsMatch(url)
    End Function
    ''' <summary>
    ''' Only FDF carries appended changes; xFDF, XML and XDP yield "". GetChanges, called for FDF,
    ''' also sets FDFAppendSaves.
    ''' </summary>
    Private Function WriteAppendSaves(ByVal xType As FDFType) As String
        Dim strAppendSaves As String = ""
        Select Case xType
            Case FDFType.FDF
                strAppendSaves = GetChanges()
            Case FDFType.xFDF
                Return ""
            Case FDFType.XML
                Return ""
        End Select
        Return strAppendSaves
    End Function
    Private Sub Reset_CurFDFDoc()
        _CurFDFDoc = 0
    End Sub
    Private Function WriteHead(ByVal xType As FDFType, Optional ByVal AppendSaves As Boolean = False) As String

        Dim xStr As String = ""

        Try
            ' Everytime we write a header for a new FDF file, reset the
            ' current FDFDoc pointer to 0
            Reset_CurFDFDoc()

            Select Case xType
                Case FDFType.FDF
                    ' If we have both apppend saves and the document has been changed, then write the FDFChanges
                    If AppendSaves And FDFHasChanges Then
                        xStr = "%FDF-1.2" _
                        & vbCrLf & "%âãÏÓ" _
                        & vbCrLf & "1 0 obj << /Version" & "/" _
                        & IIf(_FDF(_CurFDFDoc).Version <> "", _FDF(_CurFDFDoc).Version, "1.4") & " /FDF " _
                        & IIf(_FDF(_CurFDFDoc).Annotations <> "" And AppendSaves, "<< /Annots [" & _FDF(_CurFDFDoc).Annotations & "] ", " << ")

                    Else
                        ' the FDF version can be modified here
                        xStr = "%FDF-1.2" _
                        & vbCrLf & "%âãÏÓ" _
                        & vbCrLf & "1 0 obj << /Version/1.6 /FDF << "
                    End If
                Case FDFType.xFDF
                    ' The xFDF and XDP headers leave their root elements open, and the XDP header
                    ' also leaves xfa:datasets and xfa:data open. Whatever writes the body must
                    ' close them.
                    xStr = "<?xml version=""1.0"" encoding=""" & _defaultEncoding.WebName & """?><xfdf xmlns=""http://ns.adobe.com/xfdf/"" xml:space=""preserve"">"
                Case FDFType.XML
                    xStr = "<?xml version=""1.0"" encoding=""" & _defaultEncoding.WebName & """?>"
                Case FDFType.XDP
                    xStr = "<?xml version=""1.0"" encoding=""" & _defaultEncoding.WebName & """?><?xfa generator=""XFA2_4"" APIVersion=""2.6.7120.0""?><xdp:xdp xmlns:xdp=""http://ns.adobe.com/xdp/""><xfa:datasets xmlns:xfa=""http://www.xfa.org/schema/xfa-data/1.0/""><xfa:data>"


            End Select
            Return xStr
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return ""
        End Try
    End Function
    Private Function WriteTemplates(ByVal xType As FDFType) As String
        Dim strTemplates As String = ""

        Try
            Select Case xType
                Case FDFType.FDF
                    If _FDF.Count > 0 Then
                        '*****************************************************************
                        ' Write Out Templates
                        '*****************************************************************
                        If _FDF.Count >= 1 Then

                            strTemplates += " /Pages /Templates ["


                            ' start at 1, since 1 is the second FDFDoc in _FDF
                            ' The first has already been added
                            For _CurFDFDoc = 1 To _FDF.Count - 1

                                strTemplates += "<< /TRef /F (" & _FDF(_CurFDFDoc).FileName & ") " _
                                 & "/Name (" & _FDF(_CurFDFDoc).TmpTemplateName & ") " _
                                 & IIf(_FDF(_CurFDFDoc).TmpRename, " ", " /Rename false ") _
                                & IIf(FDFFields.Length > 0, WriteFields(xType), "") _
                                 & " >> "
                            Next
                            strTemplates += "] "





                        End If
                    End If
                Case Else
                    strTemplates = ""
            End Select
            Return strTemplates
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return ""
        End Try
    End Function
#End Region
End Class
