Imports System.Data.OleDb
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Text.RegularExpressions
Imports System.Web.HttpUtility

Imports iTextSharp.text


Partial Public Class FDFDoc_Class : Implements IDisposable
#Region " Variables "
#End Region

#Region " Document JavaScripts "

#Region " Add Doc JavaScripts "
    ''' <summary>
    ''' Gets the fields of the current document, all of them or only the named ones
    ''' </summary>
    ''' <param name="FieldNames">Field names separated only by a single ;</param>
    Function FDFGetFields(Optional ByVal FieldNames As String = "") As FDFField()
        ' An empty FieldNames returns the current document's whole field list. Otherwise only
        ' fields whose names appear in the ;-separated list are returned.
        Dim bAllFields As Boolean = False
        Dim FDFGetFieldsList As List(Of FDFField) = New List(Of FDFField)
        Dim i As Integer
        Try
            If FieldNames = "" Then ' get all fields
                Return _FDF(_CurFDFDoc).struc_FDFFields.ToArray
            End If
            Dim tmp_FieldNames As String = FieldNames
            Dim strArr As String()
            ' Names are not trimmed, so "a; b" looks for " b". A name listed twice returns its
            ' field twice, and a name that matches nothing adds nothing.
            strArr = tmp_FieldNames.Split(";"c)
            i = 0
            For Each item As String In strArr
                For Each FDFField1 As FDFField In _FDF(_CurFDFDoc).struc_FDFFields
                    ' Errors while comparing one field are swallowed here so that one bad entry
                    ' does not stop the rest of the search.
                    Try
                        ' The comparison ignores case: "Name" matches a field called "NAME".
                        If item.ToLower = FDFField1.FieldName.ToLower Then FDFGetFieldsList.Add(FDFField1)
                    Catch ex As Exception
                    End Try
                Next
                i += 1
            Next
            Return FDFGetFieldsList.ToArray
        Catch ex As Exception
            ' After a logged error, the caller still gets whatever fields were matched before the
            ' failure.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
        Return FDFGetFieldsList.ToArray
    End Function

    ''' <summary>
    ''' Enables you to specify a javascript script to be imported as the JavaScript before import script for the document. This script will only be imported if the FDF application is set to import JavaScripts.
    ''' </summary>
    ''' <param name="bstrScript">Holds a valid JavaScript statement.</param>
    ''' <param name="bBefore">True means that the imported JavaScript will run before the JavaScript for the document. If False, the imported JavaScript will be run after the document's script.</param>
    ''' <remarks>Destructive : No
    ''' Overrule : Yes</remarks>
    Sub FDFSetOnImportJavaScript(ByVal bstrScript As String, ByVal bBefore As Boolean)
        Dim FoundDocScript As Boolean
        Try
            ' Both character passes run, in this order, before the script is compared or stored.
            ' The stored text is what they return.
            bstrScript = FDFCheckCharReverse(bstrScript)
            bstrScript = FDFCheckChar(bstrScript)
            Dim i As Integer = 0
            Dim struc_ImportScript As FDFImportScript
            If _FDF(_CurFDFDoc).struc_ImportScripts IsNot Nothing Then
                ' Only the first import script is examined, because both branches leave the loop
                ' on the first pass. The first entry is replaced only when it has the same Before
                ' flag and a non-empty script.
                For Each struc_ImportScript In _FDF(_CurFDFDoc).struc_ImportScripts
                    If struc_ImportScript.Before = bBefore And struc_ImportScript.ScriptCode <> "" Then
                        ' overrule
                        struc_ImportScript.Before = bBefore
                        struc_ImportScript.ScriptCode = bstrScript
                        FoundDocScript = True
                        Exit Sub
                    Else
                        FoundDocScript = False
                        Exit For
                    End If
                Next
            End If
            If Not FoundDocScript Then
                If _FDF(_CurFDFDoc).struc_ImportScripts IsNot Nothing Then
                    ' At most two import scripts are kept. Once two exist, a call that does not
                    ' overrule the first adds nothing and logs no error.
                    If _FDF(_CurFDFDoc).struc_ImportScripts.Count < 2 Then
                        Dim TmpDocScript As FDFImportScript = New FDFImportScript
                        ' With an existing list, an empty script is stored as well.
                        TmpDocScript.ScriptCode = bstrScript
                        TmpDocScript.Before = bBefore
                        _FDF(_CurFDFDoc).struc_ImportScripts.Add(TmpDocScript)
                    End If
                Else
                    If bstrScript <> "" Then
                        Dim TmpDocScript As FDFImportScript = New FDFImportScript
                        TmpDocScript.ScriptCode = bstrScript
                        TmpDocScript.Before = bBefore
                        _FDF(_CurFDFDoc).struc_ImportScripts = New List(Of FDFImportScript)
                        _FDF(_CurFDFDoc).struc_ImportScripts.Add(TmpDocScript)
                    End If
                End If
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub

#End Region


#End Region

#Region " Actions "

#Region " Actions "

    ''' <summary>
    ''' Sets a hide action on the document.
    ''' </summary>
    ''' <param name="FieldName">Identifies the name of the field for which you want to specify a hide action.</param>
    ''' <param name="whichTrigger">Specifies the event that triggers the action; one of FDFUp, or FDFDown, or FDFBlur, or FDFFocus</param>
    ''' <param name="bstrTheTarget">Identifies a field or fields that will be toggled between hidden and visible by this action. To hide/show a single field, bstrTheTarget can contain the name of this field. To hide/show a group of fields, bstrTheTarget can contain the root of the hierarchy of this group. For example, if the root of the hierarchy is set to a.b.c, the hide action will set visibility for the fields a.b.c.d, a.b.c.e, but not the field a.b.g. bstrTheTarget must contain a single name, either the name of a field or the name of the root of the field hierarchy.</param>
    ''' <param name="isHide">Specifies whether the field will be hidden (True) or visible (False) when the action is invoked.</param>
    ''' <remarks>Lets you specify a hide action as part of the Annotation and Action data in the FDF document.
    ''' Destructive : No
    ''' Overrule : Yes, only FDFUp trigger
    ''' The field name does not apply to the document.</remarks>
    Sub FDFSetHideAction(ByVal FieldName As String, ByVal whichTrigger As FDFActionTrigger, ByVal bstrTheTarget As String, Optional ByVal isHide As Boolean = True)
        Dim FoundHideAction As Boolean
        Try
            If _FDF(_CurFDFDoc).struc_HideActions IsNot Nothing Then
                Dim i As Integer = 0
                Dim struc_HideAction As FDFHideAction
                ' Only the first hide action with this field name is considered. Later entries for
                ' the same field are never looked at.
                For Each struc_HideAction In _FDF(_CurFDFDoc).struc_HideActions
                    If struc_HideAction.FieldName = FieldName Then
                        ' A trigger other than FDFUp replaces the first match whatever its
                        ' trigger. FDFUp replaces it only when the match is also FDFUp; otherwise
                        ' a new entry is appended below.
                        If (whichTrigger = FDFActionTrigger.FDFUp And struc_HideAction.Trigger = FDFActionTrigger.FDFUp) Or whichTrigger <> FDFActionTrigger.FDFUp Then
                            'overrule
                            struc_HideAction.FieldName = FieldName
                            struc_HideAction.Trigger = whichTrigger
                            struc_HideAction.Target = bstrTheTarget
                            struc_HideAction.Hide = isHide
                            Exit Sub
                        Else
                            FoundHideAction = False
                            Exit For
                        End If
                    End If
                    i += 1
                Next
            End If
            If FoundHideAction Then Exit Sub
            If _FDF(_CurFDFDoc).struc_HideActions IsNot Nothing Then
                ' Without a replacement, every call appends, so a field can carry several hide
                ' actions.
                Dim struc_HideAction As New FDFHideAction
                struc_HideAction.FieldName = FieldName
                struc_HideAction.Trigger = whichTrigger
                struc_HideAction.Target = bstrTheTarget
                struc_HideAction.Hide = isHide
                _FDF(_CurFDFDoc).struc_HideActions.Add(struc_HideAction)
            Else
                If FieldName <> "" And bstrTheTarget <> "" Then
                    Dim struc_HideAction As New FDFHideAction
                    struc_HideAction.FieldName = FieldName
                    struc_HideAction.Trigger = whichTrigger
                    struc_HideAction.Target = bstrTheTarget
                    struc_HideAction.Hide = isHide
                    _FDF(_CurFDFDoc).struc_HideActions = New List(Of FDFHideAction)
                    _FDF(_CurFDFDoc).struc_HideActions.Add(struc_HideAction)
                End If
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sets an import data action for this form field.
    ''' </summary>
    ''' <param name="FieldName">Identifies the field for which you want to activate an import data action.</param>
    ''' <param name="whichTrigger">Specifies the event that triggers the action; one of FDFUp, or FDFDown, or FDFBlur, or FDFFocus</param>
    ''' <param name="bstrTheFile">Identifies the FDF file that will be imported when this action is invoked by the AcroForm Plug-In.</param>
    ''' <remarks>
    ''' Destructive : No
    ''' Overrule : Yes, only FDFUp trigger
    ''' The field name does not apply to the document.
    ''' </remarks>
    Sub FDFSetImportDataAction(ByVal FieldName As String, ByVal whichTrigger As FDFActionTrigger, ByVal bstrTheFile As String)
        Dim FoundImportAction As Boolean
        Try
            If _FDF(_CurFDFDoc).struc_ImportDataAction IsNot Nothing Then
                Dim i As Integer = 0
                Dim struc_ImportAction As FDFImportDataAction
                ' Only the first import data action with this field name is considered.
                For Each struc_ImportAction In _FDF(_CurFDFDoc).struc_ImportDataAction
                    If struc_ImportAction.FieldName = FieldName Then
                        ' Same replace rule as hide actions. A non-FDFUp trigger overwrites the
                        ' first match; FDFUp overwrites only an FDFUp match and otherwise appends.
                        If (whichTrigger = FDFActionTrigger.FDFUp And struc_ImportAction.Trigger = FDFActionTrigger.FDFUp) Or whichTrigger <> FDFActionTrigger.FDFUp Then
                            'overrule
                            struc_ImportAction.FieldName = FieldName
                            struc_ImportAction.Trigger = whichTrigger
                            struc_ImportAction.FileName = bstrTheFile
                            Exit Sub
                        Else
                            FoundImportAction = False
                            Exit For
                        End If
                    End If
                    i += 1
                Next
            End If
            If FoundImportAction Then Exit Sub
            If _FDF(_CurFDFDoc).struc_ImportDataAction IsNot Nothing Then
                ' An empty file name or empty field name is stored as given.
                Dim struc_ImportAction As New FDFImportDataAction
                struc_ImportAction.FieldName = FieldName
                struc_ImportAction.Trigger = whichTrigger
                struc_ImportAction.FileName = bstrTheFile
                _FDF(_CurFDFDoc).struc_ImportDataAction.Add(struc_ImportAction)
            Else
                If FieldName <> "" Then
                    Dim struc_ImportAction As New FDFImportDataAction
                    struc_ImportAction.FieldName = FieldName
                    struc_ImportAction.Trigger = whichTrigger
                    struc_ImportAction.FileName = bstrTheFile
                    _FDF(_CurFDFDoc).struc_ImportDataAction.Add(struc_ImportAction)
                End If
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets a named-action entry on the document.
    ''' </summary>
    ''' <param name="FieldName">Identifies the field for which a named-action entry will be used. If note used, this parameter must be a NULL string. It is usually the empty string unless this action entry is to be used for the page.</param>
    ''' <param name="whichTrigger">Specifies the event that activates the action; one of FDFUp, or FDFDown, or FDFBlur, or FDFFocus</param>
    ''' <param name="theName">Holds a valid named action.</param>
    ''' <remarks>An existing named action is overwritten by this function, therfore Destructive = Yes
    ''' Overrule : Yes, only FDFUp trigger
    ''' The field name does not apply to the document.</remarks>
    Sub FDFSetNamedAction(ByVal FieldName As String, ByVal whichTrigger As FDFActionTrigger, ByVal theName As String)
        Dim FoundNamedAction As Boolean
        Try
            If _FDF(_CurFDFDoc).struc_NamedActions IsNot Nothing Then
                Dim i As Integer = 0
                Dim struc_NamedAction As FDFNamedAction
                ' Only the first named action with this field name is considered.
                For Each struc_NamedAction In _FDF(_CurFDFDoc).struc_NamedActions
                    If struc_NamedAction.FieldName = FieldName Then
                        ' Same replace rule as the other actions. Replacing overwrites the earlier
                        ' name, which is why the remarks call this destructive.
                        If (whichTrigger = FDFActionTrigger.FDFUp And struc_NamedAction.Trigger = FDFActionTrigger.FDFUp) Or whichTrigger <> FDFActionTrigger.FDFUp Then
                            'overrule
                            struc_NamedAction.FieldName = FieldName
                            struc_NamedAction.Trigger = whichTrigger
                            struc_NamedAction.Name = theName
                            Exit Sub
                        Else
                            FoundNamedAction = False
                            Exit For
                        End If
                    End If
                    i += 1
                Next
            End If
            If FoundNamedAction Then Exit Sub
            If _FDF(_CurFDFDoc).struc_NamedActions IsNot Nothing Then
                Dim struc_NamedAction As New FDFNamedAction
                struc_NamedAction.FieldName = FieldName
                struc_NamedAction.Trigger = whichTrigger
                struc_NamedAction.Name = theName
                _FDF(_CurFDFDoc).struc_NamedActions.Add(struc_NamedAction)
            Else
                If FieldName <> "" Then
                    Dim struc_NamedAction As New FDFNamedAction
                    struc_NamedAction.FieldName = FieldName
                    struc_NamedAction.Trigger = whichTrigger
                    struc_NamedAction.Name = theName
                    _FDF(_CurFDFDoc).struc_NamedActions.Add(struc_NamedAction)
                End If
            End If
        Catch ex As Exception
            ' This method logs the message text with its own location and code 1, unlike the other
            ' setters, which log the exception itself.
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, "Error: " & ex.Message, "FDFDoc.FDFSetNamedAction", 1)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a JavaScript action for this form field
    ''' </summary>
    ''' <param name="FieldName">Identifies the name of the field for which you want to specify a JavaScript action.If this parameter is NULL, then the field is assumed to be the document.</param>
    ''' <param name="whichTrigger">Specifies the event that triggers the action; one of FDFUp, or FDFDown, or FDFBlur, or FDFFocus</param>
    ''' <param name="theScript">Points to the text of the JavaScript statement to execute for the given field when the action is invoked.</param>
    ''' <remarks>Destructive : Yes
    ''' Overrule : Yes, only FDFUp trigger
    ''' The field name does not apply to the document.</remarks>
    Private Sub FDFAddJSAction(ByVal FieldName As String, ByVal whichTrigger As FDFActionTrigger, ByVal theScript As String)
        Dim FoundActions As Boolean
        Try
            If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
                Dim i As Integer = 0
                Dim struc_Action As FDFActions
                ' JavaScript, reset and URL actions share one list, so a match here may be an
                ' action of any of those types.
                For Each struc_Action In _FDF(_CurFDFDoc).struc_FDFActions
                    If struc_Action.FieldName = FieldName Then
                        ' Unlike reset and URL, this replaces only when both the new and the
                        ' existing trigger are FDFUp. Any other trigger appends a new entry.
                        If whichTrigger = FDFActionTrigger.FDFUp And struc_Action.Trigger = whichTrigger Then
                            ' overrule
                            struc_Action.FieldName = FieldName
                            struc_Action.Trigger = whichTrigger
                            struc_Action.JavaScript_URL = theScript
                            ' Replacing also turns the matched action, whatever its type, into a
                            ' JavaScript action.
                            struc_Action.ActionType = ActionTypes.JavaScript
                            Exit Sub
                        Else
                            ' add
                            FoundActions = False
                            Exit For
                        End If
                    End If
                    i += 1
                Next
            End If
            If FoundActions Then Exit Sub
            ' While the list is empty, an action for an empty field name (the document) is not
            ' added. It is accepted once the list holds at least one action.
            If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
                Dim struc_Action As New FDFActions
                struc_Action.FieldName = FieldName
                struc_Action.Trigger = whichTrigger
                struc_Action.JavaScript_URL = theScript
                struc_Action.ActionType = ActionTypes.JavaScript
                _FDF(_CurFDFDoc).struc_FDFActions.Add(struc_Action)
            Else
                If FieldName <> "" Then
                    Dim struc_Action As New FDFActions
                    struc_Action.FieldName = FieldName
                    struc_Action.Trigger = whichTrigger
                    struc_Action.JavaScript_URL = theScript
                    struc_Action.ActionType = ActionTypes.JavaScript
                    _FDF(_CurFDFDoc).struc_FDFActions.Add(struc_Action)
                End If
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets a reset form action on the document.
    ''' </summary>
    ''' <param name="FieldName">Identifies the name of the field for which a reset action will be active. If NULL, then the field name value will be ignored. It is usually the empty string unless this action entry is to be used for the page.</param>
    ''' <param name="whichTrigger">Specifies the event that triggers the action; one of FDFUp, or FDFDown, or FDFBlur, or FDFFocus</param>
    ''' <remarks>Destructive : Yes
    ''' Overrule : Yes, only FDFUp trigger
    ''' The field name does not apply to the document. </remarks>
    Sub FDFSetResetFormAction(ByVal FieldName As String, ByVal whichTrigger As FDFActionTrigger)
        Dim FoundActions As Boolean
        Try
            If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
                Dim i As Integer = 0
                Dim struc_Action As FDFActions
                ' The list also holds JavaScript and URL actions for this field; only a reset
                ' action is replaced.
                For Each struc_Action In _FDF(_CurFDFDoc).struc_FDFActions
                    If struc_Action.FieldName = FieldName And struc_Action.ActionType = ActionTypes.Reset Then
                        ' And binds tighter than Or here, giving (both FDFUp) Or (new trigger not
                        ' FDFUp), the same rule as hide actions.
                        If whichTrigger = FDFActionTrigger.FDFUp And struc_Action.Trigger = FDFActionTrigger.FDFUp Or whichTrigger <> FDFActionTrigger.FDFUp Then
                            ' overrule
                            struc_Action.FieldName = FieldName
                            struc_Action.Trigger = whichTrigger
                            struc_Action.ActionType = ActionTypes.Reset
                            Exit Sub
                        Else
                            ' add
                            FoundActions = False
                            Exit For
                        End If
                    End If
                    i += 1
                Next
            End If
            If FoundActions Then Exit Sub
            If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
                Dim struc_Action As New FDFActions
                struc_Action.FieldName = FieldName
                struc_Action.Trigger = whichTrigger
                struc_Action.ActionType = ActionTypes.Reset
                _FDF(_CurFDFDoc).struc_FDFActions.Add(struc_Action)
            Else
                ' While the list is empty, an empty field name adds nothing.
                If FieldName <> "" Then
                    Dim struc_Action As New FDFActions
                    struc_Action.FieldName = FieldName
                    struc_Action.Trigger = whichTrigger
                    struc_Action.ActionType = ActionTypes.Reset
                    _FDF(_CurFDFDoc).struc_FDFActions.Add(struc_Action)
                End If
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets a URI action for this form field.
    ''' </summary>
    ''' <param name="FieldName">Identifies the name of the field for which you want to specify a URI action.</param>
    ''' <param name="whichTrigger">Specifies the event that activates the action; one of FDFUp, or FDFDown, or FDFBlur, or FDFFocus</param>
    ''' <remarks>New URL is complete overwritten by this function, therfore Destructive = Yes
    ''' Overrule : Yes, only FDFUp trigger
    ''' The field name does not apply to the document.</remarks>
    Sub FDFSetURIAction(ByVal FieldName As String, ByVal whichTrigger As FDFActionTrigger, ByVal URl As String)
        Dim FoundActions As Boolean
        Try
            If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
                Dim i As Integer = 0
                Dim struc_Action As FDFActions
                ' Only the first URL action with this field name is considered.
                For Each struc_Action In _FDF(_CurFDFDoc).struc_FDFActions
                    If struc_Action.FieldName = FieldName And struc_Action.ActionType = ActionTypes.URL Then
                        ' A non-FDFUp trigger replaces that action, whatever its trigger.
                        If whichTrigger = FDFActionTrigger.FDFUp And struc_Action.Trigger = FDFActionTrigger.FDFUp Or whichTrigger <> FDFActionTrigger.FDFUp Then
                            ' overrule
                            struc_Action.FieldName = FieldName
                            struc_Action.Trigger = whichTrigger
                            struc_Action.JavaScript_URL = URl
                            struc_Action.ActionType = ActionTypes.URL
                            FoundActions = True
                            Exit Sub
                        Else
                            ' add
                            FoundActions = False
                            Exit For
                        End If
                    End If
                    i += 1
                Next
            End If
            If FoundActions Then Exit Sub
            If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
                Dim struc_Action As New FDFActions
                struc_Action.FieldName = FieldName
                struc_Action.Trigger = whichTrigger
                struc_Action.JavaScript_URL = URl
                struc_Action.ActionType = ActionTypes.URL
                _FDF(_CurFDFDoc).struc_FDFActions.Add(struc_Action)
            Else
                ' While the list is empty, an empty field name adds nothing.
                If FieldName <> "" Then
                    Dim struc_Action As New FDFActions
                    struc_Action.FieldName = FieldName
                    struc_Action.Trigger = whichTrigger
                    struc_Action.JavaScript_URL = URl
                    struc_Action.ActionType = ActionTypes.URL
                    _FDF(_CurFDFDoc).struc_FDFActions.Add(struc_Action)
                End If
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a JavaScript to the JavaScript entry of the document.
    ''' </summary>
    ''' <param name="bstrScriptName">Points to a string that identifies the script name.</param>
    ''' <param name="bstrScript">Points to the string that contains the script.</param>
    Sub FDFAddDocJavaScript(ByVal bstrScriptName As String, ByVal bstrScript As String)
        Try
            Dim FDFScript As FDFScripts
            ' The same two character passes as for import scripts run, in the same order, before
            ' storing.
            bstrScript = FDFCheckCharReverse(bstrScript)
            bstrScript = FDFCheckChar(bstrScript)

            ' Scripts are always appended. A second script with the same name does not replace the
            ' first.
            If _FDF(_CurFDFDoc).struc_DocScript IsNot Nothing Then
                FDFScript = New FDFScripts
                FDFScript.ScriptName = bstrScriptName
                FDFScript.ScriptCode = bstrScript
                _FDF(_CurFDFDoc).struc_DocScript.Add(FDFScript)
            Else
                If bstrScriptName <> "" Then
                    FDFScript = New FDFScripts
                    FDFScript.ScriptName = bstrScriptName
                    FDFScript.ScriptCode = bstrScript
                    _FDF(_CurFDFDoc).struc_DocScript = New List(Of FDFScripts)
                    _FDF(_CurFDFDoc).struc_DocScript.Add(FDFScript)
                End If
            End If

        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Get all javascripts from the JavaScript dictionaries of the PDFDocument
    ''' </summary>
    Private Function GetDocJavaScripts(Optional ByVal iText As Boolean = True) As String
        Dim AllScripts As String = ""
        Try
            If _FDF(_CurFDFDoc).struc_DocScript IsNot Nothing Then
                For Each struc_DocScript As FDFScripts In _FDF(_CurFDFDoc).struc_DocScript
                    ' In iText mode names are dropped and each script is preceded by a new line.
                    ' Scripts "a" and "b" give NewLine & "a" & NewLine & "b", so a non-empty
                    ' result starts with a new line.
                    If iText Then
                        AllScripts = AllScripts & System.Environment.NewLine & struc_DocScript.ScriptCode
                    Else
                        ' In the other mode each named script becomes "(name) (code)", with no
                        ' separator between entries. Scripts init/x=1 and other/y=2 give "(init)
                        ' (x=1)(other) (y=2)". Scripts with an empty or Nothing name are left out.
                        If Not struc_DocScript.ScriptName = "" And Not struc_DocScript.ScriptName Is Nothing Then
                            AllScripts = AllScripts & _
                            Chr(40) & struc_DocScript.ScriptName & Chr(41) & _
                            " " & "(" & struc_DocScript.ScriptCode & ")"
                        End If
                    End If
                Next

            End If
            ' With no script list the result is "". On error "" is returned after logging.
            Return AllScripts & ""
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return ""
        End Try
    End Function

    Private Function HasDocOnImportJavaScripts() As Boolean
        Try
            ' Returns True if import scripts were found
            If _FDF(_CurFDFDoc).struc_ImportScripts.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return False
        End Try
    End Function

    Private Function HasDocJavaScripts() As Boolean
        Try
            ' Returns True if a document script was found
            If _FDF(_CurFDFDoc).struc_DocScript.Count > 0 Then
                ' True when the first document script's code is not empty.
                If _FDF(_CurFDFDoc).struc_DocScript.Count >= 1 And (Not String_IsNullOrEmpty(_FDF(_CurFDFDoc).struc_DocScript(0).ScriptCode)) And (Not String_IsNullOrEmpty(_FDF(_CurFDFDoc).struc_DocScript(0).ScriptCode)) Then
                    Return True
                End If
                Return False
            Else
                Return False
            End If
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return False
        End Try
    End Function

    Private Function HasField_SubmitActions(ByVal field_Name As String) As Boolean
        Try
            ' Returns True if an action was found
            If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
                For Each tmp_Action As FDFActions In _FDF(_CurFDFDoc).struc_FDFActions
                    ' Field names are compared ignoring case. Only Submit actions count; other
                    ' action types for the same field are skipped.
                    If tmp_Action.FieldName.ToLower = field_Name.ToLower AndAlso tmp_Action.ActionType = ActionTypes.Submit Then
                        Return True
                    End If
                Next
            End If
            Return False
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return False
        End Try
    End Function

    Private Function GetField_SubmitActionURL(ByVal field_Name As String) As String
        Try
            If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
                For Each tmp_Action As FDFActions In _FDF(_CurFDFDoc).struc_FDFActions
                    ' The first Submit action for the field wins, and its JavaScript_URL holds the
                    ' address.
                    If tmp_Action.FieldName.ToLower = field_Name.ToLower AndAlso tmp_Action.ActionType = ActionTypes.Submit Then
                        Return tmp_Action.JavaScript_URL
                    End If
                Next
            End If
            ' No Submit action for the field gives "".
            Return ""
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            ' On error the text "False" is returned, not "".
            Return CStr(False)
        End Try
    End Function

    Private Function HasField_ResetActions(ByVal field_Name As String) As Boolean
        Try
            ' Returns True if an action was found
            If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
                For Each tmp_Action As FDFActions In _FDF(_CurFDFDoc).struc_FDFActions
                    ' Field names are compared ignoring case. Only Reset actions count.
                    If tmp_Action.FieldName.ToLower = field_Name.ToLower AndAlso tmp_Action.ActionType = ActionTypes.Reset Then
                        Return True
                    End If
                Next
            End If
            Return False
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return False
        End Try
    End Function

    Private Function HasField_URLActions(ByVal field_Name As String) As Boolean
        Try
            ' Returns True if an action was found
            If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
                For Each tmp_Action As FDFActions In _FDF(_CurFDFDoc).struc_FDFActions
                    ' Field names are compared ignoring case. Only URL actions count.
                    If tmp_Action.FieldName.ToLower = field_Name.ToLower AndAlso tmp_Action.ActionType = ActionTypes.URL Then
                        Return True
                    End If
                Next
            End If
            Return False
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return False
        End Try
    End Function

    Private Function HasField_JavascriptActions(ByVal field_Name As String) As Boolean
        Try
            ' Returns True if an action was found
            If _FDF(_CurFDFDoc).struc_FDFActions.Count > 0 Then
                For Each tmp_Action As FDFActions In _FDF(_CurFDFDoc).struc_FDFActions
                    ' Field names are compared ignoring case. Only JavaScript actions count.
                    If tmp_Action.FieldName.ToLower = field_Name.ToLower AndAlso tmp_Action.ActionType = ActionTypes.JavaScript Then
                        Return True
                    End If
                Next
            End If
            Return False
        Catch ex As Exception
            _FDFErrors.FDFAddError(FDFErrors.FDFErc.FDFErcInternalError, ex)
            Return False
        End Try
    End Function

#End Region

#End Region

End Class
