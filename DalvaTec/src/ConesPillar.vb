Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities

''' <summary>
''' Embankment cones at an end support (конусы насыпи). Every public Double must be finite
''' (BridgeConeParametersStore checks it). The radii are in metres; the slopes are the
''' horizontal run per metre of height (1:m).
''' </summary>
<Serializable()>
Public Class ConesPillar
    Inherits PillarElement

    Public Property RadiusAlong As Double = 3.0
    Public Property RadiusAcross As Double = 3.0
    Public Property SlopeAlong As Double = 1.5
    Public Property SlopeAcross As Double = 1.5

    ''' <summary>
    ''' The crest lines of the two cones, left then right: a quarter ellipse around the tip of each
    ''' wing, from the point ahead of the tip along the wing to the point beside it away from the
    ''' bridge, in arcSegmentCount segments. Elevations come from the project surface when it gives
    ''' one, else from the wing top. With an earth surface the radii are the crest height over the
    ''' ground times the slopes.
    ''' </summary>
    Public Function calulateFirstLine(nozzle As NozzlePillar, leftHand As HandPillar, rightHand As HandPillar,
                                      arcSegmentCount As Integer, projectSurface As Topomatic.Sfc.Surface,
                                      Optional earthSurface As Topomatic.Sfc.Surface = Nothing) As List(Of DwgPolyline3D)
        If nozzle Is Nothing OrElse leftHand Is Nothing OrElse rightHand Is Nothing Then Return Nothing
        Dim segments As Integer = Math.Max(1, arcSegmentCount)
        Dim a = nozzle.getPointByCode("rightPt1", True)
        Dim b = nozzle.getPointByCode("rightPt2", True)
        Dim middle As New Vector3D((a.X + b.X) / 2, (a.Y + b.Y) / 2, (a.Z + b.Z) / 2)
        Dim result As New List(Of DwgPolyline3D)()
        For Each hand In {leftHand, rightHand}
            Dim line As DwgPolyline3D = WingLine(hand, middle, segments, projectSurface, earthSurface)
            If line Is Nothing Then Return Nothing
            result.Add(line)
        Next
        Return result
    End Function

    Private Function WingLine(hand As HandPillar, middle As Vector3D, segments As Integer,
                              projectSurface As Topomatic.Sfc.Surface, earthSurface As Topomatic.Sfc.Surface) As DwgPolyline3D
        Dim root = hand.getPointByCode("leftPt1", True)
        Dim tip = hand.getPointByCode("leftPt2", True)
        Dim ax As Double = tip.X - root.X, ay As Double = tip.Y - root.Y
        Dim length As Double = Math.Sqrt(ax * ax + ay * ay)
        If Double.IsNaN(length) OrElse length < 0.000001 Then Return Nothing
        ax /= length : ay /= length
        ' The side direction is square to the wing and points away from the nozzle middle.
        Dim sx As Double = -ay, sy As Double = ax
        If sx * (root.X - middle.X) + sy * (root.Y - middle.Y) < 0 Then sx = -sx : sy = -sy

        Dim radiusAlong As Double = Me.RadiusAlong
        Dim radiusAcross As Double = Me.RadiusAcross
        Dim ground As Double
        If earthSurface IsNot Nothing AndAlso FuncSurface.getElevationToSurface(earthSurface, New Vector2D(tip.X, tip.Y), ground) AndAlso tip.Z > ground Then
            radiusAlong = (tip.Z - ground) * SlopeAlong
            radiusAcross = (tip.Z - ground) * SlopeAcross
        End If
        If Not (radiusAlong > 0) OrElse Not (radiusAcross > 0) Then Return Nothing

        Dim polyline As New DwgPolyline3D()
        For index As Integer = 0 To segments
            Dim angle As Double = Math.PI / 2 * index / segments
            Dim x As Double = tip.X + ax * radiusAlong * Math.Cos(angle) + sx * radiusAcross * Math.Sin(angle)
            Dim y As Double = tip.Y + ay * radiusAlong * Math.Cos(angle) + sy * radiusAcross * Math.Sin(angle)
            Dim z As Double = tip.Z
            Dim surfaceZ As Double
            If projectSurface IsNot Nothing AndAlso FuncSurface.getElevationToSurface(projectSurface, New Vector2D(x, y), surfaceZ) Then z = surfaceZ
            polyline.Add(New Vector3D(x, y, z))
        Next
        Return polyline
    End Function
End Class
