' Defines the three dimension keys that offsets and values are stored under, plus a check that
' throws ArgumentException for any other string, including Nothing.
Namespace DrawingCore
Public NotInheritable Class CubeDimensionIds
    Public Const Width As String = "width"
    Public Const Height As String = "height"
    Public Const Depth As String = "depth"

    Private Sub New()
    End Sub

    Friend Shared Sub Validate(dimensionId As String)
        If dimensionId <> Width _
            AndAlso dimensionId <> Height _
            AndAlso dimensionId <> Depth Then
            Throw New ArgumentException("Неизвестный идентификатор размера.", NameOf(dimensionId))
        End If
    End Sub
End Class
End Namespace
