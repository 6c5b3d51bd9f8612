' Removes usage rights from PDF data with iTextSharp, and attaches images to fields of the forms
' held in the class's _FDF list as LiveCycle image fields. Every XDP_Add_ImageField overload first
' turns its input into a Base64 string. It then selects the form by case-insensitive name, which
' also sets _CurFDFDoc, and splits a trailing "[n]" index off the field name. Finally it either
' overwrites a field with the same name and index or appends a new FDFField whose single
' FieldValue holds the MIME string and whose ImageBase64 holds the data. The helpers at the end
' load images from a URL or a file and convert data between bytes, strings and Base64, and the add
' methods record their errors in _FDFErrors instead of raising them.
#Region " Imports "

Imports System.Text
Imports System.IO
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml
Imports System.Net
Imports iTextSharp.text

#End Region

Partial Public Class FDFDoc_Class
    Implements IDisposable


#Region "Remove Usage Rigths SMA/PDF"

    ''' <summary>
    ''' Remove the usage rights of a PDF File
    ''' </summary>
    ''' <param name="PDFFile">PDF File as Stream</param>
    ''' <returns>PDF File as Array of Bytes</returns>
    Public Function RemoveUsageRights_PDF(ByVal PDFFile As Stream) As Byte()
        ' Returns new PDF bytes with the usage rights removed. If the file has no usage rights, or
        ' any step inside the Try throws, it returns the bytes as read, so failures while reading
        ' or stamping are not raised to the caller.
        Dim reader As PdfReader
        Dim stamper As PdfStamper
        Dim PDFBuffer() As Byte
        Dim outS As Stream
        Dim output() As Byte

        ' The buffer is sized from Length before the Try, so the stream must report its length,
        ' and a stream longer than Integer.MaxValue bytes fails in CInt and throws to the caller.
        PDFBuffer = New Byte(CInt(PDFFile.Length) - 1) {}
        Try
            ' Rewinds a seekable stream so the whole file is read even if the caller already
            ' consumed part of it; a non-seekable stream is read from wherever it currently
            ' stands.
            If PDFFile.CanSeek Then PDFFile.Position = 0
            PDFFile.Read(PDFBuffer, 0, PDFFile.Length)

            ' A file without usage rights skips the rewrite and comes back byte for byte as it was
            ' read.
            If HasUsageRights_PDF(PDFBuffer) = False Then Return PDFBuffer

            reader = New PdfReader(PDFBuffer)
            If Not reader Is Nothing Then reader.RemoveUsageRights()
            outS = New MemoryStream
            ' Stamping the reader into outS writes the whole document out again without the
            ' entries the reader has just removed.
            stamper = New PdfStamper(reader, outS)
            ' With CloseStream False the stamper leaves outS open when it closes, so its contents
            ' can still be collected as an array below.
            stamper.Writer.CloseStream = False
            stamper.Close()
            output = CType(outS, MemoryStream).ToArray()
            Return output
        Catch ex As Exception
            ' The original bytes are returned on failure, so the result alone does not show
            ' whether the rights were actually removed.
            Return PDFBuffer
        End Try
    End Function

    ''' <summary>
    ''' Opens the PDF at the given path with PdfReader and reports whether it carries usage rights.
    ''' </summary>
    Public Function HasUsageRights_PDF(ByVal PDFFile As String) As Boolean
        Dim reader As New PdfReader(PDFFile)
        Return reader.HasUsageRights()
    End Function


    Public Function HasUsageRights_PDF(ByVal PDFFile As Stream) As Boolean
        ' Callers have often read the stream already.
        If PDFFile.CanSeek Then PDFFile.Position = 0
        Dim reader As New PdfReader(PDFFile)
        Return reader.HasUsageRights()
    End Function

    ''' <summary>
    ''' Byte-array variant; RemoveUsageRights_PDF calls it on the buffer it has already read, so the
    ''' stream is not read twice.
    ''' </summary>
    Public Function HasUsageRights_PDF(ByVal PDFFile As Byte()) As Boolean
        Dim reader As New PdfReader(PDFFile)
        Return reader.HasUsageRights()
    End Function

#End Region


#Region " Add image Fileld to XDP.FDF "


    ''' <summary>
    ''' Maps the enum to the MIME string stored as the field's value. JPG is written as "image/jpg",
    ''' and a value outside the five cases gives an empty string.
    ''' </summary>
    Private Function XDP_IMAGE_MIME_TYPES(ByVal ImageMime As ImageFieldMime) As String
        Select Case ImageMime
            Case ImageFieldMime.JPG
                Return "image/jpg"
            Case ImageFieldMime.GIF
                Return "image/gif"
            Case ImageFieldMime.PNG
                Return "image/png"
            Case ImageFieldMime.BMP
                Return "image/bmp"
            Case ImageFieldMime.EMF
                Return "image/x-emf"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Reverse mapping from a MIME string to the enum. Both "image/jpeg" and "image/jpg" give JPG.
    ''' </summary>
    Private Function XDP_IMAGE_MIME_TYPES(ByVal ImageMime As String) As ImageFieldMime
        Dim Image_Mime As String

        ' The comparison is done in lower case, so "IMAGE/PNG" gives PNG. Any unknown string falls
        ' back to JPG, and a Nothing argument throws at ToLower.
        Image_Mime = ImageMime.ToLower
        Select Case Image_Mime
            Case "image/jpeg"
                Return ImageFieldMime.JPG
            Case "image/jpg"
                Return ImageFieldMime.JPG
            Case "image/png"
                Return ImageFieldMime.PNG
            Case "image/gif"
                Return ImageFieldMime.GIF
            Case "image/bmp"
                Return ImageFieldMime.BMP
            Case "image/x-emf"
                Return ImageFieldMime.EMF
            Case Else
                Return ImageFieldMime.JPG
        End Select

    End Function

    ''' <summary>
    ''' Picks the type with a case-sensitive suffix test that does not look for a dot. "logo.png"
    ''' gives PNG, but "logo.PNG" matches nothing and falls back to JPG, as does a URL with a query
    ''' string after the extension.
    ''' </summary>
    Private Function XDP_FILE_IMAGE_MIME_TYPES(ByVal ImageName As String) As ImageFieldMime
        If ImageName.EndsWith("jpg") Then Return ImageFieldMime.JPG
        If ImageName.EndsWith("jpeg") Then Return ImageFieldMime.JPG
        If ImageName.EndsWith("png") Then Return ImageFieldMime.PNG
        If ImageName.EndsWith("gif") Then Return ImageFieldMime.GIF
        If ImageName.EndsWith("bmp") Then Return ImageFieldMime.BMP
        If ImageName.EndsWith("emf") Then Return ImageFieldMime.EMF
        Return ImageFieldMime.JPG
    End Function
    ''' <summary>
    ''' Add image to field, if the field don't exist it will be created
    ''' </summary>
    ''' <param name="FieldName">Name of Field to add</param>
    ''' <param name="FormName">Name of Form that contains the field</param>
    ''' <param name="ImageMIME">MIME TYPE of the Image jpg,png,gif,bmp,emf</param>
    ''' <param name="ImageFieldBytes">Image as Array of Bytes</param>
    ''' <param name="ReplaceField">If the field Exist it Will be Replace it by the new Value</param>
    Public Sub XDP_Add_ImageField(ByVal FieldName As String,
                               ByVal FormName As String,
                               ByVal ImageMIME As ImageFieldMime,
                               ByVal ImageFieldBytes() As Byte,
                               Optional ByVal ReplaceField As Boolean = False)
        ' Encodes ImageFieldBytes to Base64 and stores it on the field. With ReplaceField False, a
        ' field with the same name and index is appended again rather than updated.
        Dim i, j, k As Integer
        Dim fieldname0 As String
        Dim RepetableFieldNum As Integer

        Try
            k = 0
            j = 0

            RepetableFieldNum = 0

            ' Finds the target form by comparing names case-insensitively. The first match wins,
            ' and its index is kept both in j and in _CurFDFDoc.
            If Me._FDF.Count > 0 Then
                For j = 0 To (Me._FDF.Count - 1)
                    If Not String_IsNullOrEmpty(Me._FDF(j).FormName) Then
                        If FormName.ToLower = Me._FDF(j).FormName.ToLower Then
                            Me._CurFDFDoc = j
                            Exit For
                        End If
                    End If
                Next

            Else
                ' When no forms are loaded, the call returns without adding anything and without
                ' recording an error.
                Exit Sub

            End If

            fieldname0 = FieldName

            Try
                ' Try get the FieldNum Is Repetable Field i.e. TextField[3]
                If FieldName.LastIndexOf("[") > 0 Then
                    ' For "Table[3]" the '[' is at 5, so i is 6, and the ']' at 7 gives
                    ' Substring(6, 1) = "3", which is converted implicitly to 3. A '[' at position
                    ' 0 is ignored. A missing ']' or a non-numeric index such as "Table[x]" throws
                    ' here and leaves the index at 0.
                    i = FieldName.LastIndexOf("[") + 1
                    RepetableFieldNum = FieldName.Substring(i, FieldName.LastIndexOf("]") - i)
                End If

            Catch ex As Exception 'Don't Exist FieldNum
                RepetableFieldNum = 0
            End Try

            Try
                ' Try get the FieldNum Is Repetable Field i.e. TextField[3]
                If FieldName.LastIndexOf("[") > 0 Then
                    i = FieldName.LastIndexOf("[") + 1
                    ' The name is cut before the last '[' even when the index could not be parsed.
                    ' So "Table[x]" is stored as "Table" with index 0, and "Table[3]" as "Table"
                    ' with index 3.
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch ex As Exception
                FieldName = fieldname0
            End Try

            ' If no form name matched, the loop above leaves j equal to _FDF.Count. This indexing
            ' then throws, the outer Catch records an internal error, and nothing is added.
            If Not String_IsNullOrEmpty(Me._FDF(j).FormName) Then
                If Me._FDF(j).struc_FDFFields.Count > 0 Then
                    Dim bProcessed As Boolean = False

                    ' Replacement matches on the stripped name, ignoring case, and on the index,
                    ' so "Table[2]" never overwrites "Table[3]". Only the first match is changed,
                    ' and the search stops there.
                    If ReplaceField Then 'Replace the values of the form
                        If Me._FDF(j).struc_FDFFields.Count > 0 Then
                            If Me._FDF(j).struc_FDFFields.Count > 0 Then
                                For Each xField In Me._FDF(j).struc_FDFFields
                                    If Not String_IsNullOrEmpty(xField.FieldName) Then
                                        If FieldName.ToLower = xField.FieldName.ToLower AndAlso xField.FieldNum = RepetableFieldNum Then 'If the fieldname already exist
                                            'change for new values
                                            xField.ImageBase64 = ConvertToBase64String(ImageFieldBytes)
                                            xField.FieldEnabled = True
                                            ' The match also needs FieldNum to be the index parsed
                                            ' from the new name, or 0 when the name has none.
                                            xField.FieldNum = RepetableFieldNum
                                            xField.FieldType = FieldType.FldLiveCycleImage
                                            xField.FieldValue.Clear()
                                            xField.FieldValue.Add(Me.XDP_IMAGE_MIME_TYPES(ImageMIME))
                                            bProcessed = True
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' Reached when ReplaceField is False or no field matched; the new field is
                    ' appended at the end of the form's field list.
                    If bProcessed Then Exit Sub
                    Dim _FDFField0 As New FDFField
                    _FDFField0.FieldName = FieldName
                    _FDFField0.FieldNum = RepetableFieldNum
                    _FDFField0.FieldType = FieldType.FldLiveCycleImage
                    _FDFField0.FieldValue.Add(Me.XDP_IMAGE_MIME_TYPES(ImageMIME))
                    _FDFField0.FieldEnabled = True
                    _FDFField0.ImageBase64 = ConvertToBase64String(ImageFieldBytes)
                    Me._FDF(j).struc_FDFFields.Add(_FDFField0)

                ElseIf FieldName <> "" Then
                    ' A form that has no fields yet receives the new field only when the stripped
                    ' name is not empty.
                    Dim _FDFField0 As New FDFField
                    _FDFField0.FieldName = FieldName
                    _FDFField0.FieldNum = RepetableFieldNum
                    _FDFField0.FieldType = FieldType.FldLiveCycleImage
                    _FDFField0.FieldValue.Add(Me.XDP_IMAGE_MIME_TYPES(ImageMIME))
                    _FDFField0.FieldEnabled = True

                    _FDFField0.ImageBase64 = ConvertToBase64String(ImageFieldBytes)
                    Me._FDF(j).struc_FDFFields.Add(_FDFField0)

                End If

            End If


            k = 0
        Catch ex As Exception
            ' Any exception is logged as FDFErcInternalError and not rethrown. This includes a
            ' Nothing image array rejected by Convert.ToBase64String and a Nothing FormName
            ' failing at ToLower.
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Add image to field, if the field don't exist it will be created
    ''' Will wait for the Image as Base64Encode
    ''' </summary>
    ''' <param name="FieldName">Name of Field to add</param>
    ''' <param name="FormName">Name of Form that contains the field</param>
    ''' <param name="ImageMIME">MIME TYPE of the Image jpg,png,gif,bmp,emf</param>
    ''' <param name="ImageFieldStringBase64">Base64String of the image</param>
    ''' <param name="ReplaceField">If the field Exist it Will be Replace it by the new Value</param>
    Public Sub XDP_Add_ImageField(ByVal FieldName As String,
                               ByVal FormName As String,
                               ByVal ImageMIME As ImageFieldMime,
                               ByVal ImageFieldStringBase64 As String,
                               Optional ByVal ReplaceField As Boolean = False)
        ' Follows the same flow as the byte-array overload, but stores the string exactly as
        ' given. It does not check that the string is valid Base64 or that it matches ImageMIME.
        Dim i, j, k As Integer
        Dim fieldname0 As String
        Dim RepetableFieldNum As Integer

        Try
            k = 0
            j = 0

            RepetableFieldNum = 0

            ' Form lookup as in the byte-array overload. A missing form ends with j past the last
            ' index and an error logged by the outer Catch.
            If Me._FDF.Count > 0 Then
                For j = 0 To (Me._FDF.Count - 1)
                    If Not String_IsNullOrEmpty(Me._FDF(j).FormName) Then
                        If FormName.ToLower = Me._FDF(j).FormName.ToLower Then
                            Me._CurFDFDoc = j
                            Exit For
                        End If
                    End If
                Next

            Else
                Exit Sub

            End If

            fieldname0 = FieldName

            Try
                ' Try get the FieldNum Is Repetable Field i.e. TextField[3]
                If FieldName.LastIndexOf("[") > 0 Then
                    i = FieldName.LastIndexOf("[") + 1
                    ' Same "[n]" parsing as above: "Photo[12]" yields index 12 and the name
                    ' "Photo".
                    RepetableFieldNum = FieldName.Substring(i, FieldName.LastIndexOf("]") - i)
                End If

            Catch ex As Exception 'Don't Exist FieldNum
                RepetableFieldNum = 0
            End Try

            Try
                ' Try get the FieldNum Is Repetable Field i.e. TextField[3]
                If FieldName.LastIndexOf("[") > 0 Then
                    i = FieldName.LastIndexOf("[") + 1
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch ex As Exception
                FieldName = fieldname0
            End Try

            If Not String_IsNullOrEmpty(Me._FDF(j).FormName) Then
                If Me._FDF(j).struc_FDFFields.Count > 0 Then
                    Dim bProcessed As Boolean = False

                    If ReplaceField Then 'Replace the values of the form
                        If Me._FDF(j).struc_FDFFields.Count > 0 Then
                            If Me._FDF(j).struc_FDFFields.Count > 0 Then
                                For Each xField In Me._FDF(j).struc_FDFFields
                                    If Not String_IsNullOrEmpty(xField.FieldName) Then
                                        ' A match keeps the field's existing FieldName. So
                                        ' replacing "photo" by calling with "PHOTO" leaves the
                                        ' stored name as "photo".
                                        If FieldName.ToLower = xField.FieldName.ToLower AndAlso xField.FieldNum = RepetableFieldNum Then 'If the fieldname already exist
                                            'change for new values
                                            xField.ImageBase64 = ImageFieldStringBase64
                                            xField.FieldEnabled = True
                                            xField.FieldNum = RepetableFieldNum
                                            xField.FieldType = FieldType.FldLiveCycleImage
                                            xField.FieldValue.Clear()
                                            xField.FieldValue.Add(Me.XDP_IMAGE_MIME_TYPES(ImageMIME))
                                            bProcessed = True
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' No replacement happened, so a new field is appended carrying the caller's
                    ' Base64 string.
                    If bProcessed Then Exit Sub
                    Dim _FDFField0 As New FDFField
                    _FDFField0.FieldName = FieldName
                    _FDFField0.FieldNum = RepetableFieldNum
                    _FDFField0.FieldType = FieldType.FldLiveCycleImage
                    _FDFField0.FieldValue.Add(Me.XDP_IMAGE_MIME_TYPES(ImageMIME))
                    _FDFField0.FieldEnabled = True
                    _FDFField0.ImageBase64 = ImageFieldStringBase64
                    Me._FDF(j).struc_FDFFields.Add(_FDFField0)

                ElseIf FieldName <> "" Then
                    ' For a form with no fields, the new field is added only for a non-empty name.
                    Dim _FDFField0 As New FDFField
                    _FDFField0.FieldName = FieldName
                    _FDFField0.FieldNum = RepetableFieldNum
                    _FDFField0.FieldType = FieldType.FldLiveCycleImage
                    _FDFField0.FieldValue.Add(Me.XDP_IMAGE_MIME_TYPES(ImageMIME))
                    _FDFField0.FieldEnabled = True
                    _FDFField0.ImageBase64 = ImageFieldStringBase64
                    Me._FDF(j).struc_FDFFields.Add(_FDFField0)

                End If

            End If


            k = 0
        Catch ex As Exception
            ' Errors are logged in _FDFErrors and not rethrown, as in the other overloads.
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Add image to field, if the field don't exist it will be created
    ''' </summary>
    ''' <param name="FieldName">Name of Field to add</param>
    ''' <param name="FormName">Name of Form that contains the field</param>
    ''' <param name="ImageFieldBitmap">Image as a Drawing Object</param>
    ''' <param name="ReplaceField">If the field Exist it Will be Replace it by the new Value</param>
    Public Sub XDP_Add_ImageField(ByVal FieldName As String,
                               ByVal FormName As String,
                               ByVal ImageMIME As ImageFieldMime,
                               ByVal ImageFieldBitmap As Drawing.Image,
                               Optional ByVal ReplaceField As Boolean = False)
        ' Encodes the Drawing.Image in the format named by ImageMIME, so the stored bytes and the
        ' MIME value agree. Choosing JPG therefore re-encodes even a PNG source as JPEG.
        Dim i, j, k As Integer
        Dim fieldname0 As String
        Dim RepetableFieldNum As Integer
        Dim xBase64 As String

        Try
            xBase64 = ""
            ' Encoding runs before the form lookup, so it happens even when no form matches. An
            ' ImageMIME outside the five cases leaves xBase64 empty, and the field is still
            ' written with that empty data.
            Select Case ImageMIME
                Case ImageFieldMime.JPG
                    ImageMIME = ImageFieldMime.JPG
                    xBase64 = ConvertToBase64String(ImageFieldBitmap, Drawing.Imaging.ImageFormat.Jpeg)

                Case ImageFieldMime.PNG
                    ImageMIME = ImageFieldMime.PNG
                    xBase64 = ConvertToBase64String(ImageFieldBitmap, Drawing.Imaging.ImageFormat.Png)

                Case ImageFieldMime.GIF
                    ImageMIME = ImageFieldMime.GIF
                    xBase64 = ConvertToBase64String(ImageFieldBitmap, Drawing.Imaging.ImageFormat.Gif)

                Case ImageFieldMime.BMP
                    ImageMIME = ImageFieldMime.BMP
                    xBase64 = ConvertToBase64String(ImageFieldBitmap, Drawing.Imaging.ImageFormat.Bmp)

                Case ImageFieldMime.EMF
                    ImageMIME = ImageFieldMime.EMF
                    xBase64 = ConvertToBase64String(ImageFieldBitmap, Drawing.Imaging.ImageFormat.Emf)

            End Select

            k = 0
            j = 0

            RepetableFieldNum = 0

            ' Form lookup as in the other overloads; the Base64 data is already computed at this
            ' point.
            If Me._FDF.Count > 0 Then
                For j = 0 To (Me._FDF.Count - 1)
                    If Not String_IsNullOrEmpty(Me._FDF(j).FormName) Then
                        If FormName.ToLower = Me._FDF(j).FormName.ToLower Then
                            Me._CurFDFDoc = j
                            Exit For
                        End If
                    End If
                Next

            Else
                Exit Sub

            End If

            fieldname0 = FieldName

            Try
                ' Try get the FieldNum Is Repetable Field i.e. TextField[3]
                If FieldName.LastIndexOf("[") > 0 Then
                    i = FieldName.LastIndexOf("[") + 1
                    ' Same "[n]" index parsing; a malformed index falls back to 0.
                    RepetableFieldNum = FieldName.Substring(i, FieldName.LastIndexOf("]") - i)
                End If

            Catch ex As Exception 'Don't Exist FieldNum
                RepetableFieldNum = 0
            End Try

            Try
                ' Try get the FieldNum Is Repetable Field i.e. TextField[3]
                If FieldName.LastIndexOf("[") > 0 Then
                    i = FieldName.LastIndexOf("[") + 1
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch ex As Exception
                FieldName = fieldname0
            End Try

            If Not String_IsNullOrEmpty(Me._FDF(j).FormName) Then
                If Me._FDF(j).struc_FDFFields.Count > 0 Then
                    Dim bProcessed As Boolean = False

                    If ReplaceField Then 'Replace the values of the form
                        If Me._FDF(j).struc_FDFFields.Count > 0 Then
                            If Me._FDF(j).struc_FDFFields.Count > 0 Then
                                For Each xField In Me._FDF(j).struc_FDFFields
                                    If Not String_IsNullOrEmpty(xField.FieldName) Then
                                        ' Unlike the byte-array and string overloads, a match also
                                        ' rewrites the stored name to the caller's casing, so
                                        ' "PHOTO" replacing "photo" leaves "PHOTO".
                                        If FieldName.ToLower = xField.FieldName.ToLower AndAlso xField.FieldNum = RepetableFieldNum Then 'If the fieldname already exist
                                            'change for new values
                                            xField.FieldName = FieldName
                                            xField.ImageBase64 = xBase64
                                            xField.FieldEnabled = True
                                            xField.FieldNum = RepetableFieldNum
                                            xField.FieldType = FieldType.FldLiveCycleImage
                                            xField.FieldValue.Clear()
                                            xField.FieldValue.Add(Me.XDP_IMAGE_MIME_TYPES(ImageMIME))
                                            bProcessed = True
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' Without a replacement, the encoded image is appended as a new field.
                    If bProcessed Then Exit Sub
                    Dim _FDFField0 As New FDFField
                    _FDFField0.FieldName = FieldName
                    _FDFField0.FieldNum = RepetableFieldNum
                    _FDFField0.FieldType = FieldType.FldLiveCycleImage
                    _FDFField0.FieldValue.Add(Me.XDP_IMAGE_MIME_TYPES(ImageMIME))
                    _FDFField0.FieldEnabled = True
                    _FDFField0.ImageBase64 = xBase64
                    Me._FDF(j).struc_FDFFields.Add(_FDFField0)

                ElseIf FieldName <> "" Then
                    Dim _FDFField0 As New FDFField
                    _FDFField0.FieldName = FieldName
                    _FDFField0.FieldNum = RepetableFieldNum
                    _FDFField0.FieldType = FieldType.FldLiveCycleImage
                    _FDFField0.FieldValue.Add(Me.XDP_IMAGE_MIME_TYPES(ImageMIME))
                    _FDFField0.FieldEnabled = True
                    _FDFField0.ImageBase64 = xBase64
                    Me._FDF(j).struc_FDFFields.Add(_FDFField0)

                End If

            End If

        Catch ex As Exception
            ' Failures while encoding the image, for example a Nothing image, are also logged
            ' here.
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try

    End Sub
    ''' <summary>
    ''' Add image to field, if the field don't exist it will be created
    ''' </summary>
    ''' <param name="FieldName">Name of Field to add</param>
    ''' <param name="FormName">Name of Form that contains the field</param>
    ''' <param name="ImageUrlOrAbsolutePath">Url of the Image to add or its absolute path in the LocalSystem</param>
    ''' <param name="ReplaceField">If the field Exist it Will be Replace it by the new Value</param>
    Public Sub XDP_Add_ImageField(ByVal FieldName As String,
                               ByVal FormName As String,
                               ByVal ImageUrlOrAbsolutePath As String,
                               Optional ByVal ReplaceField As Boolean = False)
        ' Takes the image type from the end of the path and loads the bytes from the URL or file,
        ' so no ImageMIME argument is needed.
        Dim i, j, k As Integer
        Dim fieldname0, xBase64 As String
        Dim RepetableFieldNum As Integer
        Dim ImageMIME As ImageFieldMime
        Try
            xBase64 = ""
            ' XDP_FILE_IMAGE_MIME_TYPES falls back to JPG, so a path with an unrecognised ending
            ' such as ".tif" is still loaded and labelled "image/jpg".
            Select Case XDP_FILE_IMAGE_MIME_TYPES(ImageUrlOrAbsolutePath)
                Case ImageFieldMime.JPG
                    ImageMIME = ImageFieldMime.JPG
                    ' The image is fetched before the form is looked up, so a download happens
                    ' even when the form is missing. A failed load yields Nothing, and the field
                    ' is still stored without image data.
                    xBase64 = XDP_OpenImageToBase64String(ImageUrlOrAbsolutePath)

                Case ImageFieldMime.PNG
                    ImageMIME = ImageFieldMime.PNG
                    xBase64 = XDP_OpenImageToBase64String(ImageUrlOrAbsolutePath)

                Case ImageFieldMime.GIF
                    ImageMIME = ImageFieldMime.GIF
                    xBase64 = XDP_OpenImageToBase64String(ImageUrlOrAbsolutePath)

                Case ImageFieldMime.BMP
                    ImageMIME = ImageFieldMime.BMP
                    xBase64 = XDP_OpenImageToBase64String(ImageUrlOrAbsolutePath)

                Case ImageFieldMime.EMF
                    ImageMIME = ImageFieldMime.EMF
                    xBase64 = XDP_OpenImageToBase64String(ImageUrlOrAbsolutePath)

                Case Else
                    Exit Sub
            End Select

            k = 0
            j = 0

            RepetableFieldNum = 0

            ' Form lookup as in the other overloads.
            If Me._FDF.Count > 0 Then
                For j = 0 To (Me._FDF.Count - 1)
                    If Not String_IsNullOrEmpty(Me._FDF(j).FormName) Then
                        If FormName.ToLower = Me._FDF(j).FormName.ToLower Then
                            Me._CurFDFDoc = j
                            Exit For
                        End If
                    End If
                Next

            Else
                Exit Sub

            End If

            fieldname0 = FieldName

            Try
                ' Try get the FieldNum Is Repetable Field i.e. TextField[3]
                If FieldName.LastIndexOf("[") > 0 Then
                    i = FieldName.LastIndexOf("[") + 1
                    RepetableFieldNum = FieldName.Substring(i, FieldName.LastIndexOf("]") - i)
                End If

            Catch ex As Exception 'Don't Exist FieldNum
                RepetableFieldNum = 0
            End Try

            Try
                ' Try get the FieldNum Is Repetable Field i.e. TextField[3]
                If FieldName.LastIndexOf("[") > 0 Then
                    i = FieldName.LastIndexOf("[") + 1
                    FieldName = FieldName.Substring(0, FieldName.LastIndexOf("["))
                End If
            Catch ex As Exception
                FieldName = fieldname0
            End Try

            If Not String_IsNullOrEmpty(Me._FDF(j).FormName) Then
                If Me._FDF(j).struc_FDFFields.Count > 0 Then
                    Dim bProcessed As Boolean = False

                    If ReplaceField Then 'Replace the values of the form
                        If Me._FDF(j).struc_FDFFields.Count > 0 Then
                            If Me._FDF(j).struc_FDFFields.Count > 0 Then
                                For Each xField In Me._FDF(j).struc_FDFFields
                                    If Not String_IsNullOrEmpty(xField.FieldName) Then
                                        ' As in the Drawing.Image overload, a match also rewrites
                                        ' the stored name to the caller's casing.
                                        If FieldName.ToLower = xField.FieldName.ToLower AndAlso xField.FieldNum = RepetableFieldNum Then 'If the fieldname already exist
                                            'change for new values
                                            xField.FieldName = FieldName
                                            xField.ImageBase64 = xBase64
                                            xField.FieldEnabled = True
                                            xField.FieldNum = RepetableFieldNum
                                            xField.FieldType = FieldType.FldLiveCycleImage
                                            xField.FieldValue.Clear()
                                            xField.FieldValue.Add(Me.XDP_IMAGE_MIME_TYPES(ImageMIME))
                                            bProcessed = True
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' Without a replacement, the loaded image is appended as a new field labelled
                    ' with the type inferred from the path.
                    If bProcessed Then Exit Sub
                    Dim _FDFField0 As New FDFField
                    _FDFField0.FieldName = FieldName
                    _FDFField0.FieldNum = RepetableFieldNum
                    _FDFField0.FieldType = FieldType.FldLiveCycleImage
                    _FDFField0.FieldValue.Add(Me.XDP_IMAGE_MIME_TYPES(ImageMIME))
                    _FDFField0.FieldEnabled = True
                    _FDFField0.ImageBase64 = xBase64
                    Me._FDF(j).struc_FDFFields.Add(_FDFField0)

                ElseIf FieldName <> "" Then
                    Dim _FDFField0 As New FDFField
                    _FDFField0.FieldName = FieldName
                    _FDFField0.FieldNum = RepetableFieldNum
                    _FDFField0.FieldType = FieldType.FldLiveCycleImage
                    _FDFField0.FieldValue.Add(Me.XDP_IMAGE_MIME_TYPES(ImageMIME))
                    _FDFField0.FieldEnabled = True
                    _FDFField0.ImageBase64 = xBase64
                    Me._FDF(j).struc_FDFFields.Add(_FDFField0)

                End If

            End If

        Catch ex As Exception
            ' Load or lookup failures that throw are logged and not rethrown.
            Me._FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try

    End Sub
#End Region


#Region " Convert Image to and from Base64 "

    ''' <summary>
    ''' Open an Image Path or URl and return the Base64Encoded Image as Bytes, ready to insert into the FDF File
    ''' </summary>
    Public Function XDP_OpenImageToBuf(ByVal ImagePathOrUrl As String, Optional ByVal EncodeToBase64 As Boolean = True) As Byte()
        ' Any string that IsValidUrl accepts is downloaded with WebClient; anything else is
        ' treated as a local path. With EncodeToBase64, the Base64 text is turned into bytes with
        ' _defaultEncoding, so a 3-byte image becomes 4 characters, which is 4 bytes under a
        ' one-byte-per-character encoding.
        Try
            If IsValidUrl(ImagePathOrUrl) Then
                Dim wc As New WebClient
                Dim bytes() As Byte = wc.DownloadData(ImagePathOrUrl)

                If EncodeToBase64 Then
                    Return Me._defaultEncoding.GetBytes(Convert.ToBase64String(bytes))
                Else
                    Return bytes
                End If

            ElseIf File.Exists(ImagePathOrUrl) Then
                ' The whole file is read in a single Read call into a buffer sized from its
                ' length. A file over Integer.MaxValue bytes fails in CInt and ends in the Catch.
                Dim SourceFileStream As New FileStream(ImagePathOrUrl, FileMode.Open, FileAccess.Read)
                Dim FileBuffer(CInt(SourceFileStream.Length) - 1) As Byte
                SourceFileStream.Read(FileBuffer, 0, FileBuffer.Length)
                SourceFileStream.Close()

                If EncodeToBase64 Then
                    Return Me._defaultEncoding.GetBytes(Convert.ToBase64String(FileBuffer))
                Else
                    Return FileBuffer
                End If

            Else
                ' A string that is neither a valid URL nor an existing file returns Nothing, the
                ' same result as a failed download, so callers must test for Nothing.
                Return Nothing
            End If


        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Open an Image Path or URl and return the Base64Encoded Image as String
    ''' </summary>
    Public Function XDP_OpenImageToBase64String(ByVal ImagePathOrUrl As String) As String
        ' Uses the same URL-or-file lookup as XDP_OpenImageToBuf but returns the Base64 text
        ' directly. This is the value the path-based XDP_Add_ImageField stores.
        Try
            If IsValidUrl(ImagePathOrUrl) Then
                Dim wc As New WebClient
                Dim bytes() As Byte = wc.DownloadData(ImagePathOrUrl)
                Return Convert.ToBase64String(bytes)
            ElseIf File.Exists(ImagePathOrUrl) Then
                Dim SourceFileStream As New FileStream(ImagePathOrUrl, FileMode.Open, FileAccess.Read)
                ' The file is read in one call into a buffer sized from its length, and the stream
                ' is closed before encoding.
                Dim FileBuffer(CInt(SourceFileStream.Length) - 1) As Byte
                SourceFileStream.Read(FileBuffer, 0, FileBuffer.Length)
                SourceFileStream.Close()
                Return Convert.ToBase64String(FileBuffer)
            Else
                Return Nothing
            End If


        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Create the Base64String of the image
    ''' </summary>
    ''' <param name="Filebytes">Image as Buffer of bytes</param>
    Public Function ConvertToBase64String(ByVal Filebytes() As Byte) As String
        ' A Nothing array makes Convert.ToBase64String throw. Every 3 input bytes become 4
        ' characters, so 5 bytes give 8 characters ending in one '=' pad.
        Dim strBase64 As String = ""

        strBase64 = System.Convert.ToBase64String(Filebytes)
        Return strBase64

    End Function

    ''' <summary>
    ''' Create the Base64String of the image
    ''' </summary>
    ''' <param name="image">Image as a Imaging Class</param>
    Public Function ConvertToBase64String(ByVal image As System.Drawing.Image,
                                          ByVal newFormat As System.Drawing.Imaging.ImageFormat) As String

        Dim strBase64 As String = ""
        Dim data() As Byte
        ' The image is written to a memory stream in the requested format, the stream is rewound,
        ' and all of it is read back as the array to encode.
        Dim stream As IO.MemoryStream = New IO.MemoryStream

        image.Save(stream, newFormat)
        ' Save leaves the position at the end of the stream. Without the rewind, the Read below
        ' would copy nothing and the Base64 string would hold zeros.
        If stream.CanSeek Then stream.Position = 0
        ReDim data(CInt(stream.Length) - 1)
        stream.Read(data, 0, CInt(stream.Length))
        strBase64 = System.Convert.ToBase64String(data)
        Return strBase64

    End Function

    ''' <summary>
    ''' Create the Base64String of the image
    ''' </summary>
    ''' <param name="image">Image as a Imaging Class</param>
    Public Function ConvertToBase64String(ByVal image As System.Drawing.Image) As String

        Dim strBase64 As String = ""
        Dim data() As Byte
        Dim stream As IO.MemoryStream = New IO.MemoryStream

        ' RawFormat keeps the format the image was loaded from, so a PNG file is re-encoded as
        ' PNG. An image created in memory may have no encoder for its RawFormat, in which case
        ' Save throws to the caller.
        image.Save(stream, image.RawFormat)
        If stream.CanSeek Then stream.Position = 0

        ReDim data(CInt(stream.Length) - 1)
        stream.Read(data, 0, CInt(stream.Length))
        strBase64 = System.Convert.ToBase64String(data)
        Return strBase64

    End Function


    ''' <summary>
    ''' Returns the Base64 text as bytes in _defaultEncoding, the same form XDP_OpenImageToBuf
    ''' produces when asked to encode.
    ''' </summary>
    Public Function ConvertToBase64Byte(ByVal FileBytes() As Byte) As Byte()
        Dim Base64Bytes() As Byte
        Dim base64string As String = System.Convert.ToBase64String(FileBytes)
        Base64Bytes = Me._defaultEncoding.GetBytes(base64string)
        Return Base64Bytes

    End Function

    Public Function ConvertFromBase64ToString(ByVal strEncodedBase64 As String, ByVal ToEncoding As System.Text.Encoding) As String
        Dim Filebytes() As Byte
        Dim DecodedString As String


        ' Invalid Base64 text makes FromBase64String throw a FormatException, which is not caught
        ' here. The decoded bytes are then read as text in ToEncoding.
        Filebytes = Convert.FromBase64String(strEncodedBase64)
        DecodedString = ToEncoding.GetString(Filebytes)

        Return DecodedString

    End Function

    Public Function ConvertFromBase64ToByte(ByVal strEncodedBase64 As String, ByVal ToEncoding As System.Text.Encoding) As Byte()
        Dim EncodedBytes() As Byte
        Dim Filebytes() As Byte


        ' The decoded bytes are treated as UTF-8 text and re-encoded into ToEncoding. For example,
        ' decoded bytes C3 A9, which are é in UTF-8, become the single byte E9 for Latin-1. Binary
        ' data that is not valid UTF-8 is changed by this conversion.
        EncodedBytes = Convert.FromBase64String(strEncodedBase64)
        Filebytes = System.Text.Encoding.Convert(System.Text.Encoding.UTF8, ToEncoding, EncodedBytes)

        Return Filebytes

    End Function

#End Region

End Class
