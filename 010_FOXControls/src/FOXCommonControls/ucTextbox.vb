Namespace Global.FOXCommonControls

    ''' <summary>
    ''' Text box of the form layout engine. AddButton gives it a button: a square as tall as the
    ''' control at its right edge, painted on the control itself, so a press on it raises this
    ''' control's MouseDown. The focus button puts the focus into the text and, when DropdownItems
    ''' holds entries, opens them under the box; picking one puts its text into the box.
    ''' </summary>
    Public Class ucTextbox
        Inherits UserControl

        ''' <summary>
        ''' Focus is the only button type, and ExecuteClick handles only it.
        ''' </summary>
        Public Enum genmTextboxButtonTypes
            genmTextboxButtonTypes_Focus = 0
        End Enum

        Private ReadOnly mobjTextbox As New TextBox
        Private mblnHasButton As Boolean = False
        Private menmButtonType As genmTextboxButtonTypes = genmTextboxButtonTypes.genmTextboxButtonTypes_Focus
        ''' <summary>
        ''' Separate from Enabled. The button acts, and its arrow is drawn dark, only when it
        ''' exists, this flag is set, the box is not locked and the control is enabled.
        ''' </summary>
        Private mblnButtonEnabled As Boolean = False
        Private mblnLocked As Boolean = False
        ''' <summary>
        ''' Nothing and an empty list are treated alike: the button then only sets the focus.
        ''' </summary>
        Private mlstDropdownItems As List(Of CDropdownItem) = Nothing
        ''' <summary>
        ''' Rebuilt on each opening, with the previous menu disposed; the field keeps the last one
        ''' so Dispose can free it.
        ''' </summary>
        Private mobjDropdown As ContextMenuStrip = Nothing

        Public Sub New()
            MyBase.New()
            mobjTextbox.BorderStyle = BorderStyle.FixedSingle
            Me.Controls.Add(mobjTextbox)
            ' The height follows the inner box's preferred height; the width of 200 stands until a
            ' springing layout sets another.
            Me.Size = New Size(200, mobjTextbox.PreferredHeight)
        End Sub

        Public Property Key As String = String.Empty

        Public Overrides Property Text As String
            Get
                ' Text is not stored on the UserControl itself; it always reads and writes the
                ' inner box.
                Return mobjTextbox.Text
            End Get
            Set(value As String)
                mobjTextbox.Text = value
            End Set
        End Property

        ''' <summary>A locked box takes no typing and its button does nothing.</summary>
        Public Property Locked As Boolean
            Get
                Return mblnLocked
            End Get
            Set(value As Boolean)
                mblnLocked = value
                mobjTextbox.ReadOnly = value
                ' Repaints so the arrow turns gray or dark to match the new state.
                Invalidate()
            End Set
        End Property

        Public Property DropdownItems As List(Of CDropdownItem)
            Get
                Return mlstDropdownItems
            End Get
            Set(value As List(Of CDropdownItem))
                ' The caller's list is kept by reference, so items it adds later show at the next
                ' opening.
                mlstDropdownItems = value
            End Set
        End Property

        ''' <summary>
        ''' Friend so CLayoutColumn can set Multiline and the password character on the inner box.
        ''' </summary>
        Friend ReadOnly Property InnerTextbox As TextBox
            Get
                Return mobjTextbox
            End Get
        End Property

        Public Sub AddButton(enmButtonType As genmTextboxButtonTypes, blnEnabled As Boolean)
            mblnHasButton = True
            menmButtonType = enmButtonType
            mblnButtonEnabled = blnEnabled
            ' Narrows the inner box to leave the square free for the button.
            LayoutTextbox()
            Invalidate()
        End Sub

        ''' <summary>Carries out a click on the button.</summary>
        Public Sub ExecuteClick(sender As Object, e As MouseEventArgs)
            ' The same conditions OnPaint uses to draw the arrow dark, so a gray arrow means a
            ' click does nothing.
            If Not mblnHasButton OrElse Not mblnButtonEnabled OrElse mblnLocked OrElse Not Me.Enabled Then Exit Sub

            Select Case menmButtonType
                Case genmTextboxButtonTypes.genmTextboxButtonTypes_Focus
                    ' The focus moves even when there are no items to show.
                    mobjTextbox.Focus()
                    If mlstDropdownItems Is Nothing OrElse mlstDropdownItems.Count = 0 Then Exit Sub

                    If mobjDropdown IsNot Nothing Then mobjDropdown.Dispose()
                    mobjDropdown = New ContextMenuStrip
                    For Each objItem As CDropdownItem In mlstDropdownItems
                        ' The Tag carries the CDropdownItem so HandleDropdownItemClick gets the
                        ' item back from the menu entry.
                        Dim objMenuItem As New ToolStripMenuItem(objItem.Text) With {.Tag = objItem}
                        AddHandler objMenuItem.Click, AddressOf HandleDropdownItemClick
                        mobjDropdown.Items.Add(objMenuItem)
                    Next
                    ' The list is at least as wide as the box.
                    mobjDropdown.MinimumSize = New Size(Me.Width, 0)
                    ' The point is in this control's coordinates, so (0, Height) puts the list
                    ' just under the box's left edge.
                    mobjDropdown.Show(Me, New Point(0, Me.Height))
            End Select
        End Sub

        Private Sub HandleDropdownItemClick(sender As Object, e As EventArgs)
            ' Goes through Text, so the picked text lands in the inner box.
            Me.Text = DirectCast(DirectCast(sender, ToolStripMenuItem).Tag, CDropdownItem).Text
        End Sub

        Private ReadOnly Property ButtonRectangle As Rectangle
            Get
                ' A square as tall as the control at its right edge; e.g. 200 by 20 gives x from
                ' 180 to 199.
                Return New Rectangle(Me.Width - Me.Height, 0, Me.Height, Me.Height)
            End Get
        End Property

        Private Sub LayoutTextbox()
            ' The inner box stops where the square starts, so a press on the square reaches this
            ' control's OnMouseDown. Max keeps the width at 0 when the control is narrower than it
            ' is tall.
            mobjTextbox.SetBounds(0, 0, If(mblnHasButton, Math.Max(Me.Width - Me.Height, 0), Me.Width), Me.Height)
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            ' A height change, e.g. from multiline, moves the square, so the box is re-laid out
            ' and the control repainted.
            LayoutTextbox()
            Invalidate()
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            ' Once items are there, the button opens them itself; before that the MouseDown
            ' handlers get the first chance to fill them.
            If mblnHasButton AndAlso ButtonRectangle.Contains(e.Location) AndAlso
                mlstDropdownItems IsNot Nothing AndAlso mlstDropdownItems.Count > 0 Then
                ExecuteClick(Me, e)
            End If
            ' Runs in both cases, so MouseDown handlers always hear the press, after any opening
            ' above.
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If Not mblnHasButton Then Exit Sub

            Dim rectButton As Rectangle = ButtonRectangle
            ' DrawRectangle draws one pixel past width and height, so both shrink by 1 to keep the
            ' border inside the control.
            rectButton.Width -= 1
            rectButton.Height -= 1
            Dim blnActive As Boolean = mblnButtonEnabled AndAlso Not mblnLocked AndAlso Me.Enabled
            e.Graphics.FillRectangle(SystemBrushes.Control, rectButton)
            e.Graphics.DrawRectangle(SystemPens.ControlDark, rectButton)

            'a small arrow pointing down
            Dim lngMidX As Integer = rectButton.Left + rectButton.Width \ 2
            Dim lngMidY As Integer = rectButton.Top + rectButton.Height \ 2
            ' Arrow 8 wide and 4 high around the middle; e.g. in a 20-high control at width 200,
            ' the rectangle is 19 by 19 from x 180, the middle is (189, 9), and the points are
            ' (185,7), (193,7) and (189,11).
            Dim arrPoints() As Point = {New Point(lngMidX - 4, lngMidY - 2), New Point(lngMidX + 4, lngMidY - 2), New Point(lngMidX, lngMidY + 2)}
            e.Graphics.FillPolygon(If(blnActive, SystemBrushes.ControlText, SystemBrushes.GrayText), arrPoints)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Frees the last drop-down made by ExecuteClick, which is kept only in this field.
            If disposing AndAlso mobjDropdown IsNot Nothing Then
                mobjDropdown.Dispose()
                mobjDropdown = Nothing
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
