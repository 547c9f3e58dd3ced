''' <summary>
''' Maps 3D model points to 2D preview coordinates, giving a horizontal offset and a height. When
''' built from a source frame, each point is converted to frame-local coordinates, and the local X
''' and Z are used. When built from an axis line, a plan direction and its perpendicular are fixed
''' once at construction. Front and back views then measure the distance along the axis, other views
''' measure across it, and the point's own Z is the height.
''' </summary>
Friend NotInheritable Class SupportPreviewProjector
    Private ReadOnly origin As Topomatic.Cad.Foundation.Vector3D
    Private ReadOnly along As Topomatic.Cad.Foundation.Vector3D
    Private ReadOnly across As Topomatic.Cad.Foundation.Vector3D
    Private ReadOnly view As ProjectionPoint.projectView
    Private ReadOnly sourceFrame As DrawingCore.SourceFrame

    Friend Sub New(ByVal axis As Topomatic.Dwg.Entities.DwgLine, ByVal projectionView As ProjectionPoint.projectView)
        view = projectionView
        ' A missing or zero-length axis falls back to the X direction, and the origin stays at its
        ' default.
        If axis Is Nothing OrElse axis.Length <= 0R Then
            origin = Nothing
            along = Topomatic.Cad.Foundation.Vector3D.UnitX
        Else
            origin = axis.StartPoint
            along = axis.EndPoint - axis.StartPoint
            ' Dropping Z keeps the direction horizontal, so a sloped axis still measures plan
            ' distance along its footprint.
            along = New Topomatic.Cad.Foundation.Vector3D(along.X, along.Y, 0R)
            ' A vertical axis has no plan direction, so it also falls back to X.
            If along.Length <= 0.0000001R Then
                along = Topomatic.Cad.Foundation.Vector3D.UnitX
            Else
                along.Normalize()
            End If
        End If
        ' The perpendicular is the along vector rotated 90 degrees counterclockwise in plan, so an
        ' along of (1,0) gives an across of (0,1).
        across = New Topomatic.Cad.Foundation.Vector3D(-along.Y, along.X, 0R)
    End Sub

    Friend Sub New(ByVal frame As DrawingCore.SourceFrame)
        If frame Is Nothing Then Throw New ArgumentNullException("frame")
        sourceFrame = frame
        view = ProjectionPoint.projectView.Front
        origin = Nothing
        along = Topomatic.Cad.Foundation.Vector3D.UnitX
        across = Topomatic.Cad.Foundation.Vector3D.UnitY
    End Sub

    Friend Function Project(ByVal point As Topomatic.Cad.Foundation.Vector3D) As SupportPreviewPoint
        ' The frame path takes precedence and ignores the view, and local Z becomes the preview
        ' height.
        If sourceFrame IsNot Nothing Then
            Dim localPoint = sourceFrame.ToLocal(New DrawingCore.ModelPoint3(point.X, point.Y, point.Z))
            Return New SupportPreviewPoint(localPoint.X, localPoint.Z)
        End If
        Dim vector = point - origin
        Dim projectedX As Double
        If view = ProjectionPoint.projectView.Front OrElse view = ProjectionPoint.projectView.Back Then
            ' This is a plan dot product: a point at (3,4) from the origin with along (0.6,0.8)
            ' gives 5.
            projectedX = vector.X * along.X + vector.Y * along.Y
        Else
            projectedX = vector.X * across.X + vector.Y * across.Y
        End If
        Return New SupportPreviewPoint(projectedX, point.Z)
    End Function
End Class
