''' <summary>
''' Immutable record of one preview link between two offset/elevation points on a bridge deck side;
''' the constructor copies its nine arguments into read-only properties, which nothing can change
''' afterwards.
''' </summary>
Public NotInheritable Class BridgeDeckPreviewLink
    ''' <summary>
    ''' Does no checking, so null strings, reversed offsets or any doubles are stored as given.
    ''' </summary>
    Public Sub New(elementId As String, _
                   side As BridgeDeckSide, _
                   startOffset As Double, _
                   startElevation As Double, _
                   endOffset As Double, _
                   endElevation As Double, _
                   slopePermille As Double, _
                   isReverse As Boolean, _
                   label As String)
        Me.ElementId = elementId
        Me.Side = side
        Me.StartOffset = startOffset
        Me.StartElevation = startElevation
        Me.EndOffset = endOffset
        Me.EndElevation = endElevation
        Me.SlopePermille = slopePermille
        Me.IsReverse = isReverse
        Me.Label = label
    End Sub

    Public ReadOnly Property ElementId As String
    Public ReadOnly Property Side As BridgeDeckSide
    Public ReadOnly Property StartOffset As Double
    Public ReadOnly Property StartElevation As Double
    Public ReadOnly Property EndOffset As Double
    Public ReadOnly Property EndElevation As Double
    ''' <summary>
    ''' Stored as passed in, not derived from the offsets and elevations, so it can disagree with
    ''' them.
    ''' </summary>
    Public ReadOnly Property SlopePermille As Double
    ''' <summary>
    ''' Only recorded here; nothing in this class swaps start and end values.
    ''' </summary>
    Public ReadOnly Property IsReverse As Boolean
    Public ReadOnly Property Label As String
End Class
