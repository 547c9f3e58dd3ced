' Validates a beam given as a bearing segment and a physical segment, which must lie on the same
' line and point the same way, and then derives a Revision hash from all the inputs. The
' constructor computes unit directions for both segments and a tolerance scaled to the
' coordinates. It then tests both physical endpoints against the bearing line and checks the
' orientation with a dot product. Every helper rejects NaN or infinity instead of letting them
' pass into later arithmetic.
Namespace DrawingCore
''' <summary>Описывает балку как пару осей: несущую ось опор и кроющую физическую ось балки.</summary>
Public NotInheritable Class SourceBeamAxisSnapshot

    ''' <summary>
    ''' The smallest largest-component difference still accepted as a real direction. It is also the
    ''' per-unit factor in the line tolerance.
    ''' </summary>
    Private Const MinimumDirectionComponent As Double = 0.000000000001R

    Public Sub New(spanNumber As Integer, rowNumber As Integer, axisRawId As String,
                   bearingStart As ModelPoint3, bearingEnd As ModelPoint3,
                   physicalStart As ModelPoint3, physicalEnd As ModelPoint3)
        If spanNumber < 1 Then Throw New ArgumentOutOfRangeException(NameOf(spanNumber))
        If bearingStart Is Nothing Then Throw New ArgumentNullException(NameOf(bearingStart))
        If bearingEnd Is Nothing Then Throw New ArgumentNullException(NameOf(bearingEnd))
        If physicalStart Is Nothing Then Throw New ArgumentNullException(NameOf(physicalStart))
        If physicalEnd Is Nothing Then Throw New ArgumentNullException(NameOf(physicalEnd))
        ' The trimmed id is both stored and hashed, so ids that differ only in outer whitespace
        ' get the same Revision.
        Dim normalizedAxisRawId = ContractValidation.RequiredText(axisRawId, NameOf(axisRawId)).Trim()

        Dim bearingDirection = NormalizeDirection(bearingStart, bearingEnd, NameOf(bearingEnd))
        Dim physicalDirection = NormalizeDirection(physicalStart, physicalEnd, NameOf(physicalEnd))
        ' All four points feed the tolerance, so it grows with the largest absolute coordinate of
        ' either segment.
        Dim lineTolerance = ComputeLineTolerance(bearingStart, bearingEnd, physicalStart, physicalEnd)
        If Not PointIsOnLine(physicalStart, bearingStart, bearingDirection, lineTolerance) OrElse
           Not PointIsOnLine(physicalEnd, bearingStart, bearingDirection, lineTolerance) Then
            Throw New ArgumentException("Физическая ось балки должна лежать на несущей оси.", NameOf(physicalEnd))
        End If
        ' This is the cosine between the two unit directions. Because collinearity has already
        ' passed, it is near +1 or −1. For example, bearing (0,0,0)→(10,0,0) with physical
        ' (8,0,0)→(2,0,0) gives physical direction (−1,0,0) and a dot product of −1, so the
        ' constructor throws.
        Dim orientation = bearingDirection(0) * physicalDirection(0) + bearingDirection(1) * physicalDirection(1) + bearingDirection(2) * physicalDirection(2)
        If Not Finite(orientation) OrElse orientation <= 0.0R Then
            Throw New ArgumentException("Физическая ось балки должна сохранять направление несущей оси.", NameOf(physicalEnd))
        End If

        Me.SpanNumber = spanNumber
        Me.RowNumber = rowNumber
        Me.AxisRawId = normalizedAxisRawId
        Me.BearingStart = bearingStart
        Me.BearingEnd = bearingEnd
        Me.PhysicalStart = physicalStart
        Me.PhysicalEnd = physicalEnd
        ' Revision is computed only after every check has passed, so a rejected input never
        ' produces a hash.
        Me.Revision = StableContractHash.BeamAxis(spanNumber, rowNumber, normalizedAxisRawId, bearingStart, bearingEnd, physicalStart, physicalEnd)
    End Sub

    Public ReadOnly Property SpanNumber As Integer
    Public ReadOnly Property RowNumber As Integer
    Public ReadOnly Property AxisRawId As String
    Public ReadOnly Property BearingStart As ModelPoint3
    Public ReadOnly Property BearingEnd As ModelPoint3
    Public ReadOnly Property PhysicalStart As ModelPoint3
    Public ReadOnly Property PhysicalEnd As ModelPoint3
    Public ReadOnly Property Revision As String

    ''' <summary>
    ''' Dividing by the largest component before squaring avoids overflow. A delta of
    ''' (3e200,4e200,0) scales to (0.75,1,0), which has length 1.25 and unit direction (0.6,0.8,0).
    ''' Squaring the raw values would overflow to infinity.
    ''' </summary>
    Private Shared Function NormalizeDirection(first As ModelPoint3, last As ModelPoint3, parameterName As String) As Double()
        Dim dx = last.X - first.X, dy = last.Y - first.Y, dz = last.Z - first.Z
        If Not Finite(dx) OrElse Not Finite(dy) OrElse Not Finite(dz) Then
            Throw New ArgumentException("Координаты оси не образуют конечный вектор.", parameterName)
        End If
        Dim scale = Math.Max(Math.Abs(dx), Math.Max(Math.Abs(dy), Math.Abs(dz)))
        If Not Finite(scale) OrElse scale <= MinimumDirectionComponent Then Throw New ArgumentException("Ось должна иметь ненулевую длину.", parameterName)
        Dim ux = dx / scale, uy = dy / scale, uz = dz / scale
        Dim length = Math.Sqrt(ux * ux + uy * uy + uz * uz)
        If Not Finite(length) OrElse length <= 0.0R Then Throw New ArgumentException("Ось должна иметь конечное направление.", parameterName)
        Return {ux / length, uy / length, uz / length}
    End Function

    ''' <summary>
    ''' Returns 1e-12 times the largest absolute coordinate (at least 1), clamped to the range 1e-9
    ''' to 1e-5. Coordinates up to 5000 give 5e-9. The 1e-9 floor applies below 1000, and the 1e-5
    ''' ceiling applies from 1e7 upward.
    ''' </summary>
    Private Shared Function ComputeLineTolerance(ParamArray points() As ModelPoint3) As Double
        Dim scale = 1.0R
        For Each point In points
            scale = Math.Max(scale, Math.Abs(point.X))
            scale = Math.Max(scale, Math.Abs(point.Y))
            scale = Math.Max(scale, Math.Abs(point.Z))
        Next
        Return Math.Min(0.00001R, Math.Max(0.000000001R, MinimumDirectionComponent * scale))
    End Function

    ''' <summary>
    ''' Removes the part of the offset that runs along the direction and compares the largest
    ''' remaining component with the tolerance. This is a max-norm test, not a Euclidean distance.
    ''' With direction (1,0,0) and origin at zero, the point (5,2e-9,0) leaves a residual of
    ''' (0,2e-9,0) and fails a 1e-9 tolerance.
    ''' </summary>
    Private Shared Function PointIsOnLine(point As ModelPoint3, lineOrigin As ModelPoint3, direction() As Double, tolerance As Double) As Boolean
        Dim dx = point.X - lineOrigin.X, dy = point.Y - lineOrigin.Y, dz = point.Z - lineOrigin.Z
        If Not Finite(dx) OrElse Not Finite(dy) OrElse Not Finite(dz) Then Return False
        Dim projection = dx * direction(0) + dy * direction(1) + dz * direction(2)
        If Not Finite(projection) Then Return False
        Dim lx = dx - projection * direction(0), ly = dy - projection * direction(1), lz = dz - projection * direction(2)
        If Not Finite(lx) OrElse Not Finite(ly) OrElse Not Finite(lz) Then Return False
        Return Math.Max(Math.Abs(lx), Math.Max(Math.Abs(ly), Math.Abs(lz))) <= tolerance
    End Function

    Private Shared Function Finite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

End Class
End Namespace
