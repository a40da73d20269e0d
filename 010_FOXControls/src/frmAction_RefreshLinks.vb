' Edits a refresh-links action: it builds a form with a linked-project textbox and a refresh-all
' checkbox, and stores their values in the action's REFRESHLINKSNAME and REFRESHLINKSALL extended
' properties. The TempAction setter registers both properties. InitFormLayout then creates the
' controls under the key constants. LoadFormValues, Validate and SaveActionSettings later fetch
' those controls by the same keys, so the layout must exist first. The textbox dropdown is filled
' the first time its button area is pressed, from the session's linked projects, and is cached in
' mlstLinkedProjects.
Imports FOXCommonControls
Imports FOXProject
Imports FOXEnum
Imports FOXDiag

Public Class frmAction_RefreshLinks

#Region " Class Fields "

    'for keys
    Private Const mstrKEY_HEADER_GENERAL As String = "hdrGeneral"
    ''' <summary>
    ''' Keys used to register controls with the layout engine and to fetch them again; a mismatch
    ''' makes Control() lookups return nothing.
    ''' </summary>
    Private Const mstrKEY_LABEL_LINK As String = "lblLink"
    Private Const mstrKEY_TEXT_LINK As String = "txtLink"
    Private Const mstrKEY_GRID_LINK As String = "grdLink"
    Private Const mstrKEY_CHECK_REFRESHALL As String = "chkRefreshAll"

    ''' <summary>
    ''' Cached dropdown items, one per session linked project; Nothing until the first button press,
    ''' and rebuilt only while Nothing or empty.
    ''' </summary>
    Private mlstLinkedProjects As List(Of CDropdownItem) = Nothing

#End Region

    ''' <summary>
    ''' Wirte the variables to the extprop
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Property TempAction() As CAction
        Get
            Return mobjTempAction
        End Get
        Set(value As CAction)
            On Error GoTo ErrorHandler

            ' Stored before ExtProp is touched, so the getter returns this action even if property
            ' creation below fails.
            mobjTempAction = value
            Dim lngErrNumber As Integer
            Dim strErrDescription As String

            'Create Action Specific Extended Properties if not already existent
            With mobjTempAction.ExtProp
                ' Both properties are registered here so that LoadFormValues can find them and
                ' SaveActionSettings can set them.
                .CreateProperty("REFRESHLINKSNAME", genmPropertyDataType.genmPropertyDataType_String,
                    genmPropertyType.genmPropertyType_Standard, Nothing, Nothing, False)

                .CreateProperty("REFRESHLINKSALL", genmPropertyDataType.genmPropertyDataType_Boolean,
                    genmPropertyType.genmPropertyType_Standard, Nothing, Nothing, False)
            End With

            ' Switching to Resume Next before the normal exit keeps the handler from running on
            ' the success path.
            On Error Resume Next
            Exit Property
ErrorHandler:
            lngErrNumber = Err.Number
            strErrDescription = Err.Description
            If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then
                mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, lngErrNumber, strErrDescription, 0, genmTraceLineColor.genmTraceLineColor_Red, -1)
            End If
            MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, lngErrNumber, strErrDescription)
            ' Execution continues after the failing statement, so a failure in the first
            ' CreateProperty still lets the second one run.
            Resume Next
        End Set
    End Property

#Region " Constructor "

    ''' <summary>
    ''' Only builds the designer controls; the dynamic layout is added later by InitFormLayout.
    ''' </summary>
    Public Sub New()
        On Error GoTo ErrorHandler

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        On Error Resume Next
        Exit Sub
ErrorHandler:
        Dim lngErrNumber As Integer = Err.Number
        Dim strErrDescription As String = Err.Description
        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then
            mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, lngErrNumber, strErrDescription, 0, genmTraceLineColor.genmTraceLineColor_Red, -1)
        End If
        MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, lngErrNumber, strErrDescription)
        Resume Next
    End Sub

#End Region

#Region " Overrides "

    Public Overrides Sub InitFormLayout()
        On Error GoTo ErrorHandler
        Dim lngErrNumber As Integer
        Dim strErrDescription As String

        ' Everything goes into one section with one column: a header, then the labelled link
        ' textbox, then the refresh-all checkbox, in that order.
        With FormLayoutEngine

            'Add all Columns required

            'SECTION 1
            Dim objSection = .AddSection("SECTION1", 1)

            Dim objColumn1 As CLayoutColumn = objSection(1)

            'ADD COLUMN CONTENT
            objColumn1.AddHeader(mstrKEY_HEADER_GENERAL, mobjSession.Lang("ACTIONFORM_COMMON_GENERAL", genmLanguage.genmLanguage_Default), "", 0, 0, False)

            'Navigation
            Dim objtxtLink As ucTextbox = objColumn1.AddLabelTextbox(mstrKEY_LABEL_LINK, mobjSession.Lang("ACTIONFORM_REFRESHLINKS_LINK", genmLanguage.genmLanguage_Default) & ":", mstrKEY_TEXT_LINK, "", True, False, CLayoutControl.genmLayoutWidth_Textbox.Spring, 0, 1, 1, False, 10, True, False)
            ' Adds a button at the right end of the textbox; HandleLinkTextboxMouseDown treats the
            ' right-hand square of the control as that button's area.
            objtxtLink.AddButton(ucTextbox.genmTextboxButtonTypes.genmTextboxButtonTypes_Focus, True)
            AddHandler objtxtLink.MouseDown, AddressOf HandleLinkTextboxMouseDown
            ' Only the local reference is dropped; the MouseDown handler stays attached to the
            ' control.
            objtxtLink = Nothing

            objColumn1.AddCheckbox(mstrKEY_CHECK_REFRESHALL, mobjSession.Lang("ACTIONFORM_REFRESHLINKS_REFRESHALL", genmLanguage.genmLanguage_Default), False, CLayoutControl.genmLayoutWidth_Checkbox.Spring, 0, 1, 1, True)

            objColumn1 = Nothing

            'display it
            .Display(Me)

        End With

        On Error Resume Next
        Exit Sub
ErrorHandler:
        lngErrNumber = Err.Number
        strErrDescription = Err.Description
        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then
            mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, lngErrNumber, strErrDescription, 0, genmTraceLineColor.genmTraceLineColor_Red, -1)
        End If
        MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, lngErrNumber, strErrDescription)
        Resume Next
    End Sub

    Public Overrides Sub LoadFormValues(ByVal blnEditing As Boolean)
        Dim strLinkName As String = String.Empty
        Dim blnRefreshAll As Boolean = False

        On Error GoTo ErrorHandler
        Dim lngErrNumber As Integer
        Dim strErrDescription As String

        ' When a new action is created, the defaults (empty name, unchecked) are shown instead of
        ' stored values.
        If blnEditing Then
            With mobjTempAction.ExtProp
                ' A missing property leaves its default in place rather than raising an error.
                If .PropertyExists("REFRESHLINKSNAME") Then strLinkName = CStr(.Value("REFRESHLINKSNAME"))
                If .PropertyExists("REFRESHLINKSALL") Then blnRefreshAll = CBool(.Value("REFRESHLINKSALL"))
            End With
        End If

        ' These casts assume InitFormLayout has already created both keyed controls.
        DirectCast(mobjFormLayoutEngine.Control(mstrKEY_TEXT_LINK), ucTextbox).Text = strLinkName
        DirectCast(mobjFormLayoutEngine.Control(mstrKEY_CHECK_REFRESHALL), ccCheckbox).Checked = blnRefreshAll

        On Error Resume Next
        Exit Sub
ErrorHandler:
        lngErrNumber = Err.Number
        strErrDescription = Err.Description
        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then
            mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, lngErrNumber, strErrDescription, 0, genmTraceLineColor.genmTraceLineColor_Red, -1)
        End If
        MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, lngErrNumber, strErrDescription)
        Resume Next
    End Sub

    Public Overrides Sub SaveActionSettings()
        On Error GoTo ErrorHandler

        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then _
            mobjDiag.AddTraceEnter(System.Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.genmTraceLineColor_Black, -1)

        'call base implementation first
        MyBase.SaveActionSettings()

        Dim lngErrNumber As Integer
        Dim strErrDescription As String

        'for convenience
        With mobjTempAction.ExtProp

            ' Each value is written only if its control exists, so an absent control leaves the
            ' stored property unchanged.
            If mobjFormLayoutEngine.Control(mstrKEY_TEXT_LINK) IsNot Nothing Then .SetValue("REFRESHLINKSNAME", DirectCast(mobjFormLayoutEngine.Control(mstrKEY_TEXT_LINK), ucTextbox).Text, True)
            If mobjFormLayoutEngine.Control(mstrKEY_CHECK_REFRESHALL) IsNot Nothing Then .SetValue("REFRESHLINKSALL", DirectCast(mobjFormLayoutEngine.Control(mstrKEY_CHECK_REFRESHALL), ccCheckbox).Checked, True)

        End With

        On Error Resume Next
        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then _
            mobjDiag.AddTraceExit(System.Reflection.MethodBase.GetCurrentMethod, 0, genmTraceLineColor.genmTraceLineColor_Black, -1)

        Exit Sub
ErrorHandler:
        lngErrNumber = Err.Number
        strErrDescription = Err.Description
        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then
            mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, lngErrNumber, strErrDescription, 0, genmTraceLineColor.genmTraceLineColor_Red, -1)
        End If
        MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, lngErrNumber, strErrDescription)
        Resume Next
    End Sub

    Public Overrides Function Validate() As Boolean
        On Error GoTo ErrorHandler

        ' Defaults to invalid; only the Else branch below marks the form as valid.
        Validate = False

        'at least one parameter should be entered
        If Not mobjFormLayoutEngine.Control(mstrKEY_TEXT_LINK) Is Nothing AndAlso
            DirectCast(mobjFormLayoutEngine.Control(mstrKEY_TEXT_LINK), ucTextbox).Text = "" AndAlso
            Not mobjFormLayoutEngine.Control(mstrKEY_CHECK_REFRESHALL) Is Nothing AndAlso
                Not DirectCast(mobjFormLayoutEngine.Control(mstrKEY_CHECK_REFRESHALL), ccCheckbox).Checked Then
            MsgBox(mobjSession.Lang("ACTIONFORM_REFRESHLINKS_VALIDATION", genmLanguage.genmLanguage_Default), MsgBoxStyle.Exclamation, mobjSession.Lang("GENERAL_MSGBOX_TITLEBARTEXT_WARNING", genmLanguage.genmLanguage_Default))
        Else
            Validate = True
        End If

        On Error Resume Next
        Exit Function
ErrorHandler:
        Dim lngErrNumber As Integer = Err.Number
        Dim strErrDescription As String = Err.Description
        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then
            mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, lngErrNumber, strErrDescription, 0, genmTraceLineColor.genmTraceLineColor_Red, -1)
        End If
        MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, lngErrNumber, strErrDescription)
        Resume Next
    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Opens the linked-project list only when the press lands in the button area, and it fetches
    ''' the list only once.
    ''' </summary>
    Private Sub HandleLinkTextboxMouseDown(sender As Object, e As MouseEventArgs)
        Dim lngButtonXBorder As Integer = 0

        On Error GoTo ErrorHandler
        Dim lngErrNumber As Integer
        Dim strErrDescription As String

        With DirectCast(sender, ucTextbox)
            ' Treats the rightmost square as the button. Example: a control 200 wide and 20 high
            ' gives 180, so X=185 counts and X=100 does not.
            lngButtonXBorder = .Width - .Height
        End With

        ' A press left of the button area falls into this empty branch and does nothing.
        If lngButtonXBorder > e.X Then
        ElseIf mobjFormLayoutEngine IsNot Nothing AndAlso mobjFormLayoutEngine.Control(mstrKEY_TEXT_LINK) IsNot Nothing Then
            ' After the list has been cached, a later press skips this block entirely and the
            ' DropdownItems are not reassigned.
            If mlstLinkedProjects Is Nothing OrElse mlstLinkedProjects.Count = 0 Then
                'Refresh linked projects in dropdown
                RefreshLinkedProjects()

                With DirectCast(mobjFormLayoutEngine.Control(mstrKEY_TEXT_LINK), ucTextbox)
                    .DropdownItems = mlstLinkedProjects
                End With

                ' Passes the original sender and mouse arguments to ExecuteClick, so this first
                ' press is handled after the items have just been set.
                DirectCast(mobjFormLayoutEngine.Control(mstrKEY_TEXT_LINK), ucTextbox).ExecuteClick(sender, e)
            End If
        End If

        On Error Resume Next
        Exit Sub
ErrorHandler:
        lngErrNumber = Err.Number
        strErrDescription = Err.Description
        ' Unlike the other handlers, this one only prints the error and writes no trace entry.
        MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, lngErrNumber, strErrDescription)
        Resume Next
    End Sub

    ''' <summary>
    ''' Rebuilds mlstLinkedProjects from the session's linked projects and shows a wait cursor while
    ''' it does so.
    ''' </summary>
    Private Sub RefreshLinkedProjects()
        Dim objlastCursor As Cursor = Nothing
        Dim objLinkDropDownItem As CDropdownItem = Nothing

        On Error GoTo ErrorHandler
        Dim lngErrNumber As Integer
        Dim strErrDescription As String

        ' With no session or no linked-project collection, the cache stays as it was (Nothing the
        ' first time), so the next press tries again.
        If mobjSession Is Nothing OrElse mobjSession.LinkedProjects Is Nothing Then
        Else
            ' The current cursor is saved so the end of the method can put it back; an error
            ' inside the loop resumes and still reaches that restore.
            objlastCursor = Cursor.Current
            Cursor.Current = Cursors.WaitCursor
            ' A fresh list replaces any earlier one, so repeated calls do not duplicate entries.
            mlstLinkedProjects = New List(Of CDropdownItem)

            'Add linked projects to List
            For Each objLinkedProject As CLinkedProject In mobjSession.LinkedProjects

                objLinkDropDownItem = New CDropdownItem
                ' Tag and Text both carry the project name.
                objLinkDropDownItem.Tag = objLinkedProject.Name
                objLinkDropDownItem.Text = objLinkedProject.Name
                mlstLinkedProjects.Add(objLinkDropDownItem)

            Next
        End If

        On Error Resume Next
        Cursor.Current = objlastCursor
        objlastCursor = Nothing
        Exit Sub
ErrorHandler:
        lngErrNumber = Err.Number
        strErrDescription = Err.Description
        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then
            mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, lngErrNumber, strErrDescription, 0, genmTraceLineColor.genmTraceLineColor_Red, -1)
        End If
        MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, lngErrNumber, strErrDescription)
        Resume Next
    End Sub

#End Region

    ''' <summary>
    ''' Keeps the textbox in line with refresh-all: checking locks and clears it, and unchecking
    ''' only unlocks it and does not bring the old text back.
    ''' </summary>
    Public Overrides Sub mobjFormLayoutEngine_CheckboxCheckedChanged(ByRef objSender As ccCheckbox, e As EventArgs, strKey As String)
        On Error GoTo ErrorHandler
        Dim lngErrNumber As Integer
        Dim strErrDescription As String

        ' Only the refresh-all key is handled; checkbox events for other keys pass through with no
        ' effect.
        Select Case strKey
            Case mstrKEY_CHECK_REFRESHALL
                If objSender.Checked Then
                    With DirectCast(mobjFormLayoutEngine.Control(mstrKEY_TEXT_LINK), ucTextbox)
                        .Locked = True
                        ' Clearing the text means a saved action with refresh-all on always has an
                        ' empty REFRESHLINKSNAME when the change is made through this checkbox.
                        .Text = ""
                    End With
                Else
                    DirectCast(mobjFormLayoutEngine.Control(mstrKEY_TEXT_LINK), ucTextbox).Locked = False
                End If
        End Select

        On Error Resume Next
        Exit Sub
ErrorHandler:
        lngErrNumber = Err.Number
        strErrDescription = Err.Description
        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then
            mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, lngErrNumber, strErrDescription, 0, genmTraceLineColor.genmTraceLineColor_Red, -1)
        End If
        MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, lngErrNumber, strErrDescription)
        Resume Next
    End Sub

End Class
