' Turns picks in the cone plan into stair placement values. ProjectToCrest converts a point into a
' distance along one crest side, measured either on a straight segment of a crest boundary or on a
' crest path built from the full design geometry. TryResolveFreePlan turns two picked points into
' an anchor, a plan azimuth and a run length, returned as BridgeConeFreeStairPlacementResult. The
' methods keep no state and BridgeConeStairPlacement cannot be instantiated. Invalid input to a
' projection throws, while the free-plan resolver reports failure through its Boolean return.
Imports System

''' <summary>
''' Anchor, plan direction and run length of a freely placed stair.
''' </summary>
Public NotInheritable Class BridgeConeFreeStairPlacementResult
    ''' <summary>
    ''' Friend, so results are created only inside this assembly. TryResolveFreePlan passes an
    ''' azimuth in [0, 360) and a positive run length.
    ''' </summary>
    Friend Sub New(anchorX As Double, anchorY As Double, planAzimuthDegrees As Double,
                   planRunLength As Double)
        _AnchorX = anchorX
        _AnchorY = anchorY
        _PlanAzimuthDegrees = planAzimuthDegrees
        _PlanRunLength = planRunLength
    End Sub

    Public ReadOnly Property AnchorX As Double

    Public ReadOnly Property AnchorY As Double

    Public ReadOnly Property PlanAzimuthDegrees As Double

    Public ReadOnly Property PlanRunLength As Double
End Class

''' <summary>
''' Geometry of the interactive crest-stair placement.
''' </summary>
Public NotInheritable Class BridgeConeStairPlacement
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Projects a point located in the cone plan onto the selected crest side path staying on the selected segment.
    ''' </summary>
    Public Shared Function ProjectToCrest(boundary As BridgeConeDesignCrestBoundary,
                                          side As BridgeConeDesignSectionRole,
                                          point As BridgeConeDesignPoint) As Double
        If boundary Is Nothing Then
            Throw New ArgumentNullException(NameOf(boundary))
        End If
        ' Checked up front because the Case Else below would otherwise accept any undefined enum
        ' value as the right side.
        If Not System.Enum.IsDefined(GetType(BridgeConeDesignSectionRole), side) Then
            Throw New ArgumentOutOfRangeException(NameOf(side))
        End If

        Dim startPoint As BridgeConeDesignPoint
        Dim endPoint As BridgeConeDesignPoint
        ' Left runs from NearLeft to FarLeft, Front from NearLeft to NearRight, and the right side
        ' from FarRight to NearRight, so on the right the returned distance is measured from the
        ' far end.
        Select Case side
            Case BridgeConeDesignSectionRole.Left
                startPoint = boundary.NearLeft
                endPoint = boundary.FarLeft
            Case BridgeConeDesignSectionRole.Front
                startPoint = boundary.NearLeft
                endPoint = boundary.NearRight
            Case Else
                startPoint = boundary.FarRight
                endPoint = boundary.NearRight
        End Select

        Dim deltaX = endPoint.X - startPoint.X
        Dim deltaY = endPoint.Y - startPoint.Y
        Dim lineLength = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
        If lineLength <= 0.000000001 Then
            Throw New InvalidOperationException("Выбранная сторона бровки имеет нулевую длину.")
        End If

        ' The dot product with the unnormalized direction, divided by the length, gives the signed
        ' distance from startPoint to the point's foot along the segment.
        Dim rawParameter = ((point.X - startPoint.X) * deltaX + (point.Y - startPoint.Y) * deltaY) / lineLength
        ' The tolerance grows with long segments but never drops below 1e-9. For example, length
        ' 10 gives padding 1e-8, so a raw 10.000000005 passes and is clamped to 10 below, while
        ' 10.1 throws.
        Dim boundaryPadding = 0.000000001 * Math.Max(1.0, lineLength)
        If rawParameter < -boundaryPadding OrElse rawParameter > lineLength + boundaryPadding Then
            Throw New ArgumentOutOfRangeException(NameOf(point),
                                                  "Точка находится за пределами выбранной стороны бровки.")
        End If
        Return Math.Max(0.0, Math.Min(lineLength, rawParameter))
    End Function

    Public Shared Function ProjectToCrest(geometry As BridgeConeDesignGeometryResult,
                                          side As BridgeConeDesignSectionRole,
                                          point As BridgeConeDesignPoint) As Double
        If geometry Is Nothing Then
            Throw New ArgumentNullException(NameOf(geometry))
        End If
        If Not System.Enum.IsDefined(GetType(BridgeConeDesignSectionRole), side) Then
            Throw New ArgumentOutOfRangeException(NameOf(side))
        End If
        ' Building the side's path and projecting onto it are both delegated to
        ' BridgeConeCrestPathGeometry; only the argument checks happen here.
        Return BridgeConeCrestPathGeometry.Project(BridgeConeCrestPathGeometry.CrestPath(geometry, side), point)
    End Function

    Public Shared Function TryResolveFreePlan(first As BridgeConeDesignPoint,
                                              second As BridgeConeDesignPoint,
                                              ByRef result As BridgeConeFreeStairPlacementResult) As Boolean
        ' Cleared first so every False return leaves result as Nothing.
        result = Nothing
        If Not IsFinite(first.X) OrElse Not IsFinite(first.Y) OrElse
           Not IsFinite(second.X) OrElse Not IsFinite(second.Y) Then
            Return False
        End If

        Dim deltaX = second.X - first.X
        Dim deltaY = second.Y - first.Y
        If Not IsFinite(deltaX) OrElse Not IsFinite(deltaY) Then
            Return False
        End If
        ' Dividing by the larger absolute component keeps the squared terms below at most 2.
        ' Deltas with a component above the square root of Double.MaxValue are refused, as are
        ' point pairs closer than 1e-9 on both axes.
        Dim scale = Math.Max(Math.Abs(deltaX), Math.Abs(deltaY))
        If scale <= 0.000000001 OrElse scale > Math.Sqrt(Double.MaxValue) Then
            Return False
        End If

        Dim unitX = deltaX / scale
        Dim unitY = deltaY / scale
        ' This is the Euclidean distance between the points. For delta (3, 4), scale is 4, the
        ' units are (0.75, 1), the root is 1.25 and rise is 5.
        Dim rise = scale * Math.Sqrt(unitX * unitX + unitY * unitY)
        If Not IsFinite(rise) OrElse rise <= 0.000000001 Then
            Return False
        End If
        ' Degrees counterclockwise from the +X axis, for example 53.13 for delta (3, 4). Atan2
        ' yields (-180, 180], so negatives are shifted: delta (0, -1) gives -90 and becomes 270.
        Dim azimuth = Math.Atan2(deltaY, deltaX) * 180.0 / Math.PI
        If azimuth < 0.0 Then azimuth += 360.0
        ' The first point becomes the anchor; the second point only fixes the direction and the
        ' length.
        result = New BridgeConeFreeStairPlacementResult(first.X, first.Y, azimuth, rise)
        Return True
    End Function

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

End Class
