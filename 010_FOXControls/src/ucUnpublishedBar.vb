' Paints a one-line notice bar itself: an icon from the session's image list, a message and a
' clickable publish link on a background colour taken from the theme. ShowUnPublished stores the
' icon key and the two texts, picks the background and repaints at once. OnPaint lays the items
' out left to right and records the link's hit area in mrectPublishHotspot. The mouse handlers
' test the pointer against that area to track hover, set the cursor and repaint, and a click while
' hovered raises ClickedPublishLink. Session must be assigned before ShowUnPublished or any paint,
' because the theme and image list come from it.
Imports FOXCore.modCore
Imports FOXDiag.modDiag
Imports FOXCollection.FOXCollection

Public Class ucUnpublishedBar

    'constants
    Private Const mintUSERCONTROL_HEIGHT As Integer = 100

    ''' <summary>
    ''' Horizontal gap in pixels that OnPaint leaves between the icon, the message and the link.
    ''' </summary>
    Private Const mintControlSpacing As Integer = 10

    ' private properties
    Private WithEvents mobjSession As FOXSession.CSession = Nothing

    Private mobjDiag As FOXDiag.CDiag = Nothing

    Private mobjMainImageList As ImageList = Nothing
    ''' <summary>
    ''' Declared WithEvents so ThemeChanged reaches mobjTheme_ThemeChanged; a newly assigned session
    ''' replaces it.
    ''' </summary>
    Private WithEvents mobjTheme As FOXThemes.CTheme = Nothing
    ''' <summary>
    ''' One brush serves both strings, and OnPaint sets its colour before each DrawString.
    ''' </summary>
    Private mobjBrush As New SolidBrush(Color.White)

    ''' <summary>
    ''' When False, OnPaint returns before drawing anything, including the background.
    ''' </summary>
    Private mblnRedraw As Boolean = True

    Private mrectUnpublishedBar As Rectangle = Nothing
    ''' <summary>
    ''' Link hit area, rebuilt on every paint. Zero width, the default and the value MouseUp leaves,
    ''' makes the mouse-down, leave and up handlers return early.
    ''' </summary>
    Private mrectPublishHotspot As Rectangle = Nothing
    ''' <summary>
    ''' Set by MouseMove while the pointer is inside the hotspot; Click acts only while it is True.
    ''' </summary>
    Private mblnPublishHovered As Boolean = False
    ''' <summary>
    ''' Set by a press inside the hotspot and cleared again by MouseUp.
    ''' </summary>
    Private mblnRecentPublishedMouseDown As Boolean = False

    Private mobjUnpublishedMsgFont As Font = Nothing
    Private mobjPublishFont As Font = Nothing
    Private mobjCloseIcon As Image = Nothing

    Private mblnPublishBarVisible As Boolean = False
    Private mstrIconKey As String = String.Empty
    Private mstrUnpublishedMsg As String = String.Empty
    Private mstrPublishLinkText As String = String.Empty
    Private mclrUnpublishedBackcolor As Color = Color.White
    Private mclrPublishLinkHovered As Color = Color.White
    Private mclrPublishLinkClicked As Color = Color.White

    Public Event ClickedPublishLink()
    Public Event UnpublishedBarClosed()

    Public Property PublishBarVisible As Boolean
        Get
            PublishBarVisible = mblnPublishBarVisible
        End Get
        Set(value As Boolean)
            mblnPublishBarVisible = value
        End Set
    End Property

    Public Property Redraw As Boolean
        Get
            Redraw = mblnRedraw
        End Get
        Set(value As Boolean)
            mblnRedraw = value
        End Set
    End Property

    Public WriteOnly Property Session As FOXSession.CSession
        Set
            On Error GoTo ErrorHandler

            ' Assigning Nothing clears only this field, so the diag, theme and image list from the
            ' previous session stay in place.
            mobjSession = value
            If mobjSession Is Nothing Then Exit Property

            With mobjSession
                mobjDiag = .Diag
                mobjTheme = .Theme
                mobjMainImageList = .MainImageList
            End With

            Exit Property
ErrorHandler:
            Call MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, Err.Number, Err.Description)
            Resume Next
        End Set
    End Property

    ''' <summary>
    ''' Returns a fixed 43 pixels to callers; the control never applies it to itself.
    ''' </summary>
    Public ReadOnly Property StandardHeight As Integer
        Get
            StandardHeight = 43
        End Get
    End Property

    Public Sub New()
        MyBase.New()
        On Error GoTo ErrorHandler

        InitializeComponent()

        ' Setting standard style
        Me.ResizeRedraw = True
        ' ResizeRedraw above forces a full repaint on resize, so the vertical centring in OnPaint
        ' follows the new height. Double buffering hides the clear-then-draw cycle that runs on
        ' each hover change.
        Me.DoubleBuffered = True
        Me.TabStop = False

        Me.Height = mintUSERCONTROL_HEIGHT

        ' Both fonts use the same face and size so the link lines up with the message; only the
        ' underline differs. The Disposed handler releases them.
        mobjUnpublishedMsgFont = New Font("Segoe UI", 9.5, FontStyle.Regular)
        mobjPublishFont = New Font("Segoe UI", 9.5, FontStyle.Underline)

        Exit Sub
ErrorHandler:
        Call MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, Err.Number, Err.Description)
        Resume Next
    End Sub

    Private Sub ucUnpublishedBar_Click(sender As Object, e As EventArgs) Handles Me.Click
        On Error GoTo ErrorHandler

        ' Click relies on the hover state kept by MouseMove, not on the click position, so clicks
        ' elsewhere on the bar do nothing.
        If mblnPublishHovered <> True Then Exit Sub

        ' With empty link text there is no visible link, so no event is raised.
        If mstrPublishLinkText <> "" Then DoCmd_Publish()

        Exit Sub
ErrorHandler:
        Call MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, Err.Number, Err.Description)
        Resume Next
    End Sub

    Private Overloads Sub ucUnpublishedBar_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        On Error GoTo ErrorHandler

        Dim blnIsPublishMouseDown As Boolean = False

        If Me.Enabled <> True Then Exit Sub
        ' A zero-width hotspot means no paint has laid out the link since the last reset.
        If mrectPublishHotspot.Width = 0 Then Exit Sub

        'Check if it's the publish link mouse down
        blnIsPublishMouseDown = mrectPublishHotspot.Contains(e.Location)

        If blnIsPublishMouseDown = True Then
            mblnRecentPublishedMouseDown = True
            ' The repaint also rebuilds the hotspot from the current layout.
            Invalidate()
        End If

        Exit Sub
ErrorHandler:
        If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then Call mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, Err.Number, Err.Description)
        Call MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, Err.Number, Err.Description)
        Resume Next
    End Sub

    Private Sub ucUnpublishedBar_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        On Error GoTo ErrorHandler

        Dim blnInvalidate As Boolean = False

        If Me.Enabled <> True Then Exit Sub
        If mrectPublishHotspot.Width = 0 Then Exit Sub

        If mblnPublishHovered = True Then
            mblnPublishHovered = False
            blnInvalidate = True
        End If

        ' From here on, a failing Invalidate is skipped silently instead of being logged.
        On Error Resume Next
        If blnInvalidate = True Then Invalidate()

        Exit Sub
ErrorHandler:
        If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then Call mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, Err.Number, Err.Description)
        Call MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, Err.Number, Err.Description)
        Resume Next
    End Sub

    Private Overloads Sub ucUnpublishedBar_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        On Error GoTo ErrorHandler
        Dim blnIsPublishHovered As Boolean = False
        Dim blnNewPublishHovered As Boolean = False
        Dim blnChangeCursor As Boolean = False

        If Me.Enabled <> True Then Exit Sub

        ' Contains is False for a zero-width rectangle, so hover cannot start before the first
        ' paint.
        blnIsPublishHovered = mrectPublishHotspot.Contains(e.Location)

        'Check if there's a need to Invalidate
        If mblnPublishHovered <> blnIsPublishHovered Then
            ' Repaint only when the hover state flips, not on every mouse move.
            mblnPublishHovered = blnIsPublishHovered
            blnNewPublishHovered = True
        End If

        'Check if Cursor should be set to hand icon
        If blnIsPublishHovered = True Then blnChangeCursor = True

        'Check if Cursor should be set to hand icon
        If blnIsPublishHovered = True Then blnChangeCursor = True

        ' The cursor is set on every move, so it returns to the arrow as soon as the pointer
        ' leaves the link area.
        If blnChangeCursor = True Then
            Cursor = Cursors.Hand
        Else
            Cursor = Cursors.Default
        End If

        'Invalidate
        If blnNewPublishHovered = True Then Invalidate()

        Exit Sub
ErrorHandler:
        If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then Call mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, Err.Number, Err.Description)
        Call MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, Err.Number, Err.Description)
        Resume Next
    End Sub

    Private Overloads Sub ucUnpublishedBar_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        On Error GoTo ErrorHandler

        If Me.Enabled <> True Then Exit Sub
        If mrectPublishHotspot.Width = 0 Then Exit Sub

        'Publish link was clicked
        If mblnRecentPublishedMouseDown = True Then
            ' In WinForms, Click is raised before MouseUp, so Click has already seen the hover
            ' flag that is cleared here. Clearing the hotspot makes hover and presses ignored
            ' until the repaint below rebuilds it.
            mblnPublishHovered = False
            mblnRecentPublishedMouseDown = False
            mrectPublishHotspot = Nothing
        End If

        On Error Resume Next
        ' Repaints every time, which also restores the hotspot.
        Invalidate()

        Exit Sub
ErrorHandler:
        If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then Call mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, Err.Number, Err.Description)
        Call MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, Err.Number, Err.Description)
        Resume Next
    End Sub

    Private Sub ucUnpublishedBar_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        On Error GoTo ErrorHandler

        Exit Sub
ErrorHandler:

        Call MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, Err.Number, Err.Description)
        Resume Next
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim strImageKey As String = String.Empty
        Dim objSize As New SizeF
        Dim lngY As Integer = 0, lngX As Integer = 0

        On Error GoTo ErrorHandler

        ' The base class painting is skipped as well.
        If mblnRedraw <> True Then Exit Sub

        MyBase.OnPaint(e)

        With e.Graphics
            'setting very high speed with no concern on the quality
            .SmoothingMode = Drawing2D.SmoothingMode.HighSpeed

            ' Fills with the colour chosen in ShowUnPublished; it stays white until that runs.
            .Clear(mclrUnpublishedBackcolor)

            'unpublished icon
            lngY = (Me.ClientSize.Height - 14) / 2
            lngX = 14

            With mobjMainImageList
                ' The icon sits 14 pixels from the left and is centred for a 14-pixel height. With
                ' a client height of 43, (43 - 14) / 2 = 14.5, which VB's round-half-to-even
                ' conversion to Integer turns into 14.
                .Draw(e.Graphics, New Point(lngX, lngY), .Images.IndexOfKey(mstrIconKey))
            End With

            'unpublished text
            mobjBrush.Color = Color.White
            objSize = .MeasureString(mstrUnpublishedMsg, mobjUnpublishedMsgFont)
            ' The text starts at 14 + 16 + 10 = 40, which reserves 16 pixels for the icon slot.
            lngX += 16 + mintControlSpacing
            lngY = ((Me.ClientSize.Height - objSize.Height) / 2)

            .DrawString(mstrUnpublishedMsg, mobjUnpublishedMsgFont, mobjBrush, lngX, lngY)

            'Publish link
            lngX += CInt(objSize.Width) + mintControlSpacing
            ' The link starts after the measured message width plus spacing. For example, a width
            ' of 200.6 becomes CInt 201, giving x = 40 + 201 + 10 = 251.
            objSize = .MeasureString(mstrPublishLinkText, mobjPublishFont)
            lngY = ((Me.ClientSize.Height - objSize.Height) / 2)
            ' The hotspot covers the full client height, so the pointer counts as on the link
            ' above or below the text as well. The Single width is converted to Integer.
            mrectPublishHotspot = New Rectangle(lngX, 0, objSize.Width, Me.ClientSize.Height)

            mobjBrush.Color = Color.White
            ' The link is drawn with the same white brush whatever the hover state; hovering
            ' changes only the cursor and triggers the repaint.
            .DrawString(mstrPublishLinkText, mobjPublishFont, mobjBrush, lngX, lngY)

        End With

        Exit Sub
ErrorHandler:

        Call MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, Err.Number, Err.Description)
        Resume Next
    End Sub

    Public Sub ShowUnPublished(strIconKey As String, strUnpublishedText As String, strPublishText As String)
        On Error GoTo ErrorHandler

        'init
        mstrIconKey = strIconKey
        mstrUnpublishedMsg = strUnpublishedText
        mstrPublishLinkText = strPublishText

        If mobjTheme.IsThemeDark Then
            mclrUnpublishedBackcolor = mobjTheme.InfoBarBackcolor_Highlighted
        Else
            mclrUnpublishedBackcolor = mobjTheme.InfoBarBackcolor_Highlighted
        End If

        ' Refresh paints at once, so the new text and hotspot are ready before this returns;
        ' Invalidate would only queue the paint.
        Refresh()

        Exit Sub
ErrorHandler:

        If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then Call mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, Err.Number, Err.Description)
        Call MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, Err.Number, Err.Description)
        Resume Next
    End Sub

    Private Sub DoCmd_Publish()
        On Error GoTo ErrorHandler

        ' Handlers run synchronously, inside the Click event.
        RaiseEvent ClickedPublishLink()

        Exit Sub
ErrorHandler:

        If mobjDiag IsNot Nothing Then If mobjDiag.IsTraceOn Then Call mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, Err.Number, Err.Description)
        Call MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, Err.Number, Err.Description)
        Resume Next
    End Sub

    Private Sub mobjTheme_ThemeChanged() Handles mobjTheme.ThemeChanged
        On Error GoTo ErrorHandler

        ' Reapplying the stored texts re-reads the background colour from the changed theme.
        ShowUnPublished(mstrIconKey, mstrUnpublishedMsg, mstrPublishLinkText)
        Invalidate()
        Exit Sub
ErrorHandler:
        Call MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, Err.Number, Err.Description)
        Resume Next
    End Sub

    Private Sub ucUnpublishedBar_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        On Error Resume Next

        ' Releases the fonts made in the constructor. The fields are then set to Nothing, so the
        ' checks above make a repeated run skip disposal.
        If mobjUnpublishedMsgFont IsNot Nothing Then mobjUnpublishedMsgFont.Dispose()
        If mobjPublishFont IsNot Nothing Then mobjPublishFont.Dispose()
        mobjUnpublishedMsgFont = Nothing
        mobjPublishFont = Nothing
    End Sub
End Class
