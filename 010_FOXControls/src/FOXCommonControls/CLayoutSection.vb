Namespace Global.FOXCommonControls

    ''' <summary>
    ''' A band of the form layout with side-by-side columns of equal width, numbered from 1.
    ''' </summary>
    Public Class CLayoutSection

        Private ReadOnly mlstColumns As New List(Of CLayoutColumn)

        Public ReadOnly Property Key As String

        Friend Sub New(objEngine As FormLayoutEngine, strKey As String, intColumns As Integer)
            Key = strKey
            ' At least one column is made, so intColumns of 0 or below gives one, which keeps
            ' LayoutControls from dividing by zero.
            For intColumn As Integer = 1 To Math.Max(intColumns, 1)
                mlstColumns.Add(New CLayoutColumn(objEngine))
            Next
        End Sub

        ''' <summary>
        ''' Numbered from 1: section(1) is the first column; 0 or a number above the count throws
        ''' ArgumentOutOfRangeException from the list.
        ''' </summary>
        Default Public ReadOnly Property Item(intColumn As Integer) As CLayoutColumn
            Get
                Return mlstColumns(intColumn - 1)
            End Get
        End Property

        Friend ReadOnly Property Columns As List(Of CLayoutColumn)
            Get
                Return mlstColumns
            End Get
        End Property

    End Class

End Namespace
