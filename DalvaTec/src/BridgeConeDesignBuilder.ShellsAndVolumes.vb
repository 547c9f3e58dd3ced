' Turns eight-triangle facet cells into closed B-rep shells, triangulates shells back into
' design-point triangles under a shared budget, and measures cone geometry. CreateFacetShell
' checks that each shell is closed and orients it using the sign of ShellVolume. TriangulateShell
' takes its triangle budget ByRef, so a caller can spread one budget over several shells.
' ReconcileSupportSubtractionQuantities compares the volumes of the B-rep parts cut away by the
' support with volumes computed from grids, then writes the removed and net volumes back onto the
' geometry. It needs SupportSubtractedParts, the core grids and the gross volumes to be filled in
' before it runs.
Imports Topomatic.Cad.Foundation

Partial Public NotInheritable Class BridgeConeDesignBuilder

    ''' <summary>
    ''' Each of the eight triangles becomes its own face. The result must be a closed two-manifold
    ''' solid, or the method throws. A shell whose computed volume is negative is flipped before it
    ''' is returned.
    ''' </summary>
    Private Shared Function CreateFacetShell(
            ByVal cell As BridgeConeTerrainConformingCell,
            ByVal name As String) As Brep.Shell
        ' A cell with anything other than exactly eight triangles is rejected, and so is a cell
        ' that is Nothing or has no triangle list.
        If cell Is Nothing OrElse cell.FaceTriangles Is Nothing OrElse
                cell.FaceTriangles.Count <> 8 Then
            Throw New InvalidOperationException(
                "Точная фасета тела «" & name & "» повреждена.")
        End If
        Dim shell = New Brep.Shell()
        For Each triangle In cell.FaceTriangles
            ' Each triangle's design points are converted in order to Vector3D, so the triangle's
            ' winding carries over to the face.
            Brep.Tools.AddFace(shell, triangle.
                Select(
                    Function(point As BridgeConeDesignPoint) As Vector3D
                        Return New Vector3D(point.X, point.Y, point.Z)
                    End Function).
                ToList())
        Next
        ' Closure is checked edge by edge. An edge with one face marks a hole, and an edge with
        ' three or more faces is non-manifold. A shell with no edges means no faces were built.
        If shell.Edges.Count = 0 OrElse shell.Edges.Cast(Of Brep.Edge)().Any(
                Function(edge As Brep.Edge) As Boolean
                    Return edge.FacesCount <> 2
                End Function) OrElse Not Brep.Tools.IsSolid(shell) Then
            Throw New InvalidOperationException(
                "Точная фасета тела «" & name & "» не образует замкнутое тело.")
        End If
        ' Orientation is decided by the sign of the volume from MassProperties. The shell is
        ' flipped when that volume is negative.
        If ShellVolume(shell) < 0.0R Then Brep.Tools.Flip(shell)
        Return shell
    End Function

    ''' <summary>
    ''' The budget is checked before each face and again against that face's triangle count, so a
    ''' face is added either whole or not at all. For example, a budget of 10 and a first face of 4
    ''' triangles leaves 6, and a next face of 7 throws. Once the budget reaches 0, any further face
    ''' throws, including one on a later call that shares the same budget.
    ''' </summary>
    Private Shared Function TriangulateShell(
            ByVal shell As Brep.Shell,
            ByRef remainingTriangleBudget As Integer) As List(Of List(Of BridgeConeDesignPoint))
        Dim triangles = New List(Of List(Of BridgeConeDesignPoint))()
        For Each face In shell.Faces
            If remainingTriangleBudget <= 0 Then
                Throw PreviewComplexityFailure()
            End If
            Dim vertices = New List(Of Brep.Vertex)()
            Brep.Tools.FaceTriangulation(face, vertices)
            ' FaceTriangulation must return vertices in whole triples. An empty result is treated
            ' as a failure, not as an empty face.
            If vertices.Count = 0 OrElse vertices.Count Mod 3 <> 0 Then
                Throw New InvalidOperationException(
                    "Не удалось триангулировать остаток тела конуса.")
            End If
            Dim triangleCount = vertices.Count \ 3
            If triangleCount > remainingTriangleBudget Then
                Throw PreviewComplexityFailure()
            End If
            For index = 0 To vertices.Count - 1 Step 3
                triangles.Add(New List(Of BridgeConeDesignPoint) From {
                    DesignPoint(vertices(index).Position),
                    DesignPoint(vertices(index + 1).Position),
                    DesignPoint(vertices(index + 2).Position)})
            Next
            remainingTriangleBudget -= triangleCount
        Next
        Return triangles
    End Function

    ''' <summary>
    ''' The exception is returned instead of thrown, so each caller writes Throw and both budget
    ''' checks raise the same message.
    ''' </summary>
    Private Shared Function PreviewComplexityFailure() As InvalidOperationException
        Return New InvalidOperationException(
            "Остатки тел конуса слишком сложны для предпросмотра.")
    End Function

    Private Shared Function DesignPoint(
            ByVal point As Vector3D) As BridgeConeDesignPoint
        Return New BridgeConeDesignPoint(point.X, point.Y, point.Z)
    End Function

    ''' <summary>
    ''' Collects every point from every grid, facet, stair solid, wedge and rail the geometry holds,
    ''' and takes the minimum and maximum on each axis. Null grids, rows, facets and triangles are
    ''' skipped by the helpers.
    ''' </summary>
    Private Shared Function CalculateWholeConeBounds(
            ByVal geometry As BridgeConeDesignGeometryResult) As BoundingBox3D
        Dim points = New List(Of BridgeConeDesignPoint)()
        AddGridPoints(points, geometry.DesignGrid)
        AddGridPoints(points, geometry.GroundGrid)
        AddGridPoints(points, geometry.CoreDesignGrid)
        AddGridPoints(points, geometry.CoreGroundGrid)
        If geometry.RoadTransition IsNot Nothing Then
            AddGridPoints(points, geometry.RoadTransition.DesignGrid)
            AddGridPoints(points, geometry.RoadTransition.GroundGrid)
            points.AddRange(geometry.RoadTransition.ActiveLeftGuide)
            points.AddRange(geometry.RoadTransition.ActiveRightGuide)
            points.AddRange(geometry.RoadTransition.EffectiveTargetSection)
            points.AddRange(geometry.RoadTransition.OuterBoundary)
        End If
        AddGridPoints(points, geometry.FinishedSurfaceGrid)
        AddGridPoints(points, geometry.ToeTopGrid)
        AddGridPoints(points, geometry.ToeBottomGrid)
        AddGridPoints(points, geometry.RiprapTopGrid)
        AddGridPoints(points, geometry.RiprapBottomGrid)
        AddFacetPoints(points, geometry.ToeFacets)
        AddFacetPoints(points, geometry.RiprapFacets)
        For Each toeSide In geometry.ToeSideGeometries
            AddGridPoints(points, toeSide.ToeTopGrid)
            AddGridPoints(points, toeSide.ToeBottomGrid)
            AddGridPoints(points, toeSide.RiprapTopGrid)
            AddGridPoints(points, toeSide.RiprapBottomGrid)
            AddFacetPoints(points, toeSide.ToeFacets)
            AddFacetPoints(points, toeSide.RiprapFacets)
        Next
        If geometry.ProtectionGeometry IsNot Nothing Then
            For Each layer In geometry.ProtectionGeometry.LayerGeometries
                AddGridPoints(points, layer.TopGrid)
                AddGridPoints(points, layer.BottomGrid)
            Next
        End If
        For Each stair In geometry.StairGeometries
            For Each stairComponent In stair.Components
                For Each solid In stairComponent.Solids
                    points.AddRange(solid.Vertices)
                Next
            Next
            For Each wedge In stair.BodyWedges
                points.AddRange(wedge.TopVertices)
                points.AddRange(wedge.BottomVertices)
            Next
            For Each rail In stair.RailSegments
                ' Each rail endpoint is widened on every axis by its diameter divided by √2. For
                ' example, a diameter of 0.1 gives about 0.0707.
                Dim expansion = rail.Diameter / Math.Sqrt(2.0R)
                AddExpandedPoint(points, rail.First, expansion)
                AddExpandedPoint(points, rail.Last, expansion)
            Next
        Next
        ' With no points at all, the min and max calls would have nothing to work on, so the
        ' method throws a clear error first.
        If points.Count = 0 Then
            Throw New InvalidOperationException("Границы конуса отсутствуют.")
        End If
        Return New BoundingBox3D(
            New Vector3D(points.Min(Function(point) point.X),
                         points.Min(Function(point) point.Y),
                         points.Min(Function(point) point.Z)),
            New Vector3D(points.Max(Function(point) point.X),
                         points.Max(Function(point) point.Y),
                         points.Max(Function(point) point.Z)))
    End Function

    ''' <summary>
    ''' Null grids and null rows are ignored, so grids that are absent for a given cone do not break
    ''' the bounds calculation.
    ''' </summary>
    Private Shared Sub AddGridPoints(
            ByVal target As List(Of BridgeConeDesignPoint),
            ByVal grid As IEnumerable(Of List(Of BridgeConeDesignPoint)))
        If grid Is Nothing Then Return
        For Each row In grid
            If row IsNot Nothing Then target.AddRange(row)
        Next
    End Sub

    ''' <summary>
    ''' A null facet, a null triangle list or a null triangle is skipped rather than rejected.
    ''' CreateFacetShell is the method that enforces facet integrity.
    ''' </summary>
    Private Shared Sub AddFacetPoints(
            ByVal target As List(Of BridgeConeDesignPoint),
            ByVal facets As IEnumerable(Of BridgeConeTerrainConformingCell))
        If facets Is Nothing Then Return
        For Each facet In facets
            If facet Is Nothing OrElse facet.FaceTriangles Is Nothing Then Continue For
            For Each triangle In facet.FaceTriangles
                If triangle IsNot Nothing Then target.AddRange(triangle)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Adds the two opposite corners of a cube whose half-side is radius. Only the min and max are
    ''' used later, so these two corners are enough.
    ''' </summary>
    Private Shared Sub AddExpandedPoint(
            ByVal target As List(Of BridgeConeDesignPoint),
            ByVal point As BridgeConeDesignPoint,
            ByVal radius As Double)
        target.Add(New BridgeConeDesignPoint(point.X - radius, point.Y - radius, point.Z - radius))
        target.Add(New BridgeConeDesignPoint(point.X + radius, point.Y + radius, point.Z + radius))
    End Sub

    ''' <summary>
    ''' Splits the subtracted parts by kind and checks each kind's summed GrossVolume against its
    ''' computed volume. It then sums RemovedVolume into the removed totals and sets net as gross
    ''' minus removed. Earthwork net is taken from EarthworkGrossVolume, not from the grid core
    ''' volume used in the check.
    ''' </summary>
    Private Shared Sub ReconcileSupportSubtractionQuantities(
            ByVal geometry As BridgeConeDesignGeometryResult)
        Dim earthworkParts = geometry.SupportSubtractedParts.
            Where(Function(item) item.Kind = BridgeConeSubtractedPartKind.EarthworkCore).
            ToList()
        Dim toeParts = geometry.SupportSubtractedParts.
            Where(Function(item) item.Kind = BridgeConeSubtractedPartKind.ConcreteToe).
            ToList()
        Dim riprapParts = geometry.SupportSubtractedParts.
            Where(Function(item) item.Kind = BridgeConeSubtractedPartKind.Riprap).
            ToList()
        Dim nativeCoreVolume =
            CalculateVerticalGridVolume(geometry.CoreDesignGrid, geometry.CoreGroundGrid)
        ' When a road transition or a standard side extension is present and the core volume is
        ' within OmittedCoreVolumeThreshold, the core counts as zero. The check then expects no
        ' earthwork parts or parts with zero gross volume.
        If IsOmittedCoreVolume(geometry, nativeCoreVolume) Then
            nativeCoreVolume = 0.0R
        End If
        ValidateGrossVolume(
            earthworkParts.Sum(Function(item) item.GrossVolume),
            nativeCoreVolume,
            "внутреннего земляного тела")
        ValidateGrossVolume(
            toeParts.Sum(Function(item) item.GrossVolume),
            geometry.ConcreteToeVolume,
            "бетонного упора")
        ValidateGrossVolume(
            riprapParts.Sum(Function(item) item.GrossVolume),
            geometry.RiprapVolume,
            "рисбермы")
        geometry.EarthworkRemovedVolume =
            earthworkParts.Sum(Function(item) item.RemovedVolume)
        geometry.ConcreteToeRemovedVolume =
            toeParts.Sum(Function(item) item.RemovedVolume)
        geometry.RiprapRemovedVolume =
            riprapParts.Sum(Function(item) item.RemovedVolume)
        geometry.EarthworkNetVolume =
            geometry.EarthworkGrossVolume - geometry.EarthworkRemovedVolume
        geometry.ConcreteToeNetVolume =
            geometry.ConcreteToeVolume - geometry.ConcreteToeRemovedVolume
        geometry.RiprapNetVolume =
            geometry.RiprapVolume - geometry.RiprapRemovedVolume
        ' A negative net volume is allowed only within the relative tolerance. For example, gross
        ' 100 and removed 100.0000005 give a net of −5e-7, which is inside the tolerance of 1e-6,
        ' so it passes and is then clamped to zero.
        If geometry.EarthworkNetVolume < -VolumeTolerance(geometry.EarthworkGrossVolume) OrElse
                geometry.ConcreteToeNetVolume < -VolumeTolerance(geometry.ConcreteToeVolume) OrElse
                geometry.RiprapNetVolume < -VolumeTolerance(geometry.RiprapVolume) Then
            Throw New InvalidOperationException(
                "Вычитание опоры дало отрицательный остаточный объём.")
        End If
        ' Clamping removes tiny negative values from rounding, so the stored net volumes are never
        ' below zero.
        geometry.EarthworkNetVolume = Math.Max(0.0R, geometry.EarthworkNetVolume)
        geometry.ConcreteToeNetVolume = Math.Max(0.0R, geometry.ConcreteToeNetVolume)
        geometry.RiprapNetVolume = Math.Max(0.0R, geometry.RiprapNetVolume)
    End Sub

    ''' <summary>
    ''' Two zeros count as a match. Otherwise both volumes must be positive and differ by no more
    ''' than one millionth of the larger one. For example, 50 and 50.00004 differ by 4e-5, which is
    ''' within 5e-5, so they pass, while 50 against 0 throws.
    ''' </summary>
    Private Shared Sub ValidateGrossVolume(
            ByVal nativeVolume As Double,
            ByVal calculatedVolume As Double,
            ByVal caption As String)
        If calculatedVolume = 0.0R AndAlso nativeVolume = 0.0R Then Return
        If nativeVolume <= 0.0R OrElse
                calculatedVolume <= 0.0R OrElse
                Math.Abs(nativeVolume - calculatedVolume) >
                    Math.Max(nativeVolume, calculatedVolume) * 0.000001R Then
            Throw New InvalidOperationException(
                "Объём " & caption & " в BRep не совпадает с расчётным.")
        End If
    End Sub

    ''' <summary>
    ''' The tolerance is one hundred-millionth of the magnitude, so a reference volume of zero
    ''' allows no negative net at all.
    ''' </summary>
    Private Shared Function VolumeTolerance(
            ByVal value As Double) As Double
        Return Math.Abs(value) * 0.00000001R
    End Function

    Private Shared Function IsOmittedCoreVolume(
            ByVal geometry As BridgeConeDesignGeometryResult,
            ByVal coreVolume As Double) As Boolean
        Return (geometry.RoadTransition IsNot Nothing OrElse
                geometry.StandardSideExtension IsNot Nothing) AndAlso
               Math.Abs(coreVolume) <= OmittedCoreVolumeThreshold
    End Function

    ''' <summary>
    ''' Each grid cell is split along its diagonal from (row, arc) to (row+1, arc+1), and the two
    ''' prism volumes are added up in the function's own return variable, which starts at zero. Only
    ''' the Z values of bottom are read. Both grids are assumed to have top's shape, with every row
    ''' as long as top(0). A grid with fewer than two rows or columns gives zero.
    ''' </summary>
    Private Shared Function CalculateVerticalGridVolume(
            ByVal top As List(Of List(Of BridgeConeDesignPoint)),
            ByVal bottom As List(Of List(Of BridgeConeDesignPoint))) As Double
        For row = 0 To top.Count - 2
            For arc = 0 To top(0).Count - 2
                CalculateVerticalGridVolume +=
                    VerticalTriangleVolume(
                        top(row)(arc),
                        top(row + 1)(arc),
                        top(row + 1)(arc + 1),
                        bottom(row)(arc).Z,
                        bottom(row + 1)(arc).Z,
                        bottom(row + 1)(arc + 1).Z)
                CalculateVerticalGridVolume +=
                    VerticalTriangleVolume(
                        top(row)(arc),
                        top(row + 1)(arc + 1),
                        top(row)(arc + 1),
                        bottom(row)(arc).Z,
                        bottom(row + 1)(arc + 1).Z,
                        bottom(row)(arc + 1).Z)
            Next
        Next
    End Function

    ''' <summary>
    ''' Returns the plan area of the triangle in XY times the mean of its three vertical heights.
    ''' The absolute value makes the winding irrelevant, and heights where the bottom is above the
    ''' top reduce the result. For example, legs of 2 and 2 give an area of 2, and heights of 1, 2
    ''' and 3 give a mean of 2, for a volume of 4.
    ''' </summary>
    Private Shared Function VerticalTriangleVolume(
            ByVal first As BridgeConeDesignPoint,
            ByVal second As BridgeConeDesignPoint,
            ByVal third As BridgeConeDesignPoint,
            ByVal firstBottomZ As Double,
            ByVal secondBottomZ As Double,
            ByVal thirdBottomZ As Double) As Double
        Dim area = Math.Abs(
            (second.X - first.X) * (third.Y - first.Y) -
            (second.Y - first.Y) * (third.X - first.X)) * 0.5R
        Return area * ((first.Z - firstBottomZ) +
                       (second.Z - secondBottomZ) +
                       (third.Z - thirdBottomZ)) / 3.0R
    End Function

    ''' <summary>
    ''' MassProperties is given the center of the shell's bounds as its reference point. Only the
    ''' volume is used; the center of mass and the inertia values are discarded.
    ''' </summary>
    Private Shared Function ShellVolume(
            ByVal shell As Brep.Shell) As Double
        Dim volume As Double
        Dim centerOfMass As Vector3D
        Dim inertia As Vector3D
        Dim productsOfInertia As Vector3D
        Brep.Tools.MassProperties(
            shell,
            Brep.Tools.GetBounds(shell).Center,
            volume,
            centerOfMass,
            inertia,
            productsOfInertia)
        Return volume
    End Function

    ''' <summary>
    ''' Goes through every element list, skipping null lists and null items. It returns the trimmed
    ''' IdStructure of the first element whose Name has a supported role and whose IdStructure is
    ''' not blank. It returns String.Empty for a null dictionary and Nothing when no element
    ''' matches. Which element comes first depends on the dictionary's enumeration order.
    ''' </summary>
    Private Shared Function ResolveBridgeId(
            ByVal objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As String
        If objects Is Nothing Then Return String.Empty
        Return objects.Values.
            Where(Function(values) values IsNot Nothing).
            SelectMany(Function(values) values).
            Where(Function(item) item IsNot Nothing AndAlso
                                 SupportDrawingSourceAdapter.IsSupportedRole(item.Name) AndAlso
                                 Not String.IsNullOrWhiteSpace(item.IdStructure)).
            Select(Function(item) item.IdStructure.Trim()).
            FirstOrDefault()
    End Function
End Class
