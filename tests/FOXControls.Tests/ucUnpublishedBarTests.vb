' The controls share one display: the tests run one after the other.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ucUnpublishedBarTests

    ''' <summary>Lets the test press the mouse on the bar as a user would.</summary>
    Private Class CTestBar
        Inherits FOXControls.ucUnpublishedBar

        Public Sub ClickAt(lngX As Integer)
            Dim e As New MouseEventArgs(MouseButtons.Left, 1, lngX, Height \ 2, 0)
            OnMouseMove(e)
            OnMouseDown(e)
            OnClick(e)
            OnMouseUp(e)
            Application.DoEvents()
        End Sub

        Public Function HoversLinkAt(lngX As Integer) As Boolean
            OnMouseMove(New MouseEventArgs(MouseButtons.None, 0, lngX, Height \ 2, 0))
            Return Cursor Is Cursors.Hand
        End Function
    End Class

    <Fact>
    Public Sub ClickOnPublishLinkRaisesClickedPublishLink()
        Using frmHost As New Form With {.ClientSize = New Size(600, 100)}
            Dim objBar As New CTestBar With {.Dock = DockStyle.Fill}
            Dim intClicks As Integer = 0
            AddHandler objBar.ClickedPublishLink, Sub() intClicks += 1
            frmHost.Controls.Add(objBar)
            frmHost.Show()
            objBar.Session = New FOXSession.CSession
            objBar.ShowUnPublished("unpublished", "Not published.", "Publish now")
            Application.DoEvents()

            'the message left of the link is no link
            objBar.ClickAt(45)
            Assert.Equal(0, intClicks)

            Dim lngLinkX As Integer = Enumerable.Range(45, 500).FirstOrDefault(Function(x) objBar.HoversLinkAt(x))
            Assert.NotEqual(0, lngLinkX)
            objBar.ClickAt(lngLinkX + 2)
            Assert.Equal(1, intClicks)
        End Using
    End Sub

End Class
