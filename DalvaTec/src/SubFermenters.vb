Imports Topomatic.Cad.Foundation

''' <summary>
''' Bearing pad under a beam end (подферменник), stored as the KeyParameter of the
''' axisSubFermenters record. A shared pad carries the ends of both adjacent spans of one row;
''' its second outline is the widening (уширение).
''' </summary>
<Serializable()>
Public Class SubFermenters
    Inherits PillarElement

    Public Property NumberSubPillar As Integer
    Public Property NumberProlet As Integer
    Public Property NumberRow As Integer
    ''' <summary>Size along the cap (Width) and across it (Lenght), metres.</summary>
    Public Property Width As Double
    Public Property Lenght As Double
    Public Property OffsetX As Double
    Public Property OffsetY As Double
    ''' <summary>Widths of the widening at its top and bottom, metres (0: none).</summary>
    Public Property TopWidthU As Double
    Public Property BottomWidthU As Double
    ''' <summary>Height of the pad from the cap edge (SupportBearingHeightDialog), metres (0: the default).</summary>
    Public Property Height As Double
    ''' <summary>Height of the widening, and the clearance left under the beam, metres.</summary>
    Public Property DeltaHeight As Double
    Public Property DeltaHeightBeam As Double
    Public Property TopElevation As Double
    Public Property SharedPhysical As Boolean
    Public Property SingleSubFarmer As Boolean
    ''' <summary>Widening mesh already clipped to the cap; Nothing to build it from the outline.</summary>
    <Newtonsoft.Json.JsonProperty(NullValueHandling:=Newtonsoft.Json.NullValueHandling.Ignore)>
    Public Property ClippedWideningMesh As BridgeCustomBeamMesh

    ''' <summary>
    ''' The pads of a sub-support (0: every sub-support) ordered by span and row; Nothing when there
    ''' are none. An unreadable record gives a Nothing entry.
    ''' </summary>
    Public Shared Function getSubFermentersPillar(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                                  numberPillar As Integer, numberSubPillar As Integer) As SubFermenters()
        Dim items = FindElements(objects, numberPillar, numberSubPillar, {"NumberSubPillar", "NumberSubPillars"},
                                 StructureElement.typeObject.axisSubFermenters)
        If items.Count = 0 Then Return Nothing
        Return items.Select(Function(item) item.getSubFermenters()).
            OrderBy(Function(value) If(value Is Nothing, Integer.MaxValue, value.NumberProlet)).
            ThenBy(Function(value) If(value Is Nothing, Integer.MaxValue, value.NumberRow)).ToArray()
    End Function

    ''' <summary>
    ''' Plan outline of a shared pad: a rectangle centred between the two beam ends, shifted by
    ''' offsetX along the cap and offsetY across it. Edge 0–1 runs along the cap (width), edge 1–2
    ''' across it (lenght).
    ''' </summary>
    Public Shared Function CreateSharedPhysicalFootprint(previousEnd As Vector2D, nextStart As Vector2D,
                                                         capStart As Vector2D, capEnd As Vector2D,
                                                         lenght As Double, width As Double,
                                                         offsetX As Double, offsetY As Double) As List(Of Vector2D)
        Dim capX As Double = capEnd.X - capStart.X
        Dim capY As Double = capEnd.Y - capStart.Y
        Dim capLength As Double = Math.Sqrt(capX * capX + capY * capY)
        If Double.IsNaN(capLength) OrElse capLength < 0.000000001 Then Throw New ArgumentException("Ось насадки или ригеля вырождена.")
        If Not (lenght > 0) OrElse Not (width > 0) OrElse Double.IsInfinity(lenght) OrElse Double.IsInfinity(width) Then
            Throw New ArgumentException("Размеры подферменника должны быть положительными.")
        End If
        Dim ux As Double = capX / capLength, uy As Double = capY / capLength
        Dim vx As Double = -uy, vy As Double = ux
        Dim cx As Double = (previousEnd.X + nextStart.X) / 2 + ux * offsetX + vx * offsetY
        Dim cy As Double = (previousEnd.Y + nextStart.Y) / 2 + uy * offsetX + vy * offsetY
        Dim hw As Double = width / 2, hl As Double = lenght / 2
        Return New List(Of Vector2D) From {
            New Vector2D(cx - ux * hw - vx * hl, cy - uy * hw - vy * hl),
            New Vector2D(cx + ux * hw - vx * hl, cy + uy * hw - vy * hl),
            New Vector2D(cx + ux * hw + vx * hl, cy + uy * hw + vy * hl),
            New Vector2D(cx - ux * hw + vx * hl, cy - uy * hw + vy * hl)}
    End Function
End Class
