Namespace Global.FOXCommonControls

    ''' <summary>
    ''' One row of a layout column: a control, with the label above it where it has one, and how
    ''' it is placed (indent, width, how many of the section's columns it spans, space after it).
    ''' </summary>
    Public Class CLayoutControl

        Public Enum genmLayoutWidth_Textbox
            Spring = 0
        End Enum

        Public Enum genmLayoutWidth_Checkbox
            Spring = 0
        End Enum

        Private Const mintLABEL_SPACING As Integer = 3
        Private Const mintROW_SPACING As Integer = 6

        Public Property Key As String = String.Empty
        Public Property Control As Control = Nothing
        Public Property Label As Control = Nothing
        ''' <summary>True: the control takes the whole width it is given; else its own width.</summary>
        Public Property Spring As Boolean = True
        Public Property Indent As Integer = 0
        Public Property ColumnSpan As Integer = 1
        Public Property SpacingAfter As Integer = 0
        Public Property Hidden As Boolean = False

        ''' <summary>Places the label and the control from the given top; returns the top of the
        ''' next row.</summary>
        Friend Function Arrange(lngX As Integer, lngY As Integer, lngWidth As Integer) As Integer
            If Hidden Then Return lngY

            lngX += Indent
            lngWidth = Math.Max(lngWidth - Indent, 0)

            If Label IsNot Nothing Then
                Label.SetBounds(lngX, lngY, lngWidth, Label.PreferredSize.Height)
                lngY += Label.Height + mintLABEL_SPACING
            End If

            If Spring Then
                Control.SetBounds(lngX, lngY, lngWidth, Control.Height)
            Else
                Control.Location = New Point(lngX, lngY)
            End If

            Return lngY + Control.Height + mintROW_SPACING + SpacingAfter
        End Function

    End Class

End Namespace
