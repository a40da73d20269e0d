Namespace Global.FOXCommonControls

    ''' <summary>
    ''' Builds an action form from sections of columns of keyed controls: the form asks for a
    ''' control by its key, and hears of each check box change with the box's key. Display puts the
    ''' controls on the form and lays them out again whenever the form changes size.
    ''' </summary>
    Public Class FormLayoutEngine

        Private Const mintMARGIN As Integer = 12
        Private Const mintCOLUMN_SPACING As Integer = 12

        Private ReadOnly mlstSections As New List(Of CLayoutSection)
        ''' <summary>
        ''' Keys ignore case, so "Name" and "NAME" are one entry; a later registration under the
        ''' same key replaces the control.
        ''' </summary>
        Private ReadOnly mdicControls As New Dictionary(Of String, Control)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Created only when the first non-empty tooltip text arrives.
        ''' </summary>
        Private mobjToolTip As ToolTip = Nothing
        ''' <summary>
        ''' WithEvents so mpnlLayout_Resize is hooked as soon as Display creates the panel.
        ''' </summary>
        Private WithEvents mpnlLayout As Panel = Nothing

        Public Event CheckboxCheckedChanged(ByRef objSender As ccCheckbox, e As EventArgs, strKey As String)

        Public Function AddSection(strKey As String, intColumns As Integer) As CLayoutSection
            Dim objSection As New CLayoutSection(Me, strKey, intColumns)
            mlstSections.Add(objSection)
            Return objSection
        End Function

        ''' <summary>The control added under the key, or Nothing.</summary>
        Public ReadOnly Property Control(strKey As String) As Control
            Get
                Dim objControl As Control = Nothing
                ' A Nothing key returns Nothing here rather than reaching TryGetValue, which would
                ' throw on it.
                If strKey IsNot Nothing Then mdicControls.TryGetValue(strKey, objControl)
                Return objControl
            End Get
        End Property

        Friend Sub Register(strKey As String, objControl As Control)
            If String.IsNullOrEmpty(strKey) Then Exit Sub
            mdicControls(strKey) = objControl
            ' Each call adds a handler, so every registered check box reports its changes through
            ' CheckboxCheckedChanged with its key.
            If TypeOf objControl Is ccCheckbox Then AddHandler DirectCast(objControl, ccCheckbox).CheckedChanged, AddressOf HandleCheckboxCheckedChanged
        End Sub

        Friend Sub SetToolTip(objControl As Control, strText As String)
            If String.IsNullOrEmpty(strText) Then Exit Sub
            If mobjToolTip Is Nothing Then mobjToolTip = New ToolTip
            mobjToolTip.SetToolTip(objControl, strText)
        End Sub

        Private Sub HandleCheckboxCheckedChanged(sender As Object, e As EventArgs)
            Dim objCheckbox As ccCheckbox = DirectCast(sender, ccCheckbox)
            RaiseEvent CheckboxCheckedChanged(objCheckbox, e, objCheckbox.Key)
        End Sub

        ''' <summary>Puts the controls on the form, in a panel over the room the form leaves.</summary>
        Public Sub Display(objForm As Form)
            ' The panel is made once; the Contains checks below let Display run again and add only
            ' controls not yet on it.
            If mpnlLayout Is Nothing Then
                mpnlLayout = New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = SystemColors.Control}
            End If

            mpnlLayout.SuspendLayout()
            For Each objSection As CLayoutSection In mlstSections
                For Each objColumn As CLayoutColumn In objSection.Columns
                    For Each objLayoutControl As CLayoutControl In objColumn.LayoutControls
                        If objLayoutControl.Label IsNot Nothing AndAlso Not mpnlLayout.Controls.Contains(objLayoutControl.Label) Then mpnlLayout.Controls.Add(objLayoutControl.Label)
                        If Not mpnlLayout.Controls.Contains(objLayoutControl.Control) Then mpnlLayout.Controls.Add(objLayoutControl.Control)
                    Next
                Next
            Next
            If mpnlLayout.Parent IsNot objForm Then objForm.Controls.Add(mpnlLayout)
            ' WinForms docks the control at the front of the z-order last, so the Fill panel takes
            ' only the room left by other docked controls, such as the base form's bottom button
            ' panel.
            mpnlLayout.BringToFront()
            mpnlLayout.ResumeLayout()

            ' Called directly because Resize does not fire when the panel's size is unchanged.
            LayoutControls()
        End Sub

        Private Sub mpnlLayout_Resize(sender As Object, e As EventArgs) Handles mpnlLayout.Resize
            LayoutControls()
        End Sub

        Private Sub LayoutControls()
            If mpnlLayout Is Nothing Then Exit Sub

            ' The width inside the left and right margins; e.g. a client width of 424 gives 400.
            Dim lngWidth As Integer = Math.Max(mpnlLayout.ClientSize.Width - 2 * mintMARGIN, 0)
            ' AutoScrollPosition is zero or negative, so when the panel is scrolled the rows move
            ' up by the scrolled amount.
            Dim lngY As Integer = mintMARGIN + mpnlLayout.AutoScrollPosition.Y

            For Each objSection As CLayoutSection In mlstSections
                Dim intColumns As Integer = objSection.Columns.Count
                ' The width includes one spacing. E.g. 400 wide with 2 columns gives (400+12)\2 =
                ' 206 per column. Each control gets 194, and the second column starts at 218,
                ' ending at 412, the right margin.
                Dim lngColumnWidth As Integer = (lngWidth + mintCOLUMN_SPACING) \ intColumns
                Dim lngSectionBottom As Integer = lngY

                For intColumn As Integer = 0 To intColumns - 1
                    Dim lngX As Integer = mintMARGIN + mpnlLayout.AutoScrollPosition.X + intColumn * lngColumnWidth
                    Dim lngColumnY As Integer = lngY
                    For Each objLayoutControl As CLayoutControl In objSection.Columns(intColumn).LayoutControls
                        ' The span is cut to the columns from here to the right; e.g. span 3 in
                        ' the middle of 3 columns becomes 2, a width of 2*206-12 = 400.
                        Dim intSpan As Integer = Math.Min(objLayoutControl.ColumnSpan, intColumns - intColumn)
                        lngColumnY = objLayoutControl.Arrange(lngX, lngColumnY, intSpan * lngColumnWidth - mintCOLUMN_SPACING)
                    Next
                    lngSectionBottom = Math.Max(lngSectionBottom, lngColumnY)
                Next

                ' The next section starts below the tallest column of this one.
                lngY = lngSectionBottom
            Next
        End Sub

    End Class

End Namespace
