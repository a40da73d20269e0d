<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAction_RefreshLinks
    Inherits FOXControls.frmAction__BASE

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        On Error GoTo ErrorHandler
        Dim lngErrNumber As Integer
        Dim strErrDescription As String

        If Not (mobjFormLayoutEngine.Control(mstrKEY_TEXT_LINK) Is Nothing) Then
            Dim objTextbox = DirectCast(mobjFormLayoutEngine.Control(mstrKEY_TEXT_LINK), FOXCommonControls.ucTextbox)
            RemoveHandler objTextbox.MouseDown, AddressOf HandleLinkTextboxMouseDown
            objTextbox = Nothing
        End If
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)

        On Error Resume Next
        Exit Sub
ErrorHandler:
        lngErrNumber = Err.Number
        strErrDescription = Err.Description
        If Not mobjDiag Is Nothing AndAlso mobjDiag.IsTraceOn Then
            mobjDiag.AddTraceErr(System.Reflection.MethodBase.GetCurrentMethod, lngErrNumber, strErrDescription, 0, FOXEnum.genmTraceLineColor.genmTraceLineColor_Red, -1)
        End If
        FOXDiag.modDiag.MyPrintErr(System.Reflection.MethodBase.GetCurrentMethod, lngErrNumber, strErrDescription)
        Resume Next
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'frmAction_UpdateLink
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Red
        Me.ClientSize = New System.Drawing.Size(392, 212)
        Me.Name = "frmAction_UpdateLink"
        Me.Text = "frmAction_UpdateLink"
        Me.ResumeLayout(False)

    End Sub

End Class
