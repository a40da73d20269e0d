Imports System.Reflection

Public Class frmAction_RefreshLinksTests

    ''' <summary>
    ''' Registers the validation text under its key, so the message can find it, and two linked
    ''' projects in a fixed order, Invoices then Payroll, which the drop-down assertion depends on.
    ''' </summary>
    Private Shared Function NewSession() As FOXSession.CSession
        Dim objSession As New FOXSession.CSession
        objSession.Texts.Add("ACTIONFORM_REFRESHLINKS_VALIDATION", "Pick a link or refresh all.")
        objSession.LinkedProjects = New List(Of FOXProject.CLinkedProject) From {
            New FOXProject.CLinkedProject With {.Name = "Invoices"},
            New FOXProject.CLinkedProject With {.Name = "Payroll"}}
        Return objSession
    End Function

    ''' <summary>
    ''' Controls.Find searches nested containers by control name and returns an array, so index 0
    ''' throws when the form has no control of that name.
    ''' </summary>
    Private Shared Function LinkBox(frm As Form) As FOXCommonControls.ucTextbox
        Return DirectCast(frm.Controls.Find("txtLink", True)(0), FOXCommonControls.ucTextbox)
    End Function

    Private Shared Function RefreshAllBox(frm As Form) As FOXCommonControls.ccCheckbox
        Return DirectCast(frm.Controls.Find("chkRefreshAll", True)(0), FOXCommonControls.ccCheckbox)
    End Function

    ''' <summary>
    ''' One action is shared by three openings of the form, so each save is checked by the Open that
    ''' follows it.
    ''' </summary>
    <Fact>
    Public Sub PickedLinkAndRefreshAllAreSavedAndLoadedBack()
        Dim objSession = NewSession()
        Dim objAction As New FOXProject.CAction

        Using frm As New FOXControls.frmAction_RefreshLinks
            frm.Open(objSession, objAction, False)
            frm.Show()
            Dim objLink = LinkBox(frm)
            'a press on the box's button fills the drop-down with the linked projects
            GetType(Control).GetMethod("OnMouseDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(objLink,
                {New MouseEventArgs(MouseButtons.Left, 1, objLink.Width - 2, 2, 0)})
            Assert.Equal({"Invoices", "Payroll"}, objLink.DropdownItems.Select(Function(o) o.Text))
            ' Choosing the second entry, Payroll, shows that the chosen item is stored and not
            ' just the first one.
            objLink.Text = objLink.DropdownItems(1).Text
            frm.SaveActionSettings()
        End Using
        ' Comparing with a Boolean means the form must keep REFRESHLINKSALL as a Boolean property
        ' and not as text.
        Assert.Equal("Payroll", objAction.ExtProp.Value("REFRESHLINKSNAME"))
        Assert.Equal(False, objAction.ExtProp.Value("REFRESHLINKSALL"))

        Using frm As New FOXControls.frmAction_RefreshLinks
            frm.Open(objSession, objAction, True)
            Assert.Equal("Payroll", LinkBox(frm).Text)
            'ticking "refresh all" clears and locks the link
            RefreshAllBox(frm).Checked = True
            Assert.Equal("", LinkBox(frm).Text)
            Assert.True(LinkBox(frm).Locked)
            frm.SaveActionSettings()
        End Using
        ' After "refresh all", the name is saved empty and Payroll is not kept.
        Assert.Equal("", objAction.ExtProp.Value("REFRESHLINKSNAME"))
        Assert.Equal(True, objAction.ExtProp.Value("REFRESHLINKSALL"))

        Using frm As New FOXControls.frmAction_RefreshLinks
            frm.Open(objSession, objAction, True)
            Assert.True(RefreshAllBox(frm).Checked)
            Assert.True(LinkBox(frm).Locked)
        End Using
    End Sub

    <Fact>
    Public Sub ValidateRefusesBothEmptyWithAMessage()
        Using frm As New FOXControls.frmAction_RefreshLinks
            frm.Open(NewSession(), New FOXProject.CAction, False)
            frm.Show()

            'the message box is closed as soon as it stands
            Dim strShown As String = Nothing
            ' Validate blocks while its message is up, and the timer ticks inside that modal loop.
            ' It closes the first open form other than frm and keeps its caption, so a non-null
            ' strShown proves a message was shown.
            Using objTimer As New Timer With {.Interval = 200}
                AddHandler objTimer.Tick, Sub()
                                              For Each frmOpen As Form In Application.OpenForms
                                                  If frmOpen IsNot frm Then strShown = frmOpen.Text : frmOpen.Close() : Exit For
                                              Next
                                          End Sub
                objTimer.Start()
                Assert.False(frm.Validate())
            End Using
            Assert.NotNull(strShown)

            LinkBox(frm).Text = "Invoices"
            Assert.True(frm.Validate())
            ' Ticking clears the link box, so this second pass depends on the checkbox alone.
            RefreshAllBox(frm).Checked = True
            Assert.True(frm.Validate())
        End Using
    End Sub

End Class
