Namespace Global.FOXCommonControls

    ''' <summary>
    ''' Check box of the form layout engine, known by its layout key.
    ''' </summary>
    Public Class ccCheckbox
        Inherits CheckBox

        Public Property Key As String = String.Empty

        Public Sub New()
            MyBase.New()
            Me.AutoSize = True
        End Sub

    End Class

End Namespace
