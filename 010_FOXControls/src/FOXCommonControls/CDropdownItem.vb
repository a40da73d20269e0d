Namespace Global.FOXCommonControls

    ''' <summary>
    ''' One entry of a ucTextbox drop-down: the text shown (and put into the box when picked) and a
    ''' tag the caller keeps with it.
    ''' </summary>
    Public Class CDropdownItem

        Public Property Text As String = String.Empty
        Public Property Tag As Object = Nothing

        Public Overrides Function ToString() As String
            Return Text
        End Function

    End Class

End Namespace
