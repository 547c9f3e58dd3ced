' Holds the editable parameters of one bridge fence element (kind, side, start and end offsets,
' and the stretches to leave out) and derives its lengths from them. TotalLength, SkipLength and
' NetLength are computed on every read, so they always follow the current offsets and skip list.
' Boundaries carries computed geometry and is kept out of JSON. Clone copies everything except
' Boundaries.
Imports Newtonsoft.Json

Public Enum BridgeFenceKind
    Barrier
    Railing
End Enum

Public Enum BridgeFenceSide
    Left
    Right
End Enum

Public Class BridgeFenceSkipInterval
    Public Property StartOffset As Double

    Public Property EndOffset As Double

    Public Sub New()
    End Sub

    Public Sub New(startOffset As Double, endOffset As Double)
        Me.StartOffset = startOffset
        Me.EndOffset = endOffset
    End Sub
End Class

Public Class BridgeFenceElementParameters
    Public Sub New()
        SkipIntervals = New List(Of BridgeFenceSkipInterval)
    End Sub

    Public Property Id As Guid = Guid.NewGuid()

    Public Property Kind As BridgeFenceKind = BridgeFenceKind.Barrier

    Public Property Side As BridgeFenceSide = BridgeFenceSide.Left

    Public Property StartOffset As Double = 0.0

    Public Property EndOffset As Double = 5.0

    Public ReadOnly Property TotalLength As Double
        Get
            ' Clamped at zero, so a reversed range such as 3 to 1 reports 0 rather than -2.
            Return Math.Max(0.0, EndOffset - StartOffset)
        End Get
    End Property

    Public ReadOnly Property SkipLength As Double
        Get
            ' Adds end minus start of each interval as stored, without clipping it to the
            ' element's own range.
            Return SkipIntervals.Sum(Function(item) item.EndOffset - item.StartOffset)
        End Get
    End Property

    Public ReadOnly Property NetLength As Double
        Get
            ' Example: offsets 0 to 5 with one skip from 1 to 2 give 5 - 1 = 4.
            Return Math.Max(0.0, TotalLength - SkipLength)
        End Get
    End Property

    ''' <summary>
    ''' Geometry is not serialized, so it is Nothing after deserialization until assigned again.
    ''' </summary>
    <JsonIgnore>
    Public Property Boundaries As List(Of List(Of Topomatic.Cad.Foundation.Vector3D))

    Public Property SkipIntervals As List(Of BridgeFenceSkipInterval)

    Public Function Clone() As BridgeFenceElementParameters
        Dim copy As New BridgeFenceElementParameters

        ' The Id is kept, so the copy has the same identity as the source.
        copy.Id = Id
        copy.Kind = Kind
        copy.Side = Side
        copy.StartOffset = StartOffset
        copy.EndOffset = EndOffset

        ' New interval objects are built, so editing the copy's skips leaves the source's skips
        ' untouched; Boundaries stays Nothing on the copy.
        copy.SkipIntervals = New List(Of BridgeFenceSkipInterval)(
            SkipIntervals.Select(Function(item) New BridgeFenceSkipInterval(item.StartOffset, item.EndOffset))
        )

        Return copy
    End Function
End Class
