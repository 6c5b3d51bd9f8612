Imports System.IO
Imports System.Collections
Imports System.Text
Imports System.Xml
Imports iTextSharp.text.pdf
Imports iTextSharp.text

Partial Public Class FDFDoc_Class : Implements IDisposable

#Region "PDFMergeXDP2Buf - Already PDF Properties"


	''' <summary>
	''' Merge XDP with PDF. UsageRights will always be removed from output PDF. Use String_IsNullOrEmpty(Me.FDFGetFile) = false, USEs object or PDFFormPath contains actual original PDF form file
	''' </summary>
	''' <param name="Flatten">If True then form fields will be flattened on output</param>
	''' <param name="PDFForm">Pdf form</param>
	Public Function PDFMergeXDP2Buf(ByVal OpenPassword As String, ByVal ModificationPassword As String, ByVal Permissions As Integer, ByVal PDFForm As Stream,
	  Optional ByVal Flatten As Boolean = False, Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS, Optional ByVal ownerPassword As String = "") As Byte()
		' PdfReader reads from the current position, so a reused stream is rewound first. A
		' non-seekable stream must already be at its start.
		If PDFForm.CanSeek Then PDFForm.Position = 0
		Dim pdfReader As iTextSharp.text.pdf.PdfReader
		If String_IsNullOrEmpty(ownerPassword) Then
			pdfReader = New iTextSharp.text.pdf.PdfReader(PDFForm)
		Else
			' The owner password is turned into bytes with _defaultEncoding, so the same password
			' text can yield different bytes if that encoding changes.
			pdfReader = New iTextSharp.text.pdf.PdfReader(PDFForm, _defaultEncoding.GetBytes(ownerPassword))
		End If
		Dim outStream As New MemoryStream
		Dim outV() As Byte
		Try
			If pdfReader IsNot Nothing AndAlso RemoveUsageRights Then
				pdfReader.RemoveUsageRights()
			End If

			' This runs whatever PreserveUsageRights says, so a source form that carries usage
			' rights always loses them on this path.
			If Me.HasUsageRights_PDF(PDFForm) Then pdfReader.RemoveUsageRights()

			Dim pdfStamper As iTextSharp.text.pdf.PdfStamper
			If (PreserveUsageRights And Not Flatten) Then
				pdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfReader, outStream)
				Flatten = False
			Else
				pdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfReader, outStream)
			End If

			' The merged data always come from this instance's own content, serialized as XDP.
			' When no data element can be found, the method returns Nothing without recording an
			' error.
			Dim xfaDataElement As XmlElement = Me.getXFADataElement(Me.FDFSavetoStr(FDFType.XDP, False))
			If xfaDataElement Is Nothing Then Return Nothing

			' Encryption is applied when Close writes the file, so this must stay before Close.
			' Permissions is passed through unchanged as iTextSharp permission flags, and the
			' passwords are used as given.
			pdfStamper.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)
			Try
				' A form with AcroFields gets the data through AcroFields.MergeXfaData. A form
				' without them is treated as pure XFA, and its XFA packet is replaced via SetXfa.
				If pdfStamper.AcroFields.Fields.Count > 0 Then
					With pdfStamper.AcroFields
						' Must come before MergeXfaData so the field appearances are built for the
						' flatten setting that Close will use.
						.IsGoingTobeFlattened(Flatten)
						.MergeXfaData(xfaDataElement)
					End With
				Else
					Dim xfaForm As New iTextSharp.text.pdf.XfaForm(pdfStamper.Reader)
					If (xfaForm.XfaPresent) Then
						If xfaForm IsNot Nothing Then
							xfaForm.Changed = True
							xfaForm.SetXfa(iTextSharp.text.pdf.XfaForm.SerializeDoc(xfaDataElement), pdfStamper.Reader, pdfStamper.Writer)
						End If
					End If
				End If
			Catch ex As Exception
				If pdfStamper.AcroFields.Fields.Count > 0 Then
					With pdfStamper.AcroFields
						.IsGoingTobeFlattened(Flatten)
						.MergeXfaData(xfaDataElement)
					End With
				End If
			End Try
			' Flattening itself happens during Close, after the merge, so this must be set before
			' Close.
			pdfStamper.FormFlattening = Flatten
			' Keeps outStream open after Close so its bytes can still be read or the stream
			' returned. Without this, Close would close the MemoryStream as well.
			pdfStamper.Writer.CloseStream = False
			pdfStamper.Close()

			If outStream IsNot Nothing Then
				If Flatten = True Then
					' Flattened output gets a second usage-rights removal pass on the finished
					' bytes; unflattened output is returned as written.
					outV = RemoveUsageRights_PDF(GetUsedBytesOnly(outStream, True))
				Else
					outV = GetUsedBytesOnly(outStream, True)
				End If
			Else
				Return Nothing
			End If
		Catch EX As Exception
			' Any failure after the reader exists is recorded here and turned into a Nothing
			' result, so callers must check for Nothing and read _FDFErrors.
			_FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, EX)
			outV = Nothing
		End Try
		Return outV
	End Function

	''' <summary>
	''' Merge XDP with PDF. UsageRights will always be removed from output PDF. Use String_IsNullOrEmpty(Me.FDFGetFile) = false, USEs object or PDFFormPath contains actual original PDF form file
	''' </summary>
	''' <param name="PDFFormPath">If specified will supersede Me.FDFGetFile. Optional</param>
	''' <param name="Flatten">If True then Acroform will be flattened on output. Optional</param>
	Public Function PDFMergeXDP2Buf(ByVal FDFDocument As FDFDoc_Class, Optional ByVal PDFFormPath As String = "",
		Optional ByVal Flatten As Boolean = False, Optional ByVal ownerPassword As String = "") As Byte()

		' Adding "" turns a Nothing path into "". An explicit path wins over FDFGetFile; if both
		' are empty the result is Nothing with no error recorded.
		Dim PDFfrm As String = PDFFormPath + ""
		If PDFfrm = "" Then
			If FDFDocument.FDFGetFile = "" Then
				Return Nothing
			Else
				PDFfrm = FDFDocument.FDFGetFile + ""
			End If
		End If
		' The reader is built outside the Try, so a missing file, unreadable PDF or wrong owner
		' password throws to the caller instead of being recorded in _FDFErrors.
		Dim pdfReader As iTextSharp.text.pdf.PdfReader
		If String_IsNullOrEmpty(ownerPassword) Then
			pdfReader = New iTextSharp.text.pdf.PdfReader(PDFfrm)
		Else
			pdfReader = New iTextSharp.text.pdf.PdfReader(PDFfrm, _defaultEncoding.GetBytes(ownerPassword))
		End If

		Dim outStream As New MemoryStream
		Dim outV() As Byte
		Try

			If pdfReader IsNot Nothing AndAlso RemoveUsageRights Then
				pdfReader.RemoveUsageRights()
			End If

			Dim pdfStamper As iTextSharp.text.pdf.PdfStamper
			If (PreserveUsageRights And Not Flatten) Then
				' Append mode writes the changes as an incremental update after the untouched
				' original bytes, which is what lets an existing usage-rights signature stay
				' valid; the normal constructor in the else branch rewrites the whole file.
				pdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfReader, outStream, "\"C, True)
				Flatten = False
			Else
				pdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfReader, outStream)
			End If

			' XFA data come from FDFDocument, which also supplies the fallback form path.
			Dim xfaDataElement As XmlElement = Me.getXFADataElement(FDFDocument.FDFSavetoStr(FDFType.XDP, False))
			If xfaDataElement Is Nothing Then Return Nothing

			Try
				If pdfStamper.AcroFields.Fields.Count > 0 Then
					With pdfStamper.AcroFields
						.IsGoingTobeFlattened(Flatten)
						.MergeXfaData(xfaDataElement)
					End With
				Else
					Dim xfaForm As New iTextSharp.text.pdf.XfaForm(pdfStamper.Reader)
					If (xfaForm.XfaPresent) Then
						If xfaForm IsNot Nothing Then
							xfaForm.Changed = True
							xfaForm.SetXfa(iTextSharp.text.pdf.XfaForm.SerializeDoc(xfaDataElement), pdfStamper.Reader, pdfStamper.Writer)
						End If
					End If
				End If
			Catch ex As Exception
				If pdfStamper.AcroFields.Fields.Count > 0 Then
					With pdfStamper.AcroFields
						.IsGoingTobeFlattened(Flatten)
						.MergeXfaData(xfaDataElement)
					End With
				End If
			End Try

			pdfStamper.FormFlattening = Flatten
			pdfStamper.Writer.CloseStream = False
			pdfStamper.Close()

			If outStream IsNot Nothing Then
				If Flatten = True Then
					outV = RemoveUsageRights_PDF(GetUsedBytesOnly(outStream, True))
				Else
					outV = GetUsedBytesOnly(outStream, True)
				End If
			Else
				Return Nothing
			End If
		Catch EX As Exception
			_FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, EX)
			outV = Nothing
		End Try
		Return outV
	End Function

	Private Sub PDF_iTextSharp_SetSubmitButtonURLs(ByRef myPDFStamer As PdfStamper, ByRef myPDFReader As PdfReader)
		Try
			' Only the actions of the current document, _FDF(_CurFDFDoc), are applied. An
			' out-of-range _CurFDFDoc is caught by the outer handler.
			If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
				Dim action_count As Integer = 0
				For Each s As FDFActions In _FDF(_CurFDFDoc).struc_FDFActions
					If s.ActionType = ActionTypes.Submit Then

						Try
							Dim af As iTextSharp.text.pdf.AcroFields = myPDFStamer.AcroFields
							Dim ht_AcroFields = af.Fields
							' Adding "" keeps a Nothing field name from failing the concatenation.
							' An unknown name leaves oFI as Nothing, the next line throws, and
							' that action is skipped while the loop goes on.
							Dim oFI As iTextSharp.text.pdf.AcroFields.Item = af.GetFieldItem(s.FieldName + "") '- the AcroField Item - just to grab the button's position in the document
							' Only the first widget of the field is inspected and changed; other
							' widgets of the same button keep their actions.
							Dim oPRIndRef As PRIndirectReference = oFI.widget_refs(0)
							Dim oD1 As PdfDictionary = myPDFReader.GetPdfObject(oPRIndRef.Number)
							Dim oD2 As PdfDictionary = oD1.GetAsDict(PdfName.A)
							' With no /A entry there is no action to edit, so a new submit action
							' is built and the pushbutton field is replaced.
							If oD2 Is Nothing Then
								'button doesn't have an associated action so add one
								Dim oPB As PushbuttonField = af.GetNewPushbuttonFromField(s.FieldName)

								'Now because this action is not attached to a pre-existing button we add it as an action to the PushbuttonField object
								oD2 = PdfAction.CreateSubmitForm(s.JavaScript_URL, Nothing, 2)

								Dim pb_field As PdfFormField = oPB.Field
								pb_field.Action = oD2
								'I will assume that the button's painted already 
								af.ReplacePushbuttonField(s.FieldName + "", pb_field)
							Else
								'button has existing attached action(s) so change its URL
								Dim targetDict As PdfDictionary = CType(oD2.Get(PdfName.F), PdfDictionary)

								'And now to change the URL of the existing action
								targetDict.Put(PdfName.F, New PdfString(s.JavaScript_URL + ""))

							End If
						Catch ex As Exception
							' Per-action errors are recorded and the loop continues, so one bad
							' button does not stop the remaining submit actions.
							_FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
							'Handle the error (probably couldn't find the button name)
						End Try
					End If
					action_count += 1
				Next
			End If
		Catch EX As Exception
			_FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, EX)
		End Try
	End Sub

	Private Sub PDF_iTextSharp_AddCloseDocActionToButton(ByRef myPDFStamer As PdfStamper, ByRef myPDFReader As PdfReader, ByVal buttonName As String)
		'This does close the document - will most likely want some other action on a form however
		'Setup and add the javascript action
		Dim af As AcroFields
		Dim jsAction As PdfAction = PdfAction.JavaScript("this.closeDoc(true);" & vbCr, myPDFStamer.Writer)

		'Get the AcroFields object and find the button
		af = myPDFStamer.AcroFields
		Dim fi As AcroFields.Item
		Dim ht = af.Fields
		' There is no error handling here, so an unknown button name makes the next line throw to
		' the caller.
		fi = af.GetFieldItem(buttonName)
		fi.GetWidget(0).Put(PdfName.A, jsAction)

	End Sub


#End Region

	''' <summary>
	''' Merge XDP with PDF. UsageRights will always be removed from output PDF. Use String_IsNullOrEmpty(Me.FDFGetFile) = true for this methods to work correctly
	''' </summary>
	''' <param name="XDPData">The XDP to be merged. Must be provided.</param>
	''' <param name="FDFDocument">Full formed FDF with ExtraData... Must be provided.</param>
	''' <param name="PDFFormPath"> If specified will supersede Me.FDFGetFile. Must be provided. Optional.</param>
	''' <param name="Flatten">If True then AcroForm will be flattened on output. Optional.</param>
	''' <param name="ownerPassword">Password for the input PDF. Optional.</param>
	''' <returns>Byte array with the merged XDP removing UsageRights and adding flatten if specified.</returns>
	''' <remarks>Empty XDP will return Nothing Also.</remarks>
	Public Function PDFMergeXDP2Buf(ByVal XDPData As String, ByVal FDFDocument As FDFDoc_Class, Optional ByVal PDFFormPath As String = "",
	Optional ByVal Flatten As Boolean = False, Optional ByVal ownerPassword As String = "") As Byte()

		Dim PDFfrm As String = PDFFormPath + ""
		If PDFfrm = "" Then
			If FDFDocument.FDFGetFile = "" Then
				Return Nothing
			Else
				PDFfrm = FDFDocument.FDFGetFile + ""
			End If
		End If
		Dim pdfReader As iTextSharp.text.pdf.PdfReader
		If String_IsNullOrEmpty(ownerPassword) Then
			pdfReader = New iTextSharp.text.pdf.PdfReader(PDFfrm)
		Else
			pdfReader = New iTextSharp.text.pdf.PdfReader(PDFfrm, _defaultEncoding.GetBytes(ownerPassword))
		End If

		Dim outStream As New MemoryStream

		Dim outV() As Byte
		Try
			If pdfReader IsNot Nothing AndAlso RemoveUsageRights Then
				pdfReader.RemoveUsageRights()
			End If

			Dim pdfStamper As iTextSharp.text.pdf.PdfStamper
			If (PreserveUsageRights And Not Flatten) Then
				' Append mode keeps the original bytes and any usage-rights signature; this branch
				' is taken only when not flattening.
				pdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfReader, outStream, "\"C, True)
				Flatten = False
			Else
				pdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfReader, outStream)
			End If

			' The data come from XDPData; an empty result returns Nothing with no error recorded.
			Dim xfaDataElement As XmlElement = Me.getXFADataElement(XDPData)
			If xfaDataElement Is Nothing Then Return Nothing

			Try
				If pdfStamper.AcroFields.Fields.Count > 0 Then
					With pdfStamper.AcroFields
						.IsGoingTobeFlattened(Flatten)
						.MergeXfaData(xfaDataElement)
					End With
				Else
					Dim xfaForm As New iTextSharp.text.pdf.XfaForm(pdfStamper.Reader)
					If (xfaForm.XfaPresent) Then
						If xfaForm IsNot Nothing Then
							xfaForm.Changed = True
							xfaForm.SetXfa(iTextSharp.text.pdf.XfaForm.SerializeDoc(xfaDataElement), pdfStamper.Reader, pdfStamper.Writer)
						End If
					End If
				End If
			Catch ex As Exception
				If pdfStamper.AcroFields.Fields.Count > 0 Then
					With pdfStamper.AcroFields
						.IsGoingTobeFlattened(Flatten)
						.MergeXfaData(xfaDataElement)
					End With
				End If
			End Try

			pdfStamper.FormFlattening = Flatten
			pdfStamper.Writer.CloseStream = False
			pdfStamper.Close()

			If outStream IsNot Nothing Then
				If Flatten = True Then
					outV = RemoveUsageRights_PDF(GetUsedBytesOnly(outStream, True))
				Else
					outV = GetUsedBytesOnly(outStream, True)
				End If
			Else
				Return Nothing
			End If
		Catch EX As Exception
			_FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, EX)
			outV = Nothing
		End Try
		Return outV
	End Function


#Region "PDFMergeXDP2Stream - Already PDF Properties"

	''' <summary>
	''' Merge XDP with PDF. 
	''' </summary>
	''' <param name="Flatten">If True then form fields will be flattened on output</param>
	''' <param name="PDFFormPath">If specified will supersede Me.FDFGetFile.</param>
	Public Function PDFMergeXDP2Stream(ByVal OpenPassword As String, ByVal ModificationPassword As String, ByVal Permissions As Integer, Optional ByVal PDFFormPath As String = "", Optional ByVal Flatten As Boolean = False,
	  Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS, Optional ByVal ownerPassword As String = "") As Stream

		Dim PDFfrm As String = PDFFormPath + ""
		If PDFfrm = "" Then
			If FDFGetFile = "" Then
				Return Nothing
			Else
				PDFfrm = FDFGetFile + ""
			End If
		End If
		Dim pdfReader As iTextSharp.text.pdf.PdfReader
		If String_IsNullOrEmpty(ownerPassword) Then
			pdfReader = New iTextSharp.text.pdf.PdfReader(PDFfrm)
		Else
			pdfReader = New iTextSharp.text.pdf.PdfReader(PDFfrm, _defaultEncoding.GetBytes(ownerPassword))
		End If

		Dim outStream As New MemoryStream

		Try
			If pdfReader IsNot Nothing AndAlso RemoveUsageRights Then
				pdfReader.RemoveUsageRights()
			End If

			' Usage rights are checked on the file at PDFfrm, so they are removed even when
			' PreserveUsageRights is set.
			If Me.HasUsageRights_PDF(PDFfrm) Then pdfReader.RemoveUsageRights()

			Dim pdfStamper As iTextSharp.text.pdf.PdfStamper
			If (PreserveUsageRights And Not Flatten) Then
				pdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfReader, outStream)
				Flatten = False
			Else
				pdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfReader, outStream)
			End If

			Dim xfaDataElement As XmlElement = Me.getXFADataElement(Me.FDFSavetoStr(FDFType.XDP, False))
			If xfaDataElement Is Nothing Then Return Nothing

			' Encryption must be set before Close, which writes the encrypted file.
			pdfStamper.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)
			Try
				If pdfStamper.AcroFields.Fields.Count > 0 Then
					With pdfStamper.AcroFields
						.IsGoingTobeFlattened(Flatten)
						.MergeXfaData(xfaDataElement)
					End With
				Else
					Dim xfaForm As New iTextSharp.text.pdf.XfaForm(pdfStamper.Reader)
					If (xfaForm.XfaPresent) Then
						If xfaForm IsNot Nothing Then
							xfaForm.Changed = True
							xfaForm.SetXfa(iTextSharp.text.pdf.XfaForm.SerializeDoc(xfaDataElement), pdfStamper.Reader, pdfStamper.Writer)
						End If
					End If
				End If
			Catch ex As Exception
				If pdfStamper.AcroFields.Fields.Count > 0 Then
					With pdfStamper.AcroFields
						.IsGoingTobeFlattened(Flatten)
						.MergeXfaData(xfaDataElement)
					End With
				End If
			End Try
			pdfStamper.FormFlattening = Flatten
			pdfStamper.Writer.CloseStream = False
			pdfStamper.Close()

			' The returned MemoryStream is rewound to 0 and belongs to the caller, who must
			' dispose it. Unlike the byte overloads, flattened output here skips the
			' RemoveUsageRights_PDF pass.
			If outStream IsNot Nothing Then
				If outStream.CanSeek Then outStream.Position = 0
				Return outStream
			Else
				Return Nothing
			End If
		Catch EX As Exception
			_FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, EX)
			Return Nothing
		End Try
	End Function


	''' <summary>
	''' Merge XDP with PDF. UsageRights will always be removed from output PDF.
	''' </summary>
	''' <param name="XDPData">XDP to be merged</param>
	''' <param name="PDFFormPath">If specified will supersede PDFFormPath to be merged</param>
	''' <param name="Flatten">If True then Form will be flattened.</param>
	Public Function PDFMergeXDP2Stream(ByVal XDPData As String, ByVal OpenPassword As String, ByVal ModificationPassword As String, ByVal Permissions As Integer, Optional ByVal PDFFormPath As String = "", Optional ByVal Flatten As Boolean = False,
	 Optional ByVal EncryptionStrength As EncryptionStrength = EncryptionStrength.STRENGTH128BITS, Optional ByVal ownerPassword As String = "") As Stream

		Dim PDFfrm As String = PDFFormPath + ""
		If PDFfrm = "" Then
			If FDFGetFile = "" Then
				Return Nothing
			Else
				PDFfrm = FDFGetFile + ""
			End If
		End If
		Dim pdfReader As iTextSharp.text.pdf.PdfReader
		If String_IsNullOrEmpty(ownerPassword) Then
			pdfReader = New iTextSharp.text.pdf.PdfReader(PDFfrm)
		Else
			pdfReader = New iTextSharp.text.pdf.PdfReader(PDFfrm, _defaultEncoding.GetBytes(ownerPassword))
		End If

		Dim outStream As New MemoryStream
		Try
			If pdfReader IsNot Nothing AndAlso RemoveUsageRights Then
				pdfReader.RemoveUsageRights()
			End If

			If Me.HasUsageRights_PDF(PDFfrm) Then pdfReader.RemoveUsageRights()

			Dim pdfStamper As iTextSharp.text.pdf.PdfStamper
			If (PreserveUsageRights And Not Flatten) Then
				pdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfReader, outStream)
				Flatten = False
			Else
				pdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfReader, outStream)
			End If

			Dim xfaDataElement As XmlElement = Me.getXFADataElement(XDPData)
			' No data element means Nothing is returned with no error recorded.
			If xfaDataElement Is Nothing Then Return Nothing

			pdfStamper.SetEncryption(EncryptionStrength, OpenPassword, ModificationPassword, Permissions)
			Try
				If pdfStamper.AcroFields.Fields.Count > 0 Then
					With pdfStamper.AcroFields
						.IsGoingTobeFlattened(Flatten)
						.MergeXfaData(xfaDataElement)
					End With
				Else
					Dim xfaForm As New iTextSharp.text.pdf.XfaForm(pdfStamper.Reader)
					If (xfaForm.XfaPresent) Then
						If xfaForm IsNot Nothing Then
							xfaForm.Changed = True
							xfaForm.SetXfa(iTextSharp.text.pdf.XfaForm.SerializeDoc(xfaDataElement), pdfStamper.Reader, pdfStamper.Writer)
						End If
					End If
				End If
			Catch ex As Exception
				If pdfStamper.AcroFields.Fields.Count > 0 Then
					With pdfStamper.AcroFields
						.IsGoingTobeFlattened(Flatten)
						.MergeXfaData(xfaDataElement)
					End With
				End If
			End Try

			pdfStamper.FormFlattening = Flatten
			pdfStamper.Writer.CloseStream = False
			pdfStamper.Close()

			If outStream IsNot Nothing Then
				If outStream.CanSeek Then outStream.Position = 0
				Return outStream
			Else
				Return Nothing
			End If
		Catch EX As Exception
			_FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, EX)
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Merge XDP with PDF. UsageRights will always be removed from output PDF.
	''' </summary>
	''' <param name="FDFDocument">Document which has the XDP to be merged</param>
	''' <param name="PDFFormPath">If specified will supersede PDFFormPath to be merged</param>
	''' <param name="Flatten">If True then AcroForm will be flattened.</param>
	Public Function PDFMergeXDP2Stream(ByVal FDFDocument As FDFDoc_Class, Optional ByVal PDFFormPath As String = "", Optional ByVal Flatten As Boolean = False, Optional ByVal ownerPassword As String = "") As Stream

		Dim PDFfrm As String = PDFFormPath + ""
		If PDFfrm = "" Then
			If FDFDocument.FDFGetFile = "" Then
				Return Nothing
			Else
				PDFfrm = FDFDocument.FDFGetFile + ""
			End If
		End If
		Dim pdfReader As iTextSharp.text.pdf.PdfReader
		If String_IsNullOrEmpty(ownerPassword) Then
			pdfReader = New iTextSharp.text.pdf.PdfReader(PDFfrm)
		Else
			pdfReader = New iTextSharp.text.pdf.PdfReader(PDFfrm, _defaultEncoding.GetBytes(ownerPassword))
		End If
		Dim outStream As New MemoryStream
		Try
			If pdfReader IsNot Nothing AndAlso RemoveUsageRights Then
				pdfReader.RemoveUsageRights()
			End If

			Dim pdfStamper As iTextSharp.text.pdf.PdfStamper
			If (PreserveUsageRights And Not Flatten) Then
				' Append mode preserves the original bytes for usage rights; flattening is never
				' combined with it.
				pdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfReader, outStream, "\"C, True)
				Flatten = False
			Else
				pdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfReader, outStream)
			End If

			Dim xfaDataElement As XmlElement = Me.getXFADataElement(FDFDocument.FDFSavetoStr(FDFType.XDP, False))
			If xfaDataElement Is Nothing Then Return Nothing
			Try
				If pdfStamper.AcroFields.Fields.Count > 0 Then
					With pdfStamper.AcroFields
						.IsGoingTobeFlattened(Flatten)
						.MergeXfaData(xfaDataElement)
					End With
				Else
					Dim xfaForm As New iTextSharp.text.pdf.XfaForm(pdfStamper.Reader)
					If (xfaForm.XfaPresent) Then
						If xfaForm IsNot Nothing Then
							xfaForm.Changed = True
							xfaForm.SetXfa(iTextSharp.text.pdf.XfaForm.SerializeDoc(xfaDataElement), pdfStamper.Reader, pdfStamper.Writer)
						End If
					End If
				End If
			Catch ex As Exception
				If pdfStamper.AcroFields.Fields.Count > 0 Then
					With pdfStamper.AcroFields
						.IsGoingTobeFlattened(Flatten)
						.MergeXfaData(xfaDataElement)
					End With
				End If
			End Try

			pdfStamper.FormFlattening = Flatten
			pdfStamper.Writer.CloseStream = False
			pdfStamper.Close()

			If outStream IsNot Nothing Then
				If outStream.CanSeek Then outStream.Position = 0
				Return outStream
			Else
				Return Nothing
			End If
		Catch EX As Exception
			_FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, EX)
			Return Nothing
		End Try

	End Function

	''' <summary>
	''' Merge XDP with PDF. UsageRights will always be removed from output PDF.
	''' </summary>
	''' <param name="XDPData">XDP to be merged</param>
	''' <param name="FDFDocument">Document which will be a source for the PDF to be merged is neither PDFFormPath nor FDFDocument.FDFGetFile was specified</param>
	''' <param name="PDFFormPath">If specified will supersede FDFDocument.FDFGetFile as the PDF form to be merged</param>
	''' <param name="Flatten">If True then AcroForm will be flattened.</param>
	Public Function PDFMergeXDP2Stream(ByVal XDPData As String, ByVal FDFDocument As FDFDoc_Class, Optional ByVal PDFFormPath As String = "", Optional ByVal Flatten As Boolean = False, Optional ByVal ownerPassword As String = "") As Stream

		Dim PDFfrm As String = PDFFormPath + ""
		If PDFfrm = "" Then
			If FDFDocument.FDFGetFile = "" Then
				Return Nothing
			Else
				PDFfrm = FDFDocument.FDFGetFile + ""
			End If
		End If
		Dim pdfReader As iTextSharp.text.pdf.PdfReader
		If String_IsNullOrEmpty(ownerPassword) Then
			pdfReader = New iTextSharp.text.pdf.PdfReader(PDFfrm)
		Else
			pdfReader = New iTextSharp.text.pdf.PdfReader(PDFfrm, _defaultEncoding.GetBytes(ownerPassword))
		End If

		Dim outStream As New MemoryStream
		Try

			If pdfReader IsNot Nothing AndAlso RemoveUsageRights Then
				pdfReader.RemoveUsageRights()
			End If

			Dim pdfStamper As iTextSharp.text.pdf.PdfStamper
			If (PreserveUsageRights And Not Flatten) Then
				pdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfReader, outStream, "\"C, True)
				Flatten = False
			Else
				pdfStamper = New iTextSharp.text.pdf.PdfStamper(pdfReader, outStream)
			End If

			Dim xfaDataElement As XmlElement = Me.getXFADataElement(XDPData)
			If xfaDataElement Is Nothing Then Return Nothing
			Try
				If pdfStamper.AcroFields.Fields.Count > 0 Then
					With pdfStamper.AcroFields
						.IsGoingTobeFlattened(Flatten)
						.MergeXfaData(xfaDataElement)
					End With
				Else
					Dim xfaForm As New iTextSharp.text.pdf.XfaForm(pdfStamper.Reader)
					If (xfaForm.XfaPresent) Then
						If xfaForm IsNot Nothing Then
							xfaForm.Changed = True
							xfaForm.SetXfa(iTextSharp.text.pdf.XfaForm.SerializeDoc(xfaDataElement), pdfStamper.Reader, pdfStamper.Writer)
						End If
					End If
				End If
			Catch ex As Exception
				If pdfStamper.AcroFields.Fields.Count > 0 Then
					With pdfStamper.AcroFields
						.IsGoingTobeFlattened(Flatten)
						.MergeXfaData(xfaDataElement)
					End With
				End If
			End Try

			pdfStamper.FormFlattening = Flatten
			pdfStamper.Writer.CloseStream = False
			pdfStamper.Close()

			If outStream IsNot Nothing Then
				If outStream.CanSeek Then outStream.Position = 0
				Return outStream
			Else
				Return Nothing
			End If
		Catch EX As Exception
			_FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, EX)
			Return Nothing
		End Try

	End Function

#End Region

End Class
