Imports FOXCommonControls
Imports FOXProject

''' <summary>
''' Base form of the settings of one action step. Open sets the session and the step
''' (TempAction), then InitFormLayout builds the controls and LoadFormValues fills them. OK saves
''' (SaveActionSettings) only when Validate passes, and closes with DialogResult.OK.
''' </summary>
Public Class frmAction__BASE
    Inherits Form

    Protected mobjTempAction As CAction = Nothing
    Protected WithEvents mobjFormLayoutEngine As FOXCommonControls.FormLayoutEngine = Nothing
    Protected mobjSession As FOXSession.CSession = Nothing
    Protected mobjDiag As FOXDiag.CDiag = Nothing

    Private ReadOnly mpnlButtons As New Panel With {.Dock = DockStyle.Bottom, .Height = 40, .BackColor = SystemColors.Control}
    Private WithEvents mbtnOK As New Button With {.Text = "OK", .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
    Private WithEvents mbtnCancel As New Button With {.Text = "Cancel", .Anchor = AnchorStyles.Top Or AnchorStyles.Right, .DialogResult = DialogResult.Cancel}

    Public Sub New()
        MyBase.New()
        mobjFormLayoutEngine = New FOXCommonControls.FormLayoutEngine

        mbtnCancel.Location = New Point(mpnlButtons.Width - mbtnCancel.Width - 12, 8)
        mbtnOK.Location = New Point(mbtnCancel.Left - mbtnOK.Width - 6, 8)
        mpnlButtons.Controls.Add(mbtnOK)
        mpnlButtons.Controls.Add(mbtnCancel)
        Me.Controls.Add(mpnlButtons)
        Me.AcceptButton = mbtnOK
        Me.CancelButton = mbtnCancel
    End Sub

    Protected ReadOnly Property FormLayoutEngine As FOXCommonControls.FormLayoutEngine
        Get
            Return mobjFormLayoutEngine
        End Get
    End Property

    ''' <summary>Shows the step's settings: blnEditing loads its stored values, else the controls
    ''' start empty.</summary>
    Public Sub Open(objSession As FOXSession.CSession, objAction As CAction, blnEditing As Boolean)
        mobjSession = objSession
        If objSession IsNot Nothing Then mobjDiag = objSession.Diag
        TempAction = objAction
        InitFormLayout()
        LoadFormValues(blnEditing)
    End Sub

    Public Overridable Property TempAction() As CAction
        Get
            Return mobjTempAction
        End Get
        Set(value As CAction)
            mobjTempAction = value
        End Set
    End Property

    Public Overridable Sub InitFormLayout()
        mobjFormLayoutEngine.Display(Me)
    End Sub

    Public Overridable Sub LoadFormValues(ByVal blnEditing As Boolean)
    End Sub

    Public Overridable Sub SaveActionSettings()
    End Sub

    ''' <summary>True when the values on the form may be saved.</summary>
    Public Overridable Shadows Function Validate() As Boolean
        Return True
    End Function

    Public Overridable Sub mobjFormLayoutEngine_CheckboxCheckedChanged(ByRef objSender As ccCheckbox, e As EventArgs, strKey As String) Handles mobjFormLayoutEngine.CheckboxCheckedChanged
    End Sub

    Private Sub mbtnOK_Click(sender As Object, e As EventArgs) Handles mbtnOK.Click
        If Not Validate() Then Exit Sub
        SaveActionSettings()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
