' Checks how a stair's underside bears on the finished bridge-cone surface, measured in plan.
' EvaluateDesignedClearance writes every output into the shared result object. It first resets
' that object, then collects underside triangles through ExtractClearanceSourceTriangles, which
' validates each face and splits it with TriangulateClearanceFace. It then derives size-scaled
' tolerances, builds a lower envelope, and measures how much of that envelope the finished surface
' covers. Faults in the data surface as ClearanceDiagnosticException or topology errors, and these
' become an Unavailable status with a note rather than reaching the caller.
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Operation.Overlay
Imports NetTopologySuite.Operation.Valid

Partial Public NotInheritable Class BridgeConeStairGeometry

#Region "Проверки опирания"

    ''' <summary>
    ''' Проверяет опирание лестницы нижней оболочкой измеряемых конструктивных элементов и, если готовая поверхность
    ''' конуса её покрывает, определяет <see cref="BridgeConeStairGeometryResult.MaximumCutDepth"/> и
    ''' <see cref="BridgeConeStairGeometryResult.MaximumBearingGap"/>. Площадь опирания считается в плане
    ''' через полигональное объединение: для монолита — по нижним граням тела, для сборной лестницы — по
    ''' обращённым вниз граням конструктивных компонентов. При недоступной готовой поверхности конуса
    ''' результаты проверки сбрасываются. Накладки и оформление лестницы в расчёт не включаются.
    ''' </summary>
    Friend Shared Sub EvaluateDesignedClearance(
        ByVal result As BridgeConeStairGeometryResult,
        ByVal coneGeometry As BridgeConeDesignGeometryResult)

        ' The null check sits outside the Try, so this argument error reaches the caller, as does
        ' any exception type not caught below.
        If result Is Nothing Then
            Throw New ArgumentNullException(NameOf(result))
        End If

        ' Resetting first means every early Return leaves NotEvaluated and zeroed areas rather
        ' than values left over from a previous run.
        ResetDesignedClearance(result)

        Try

            Dim rawTriangles = ExtractClearanceSourceTriangles(result)
            If rawTriangles.Count = 0 Then
                result.SupportCheckStatus = BridgeConeStairSupportCheckStatus.NotEvaluated
                result.SupportCheckNote = "Измеряемые нижние грани лестницы отсутствуют."
                Return
            End If

            Dim minX = rawTriangles.Min(Function(item) Math.Min(item.A.X, Math.Min(item.B.X, item.C.X)))
            Dim minY = rawTriangles.Min(Function(item) Math.Min(item.A.Y, Math.Min(item.B.Y, item.C.Y)))
            Dim maxX = rawTriangles.Max(Function(item) Math.Max(item.A.X, Math.Max(item.B.X, item.C.X)))
            Dim maxY = rawTriangles.Max(Function(item) Math.Max(item.A.Y, Math.Max(item.B.Y, item.C.Y)))
            ' Plan extent of all source triangles, floored at 1. For a 4 by 2.5 box planSpan is 4,
            ' so areaTolerance becomes the larger of the base tolerance and 16e-12, and
            ' depthTolerance the larger of 1e-8 and 4 times the base.
            Dim planSpan = Math.Max(1.0, Math.Max(maxX - minX, maxY - minY))
            Dim areaTolerance = Math.Max(ClearanceBaseAreaTolerance, planSpan * planSpan * 0.000000000001)
            Dim depthTolerance = Math.Max(0.00000001, planSpan * ClearanceBaseAreaTolerance)

            ' The same plan minimum corner is passed to CreateFinishedSurfaceTriangles, so stair
            ' and cone facets are built against one plan reference.
            Dim invertedTriangles = CreateInvertedTriangles(rawTriangles, minX, minY, areaTolerance)
            Dim supportArea = ClearanceUnion(invertedTriangles.Select(Function(item) item.Footprint))
            Dim lowerEnvelope = CreateLowerEnvelope(invertedTriangles, areaTolerance, depthTolerance)
            Dim footprint = ClearanceUnion(lowerEnvelope.Select(Function(item) item.Footprint))
            ' supportArea is the union of every inverted triangle, while footprint is the union of
            ' the envelope only; the envelope is checked against the full union before its area is
            ' trusted.
            ValidateEnvelopeCoverage(supportArea, footprint, planSpan, areaTolerance)

            Dim measuredSupportArea = footprint.Area
            If Not IsFinite(measuredSupportArea) Then
                Throw New ClearanceDiagnosticException("Площадь нижней оболочки лестницы недопустима.")
            End If

            ' A zero-area underside gives NotEvaluated, not Unavailable, because nothing could be
            ' measured in the first place.
            If measuredSupportArea <= areaTolerance Then
                result.SupportCheckStatus = BridgeConeStairSupportCheckStatus.NotEvaluated
                result.SupportCheckNote = "Измеряемая площадь нижних граней лестницы равна нулю."
                Return
            End If

            ' Set before the cone checks, and MarkDesignedClearanceUnavailable does not clear it,
            ' so the measured area is still reported when the cone data later fails.
            result.SupportBearingArea = measuredSupportArea

            ' When coneGeometry is Nothing, the ?. operator passes Nothing as the grid instead of
            ' throwing.
            Dim finishedTriangles = CreateFinishedSurfaceTriangles(coneGeometry?.FinishedSurfaceGrid, footprint, minX, minY, areaTolerance)
            If finishedTriangles.Count = 0 Then
                MarkDesignedClearanceUnavailable(result, "Готовая поверхность конуса не содержит измеримых фасет в плане лестницы.")
                Return
            End If

            ValidateFinishedSurfaceAmbiguity(finishedTriangles, footprint, areaTolerance, depthTolerance)

            Dim finishedFootprint = ClearanceUnion(finishedTriangles.Select(Function(item) item.Footprint))
            Dim knownSupportArea = ClearanceOverlay(footprint, finishedFootprint, SpatialFunction.Intersection).Area
            If Not IsFinite(knownSupportArea) Then
                Throw New ClearanceDiagnosticException("Площадь покрытия готовой поверхности конуса недопустима.")
            End If

            Dim coverageTolerance = ClearanceCoverageTolerance(footprint, planSpan, areaTolerance)
            ' Clamping to the range 0 to measured keeps overlay noise from reporting more covered
            ' area than exists.
            knownSupportArea = Math.Max(0.0, Math.Min(measuredSupportArea, knownSupportArea))

            If measuredSupportArea - knownSupportArea <= coverageTolerance Then
                knownSupportArea = measuredSupportArea
            End If

            result.KnownSupportBearingArea = knownSupportArea
            If knownSupportArea <= areaTolerance Then
                MarkDesignedClearanceUnavailable(result, "Готовая поверхность конуса не покрывает измеряемую нижнюю оболочку лестницы.")
                Return
            End If

            ' Reached only after known coverage exceeds areaTolerance, so the extrema are never
            ' computed against an uncovered underside.
            EvaluateClearanceExtrema(
                lowerEnvelope,
                finishedTriangles,
                areaTolerance,
                result.MaximumCutDepth,
                result.MaximumBearingGap,
                result.MinimumSignedSupportClearance)

            ' After the snap above, this condition holds exactly when the whole envelope is
            ' covered; any real shortfall gives Partial with the measured values kept.
            If measuredSupportArea - knownSupportArea <= coverageTolerance Then
                result.SupportCheckStatus = BridgeConeStairSupportCheckStatus.Complete
                result.SupportCheckNote = String.Empty
            Else
                result.SupportCheckStatus = BridgeConeStairSupportCheckStatus.Partial
                result.SupportCheckNote = "Готовая поверхность конуса покрывает только часть нижней оболочки лестницы."
            End If

        Catch diagnostic As ClearanceDiagnosticException
            MarkDesignedClearanceUnavailable(result, diagnostic.Message)
        Catch topologyError As TopologyException
            ' Overlay and validity failures inside the topology library are turned into an
            ' Unavailable status instead of being thrown.
            MarkDesignedClearanceUnavailable(result, "Точная проверка опирания недоступна из-за ошибки топологии проекции.")
        Catch aggregate As AggregateException When IsKnownClearanceGeometryAggregate(aggregate)
            ' Only aggregates that IsKnownClearanceGeometryAggregate accepts are caught; other
            ' aggregates propagate.
            MarkDesignedClearanceUnavailable(result, "Точная проверка опирания недоступна из-за ошибки топологии проекции.")
        End Try

    End Sub

    ''' <summary>
    ''' Neither sample count is written again in this file, so after a run both stay zero.
    ''' </summary>
    Private Shared Sub ResetDesignedClearance(ByVal result As BridgeConeStairGeometryResult)
        result.SupportSampleCount = 0
        result.KnownSupportSampleCount = 0
        result.SupportBearingArea = 0.0
        result.KnownSupportBearingArea = 0.0
        result.SupportCheckNote = String.Empty
        result.MaximumCutDepth = Nothing
        result.MaximumBearingGap = Nothing
        result.MinimumSignedSupportClearance = Nothing
        result.SupportCheckStatus = BridgeConeStairSupportCheckStatus.NotEvaluated
    End Sub

    ''' <summary>
    ''' Clears only the known area and the extrema; SupportBearingArea keeps whatever was measured.
    ''' A null note becomes empty.
    ''' </summary>
    Private Shared Sub MarkDesignedClearanceUnavailable(ByVal result As BridgeConeStairGeometryResult, ByVal note As String)
        result.SupportCheckStatus = BridgeConeStairSupportCheckStatus.Unavailable
        result.KnownSupportBearingArea = 0.0
        result.MaximumCutDepth = Nothing
        result.MaximumBearingGap = Nothing
        result.MinimumSignedSupportClearance = Nothing
        result.SupportCheckNote = If(note, String.Empty).Trim()
    End Sub

    ''' <summary>
    ''' Monolithic bodies use each wedge's bottom polygon with no normal filter. Other construction
    ''' types use every face of components whose role is in ClearanceStructuralRoles, keeping only
    ''' downward-facing ones. A null component is skipped, but a null wedge, solid or face throws.
    ''' </summary>
    Private Shared Function ExtractClearanceSourceTriangles(ByVal result As BridgeConeStairGeometryResult) As List(Of ClearanceRawTriangle)

        Dim triangles As New List(Of ClearanceRawTriangle)()

        If result.ConstructionType = BridgeConeStairConstructionType.Monolithic Then

            For Each wedge In result.BodyWedges
                If wedge Is Nothing OrElse wedge.BottomVertices Is Nothing Then
                    Throw New ClearanceDiagnosticException("Нижняя грань монолитной лестницы не задана.")
                End If
                triangles.AddRange(TriangulateClearanceFace(wedge.BottomVertices, False, "Нижняя грань монолитной лестницы"))
                EnsureClearanceInputLimit(triangles.Count)
            Next

        Else

            For Each component In result.Components
                If component Is Nothing Then Continue For
                ' A null role is compared as an empty string, so it is filtered by the same role
                ' set.
                If Not ClearanceStructuralRoles.Contains(If(component.Role, String.Empty)) Then Continue For
                If component.Solids Is Nothing Then
                    Throw New ClearanceDiagnosticException($"Конструктивный компонент лестницы '{component.Id}' не содержит тел.")
                End If

                For Each solid In component.Solids
                    If solid Is Nothing OrElse solid.Vertices Is Nothing OrElse solid.Faces Is Nothing Then
                        Throw New ClearanceDiagnosticException($"Геометрия компонента лестницы '{component.Id}' повреждена.")
                    End If

                    For Each face In solid.Faces
                        If face Is Nothing OrElse face.Length < 3 Then
                            Throw New ClearanceDiagnosticException($"Грань компонента лестницы '{component.Id}' повреждена.")
                        End If

                        Dim faceVertices As New List(Of BridgeConeDesignPoint)(face.Length)
                        For Each index In face
                            ' Each face index is checked against the solid's vertex list before
                            ' use, so a bad index produces a named diagnostic rather than an index
                            ' exception.
                            If index < 0 OrElse index >= solid.Vertices.Count Then
                                Throw New ClearanceDiagnosticException($"Грань компонента лестницы '{component.Id}' содержит неверный индекс.")
                            End If
                            faceVertices.Add(solid.Vertices(index))
                        Next

                        triangles.AddRange(TriangulateClearanceFace(
                            faceVertices,
                            True,
                            $"Грань компонента лестницы '{component.Id}'"))
                        ' The limit is checked after each face, so the run stops at the first face
                        ' that pushes the total past 500,000.
                        EnsureClearanceInputLimit(triangles.Count)
                    Next
                Next
            Next
        End If

        Return triangles
    End Function

    Private Shared Sub EnsureClearanceInputLimit(ByVal count As Integer)
        If count > 500000 Then
            Throw New ClearanceDiagnosticException("Нижняя оболочка лестницы превышает лимит 500 000 исходных треугольников.")
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty list, without error, for faces with no plan area, faces seen edge-on in
    ''' plan, or non-downward faces when requireDownwardNormal is set. Malformed, non-planar or
    ''' badly triangulated faces throw.
    ''' </summary>
    Private Shared Function TriangulateClearanceFace(
        ByVal source As IList(Of BridgeConeDesignPoint),
        ByVal requireDownwardNormal As Boolean,
        ByVal caption As String) As List(Of ClearanceRawTriangle)

        If source Is Nothing OrElse source.Count < 3 OrElse source.Count > MaximumClearanceFaceVertices Then
            Throw New ClearanceDiagnosticException($"{caption} имеет недопустимое число вершин.")
        End If

        ' Working on a copy keeps the removal of a closing vertex from changing the caller's list.
        Dim vertices As New List(Of BridgeConeDesignPoint)(source)
        For Each point In vertices
            If Not IsFinite(point.X) OrElse Not IsFinite(point.Y) OrElse Not IsFinite(point.Z) Then
                Throw New ClearanceDiagnosticException($"{caption} содержит неконечную координату.")
            End If
        Next

        Dim pointScale = ClearancePointScale(vertices)
        Dim coordinateTolerance = Math.Max(ClearanceCoordinateTolerance, pointScale * 0.000000000001)
        ' Drops an explicit closing repeat, so a closed square of 5 points becomes 4. A triangle
        ' given with a closing repeat is not trimmed and fails the adjacency check instead.
        If vertices.Count > 3 AndAlso SameClearancePoint(vertices(0), vertices(vertices.Count - 1), coordinateTolerance) Then
            vertices.RemoveAt(vertices.Count - 1)
        End If
        If vertices.Count < 3 Then
            Throw New ClearanceDiagnosticException($"{caption} вырождена.")
        End If

        For index = 0 To vertices.Count - 1
            ' The Mod wraps the last vertex back to the first, so the closing edge is checked too.
            If SameClearancePoint(vertices(index), vertices((index + 1) Mod vertices.Count), coordinateTolerance) Then
                Throw New ClearanceDiagnosticException($"{caption} содержит совпадающие соседние вершины.")
            End If
        Next

        ' Coordinates are taken relative to the first vertex to limit cancellation with large
        ' survey values; ClearancePlanePoint adds that origin back.
        Dim coordinates = vertices.Select(Function(point) New Coordinate(point.X - vertices(0).X, point.Y - vertices(0).Y)).ToList()
        Dim areaTolerance = Math.Max(ClearanceBaseAreaTolerance, pointScale * pointScale * 0.000000000001)
        If Not HasClearancePlanArea(coordinates, areaTolerance) Then
            Return New List(Of ClearanceRawTriangle)()
        End If

        ' The ring is closed explicitly for polygon construction; the list has no closing point
        ' before this line.
        coordinates.Add(New Coordinate(coordinates(0)))
        Dim planPolygon = ClearanceFactory.CreatePolygon(coordinates.ToArray())
        If Not New IsValidOp(planPolygon).IsValid Then
            Throw New ClearanceDiagnosticException($"{caption} имеет самопересекающийся или повреждённый контур.")
        End If

        Dim normal = ClearanceNewellNormal(vertices)
        Dim normalLength = Math.Sqrt(normal(0) * normal(0) + normal(1) * normal(1) + normal(2) * normal(2))
        If Not IsFinite(normalLength) OrElse normalLength <= 0.0 Then
            Throw New ClearanceDiagnosticException($"{caption} не имеет устойчивой нормали.")
        End If
        ' With counter-clockwise plan order giving a positive Z, a downward face winds clockwise
        ' in plan. Faces with Z at or above a tiny negative bound are dropped, not rejected.
        If requireDownwardNormal AndAlso normal(2) >= -normalLength * 0.000000000001 Then
            Return New List(Of ClearanceRawTriangle)()
        End If

        Dim planeTolerance = Math.Max(0.00000001, pointScale * ClearanceBaseAreaTolerance)
        Dim origin = vertices(0)
        For Each point In vertices
            ' Gives the distance of each vertex from the plane through the first vertex,
            ' normalised by the normal's length.
            Dim distance = Math.Abs(normal(0) * (point.X - origin.X) +
                                    normal(1) * (point.Y - origin.Y) +
                                    normal(2) * (point.Z - origin.Z)) / normalLength
            If distance > planeTolerance Then
                Throw New ClearanceDiagnosticException($"{caption} не является плоской.")
            End If
        Next

        ' Faces that are nearly vertical are skipped here, mainly on the monolithic path, which
        ' does not require a downward normal. This also keeps the later division by normal(2)
        ' non-zero.
        If Math.Abs(normal(2)) <= normalLength * 0.000000000001 Then
            Return New List(Of ClearanceRawTriangle)()
        End If

        Dim triangulated = TriangulateClearancePolygon(planPolygon, caption)
        Dim triangles As New List(Of ClearanceRawTriangle)()
        Dim triangleFootprints As New List(Of Geometry)()
        For Each polygon In EnumerateClearancePolygons(triangulated)
            ' Slivers at or below areaTolerance are discarded; the loss check below limits how
            ' much area this may remove.
            If polygon.Area <= areaTolerance Then Continue For
            Dim coordinateArray = polygon.ExteriorRing.Coordinates
            Dim first = ClearancePlanePoint(coordinateArray(0), origin, normal)
            Dim second = ClearancePlanePoint(coordinateArray(1), origin, normal)
            Dim third = ClearancePlanePoint(coordinateArray(2), origin, normal)
            triangles.Add(New ClearanceRawTriangle(first, second, third))
            triangleFootprints.Add(polygon)
        Next
        If triangles.Count = 0 Then
            Throw New ClearanceDiagnosticException($"{caption} не удалось триангулировать.")
        End If

        Dim triangulatedFootprint = ClearanceUnion(triangleFootprints)
        ' Compares the triangulated union with the source outline. The larger of 32 area
        ' tolerances or a relative share of the outline's area is allowed to differ before the
        ' face is rejected.
        Dim missingFootprint = ClearanceOverlay(planPolygon, triangulatedFootprint, SpatialFunction.SymDifference)
        Dim lostAreaTolerance = Math.Max(areaTolerance * 32.0, planPolygon.Area * ClearanceBaseAreaTolerance)
        If missingFootprint.Area > lostAreaTolerance Then
            Throw New ClearanceDiagnosticException($"{caption} потеряла часть контура при триангуляции.")
        End If

        Return triangles
    End Function

    ''' <summary>
    ''' Largest axis extent, floored at 1. Points spanning 3 in X, 0.5 in Y and 1.2 in Z give 3, and
    ''' small faces keep a tolerance no smaller than the fixed base.
    ''' </summary>
    Private Shared Function ClearancePointScale(ByVal points As IList(Of BridgeConeDesignPoint)) As Double
        Dim minX = points.Min(Function(point) point.X)
        Dim maxX = points.Max(Function(point) point.X)
        Dim minY = points.Min(Function(point) point.Y)
        Dim maxY = points.Max(Function(point) point.Y)
        Dim minZ = points.Min(Function(point) point.Z)
        Dim maxZ = points.Max(Function(point) point.Z)
        Return Math.Max(1.0, Math.Max(Math.Max(maxX - minX, maxY - minY), maxZ - minZ))
    End Function

    Private Shared Function SameClearancePoint(
        ByVal first As BridgeConeDesignPoint,
        ByVal last As BridgeConeDesignPoint,
        ByVal tolerance As Double) As Boolean

        ' Points match when they agree per axis within the tolerance, a box test rather than a
        ' Euclidean distance.
        Return Math.Abs(first.X - last.X) <= tolerance AndAlso
               Math.Abs(first.Y - last.Y) <= tolerance AndAlso
               Math.Abs(first.Z - last.Z) <= tolerance
    End Function

    ''' <summary>
    ''' Finds the first point distinct from the origin, then looks for any point forming a triangle
    ''' with both whose area exceeds the tolerance. For (0,0), (2,0), (2,1) the cross product is 2,
    ''' giving area 1, so the points are not collinear.
    ''' </summary>
    Private Shared Function HasClearancePlanArea(
        ByVal points As IList(Of Coordinate),
        ByVal areaTolerance As Double) As Boolean

        If points.Count < 3 Then Return False
        Dim origin = points(0)
        Dim baseIndex As Integer = -1
        For index = 1 To points.Count - 1
            If origin.Distance(points(index)) > ClearanceCoordinateTolerance Then
                baseIndex = index
                Exit For
            End If
        Next
        If baseIndex < 0 Then Return False

        Dim baseVector = points(baseIndex)
        For index = 0 To points.Count - 1
            Dim cross = (baseVector.X - origin.X) * (points(index).Y - origin.Y) -
                        (baseVector.Y - origin.Y) * (points(index).X - origin.X)
            If Math.Abs(cross) * 0.5 > areaTolerance Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Newell's sum is taken relative to the first vertex. Its length is twice the face area, and
    ''' its direction follows vertex order. For the unit square (0,0), (1,0), (1,1), (0,1) only the
    ''' third edge contributes, 1 times 2, so nz is 2.
    ''' </summary>
    Private Shared Function ClearanceNewellNormal(ByVal points As IList(Of BridgeConeDesignPoint)) As Double()
        Dim nx As Double
        Dim ny As Double
        Dim nz As Double
        Dim origin = points(0)
        For index = 0 To points.Count - 1
            Dim current = points(index)
            Dim following = points((index + 1) Mod points.Count)
            Dim cx = current.X - origin.X
            Dim cy = current.Y - origin.Y
            Dim cz = current.Z - origin.Z
            Dim fx = following.X - origin.X
            Dim fy = following.Y - origin.Y
            Dim fz = following.Z - origin.Z
            nx += (cy - fy) * (cz + fz)
            ny += (cz - fz) * (cx + fx)
            nz += (cx - fx) * (cy + fy)
        Next
        Return New Double() {nx, ny, nz}
    End Function

    Private Shared Function ClearancePlanePoint(
        ByVal coordinate As Coordinate,
        ByVal origin As BridgeConeDesignPoint,
        ByVal normal As Double()) As BridgeConeDesignPoint

        Dim x = coordinate.X + origin.X
        Dim y = coordinate.Y + origin.Y
        ' Solves the plane equation through origin for Z at a relative plan point. With a normal
        ' of (0, -1, 2) this is origin.Z plus half the relative Y, so a relative Y of 2 lifts Z by
        ' 1.
        Dim z = origin.Z - (normal(0) * coordinate.X + normal(1) * coordinate.Y) / normal(2)
        If Not IsFinite(z) Then
            Throw New ClearanceDiagnosticException("Отметка триангулированной грани лестницы недопустима.")
        End If
        Return New BridgeConeDesignPoint(x, y, z)
    End Function

#End Region

End Class
