Option Strict Off
Option Explicit On
Imports System
Imports System.IO
Imports System.Text
Imports System.IO.Ports
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.Schema
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml

Partial Public Class FDFDoc_Class
    Implements IDisposable

    Private _removeUsageRights As Boolean
    Private _preserveUsageRights As Boolean

    ''' <summary>
    ''' Takes a PDF form that has fields and flattens it and returns the flattened PDf form as a MemoryStream
    ''' </summary>
    ''' <param name="PDFForm">Provide a path to a PDF formfile.</param>
    ''' <param name="ExcludedFields">option array of fields that will not be flattened from the formfile</param>
    ''' <param name="Flatten">Set this parameter to False, if you want to keep the form fields after the PDF is stamped</param>
    Public Function PDFFlatten2Stream(ByVal PDFForm As String, ByVal ExcludedFields As String(), Optional Flatten As Boolean = True, Optional ownerPassword As String = "") As IO.Stream
        ' An empty path returns Nothing before any reader is opened.
        If PDFForm.Length = 0 Then Return Nothing
        ' The reader is opened before the Try, so a bad path or password throws to the caller
        ' instead of being recorded in FDFErrors.
        Dim pdfReader As PdfReader
        If String_IsNullOrEmpty(ownerPassword) Then
            pdfReader = New PdfReader(PDFForm) 'create a reader that points to our main document
        Else
            ' The owner password is turned into bytes with _defaultEncoding, so a non-ASCII
            ' password only opens the file if that encoding gives the same bytes the PDF was
            ' protected with.
            pdfReader = New PdfReader(PDFForm, _defaultEncoding.GetBytes(ownerPassword))
        End If
        Dim stream As New System.IO.MemoryStream
        Try
            ' Usage rights are removed whenever Flatten is True or RemoveUsageRights is set. They
            ' stay in the output only when both are False.
            If (pdfReader IsNot Nothing AndAlso (RemoveUsageRights Or Flatten)) Then pdfReader.RemoveUsageRights()
            Dim pdfStamper As New PdfStamper(pdfReader, stream) ' create the stamper
            Dim strName As String
            If ExcludedFields IsNot Nothing Then
                For Each strName In pdfStamper.AcroFields.Fields.Keys
                    ' PartialFormFlattening names the fields to flatten, so every field that
                    ' ExcludedFields does not name is passed to it.
                    If Not ExcludedFields.Contains(strName) Then
                        pdfStamper.PartialFormFlattening(strName)
                    End If
                Next
            End If
            pdfStamper.FormFlattening = Flatten
            ' Without this, closing the stamper would also close the MemoryStream and the caller
            ' would get back a closed stream.
            pdfStamper.Writer.CloseStream = False
            pdfStamper.Close()
            If stream IsNot Nothing Then
                ' Rewound so the caller reads the PDF from the start.
                stream.Position = 0
                Return stream
            End If
            Return Nothing
        Catch ex As Exception
            FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns one or more fields from an XDP or all of the Fields, depending on the FormName and the FieldNames provided
    ''' </summary>
    ''' <param name="FormName">Provide a FormName if you want to get a field, but keep in mind that you are getting the top most form.</param>
    ''' <param name="FieldNames">Provide one or more fieldnames that you want the values from, delimited by a semicolon (;). Set this to an empty string ("") to get all fields.</param>
    Public Function XDPGetFields(Optional ByVal FormName As String = "", Optional ByVal FieldNames As String = "") As FDFField()
        Dim c As Int32 = 0
        Dim FFieldsWritten As Boolean = False
        ' xfields starts empty, so when nothing matches the result is an empty array.
        Dim xfields(-1) As FDFField
        Try
            ' Appending "" turns Nothing into an empty string, so Nothing and "" both select the
            ' all-fields branches.
            If String_IsNullOrEmpty(FieldNames + "") Then
                If Not String_IsNullOrEmpty(FormName) Then
                    Dim i As Int32
                    For i = 0 To _FDF.Count - 1
                        If _FDF(i).struc_FDFFields.Count > 0 Then
                            For Each f In _FDF(i).struc_FDFFields
                                If Not (String_IsNullOrEmpty(f.FieldName)) Then
                                    ' In this branch FormName is compared ignoring case, unlike
                                    ' the field-name lookup below.
                                    If _FDF(i).FormName.ToLower = FormName.ToLower Then
                                        ReDim Preserve xfields(c)
                                        xfields(c) = f
                                        c = c + 1
                                    End If

                                End If
                            Next
                        End If
                    Next
                    Return xfields
                Else
                    Dim i As Int32
                    For i = 0 To _FDF.Count - 1
                        If _FDF(i).struc_FDFFields.Count > 0 Then
                            For Each f In _FDF(i).struc_FDFFields
                                If Not (String_IsNullOrEmpty(f.FieldName)) Then
                                    ReDim Preserve xfields(c)
                                    xfields(c) = f
                                    c = c + 1
                                End If
                            Next
                        End If
                    Next
                    Return xfields
                End If
            Else

                Dim arraytest() As String = FieldNames.Split(";"c)
                Dim sEachToken As String
                Dim i As Int32
                c = 0
                ' Results are grouped by token, then by form order. A field named by two tokens,
                ' for example "a;A", appears twice.
                For Each sEachToken In arraytest
                    For i = 0 To _FDF.Count - 1
                        If _FDF(i).struc_FDFFields.Count > 0 Then
                            For Each f In _FDF(i).struc_FDFFields
                                If Not (String_IsNullOrEmpty(f.FieldName)) Then
                                    ' Field names match ignoring case, but FormName must match
                                    ' exactly, case included. An empty FormName matches only forms
                                    ' whose name is empty or Nothing, since VB compares "" and
                                    ' Nothing as equal here.
                                    If sEachToken.ToLower = f.FieldName.ToLower And FormName = _FDF(i).FormName Then
                                        ReDim Preserve xfields(c)
                                        xfields(c) = f
                                        c = c + 1
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next
                Return xfields
            End If
        Catch ex As Exception
            FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            ' On error the fields collected so far are returned, and the failure is only recorded
            ' in FDFErrors.
            Return xfields
        End Try
    End Function

    ''' <summary>
    ''' Returns the forms whose names appear in FormNames, ignoring case, or every form when
    ''' FormNames is Nothing.
    ''' </summary>
    Public Function XDPGetForms(Optional ByVal FormNames() As String = Nothing) As FDFDoc()
        Dim c As Int32 = 0
        Dim FFormsWritten As Boolean = False
        Dim XForms As New List(Of FDFDoc)
        Try
            If Not (FormNames Is Nothing) Then
                Dim I As Int32
                For I = 0 To _FDF.Count - 1
                    Dim FormName As String
                    ' A form matching two entries, for example "A" and "a", is added once for
                    ' each. Forms without fields are never returned here, although the Nothing
                    ' branch returns them. A Nothing entry throws on ToLower, and the forms found
                    ' so far are returned.
                    For Each FormName In FormNames
                        If _FDF(I).struc_FDFFields.Count > 0 Then
                            If _FDF(I).FormName.ToLower = FormName.ToLower Then
                                XForms.Add(_FDF(I))
                                c = c + 1
                            End If
                        End If
                    Next
                Next
                Return XForms.ToArray
            Else
                Dim I As Int32
                For I = 0 To _FDF.Count - 1
                    XForms.Add(_FDF(I))
                    c = c + 1
                Next
                Return XForms.ToArray
            End If
        Catch ex As Exception
            FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return XForms.ToArray
        End Try
    End Function


    ''' <summary>
    ''' Returns the run of forms whose FormLevel starts with FormLevel, ignoring case, leaving out
    ''' forms already written to XDP.
    ''' </summary>
    Public Function XDPGetAllForms_FormLevel(ByVal FormLevel As String) As FDFDoc()
        Dim c As Int32 = 0
        Dim FFormsWritten As Boolean = False
        Dim XForms As New List(Of FDFDoc)
        Try
            ' A FormLevel that is Nothing or empty returns every form, including those already
            ' written.
            If FormLevel IsNot Nothing And Not (String.IsNullOrEmpty(FormLevel + "")) Then
                Dim I As Int32
                For I = 0 To _FDF.Count - 1
                    If Not (_FDF(I).FormLevel Is Nothing) Then
                        ' This is a plain text prefix match, so "form1" matches "form10" as well
                        ' as "form1.sub".
                        If _FDF(I).FormLevel.ToLower.StartsWith(FormLevel.ToLower) Then
                            ' Forms already written to XDP are skipped, but they do not end the
                            ' run of matches.
                            If _FDF(I).WrittenXDP = False Then
                                XForms.Add(_FDF(I))
                                c = c + 1
                            End If
                        Else
                            ' The forms under one level must sit next to each other in _FDF,
                            ' because the scan stops at the first non-matching form after a match.
                            ' Forms with no FormLevel neither match nor stop the scan.
                            If XForms.Count > 0 Then Exit For
                        End If
                    End If
                Next
                Return XForms.ToArray
            Else
                Dim I As Int32
                For I = 0 To _FDF.Count - 1
                    XForms.Add(_FDF(I))
                    c = c + 1
                Next
                Return XForms.ToArray
            End If
        Catch ex As Exception
            FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return XForms.ToArray
        End Try
    End Function


    ''' <summary>
    ''' Returns forms by FormLevel path. When no path contains FormXMLPath, it returns the first
    ''' form with that name instead. An empty path returns all forms.
    ''' </summary>
    Public Function XDPGetForm(ByVal FormXMLPath As String, Optional ByVal Include_Subforms As Boolean = False) As FDFDoc()
        Dim c As Int32 = 0
        Dim FFormWritten As Boolean = False
        Dim XForms As New List(Of FDFDoc)
        Try
            If String_IsNullOrEmpty(FormXMLPath) = False Then
                For Each FormDoc In _FDF
                    Try
                        ' Contains finds the path anywhere in FormLevel, not only at the start. An
                        ' exact match is always taken; other matches are taken only with
                        ' Include_Subforms.
                        If FormDoc.FormLevel.ToLower.Contains(FormXMLPath.ToLower) Then
                            If FormDoc.FormLevel.ToLower = FormXMLPath.ToLower Then
                                XForms.Add(FormDoc)
                                c = c + 1
                            Else
                                If Include_Subforms Then
                                    XForms.Add(FormDoc)
                                    c = c + 1
                                End If
                            End If
                        Else
                            ' Matching by FormName is used only while nothing has been collected,
                            ' and the loop stops at the first such form, so later level matches
                            ' are not added.
                            If FormDoc.FormName.ToLower = FormXMLPath.ToLower And XForms.Count = 0 Then
                                XForms.Add(FormDoc)
                                c = c + 1
                                Exit For
                            End If
                        End If
                    Catch ex As Exception
                        ' A form whose FormLevel is Nothing throws above and is matched here on
                        ' FormName alone, without the empty-result check. A form whose FormName is
                        ' also Nothing is skipped.
                        Try
                            If FormDoc.FormName.ToLower = FormXMLPath.ToLower Then
                                XForms.Add(FormDoc)
                                c = c + 1
                                Err.Clear()
                                Exit For
                            End If
                        Catch
                            Err.Clear()
                        End Try
                        Err.Clear()
                    End Try
                Next
                Return XForms.ToArray
            Else
                Dim I As Int32
                For I = 0 To _FDF.Count - 1
                    XForms.Add(_FDF(I))
                    c = c + 1
                Next
                Return XForms.ToArray
            End If
        Catch ex As Exception
            FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return XForms.ToArray
        End Try
    End Function


    ''' <summary>
    ''' Downloads the file into a MemoryStream rewound to position 0, using the current Windows
    ''' identity's credentials.
    ''' </summary>
    Public Function Download_RestrictedFile(PDF_URL As String) As Stream
        Dim myCredentialCache As New CredentialCache
        Dim stream As New IO.MemoryStream
        Try
            Dim client As WebClient = New WebClient()
            client.Credentials = CredentialCache.DefaultNetworkCredentials
            client.UseDefaultCredentials = True
            Dim myBuffer As Byte() = client.DownloadData(PDF_URL)
            stream.Write(myBuffer, 0, myBuffer.Length)
            stream.Position = 0
            Return stream
        Catch ex As Exception
            ' The original exception is kept as InnerException. The thrown type is always
            ' Exception, so callers looking for a WebException must check InnerException.
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Same download, authenticating with the given user name and password.
    ''' </summary>
    Public Function Download_RestrictedFile(ByVal PDF_URL As String, ByVal Username As String, ByVal Password As String) As Stream
        Dim myCredentialCache As New CredentialCache
        Dim stream As New IO.MemoryStream
        Try
            Dim client As WebClient = New WebClient()
            Dim networkCredential As New Net.NetworkCredential(Username, Password)
            client.UseDefaultCredentials = False
            client.Credentials = networkCredential
            Dim myBuffer As Byte() = client.DownloadData(PDF_URL)
            stream.Write(myBuffer, 0, myBuffer.Length)
            stream.Position = 0
            Return stream
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function
    ''' <summary>
    ''' Same download, authenticating with user name, password and domain.
    ''' </summary>
    Public Function Download_RestrictedFile(ByVal PDF_URL As String, ByVal Username As String, ByVal Password As String, ByVal Domain As String) As IO.Stream
        Dim myCredentialCache As New CredentialCache
        Dim stream As New IO.MemoryStream
        Try
            Dim client As WebClient = New WebClient()
            Dim networkCredential As New Net.NetworkCredential(Username, Password, Domain)
            ' UseDefaultCredentials is set before Credentials because setting it to False on a
            ' WebClient clears Credentials. In this order the domain credential is kept.
            client.UseDefaultCredentials = False
            client.Credentials = networkCredential
            Dim myBuffer As Byte() = client.DownloadData(PDF_URL)
            stream.Write(myBuffer, 0, myBuffer.Length)
            stream.Position = 0
            Return stream
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns a decrypted string.
    ''' </summary>
    ''' <param name="EncryptedFilePath">The file path of the encrypted file</param>
    ''' <param name="EncryptionKey">The string that was used as encryption key.</param>
    ''' <param name="EncryptionProvider">The EncryptionProvider that will be used.</param>
    ''' <returns>string</returns>
    Public Function FDFDecryptData2String(ByVal EncryptedFilePath As String, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As String
        Dim sym As New Encryption.Symmetric(EncryptionProvider, True)
        Dim enc2 As Encryption.Data
        Dim sr As StreamReader = Nothing
        sym.Key = New Encryption.Data(EncryptionKey)
        Try
            sr = New System.IO.StreamReader(EncryptedFilePath)
            ' The StreamReader only opens the file. Decryption reads raw bytes from BaseStream, so
            ' no text decoding is applied.
            enc2 = sym.Decrypt(sr.BaseStream)
        Finally
            ' Decryption errors reach the caller, and this Finally still releases the file.
            If sr IsNot Nothing Then sr.Close()
        End Try
        Return enc2.ToString

    End Function

    ''' <summary>
    ''' Returns a decrypted string.
    ''' </summary>
    ''' <param name="EncryptedFile">A byte-array of the encrypted file.</param>
    ''' <param name="EncryptionKey">The string that was used as encryption key.</param>
    ''' <param name="EncryptionProvider">The EncryptionProvider that will be used.</param>
    ''' <returns>string</returns>
    Public Function FDFDecryptData2String(ByVal EncryptedFile() As Byte, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As String
        Dim sym As New Encryption.Symmetric(EncryptionProvider, True)

        Dim enc2 As Encryption.Data
        Dim sr As MemoryStream = Nothing

        sym.Key = New Encryption.Data(EncryptionKey)
        Try
            sr = New System.IO.MemoryStream(EncryptedFile)
            enc2 = sym.Decrypt(sr)
        Finally
            If sr IsNot Nothing Then sr.Close()
        End Try
        Return enc2.ToString

    End Function
    ''' <summary>
    ''' Returns a decrypted string.
    ''' </summary>
    ''' <param name="EncryptedFile">A stream of the encrypted file.</param>
    ''' <param name="EncryptionKey">The string that was used as encryption key.</param>
    ''' <param name="EncryptionProvider">The EncryptionProvider that will be used.</param>
    ''' <returns>string</returns>
    Public Function FDFDecryptData2String(ByVal EncryptedFile As IO.Stream, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As String
        Dim sym As New Encryption.Symmetric(EncryptionProvider, True)
        Dim enc2 As Encryption.Data
        Dim sr As StreamReader = Nothing
        sym.Key = New Encryption.Data(EncryptionKey)
        Try
            sr = New System.IO.StreamReader(EncryptedFile)
            enc2 = sym.Decrypt(sr.BaseStream)
        Finally
            ' Closing the StreamReader also closes the underlying stream, so the caller's
            ' EncryptedFile is closed after this call and cannot be read again.
            If sr IsNot Nothing Then sr.Close()
        End Try
        Return enc2.ToString

    End Function


    ''' <summary>
    ''' Returns a decrypted data as a byte-array.
    ''' </summary>
    ''' <param name="EncryptedFilePath">The file path of the encrypted file</param>
    ''' <param name="EncryptionKey">The string that was used as encryption key.</param>
    ''' <param name="EncryptionProvider">The EncryptionProvider that will be used.</param>
    ''' <returns>Byte array.</returns>
    Public Function FDFDecryptData2Bytes(ByVal EncryptedFilePath As String, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As Byte()
        Dim sym As New Encryption.Symmetric(EncryptionProvider, True)
        Dim enc2 As Encryption.Data
        Dim sr As StreamReader = Nothing
        sym.Key = New Encryption.Data(EncryptionKey)
        Try
            sr = New System.IO.StreamReader(EncryptedFilePath)
            enc2 = sym.Decrypt(sr.BaseStream)
        Finally
            If sr IsNot Nothing Then sr.Close()
        End Try
        Return enc2.Bytes

    End Function

    ''' <summary>
    ''' Returns a decrypted data as a byte-array.
    ''' </summary>
    ''' <param name="EncryptedFile">A byte-array of the encrypted file.</param>
    ''' <param name="EncryptionKey">The string that was used as encryption key.</param>
    ''' <param name="EncryptionProvider">The EncryptionProvider that will be used.</param>
    ''' <returns>Byte array.</returns>
    Public Function FDFDecryptData2Bytes(ByVal EncryptedFile() As Byte, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As Byte()
        Dim sym As New Encryption.Symmetric(EncryptionProvider, True)

        Dim enc2 As Encryption.Data
        Dim sr As MemoryStream = Nothing

        sym.Key = New Encryption.Data(EncryptionKey)
        Try
            sr = New System.IO.MemoryStream(EncryptedFile)
            enc2 = sym.Decrypt(sr)
        Finally
            If sr IsNot Nothing Then sr.Close()
        End Try
        Return enc2.Bytes

    End Function


    ''' <summary>
    ''' Decrypts the data from a file and stores it as a file in a specified file path.
    ''' </summary>
    ''' <param name="FilePath">The file path that will be used to store the decrypted file.</param>
    ''' <param name="EncryptedFile">A stream of the encrypted file.</param>
    ''' <param name="EncryptionKey">The Encryption key that will be used to decrypt the data.</param>
    ''' <param name="EncryptionProvider">The Encryptionprovider to use while decrypting.</param>
    Public Function FDFDecryptData2File(ByVal FilePath As String, ByVal EncryptedFile As IO.Stream, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As Boolean
        Dim sym As New Encryption.Symmetric(EncryptionProvider, True)
        Dim enc2 As Encryption.Data
        Dim sr As StreamReader = Nothing
        sym.Key = New Encryption.Data(EncryptionKey)
        Try
            sr = New System.IO.StreamReader(EncryptedFile)
            enc2 = sym.Decrypt(sr.BaseStream)
        Finally
            If sr IsNot Nothing Then sr.Close()
        End Try

        ' The output file is opened only after decryption has succeeded, so a failed decrypt
        ' leaves any existing file at FilePath untouched. Otherwise FileMode.Create replaces it.
        Dim fs1 As New FileStream(FilePath, FileMode.Create)
        Try
            fs1.Write(enc2.Bytes, 0, enc2.Bytes.Length)
        Catch ex As Exception
            fs1.Close()
            ' A write failure returns False. The Finally then closes the stream a second time,
            ' which FileStream allows.
            Return False
        Finally
            fs1.Close()
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Decrypts the data from a file and stores it as a file in a specified file path.
    ''' </summary>
    ''' <param name="FilePath">The file path that will be used to store the decrypted file.</param>
    ''' <param name="EncryptedFilePath">The file path of the encrypted file.</param>
    ''' <param name="EncryptionKey">The Encryption key that will be used to decrypt the data.</param>
    ''' <param name="EncryptionProvider">The Encryptionprovider to use while decrypting.</param>
    Public Function FDFDecryptData2File(ByVal FilePath As String, ByVal EncryptedFilePath As String, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As Boolean
        Dim sym As New Encryption.Symmetric(EncryptionProvider, True)
        Dim enc2 As Encryption.Data
        Dim sr As StreamReader = Nothing
        sym.Key = New Encryption.Data(EncryptionKey)
        Try
            sr = New System.IO.StreamReader(EncryptedFilePath)
            enc2 = sym.Decrypt(sr.BaseStream)
        Finally
            If sr IsNot Nothing Then sr.Close()
        End Try

        Dim fs1 As New FileStream(FilePath, FileMode.Create)
        Try
            fs1.Write(enc2.Bytes, 0, enc2.Bytes.Length)
        Catch ex As Exception
            fs1.Close()
            Return False
        Finally
            fs1.Close()
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Decrypts the data from a file and stores it as a file in a specified file path.
    ''' </summary>
    ''' <param name="FilePath">The file path that will be used to store the decrypted file.</param>
    ''' <param name="EncryptedFile">A byte-array of the encrypted file.</param>
    ''' <param name="EncryptionKey">The Encryption key that will be used to decrypt the data.</param>
    ''' <param name="EncryptionProvider">The Encryptionprovider to use while decrypting.</param>
    Public Function FDFDecryptData2File(ByVal FilePath As String, ByVal EncryptedFile() As Byte, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As Boolean
        Dim sym As New Encryption.Symmetric(EncryptionProvider, True)

        Dim enc2 As Encryption.Data
        Dim sr As MemoryStream = Nothing

        sym.Key = New Encryption.Data(EncryptionKey)
        Try
            sr = New System.IO.MemoryStream(EncryptedFile)
            enc2 = sym.Decrypt(sr)
        Finally
            If sr IsNot Nothing Then sr.Close()
        End Try

        Dim fs1 As New FileStream(FilePath, FileMode.Create)
        Try
            fs1.Write(enc2.Bytes, 0, enc2.Bytes.Length)
        Catch ex As Exception
            fs1.Close()
            Return False
        Finally
            fs1.Close()
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns a decrypted data as a byte-array.
    ''' </summary>
    ''' <param name="EncryptedFile">A stream of the encrypted file.</param>
    ''' <param name="EncryptionKey">The string that was used as encryption key.</param>
    ''' <param name="EncryptionProvider">The EncryptionProvider that will be used.</param>
    ''' <returns>Byte array.</returns>
    Public Function FDFDecryptData2Bytes(ByVal EncryptedFile As IO.Stream, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As Byte()
        Dim sym As New Encryption.Symmetric(EncryptionProvider, True)
        Dim enc2 As Encryption.Data
        Dim sr As StreamReader = Nothing
        sym.Key = New Encryption.Data(EncryptionKey)
        Try
            sr = New System.IO.StreamReader(EncryptedFile)
            enc2 = sym.Decrypt(sr.BaseStream)
        Finally
            If sr IsNot Nothing Then sr.Close()
        End Try
        Return enc2.Bytes

    End Function

    ''' <summary>
    ''' Returns the FDF in an encrypted AES string format
    ''' </summary>
    ''' <param name="FileType">A value of FDFType based upon what kind of FDF file you want (FDF, XDP, XML, etc)</param>
    ''' <param name="EncryptionKey">A random string that will be used as the encryption key</param>
    ''' <param name="EncryptionProvider">An Encryption provider that will be used to encrypt the data.</param>
    ''' <returns>String.</returns>
    Public Function FDFEncryptData2String(ByVal FileType As FDFType, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As String
        Dim asym As New Encryption.Asymmetric
        Dim sym As New Encryption.Symmetric(EncryptionProvider, True)
        sym.Key = New Encryption.Data(EncryptionKey)
        Dim encdata As New Encryption.Data
        encdata = sym.Encrypt(FDFSavetoStream(FileType, True))
        Return encdata.ToString
    End Function
    ''' <summary>
    ''' Returns the FDF in an encrypted AES byte format
    ''' </summary>
    ''' <param name="FileType">A value of FDFType based upon what kind of FDF file you want (FDF, XDP, XML, etc)</param>
    ''' <param name="EncryptionKey">A random string that will be used as the encryption key</param>
    ''' <param name="EncryptionProvider">An Encryption provider that will be used to encrypt the data.</param>
    ''' <returns>Byte.</returns>
    Public Function FDFEncryptData2Byte(ByVal FileType As FDFType, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As Byte()
        Dim asym As New Encryption.Asymmetric
        Dim sym As New Encryption.Symmetric(EncryptionProvider, True)
        sym.Key = New Encryption.Data(EncryptionKey)
        Dim encdata As New Encryption.Data
        encdata = sym.Encrypt(FDFSavetoStream(FileType, True))
        Return encdata.Bytes
    End Function

    ''' <summary>
    ''' Encrypts the data and stores it as a file in a specified file path.
    ''' </summary>
    ''' <param name="FilePath">The file path that will be used to store the encrypted file.</param>
    ''' <param name="FileType">A value of FDFType based upon what kind of FDF file you want (FDF, XDP, XML, etc).</param>
    ''' <param name="EncryptionKey">A random string that will be used as the encryption key</param>
    ''' <param name="EncryptionProvider">An Encryption provider that will be used to encrypt the data.</param>
    ''' <returns>Boolean.</returns>
    Public Function FDFEncryptData2File(ByVal FilePath As String, ByVal FileType As FDFType, ByVal EncryptionKey As String, Optional ByVal EncryptionProvider As Encryption.Symmetric.Provider = Encryption.Symmetric.Provider.Rijndael) As Boolean
        Dim asym As New Encryption.Asymmetric
        Dim sym As New Encryption.Symmetric(EncryptionProvider, True)
        sym.Key = New Encryption.Data(EncryptionKey)
        Dim encdata As New Encryption.Data
        encdata = sym.Encrypt(FDFSavetoStream(FileType, True))
        ' The output file is opened only after encryption has succeeded, so a failed encrypt
        ' leaves any existing file at FilePath untouched.
        Dim fs1 As New FileStream(FilePath, FileMode.Create)
        Try
            fs1.Write(encdata.Bytes, 0, encdata.Bytes.Length)
        Catch ex As Exception
            fs1.Close()
            Return False
        Finally
            fs1.Close()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Stores a byte-array to a file in a specified file path.
    ''' </summary>
    ''' <param name="FilePath">The file path that will be used to store the file.</param>
    ''' <param name="FileBytes">A byte array of the file that will be stored.</param>
    Public Sub SaveBytesToFile(ByVal FilePath As String, ByVal FileBytes() As Byte)
        ' FileMode.Create replaces any existing file at FilePath.
        Dim fs1 As New FileStream(FilePath, FileMode.Create)
        Try
            fs1.Write(FileBytes, 0, FileBytes.Length)
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcFileSysErr, ex)
            fs1.Close()
        Finally
            fs1.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Returns the contents of a file as a byte-array.
    ''' </summary>
    ''' <param name="FilePath">The file path to the file.</param>
    ''' <returns>Byte array.</returns>
    Public Function ReadFileToBytes(ByVal FilePath As String) As Byte()
        Dim buffer() As Byte
        ' FileMode.Open throws before the Try when the file is missing. The file is opened for
        ' reading only, so read-only files and files others hold open for reading can be read.
        Dim fs1 As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
        ' A 0-byte file gives ReDim buffer(-1), an empty array. A file over Int32.MaxValue bytes
        ' makes CInt throw OverflowException.
        ReDim buffer(CInt(fs1.Length()) - 1)
        Try
            fs1.Read(buffer, 0, fs1.Length())
        Catch ex As Exception
            fs1.Close()
            Return buffer
        Finally
            fs1.Close()
        End Try

        Return buffer
    End Function
    ''' <summary>
    ''' Returns the contents of a filestream as a byte-array.
    ''' </summary>
    ''' <param name="fs">A filestream</param>
    ''' <returns>Byte array.</returns>
    Public Function ReadStreamToBytes(ByVal fs As IO.Stream) As Byte()
        Dim buffer() As Byte
        ' The stream must support Length and is read from its current Position, so set Position to
        ' 0 first or the end of the buffer stays zero. The stream is always closed afterwards.
        ReDim buffer(CInt(fs.Length()) - 1)
        Try

            fs.Read(buffer, 0, fs.Length())
        Catch ex As Exception
            fs.Close()
            Return buffer
        Finally
            fs.Close()
        End Try

        Return buffer
    End Function

    ''' <summary>
    ''' Determines if the flattening should not despect the Usage-Rights. Default is set to false.
    ''' </summary>
    Public Property RemoveUsageRights() As Boolean
        Get
            Return _removeUsageRights
        End Get
        Set(ByVal value As Boolean)
            _removeUsageRights = value
        End Set
    End Property

    ''' <summary>
    ''' When set to true, the Usage Rights will be kept when set with the RemoveUsageRights property set to False.
    ''' </summary>
    Public Property PreserveUsageRights() As Boolean
        Get
            Return _preserveUsageRights
        End Get
        Set(ByVal value As Boolean)
            _preserveUsageRights = value
        End Set
    End Property

    ''' <summary>
    ''' Changes the reader in place and returns the same instance. Any failure is ignored and the
    ''' reader is returned as it is.
    ''' </summary>
    Private Function RemoveUsageRights_Reader(ByVal reader As PdfReader) As PdfReader
        Try
            If (reader IsNot Nothing) Then reader.RemoveUsageRights()

        Catch ex As Exception

        End Try
        Return reader
    End Function


    ''' <summary>
    ''' Takes a local path or URL and returns the PDF bytes with usage rights removed. Returns
    ''' Nothing when both stamping attempts fail.
    ''' </summary>
    Public Function RemoveUsageRights_PDF(ByVal PDFFile As String) As Byte()
        Dim PDFBytes() As Byte = Nothing
        Try
            ' A PDF without usage rights is returned as its raw bytes, read from disk or
            ' downloaded, without re-stamping. A missing local file leaves PDFBytes as Nothing and
            ' falls through to the stamping path.
            If Not HasUsageRights_PDF(PDFFile) Then
                If Not IsValidUrl(PDFFile) Then
                    If System.IO.File.Exists(PDFFile) Then
                        PDFBytes = System.IO.File.ReadAllBytes(PDFFile)
                    End If
                Else
                    Dim WC As New System.Net.WebClient()
                    PDFBytes = WC.DownloadData(PDFFile)
                    WC.Dispose()
                End If
            End If
            If PDFBytes IsNot Nothing Then
                Return PDFBytes
            End If
            Dim pdfr1 As iTextSharp.text.pdf.PdfReader = New iTextSharp.text.pdf.PdfReader(PDFFile)
            If pdfr1 IsNot Nothing Then pdfr1.RemoveUsageRights()
            Dim pdfstream As New IO.MemoryStream
            Dim ps As New PdfStamper(pdfr1, pdfstream)
            ps.Writer.CloseStream = False
            ps.Close()
            ' ToArray returns only the pdfstream.Length bytes written, not the spare capacity.
            Return pdfstream.ToArray()
        Catch ex As Exception
            ' If removing the rights fails, the PDF is re-stamped with its rights left in. A
            ' second failure returns Nothing.
            Try
                Dim pdfr1 As iTextSharp.text.pdf.PdfReader = New iTextSharp.text.pdf.PdfReader(PDFFile)

                Dim pdfstream As New IO.MemoryStream
                Dim ps As New PdfStamper(pdfr1, pdfstream)
                ps.Writer.CloseStream = False
                ps.Close()
                Return pdfstream.ToArray()
            Catch exc As Exception

            End Try

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The caller's own array is returned, not a copy, both when there are no usage rights and on
    ''' any error.
    ''' </summary>
    Public Function RemoveUsageRights_PDF(ByVal PDFFile() As Byte) As Byte()
        Dim pdf2flatten() As Byte = PDFFile
        Try
            If Not HasUsageRights_PDF(PDFFile) Then
                Return pdf2flatten
            End If
            Dim pdfr1 As iTextSharp.text.pdf.PdfReader = New iTextSharp.text.pdf.PdfReader(PDFFile)
            If pdfr1 IsNot Nothing Then pdfr1.RemoveUsageRights()
            Dim pdfstream As New IO.MemoryStream
            Dim ps As New PdfStamper(pdfr1, pdfstream)
            ps.Writer.CloseStream = False
            ps.Close()
            Return pdfstream.ToArray()
        Catch ex As Exception
            Return pdf2flatten
        End Try
    End Function

End Class
