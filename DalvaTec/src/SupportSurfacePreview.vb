''' <summary>
''' Turns a station and elevation on an axis line into a preview point by building its model-space
''' position and handing it to the projector.
''' </summary>
Friend NotInheritable Class SupportSurfacePreview
    Private Sub New()
    End Sub

    Friend Shared Function ProjectSectionVertex(ByVal axis As Topomatic.Dwg.Entities.DwgLine,
                                                ByVal station As Double,
                                                ByVal elevation As Double,
                                                ByVal projector As SupportPreviewProjector) As SupportPreviewPoint
        ' Either input missing yields Nothing rather than an exception.
        If axis Is Nothing OrElse projector Is Nothing Then Return Nothing
        Dim along = axis.EndPoint - axis.StartPoint
        along = New Topomatic.Cad.Foundation.Vector3D(along.X, along.Y, 0R)
        Dim length = along.Length
        ' A degenerate plan axis collapses every station to the start point at the requested
        ' elevation.
        If length <= 0.0000001R Then
            Return projector.Project(New Topomatic.Cad.Foundation.Vector3D(axis.StartPoint.X, axis.StartPoint.Y,
                                                                           elevation))
        End If
        along /= length
        ' Station is a plan distance from the start, so an axis (0,0) to (3,4) at station 10 gives
        ' (6,8).
        Dim point = axis.StartPoint + along * station
        ' The axis's own Z is discarded in favour of the supplied elevation.
        point = New Topomatic.Cad.Foundation.Vector3D(point.X, point.Y, elevation)
        Return projector.Project(point)
    End Function
End Class
