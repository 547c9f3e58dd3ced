' Converts a snapshot of plan features into a render payload in the 2D local U/V coordinates of a
' SourceFrame. Create walks the features in ordinal StableKey order and projects each one. An
' exception inside a feature becomes a failure entry for that feature and does not abort the
' payload. ProjectFeature maps each source primitive to a local path and accumulates feature-wide
' and per-path bounds. For primitives listed as anchor curves, it builds a rendered anchor curve.
' Whether that curve can locate and present fractional positions depends on endpoint agreement and
' on segment correspondence. The class is static and holds no state; all helpers are pure
' functions of their arguments.
Option Strict On
Option Explicit On

Namespace DrawingCore

    Friend NotInheritable Class ProjectionPlanRenderPayloadBuilder
        ''' <summary>
        ''' Full-turn sweep. Arcs and ellipses count as closed only when their absolute sweep equals
        ''' this value exactly.
        ''' </summary>
        Private Const TwoPi As Double = 6.2831853071795865
        ''' <summary>
        ''' Bulges are compared after conversion to Single. A bulge whose single-precision magnitude
        ''' is below this value is drawn as a straight segment. For example, 1e-7 gives a line and
        ''' 1e-4 gives an arc.
        ''' </summary>
        Private Const NativePolylineArcBulgeThreshold As Single = 0.00001F

        ''' <summary>
        ''' No instances are created; callers use only the shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Create(frame As SourceFrame,
                                      snapshot As ProjectionPlanGeometrySnapshot) As ProjectionPlanRenderPayload
            If frame Is Nothing Then Throw New ArgumentNullException(NameOf(frame))
            If snapshot Is Nothing Then Throw New ArgumentNullException(NameOf(snapshot))
            Dim features As New List(Of ProjectionPlanRenderFeature)()
            Dim failures As New List(Of ProjectionPlanRenderFailure)()
            ' Ordinal sorting on StableKey makes the order of features and failures in the payload
            ' independent of the snapshot's enumeration order.
            For Each item In snapshot.Features.OrderBy(Function(value) value.StableKey, StringComparer.Ordinal)
                Try
                    features.Add(ProjectFeature(frame, item))
                Catch ex As Exception
                    failures.Add(New ProjectionPlanRenderFailure(item, ex.Message))
                End Try
            Next
            ' Quality issues from the snapshot pass through untouched.
            Return New ProjectionPlanRenderPayload(features, failures, snapshot.QualityIssues)
        End Function

        Private Shared Function ProjectFeature(frame As SourceFrame,
                                               source As ProjectionPlanGeometryFeature) As ProjectionPlanRenderFeature
            Dim paths As New List(Of ProjectionPlanRenderPath)()
            Dim projectedAnchorCurves As New List(Of ProjectionPlanRenderedAnchorCurve)()
            Dim builder As New ProjectionPlanLocalBoundsBuilder()
            ' Pile axes are projected with degenerate lines allowed, so a line whose two ends land
            ' on the same U/V point is kept instead of throwing. Only line primitives honour this
            ' flag.
            Dim startOnly As Boolean = IsPileAxis(source)
            For Each primitive In source.Primitives
                Dim projectedPath = ProjectPrimitive(frame, primitive, startOnly)
                paths.Add(projectedPath)
                ' Separate per-path bounds let the anchor check below see the extent of this
                ' primitive alone, not of the whole feature.
                Dim pathBounds As New ProjectionPlanLocalBoundsBuilder()
                For Each localPrimitive In projectedPath.Primitives
                    localPrimitive.IncludeBounds(builder)
                    localPrimitive.IncludeBounds(pathBounds)
                Next
                ' Anchor descriptors are matched to primitives by object identity. An equal but
                ' distinct primitive instance will not find its descriptor.
                Dim descriptor = source.AnchorCurves.FirstOrDefault(Function(candidate) _
                                                                        Object.ReferenceEquals(candidate.Primitive, primitive))
                Dim bounds = pathBounds.Create()
                ' An anchor curve is built only when the projected path spans some width in U or
                ' V. Pile axes are the exception and may collapse to a point. For example, a path
                ' whose bounds have MinimumU = MaximumU and MinimumV = MaximumV is skipped unless
                ' startOnly is set.
                If descriptor IsNot Nothing AndAlso
                   (startOnly OrElse bounds.MaximumU > bounds.MinimumU OrElse bounds.MaximumV > bounds.MinimumV) Then
                    Dim projectedAnchorCurve = CreateRenderedAnchorCurve(
                        frame,
                        source.FeatureGeometryRevision,
                        descriptor,
                        projectedPath,
                        startOnly)
                    ' CreateRenderedAnchorCurve returns Nothing for closed polylines whose
                    ' projection cannot be matched to the source, so those anchors are simply left
                    ' out.
                    If projectedAnchorCurve IsNot Nothing Then projectedAnchorCurves.Add(projectedAnchorCurve)
                End If
            Next
            ' Reached when the feature has no primitives or its polylines produced no segments.
            ' The exception is turned into a failure entry by Create.
            If Not builder.HasPoints Then Throw New InvalidOperationException("Группа плана не содержит проецируемой геометрии.")
            Return New ProjectionPlanRenderFeature(source, paths, builder.Create(), projectedAnchorCurves)
        End Function

        ''' <summary>
        ''' Decides how a projected path can stand in for its source anchor primitive. Locate means
        ''' fractional source positions can be found on the path. Presentation additionally requires
        ''' that each rendered segment maps to a known source parameter range and has the same shape
        ''' as its source.
        ''' </summary>
        Private Shared Function CreateRenderedAnchorCurve(frame As SourceFrame,
                                                          featureGeometryRevision As String,
                                                          descriptor As ProjectionPlanAnchorCurve,
                                                          path As ProjectionPlanRenderPath,
                                                          startOnly As Boolean) As ProjectionPlanRenderedAnchorCurve
            Dim polyline As ProjectionPlanPolylinePrimitive = TryCast(descriptor.Primitive, ProjectionPlanPolylinePrimitive)
            Dim isClosedPolyline As Boolean = polyline IsNot Nothing AndAlso polyline.Closed
            Dim pathHasSourceEndpoints As Boolean = False
            ' Only argument, invalid-operation and overflow errors count as a mismatch. Any other
            ' exception type propagates up to Create and fails the whole feature.
            Try
                pathHasSourceEndpoints = EndpointsMatch(frame, descriptor.Primitive, path)
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse
                                       TypeOf ex Is InvalidOperationException OrElse
                                       TypeOf ex Is OverflowException
                pathHasSourceEndpoints = False
            End Try
            ' A closed source polyline needs a closed path whose ends agree with the source;
            ' otherwise no anchor curve is produced at all.
            If isClosedPolyline AndAlso Not (path.Closed AndAlso pathHasSourceEndpoints) Then
                Return Nothing
            End If
            ' Open curves may locate fractional positions only when the projected ends agree with
            ' the evaluated source ends. Closed polylines never locate this way.
            Dim supportsFractionalLocate As Boolean = pathHasSourceEndpoints AndAlso Not isClosedPolyline
            Dim segments As New List(Of ProjectionPlanRenderedAnchorSegment)()
            Dim supportsFractionalPresentation As Boolean = False
            Try
                If polyline Is Nothing Then
                    ' Lines, circles, arcs and ellipses project to exactly one local primitive,
                    ' which becomes one segment covering parameters 0 to 1 with source segment
                    ' index 0.
                    If path.Primitives.Count <> 1 Then
                        Throw New InvalidOperationException("Выведенный путь кривой не соответствует исходному примитиву.")
                    End If
                    segments.Add(New ProjectionPlanRenderedAnchorSegment(path.Primitives(0), 0, 0R, 1R))
                    supportsFractionalPresentation = True
                Else
                    ' Each parameter segment must pair, in order, with one path primitive. A count
                    ' mismatch throws here and is handled by the catch below.
                    Dim parameterSegments = ProjectionPlanCurveGeometry.ParameterSegments(polyline)
                    If parameterSegments.Count <> path.Primitives.Count Then
                        Throw New InvalidOperationException("Выведенный путь полилинии не соответствует исходным сегментам.")
                    End If
                    supportsFractionalPresentation = True
                    For index = 0 To parameterSegments.Count - 1
                        Dim source = parameterSegments(index)
                        segments.Add(New ProjectionPlanRenderedAnchorSegment(
                            path.Primitives(index),
                            source.SourceSegmentIndex,
                            source.StartParameter,
                            source.EndParameter))
                        Dim bulge = polyline.Vertices(source.SourceSegmentIndex).Bulge
                        ' A non-zero bulge that rounds below the threshold was drawn as a straight
                        ' line by ProjectPolyline, so points along it would not follow the source
                        ' arc. For example, a bulge of 1e-7 is non-zero, but 1e-7 < 1e-5, so
                        ' presentation is turned off.
                        If bulge <> 0R AndAlso Math.Abs(CSng(bulge)) < NativePolylineArcBulgeThreshold Then
                            supportsFractionalPresentation = False
                        End If
                    Next
                End If
            Catch ex As Exception When TypeOf ex Is ArgumentException OrElse
                                       TypeOf ex Is InvalidOperationException OrElse
                                       TypeOf ex Is OverflowException
                ' On failure the segment list is emptied and presentation is disabled, while the
                ' locate flag computed earlier is kept.
                segments.Clear()
                supportsFractionalPresentation = False
            End Try
            ' Closed polylines without presentation are dropped. For open curves, presentation is
            ' kept only when locate is also available.
            If isClosedPolyline Then
                If Not supportsFractionalPresentation Then Return Nothing
            Else
                If Not supportsFractionalLocate Then supportsFractionalPresentation = False
            End If
            ' Pile axes always report locate support, even when the ends did not match, and never
            ' report presentation.
            If startOnly Then
                supportsFractionalLocate = True
                supportsFractionalPresentation = False
            End If
            Return New ProjectionPlanRenderedAnchorCurve(
                descriptor.PrimitiveKey,
                featureGeometryRevision,
                descriptor.Primitive,
                path,
                segments,
                supportsFractionalLocate,
                supportsFractionalPresentation,
                descriptor.HasPhysicalElevation)
        End Function

        ''' <summary>
        ''' Evaluates the source at parameters 0 and 1, maps both points through frame.ToLocal, and
        ''' compares them with the local start of the first path primitive and the end of the last
        ''' one. The tolerance grows with the largest absolute coordinate involved.
        ''' </summary>
        Private Shared Function EndpointsMatch(frame As SourceFrame,
                                               source As ProjectionPlanPrimitive,
                                               path As ProjectionPlanRenderPath) As Boolean
            Dim sourceStart = ProjectionPlanCurveGeometry.Evaluate(source, 0R)
            Dim sourceEnd = ProjectionPlanCurveGeometry.Evaluate(source, 1R)
            Dim projectedStart = frame.ToLocal(sourceStart)
            Dim projectedEnd = frame.ToLocal(sourceEnd)
            Dim pathStartU As Double = 0R
            Dim pathStartV As Double = 0R
            Dim pathEndU As Double = 0R
            Dim pathEndV As Double = 0R
            LocalEndpoint(path.Primitives(0), False, pathStartU, pathStartV)
            LocalEndpoint(path.Primitives(path.Primitives.Count - 1), True, pathEndU, pathEndV)

            ' Starting at 1 keeps the tolerance at its base value whenever all coordinates are
            ' below 1 in magnitude.
            Dim scaleValue As Double = 1R
            IncludeScale(scaleValue, frame.Origin)
            IncludeScale(scaleValue, sourceStart)
            IncludeScale(scaleValue, sourceEnd)
            IncludeSourceScale(scaleValue, source)
            For Each localPrimitive In path.Primitives
                IncludeLocalScale(scaleValue, localPrimitive)
            Next
            ' With coordinates up to 1000, the tolerance is about 1.42e-11. With all magnitudes
            ' under 1, it stays about 1.42e-14.
            Dim tolerance = 1.4210854715202004E-14 * scaleValue
            Return Math.Abs(pathStartU - projectedStart.X) <= tolerance AndAlso
                   Math.Abs(pathStartV - projectedStart.Y) <= tolerance AndAlso
                   Math.Abs(pathEndU - projectedEnd.X) <= tolerance AndAlso
                   Math.Abs(pathEndV - projectedEnd.Y) <= tolerance
        End Function

        ''' <summary>
        ''' Returns the U/V point where a local primitive starts or ends. Conics use the same
        ''' parametrisation as ProjectConic, namely center + U·cos t + V·sin t.
        ''' </summary>
        Private Shared Sub LocalEndpoint(primitive As ProjectionPlanLocalPrimitive,
                                         atEnd As Boolean,
                                         ByRef u As Double,
                                         ByRef v As Double)
            Dim line = TryCast(primitive, ProjectionPlanLocalLine)
            If line IsNot Nothing Then
                Dim point = If(atEnd, line.B, line.A)
                u = point.U
                v = point.V
                Return
            End If
            Dim conic = TryCast(primitive, ProjectionPlanLocalConic)
            If conic Is Nothing Then
                Throw New InvalidOperationException("Тип локального примитива кривой не поддерживается.")
            End If
            Dim parameter = conic.StartAngleRadians
            ' The end parameter is start plus sweep. For example, start 0 and sweep π/2 give cos =
            ' 0 and sin = 1, so the end point is center + V.
            If atEnd Then parameter += conic.SweepAngleRadians
            u = conic.Center.U + conic.U.U * Math.Cos(parameter) + conic.V.U * Math.Sin(parameter)
            v = conic.Center.V + conic.U.V * Math.Cos(parameter) + conic.V.V * Math.Sin(parameter)
        End Sub

        ''' <summary>
        ''' Adds the magnitudes of the source's defining points to the scale. Arcs also add their
        ''' radius and direction vectors, and polylines add every vertex and the optional plane
        ''' normal. Other primitive types add nothing beyond the endpoints already counted by the
        ''' caller.
        ''' </summary>
        Private Shared Sub IncludeSourceScale(ByRef scaleValue As Double,
                                              source As ProjectionPlanPrimitive)
            Dim line = TryCast(source, ProjectionPlanLinePrimitive)
            If line IsNot Nothing Then
                IncludeScale(scaleValue, line.A)
                IncludeScale(scaleValue, line.B)
                Return
            End If
            Dim arc = TryCast(source, ProjectionPlanArcPrimitive)
            If arc IsNot Nothing Then
                IncludeScale(scaleValue, arc.Center)
                IncludeScale(scaleValue, arc.Normal)
                IncludeScale(scaleValue, arc.ReferenceDirection)
                scaleValue = Math.Max(scaleValue, Math.Abs(arc.Radius))
                Return
            End If
            Dim polyline = TryCast(source, ProjectionPlanPolylinePrimitive)
            If polyline IsNot Nothing Then
                For Each vertex In polyline.Vertices
                    IncludeScale(scaleValue, vertex.Position)
                Next
                If polyline.PlaneNormal IsNot Nothing Then IncludeScale(scaleValue, polyline.PlaneNormal)
            End If
        End Sub

        Private Shared Sub IncludeLocalScale(ByRef scaleValue As Double,
                                             primitive As ProjectionPlanLocalPrimitive)
            Dim line = TryCast(primitive, ProjectionPlanLocalLine)
            If line IsNot Nothing Then
                IncludeScale(scaleValue, line.A)
                IncludeScale(scaleValue, line.B)
                Return
            End If
            ' Any local primitive that is not a line is treated as a conic here.
            Dim conic = CType(primitive, ProjectionPlanLocalConic)
            IncludeScale(scaleValue, conic.Center)
            IncludeScale(scaleValue, conic.U)
            IncludeScale(scaleValue, conic.V)
        End Sub

        ''' <summary>
        ''' Raises the scale to the largest absolute component of the point. It is also applied to
        ''' direction vectors such as normals and conic axes.
        ''' </summary>
        Private Shared Sub IncludeScale(ByRef scaleValue As Double,
                                        point As ModelPoint3)
            scaleValue = Math.Max(scaleValue,
                                  Math.Max(Math.Abs(point.X),
                                           Math.Max(Math.Abs(point.Y), Math.Abs(point.Z))))
        End Sub

        Private Shared Sub IncludeScale(ByRef scaleValue As Double,
                                        point As LocalViewPoint2)
            scaleValue = Math.Max(scaleValue, Math.Max(Math.Abs(point.U), Math.Abs(point.V)))
        End Sub

        ''' <summary>
        ''' Dispatches on the runtime type of the primitive. Only lines receive allowDegenerateLine;
        ''' an unknown type throws and becomes a failure for its feature.
        ''' </summary>
        Private Shared Function ProjectPrimitive(frame As SourceFrame,
                                                 primitive As ProjectionPlanPrimitive,
                                                 allowDegenerateLine As Boolean) As ProjectionPlanRenderPath
            Dim line = TryCast(primitive, ProjectionPlanLinePrimitive)
            If line IsNot Nothing Then
                Return New ProjectionPlanRenderPath(
                    New ProjectionPlanLocalPrimitive() {ProjectLine(frame, line.A, line.B, allowDegenerateLine)},
                    closed:=False)
            End If

            Dim polyline = TryCast(primitive, ProjectionPlanPolylinePrimitive)
            If polyline IsNot Nothing Then Return ProjectPolyline(frame, polyline)

            Dim circle = TryCast(primitive, ProjectionPlanCirclePrimitive)
            If circle IsNot Nothing Then Return ProjectCircle(frame, circle)

            Dim arc = TryCast(primitive, ProjectionPlanArcPrimitive)
            If arc IsNot Nothing Then Return ProjectArc(frame, arc)

            Dim ellipse = TryCast(primitive, ProjectionPlanEllipsePrimitive)
            If ellipse IsNot Nothing Then Return ProjectEllipse(frame, ellipse)

            Throw New InvalidOperationException("Тип примитива плана не поддерживается.")
        End Function

        Private Shared Function ProjectLine(frame As SourceFrame,
                                            first As ModelPoint3,
                                            last As ModelPoint3,
                                            Optional allowDegenerate As Boolean = False) _
            As ProjectionPlanLocalLine

            Dim projectedFirst = ProjectPoint(frame, first)
            Dim projectedLast = ProjectPoint(frame, last)
            ' The collapse test uses exact equality, so nearly coincident projected ends are still
            ' accepted.
            If Not allowDegenerate AndAlso projectedFirst.U = projectedLast.U AndAlso projectedFirst.V = projectedLast.V Then Throw New InvalidOperationException("Отрезок вырождается в проекции на плоскость плана.")
            Return New ProjectionPlanLocalLine(projectedFirst, projectedLast)
        End Function

        ''' <summary>
        ''' Pile axes are global-axis features whose role matches "axisPile" ordinally, so case
        ''' matters.
        ''' </summary>
        Private Shared Function IsPileAxis(feature As ProjectionPlanGeometryFeature) _
            As Boolean
            Return feature.SourceKind = ProjectionPlanSourceKind.GlobalAxis AndAlso
                   String.Equals(feature.SourceRole, "axisPile", StringComparison.Ordinal)
        End Function

        Private Shared Function ProjectPolyline(frame As SourceFrame,
                                                source As ProjectionPlanPolylinePrimitive) _
            As ProjectionPlanRenderPath

            Dim result As New List(Of ProjectionPlanLocalPrimitive)()
            ' An open polyline with n vertices yields n−1 segments, and a closed one yields n,
            ' with Mod wrapping the last back to vertex 0. For example, 4 closed vertices give the
            ' segments 0→1, 1→2, 2→3 and 3→0. With no vertices, neither loop runs.
            For index = 0 To (If(source.Closed, source.Vertices.Count, source.Vertices.Count - 1)) - 1
                Dim first = source.Vertices(index)
                Dim last = source.Vertices((index + 1) Mod source.Vertices.Count)
                ' Segments whose 3D ends are exactly equal are skipped, so the path can hold fewer
                ' primitives than the polyline has segments.
                If SamePoint(first.Position, last.Position) Then Continue For
                ' The bulge stored on the first vertex describes the segment to the next vertex.
                ' Straight segments are projected without allowing degeneracy, so a segment seen
                ' end-on throws and fails the feature.
                If Math.Abs(CSng(first.Bulge)) < NativePolylineArcBulgeThreshold Then
                    result.Add(ProjectLine(frame, first.Position, last.Position))
                Else
                    result.Add(ProjectBulge(frame, first.Position, last.Position, source.PlaneNormal, first.Bulge))
                End If
            Next
            Return New ProjectionPlanRenderPath(result, source.Closed)
        End Function

        Private Shared Function ProjectBulge(frame As SourceFrame,
                                             first As ModelPoint3,
                                             last As ModelPoint3,
                                             normal As ModelPoint3,
                                             bulge As Double) As ProjectionPlanLocalConic
            ' A bulge arc cannot be built without the polyline's plane normal.
            If normal Is Nothing Then Throw New InvalidOperationException("Для дуги полилинии не задана плоскость.")
            Dim arc = ProjectionPlanCurveGeometry.CreateBulgeArc(first, last, normal, bulge)
            ' The arc is expressed as a conic starting at angle 0 with the sweep returned by
            ' CreateBulgeArc.
            Return ProjectConic(frame, arc.Center, arc.WorldU, arc.WorldV, 0R, arc.Sweep)
        End Function

        Private Shared Function ProjectCircle(frame As SourceFrame,
                                              source As ProjectionPlanCirclePrimitive) _
            As ProjectionPlanRenderPath

            ' Builds the in-plane axes u and normal × u, both scaled by the radius. They form a
            ' circle of that radius when Normal has unit length. Circles always sweep a full turn
            ' and are always closed.
            Dim u = PlaneDirection(source.Normal)
            Dim worldU = Scale(u, source.Radius)
            Dim worldV = Scale(Cross(source.Normal, u), source.Radius)
            Return New ProjectionPlanRenderPath(
                New ProjectionPlanLocalPrimitive() _
                {ProjectConic(frame, source.Center, worldU, worldV, 0R, TwoPi)},
                closed:=True)
        End Function

        Private Shared Function ProjectArc(frame As SourceFrame,
                                           source As ProjectionPlanArcPrimitive) _
            As ProjectionPlanRenderPath
            ' The reference direction marks angle 0, and normal × reference gives the direction of
            ' increasing angle; both are scaled by the radius.
            Dim worldU = Scale(source.ReferenceDirection, source.Radius)
            Dim worldV = Scale(Cross(source.Normal, source.ReferenceDirection), source.Radius)
            Return New ProjectionPlanRenderPath(
                New ProjectionPlanLocalPrimitive() _
                {ProjectConic(frame, source.Center, worldU, worldV, source.StartAngleRadians, source.SweepAngleRadians)},
                closed:=Math.Abs(source.SweepAngleRadians) = TwoPi)
        End Function

        Private Shared Function ProjectEllipse(frame As SourceFrame,
                                               source As ProjectionPlanEllipsePrimitive) _
            As ProjectionPlanRenderPath

            ' Ellipse U and V are already semi-axis vectors, so they are projected unchanged.
            Return New ProjectionPlanRenderPath(
                New ProjectionPlanLocalPrimitive() _
                {ProjectConic(frame, source.Center, source.U, source.V,
                              source.StartAngleRadians, source.SweepAngleRadians)},
                closed:=Math.Abs(source.SweepAngleRadians) = TwoPi)
        End Function

        ''' <summary>
        ''' The center is mapped as a point, including the frame origin, while the axis vectors are
        ''' mapped as directions without it. Offsetting the axes by the origin would distort the
        ''' conic.
        ''' </summary>
        Private Shared Function ProjectConic(frame As SourceFrame,
                                             center As ModelPoint3,
                                             worldU As ModelPoint3,
                                             worldV As ModelPoint3,
                                             startAngle As Double,
                                             sweepAngle As Double) As ProjectionPlanLocalConic
            Return New ProjectionPlanLocalConic(
                ProjectPoint(frame, center),
                ProjectVector(frame, worldU),
                ProjectVector(frame, worldV),
                startAngle,
                sweepAngle)
        End Function

        Private Shared Function ProjectPoint(frame As SourceFrame,
                                             value As ModelPoint3) As LocalViewPoint2
            ' The local Z component is dropped, which flattens the geometry onto the plan.
            Dim local = frame.ToLocal(value)
            Return New LocalViewPoint2(local.X, local.Y)
        End Function

        Private Shared Function ProjectVector(frame As SourceFrame,
                                              value As ModelPoint3) As LocalViewPoint2
            ' Dot products with the frame axes give the vector's U/V components; unlike
            ' ProjectPoint, no origin offset is applied.
            Return New LocalViewPoint2(Dot(value, frame.XAxis), Dot(value, frame.YAxis))
        End Function

        ''' <summary>
        ''' Picks the coordinate axis on which the normal's component is smallest, so the seed is
        ''' farthest from parallel. It then removes the normal component and rescales to unit
        ''' length. For example, normal (0,0,1) gives seed (1,0,0), u = (1,0,0) and normal × u =
        ''' (0,1,0).
        ''' </summary>
        Private Shared Function PlaneDirection(normal As ModelPoint3) _
            As ModelPoint3
            Dim seed As ModelPoint3
            If Math.Abs(normal.X) <= Math.Abs(normal.Y) AndAlso Math.Abs(normal.X) <= Math.Abs(normal.Z) Then
                seed = New ModelPoint3(1R, 0R, 0R)
            ElseIf Math.Abs(normal.Y) <= Math.Abs(normal.Z) Then
                seed = New ModelPoint3(0R, 1R, 0R)
            Else
                seed = New ModelPoint3(0R, 0R, 1R)
            End If
            ' The normal component is removed exactly only when the normal has unit length.
            Dim projected = Subtract(seed, Scale(normal, Dot(seed, normal)))
            Return Scale(projected, 1R / Length(projected))
        End Function

        Private Shared Function Add(first As ModelPoint3,
                                    second As ModelPoint3) As ModelPoint3
            Return New ModelPoint3(first.X + second.X, first.Y + second.Y, first.Z + second.Z)
        End Function

        Private Shared Function Subtract(first As ModelPoint3,
                                         second As ModelPoint3) As ModelPoint3
            Return New ModelPoint3(first.X - second.X, first.Y - second.Y, first.Z - second.Z)
        End Function

        Private Shared Function Scale(value As ModelPoint3,
                                      factor As Double) As ModelPoint3
            Return New ModelPoint3(value.X * factor, value.Y * factor, value.Z * factor)
        End Function

        Private Shared Function Dot(first As ModelPoint3,
                                    second As ModelPoint3) As Double
            Return first.X * second.X + first.Y * second.Y + first.Z * second.Z
        End Function

        Private Shared Function Cross(first As ModelPoint3,
                                      second As ModelPoint3) As ModelPoint3
            Return New ModelPoint3(first.Y * second.Z - first.Z * second.Y,
                                   first.Z * second.X - first.X * second.Z,
                                   first.X * second.Y - first.Y * second.X)
        End Function

        Private Shared Function Length(value As ModelPoint3) As Double
            ' Dividing by the largest component before squaring avoids overflow and underflow. For
            ' example, (3e200, 4e200, 0) becomes (0.75, 1, 0), whose norm of 1.25 times 4e200
            ' gives 5e200. Squaring directly would overflow.
            Dim maxComponent = Math.Max(Math.Abs(value.X), Math.Max(Math.Abs(value.Y), Math.Abs(value.Z)))
            If maxComponent = 0R Then Throw New InvalidOperationException("Вектор имеет нулевую длину.")
            Dim x = value.X / maxComponent
            Dim y = value.Y / maxComponent
            Dim z = value.Z / maxComponent
            Dim result = maxComponent * Math.Sqrt(x * x + y * y + z * z)
            If Double.IsNaN(result) OrElse Double.IsInfinity(result) Then Throw New InvalidOperationException("Длина вектора не представима конечным числом.")
            Return result
        End Function

        Private Shared Function SamePoint(first As ModelPoint3,
                                          second As ModelPoint3) As Boolean
            ' Exact component equality with no tolerance.
            Return first.X = second.X AndAlso first.Y = second.Y AndAlso first.Z = second.Z
        End Function

    End Class

    ''' <summary>
    ''' Accumulates min/max U and V over finite points. The infinite starting values make the first
    ''' Include set both minimum and maximum, and they keep HasPoints false until then.
    ''' </summary>
    Friend NotInheritable Class ProjectionPlanLocalBoundsBuilder
        Private minimumUValue As Double = Double.PositiveInfinity
        Private maximumUValue As Double = Double.NegativeInfinity
        Private minimumVValue As Double = Double.PositiveInfinity
        Private maximumVValue As Double = Double.NegativeInfinity

        Friend ReadOnly Property HasPoints As Boolean
            Get
                Return minimumUValue <= maximumUValue AndAlso minimumVValue <= maximumVValue
            End Get
        End Property

        Friend Sub Include(u As Double,
                           v As Double)
            ' NaN or infinite coordinates are rejected before they can corrupt the extremes.
            If Double.IsNaN(u) OrElse Double.IsInfinity(u) OrElse
               Double.IsNaN(v) OrElse Double.IsInfinity(v) Then Throw New InvalidOperationException("Границы геометрии плана не представимы конечными числами.")
            minimumUValue = Math.Min(minimumUValue, u)
            maximumUValue = Math.Max(maximumUValue, u)
            minimumVValue = Math.Min(minimumVValue, v)
            maximumVValue = Math.Max(maximumVValue, v)
        End Sub

        Friend Function Create() As ProjectionPlanLocalBounds
            ' Bounds are only produced once at least one point has been included.
            If Not HasPoints Then Throw New InvalidOperationException("Границы геометрии плана не определены.")
            Return New ProjectionPlanLocalBounds(minimumUValue, maximumUValue, minimumVValue, maximumVValue)
        End Function
    End Class
End Namespace
