' Stand-in for the bot designer's session (FOXSession.CSession): the designer program is not
' here. It holds what the FOXControls library reads from it: texts by key, the linked projects,
' the trace object, the theme and the main image list.
Namespace FOXSession

    Public Class CSession

        Private ReadOnly mdicTexts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Property Diag As FOXDiag.CDiag = Nothing
        Public Property Theme As New FOXThemes.CTheme
        Public Property MainImageList As New ImageList
        ''' <summary>Nothing while the open project has no linked project collection.</summary>
        Public Property LinkedProjects As List(Of FOXProject.CLinkedProject) = Nothing

        ''' <summary>The texts of the user interface by key, as the designer loads them.</summary>
        Public ReadOnly Property Texts As Dictionary(Of String, String)
            Get
                Return mdicTexts
            End Get
        End Property

        ''' <summary>Returns the text of a key; a key without text comes back as the key.</summary>
        Public Function Lang(strKey As String, enmLanguage As FOXEnum.genmLanguage) As String
            Dim strText As String = Nothing
            If mdicTexts.TryGetValue(strKey, strText) Then Return strText
            Return strKey
        End Function

    End Class

End Namespace
