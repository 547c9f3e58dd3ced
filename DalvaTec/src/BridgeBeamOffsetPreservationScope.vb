''' <summary>
''' Keeps, per thread, a copied map from beam row number to a two-value offset array, so that code
''' running inside a using block can read preserved offsets through TryGet. Begin copies the first
''' two elements of each array, makes the copy active and remembers the map that was active before.
''' Dispose restores that earlier map once, so nested scopes unwind in reverse order. Because the
''' field is ThreadStatic, a scope must be disposed on the thread that began it. Outside any scope,
''' TryGet returns False.
''' </summary>
Friend NotInheritable Class BridgeBeamOffsetPreservationScope
    Implements IDisposable

    <ThreadStatic>
    Private Shared ActiveOffsets As Dictionary(Of Integer, Double())

    Private ReadOnly _previous As Dictionary(Of Integer, Double())
    Private _disposed As Boolean

    Private Sub New(offsets As Dictionary(Of Integer, Double()))
        _previous = ActiveOffsets
        ActiveOffsets = offsets.
            ToDictionary(Function(pair) pair.Key,
                         Function(pair) New Double() {pair.Value(0), pair.Value(1)})
    End Sub

    Friend Shared Function Begin(offsets As Dictionary(Of Integer, Double())) As IDisposable
        If offsets Is Nothing OrElse offsets.Count = 0 Then
            Throw New ArgumentException("Не заданы сохраненные смещения рядов балок.", NameOf(offsets))
        End If

        Return New BridgeBeamOffsetPreservationScope(offsets)
    End Function

    Friend Shared Function TryGet(rowNumber As Integer, ByRef offsets As Double()) As Boolean
        offsets = Nothing
        If ActiveOffsets Is Nothing OrElse Not ActiveOffsets.ContainsKey(rowNumber) Then Return False

        offsets = ActiveOffsets(rowNumber)
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return

        _disposed = True
        ActiveOffsets = _previous
    End Sub
End Class
