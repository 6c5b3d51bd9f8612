' Turns a form field's pending actions into PDF text for export, and records submit actions. It
' writes FDF action dictionaries (JavaScript in /A and /AA, plus hide, import-data and named
' actions) and XDP submit events. Every method reads the action lists of the current document,
' _FDF(_CurFDFDoc). Entries carry an Exported flag. The Has predicates ignore entries with that
' flag set, and FDFGetAllActionsForField sets it on each script it writes. FDFAddSubmitAction
' updates or appends submit entries in struc_FDFActions. FDFGetRemainingActions joins the output
' of six per-type getters.
#Region "Imports directives"
Imports iTextSharp.text.pdf
Imports System.Runtime.CompilerServices
#End Region
Partial Public Class FDFDoc_Class
    Implements IDisposable
    ''' <summary>
    ''' Builds the action text for one field by walking a fixed list of triggers. For each trigger
    ''' it makes four passes over the lists: JavaScript entries, then hide, import-data and named
    ''' actions. Hide, import-data and named text comes from the matching FDFGet helpers. Output is
    ''' grouped by trigger order, not by list order. The /T prefix is emitted only when
    ''' IncludeFieldName is True. In the standalone hide and import-data passes, IncludeTrigger
    ''' decides whether each piece gets its own &lt;&lt; /T &gt;&gt; wrapper.
    ''' </summary>
    Private Function FDFGetAllActionsForField(Optional ByVal FieldName As String = "", Optional IncludeTrigger As Boolean = True, Optional ByVal Trigger As FDFDoc_Class.FDFActionTrigger = FDFActionTrigger.FDFEnter, Optional ByVal IncludeFieldName As Boolean = False) As String
        Dim s As String = ""
        Dim cnt As Integer = 0
        Dim ctr As Integer = 0
        Dim doneTrig As Boolean = False
        Dim theString As String = ""
        Dim theStringFieldName As String = ""
        Dim closeString As String = " >> "
        Dim actionName As String = ""
        Dim nextName As String = ""
        Dim thisFDFAction As FDFActions
        Dim thisFDFHideAction As FDFHideAction
        Dim thisFDFImportDataAction As FDFImportDataAction
        Dim thisFDFNamedAction As FDFNamedAction
        Dim cntr As Integer
        ' This order decides the output order. Up is first, so its /A entry is written before the
        ' /AA dictionary that the later triggers open.
        Dim tc() As FDFDoc_Class.FDFActionTrigger = {FDFActionTrigger.FDFUp, FDFActionTrigger.FDFEnter, FDFActionTrigger.FDFExit, FDFActionTrigger.FDFDown, FDFActionTrigger.FDFFormat, FDFActionTrigger.FDFValidate, FDFActionTrigger.FDFKeystroke, FDFActionTrigger.FDFCalculate, FDFActionTrigger.FDFOnFocus, FDFActionTrigger.FDFOnBlur}

        cntr = 0
        ctr = 0
        theString = ""
        nextName = " >> "
        If (_FDF(_CurFDFDoc).struc_FDFActions.Count > 0) Then
        End If
        Dim nextEventTrigger As String = ""
        Dim theResult As String = ""

        For Each myTrigger As FDFDoc_Class.FDFActionTrigger In tc

            If (_FDF(_CurFDFDoc).struc_FDFActions.Count > 0) Then
                For Each thisFDFAction In _FDF(_CurFDFDoc).struc_FDFActions
                    ' The default FieldName of "" selects entries whose FieldName is also empty.
                    ' Entries already flagged Exported are skipped.
                    If Not thisFDFAction.Exported And (FieldName = thisFDFAction.FieldName) Then
                        If thisFDFAction.Trigger = myTrigger Then
                            If (_FDF(_CurFDFDoc).struc_FDFActions.Count > 0) Then
                                ' theString takes the field name prefix once, and every matching
                                ' script is written below.
                                If String_IsNullOrEmpty(theString) Then theString = IIf(IncludeFieldName, "<< /T (" + thisFDFAction.FieldName + ") ", "")

                                    ' The Up trigger becomes the single /A action dictionary. In
                                    ' this branch the IIf always yields "S", because the trigger
                                    ' is Up, so the key written is /S.
                                    Select Case thisFDFAction.Trigger
                                        Case FDFDoc_Class.FDFActionTrigger.FDFUp
                                            nextName = "/A"
                                            s += nextName + " << "
                                            s = s & " /" & IIf(thisFDFAction.Trigger = FDFActionTrigger.FDFUp, "S", ReturnTriggerString(thisFDFAction.Trigger)) & " /JavaScript /JS (" & thisFDFAction.JavaScript_URL & ") "
                                            s += " >> "
                                            If IncludeTrigger Then
                                                doneTrig = True
                                            End If
                                            thisFDFAction.Exported = True
                                        Case Else
                                            ' Every other trigger goes into one shared /AA
                                            ' dictionary. It is opened only if s does not yet
                                            ' contain "/AA ". For example, Enter then Exit scripts
                                            ' give "/AA << /<Enter key> << ... >>" and then "
                                            ' /<Exit key> << ... >>" appended inside the same
                                            ' dictionary. The keys are whatever
                                            ' ReturnTriggerString returns.
                                            nextName = "/AA "
                                            If s.Contains(nextName) Then
                                                s = s + " /" + ReturnTriggerString(thisFDFAction.Trigger) + " << /S /JavaScript /JS (" + thisFDFAction.JavaScript_URL + ") >> "
                                            Else
                                                s += nextName + " << "
                                                s = s & "/" & IIf(thisFDFAction.Trigger = FDFActionTrigger.FDFUp, "S", ReturnTriggerString(thisFDFAction.Trigger)) & " << /S /JavaScript /JS (" & thisFDFAction.JavaScript_URL & ") >> "
                                            End If

                                            thisFDFAction.Exported = True
                                            If IncludeTrigger Then
                                                doneTrig = True
                                            End If
                                    End Select

                                    ' Hide actions for the same field and trigger are added right
                                    ' after that trigger's script. Import-data and named actions
                                    ' are added only when a matching hide action exists here.
                                    If (_FDF(_CurFDFDoc).struc_HideActions.Count > 0) Then
                                        For Each thisFDFHideAction In _FDF(_CurFDFDoc).struc_HideActions
                                            If Not thisFDFHideAction.Exported And (FieldName = thisFDFHideAction.FieldName) Then
                                                If thisFDFHideAction.Trigger = myTrigger Then
                                                    s = s & IIf(FDFHasHideActions(thisFDFHideAction.FieldName), FDFGetHideAction(thisFDFHideAction.FieldName, myTrigger, True), "") & " "

                                                    If (_FDF(_CurFDFDoc).struc_ImportDataAction IsNot Nothing) Then
                                                        For Each thisFDFImportDataAction In _FDF(_CurFDFDoc).struc_ImportDataAction
                                                            If Not thisFDFImportDataAction.Exported And (FieldName = thisFDFImportDataAction.FieldName) Then
                                                                If thisFDFImportDataAction.Trigger = myTrigger Then
                                                                    s = s & IIf(FDFHasImportDataActions(thisFDFImportDataAction.FieldName), FDFGetImportDataAction(thisFDFImportDataAction.FieldName, myTrigger, True), "") & " "
                                                                End If
                                                            End If
                                                        Next
                                                    End If

                                                    If (_FDF(_CurFDFDoc).struc_NamedActions IsNot Nothing) Then
                                                        For Each thisFDFNamedAction In _FDF(_CurFDFDoc).struc_NamedActions
                                                            If Not thisFDFNamedAction.Exported And (FieldName = thisFDFNamedAction.FieldName) Then
                                                                If thisFDFNamedAction.Trigger = myTrigger Then
                                                                    s = s & IIf(FDFHasNamedActions(thisFDFNamedAction.FieldName), FDFGetNamedAction(thisFDFNamedAction.FieldName, myTrigger, True), "") & " "
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                            End If
                        End If
                    End If
                    ctr += 1
                Next
                ctr = 0
            End If

            ' This standalone pass emits hide actions for this trigger even when the field has no
            ' script. With IncludeTrigger True, each piece is wrapped in its own "<< /T(name) ...
            ' >>".
            If (_FDF(_CurFDFDoc).struc_HideActions.Count > 0) Then
                For Each thisFDFHideAction In _FDF(_CurFDFDoc).struc_HideActions
                    If Not thisFDFHideAction.Exported And (FieldName = thisFDFHideAction.FieldName) Then
                        If thisFDFHideAction.Trigger = myTrigger Then
                            s = s & IIf(IncludeTrigger, "<< /T(" + thisFDFHideAction.FieldName + ") ", "") & IIf(FDFHasHideActions(thisFDFHideAction.FieldName), FDFGetHideAction(thisFDFHideAction.FieldName, myTrigger, True), "") & IIf(IncludeTrigger, " >>", "")
                            If IncludeTrigger Then
                                doneTrig = True
                            End If
                            If (_FDF(_CurFDFDoc).struc_ImportDataAction IsNot Nothing) Then
                                For Each thisFDFImportDataAction In _FDF(_CurFDFDoc).struc_ImportDataAction
                                    If Not thisFDFImportDataAction.Exported And (FieldName = thisFDFImportDataAction.FieldName) Then
                                        If thisFDFImportDataAction.Trigger = myTrigger Then
                                            s = s & IIf(FDFHasImportDataActions(thisFDFImportDataAction.FieldName), FDFGetImportDataAction(thisFDFImportDataAction.FieldName, myTrigger, True), "") & " "
                                        End If
                                    End If
                                Next
                            End If
                            If (_FDF(_CurFDFDoc).struc_NamedActions.Count > 0) Then
                                For Each thisFDFNamedAction In _FDF(_CurFDFDoc).struc_NamedActions
                                    If Not thisFDFNamedAction.Exported And (FieldName = thisFDFNamedAction.FieldName) Then
                                        If thisFDFNamedAction.Trigger = myTrigger Then
                                            s = s & IIf(FDFHasNamedActions(thisFDFNamedAction.FieldName), FDFGetNamedAction(thisFDFNamedAction.FieldName, myTrigger, True), "") & " "
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
            End If
            ' The import-data pass wraps the import-data and named-action text together when
            ' IncludeTrigger is True. It then appends named actions again from the nested loop,
            ' without a wrapper.
            If (_FDF(_CurFDFDoc).struc_ImportDataAction.Count > 0) Then
                For Each thisFDFImportDataAction In _FDF(_CurFDFDoc).struc_ImportDataAction
                    If Not thisFDFImportDataAction.Exported And (FieldName = thisFDFImportDataAction.FieldName) Then
                        If thisFDFImportDataAction.Trigger = myTrigger Then
                            s = s & IIf(IncludeTrigger, "<< /T(" + thisFDFImportDataAction.FieldName + ") ", "") & IIf(FDFHasImportDataActions(thisFDFImportDataAction.FieldName), FDFGetImportDataAction(thisFDFImportDataAction.FieldName, myTrigger, True), "") & IIf(FDFHasNamedActions(thisFDFImportDataAction.FieldName), FDFGetNamedAction(thisFDFImportDataAction.FieldName, myTrigger, True), "") & IIf(IncludeTrigger, " >>", "")
                            If IncludeTrigger Then
                                doneTrig = True
                            End If
                            If (_FDF(_CurFDFDoc).struc_NamedActions IsNot Nothing) Then
                                For Each thisFDFNamedAction In _FDF(_CurFDFDoc).struc_NamedActions
                                    If Not thisFDFNamedAction.Exported And (FieldName = thisFDFNamedAction.FieldName) Then
                                        If thisFDFNamedAction.Trigger = myTrigger Then
                                            s = s & IIf(FDFHasNamedActions(thisFDFNamedAction.FieldName), FDFGetNamedAction(thisFDFNamedAction.FieldName, myTrigger, True), "")
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
            End If
            ' Unlike the hide and import-data passes, named actions are wrapped in "<< /T(name)
            ' >>" only when IncludeFieldName is True.
            If (_FDF(_CurFDFDoc).struc_NamedActions.Count > 0) Then
                For Each thisFDFNamedAction In _FDF(_CurFDFDoc).struc_NamedActions
                    If Not thisFDFNamedAction.Exported And (FieldName = thisFDFNamedAction.FieldName) Then
                        If thisFDFNamedAction.Trigger = myTrigger Then
                            s = s & IIf(IncludeFieldName, "<< /T(" + thisFDFNamedAction.FieldName + ") ", "") & IIf(FDFHasNamedActions(thisFDFNamedAction.FieldName), FDFGetNamedAction(thisFDFNamedAction.FieldName, myTrigger, True), "") & IIf(IncludeFieldName, " >>", "")
                            If IncludeTrigger Then
                                doneTrig = True
                            End If
                        End If
                    End If
                Next
            End If
        Next
        ' One " >> " closes the /AA dictionary that a non-Up script opened (Up comes first in tc,
        ' so nextName is "/AA " only then), and one closes the "<< /T" of theString. With nothing
        ' opened, a field with no pending actions yields "".
        closeString = IIf(nextName = "/AA ", " >> ", "") & IIf(String_IsNullOrEmpty(theString), "", " >> ")
        ' Worked case: field F1 with an Up script a() and an Enter script b(), with
        ' IncludeFieldName True. The result is "<< /T (F1) " + "/A << /S /JavaScript /JS (a()) >>"
        ' + "/AA << /<Enter key> << ... (b()) >>" + " >> " + " >> ". The first closer ends /AA and
        ' the second ends the /T dictionary.
        s = theString & s & closeString
        Return s + ""
    End Function
    ''' <summary>
    ''' Builds the XFA event markup for one field's submit actions. It walks the XDP triggers in a
    ''' fixed order. For each non-exported entry with a matching field name and trigger, it appends
    ''' one &lt;event&gt;&lt;submit/&gt;&lt;/event&gt; element. This method never changes the
    ''' Exported flag. The text encoding attribute is taken from DefaultEncoding.WebName.
    ''' </summary>
    Private Function XDPGetAllActionsForField(Optional ByVal FieldName As String = "", Optional IncludeTrigger As Boolean = True, Optional ByVal Trigger As FDFDoc_Class.FDFActionTrigger = FDFActionTrigger.FDFEnter, Optional ByVal IncludeFieldName As Boolean = False) As String
        Dim s As String = ""
        Dim doneTrig As Boolean = False
        Dim thisXDPAction As XDPActions
        Dim cntr As Integer
        ' Events come out in this order whatever the list order is. For example, a MouseUp entry
        ' stored before a Clicked entry is written after it.
        Dim tc() As FDFDoc_Class.XDPActionTrigger = {XDPActionTrigger.Clicked, XDPActionTrigger.MouseDown, XDPActionTrigger.MouseUp, XDPActionTrigger.OnBlur, XDPActionTrigger.OnFocus, XDPActionTrigger.OnHover, XDPActionTrigger.OnMouseEnter, XDPActionTrigger.OnMouseExit}

        cntr = 0
        For Each myTrigger As FDFDoc_Class.XDPActionTrigger In tc
            If (_FDF(_CurFDFDoc).struc_XDPActions.Count > 0) Then
                For Each thisXDPAction In _FDF(_CurFDFDoc).struc_XDPActions
                    If Not thisXDPAction.Exported And (FieldName = thisXDPAction.FieldName) Then
                        If thisXDPAction.Trigger = myTrigger Then
                            If (_FDF(_CurFDFDoc).struc_XDPActions.Count > 0) Then
                                ' Each XDP trigger is written as the XFA event activity that
                                ' answers it; Clicked is "click".
                                Select Case thisXDPAction.Trigger
                                    Case XDPActionTrigger.Clicked
                                        ' Chr(34) is a double quote. embedPDF="1" is written only
                                        ' when EmbedPDF is True.
                                        s = s & "<event activity=" & Chr(34) & "click" & Chr(34) & "><submit textEncoding=" & Chr(34) & Me.DefaultEncoding.WebName & Chr(34) & " format=" & Chr(34) & thisXDPAction.Format & Chr(34) & " xdpContent = " & Chr(34) & thisXDPAction.xdpContent & Chr(34) & " target = " & Chr(34) & thisXDPAction.JavaScript_URL & Chr(34) & IIf(thisXDPAction.Lock, " lock=" & Chr(34) & "1" & Chr(34), "") & IIf(thisXDPAction.EmbedPDF, " embedPDF=" & Chr(34) & "1" & Chr(34), "") & IIf(thisXDPAction.ID.Length > 0, " id=" & Chr(34) & thisXDPAction.ID & Chr(34), "") & IIf(thisXDPAction.use.Length > 0, " use=" & Chr(34) & thisXDPAction.use & Chr(34), "") & "/>" & "</event>"
                                        If IncludeTrigger Then
                                            doneTrig = True
                                        End If
                                    Case Else
                                        ' Choose picks the activity by the trigger's numeric value
                                        ' plus one. Value 0 gives click, 1 mouseDown, 2 mouseUp, 3
                                        ' exit, 4 enter, 5 and 6 mouseEnter, and 7 mouseExit.
                                        ' Choose returns Nothing for an index outside 1 to 8,
                                        ' which concatenates as an empty activity.
                                        s = s & "<event activity=" & Chr(34) & Choose(thisXDPAction.Trigger + 1, "click", "mouseDown", "mouseUp", "exit", "enter", "mouseEnter", "mouseEnter", "mouseExit") & Chr(34) & "><submit textEncoding=" & Chr(34) & Me.DefaultEncoding.WebName & Chr(34) & " format=" & Chr(34) & thisXDPAction.Format & Chr(34) & " xdpContent = " & Chr(34) & thisXDPAction.xdpContent & Chr(34) & " target = " & Chr(34) & thisXDPAction.JavaScript_URL & Chr(34) & IIf(thisXDPAction.Lock, " lock=" & Chr(34) & "1" & Chr(34), "") & IIf(thisXDPAction.EmbedPDF, " embedPDF=" & Chr(34) & "1" & Chr(34), "") & IIf(thisXDPAction.ID.Length > 0, " id=" & Chr(34) & thisXDPAction.ID & Chr(34), "") & IIf(thisXDPAction.use.Length > 0, " use=" & Chr(34) & thisXDPAction.use & Chr(34), "") & "/>" & "</event>"
                                        If IncludeTrigger Then
                                            doneTrig = True
                                        End If
                                End Select
                            End If
                        End If
                    End If
                    cntr += 1
                Next
                cntr = 0
            End If
        Next
        Return s + ""
    End Function
    ''' <summary>
    ''' Joins the text of the six per-type getters in a fixed order: submit, reset, hide,
    ''' JavaScript, named, then import-data. Each is called with False and FDFEnter. The hide, named
    ''' and import-data getters also get True as their third argument.
    ''' </summary>
    Private Function FDFGetRemainingActions(Optional ByVal includeTrigger As Boolean = False) As String
        Dim s As String = ""
        Dim cnt As Integer = 0

        cnt = 0
        s += FDFGetSubmitActions(False, FDFActionTrigger.FDFEnter) + FDFGetResetActions(False, FDFActionTrigger.FDFEnter) + FDFGetHideActions(False, FDFActionTrigger.FDFEnter, True) + FDFGetJSActions(False, FDFActionTrigger.FDFEnter) + FDFGetNamedActions(False, FDFActionTrigger.FDFEnter, True) + FDFGetImportDataActions(False, FDFActionTrigger.FDFEnter, True)
        s = s + ""
        Return s
    End Function
    ''' <summary>
    ''' Returns True at the first non-exported submit entry for the field. If the list has entries
    ''' but none match, the function ends without a Return, and VB gives the Boolean default, False.
    ''' </summary>
    Private Function FDFHasSubmitAction(ByVal FieldName As String) As Boolean
        Dim ff1 As FDFActions
        If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
            For Each ff1 In _FDF(_CurFDFDoc).struc_FDFActions
                If ff1.FieldName = FieldName And ff1.ActionType = ActionTypes.Submit And Not ff1.Exported Then
                    Return True
                End If
            Next
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same search as FDFHasSubmitAction, but for entries whose ActionType is JavaScript. It also
    ''' falls through to False when no entry matches.
    ''' </summary>
    Private Function FDFHasJSAction(ByVal FieldName As String) As Boolean
        Dim ff1 As FDFActions
        If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
            For Each ff1 In _FDF(_CurFDFDoc).struc_FDFActions
                If ff1.FieldName = FieldName And ff1.ActionType = ActionTypes.JavaScript And Not ff1.Exported Then
                    Return True
                End If
            Next
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Tests the list for Nothing rather than for Count. An empty list loops zero times and also
    ''' ends with the default False. Any trigger counts here, not just the one being written.
    ''' </summary>
    Private Function FDFHasHideActions(ByVal FieldName As String) As Boolean
        Dim ff1 As FDFHideAction
        If (_FDF(_CurFDFDoc).struc_HideActions IsNot Nothing) Then
            For Each ff1 In _FDF(_CurFDFDoc).struc_HideActions
                If ff1.FieldName = FieldName And Not ff1.Exported Then
                    Return True
                End If
            Next
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same rule as FDFHasHideActions, applied to the import-data list. Any non-exported entry with
    ''' the field name gives True.
    ''' </summary>
    Private Function FDFHasImportDataActions(ByVal FieldName As String) As Boolean
        Dim ff1 As FDFImportDataAction
        If (_FDF(_CurFDFDoc).struc_ImportDataAction IsNot Nothing) Then
            For Each ff1 In _FDF(_CurFDFDoc).struc_ImportDataAction
                If ff1.FieldName = FieldName And Not ff1.Exported Then
                    Return True
                End If
            Next
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same rule as FDFHasHideActions, applied to the named-action list.
    ''' </summary>
    Private Function FDFHasNamedActions(ByVal FieldName As String) As Boolean
        Dim ff1 As FDFNamedAction
        If (_FDF(_CurFDFDoc).struc_NamedActions IsNot Nothing) Then
            For Each ff1 In _FDF(_CurFDFDoc).struc_NamedActions
                If ff1.FieldName = FieldName And Not ff1.Exported Then
                    Return True
                End If
            Next
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Records a submit action that posts to theURL when the field's trigger fires. It either
    ''' rewrites an existing submit entry for the field or appends a new FDFActions entry. Any
    ''' exception is recorded through _FDFErrors as an internal error, not rethrown to the caller.
    ''' </summary>
    Private Sub FDFAddSubmitAction(FieldName As String, whichTrigger As FDFActionTrigger, theURL As String)
        Dim alreadyThere As Boolean
        Dim i As Integer
        Dim ff1 As FDFActions
        Try
            Select Case whichTrigger
                ' Only these six mouse and focus triggers are accepted for a submit action.
                Case FDFActionTrigger.FDFEnter, FDFActionTrigger.FDFExit, FDFActionTrigger.FDFDown, FDFActionTrigger.FDFUp, FDFActionTrigger.FDFOnFocus, FDFActionTrigger.FDFOnBlur
                    alreadyThere = False
                Case Else
                    ' Any other trigger records a bad-parameter error. The Select does not leave
                    ' the method, so the lookup below still runs.
                    _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcBadParameter, "Error: SubmitAction must use FDFActionTrigger [FDFEnter, FDFExit, FDFOnBlur, FDFOnFocus, FDFUp, FDFDown] only", "FDFDoc.FDFAddSubmitAction", 1)
            End Select

            If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
                For Each ff1 In _FDF(_CurFDFDoc).struc_FDFActions
                    If (ff1.FieldName = FieldName) And ff1.ActionType = ActionTypes.Submit Then
                        ' The first submit action with this field name is rewritten through ff1,
                        ' whatever its trigger, and the method returns. The exception is an Up
                        ' request meeting a non-Up entry: it jumps to c0 and appends a new entry
                        ' instead.
                        If (whichTrigger = FDFActionTrigger.FDFUp And ff1.Trigger = FDFActionTrigger.FDFUp) Or (whichTrigger <> FDFActionTrigger.FDFUp) Then
                            ' Example: an existing Up submit entry for Btn and a new Exit request.
                            ' The condition holds because whichTrigger is not Up, so that entry
                            ' becomes Exit with the new URL. An Up request meeting an Enter entry
                            ' appends a second entry instead.
                            ff1.FieldName = FieldName
                            ff1.Trigger = whichTrigger
                            ff1.JavaScript_URL = theURL
                            ff1.ActionType = ActionTypes.Submit
                            Exit Sub
                        Else
                            alreadyThere = False
                            GoTo c0
                        End If
                    End If
                    i += 1
                Next
            End If
c0:
            If (alreadyThere) Then
            Else
                ' A non-empty list always receives the new entry, even for an empty FieldName. An
                ' empty list receives it only when FieldName is not "".
                If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
                    Dim ff As New FDFActions
                    ff.FieldName = FieldName
                    ff.Trigger = whichTrigger
                    ff.JavaScript_URL = theURL
                    ff.ActionType = ActionTypes.Submit
                    _FDF(_CurFDFDoc).struc_FDFActions.Add(ff)
                Else
                    If (FieldName <> "") Then
                        Dim ff As New FDFActions
                        ff.FieldName = FieldName
                        ff.Trigger = whichTrigger
                        ff.JavaScript_URL = theURL
                        ff.ActionType = ActionTypes.Submit
                        _FDF(_CurFDFDoc).struc_FDFActions.Add(ff)
                    End If

                End If
            End If
            Array.Sort(_FDF(_CurFDFDoc).struc_FDFActions.ToArray)
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFApp.FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub
End Class
