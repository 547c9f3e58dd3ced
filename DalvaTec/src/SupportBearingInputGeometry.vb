' Validated geometry helpers for support bearings: height conversion between the edge and crest
' bases, centre and offset calculation along cap and beam axes, a suggested shared bearing
' spanning two adjacent beam ends, and lookup of the beam axis lines on either side of a pillar.
' Each public method first checks that all inputs are finite through Finite and throws
' ArgumentException with a user-facing message on bad input. It re-checks computed results, so
' overflow to infinity is also reported. ResolveBeamPair builds on ResolveBeamEnd, and the
' returned SupportBearingBeamEnd fixes which line endpoint is the bearing point.
Imports Topomatic.Cad.Foundation

Friend NotInheritable Class SupportBearingInputGeometry
    Private Shared Sub Finite(ParamArray ByVal values As Double())
        ' Rejects NaN and ±Infinity in any argument. An empty call passes.
        If values.Any(Function(v) Double.IsNaN(v) OrElse Double.IsInfinity(v)) Then Throw New ArgumentException("Введите конечные числовые значения.")
    End Sub

    Private Shared Sub Height(ByVal value As Double, ByVal drain As Double, ByVal basis As SupportBearingHeightBasis)
        Finite(value, drain)
        If value < 0 OrElse drain < 0 OrElse Not [Enum].IsDefined(GetType(SupportBearingHeightBasis), basis) Then Throw New ArgumentException("Высоты должны быть неотрицательными; выберите начало отсчёта.")
    End Sub

    Friend Shared Function ToEdgeHeight(ByVal displayed As Double, ByVal drain As Double, ByVal basis As SupportBearingHeightBasis) As Double
        Height(displayed, drain, basis)
        ' Edge values pass through unchanged; any other basis adds the crest rise. The Finite
        ' check that follows catches a sum that overflows to infinity.
        Dim edge = If(basis = SupportBearingHeightBasis.Edge, displayed, displayed + drain)
        Finite(edge)
        Return edge
    End Function

    Friend Shared Function DisplayedHeight(ByVal edge As Double, ByVal drain As Double, ByVal basis As SupportBearingHeightBasis) As Double
        Height(edge, drain, basis)
        ' Inverse of ToEdgeHeight. Only edge and drain are checked, so the crest reading may be
        ' negative: edge 0.1 and drain 0.3 give −0.2.
        Return If(basis = SupportBearingHeightBasis.Edge, edge, edge - drain)
    End Function

    Private Shared Function Unit(ByVal value As Vector2D) As Vector2D
        Finite(value.X, value.Y)
        Dim length = Math.Sqrt(value.X * value.X + value.Y * value.Y)
        ' Squaring very large components such as 1e200 overflows to infinity; this check turns
        ' that into an exception instead of returning a zero vector.
        Finite(length)
        If length <= .000000001 Then Throw New ArgumentException("Направляющая ось имеет нулевую длину.")
        Return value / length
    End Function

    Friend Shared Function ResolveCenter(ByVal basePoint As Vector2D,
                                         ByVal capDirection As Vector2D,
                                         ByVal beamDirection As Vector2D,
                                         ByVal offsetX As Double,
                                         ByVal offsetY As Double) As Vector2D
        Finite(basePoint.X, basePoint.Y, offsetX, offsetY, capDirection.X, capDirection.Y, beamDirection.X, beamDirection.Y)
        Dim center = basePoint
        ' Normalising happens only for a non-zero offset, so a zero-length direction is tolerated
        ' when its offset is zero. Example: base (10,0), cap (2,0) and offsetX 3 give (13,0).
        If offsetX <> 0 Then center += Unit(capDirection) * offsetX
        If offsetY <> 0 Then center += Unit(beamDirection) * offsetY
        Finite(center.X, center.Y)
        Return center
    End Function

    Friend Shared Function AnchoredOffsetY(ByVal oldLength As Double, ByVal newLength As Double, ByVal oldOffsetY As Double, ByVal bearingAtStart As Boolean, ByVal anchor As SupportBearingLengthAnchor) As Double
        Finite(oldLength, newLength, oldOffsetY)
        If oldLength <= 0 OrElse newLength <= 0 OrElse Not [Enum].IsDefined(GetType(SupportBearingLengthAnchor), anchor) Then Throw New ArgumentException("Задайте положительную длину и способ закрепления торца.")
        ' Half the length change, signed by which beam end bears. Example: old 10, new 12 and
        ' bearing at start give +1; bearing at end gives −1.
        Dim signed = (newLength - oldLength) / 2 * If(bearingAtStart, 1, -1)
        ' SupportEdge shifts the centre with the change and Center keeps it. Any other defined
        ' anchor shifts it the opposite way, so that side stays fixed.
        Dim contribution = If(anchor = SupportBearingLengthAnchor.SupportEdge, signed, If(anchor = SupportBearingLengthAnchor.Center, 0, -signed))
        Dim result = oldOffsetY + contribution
        Finite(result)
        Return result
    End Function

    Friend Shared Function SuggestShared(ByVal previousEnd As Vector3D,
                                         ByVal nextStart As Vector3D,
                                         ByVal capStart As Vector2D,
                                         ByVal capEnd As Vector2D,
                                         ByVal previousClearance As Double,
                                         ByVal nextClearance As Double,
                                         ByVal offsetX As Double,
                                         ByVal offsetY As Double,
                                         ByVal marginAlong As Double,
                                         ByVal marginAcross As Double) As SubFermenters
        Finite(previousEnd.X, previousEnd.Y, previousEnd.Z, nextStart.X, nextStart.Y, nextStart.Z, capStart.X, capStart.Y, capEnd.X, capEnd.Y, previousClearance, nextClearance, offsetX, offsetY, marginAlong, marginAcross)
        If previousClearance < 0 OrElse nextClearance < 0 OrElse marginAlong <= 0 OrElse marginAcross <= 0 Then Throw New ArgumentException("Зазоры должны быть неотрицательными, запасы габарита — положительными.")
        Dim ux = Unit(capEnd - capStart)
        ' Left-hand perpendicular to the cap axis. Offsets and the across size are measured along
        ' it.
        Dim uy = New Vector2D(-ux.Y, ux.X)
        Dim center = (previousEnd.Pos + nextStart.Pos) / 2 + ux * offsetX + uy * offsetY
        Dim previousOffset = previousEnd.Pos - center
        Dim nextOffset = nextStart.Pos - center
        ' Size along the cap is twice the farther bearing point's projected distance from the
        ' centre plus the margin. Example: ends (0,0) and (2,0) on an X-axis cap with zero offsets
        ' give centre (1,0) and along = 2·(1 + marginAlong).
        Dim along = 2 * (Math.Max(Math.Abs(previousOffset.X * ux.X + previousOffset.Y * ux.Y), Math.Abs(nextOffset.X * ux.X + nextOffset.Y * ux.Y)) + marginAlong)
        Dim across = 2 * (Math.Max(Math.Abs(previousOffset.X * uy.X + previousOffset.Y * uy.Y), Math.Abs(nextOffset.X * uy.X + nextOffset.Y * uy.Y)) + marginAcross)
        ' The top takes the lower of the two limits, so neither beam end loses its clearance.
        Dim top = Math.Min(previousEnd.Z - previousClearance, nextStart.Z - nextClearance)
        Finite(along, across, top)
        SubFermenters.CreateSharedPhysicalFootprint(previousEnd.Pos, nextStart.Pos, capStart, capEnd, across, along, offsetX, offsetY)

        Return New SubFermenters() With {
            .SharedPhysical = True,
            .SingleSubFarmer = False,
            .Width = along,
            .Lenght = across,
            .TopElevation = top,
            .DeltaHeightBeam = previousClearance,
            .OffsetX = offsetX,
            .OffsetY = offsetY,
            .DeltaHeight = 0,
            .TopWidthU = 0,
            .BottomWidthU = 0}
    End Function

    Friend Shared Function ResolveBeamEnd(ByVal source As IEnumerable(Of StructureElement),
                                          ByVal numberPillar As Integer,
                                          ByVal numberSpan As Integer,
                                          ByVal signedRow As Integer) As SupportBearingBeamEnd
        ' Only the span just before the pillar (number − 1) or just after it (same number) can
        ' bear on it.
        If source Is Nothing OrElse (numberSpan <> numberPillar AndAlso numberSpan <> numberPillar - 1) Then Throw New ArgumentException("Выбранный пролёт не примыкает к опоре.")
        Dim axes = source.Where(Function(item)
                                    Dim found As Boolean
                                    If item Is Nothing OrElse Not TypeOf item.DWGEntity Is Topomatic.Dwg.Entities.DwgLine Then
                                        found = False
                                    Else
                                        Dim beam = item.getBeamI()
                                        found = beam IsNot Nothing AndAlso beam.numberProlet = numberSpan AndAlso beam.numberRow = signedRow
                                    End If
                                    Return found
                                End Function).ToArray()
        ' Exactly one matching DwgLine axis is required. Both none and duplicates throw, and the
        ' message includes the count.
        If axes.Length <> 1 Then Throw New ArgumentException("Для пролёта " & numberSpan & ", ряда " & signedRow & " требуется ровно одна ось балки (найдено " & axes.Length & ").")
        Dim line = DirectCast(axes(0).DWGEntity, Topomatic.Dwg.Entities.DwgLine)
        Dim first = line.StartPoint
        Dim last = line.EndPoint
        Finite(first.X, first.Y, first.Z, last.X, last.Y, last.Z)
        ' Called only for its validation: it throws if the axis has zero length.
        Unit(last.Pos - first.Pos)
        ' For the span after the pillar, the line's start point is taken as the bearing end; for
        ' the span before, its end point is used.
        Return New SupportBearingBeamEnd(first, last, numberSpan = numberPillar)
    End Function

    Friend Shared Function ResolveBeamPair(ByVal source As IEnumerable(Of StructureElement),
                                           ByVal numberPillar As Integer,
                                           ByVal signedRow As Integer) As SupportBearingBeamPair
        ' Previous is the span numbered pillar − 1 and Next the span numbered pillar. A failure on
        ' either side throws.
        Return New SupportBearingBeamPair(ResolveBeamEnd(source, numberPillar, numberPillar - 1, signedRow),
                                          ResolveBeamEnd(source, numberPillar, numberPillar, signedRow))
    End Function
End Class

Friend NotInheritable Class SupportBearingBeamEnd
    Friend ReadOnly Property AxisStart As Vector3D
    Friend ReadOnly Property AxisEnd As Vector3D
    Friend ReadOnly Property BearingPoint As Vector3D
    Friend ReadOnly Property SpanInterior As Vector3D
    Friend ReadOnly Property BearingAtStart As Boolean

    Friend Sub New(ByVal first As Vector3D, ByVal last As Vector3D, ByVal atStart As Boolean)
        Me.AxisStart = first
        Me.AxisEnd = last
        Me.BearingAtStart = atStart
        ' Picks the supported endpoint and the opposite endpoint from the line direction, so
        ' callers need not inspect AxisStart and AxisEnd.
        Me.BearingPoint = If(atStart, first, last)
        Me.SpanInterior = If(atStart, last, first)
    End Sub
End Class

Friend NotInheritable Class SupportBearingBeamPair
    Friend ReadOnly Property Previous As SupportBearingBeamEnd
    Friend ReadOnly Property [Next] As SupportBearingBeamEnd

    ''' <summary>
    ''' Holds the two resolved beam ends on each side of one pillar row.
    ''' </summary>
    Friend Sub New(ByVal previousValue As SupportBearingBeamEnd, ByVal nextValue As SupportBearingBeamEnd)
        Me.Previous = previousValue
        Me.[Next] = nextValue
    End Sub
End Class
