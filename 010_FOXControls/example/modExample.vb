''' <summary>
''' Shows the unpublished bar (click its "Publish now" link) and opens the Refresh-links form of
''' an action step on a stand-in designer session with two linked projects.
''' </summary>
Module modExample

    ''' <summary>
    ''' Shared by Main, which fills it, and by both handlers. The bar and every opening of the
    ''' action form receive this same session object.
    ''' </summary>
    Private mobjSession As FOXSession.CSession
    ''' <summary>
    ''' Created once, so every opening of the action form works on the same step object, and
    ''' HandleOpenClick reads the values that OK saved into it.
    ''' </summary>
    Private mobjAction As New FOXProject.CAction
    Private mlblStatus As Label
    ''' <summary>
    ''' Counts ClickedPublishLink events so the status text differs on each click, even though the
    ''' message is otherwise the same every time.
    ''' </summary>
    Private mintPublishClicks As Integer = 0

    Sub Main()
        Application.EnableVisualStyles()

        mobjSession = New FOXSession.CSession
        With mobjSession.Texts
            .Add("ACTIONFORM_COMMON_GENERAL", "General")
            .Add("ACTIONFORM_REFRESHLINKS_LINK", "Linked project")
            .Add("ACTIONFORM_REFRESHLINKS_REFRESHALL", "Refresh all links")
            .Add("ACTIONFORM_REFRESHLINKS_VALIDATION", "Pick a linked project or tick 'Refresh all links'.")
            .Add("GENERAL_MSGBOX_TITLEBARTEXT_WARNING", "Warning")
        End With
        mobjSession.LinkedProjects = New List(Of FOXProject.CLinkedProject) From {
            New FOXProject.CLinkedProject With {.Name = "Invoices"},
            New FOXProject.CLinkedProject With {.Name = "Payroll"}}

        'the bar's icon: a white exclamation mark in a circle
        Dim objIcon As New Bitmap(16, 16)
        ' The Graphics is disposed at the end of the block; the bitmap it drew on is kept and
        ' handed to the image list below.
        Using objGraphics As Graphics = Graphics.FromImage(objIcon)
            objGraphics.FillEllipse(Brushes.White, 1, 1, 14, 14)
            objGraphics.FillRectangle(Brushes.DarkOrange, 7, 4, 2, 6)
            objGraphics.FillRectangle(Brushes.DarkOrange, 7, 11, 2, 2)
        End Using
        ' The key "unpublished" is the one passed to ShowUnPublished in the Shown handler, so the
        ' bar finds this icon by it.
        mobjSession.MainImageList.Images.Add("unpublished", objIcon)

        Dim frmMain As New Form With {.Text = "FOXControls example", .ClientSize = New Size(640, 220)}

        Dim objBar As New FOXControls.ucUnpublishedBar With {.Dock = DockStyle.Top}
        objBar.Session = mobjSession
        AddHandler objBar.ClickedPublishLink, AddressOf HandleClickedPublishLink

        Dim btnOpen As New Button With {.Text = "Refresh links action...", .Location = New Point(12, 115), .Width = 180}
        AddHandler btnOpen.Click, AddressOf HandleOpenClick
        Dim chkDark As New CheckBox With {.Text = "Dark theme", .Location = New Point(210, 118), .AutoSize = True}
        ' The lambda captures chkDark and writes its state into the shared session's theme on
        ' every change.
        AddHandler chkDark.CheckedChanged, Sub() mobjSession.Theme.IsThemeDark = chkDark.Checked
        mlblStatus = New Label With {.Location = New Point(12, 155), .Size = New Size(610, 50), .Text = "Click the link in the bar, or open the action."}

        frmMain.Controls.AddRange({btnOpen, chkDark, mlblStatus})
        frmMain.Controls.Add(objBar)
        ' Runs from Shown, so the bar is filled once the form is on screen, after the session and
        ' the image above are in place.
        AddHandler frmMain.Shown, Sub() objBar.ShowUnPublished("unpublished", "This project has changes that are not published.", "Publish now")

        Application.Run(frmMain)
    End Sub

    Private Sub HandleClickedPublishLink()
        mintPublishClicks += 1
        mlblStatus.Text = "ClickedPublishLink raised (" & mintPublishClicks & ")"
    End Sub

    Private Sub HandleOpenClick(sender As Object, e As EventArgs)
        ' A form shown with ShowDialog is not disposed when it closes, so Using disposes it here.
        Using frmAction As New FOXControls.frmAction_RefreshLinks
            frmAction.Text = "Refresh links"
            ' Open must run before ShowDialog, since it builds the layout and loads the values;
            ' True opens it for editing the stored values.
            frmAction.Open(mobjSession, mobjAction, True)
            If frmAction.ShowDialog() = DialogResult.OK Then
                ' Read only after OK, where the form has already passed Validate and run
                ' SaveActionSettings on mobjAction.
                With mobjAction.ExtProp
                    mlblStatus.Text = "Saved: REFRESHLINKSNAME = '" & CStr(.Value("REFRESHLINKSNAME")) & "', REFRESHLINKSALL = " & CStr(.Value("REFRESHLINKSALL"))
                End With
            Else
                mlblStatus.Text = "Cancelled."
            End If
        End Using
    End Sub

End Module
