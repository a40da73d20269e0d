Namespace Global.FOXCommonControls

    ''' <summary>
    ''' A column of a layout section: its controls stand one under the other in the order added.
    ''' Each control is registered with the engine under its key.
    ''' </summary>
    Public Class CLayoutColumn

        ''' <summary>
        ''' One engine is shared by every column of every section, so all keys land in one map, and
        ''' a later control with the same key replaces the earlier one.
        ''' </summary>
        Private ReadOnly mobjEngine As FormLayoutEngine
        ''' <summary>
        ''' Rows in the order added; LayoutControls arranges them in this order, stacking each below
        ''' the previous one.
        ''' </summary>
        Private ReadOnly mlstLayoutControls As New List(Of CLayoutControl)

        Friend Sub New(objEngine As FormLayoutEngine)
            mobjEngine = objEngine
        End Sub

        Friend ReadOnly Property LayoutControls As List(Of CLayoutControl)
            Get
                Return mlstLayoutControls
            End Get
        End Property

        ''' <summary>A bold title with a line under it.</summary>
        Public Function AddHeader(strKey As String, strText As String, strToolTip As String, lngIndent As Integer, lngSpacingAfter As Integer, blnHidden As Boolean) As Label
            ' AutoSize is off so the width comes from the layout (headers always spring) and the
            ' height from the next lines.
            Dim objHeader As New Label With {.Text = strText, .AutoSize = False, .Name = strKey}
            objHeader.Font = New Font(objHeader.Font, FontStyle.Bold)
            ' The 4 extra pixels leave room under the text for the line PaintHeaderLine draws on
            ' the bottom pixel row.
            objHeader.Height = objHeader.PreferredHeight + 4
            AddHandler objHeader.Paint, AddressOf PaintHeaderLine

            ' Empty tooltip text is skipped by the engine, and no ToolTip is created for it.
            mobjEngine.SetToolTip(objHeader, strToolTip)
            Add(strKey, objHeader, Nothing, True, lngIndent, 1, lngSpacingAfter, blnHidden)
            Return objHeader
        End Function

        ''' <summary>A label with a text box under it; returns the text box.</summary>
        Public Function AddLabelTextbox(strLabelKey As String, strLabelText As String, strTextboxKey As String, strText As String,
                                        blnEnabled As Boolean, blnReadOnly As Boolean, enmWidth As CLayoutControl.genmLayoutWidth_Textbox,
                                        lngIndent As Integer, intLines As Integer, intColumnSpan As Integer, blnMultiline As Boolean,
                                        lngSpacingAfter As Integer, blnVisible As Boolean, blnPassword As Boolean) As ucTextbox
            Dim objLabel As New Label With {.Text = strLabelText, .AutoSize = False, .Name = strLabelKey}
            ' Key and Name are the same string; the engine reports and looks up the box by this
            ' key.
            Dim objTextbox As New ucTextbox With {.Key = strTextboxKey, .Name = strTextboxKey}

            With objTextbox.InnerTextbox
                ' Multiline when asked or when more than one line is wanted; e.g. intLines 3 gives
                ' a height of three times the preferred height, while 0 or 1 with blnMultiline
                ' gives one.
                .Multiline = blnMultiline OrElse intLines > 1
                .UseSystemPasswordChar = blnPassword
                If .Multiline Then objTextbox.Height = .PreferredHeight * Math.Max(intLines, 1)
            End With
            objTextbox.Text = strText
            objTextbox.Locked = blnReadOnly
            objTextbox.Enabled = blnEnabled

            ' The label is registered under its own key but gets no row of its own; it goes with
            ' the text box row as its Label, so Arrange puts it above the box.
            mobjEngine.Register(strLabelKey, objLabel)
            ' The last argument is the hidden flag, so blnVisible is inverted here, unlike
            ' AddHeader's blnHidden.
            Add(strTextboxKey, objTextbox, objLabel, enmWidth = CLayoutControl.genmLayoutWidth_Textbox.Spring, lngIndent, intColumnSpan, lngSpacingAfter, Not blnVisible)
            Return objTextbox
        End Function

        Public Function AddCheckbox(strKey As String, strText As String, blnChecked As Boolean, enmWidth As CLayoutControl.genmLayoutWidth_Checkbox,
                                    lngIndent As Integer, intLines As Integer, intColumnSpan As Integer, blnEnabled As Boolean) As ccCheckbox
            Dim objCheckbox As New ccCheckbox With {.Key = strKey, .Name = strKey, .Text = strText, .Checked = blnChecked, .Enabled = blnEnabled}
            ' AutoSize is turned off so the fixed height holds; e.g. a preferred height of 17 with
            ' 2 lines gives 34.
            If intLines > 1 Then
                objCheckbox.AutoSize = False
                objCheckbox.Height = objCheckbox.PreferredSize.Height * intLines
            End If

            ' Registering hooks CheckedChanged, so the engine raises CheckboxCheckedChanged with
            ' this key; check box rows have no extra spacing and are never hidden.
            Add(strKey, objCheckbox, Nothing, enmWidth = CLayoutControl.genmLayoutWidth_Checkbox.Spring, lngIndent, intColumnSpan, 0, False)
            Return objCheckbox
        End Function

        Private Sub Add(strKey As String, objControl As Control, objLabel As Control, blnSpring As Boolean, lngIndent As Integer, intColumnSpan As Integer, lngSpacingAfter As Integer, blnHidden As Boolean)
            ' Hidden rows are made invisible here, and Arrange gives them no space at all.
            If blnHidden Then
                objControl.Visible = False
                If objLabel IsNot Nothing Then objLabel.Visible = False
            End If
            ' An empty key is not put in the map, but the row is still added and laid out.
            mobjEngine.Register(strKey, objControl)
            ' ColumnSpan is kept at least 1, so a span of 0 or below takes one column.
            mlstLayoutControls.Add(New CLayoutControl With {.Key = strKey, .Control = objControl, .Label = objLabel, .Spring = blnSpring,
                .Indent = lngIndent, .ColumnSpan = Math.Max(intColumnSpan, 1), .SpacingAfter = lngSpacingAfter, .Hidden = blnHidden})
        End Sub

        Private Sub PaintHeaderLine(sender As Object, e As PaintEventArgs)
            With DirectCast(sender, Label)
                e.Graphics.DrawLine(SystemPens.ControlDark, 0, .Height - 1, .Width, .Height - 1)
            End With
        End Sub

    End Class

End Namespace
