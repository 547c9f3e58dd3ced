''' <summary>
''' Versioned list of interval settings, serialized as one JSON payload.
''' </summary>
Public NotInheritable Class BridgeMonolithParameters
    Public Property Version As Integer = 1
    Public Property Intervals As List(Of BridgeMonolithIntervalParameters) = New List(Of BridgeMonolithIntervalParameters)()
End Class
