' Stand-in for the bot designer's project model (FOXProject): an action step with its extended
' properties (ExtProp), and the projects linked to the open project.
Namespace FOXProject

    Public Class CAction
        Public ReadOnly Property ExtProp As New CExtProp
    End Class

    Public Class CLinkedProject
        Public Property Name As String = String.Empty
    End Class

    ''' <summary>Named, typed properties of one action, kept by name.</summary>
    Public Class CExtProp

        Private Class CProperty
            Public DataType As FOXEnum.genmPropertyDataType
            Public PropertyType As FOXEnum.genmPropertyType
            Public Value As Object
        End Class

        Private ReadOnly mdicProperties As New Dictionary(Of String, CProperty)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Adds the property unless it exists already (then it is kept as it is, unless
        ''' blnOverwrite).</summary>
        Public Sub CreateProperty(strName As String, enmDataType As FOXEnum.genmPropertyDataType, enmPropertyType As FOXEnum.genmPropertyType,
                                  objValue As Object, objDefaultValue As Object, blnOverwrite As Boolean)
            If mdicProperties.ContainsKey(strName) AndAlso Not blnOverwrite Then Exit Sub
            Dim objProperty As New CProperty With {.DataType = enmDataType, .PropertyType = enmPropertyType}
            objProperty.Value = ConvertValue(enmDataType, If(objValue, objDefaultValue))
            mdicProperties(strName) = objProperty
        End Sub

        Public Function PropertyExists(strName As String) As Boolean
            Return mdicProperties.ContainsKey(strName)
        End Function

        ''' <summary>The value of a property; reading one that does not exist is an error.</summary>
        Public ReadOnly Property Value(strName As String) As Object
            Get
                Return mdicProperties(strName).Value
            End Get
        End Property

        ''' <summary>Stores a value converted to the property's data type. A missing property is
        ''' added as a string property when blnCreate, else it is an error.</summary>
        Public Sub SetValue(strName As String, objValue As Object, blnCreate As Boolean)
            If Not mdicProperties.ContainsKey(strName) Then
                If Not blnCreate Then Throw New KeyNotFoundException("No extended property " & strName)
                CreateProperty(strName, FOXEnum.genmPropertyDataType.genmPropertyDataType_String, FOXEnum.genmPropertyType.genmPropertyType_Standard, Nothing, Nothing, False)
            End If
            With mdicProperties(strName)
                .Value = ConvertValue(.DataType, objValue)
            End With
        End Sub

        Private Shared Function ConvertValue(enmDataType As FOXEnum.genmPropertyDataType, objValue As Object) As Object
            Select Case enmDataType
                Case FOXEnum.genmPropertyDataType.genmPropertyDataType_Boolean
                    If objValue Is Nothing Then Return False
                    Return CBool(objValue)
                Case Else
                    If objValue Is Nothing Then Return String.Empty
                    Return CStr(objValue)
            End Select
        End Function

    End Class

End Namespace
