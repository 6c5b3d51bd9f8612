' Builds PDF action-dictionary text for the current FDF document, read from _FDF(_CurFDFDoc):
' JavaScript, submit, import-data, named and hide actions, plus document-level import scripts.
' Per-field getters pick unexported entries for one field, and bulk getters pick entries across
' all fields. Each entry is written either under /A for mouse-up or nested in an /AA dictionary
' keyed by ReturnTriggerString. Action getters set Exported on every entry they write, and their
' filters skip flagged entries unless IncludeExported is passed, so the order of calls decides
' which caller writes a given action. A Trigger of FDFEnter, the default, matches every trigger
' rather than only Enter.
Option Explicit On

Imports System
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Collections
Imports System.Web

Partial Public Class FDFDoc_Class
    Implements IDisposable

#Region "Actions"
    ''' <summary>
    ''' Maps a trigger to its key inside an /AA dictionary, for example FDFExit to "X" and
    ''' FDFOnFocus to "Fo". FDFUp gives an empty key because the callers write mouse-up actions
    ''' under /A and only call this for other triggers; unknown values also give an empty string.
    ''' </summary>
    Private Function ReturnTriggerString(ByVal whichTrigger As FDFActionTrigger) As String

        Select Case whichTrigger
            Case FDFActionTrigger.FDFEnter
                Return "E"
            Case FDFActionTrigger.FDFExit
                Return "X"
            Case FDFActionTrigger.FDFDown
                Return "D"
            Case FDFActionTrigger.FDFUp
                Return ""
            Case FDFActionTrigger.FDFOnFocus
                Return "Fo"
            Case FDFActionTrigger.FDFOnBlur
                Return "Bl"
            Case FDFActionTrigger.FDFCalculate
                Return "C"
            Case FDFActionTrigger.FDFFormat
                Return "F"
            Case FDFActionTrigger.FDFKeystroke
                Return "K"
            Case FDFActionTrigger.FDFValidate
                Return "V"
            Case Else
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' Returns the unexported JavaScript actions attached to FieldName, joined in list order. With
    ''' IncludeTrigger False only the bare &lt;&lt; /S /JavaScript ... &gt;&gt; dictionaries come
    ''' back, for a caller that supplies its own /A or /AA wrapper.
    ''' </summary>
    Private Function FDFGetJSAction(ByVal FieldName As String, Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter, Optional ByVal IncludeTrigger As Boolean = True) As String

        Dim intCount As Integer
        Dim strXFDFActionString As String = ""

        ' Count is read directly, so struc_FDFActions must already exist; the getters for the
        ' other lists test for Nothing instead.
        If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then

            intCount = 0

            For Each whichFDFAction As FDFActions In _FDF(_CurFDFDoc).struc_FDFActions

                ' Non-short-circuit And evaluates all three tests for every entry; only unexported
                ' JavaScript entries for this field name pass.
                If whichFDFAction.FieldName = FieldName And whichFDFAction.ActionType = ActionTypes.JavaScript And whichFDFAction.Exported = False Then

                    ' FDFEnter works as a wildcard: the default argument accepts an action with
                    ' any trigger, so asking for Enter also returns Exit, Keystroke and other
                    ' actions.
                    If Trigger = whichFDFAction.Trigger Or Trigger = FDFActionTrigger.FDFEnter Then
                        Select Case whichFDFAction.Trigger
                            Case FDFActionTrigger.FDFUp

                                ' Mouse-up goes straight under /A, and the inner IIf is always "A"
                                ' in this branch. Example with IncludeTrigger True and code
                                ' app.alert(1): " /A << /S /JavaScript /JS (app.alert(1)) >> ".
                                strXFDFActionString += IIf(IncludeTrigger, " /" & IIf(whichFDFAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & "", "") & " << /S /JavaScript /JS (" & whichFDFAction.JavaScript_URL & ") >> "

                            Case Else

                                ' Other triggers are nested in /AA under their trigger key;
                                ' FDFExit gives " /AA << /X << /S /JavaScript /JS (app.alert(1))
                                ' >> >> ". Without the trigger, both the opening "/AA << /X" and
                                ' the closing ">> " are left out, leaving only the action
                                ' dictionary.
                                strXFDFActionString += IIf(IncludeTrigger, " /" & IIf(whichFDFAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & "" & " << /" & ReturnTriggerString(whichFDFAction.Trigger), "") & " << /S /JavaScript /JS (" & whichFDFAction.JavaScript_URL & ") >> " & IIf(IncludeTrigger, ">> ", "")
                        End Select

                        ' Marks the entry as written; the filters in this region skip entries with
                        ' this flag unless IncludeExported is passed.
                        whichFDFAction.Exported = True
                    End If
                End If

                intCount += 1

            Next
        End If

        Return strXFDFActionString & ""

    End Function

    ''' <summary>
    ''' Works like FDFGetJSAction but over struc_ImportDataAction, writing /ImportData with FileName
    ''' as /F. The Trigger argument is not consulted, so every unexported import entry for the field
    ''' is returned, whatever its trigger.
    ''' </summary>
    Private Function FDFGetImportDataAction(ByVal FieldName As String, Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter, Optional ByVal IncludeTrigger As Boolean = True) As String

        Dim intCount As Integer
        Dim strXFDFActionString As String = ""

        If _FDF(_CurFDFDoc).struc_ImportDataAction Is Nothing = False Then

            intCount = 0

            For Each whichFDFAction As FDFImportDataAction In _FDF(_CurFDFDoc).struc_ImportDataAction

                If whichFDFAction.FieldName = FieldName And whichFDFAction.Exported = False Then

                    Select Case whichFDFAction.Trigger

                        Case FDFActionTrigger.FDFUp

                            strXFDFActionString += IIf(IncludeTrigger, " /" & IIf(whichFDFAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & "", "") & " << /S /ImportData /F (" & whichFDFAction.FileName & ") >> "

                        Case Else

                            ' For FDFDown and file data.fdf this gives " /AA << /D << /S
                            ' /ImportData /F (data.fdf) >> >>"; this wrapper closes without a
                            ' trailing space.
                            strXFDFActionString += IIf(IncludeTrigger, " /" & IIf(whichFDFAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & "" & " << /" & ReturnTriggerString(whichFDFAction.Trigger), "") & " << /S /ImportData /F (" & whichFDFAction.FileName & ") >> " & IIf(IncludeTrigger, ">>", "")

                    End Select

                    whichFDFAction.Exported = True

                End If

                intCount += 1

            Next
        End If

        Return strXFDFActionString & ""

    End Function

    ''' <summary>
    ''' Bulk form across all fields. An entry is written if it is already exported and
    ''' IncludeExported is True, whatever its trigger, or if it is unexported and passes the trigger
    ''' filter, where FDFEnter again means any trigger.
    ''' </summary>
    Private Function FDFGetImportDataActions(Optional ByVal IncludeExported As Boolean = False, Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter, Optional ByVal IncludeTrigger As Boolean = True) As String


        Dim intCount As Integer
        Dim strXFDFActionString As String = ""

        If _FDF(_CurFDFDoc).struc_ImportDataAction Is Nothing = False Then

            intCount = 0

            For Each whichFDFAction As FDFImportDataAction In _FDF(_CurFDFDoc).struc_ImportDataAction

                If (whichFDFAction.Exported And IncludeExported) Or (Not whichFDFAction.Exported And (Trigger = whichFDFAction.Trigger Or Trigger = FDFActionTrigger.FDFEnter)) Then

                    Select Case whichFDFAction.Trigger
                        Case FDFActionTrigger.FDFUp

                            strXFDFActionString += IIf(IncludeTrigger, " /" & IIf(whichFDFAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & "", "") & " << /S /ImportData /F (" & whichFDFAction.FileName & ") >> "

                        Case Else

                            strXFDFActionString += IIf(IncludeTrigger, " /" & IIf(whichFDFAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & "" & " << /" & ReturnTriggerString(whichFDFAction.Trigger), "") & " << /S /ImportData /F (" & whichFDFAction.FileName & ") >> " & IIf(IncludeTrigger, ">> ", "")

                    End Select
                    whichFDFAction.Exported = True

                End If

                intCount += 1

            Next
        End If

        Return strXFDFActionString & ""

    End Function


    ''' <summary>
    ''' Collects import scripts whose Before flag equals the argument. With iText True, each script
    ''' is returned as raw code on its own line; otherwise each becomes a /Before(code) or
    ''' /After(code) fragment. Scripts are not marked exported, so repeated calls return the same
    ''' text.
    ''' </summary>
    Private Function FDFGetImportJSAction(Optional ByVal Before As Boolean = False, Optional ByVal iText As Boolean = False) As String

        Dim intCount As Integer
        Dim strXFDFActionString As String = ""

        If _FDF(_CurFDFDoc).struc_ImportScripts Is Nothing = False Then

            intCount = 0
            For Each whichFDFScript As FDFImportScript In _FDF(_CurFDFDoc).struc_ImportScripts

                ' String.Concat turns a Nothing ScriptCode into an empty string, so null and empty
                ' scripts are both skipped.
                If whichFDFScript.Before = Before And (String.Concat(whichFDFScript.ScriptCode, "") <> "") Then

                    If iText Then

                        strXFDFActionString += Environment.NewLine & whichFDFScript.ScriptCode

                    Else

                        ' Before True with code a=1 gives "/Before(a=1) ", with no leading space,
                        ' unlike the fragments in FDFGetImportJSActions.
                        strXFDFActionString += IIf(whichFDFScript.Before, "/Before", "/After") & "(" & whichFDFScript.ScriptCode & ") "

                    End If

                End If

                intCount += 1

            Next
        End If

        Return strXFDFActionString & ""

    End Function

    ''' <summary>
    ''' Collects every non-empty import script in list order, whatever its Before flag, in the same
    ''' two output modes as FDFGetImportJSAction.
    ''' </summary>
    Private Function FDFGetImportJSActions(Optional ByVal IncludeBrackets As Boolean = False, Optional ByVal iText As Boolean = False) As String

        Dim intCount As Integer
        Dim strXFDFActionString As String = ""

        If _FDF(_CurFDFDoc).struc_ImportScripts Is Nothing = False Then

            intCount = 0
            For Each whichFDFScript As FDFImportScript In _FDF(_CurFDFDoc).struc_ImportScripts

                If (String.Concat(whichFDFScript.ScriptCode, "") <> "") Then

                    If iText Then

                        strXFDFActionString += Environment.NewLine & whichFDFScript.ScriptCode

                    Else

                        strXFDFActionString += " /" & IIf(whichFDFScript.Before, "Before", "After") & "(" & whichFDFScript.ScriptCode & ") "
                        ' Only fragments added in the non-iText branch are counted, so in iText
                        ' mode the bracket step below never runs.
                        intCount += 1

                    End If

                End If

            Next

            ' With scripts (Before, a=1) and (After, b=2) and IncludeBrackets True, the result is
            ' "<<  /Before(a=1)  /After(b=2)  >> ". When no script is non-empty, the result stays
            ' empty rather than becoming an empty dictionary.
            If intCount > 0 Then
                If IncludeBrackets Then
                    strXFDFActionString = "<< " & strXFDFActionString & " >> "
                Else
                    strXFDFActionString = "" & strXFDFActionString & ""
                End If
            End If
        End If

        Return strXFDFActionString & ""

    End Function

    ''' <summary>
    ''' Submit counterpart of FDFGetJSAction: picks ActionTypes.Submit entries for the field and
    ''' writes their JavaScript_URL value as the /F target of a /SubmitForm action.
    ''' </summary>
    Private Function FDFGetSubmitAction(ByVal FieldName As String, Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter, Optional ByVal IncludeTrigger As Boolean = True) As String

        Dim intCount As Integer
        Dim strXFDFActionString As String = ""

        If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then

            intCount = 0

            For Each whichFDFAction As FDFActions In _FDF(_CurFDFDoc).struc_FDFActions

                If whichFDFAction.FieldName = FieldName And whichFDFAction.ActionType = ActionTypes.Submit And whichFDFAction.Exported = False Then

                    If Trigger = whichFDFAction.Trigger Or Trigger = FDFActionTrigger.FDFEnter Then
                        Select Case whichFDFAction.Trigger

                            Case FDFActionTrigger.FDFUp

                                strXFDFActionString += IIf(IncludeTrigger, " /" & IIf(whichFDFAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & "", "") & " << /S /SubmitForm /F (" & whichFDFAction.JavaScript_URL & ") >> "

                            Case Else

                                strXFDFActionString += IIf(IncludeTrigger, " /" & IIf(whichFDFAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & "" & " << /" & ReturnTriggerString(whichFDFAction.Trigger), "") & " << /S /SubmitForm /F (" & whichFDFAction.JavaScript_URL & ") >> " & IIf(IncludeTrigger, ">> ", "")

                        End Select

                        whichFDFAction.Exported = True

                    End If

                End If

                intCount += 1

            Next
        End If

        Return strXFDFActionString & ""

    End Function

    ''' <summary>
    ''' Works like FDFGetJSAction over struc_NamedActions. Name is written as a PDF name after "/N
    ''' /", not inside parentheses.
    ''' </summary>
    Private Function FDFGetNamedAction(ByVal FieldName As String, Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter, Optional ByVal IncludeTrigger As Boolean = True) As String

        Dim intCount As Integer
        Dim strXFDFActionString As String = ""

        If _FDF(_CurFDFDoc).struc_NamedActions Is Nothing = False Then

            intCount = 0

            For Each whichFDFAction As FDFNamedAction In _FDF(_CurFDFDoc).struc_NamedActions

                If whichFDFAction.FieldName = FieldName And whichFDFAction.Exported = False Then

                    If Trigger = whichFDFAction.Trigger Or Trigger = FDFActionTrigger.FDFEnter Then
                        Select Case whichFDFAction.Trigger

                            Case FDFActionTrigger.FDFUp

                                ' A mouse-up entry named NextPage gives " /A << /S /Named /N
                                ' /NextPage >> ".
                                strXFDFActionString += IIf(IncludeTrigger, " /" & IIf(whichFDFAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & "", "") & " << /S /Named /N /" & whichFDFAction.Name & " >> "

                            Case Else

                                strXFDFActionString += IIf(IncludeTrigger, " /" & IIf(whichFDFAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & "" & " << /" & ReturnTriggerString(whichFDFAction.Trigger), "") & " << /S /Named /N /" & whichFDFAction.Name & " >> " & IIf(IncludeTrigger, ">> ", "")

                        End Select

                        whichFDFAction.Exported = True
                    End If
                End If

                intCount += 1

            Next
        End If

        Return strXFDFActionString & ""

    End Function

    ''' <summary>
    ''' Bulk counterpart of FDFGetNamedAction, using the same selection rule as
    ''' FDFGetImportDataActions.
    ''' </summary>
    Private Function FDFGetNamedActions(Optional ByVal IncludeExported As Boolean = False, Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter, Optional ByVal IncludeTrigger As Boolean = True) As String


        Dim intCount As Integer
        Dim strXFDFActionString As String = ""

        If _FDF(_CurFDFDoc).struc_NamedActions Is Nothing = False Then

            intCount = 0

            For Each whichFDFAction As FDFNamedAction In _FDF(_CurFDFDoc).struc_NamedActions

                If (whichFDFAction.Exported And IncludeExported) Or (Not whichFDFAction.Exported And (Trigger = whichFDFAction.Trigger Or Trigger = FDFActionTrigger.FDFEnter)) Then

                    Select Case whichFDFAction.Trigger
                        Case FDFActionTrigger.FDFUp

                            strXFDFActionString += IIf(IncludeTrigger, " /" & IIf(whichFDFAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & "", "") & " << /S /Named /N /" & whichFDFAction.Name & " >> "

                        Case Else

                            strXFDFActionString += IIf(IncludeTrigger, " /" & IIf(whichFDFAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & "" & " << /" & ReturnTriggerString(whichFDFAction.Trigger), "") & " << /S /Named /N /" & whichFDFAction.Name & " >> " & IIf(IncludeTrigger, ">>", "")

                    End Select
                    whichFDFAction.Exported = True

                End If

                intCount += 1

            Next
        End If

        Return strXFDFActionString & ""

    End Function

    ''' <summary>
    ''' Per-field hide actions from struc_HideActions: Target becomes /T, and the Hide flag decides
    ''' whether "/H false" is added.
    ''' </summary>
    Private Function FDFGetHideAction(ByVal FieldName As String, Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter, Optional ByVal IncludeTrigger As Boolean = True) As String

        Dim intCount As Integer
        Dim strXFDFActionString As String = ""

        If _FDF(_CurFDFDoc).struc_HideActions Is Nothing = False Then

            intCount = 0

            For Each whichFDFAction As FDFHideAction In _FDF(_CurFDFDoc).struc_HideActions

                If whichFDFAction.FieldName = FieldName And whichFDFAction.Exported = False Then

                    If Trigger = whichFDFAction.Trigger Or Trigger = FDFActionTrigger.FDFEnter Then
                        Select Case whichFDFAction.Trigger

                            Case FDFActionTrigger.FDFUp

                                ' /H is written only when Hide is False, because a hide action
                                ' hides by default. Target TextBox1 with Hide False on mouse-up
                                ' gives " /A << /S /Hide /T (TextBox1) /H false >> ".
                                strXFDFActionString += IIf(IncludeTrigger, " /" & IIf(whichFDFAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & "", "") & " << /S /Hide /T (" & whichFDFAction.Target & ") " & IIf(whichFDFAction.Hide = True, "", "/H false") & " >> "

                            Case Else

                                strXFDFActionString += IIf(IncludeTrigger, " /" & IIf(whichFDFAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & "" & " << /" & ReturnTriggerString(whichFDFAction.Trigger), "") & " << /S /Hide /T (" & whichFDFAction.Target & ") " & IIf(whichFDFAction.Hide = True, "", "/H false") & " >> " & IIf(IncludeTrigger, ">> ", "")

                        End Select

                        whichFDFAction.Exported = True

                    End If

                End If

                intCount += 1

            Next
        End If

        Return strXFDFActionString & ""

    End Function

    ''' <summary>
    ''' Bulk hide actions across all fields, picked like FDFGetImportDataActions and formatted like
    ''' FDFGetHideAction.
    ''' </summary>
    Private Function FDFGetHideActions(Optional ByVal IncludeExported As Boolean = False, Optional ByVal Trigger As FDFActionTrigger = FDFActionTrigger.FDFEnter, Optional ByVal IncludeTrigger As Boolean = True) As String


        Dim intCount As Integer
        Dim strXFDFActionString As String = ""

        If _FDF(_CurFDFDoc).struc_HideActions Is Nothing = False Then

            intCount = 0

            For Each whichFDFAction As FDFHideAction In _FDF(_CurFDFDoc).struc_HideActions

                If (whichFDFAction.Exported And IncludeExported) Or (Not whichFDFAction.Exported And (Trigger = whichFDFAction.Trigger Or Trigger = FDFActionTrigger.FDFEnter)) Then

                    Select Case whichFDFAction.Trigger
                        Case FDFActionTrigger.FDFUp

                            strXFDFActionString += IIf(IncludeTrigger, " /" & IIf(whichFDFAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & "", "") & " << /S /Hide /T (" & whichFDFAction.Target & ") " & IIf(whichFDFAction.Hide = True, "", "/H false") & " >> "

                        Case Else

                            strXFDFActionString += IIf(IncludeTrigger, " /" & IIf(whichFDFAction.Trigger = FDFActionTrigger.FDFUp, "A", "AA") & "" & " << /" & ReturnTriggerString(whichFDFAction.Trigger), "") & " << /S /Hide /T (" & whichFDFAction.Target & ") " & IIf(whichFDFAction.Hide = True, "", "/H false") & " >> " & IIf(IncludeTrigger, ">> ", "")

                    End Select
                    whichFDFAction.Exported = True

                End If

                intCount += 1

            Next
        End If

        Return strXFDFActionString & ""

    End Function


#End Region

End Class
