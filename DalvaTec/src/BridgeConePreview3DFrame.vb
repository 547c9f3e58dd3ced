' Builds the fixed geometry of a local 3D preview and projects scene points onto a screen
' rectangle. Create scans the points once for their bounding box. It takes the box centre as the
' pivot and half its diagonal as the radius, then derives a pixel scale that fits a sphere of that
' radius into the viewport. WithView keeps the pivot and radius but swaps the viewport, yaw, pitch
' and zoom, so a view change needs no rescan. TryProject turns a pivot-relative point by yaw and
' pitch, maps it orthographically around the viewport centre, and returns depth separately.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Drawing

''' <summary>
''' Неизменяемая геометрия одного кадра локального 3D-вида.
''' </summary>
Friend NotInheritable Class BridgeConePreview3DFrame

    ''' <summary>
    ''' Private, so frames come only from Create or WithView, which validate the view and compute
    ''' Scale before calling it.
    ''' </summary>
    Private Sub New(ByVal worldPivot As BridgeConeDesignPoint,
                    ByVal radius As Double,
                    ByVal scale As Double,
                    ByVal viewport As RectangleF,
                    ByVal yaw As Double,
                    ByVal pitch As Double,
                    ByVal zoom As Double)
        Me._WorldPivot = worldPivot
        Me._Radius = radius
        Me._Scale = scale
        Me._Viewport = viewport
        Me._Yaw = yaw
        Me._Pitch = pitch
        Me._Zoom = zoom
    End Sub

    Friend ReadOnly Property WorldPivot As BridgeConeDesignPoint
    Friend ReadOnly Property Radius As Double
    Friend ReadOnly Property Scale As Double
    Friend ReadOnly Property Viewport As RectangleF
    Friend ReadOnly Property Yaw As Double
    Friend ReadOnly Property Pitch As Double
    Friend ReadOnly Property Zoom As Double

    Friend Shared Function Create(ByVal points As IEnumerable(Of BridgeConeDesignPoint),
                                  ByVal viewport As RectangleF,
                                  ByVal yaw As Double,
                                  ByVal pitch As Double,
                                  ByVal zoom As Double) As BridgeConePreview3DFrame
        If points Is Nothing Then Throw New ArgumentNullException(NameOf(points))
        ValidateView(viewport, yaw, pitch, zoom)

        Dim hasAny As Boolean
        Dim minX As Double = Double.PositiveInfinity
        Dim minY As Double = Double.PositiveInfinity
        Dim minZ As Double = Double.PositiveInfinity
        Dim maxX As Double = Double.NegativeInfinity
        Dim maxY As Double = Double.NegativeInfinity
        Dim maxZ As Double = Double.NegativeInfinity
        For Each point As BridgeConeDesignPoint In points
            If Not IsFinite(point.X) OrElse Not IsFinite(point.Y) OrElse Not IsFinite(point.Z) Then
                Throw New IO.InvalidDataException("3D-сцена содержит некорректную точку.")
            End If
            hasAny = True
            minX = Math.Min(minX, point.X)
            minY = Math.Min(minY, point.Y)
            minZ = Math.Min(minZ, point.Z)
            maxX = Math.Max(maxX, point.X)
            maxY = Math.Max(maxY, point.Y)
            maxZ = Math.Max(maxZ, point.Z)
        Next
        ' An empty sequence yields Nothing rather than a frame, so callers must check the result.
        If Not hasAny Then Return Nothing

        ' Finite coordinates can still give an infinite extent, for example a minimum of -1E308
        ' and a maximum of 1E308, and that case is rejected here.
        Dim extentX As Double = maxX - minX
        Dim extentY As Double = maxY - minY
        Dim extentZ As Double = maxZ - minZ
        If Not IsFinite(extentX) OrElse Not IsFinite(extentY) OrElse Not IsFinite(extentZ) Then
            Throw New IO.InvalidDataException("Габарит 3D-сцены не является конечным.")
        End If
        Dim worldPivot As New BridgeConeDesignPoint(
            minX + extentX * 0.5,
            minY + extentY * 0.5,
            minZ + extentZ * 0.5
        )

        Dim halfX As Double = extentX * 0.5
        Dim halfY As Double = extentY * 0.5
        Dim halfZ As Double = extentZ * 0.5
        ' Radius is half the box diagonal, so every input point lies within it of the pivot. For
        ' points (0,0,0) and (6,8,0) the pivot is (3,4,0) and the radius is 5.
        Dim radius As Double = Math.Sqrt(halfX * halfX + halfY * halfY + halfZ * halfZ)
        If Not IsFinite(radius) Then
            Throw New IO.InvalidDataException("Радиус 3D-сцены не является конечным.")
        End If

        Dim scale As Double = CalculateScale(radius, viewport, zoom)
        Return New BridgeConePreview3DFrame(worldPivot, radius, scale, viewport, yaw, pitch, zoom)
    End Function

    ''' <summary>
    ''' Returns a new frame with the same pivot and radius and a rescaled view; this instance is
    ''' left unchanged.
    ''' </summary>
    Friend Function WithView(ByVal viewport As RectangleF,
                             ByVal yaw As Double,
                             ByVal pitch As Double,
                             ByVal zoom As Double) As BridgeConePreview3DFrame
        ValidateView(viewport, yaw, pitch, zoom)
        Return New BridgeConePreview3DFrame(
            WorldPivot,
            Radius,
            CalculateScale(Radius, viewport, zoom),
            viewport,
            yaw,
            pitch,
            zoom
        )
    End Function

    Friend Function TryProject(ByVal point As BridgeConeDesignPoint,
                               ByRef screenPoint As PointF,
                               ByRef depth As Double) As Boolean
        ' Outputs are reset first, so every False return leaves an empty point and zero depth.
        screenPoint = PointF.Empty
        depth = 0R

        If Not IsFinite(point.X) OrElse Not IsFinite(point.Y) OrElse Not IsFinite(point.Z) Then
            Return False
        End If

        Dim relativeX As Double = point.X - WorldPivot.X
        Dim relativeY As Double = point.Y - WorldPivot.Y
        Dim relativeZ As Double = point.Z - WorldPivot.Z

        ' Yaw turns the point about the vertical Z axis within the XY plane.
        Dim yawCos As Double = Math.Cos(Yaw)
        Dim yawSin As Double = Math.Sin(Yaw)
        Dim x1 As Double = relativeX * yawCos - relativeY * yawSin
        Dim y1 As Double = relativeX * yawSin + relativeY * yawCos

        ' Pitch tilts about the screen X axis: y2 becomes the screen row offset and z2 the depth.
        ' At pitch 0, y2 is -relativeZ, so higher Z draws upward on a downward-growing screen, and
        ' depth is y1. At pitch pi/2, y2 is y1 and depth is relativeZ.
        Dim pitchCos As Double = Math.Cos(Pitch)
        Dim pitchSin As Double = Math.Sin(Pitch)
        Dim y2 As Double = -relativeZ * pitchCos + y1 * pitchSin
        Dim z2 As Double = relativeZ * pitchSin + y1 * pitchCos

        ' No perspective divide is applied; the offset from the viewport centre is the rotated
        ' coordinate times Scale.
        Dim projectedX As Double = Viewport.Left + Viewport.Width * 0.5 + x1 * Scale
        Dim projectedY As Double = Viewport.Top + Viewport.Height * 0.5 + y2 * Scale
        ' The Single range test stops CSng below from turning a huge finite Double into an
        ' infinite PointF coordinate.
        If Not IsFinite(x1) OrElse Not IsFinite(y2) OrElse Not IsFinite(z2) OrElse
           Not IsFinite(projectedX) OrElse Not IsFinite(projectedY) OrElse
           Math.Abs(projectedX) > Single.MaxValue OrElse Math.Abs(projectedY) > Single.MaxValue Then
            Return False
        End If

        screenPoint = New PointF(CSng(projectedX), CSng(projectedY))
        depth = z2
        Return True
    End Function

    Private Shared Sub RequireFinite(ByVal value As Double, ByVal parameterName As String)
        If Not IsFinite(value) Then
            Throw New ArgumentException("Значение должно быть конечным.", parameterName)
        End If
    End Sub

    Private Shared Sub ValidateView(ByVal viewport As RectangleF,
                                    ByVal yaw As Double,
                                    ByVal pitch As Double,
                                    ByVal zoom As Double)
        RequireFinite(yaw, NameOf(yaw))
        RequireFinite(pitch, NameOf(pitch))
        RequireFinite(zoom, NameOf(zoom))
        ' Zoom must be strictly positive because it multiplies the scale, and CalculateScale
        ' rejects a non-positive result.
        If zoom <= 0R Then Throw New ArgumentOutOfRangeException(NameOf(zoom))
        ' The Single viewport fields widen to Double for the finiteness test. Zero or negative
        ' sizes are rejected because the centre and scale depend on them.
        If Not IsFinite(viewport.Left) OrElse Not IsFinite(viewport.Top) OrElse
           Not IsFinite(viewport.Width) OrElse Not IsFinite(viewport.Height) OrElse
           viewport.Width <= 0.0F OrElse viewport.Height <= 0.0F Then
            Throw New ArgumentException("Область 3D-вида должна иметь конечный положительный размер.",
                                        NameOf(viewport))
        End If
    End Sub

    Private Shared Function CalculateScale(ByVal radius As Double,
                                           ByVal viewport As RectangleF,
                                           ByVal zoom As Double) As Double
        ' The scene diameter is fitted into the shorter viewport side, then zoom is applied: a 200
        ' by 100 viewport with radius 5 and zoom 1 gives 100 / 10 = 10 pixels per unit. A single
        ' point has radius 0, so the 0.001 floor gives 100 / 0.001 = 100000 instead of a division
        ' by zero.
        Dim result As Double = Math.Min(CDbl(viewport.Width), CDbl(viewport.Height)) /
                               Math.Max(2R * radius, 0.001R) * zoom
        If Not IsFinite(result) OrElse result <= 0R Then
            Throw New IO.InvalidDataException("Масштаб 3D-сцены не является конечным.")
        End If
        Return result
    End Function

    Private Shared Function IsFinite(ByVal value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

End Class
