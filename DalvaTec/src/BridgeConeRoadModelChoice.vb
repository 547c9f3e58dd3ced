''' <summary>
''' Holds a model name and a relative path, turning null for either into an empty string. Display
''' text is the name alone when the path is blank or whitespace; otherwise it is the name, an em
''' dash and the path. ToString returns that same display text.
''' </summary>
Friend NotInheritable Class BridgeConeRoadModelChoice
    Private _ModelName As String
    Private _RelativePath As String

    Public Sub New(modelName As String, relativePath As String)
        _ModelName = If(modelName, String.Empty)
        _RelativePath = If(relativePath, String.Empty)
    End Sub

    Public ReadOnly Property ModelName As String
        Get
            Return _ModelName
        End Get
    End Property

    Public ReadOnly Property RelativePath As String
        Get
            Return _RelativePath
        End Get
    End Property

    Public ReadOnly Property DisplayName As String
        Get
            If String.IsNullOrWhiteSpace(RelativePath) Then Return ModelName
            Return ModelName & " — " & RelativePath
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return DisplayName
    End Function

End Class
