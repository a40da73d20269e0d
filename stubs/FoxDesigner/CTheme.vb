' Stand-in for the bot designer's theme (FOXThemes.CTheme): light or dark, the info bar colour,
' and ThemeChanged when the designer switches between them.
Namespace FOXThemes

    Public Class CTheme

        Private mblnIsThemeDark As Boolean = False

        Public Event ThemeChanged()

        Public Property IsThemeDark As Boolean
            Get
                Return mblnIsThemeDark
            End Get
            Set(value As Boolean)
                If mblnIsThemeDark = value Then Exit Property
                mblnIsThemeDark = value
                RaiseEvent ThemeChanged()
            End Set
        End Property

        Public ReadOnly Property InfoBarBackcolor_Highlighted As Color
            Get
                If mblnIsThemeDark Then Return Color.FromArgb(156, 90, 0)
                Return Color.FromArgb(214, 120, 0)
            End Get
        End Property

    End Class

End Namespace
