' Builds the PDF action text written into FDF output for form fields, reading the action list of
' the document selected by _CurFDFDoc. The single-field builders turn each matching action into a
' /A or /AA fragment. The plural builders wrap those fragments in << /T (field) ... >> entries.
' FDFGetAllActions walks the document's fields and, for each trigger in a fixed list, joins the
' output of every builder, including the JavaScript, submit, named, import-data and hide builders
' it calls. Matching uses each action's FieldName, ActionType, Trigger and Exported flag, and a
' requested trigger of FDFEnter matches any trigger.
Imports iTextSharp.text.pdf

Partial Public Class FDFDoc_Class
    Implements IDisposable

#Region "Private Data"

    'Keep a collection of FDF Data
#End Region


#Region "Private Methods"

    ''' <summary>
    ''' Returns one ResetForm fragment for each reset action of FieldName that is still unexported,
    ''' in list order. It returns an empty string when nothing matches or the list is empty.
    ''' </summary>
    Private Function FDFGetResetAction(ByVal FieldName As String, _
                                        Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter, _
                                        Optional ByVal IncludeTrigger As Boolean = True) As String

        Dim Res As String = ""
        Dim Item As FDFActions

        If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
            Dim cnt As Integer = 0
            For Each Item In _FDF(_CurFDFDoc).struc_FDFActions
                ' And and Or here do not short-circuit, so every test runs for each item. Example:
                ' a Trigger of FDFExit accepts an FDFExit item and rejects an FDFUp item, while
                ' the default FDFEnter accepts both.
                If Item.FieldName = FieldName And _
                    Item.ActionType = ActionTypes.Reset And _
                    Item.Exported = False And _
                    (Trigger = Item.Trigger Or Trigger = FDFActionTrigger.FDFEnter) Then

                    ' An FDFUp action goes directly under /A, giving " /A << /S /ResetForm >> ".
                    ' Any other trigger is nested under /AA with the key from ReturnTriggerString,
                    ' giving " /AA << /key << /S /ResetForm >> >> ". When IncludeTrigger is False,
                    ' both cases reduce to " << /S /ResetForm >> ".
                    Select Case Item.Trigger
                        Case FDFActionTrigger.FDFUp
                            Res = Res & IIf(IncludeTrigger = True, " /" & IIf(Item.Trigger = FDFActionTrigger.FDFUp, "A", "AA"), "") & " << /S /ResetForm >> "
                        Case Else
                            ' Item.Trigger is never FDFUp inside this branch, so the inner IIf
                            ' always yields AA. The trailing ">> " is added only together with the
                            ' key, which keeps the /AA dictionary balanced.
                            Res = Res & IIf(IncludeTrigger, " /" & IIf(Item.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & " << /" & ReturnTriggerString(Item.Trigger), "") & " << /S /ResetForm >> " & IIf(IncludeTrigger = True, ">> ", "")
                    End Select
                    ' Exported is the flag tested by the Exported = False filter above and by the
                    ' plural builders below.
                    Item.Exported = True
                End If
                cnt = cnt + 1
            Next
        End If
        Return Res & ""
    End Function


    ''' <summary>
    ''' Uses the same matching and output layout as FDFGetResetAction, but emits a /S /URI action.
    ''' Its /URI value is the item's JavaScript_URL placed inside parentheses as a PDF literal
    ''' string.
    ''' </summary>
    Private Function FDFGetURlAction(ByVal FieldName As String, _
                                Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter, _
                                Optional ByVal IncludeTrigger As Boolean = True) As String

        Dim Res As String = ""
        Dim Item As FDFActions

        If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
            Dim cnt As Integer = 0
            For Each Item In _FDF(_CurFDFDoc).struc_FDFActions
                If Item.FieldName = FieldName And _
                    Item.ActionType = ActionTypes.URL And _
                    Item.Exported = False And _
                    (Trigger = Item.Trigger Or Trigger = FDFActionTrigger.FDFEnter) Then
                    Select Case Item.Trigger
                        Case FDFActionTrigger.FDFUp
                            Res = Res & IIf(IncludeTrigger = True, " /" & IIf(Item.Trigger = FDFActionTrigger.FDFUp, "A", "AA"), "") & " << /S /URI /URI (" & Item.JavaScript_URL & ") >> "
                        Case Else
                            Res = Res & IIf(IncludeTrigger, " /" & IIf(Item.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & " << /" & ReturnTriggerString(Item.Trigger), "") & " << /S /URI /URI (" & Item.JavaScript_URL & ") >> " & IIf(IncludeTrigger = True, ">> ", "")
                    End Select
                    Item.Exported = True
                End If
                cnt = cnt + 1
            Next
        End If
        Return Res & ""
    End Function


    ''' <summary>
    ''' Emits one &lt;&lt; /T (name) ... &gt;&gt; entry for each qualifying item. An item qualifies
    ''' when it is an unexported Submit action that matches the trigger. With IncludeExported True,
    ''' any already exported item also qualifies, and that branch does not check ActionType.
    ''' </summary>
    Private Function FDFGetSubmitActions(Optional ByVal IncludeExported As Boolean = False, _
                                         Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter) As String
        Dim Res As String = ""
        Dim Item As FDFActions

        If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
            Dim cnt As Integer = 0
            For Each Item In _FDF(_CurFDFDoc).struc_FDFActions
                If (Item.Exported And IncludeExported) Or _
                 (Not Item.Exported And _
                 Item.ActionType = ActionTypes.Submit And _
                 (Trigger = Item.Trigger Or Trigger = FDFActionTrigger.FDFEnter)) Then

                    ' FDFGetSubmitAction receives only the field name, not the Trigger argument
                    ' given to this method.
                    Res = Res & "<< /T (" & Item.FieldName & ") " & _
                        FDFGetSubmitAction(Item.FieldName) & _
                        FDFGetSubmitAction(Item.FieldName) & " >> "
                End If
                cnt = cnt + 1
            Next
        End If
        Return Res & ""
    End Function

    ''' <summary>
    ''' Reset counterpart of FDFGetSubmitActions, using the same qualifying rule.
    ''' </summary>
    Private Function FDFGetResetActions(Optional ByVal IncludeExported As Boolean = False, _
                                        Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter) As String
        Dim Res As String = ""
        Dim Item As FDFActions

        If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
            Dim cnt As Integer = 0
            For Each Item In _FDF(_CurFDFDoc).struc_FDFActions
                If (Item.Exported And IncludeExported) Or _
                 (Not Item.Exported And _
                 Item.ActionType = ActionTypes.Reset And _
                 (Trigger = Item.Trigger Or Trigger = FDFActionTrigger.FDFEnter)) Then
                    ' FDFGetResetAction is called without a trigger, so its FDFEnter default
                    ' applies. Example: a field with unexported FDFUp and FDFExit reset actions
                    ' gets both fragments here, whatever this item's own trigger is.
                    Res = Res & "<< /T (" & Item.FieldName & ") " & _
                         FDFGetResetAction(Item.FieldName) & _
                         FDFGetResetAction(Item.FieldName) & _
                           " >> "
                End If
                cnt = cnt + 1
            Next
        End If
        Return Res & ""
    End Function

    ''' <summary>
    ''' JavaScript counterpart of the plural builders. It sets Exported on the matched item after
    ''' building its entry, and it puts a space between the two FDFGetJSAction results.
    ''' </summary>
    Private Function FDFGetJSActions(Optional ByVal IncludeExported As Boolean = False, _
                                     Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter) As String
        Dim Res As String = ""
        Dim Item As FDFActions

        If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
            Dim cnt As Integer = 0
            For Each Item In _FDF(_CurFDFDoc).struc_FDFActions
                If (Item.Exported And IncludeExported) Or _
                 (Not Item.Exported And _
                 Item.ActionType = ActionTypes.JavaScript And _
                 (Trigger = Item.Trigger Or Trigger = FDFActionTrigger.FDFEnter)) Then
                    Res = Res & " << /T (" & Item.FieldName & ") " & _
                         FDFGetJSAction(Item.FieldName) & " " & _
                           FDFGetJSAction(Item.FieldName) & " >> "
                    Item.Exported = True
                End If
                cnt = cnt + 1
            Next
        End If
        Return Res & ""
    End Function

    ''' <summary>
    ''' URL counterpart. FDFGetURlAction runs with its FDFEnter default, so one call collects every
    ''' unexported URL action of the field, whatever the item's own trigger.
    ''' </summary>
    Private Function FDFGetURlActions(Optional ByVal IncludeExported As Boolean = False, _
                                         Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter) As String
        Dim Res As String = ""
        Dim Item As FDFActions

        If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
            Dim cnt As Integer = 0
            For Each Item In _FDF(_CurFDFDoc).struc_FDFActions
                If (Item.Exported And IncludeExported) Or _
                 (Not Item.Exported And _
                 Item.ActionType = ActionTypes.URL And _
                 (Trigger = Item.Trigger Or Trigger = FDFActionTrigger.FDFEnter)) Then
                    Res = Res & "<< /T (" & Item.FieldName & ") " & _
                         FDFGetURlAction(Item.FieldName) & " >> "
                    Item.Exported = True
                End If
                cnt = cnt + 1
            Next
        End If
        Return Res & ""
    End Function

    ''' <summary>
    ''' Returns the action text for one named field, or for every field of the current document when
    ''' FieldName is empty.
    ''' </summary>
    Private Function FDFGetAllActions(Optional ByVal FieldName As String = "", _
                                      Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter) As String

        Dim Field As FDFField
        Dim Res As String = ""
        Dim cnt As Integer
        Dim fTrigger As FDFActionTrigger
        ' These are the ten triggers tried for each field, in this order. FDFEnter comes third,
        ' and under the builders' matching rule its pass accepts actions of every trigger.
        Dim Triggers() As FDFActionTrigger = {FDFActionTrigger.FDFCalculate, FDFActionTrigger.FDFDown, FDFActionTrigger.FDFEnter, _
                          FDFActionTrigger.FDFExit, FDFActionTrigger.FDFFormat, FDFActionTrigger.FDFKeystroke, _
                          FDFActionTrigger.FDFOnBlur, FDFActionTrigger.FDFOnFocus, FDFActionTrigger.FDFUp, _
                          FDFActionTrigger.FDFValidate}

        cnt = 0
        ' Loop thru to see if Field Name exists
        ' Check to see if we can add the Field
        cnt = 0
        For Each Field In _FDF(_CurFDFDoc).struc_FDFFields
            ' A non-empty FieldName selects only fields with an equal name, so a name that matches
            ' no field returns an empty string.
            If FieldName = "" Or FieldName = Field.FieldName Then
                ' A field is wrapped in << /T (name) ... >> only when all fields are requested.
                ' For a single named field the caller gets only the bare action fragments.
                Res = Res & IIf(FieldName <> "", "", " << /T (" & Field.FieldName & ") ")
                For Each fTrigger In Triggers
                    ' For each trigger the builders run in a fixed order: JavaScript, submit,
                    ' reset, URL, named, import-data, then hide. The reset and URL builders add
                    ' nothing when no unexported action matches the field and trigger.
                    Res = Res & FDFGetJSAction(Field.FieldName, fTrigger) & _
                                FDFGetSubmitAction(Field.FieldName, fTrigger) & _
                                FDFGetSubmitAction(Field.FieldName, fTrigger) & _
                                FDFGetResetAction(Field.FieldName, fTrigger) & _
                                FDFGetResetAction(Field.FieldName, fTrigger) & _
                                FDFGetURlAction(Field.FieldName, fTrigger) & _
                                FDFGetNamedAction(Field.FieldName, fTrigger) & _
                                FDFGetImportDataAction(Field.FieldName, fTrigger) & _
                                FDFGetHideAction(Field.FieldName, fTrigger)
                Next
                ' Closes the /T dictionary opened above, again only in the all-fields case.
                Res = Res & IIf(FieldName <> "", "", " >> ")
            End If
            cnt = cnt + 1
        Next
        Return Res & ""
    End Function

#End Region

End Class
