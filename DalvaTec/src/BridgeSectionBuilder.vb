' Builds a vertical cross-section of a bridge model into a drawing. Each 3D element in the context
' record is flattened to world triangles, sliced by the section frame, clipped to the section
' half-width and joined into polylines. Project and earth surfaces, beam top plates that the
' bodies lack, and a bridge axis marker are then added. Build drives the whole pass and fills one
' BridgeSectionBuildResult, whose Sources, FailedSourceKeys, Warnings, GeometryEntities and
' EntitySources are tied together by a string source key per origin. The half-width is widened
' once, after all bodies are sliced, so every later step clips against the widened value; the axis
' marker comes last because its height is measured from polylines already drawn. A separate strict
' triangulation path, with an optional BRep topology collector, raises on absent or cyclic
' geometry instead of skipping it and returns triangles together with an edge snapshot.
Imports System.Globalization
Imports DalvaTec.DrawingCore
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.Foundation.Brep
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Sfc
Imports Topomatic.Visualization
Imports Topomatic.Visualization.Geometry
Imports Topomatic.Visualization.Runtime

''' <summary>Строит вертикальное сечение и геометрию элементов, пересекаемых этой плоскостью.</summary>
Friend NotInheritable Class BridgeSectionBuilder
    ''' <summary>
    ''' Passed as the margin argument to ComputeRequiredHalfWidth when the section is widened after
    ''' all bodies have been sliced.
    ''' </summary>
    Private Const SectionMargin As Double = 2
    ''' <summary>
    ''' Distance under which a vertex counts as lying on the section plane in the beam transition
    ''' test; also the slack given to the window prefilter for surface triangles.
    ''' </summary>
    Private Const SectionTolerance As Double = 0.00000001
    ''' <summary>
    ''' Gap handed to BuildContours when it chains clipped segments into polylines.
    ''' </summary>
    Private Const ContourTolerance As Double = 0.00001

    ''' <summary>
    ''' Every member is Shared, so the private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Создает сечение: контуры пересекаемых 3D-элементов, верхние плиты балок, поверхности и ось моста.</summary>
    ''' <param name="definition">Определение линии сечения.</param>
    ''' <param name="targetDrawing">Чертеж, в который будут добавлены линии сечения. Если чертеж не задан, создается новый.</param>
    Friend Shared Function Build(definition As BridgeSectionDefinition, Optional targetDrawing As Topomatic.Dwg.Drawing = Nothing) As BridgeSectionBuildResult
        If definition Is Nothing Then
            Throw New ArgumentNullException(NameOf(definition))
        End If

        ' OwnsDrawing records whether the drawing was created here rather than supplied by the
        ' caller, so the result can tell a temporary drawing from the caller's own.
        Dim result = New BridgeSectionBuildResult With {
            .Definition = definition,
            .Drawing = If(targetDrawing, New Topomatic.Dwg.Drawing()),
            .OwnsDrawing = targetDrawing Is Nothing
        }

        ' Everything after the result exists runs under one handler, so an unexpected exception
        ' disposes the partly filled result before it propagates. Failures of single elements,
        ' surfaces and the axis are caught further in and only become warnings.
        Try
            ' Problems found while the context surfaces were prepared are carried over first. They
            ' therefore lead the warning list, and their keys count as failed before any slicing
            ' starts.
            If Not String.IsNullOrWhiteSpace(definition.Context.SurfaceWarnings) Then result.Warnings.Add(definition.Context.SurfaceWarnings)
            result.FailedSourceKeys.UnionWith(definition.Context.FailedSurfaceKeys)

            Dim bodySlices = New List(Of BodySlice)()
            Dim allSegments = New List(Of BridgeSectionSegment)()
            Dim triangulationFailures As Integer = 0
            Dim triangulationDetails = New List(Of String)()

            ' A context without a record yields no bodies, but the surfaces and the axis are still
            ' processed below.
            Dim items = If(definition.Context.Record Is Nothing, Enumerable.Empty(Of DwgEntity)(), definition.Context.Record.Entities)
            For Each entity In items
                ' Only 3D model elements are sliced; every other entity type in the record is
                ' passed over.
                Dim model = TryCast(entity, DwgModel3DElement)
                If model Is Nothing Then Continue For

                Dim data As StructureElement = Nothing
                BridgeTaggedEntityIndex.TryReadStructureData(entity, data)
                ' The key depends only on the structure data, so an entity without readable data
                ' can get an empty key. Such an entity is still sliced and drawn, but it is not
                ' entered in Sources, not listed in FailedSourceKeys when it fails, and it adds an
                ' identity error.
                Dim sourceKey = BuildSourceKey(entity, data)
                If sourceKey.Length = 0 Then
                    result.IdentityErrors.Add("Не удалось определить устойчивый ключ 3D-элемента " & entity.ObjectID.ToString() & ".")
                End If
                ' Caption falls back from the data description to the element name, then to a
                ' fixed label. GeometryRole is the structure element name when data exists,
                ' otherwise the entity's runtime type name.
                Dim source As BridgeSectionSource = New BridgeSectionSource() With {
                    .Key = sourceKey,
                    .GeometryRole = If(data Is Nothing, entity.[GetType]().Name, data.Name.ToString()),
                    .Entity = entity,
                    .Data = data,
                    .Value = model.Element,
                    .Caption = If(data Is Nothing OrElse String.IsNullOrWhiteSpace(data.Description), If(model.Element Is Nothing, "3D-элемент", model.Element.Name), data.Description)
                }
                ' Sources is keyed by source key, so a later element that produces the same key
                ' replaces this entry.
                If sourceKey.Length > 0 Then result.Sources(sourceKey) = source

                ' Each element is isolated: missing geometry, an empty mesh or a slicing exception
                ' marks only this element as failed, and the loop moves on.
                Try
                    If model.Element Is Nothing Then
                        Throw New InvalidOperationException("3D-элемент не содержит геометрию.")
                    End If

                    ' Triangulate uses the lenient collector, so nested geometry that cannot be
                    ' read is skipped rather than raised. Only an element that yields no triangles
                    ' at all throws, and it is then counted below.
                    Dim triangles = Triangulate(model, definition)
                    If triangles.Count = 0 Then
                        Throw New InvalidOperationException("3D-элемент не содержит треугольники.")
                    End If

                    ' Segments of an element with an empty key carry Nothing as their key instead
                    ' of an empty string.
                    Dim segments = BridgeSectionGeometry.SliceTriangles(triangles, definition.Frame, If(sourceKey.Length = 0, Nothing, sourceKey))
                    For Each segment In segments
                        ' Every segment is stamped with its source's role, so later consumers can
                        ' tell bodies, surfaces and supplemental plates apart segment by segment.
                        segment.GeometryRole = source.GeometryRole
                    Next

                    ' Slices are kept, not drawn yet. Drawing has to wait until the half-width has
                    ' been widened to fit all bodies; otherwise bodies drawn early would be
                    ' clipped to the original width.
                    bodySlices.Add(New BodySlice(segments, source))
                    allSegments.AddRange(segments)
                Catch ex As Exception
                    If sourceKey.Length > 0 Then result.FailedSourceKeys.Add(sourceKey)
                    triangulationFailures += 1
                    ' The counter counts every failure, but only the first three messages are
                    ' kept. For example, five failing elements give one summary warning ending in
                    ' 5, followed by three detail lines.
                    If triangulationDetails.Count < 3 Then triangulationDetails.Add(source.Caption & ": " & ex.Message)
                End Try
            Next

            If triangulationFailures > 0 Then
                result.Warnings.Add("Не удалось построить сетку 3D-элементов: " & triangulationFailures.ToString() & ".")
                result.Warnings.AddRange(triangulationDetails)
            End If
            ' Identity errors are appended after the triangulation warnings. The resulting order
            ' is context surface warnings, the triangulation summary, its details, then identity
            ' errors.
            result.Warnings.AddRange(result.IdentityErrors)

            ' Widening is computed once from all body segments. From here on every clip, the
            ' surface prefilter and the axis endpoints use the widened HalfWidth.
            definition.ExpandHalfWidth(BridgeSectionGeometry.ComputeRequiredHalfWidth(allSegments, definition.HalfWidth, SectionMargin))
            ' One color is shared by the contours of every body.
            Dim bodyColor = New CadColor(System.Drawing.Color.FromArgb(32, 50, 77))
            For Each item In bodySlices
                AddContours(result, item.Segments, item.Source, bodyColor, False)
            Next

            ' Needs the full set of body segments to decide, per beam key, whether the body slice
            ' already covers the plate.
            AddMissingBeamTopPlates(result, allSegments)

            ' Surfaces are sliced after widening, so their triangle prefilter uses the final
            ' half-width. Each surface has a fixed key and caption.
            AddSurface(result, definition.Context.ProjectSurface, "surface:project", "Проектная поверхность", New CadColor(System.Drawing.Color.FromArgb(13, 148, 136)))
            AddSurface(result, definition.Context.EarthSurface, "surface:earth", "Поверхность земли", New CadColor(System.Drawing.Color.FromArgb(22, 163, 74)))
            ' The axis step comes last because its vertical extent is measured from the polylines
            ' added so far. Its failure is downgraded to a warning, like the other optional parts.
            Try
                AddBridgeAxis(result)
            Catch ex As Exception
                result.Warnings.Add("Не удалось построить ось моста на сечении: " & ex.Message)
            End Try

            ' SegmentCount counts drawn polylines, so zero means that no contour survived
            ' clipping.
            If result.SegmentCount = 0 Then result.Warnings.Add("Плоскость не пересекла доступную геометрию в заданной ширине.")
            Return result
        Catch ex As Exception
            ' When the build fails, the partial result is disposed before the exception is
            ' rethrown. If disposal also fails, both exceptions are wrapped together so that
            ' neither is lost.
            Try
                result.Dispose()
            Catch disposeError As Exception
                Throw New AggregateException(
                    "Не удалось построить сечение и очистить временную геометрию. " & ex.Message & " " & disposeError.Message,
                    ex,
                    disposeError)
            End Try
            ' A bare Throw rethrows the original exception with its stack trace.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Slices one surface into contours. A surface that is Nothing is skipped without a warning,
    ''' while a slicing failure becomes a warning prefixed with the caption.
    ''' </summary>
    Private Shared Sub AddSurface(result As BridgeSectionBuildResult, surface As Surface, sourceKey As String, caption As String, color As CadColor)
        If surface Is Nothing Then Return
        ' For surfaces the role equals the key. The source is registered before slicing, so a
        ' surface that fails still has an entry in Sources next to its key in FailedSourceKeys.
        Dim source = New BridgeSectionSource() With {.Key = sourceKey, .GeometryRole = sourceKey, .Value = surface, .Caption = caption}
        result.Sources(sourceKey) = source
        Try
            ' SurfaceTriangles is lazy, so its enumeration, and any exception it throws, happens
            ' inside SliceTriangles and is caught by this Try.
            Dim segments = BridgeSectionGeometry.SliceTriangles(SurfaceTriangles(surface, result.Definition.Frame, result.Definition.HalfWidth), result.Definition.Frame, sourceKey)
            For Each segment In segments
                segment.GeometryRole = source.GeometryRole
            Next
            AddContours(result, segments, source, color, False)
        Catch ex As Exception
            result.FailedSourceKeys.Add(sourceKey)
            result.Warnings.Add(caption & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Преобразует уже нарезанные плоскостью сегменты в полилинии и добавляет их на сечение. Сегменты вне
    ''' ширины сечения отбрасываются.
    ''' </summary>
    Private Shared Sub AddContours(result As BridgeSectionBuildResult, segments As IEnumerable(Of BridgeSectionSegment), source As BridgeSectionSource, color As CadColor, Optional dashed As Boolean = False)
        ' Clipping comes before contour building, so contours are chained only from the parts of
        ' segments inside plus or minus HalfWidth. ClipToWidth returns Nothing for a segment that
        ' lies wholly outside.
        Dim clippedSegments = New List(Of BridgeSectionSegment)()
        For Each item In segments
            Dim clipped = BridgeSectionGeometry.ClipToWidth(item, result.Definition.HalfWidth)
            If clipped IsNot Nothing Then clippedSegments.Add(clipped)
        Next

        ' Each contour becomes exactly one polyline, and its Closed flag is copied from the
        ' contour.
        For Each contour In BridgeSectionGeometry.BuildContours(clippedSegments, ContourTolerance)
            Dim polyline = New DwgPolyline() With {.Closed = contour.Closed, .Color = color}
            ' Dashed contours use a dash of 0.25 followed by a gap of 0.15, where the negative
            ' length marks the gap. The linetype is looked up or created in the drawing's table
            ' under a fixed name.
            If dashed Then
                Try
                    Dim pattern = New LinetypePattern()
                    pattern.Add().DashDotLength = 0.25
                    pattern.Add().DashDotLength = -0.15
                    polyline.Linetype = result.Drawing.Linetypes.FindEqualityOrCreate(pattern, "INFRA_SECTION_HIDDEN", "Скрытая верхняя плита балки")
                Catch ex As Exception
                    ' Отсутствующий тип линии не должен отменять само сечение: линия остается корректной сплошной линией.
                    result.Warnings.Add("Пунктир верхней плиты заменён сплошной линией: " & ex.Message)
                End Try
            End If

            ' Contour points are section coordinates: index 0 is the horizontal offset along the
            ' section and index 1 the height. A bulge of 0 keeps every span straight.
            For Each point In contour.Points
                polyline.Add(New BugleVector2D(New Vector2D(point(0), point(1)), 0))
            Next
            ' Each polyline goes into the drawing, into GeometryEntities for cleanup and for
            ' height measurement, and into EntitySources with its source. SegmentCount rises by
            ' one per polyline.
            result.Drawing.ActiveSpace.Add(polyline)
            result.GeometryEntities.Add(polyline)
            result.EntitySources(polyline) = source
            result.SegmentCount += 1
        Next
    End Sub

    ''' <summary>
    ''' Draws a vertical dashed line with a caption where the bridge axis crosses the section trace.
    ''' Any step that cannot proceed adds a warning and returns without drawing.
    ''' </summary>
    Private Shared Sub AddBridgeAxis(result As BridgeSectionBuildResult)
        Dim axisBridgeData As List(Of StructureElement) = Nothing
        ' Absence of axis data is reported as a warning, not as an error.
        If Not result.Definition.Context.StructureData.TryGetValue(StructureElement.typeObject.axisBridge, axisBridgeData) Then
            result.Warnings.Add("Ось моста не найдена; осевая линия сечения не построена.")
            Return
        End If

        ' Takes the first axis element whose drawing entity is a polyline with at least two
        ' vertices; any further entries are ignored.
        Dim axisBridgePolyline = axisBridgeData.Where(Function(item) item IsNot Nothing).
            Select(Function(item) TryCast(item.DWGEntity, DwgPolyline)).
            FirstOrDefault(Function(item) item IsNot Nothing AndAlso item.Count > 1)
        If axisBridgePolyline Is Nothing Then
            result.Warnings.Add("Ось моста не содержит полилинию; осевая линия сечения не построена.")
            Return
        End If

        Dim axisPolyline = New Polyline3D()
        axisBridgePolyline.GetPolyline(axisPolyline)

        Dim def = result.Definition
        Dim frame = def.Frame
        ' The section trace in plan runs from Origin minus axis times HalfWidth to Origin plus
        ' axis times HalfWidth. For example, origin (100, 50), AxisX 0.6, AxisY 0.8 and half-width
        ' 10 give (94, 42) to (106, 58).
        Dim start = New Vector2D(def.Origin.X - frame.AxisX * def.HalfWidth, def.Origin.Y - frame.AxisY * def.HalfWidth)
        Dim [end] = New Vector2D(def.Origin.X + frame.AxisX * def.HalfWidth, def.Origin.Y + frame.AxisY * def.HalfWidth)
        ' The axis polyline is intersected with the trace in plan; a curved axis may cross it more
        ' than once.
        Dim intersections = axisPolyline.GetIntersections(start, [end])
        If intersections Is Nothing OrElse Not intersections.Any() Then
            result.Warnings.Add("Ось моста не пересекает линию сечения; осевая линия не построена.")
            Return
        End If

        ' The crossing nearest the section origin wins. ProjectPoint then maps it into section
        ' coordinates, and only the horizontal component is used.
        Dim intersection = intersections.OrderBy(Function(point) BridgeSectionGeometry.Distance2D(point.X, point.Y, def.Origin.X, def.Origin.Y)).First()
        Dim sectionPoint = frame.ProjectPoint(intersection.X, intersection.Y, 0)
        Dim minimumY As Double
        Dim maximumY As Double
        ' Heights come only from polylines already drawn (bodies, plates, surfaces). With none of
        ' them present, no axis is drawn.
        If Not TryGetSectionHeightRange(result.GeometryEntities, minimumY, maximumY) Then
            result.Warnings.Add("Не удалось определить высоту геометрии для оси моста.")
            Return
        End If

        ' The marker extends past the geometry by 5% of its height, but never by less than 0.5. A
        ' section 20 units tall gets 1.0; one 4 units tall gets 0.5.
        Dim markMargin = System.Math.Max(0.5, (maximumY - minimumY) * 0.05)
        Dim color = New CadColor(System.Drawing.Color.FromArgb(100, 116, 139))
        Dim axis = New DwgLine() With {
            .StartPoint = New Vector3D(sectionPoint(0), minimumY - markMargin, 0),
            .EndPoint = New Vector3D(sectionPoint(0), maximumY + markMargin, 0),
            .Color = color
        }
        ' Dash 0.5 with gap 0.25. If the linetype cannot be created, the line stays solid and the
        ' build continues.
        Try
            Dim pattern = New LinetypePattern()
            pattern.Add().DashDotLength = 0.5
            pattern.Add().DashDotLength = -0.25
            axis.Linetype = result.Drawing.Linetypes.FindEqualityOrCreate(pattern, "INFRA_SECTION_AXIS", "Ось моста на сечении")
        Catch ex As Exception
            result.Warnings.Add("Ось моста построена сплошной линией: " & ex.Message)
        End Try

        ' The caption runs vertically, rotated a quarter turn, and sits 0.1 to the right of the
        ' axis at its top end.
        Dim caption = New DwgText() With {
            .Content = "Ось моста",
            .Height = 0.125,
            .Position = New Vector3D(sectionPoint(0) + 0.1, maximumY + markMargin, 0),
            .Rotation = System.Math.PI / 2,
            .Color = color
        }

        ' Each flag records one completed step. Rollback then undoes exactly the steps that were
        ' done, in reverse order, so no entity is left registered in only one of the drawing and
        ' GeometryEntities.
        Dim axisAdded As Boolean, captionAdded As Boolean, axisTracked As Boolean, captionTracked As Boolean
        Try
            result.Drawing.ActiveSpace.Add(axis)
            axisAdded = True
            result.Drawing.ActiveSpace.Add(caption)
            captionAdded = True
            result.GeometryEntities.Add(axis)
            axisTracked = True
            result.GeometryEntities.Add(caption)
            captionTracked = True
        Catch
            If captionTracked Then result.GeometryEntities.Remove(caption)
            If axisTracked Then result.GeometryEntities.Remove(axis)
            RemoveAndDisposeGenerated(result.Drawing, caption, captionAdded)
            RemoveAndDisposeGenerated(result.Drawing, axis, axisAdded)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Detaches a generated entity from the active space and only then disposes it. An entity that
    ''' is still attached raises an exception and is not disposed, whether removal failed or the
    ''' entity was never recorded as added.
    ''' </summary>
    Private Shared Sub RemoveAndDisposeGenerated(drawing As Topomatic.Dwg.Drawing, entity As DwgEntity, wasAdded As Boolean)
        If wasAdded AndAlso drawing.ActiveSpace.Entities.Contains(entity) Then
            Try
                drawing.ActiveSpace.Entities.Remove(entity)
            Catch
                ' A failed removal is tolerated as long as the entity is nonetheless gone from the
                ' space.
                If drawing.ActiveSpace.Entities.Contains(entity) Then Throw
            End Try
        End If

        If drawing.ActiveSpace.Entities.Contains(entity) Then
            Throw New InvalidOperationException("Не удалось отделить временный объект сечения от чертежа.")
        End If
        entity.Dispose()
    End Sub

    ''' <summary>
    ''' Reads polyline vertices only, so lines and text in the list do not affect the range, and
    ''' heights that are NaN or infinite are skipped. Returns false when no finite vertex exists;
    ''' both outputs then keep their infinite starting values.
    ''' </summary>
    Private Shared Function TryGetSectionHeightRange(entities As IEnumerable(Of DwgEntity), ByRef minimumY As Double, ByRef maximumY As Double) As Boolean
        minimumY = Double.PositiveInfinity
        maximumY = Double.NegativeInfinity
        For Each polyline In entities.OfType(Of DwgPolyline)()
            For index = 0 To polyline.Count - 1
                Dim verticalCoordinate = polyline(index).Vertex.Y
                If Not Double.IsNaN(verticalCoordinate) AndAlso Not Double.IsInfinity(verticalCoordinate) Then
                    minimumY = System.Math.Min(minimumY, verticalCoordinate)
                    maximumY = System.Math.Max(maximumY, verticalCoordinate)
                End If
            Next
        Next

        Return Not Double.IsInfinity(minimumY) AndAlso Not Double.IsInfinity(maximumY)
    End Function

    ''' <summary>
    ''' Adds the top plate of each I-beam as a separate contour, sliced from plate triangles
    ''' generated from the beam parameters. A plate is skipped when the beam body was sliced exactly
    ''' at a monolith transition station.
    ''' </summary>
    Private Shared Sub AddMissingBeamTopPlates(result As BridgeSectionBuildResult, bodySegments As IEnumerable(Of BridgeSectionSegment))
        Dim beamData As List(Of StructureElement) = Nothing
        ' Needs both a record and beam axis data; without either there is nothing to supplement.
        If result.Definition.Context.Record Is Nothing OrElse Not result.Definition.Context.StructureData.TryGetValue(StructureElement.typeObject.axisBeam, beamData) Then Return

        For Each item In beamData
            If item Is Nothing Then Continue For
            Dim beam = item.getBeamI()
            Dim axis = TryCast(item.DWGEntity, DwgLine)
            ' Only beams with I-beam parameters and a line axis of positive length are handled.
            If beam Is Nothing OrElse axis Is Nothing OrElse axis.Length <= 0 Then Continue For

            ' The key is built the same way as body keys, from structure data only. A body segment
            ' carrying the same key is treated as this beam's body.
            Dim sourceKey = BuildSourceKey(axis, item)
            If sourceKey.Length = 0 Then Continue For
            Try
                ' If this beam's body was sliced and the plane sits exactly at a transition
                ' station, the plate is skipped. In any other position the plate is added even
                ' when the body was cut.
                Dim hasBodySlice = bodySegments.Any(Function(segment) String.Equals(segment.SourceKey, sourceKey, StringComparison.Ordinal))
                If hasBodySlice AndAlso SectionAtBeamTransition(result.Definition.Frame, axis, beam) Then
                    Continue For
                End If
                ' Plate triangles are built in beam-local coordinates from the beam parameters,
                ' moved into world space along the axis, then sliced like any body.
                Dim segments = BridgeSectionGeometry.SliceTriangles(TransformBeamLocalTriangles(BridgeSectionSupplementalGeometry.BuildMissingTopPlateTriangles(beam.lenght, beam.startLenghtMonolith, beam.endLenghtMonolith, beam.widthTopPlateLeft, beam.widthTopPlateRight, beam.height, beam.heightTopPlate), axis, beam), result.Definition.Frame, sourceKey)
                For Each segment In segments
                    segment.GeometryRole = "MissingTopPlate"
                Next
                ' A beam whose plate the plane misses contributes nothing and registers no source.
                If segments.Count = 0 Then Continue For

                Dim source = New BridgeSectionSource() With {
                    .Key = sourceKey,
                    .GeometryRole = "MissingTopPlate",
                    .Entity = axis,
                    .Data = item,
                    .Value = beam,
                    .Caption = "Плита омоноличивания верха балки"
                }
                ' This replaces any Sources entry stored under the same key by the beam body. The
                ' body's polylines keep their own source in EntitySources.
                result.Sources(sourceKey) = source
                AddContours(result, segments, source, New CadColor(System.Drawing.Color.FromArgb(176, 102, 98)), False)
            Catch ex As Exception
                ' A failing beam is recorded, and the loop continues with the next beam.
                result.FailedSourceKeys.Add(sourceKey)
                result.Warnings.Add("Не удалось построить верхнюю плиту балки: " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Tells whether the section plane coincides with the plate's cross-section at a monolith
    ''' transition station, using the same extended axis as TransformBeamLocalTriangles.
    ''' </summary>
    Private Shared Function SectionAtBeamTransition(frame As BridgeSectionFrame, axis As DwgLine, beam As BeamI) As Boolean
        Dim start = axis.StartPoint
        Dim [end] = axis.EndPoint
        MathFunction.FuncExtendPos(start, [end], beam.a, beam.b, 3)
        Dim direction = [end] - start
        If direction.Length <= 0 Then Return False
        direction.Normalize()

        Dim stationDistances = New List(Of Double)()
        ' Stations are taken only strictly inside the beam. Length 30 with a start monolith of 1.5
        ' and an end monolith of 2 gives stations at 1.5 and 28; a monolith of 0 or of the full
        ' length adds none.
        If beam.startLenghtMonolith > 0 AndAlso beam.startLenghtMonolith < beam.lenght Then stationDistances.Add(beam.startLenghtMonolith)
        If beam.endLenghtMonolith > 0 AndAlso beam.endLenghtMonolith < beam.lenght Then stationDistances.Add(beam.lenght - beam.endLenghtMonolith)
        Return stationDistances.Any(Function(distance)
                                        Dim points = New List(Of Double())()
                                        ' Two triangles cover the plate's cross-section rectangle
                                        ' at the station: width from minus left to plus right,
                                        ' height from the beam height up to the beam height plus
                                        ' the plate thickness.
                                        points.Add(New Double() {distance, -beam.widthTopPlateLeft, beam.height, distance, beam.widthTopPlateRight, beam.height, distance, beam.widthTopPlateRight, beam.height + beam.heightTopPlate})
                                        points.Add(New Double() {distance, -beam.widthTopPlateLeft, beam.height, distance, beam.widthTopPlateRight, beam.height + beam.heightTopPlate, distance, -beam.widthTopPlateLeft, beam.height + beam.heightTopPlate})
                                        Dim worldTriangles = TransformBeamLocalTriangles(points, axis, beam)
                                        ' True only when all six vertices lie within
                                        ' SectionTolerance of the plane, so a plane that merely
                                        ' crosses the station at an angle does not count.
                                        Return worldTriangles.All(Function(triangle)
                                                                      For index = 0 To 6 Step 3
                                                                          If Math.Abs(frame.SignedDistance(triangle(index), triangle(index + 1), triangle(index + 2))) > SectionTolerance Then Return False
                                                                      Next
                                                                      Return True
                                                                  End Function)
                                    End Function)
    End Function

    ''' <summary>
    ''' Maps beam-local triangles into world coordinates: x runs along the axis from the extended
    ''' start, y across the beam, z upward.
    ''' </summary>
    Private Shared Function TransformBeamLocalTriangles(triangles As IEnumerable(Of Double()), axis As DwgLine, beam As BeamI) As List(Of Double())
        Dim start = axis.StartPoint
        Dim [end] = axis.EndPoint
        MathFunction.FuncExtendPos(start, [end], beam.a, beam.b, 3)
        Dim direction = [end] - start
        direction.Normalize()
        Dim vertical = Vector3D.UnitZ
        ' A nearly vertical axis (absolute cosine above 0.999) would make the cross product with Z
        ' degenerate, so the Y axis is used as the reference instead.
        If System.Math.Abs(vertical.X * direction.X + vertical.Y * direction.Y + vertical.Z * direction.Z) > 0.999 Then vertical = Vector3D.UnitY
        ' Worked case: for a direction along +X, width = Z cross X = +Y and height = X cross Y =
        ' +Z. Local (x, y, z) then maps to start + (x, y, z), and a negative y lies on the minus Y
        ' side.
        Dim width = Vector3D.Cross(vertical, direction)
        width.Normalize()
        Dim height = Vector3D.Cross(direction, width)
        height.Normalize()
        Dim result = New List(Of Double())()
        For Each triangle In triangles
            Dim transformed = New Double(8) {}
            Dim index = 0
            ' Steps through the three points packed into each nine-value array.
            While index <= 6
                Dim point = start + direction * triangle(index) + width * triangle(index + 1) + height * triangle(index + 2)
                transformed(index) = point.X
                transformed(index + 1) = point.Y
                transformed(index + 2) = point.Z
                index += 3
            End While
            result.Add(transformed)
        Next

        Return result
    End Function

    Private Shared Function Triangulate(model As DwgModel3DElement, definition As BridgeSectionDefinition) As List(Of Double())
        ' The world origin is the section origin in plan at height zero. It only anchors the
        ' single-precision mesh offsets; the output triangles stay in absolute world coordinates.
        Dim triangles = GetWorldTriangles(model, New Vector3D(definition.Origin.X, definition.Origin.Y, 0))
        If triangles.Count = 0 Then Throw New InvalidOperationException("3D-элемент не предоставляет сетку.")
        Return triangles
    End Function

    ''' <summary>
    ''' Раскрывает ссылки <see cref="ImElement"/> и собирает треугольники из
    ''' <see cref="MeshGeometry3D"/>. Все трансформации собираются в координатах мира,
    ''' чтобы вложенные 3D-элементы формировали сечение в том же абсолютном положении.
    ''' </summary>
    Friend Shared Function GetWorldTriangles(model As DwgModel3DElement, worldOrigin As Vector3D) As List(Of Double())
        ' Lenient: nested elements that are Nothing, cyclic or lacking geometry are skipped, so
        ' the returned list can be empty.
        If model Is Nothing Then Throw New ArgumentNullException(NameOf(model))
        If model.Element Is Nothing Then
            Throw New InvalidOperationException("3D-элемент не содержит геометрию.")
        End If
        Dim result = New List(Of Double())()
        ' The walk starts with the model's own matrix and an empty ancestor path, which is used to
        ' detect cycles.
        CollectTriangles(model.Element, model.Matrix, worldOrigin, New List(Of ImElement)(), result)
        Return result
    End Function

    ''' <summary>Строго обходит вложенные элементы и сеточные тела и не пропускает непредоставленную геометрию.</summary>
    Friend Shared Function GetWorldTrianglesStrict(model As DwgModel3DElement, worldOrigin As Vector3D) As List(Of Double())
        If model Is Nothing Then Throw New ArgumentNullException(NameOf(model))
        If model.Element Is Nothing Then
            Throw New InvalidOperationException("3D-элемент не содержит геометрию.")
        End If
        Dim result = New List(Of Double())()
        ' Passing Nothing as the topology collector makes solids use plain triangulation.
        CollectTrianglesStrict(model.Element, model.Matrix, worldOrigin, New List(Of ImElement)(), result, Nothing)
        If result.Count = 0 Then Throw New InvalidOperationException("3D-элемент не предоставляет треугольную сетку.")
        Return result
    End Function

    ''' <summary>Возвращает одну immutable-копию треугольников и возможной топологии.</summary>
    Friend Shared Function GetWorldGeometryStrict(model As DwgModel3DElement, worldOrigin As Vector3D) As WorldModelGeometry
        ' Both seam normalization flags default to False.
        Return GetWorldGeometryStrict(model, worldOrigin, False, False)
    End Function

    Friend Shared Function GetWorldGeometryStrict(model As DwgModel3DElement, worldOrigin As Vector3D, normalizeNativeTriangularFaceSeams As Boolean) As WorldModelGeometry
        Return GetWorldGeometryStrict(model, worldOrigin, normalizeNativeTriangularFaceSeams, False)
    End Function

    Friend Shared Function GetWorldGeometryStrict(model As DwgModel3DElement, worldOrigin As Vector3D, normalizeNativeTriangularFaceSeams As Boolean, normalizeGeneratedSolidFaceSeams As Boolean) As WorldModelGeometry
        If model Is Nothing Then Throw New ArgumentNullException(NameOf(model))
        If model.Element Is Nothing Then
            Throw New InvalidOperationException("3D-элемент не содержит геометрию.")
        End If

        Dim triangles = New List(Of Double())()
        ' The generated-solid mode only takes effect when native normalization is also on.
        Dim topology = New ModelTopologyCollector(normalizeNativeTriangularFaceSeams, normalizeGeneratedSolidFaceSeams)
        CollectTrianglesStrict(model.Element, model.Matrix, worldOrigin, New List(Of ImElement)(), triangles, topology)
        If triangles.Count = 0 Then Throw New InvalidOperationException("3D-элемент не предоставляет треугольную сетку.")

        ' Each packed nine-value array is copied into a model triangle of three points, in the
        ' same order.
        Dim modelTriangles = New List(Of ModelTriangle)(triangles.Count)
        For Each triangle In triangles
            modelTriangles.Add(New ModelTriangle(
                New ModelPoint3(triangle(0), triangle(1), triangle(2)),
                New ModelPoint3(triangle(3), triangle(4), triangle(5)),
                New ModelPoint3(triangle(6), triangle(7), triangle(8))))
        Next
        ' The snapshot is taken only after the whole tree has been walked, so any MarkUnknown
        ' during the walk decides its kind.
        Return New WorldModelGeometry(modelTriangles, topology.CreateSnapshot())
    End Function

    ''' <summary>
    ''' Collects BRep edge topology alongside triangles for the strict path. After the first
    ''' MarkUnknown, collected edges are dropped, later shells are only triangulated, and the
    ''' snapshot reports Unknown with the first failure code.
    ''' </summary>
    Private NotInheritable Class ModelTopologyCollector
        ''' <summary>
        ''' Bit masks tested against BRep edge flags: the bit with value 16 becomes SmoothSeam, the
        ''' bit with value 8 AuthorHidden.
        ''' </summary>
        Private Const SmoothEdgeFlag As Integer = 16
        Private Const HiddenEdgeFlag As Integer = 8
        ''' <summary>
        ''' Caps for the whole collector: total triangles, and total edges counting both boundary
        ''' and interior ones. The edge cap is also reused to cap face points and native sides per
        ''' shell.
        ''' </summary>
        Private Const MaximumTopologyTriangles As Integer = 500000
        Private Const MaximumTopologyEdges As Integer = 1000000
        ''' <summary>
        ''' Two unit normals count as parallel when the absolute value of their dot product is at
        ''' least 1 minus this value.
        ''' </summary>
        Private Const NormalTolerance As Double = 0.0000000001
        ''' <summary>Верхняя граница выявленного отклонения узла BRep от его грани.</summary>
        Private Const RecoveredFacePlaneAbsoluteTolerance As Double = 0.000000001
        ''' <summary>Допустимое увеличение границы с ростом самой грани, чтобы не зависеть от абсолютной шкалы геометрии.</summary>
        Private Const RecoveredFacePlaneRelativeTolerance As Double = 0.0000000001
        ''' <summary>
        ''' edges holds accepted BRep edges; interiorEdges holds triangle sides inside faces plus
        ''' the seams that normalization moved out of edges.
        ''' </summary>
        Private ReadOnly edges As New List(Of ModelTopologyEdge)()
        Private ReadOnly interiorEdges As New List(Of ModelTopologyEdge)()
        Private ReadOnly normalizeNativeTriangularFaceSeams As Boolean
        Private ReadOnly normalizeGeneratedSolidFaceSeams As Boolean
        ''' <summary>
        ''' complete stays True until the first MarkUnknown; hasBrep records that at least one shell
        ''' was accepted.
        ''' </summary>
        Private complete As Boolean = True
        Private hasBrep As Boolean
        Private diagnosticCode As String
        Private topologyTriangleCount As Long
        Private normalizedNativeSeamCount As Integer
        Private recoveredLinearTriangleFaceCount As Integer

        Friend Sub New()
            Me.New(False, False)
        End Sub

        Friend Sub New(normalizeNativeTriangularFaceSeams As Boolean)
            Me.New(normalizeNativeTriangularFaceSeams, False)
        End Sub

        Friend Sub New(normalizeNativeTriangularFaceSeams As Boolean, normalizeGeneratedSolidFaceSeams As Boolean)
            Me.normalizeNativeTriangularFaceSeams = normalizeNativeTriangularFaceSeams
            Me.normalizeGeneratedSolidFaceSeams = normalizeGeneratedSolidFaceSeams
        End Sub

        ''' <summary>
        ''' Metadata is gathered into per-shell lists and merged only on success. A shell that fails
        ''' halfway therefore leaves no partial edges or triangles and is triangulated the plain way
        ''' instead.
        ''' </summary>
        Friend Sub AddShell(shell As Shell, origin As Vector3D, worldMatrix As Matrix, meshOrigin As Vector3D, triangles As IList(Of Double()))
            If Not complete Then
                ' After an earlier failure no topology is kept anyway, so metadata is not even
                ' attempted.
                TriangulateShellAtMeshOrigin(shell, origin, worldMatrix, meshOrigin, triangles)
                Return
            End If

            Dim shellEdges As List(Of ModelTopologyEdge) = Nothing
            Dim shellInteriorEdges As List(Of ModelTopologyEdge) = Nothing
            Dim shellTriangles As List(Of Double()) = Nothing
            Dim shellNormalizedSeamCount As Integer
            Dim shellRecoveredLinearTriangleFaceCount As Integer
            Dim failureCode = TryCollectShellMetadata(shell, origin, worldMatrix, meshOrigin, shellEdges, shellInteriorEdges, shellTriangles, shellNormalizedSeamCount, shellRecoveredLinearTriangleFaceCount)
            If failureCode IsNot Nothing Then
                MarkUnknown(failureCode)
                TriangulateShellAtMeshOrigin(shell, origin, worldMatrix, meshOrigin, triangles)
                Return
            End If

            For Each triangle In shellTriangles
                triangles.Add(triangle)
            Next
            topologyTriangleCount += shellTriangles.Count
            hasBrep = True
            edges.AddRange(shellEdges)
            interiorEdges.AddRange(shellInteriorEdges)
            normalizedNativeSeamCount += shellNormalizedSeamCount
            recoveredLinearTriangleFaceCount += shellRecoveredLinearTriangleFaceCount
        End Sub

        ''' <summary>
        ''' Returns Nothing on success, otherwise a short failure code. The first pass validates
        ''' BRep edges, the second triangulates faces and counts triangle sides, and a final check
        ''' binds every edge to some triangle side.
        ''' </summary>
        Private Function TryCollectShellMetadata(
            shell As Shell,
            origin As Vector3D,
            worldMatrix As Matrix,
            meshOrigin As Vector3D,
            ByRef shellEdges As List(Of ModelTopologyEdge),
            ByRef shellInteriorEdges As List(Of ModelTopologyEdge),
            ByRef shellTriangles As List(Of Double()),
            ByRef shellNormalizedSeamCount As Integer,
            ByRef shellRecoveredLinearTriangleFaceCount As Integer) As String
            Dim nativeSideCount As Integer
            Dim nativeFacePointCount As Integer
            Dim generatedSideCount As Integer
            Dim triangleNormalX As Double
            Dim triangleNormalY As Double
            Dim triangleNormalZ As Double
            shellEdges = New List(Of ModelTopologyEdge)()
            shellInteriorEdges = New List(Of ModelTopologyEdge)()
            shellTriangles = New List(Of Double())()
            shellNormalizedSeamCount = 0
            shellRecoveredLinearTriangleFaceCount = 0
            ' Keys of every BRep edge of this shell; each must later appear among the triangle
            ' sides.
            Dim shellEdgeKeys As New HashSet(Of ShellEdgeKey)()

            Try
                ' Минимальная BRep-топология ребра задаёт его начальную и конечную вершину; кривые
                ' BRep в этой границе не импортируются и не заменяются несовместимым полигоном.
                For Each brepEdge In shell.Edges
                    If brepEdge Is Nothing OrElse brepEdge.Start Is Nothing OrElse brepEdge.End Is Nothing Then
                        Return "brep-edge-invalid"
                    End If
                    If brepEdge.Curve <> EdgeCurveType.Linear Then
                        Return "brep-curved-edge"
                    End If
                    ' The limit counts edges already held from earlier shells plus this shell's
                    ' edges so far.
                    If CLng(edges.Count) + CLng(interiorEdges.Count) + CLng(shellEdges.Count) >= MaximumTopologyEdges Then
                        Return "brep-topology-limit"
                    End If
                    ' Endpoints go through the same quantization as face vertices, so an edge key
                    ' equals the key of the triangle side that runs along it.
                    Dim first = QuantizedShellVertex(brepEdge.Start.Position, meshOrigin, origin, worldMatrix)
                    Dim last = QuantizedShellVertex(brepEdge.End.Position, meshOrigin, origin, worldMatrix)
                    If Not FinitePoint(first) OrElse Not FinitePoint(last) Then
                        Return "brep-edge-invalid"
                    End If
                    ' Two BRep edges joining the same pair of points share one key but stay
                    ' separate entries in shellEdges.
                    shellEdgeKeys.Add(New ShellEdgeKey(first, last))
                    Dim edgeFlags As ModelTopologyEdgeFlags = ModelTopologyEdgeFlags.None
                    If (brepEdge.Flags And SmoothEdgeFlag) <> 0 Then edgeFlags = edgeFlags Or ModelTopologyEdgeFlags.SmoothSeam
                    If (brepEdge.Flags And HiddenEdgeFlag) <> 0 Then edgeFlags = edgeFlags Or ModelTopologyEdgeFlags.AuthorHidden
                    shellEdges.Add(New ModelTopologyEdge(
                        New ModelPoint3(first.X, first.Y, first.Z),
                        New ModelPoint3(last.X, last.Y, last.Z),
                        edgeFlags))
                Next
            Catch
                ' Any exception while edges are read is reported as an invalid edge.
                Return "brep-edge-invalid"
            End Try

            ' triangleEdgeKeys spans all faces of the shell; shellInteriorKeys keeps an interior
            ' side from being added twice; shellNativeSidesByEdge gathers triangle sides for seam
            ' normalization.
            Dim triangleEdgeKeys As New HashSet(Of ShellEdgeKey)()
            Dim shellInteriorKeys As New HashSet(Of ShellEdgeKey)()
            Dim shellNativeSidesByEdge As New Dictionary(Of ShellEdgeKey, List(Of NativeTriangleSide))()
            Try
                For Each face In shell.Faces
                    If face Is Nothing Then Return "brep-face-triangulation-invalid"
                    Dim faceVertices = New List(Of Topomatic.Cad.Foundation.Brep.Vertex)()
                    Dim recoveredLinearTriangle As Boolean = False
                    Dim triangulationFailed As Boolean = False
                    Try
                        Tools.FaceTriangulation(face, faceVertices)
                    Catch
                        triangulationFailed = True
                    End Try
                    ' A face whose triangulation fails, is empty, or has a vertex count not
                    ' divisible by three gets one more chance as a single planar triangle. If that
                    ' also fails, the whole shell fails.
                    If triangulationFailed OrElse faceVertices.Count = 0 OrElse faceVertices.Count Mod 3 <> 0 Then
                        faceVertices.Clear()
                        If Not TryRecoverLinearTriangleFace(face, faceVertices) Then Return "brep-face-triangulation-invalid"
                        recoveredLinearTriangle = True
                    End If

                    Dim faceTriangleCount = CLng(faceVertices.Count \ 3)
                    ' The remaining budget subtracts triangles from earlier shells and this
                    ' shell's faces so far. With 499,990 collected and 4 in this shell, a face of
                    ' 7 triangles exceeds the 6 left.
                    Dim remainingTopologyTriangles = CLng(MaximumTopologyTriangles) - topologyTriangleCount - shellTriangles.Count
                    If remainingTopologyTriangles < 0 OrElse faceTriangleCount > remainingTopologyTriangles Then
                        Return "brep-topology-limit"
                    End If

                    Dim faceEdges As New Dictionary(Of ShellEdgeKey, Integer)()
                    Dim generatedSolidNativeSides As Dictionary(Of ShellEdgeKey, List(Of NativeTriangleSide)) = Nothing
                    ' Generated-solid mode first collects a multi-triangle face's sides locally,
                    ' so that only the face's outer boundary sides reach the shell-wide map.
                    If normalizeNativeTriangularFaceSeams AndAlso normalizeGeneratedSolidFaceSeams AndAlso faceTriangleCount > 1 Then
                        generatedSolidNativeSides = New Dictionary(Of ShellEdgeKey, List(Of NativeTriangleSide))()
                    End If
                    Dim facePoints As List(Of Vector3D) = Nothing
                    Dim facePointKeys As HashSet(Of ShellPointKey) = Nothing
                    ' Face points are gathered for single-triangle faces and for generated-solid
                    ' faces. Seam normalization later uses them to check that a whole face lies on
                    ' one side of a seam.
                    If normalizeNativeTriangularFaceSeams AndAlso
                        (faceTriangleCount = 1 OrElse generatedSolidNativeSides IsNot Nothing) Then
                        facePoints = New List(Of Vector3D)()
                        facePointKeys = New HashSet(Of ShellPointKey)()
                    End If
                    For index = 0 To faceVertices.Count - 3 Step 3
                        Dim first = QuantizedShellVertex(faceVertices(index).Position, meshOrigin, origin, worldMatrix)
                        Dim second = QuantizedShellVertex(faceVertices(index + 1).Position, meshOrigin, origin, worldMatrix)
                        Dim third = QuantizedShellVertex(faceVertices(index + 2).Position, meshOrigin, origin, worldMatrix)
                        If Not FinitePoint(first) OrElse Not FinitePoint(second) OrElse Not FinitePoint(third) Then
                            Return "brep-face-triangulation-invalid"
                        End If

                        ' A recovered triangle must still have a usable normal after quantization,
                        ' so one collapsed by rounding is rejected.
                        If recoveredLinearTriangle AndAlso Not TryUnitNormal(first, second, third, triangleNormalX, triangleNormalY, triangleNormalZ) Then
                            Return "brep-face-triangulation-invalid"
                        End If

                        If facePoints IsNot Nothing Then
                            If Not TryAddNativeFacePoint(facePoints, facePointKeys, nativeFacePointCount, first) OrElse
                                Not TryAddNativeFacePoint(facePoints, facePointKeys, nativeFacePointCount, second) OrElse
                                Not TryAddNativeFacePoint(facePoints, facePointKeys, nativeFacePointCount, third) Then
                                Return "brep-topology-limit"
                            End If
                        End If
                        ' Single-triangle faces add their sides straight to the shell map;
                        ' multi-triangle faces in generated mode add them to the face-local map.
                        If normalizeNativeTriangularFaceSeams AndAlso faceTriangleCount = 1 Then
                            If Not TryAddNativeTriangleSides(shellNativeSidesByEdge, nativeSideCount, first, second, third, facePoints) Then Return "brep-topology-limit"
                        ElseIf generatedSolidNativeSides IsNot Nothing AndAlso
                            Not TryAddNativeTriangleSides(generatedSolidNativeSides, generatedSideCount, first, second, third, facePoints) Then
                            Return "brep-topology-limit"
                        End If
                        ' Each side is counted for this face and recorded shell-wide. Keys ignore
                        ' direction, so opposite windings on the two triangles of a diagonal give
                        ' one key.
                        If Not TryAddFaceSide(triangleEdgeKeys, faceEdges, New ShellEdgeKey(first, second)) OrElse
                            Not TryAddFaceSide(triangleEdgeKeys, faceEdges, New ShellEdgeKey(second, third)) OrElse
                            Not TryAddFaceSide(triangleEdgeKeys, faceEdges, New ShellEdgeKey(third, first)) Then
                            Return "brep-topology-limit"
                        End If
                        shellTriangles.Add(MakeTriangle(first, second, third))
                    Next

                    ' Within the face, a side seen once lies on the face boundary and goes to the
                    ' shell map; a side seen twice is an internal diagonal and stays out of it.
                    If generatedSolidNativeSides IsNot Nothing Then
                        For Each entry In generatedSolidNativeSides
                            If entry.Value.Count = 1 AndAlso Not TryAddNativeTriangleSide(shellNativeSidesByEdge, nativeSideCount, entry.Key, entry.Value(0)) Then
                                Return "brep-topology-limit"
                            End If
                        Next
                    End If

                    ' Within one face a side may be used by at most two triangles. A side used
                    ' twice that is not a BRep edge splits the face internally and becomes an
                    ' interior edge, for example the diagonal of a quad split into two triangles.
                    For Each entry In faceEdges
                        If entry.Value > 2 Then Return "brep-face-triangulation-invalid"
                        If entry.Value = 2 AndAlso Not shellEdgeKeys.Contains(entry.Key) AndAlso Not shellInteriorKeys.Contains(entry.Key) Then
                            If CLng(edges.Count) + CLng(interiorEdges.Count) + CLng(shellEdges.Count) + CLng(shellInteriorEdges.Count) >= MaximumTopologyEdges Then
                                Return "brep-topology-limit"
                            End If
                            shellInteriorKeys.Add(entry.Key)
                            shellInteriorEdges.Add(entry.Key.ToModelEdge())
                        End If
                    Next
                    If recoveredLinearTriangle Then
                        shellRecoveredLinearTriangleFaceCount += 1
                    End If
                Next
            Catch
                Return "brep-face-triangulation-invalid"
            End Try

            ' After quantization every BRep edge must coincide with some triangle side; otherwise
            ' edges and mesh disagree and the shell fails.
            If shellEdgeKeys.Any(Function(key) Not triangleEdgeKeys.Contains(key)) Then
                Return "brep-edge-unbound"
            End If

            ' Normalization runs only once the shell has passed every check, and it only moves
            ' edges between this shell's lists.
            If normalizeNativeTriangularFaceSeams Then
                NormalizeNativeTriangularSeams(
                    shellEdges,
                    shellInteriorEdges,
                    shellInteriorKeys,
                    shellNativeSidesByEdge,
                    shellNormalizedSeamCount)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Accepts a face as one triangle only when it is planar, has one valid loop of exactly
        ''' three linear edges chained end to start by reference, has three distinct finite corners
        ''' within tolerance of the plane, and has a normal parallel to the plane normal.
        ''' </summary>
        Private Shared Function TryRecoverLinearTriangleFace(face As Topomatic.Cad.Foundation.Brep.Face, faceVertices As IList(Of Topomatic.Cad.Foundation.Brep.Vertex)) As Boolean
            Try
                If face.Plane Is Nothing Then Return False
                Dim loops = face.Loops.Cast(Of [Loop])().ToArray()
                If loops.Length <> 1 OrElse Not loops(0).IsValid() Then Return False
                Dim loopEdges = loops(0).Cast(Of LoopEdge)().ToArray()
                If loopEdges.Length <> 3 Then Return False

                For Each loopEdge In loopEdges
                    If loopEdge Is Nothing OrElse loopEdge.Edge Is Nothing OrElse loopEdge.Start Is Nothing OrElse
                        loopEdge.End Is Nothing OrElse loopEdge.Edge.Curve <> EdgeCurveType.Linear Then Return False
                Next
                If Not ReferenceEquals(loopEdges(0).End, loopEdges(1).Start) OrElse
                    Not ReferenceEquals(loopEdges(1).End, loopEdges(2).Start) OrElse
                    Not ReferenceEquals(loopEdges(2).End, loopEdges(0).Start) Then Return False

                ' Corners are taken in loop order, so the triangle's winding follows the loop.
                Dim vertices = {loopEdges(0).Start, loopEdges(0).End, loopEdges(1).End}
                Dim first = vertices(0).Position
                Dim second = vertices(1).Position
                Dim third = vertices(2).Position
                If Not FinitePoint(first) OrElse Not FinitePoint(second) OrElse Not FinitePoint(third) OrElse
                     SamePosition(first, second) OrElse SamePosition(second, third) OrElse SamePosition(third, first) Then Return False

                Dim planePosition = face.Plane.Position
                Dim planeNormal = face.Plane.Oz
                Dim planeNormalX As Double
                Dim planeNormalY As Double
                Dim planeNormalZ As Double
                If Not FinitePoint(planePosition) OrElse Not FinitePoint(planeNormal) OrElse
                    Not TryUnitVector(planeNormal, planeNormalX, planeNormalY, planeNormalZ) Then Return False
                Dim triangleExtent As Double
                If Not TryTriangleExtent(first, second, third, triangleExtent) Then Return False
                ' The tolerance grows with size: a triangle whose longest side is 10 may deviate
                ' 1e-9 + 1e-10 x 10 = 2e-9 from the plane.
                Dim allowedPlaneDistance As Double = RecoveredFacePlaneAbsoluteTolerance + RecoveredFacePlaneRelativeTolerance * triangleExtent
                If Double.IsNaN(allowedPlaneDistance) OrElse Double.IsInfinity(allowedPlaneDistance) OrElse
                    allowedPlaneDistance <= 0 OrElse
                    Not IsPointInPlane(first, planePosition, planeNormalX, planeNormalY, planeNormalZ, allowedPlaneDistance) OrElse
                    Not IsPointInPlane(second, planePosition, planeNormalX, planeNormalY, planeNormalZ, allowedPlaneDistance) OrElse
                    Not IsPointInPlane(third, planePosition, planeNormalX, planeNormalY, planeNormalZ, allowedPlaneDistance) Then Return False

                Dim normalX As Double
                Dim normalY As Double
                Dim normalZ As Double
                If Not TryUnitNormal(first, second, third, normalX, normalY, normalZ) Then Return False
                ' Absolute value, so a triangle wound against the plane normal is still accepted.
                Dim planeAlignment As Double = Math.Abs(normalX * planeNormalX + normalY * planeNormalY + normalZ * planeNormalZ)
                If Double.IsNaN(planeAlignment) OrElse Double.IsInfinity(planeAlignment) OrElse
                    planeAlignment < 1 - NormalTolerance Then Return False

                For Each vertex In vertices
                    faceVertices.Add(vertex)
                Next
                Return True
            Catch
                ' On any exception the list is emptied, so the caller never receives a partial
                ' triangle.
                faceVertices.Clear()
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Exact comparison without tolerance; only bit-equal coordinates count as the same corner.
        ''' </summary>
        Private Shared Function SamePosition(first As Vector3D, second As Vector3D) As Boolean
            Return first.X = second.X AndAlso first.Y = second.Y AndAlso first.Z = second.Z
        End Function

        ''' <summary>
        ''' The extent is the longest side. It fails if any side is zero-length or not finite.
        ''' </summary>
        Private Shared Function TryTriangleExtent(first As Vector3D, second As Vector3D, third As Vector3D, ByRef extent As Double) As Boolean
            Dim firstSide As Double
            Dim secondSide As Double
            Dim thirdSide As Double
            If Not TryStableDistance(first, second, firstSide) OrElse
                Not TryStableDistance(second, third, secondSide) OrElse
                Not TryStableDistance(third, first, thirdSide) Then Return False
            extent = Math.Max(firstSide, Math.Max(secondSide, thirdSide))
            Return extent > 0 AndAlso Not Double.IsNaN(extent) AndAlso Not Double.IsInfinity(extent)
        End Function

        ''' <summary>
        ''' Scales by the largest component before squaring so that huge or tiny deltas neither
        ''' overflow nor vanish. For the delta (3e200, 4e200, 0) the scale is 4e200, the normalized
        ''' vector (0.75, 1, 0) has length 1.25, and the distance is 5e200, whereas squaring
        ''' directly would overflow.
        ''' </summary>
        Private Shared Function TryStableDistance(first As Vector3D, second As Vector3D, ByRef distance As Double) As Boolean
            Dim deltaX As Double = second.X - first.X
            Dim deltaY As Double = second.Y - first.Y
            Dim deltaZ As Double = second.Z - first.Z
            Dim scale As Double = Math.Max(Math.Abs(deltaX), Math.Max(Math.Abs(deltaY), Math.Abs(deltaZ)))
            If scale = 0 OrElse Double.IsNaN(scale) OrElse Double.IsInfinity(scale) Then Return False
            deltaX /= scale
            deltaY /= scale
            deltaZ /= scale
            Dim normalizedLength As Double = Math.Sqrt(deltaX * deltaX + deltaY * deltaY + deltaZ * deltaZ)
            If normalizedLength = 0 OrElse Double.IsNaN(normalizedLength) OrElse Double.IsInfinity(normalizedLength) OrElse
                scale > Double.MaxValue / normalizedLength Then Return False
            distance = scale * normalizedLength
            Return distance > 0 AndAlso Not Double.IsNaN(distance) AndAlso Not Double.IsInfinity(distance)
        End Function

        ''' <summary>
        ''' Same scaling as TryStableDistance, producing unit components; a zero or non-finite
        ''' vector fails.
        ''' </summary>
        Private Shared Function TryUnitVector(value As Vector3D, ByRef unitX As Double, ByRef unitY As Double, ByRef unitZ As Double) As Boolean
            Dim scale As Double = Math.Max(Math.Abs(value.X), Math.Max(Math.Abs(value.Y), Math.Abs(value.Z)))
            If scale = 0 OrElse Double.IsNaN(scale) OrElse Double.IsInfinity(scale) Then Return False
            Dim normalizedX As Double = value.X / scale
            Dim normalizedY As Double = value.Y / scale
            Dim normalizedZ As Double = value.Z / scale
            Dim normalizedLength As Double = Math.Sqrt(normalizedX * normalizedX + normalizedY * normalizedY + normalizedZ * normalizedZ)
            If normalizedLength = 0 OrElse Double.IsNaN(normalizedLength) OrElse Double.IsInfinity(normalizedLength) Then Return False
            unitX = normalizedX / normalizedLength
            unitY = normalizedY / normalizedLength
            unitZ = normalizedZ / normalizedLength
            Return True
        End Function

        ''' <summary>
        ''' The offset and the allowed distance are divided by the same scale before the dot product
        ''' with the unit normal, keeping the comparison in range. A point exactly at the plane
        ''' position is in the plane.
        ''' </summary>
        Private Shared Function IsPointInPlane(point As Vector3D, planePosition As Vector3D, normalX As Double, normalY As Double, normalZ As Double, allowedDistance As Double) As Boolean
            Dim pointDeltaX As Double = point.X - planePosition.X
            Dim pointDeltaY As Double = point.Y - planePosition.Y
            Dim pointDeltaZ As Double = point.Z - planePosition.Z
            Dim scale As Double = Math.Max(Math.Abs(pointDeltaX), Math.Max(Math.Abs(pointDeltaY), Math.Abs(pointDeltaZ)))
            If Double.IsNaN(scale) OrElse Double.IsInfinity(scale) OrElse
                Double.IsNaN(allowedDistance) OrElse Double.IsInfinity(allowedDistance) OrElse
                allowedDistance <= 0 Then Return False
            If scale = 0 Then Return True
            pointDeltaX /= scale
            pointDeltaY /= scale
            pointDeltaZ /= scale
            Dim scaledDistance As Double = pointDeltaX * normalX + pointDeltaY * normalY + pointDeltaZ * normalZ
            Dim scaledAllowedDistance As Double = allowedDistance / scale
            Return Not Double.IsNaN(scaledDistance) AndAlso Not Double.IsInfinity(scaledDistance) AndAlso Math.Abs(scaledDistance) <= scaledAllowedDistance
        End Function

        ''' <summary>
        ''' Records each side of a triangle with its opposite corner, unit normal and face points. A
        ''' degenerate triangle returns True without recording anything, so its sides can never be
        ''' normalized.
        ''' </summary>
        Private Shared Function TryAddNativeTriangleSides(sidesByEdge As IDictionary(Of ShellEdgeKey, List(Of NativeTriangleSide)), ByRef sideCount As Integer, first As Vector3D, second As Vector3D, third As Vector3D, facePoints As IReadOnlyList(Of Vector3D)) As Boolean
            Dim normalX As Double
            Dim normalY As Double
            Dim normalZ As Double
            If Not TryUnitNormal(first, second, third, normalX, normalY, normalZ) Then Return True
            Return TryAddNativeTriangleSide(sidesByEdge, sideCount, New ShellEdgeKey(first, second), New NativeTriangleSide(third, normalX, normalY, normalZ, facePoints)) AndAlso
                TryAddNativeTriangleSide(sidesByEdge, sideCount, New ShellEdgeKey(second, third), New NativeTriangleSide(first, normalX, normalY, normalZ, facePoints)) AndAlso
                TryAddNativeTriangleSide(sidesByEdge, sideCount, New ShellEdgeKey(third, first), New NativeTriangleSide(second, normalX, normalY, normalZ, facePoints))
        End Function

        ''' <summary>
        ''' A duplicate point is accepted without being counted; the shell-wide count caps only new
        ''' points.
        ''' </summary>
        Private Shared Function TryAddNativeFacePoint(points As IList(Of Vector3D), pointKeys As ISet(Of ShellPointKey), ByRef pointCount As Integer, point As Vector3D) As Boolean
            Dim key = New ShellPointKey(point)
            If pointKeys.Contains(key) Then Return True
            If pointCount >= MaximumTopologyEdges Then Return False
            pointKeys.Add(key)
            points.Add(point)
            pointCount += 1
            Return True
        End Function

        ''' <summary>
        ''' Fails once the side count or the number of distinct keys reaches the cap.
        ''' </summary>
        Private Shared Function TryAddNativeTriangleSide(sidesByEdge As IDictionary(Of ShellEdgeKey, List(Of NativeTriangleSide)), ByRef sideCount As Integer, key As ShellEdgeKey, side As NativeTriangleSide) As Boolean
            If sideCount >= MaximumTopologyEdges Then Return False
            Dim sides As List(Of NativeTriangleSide) = Nothing
            If Not sidesByEdge.TryGetValue(key, sides) Then
                If sidesByEdge.Count >= MaximumTopologyEdges Then Return False
                sides = New List(Of NativeTriangleSide)()
                sidesByEdge.Add(key, sides)
            End If
            sides.Add(side)
            sideCount += 1
            Return True
        End Function

        ''' <summary>
        ''' Переводит во внутренние рёбра те рёбра оболочки без флагов, по обе стороны которых
        ''' лежат копланарные треугольники.
        ''' </summary>
        Private Shared Sub NormalizeNativeTriangularSeams(
            shellEdges As List(Of ModelTopologyEdge),
            shellInteriorEdges As List(Of ModelTopologyEdge),
            shellInteriorKeys As ISet(Of ShellEdgeKey),
            sidesByEdge As IDictionary(Of ShellEdgeKey, List(Of NativeTriangleSide)),
            ByRef normalizedCount As Integer)
            ' Any edge with a flag is kept as an author edge, and so is any other edge sharing its
            ' key.
            Dim authorEdgeKeys = New HashSet(Of ShellEdgeKey)(shellEdges.Where(Function(edge) edge.Flags <> ModelTopologyEdgeFlags.None).
                    Select(Function(edge) New ShellEdgeKey(edge.A.X, edge.A.Y, edge.A.Z, edge.B.X, edge.B.Y, edge.B.Z)))
            Dim normalizedKeys = New HashSet(Of ShellEdgeKey)()
            Dim normalizedEdges = New List(Of ModelTopologyEdge)(shellEdges.Count)
            For Each edge In shellEdges
                Dim key = New ShellEdgeKey(edge.A.X, edge.A.Y, edge.A.Z, edge.B.X, edge.B.Y, edge.B.Z)
                ' An unflagged edge stays on the boundary unless it is a coplanar seam; a seam is
                ' dropped from shellEdges and moved to the interior edges.
                If authorEdgeKeys.Contains(key) OrElse Not IsNativeCoplanarSeam(key, sidesByEdge) Then
                    normalizedEdges.Add(edge)
                    Continue For
                End If
                ' normalizedKeys catches duplicate BRep edges with one key, and shellInteriorKeys
                ' skips keys already interior. Each such key is added and counted at most once,
                ' while all of its duplicates leave shellEdges.
                If normalizedKeys.Add(key) AndAlso shellInteriorKeys.Add(key) Then
                    shellInteriorEdges.Add(key.ToModelEdge())
                    normalizedCount += 1
                End If
            Next
            ' The list is rebuilt in place, so the caller's reference sees the result.
            shellEdges.Clear()
            shellEdges.AddRange(normalizedEdges)
        End Sub

        ''' <summary>
        ''' A seam needs exactly two recorded sides, one from each neighbouring face; normals
        ''' parallel within NormalTolerance; the opposite corners strictly on opposite sides of the
        ''' edge; and each face's points on its own side.
        ''' </summary>
        Private Shared Function IsNativeCoplanarSeam(key As ShellEdgeKey, sidesByEdge As IDictionary(Of ShellEdgeKey, List(Of NativeTriangleSide))) As Boolean
            Dim sides As List(Of NativeTriangleSide) = Nothing
            If Not sidesByEdge.TryGetValue(key, sides) OrElse sides.Count <> 2 Then Return False
            Dim normalAlignment As Double = Math.Abs(sides(0).NormalX * sides(1).NormalX +
                sides(0).NormalY * sides(1).NormalY +
                sides(0).NormalZ * sides(1).NormalZ)
            If Double.IsNaN(normalAlignment) OrElse Double.IsInfinity(normalAlignment) OrElse
                normalAlignment < 1 - NormalTolerance Then Return False

            Dim firstSide As Double = SignedSide(key, sides(0).Third, sides(0))
            ' Both corners are measured against the first triangle's normal, so their signs stay
            ' comparable even if the second triangle winds the other way.
            Dim secondSide As Double = SignedSide(key, sides(1).Third, sides(0))
            If firstSide = 0 OrElse secondSide = 0 OrElse
                Double.IsNaN(firstSide) OrElse Double.IsInfinity(firstSide) OrElse
                Double.IsNaN(secondSide) OrElse Double.IsInfinity(secondSide) Then Return False
            ' Worked case: an edge from (0,0,0) to (1,0,0) with normal (0,0,1) gives +1 for corner
            ' (0,1,0) and -1 for corner (0,-1,0), so it qualifies. Two corners both at positive y
            ' would mean overlapping faces and are refused.
            If Not ((firstSide < 0 AndAlso secondSide > 0) OrElse (firstSide > 0 AndAlso secondSide < 0)) Then Return False
            Return AllPointsOnSide(key, sides(0).FacePoints, sides(0), firstSide) AndAlso
                AllPointsOnSide(key, sides(1).FacePoints, sides(0), secondSide)
        End Function

        ''' <summary>
        ''' Points exactly on the edge's line (side 0) are allowed, which includes the edge's own
        ''' endpoints. A Nothing point list fails.
        ''' </summary>
        Private Shared Function AllPointsOnSide(key As ShellEdgeKey, points As IReadOnlyList(Of Vector3D), normal As NativeTriangleSide, referenceSide As Double) As Boolean
            If points Is Nothing Then Return False
            For Each point In points
                Dim pointSide As Double = SignedSide(key, point, normal)
                If Double.IsNaN(pointSide) OrElse Double.IsInfinity(pointSide) OrElse
                    (referenceSide < 0 AndAlso pointSide > 0) OrElse
                    (referenceSide > 0 AndAlso pointSide < 0) Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Returns the cross product of the edge and the offset to the point, dotted with the
        ''' reference normal; its sign tells the side. Inputs are scaled first to keep products in
        ''' range, and degenerate input returns 0.
        ''' </summary>
        Private Shared Function SignedSide(key As ShellEdgeKey, third As Vector3D, normal As NativeTriangleSide) As Double
            Dim edgeX As Double = key.Second.X - key.First.X
            Dim edgeY As Double = key.Second.Y - key.First.Y
            Dim edgeZ As Double = key.Second.Z - key.First.Z
            Dim thirdX As Double = third.X - key.First.X
            Dim thirdY As Double = third.Y - key.First.Y
            Dim thirdZ As Double = third.Z - key.First.Z
            Dim scale As Double = Math.Max(Math.Max(Math.Abs(edgeX), Math.Abs(edgeY)),
                Math.Max(Math.Abs(edgeZ), Math.Max(Math.Abs(thirdX), Math.Max(Math.Abs(thirdY), Math.Abs(thirdZ)))))
            If scale = 0 OrElse Double.IsNaN(scale) OrElse Double.IsInfinity(scale) Then Return 0
            edgeX /= scale
            edgeY /= scale
            edgeZ /= scale
            thirdX /= scale
            thirdY /= scale
            thirdZ /= scale
            Dim sideNormalX As Double = edgeY * thirdZ - edgeZ * thirdY
            Dim sideNormalY As Double = edgeZ * thirdX - edgeX * thirdZ
            Dim sideNormalZ As Double = edgeX * thirdY - edgeY * thirdX
            Return sideNormalX * normal.NormalX + sideNormalY * normal.NormalY + sideNormalZ * normal.NormalZ
        End Function

        ''' <summary>
        ''' Scales twice: the edge vectors before the cross product, and the cross product before
        ''' the square root. This keeps tiny or huge triangles from underflowing or overflowing; a
        ''' collinear triangle fails.
        ''' </summary>
        Private Shared Function TryUnitNormal(first As Vector3D, second As Vector3D, third As Vector3D, ByRef normalX As Double, ByRef normalY As Double, ByRef normalZ As Double) As Boolean
            Dim firstX As Double = second.X - first.X
            Dim firstY As Double = second.Y - first.Y
            Dim firstZ As Double = second.Z - first.Z
            Dim secondX As Double = third.X - first.X
            Dim secondY As Double = third.Y - first.Y
            Dim secondZ As Double = third.Z - first.Z

            Dim scale As Double = Math.Max(Math.Max(Math.Abs(firstX), Math.Abs(firstY)),
                Math.Max(Math.Abs(firstZ), Math.Max(Math.Abs(secondX), Math.Max(Math.Abs(secondY), Math.Abs(secondZ)))))
            If scale = 0 OrElse Double.IsNaN(scale) OrElse Double.IsInfinity(scale) Then
                Return False
            End If
            firstX /= scale
            firstY /= scale
            firstZ /= scale
            secondX /= scale
            secondY /= scale
            secondZ /= scale

            Dim crossX As Double = firstY * secondZ - firstZ * secondY
            Dim crossY As Double = firstZ * secondX - firstX * secondZ
            Dim crossZ As Double = firstX * secondY - firstY * secondX
            Dim normalScale As Double = Math.Max(Math.Abs(crossX), Math.Max(Math.Abs(crossY), Math.Abs(crossZ)))
            If normalScale = 0 OrElse Double.IsNaN(normalScale) OrElse Double.IsInfinity(normalScale) Then
                Return False
            End If
            crossX /= normalScale
            crossY /= normalScale
            crossZ /= normalScale

            Dim normalLength = Math.Sqrt(crossX * crossX + crossY * crossY + crossZ * crossZ)
            If normalLength = 0 OrElse Double.IsNaN(normalLength) OrElse Double.IsInfinity(normalLength) Then Return False
            normalX = crossX / normalLength
            normalY = crossY / normalLength
            normalZ = crossZ / normalLength
            Return True
        End Function

        ''' <summary>
        ''' The shell-wide set is capped. The per-face counter starts at 0 for a new key because
        ''' TryGetValue leaves the count at its default.
        ''' </summary>
        Private Shared Function TryAddFaceSide(triangleEdges As HashSet(Of ShellEdgeKey), faceSides As IDictionary(Of ShellEdgeKey, Integer), key As ShellEdgeKey) As Boolean
            If Not triangleEdges.Contains(key) Then
                If triangleEdges.Count >= MaximumTopologyEdges Then Return False
                triangleEdges.Add(key)
            End If
            Dim count As Integer
            faceSides.TryGetValue(key, count)
            faceSides(key) = count + 1
            Return True
        End Function

        ''' <summary>
        ''' The offset from meshOrigin is rounded to single precision, the same form in which
        ''' TriangulateShellAtMeshOrigin reads its vertices. Equal BRep positions therefore give
        ''' bit-identical keys before the point is moved into world space.
        ''' </summary>
        Private Shared Function QuantizedShellVertex(vertex As Vector3D, meshOrigin As Vector3D, origin As Vector3D, worldMatrix As Matrix) As Vector3D
            ' Соседние грани должны получать одинаковую координату общей вершины.
            Dim quantizedOffset = New Vector3F(vertex - meshOrigin)
            Return TransformBrepVertex(meshOrigin + quantizedOffset.Vector, origin, worldMatrix)
        End Function

        ''' <summary>
        ''' The first code is kept. Clearing the edges means a snapshot never mixes topology from
        ''' before and after the failure.
        ''' </summary>
        Friend Sub MarkUnknown(code As String)
            If complete Then diagnosticCode = code
            complete = False
            edges.Clear()
            interiorEdges.Clear()
        End Sub

        ''' <summary>
        ''' Notes example: three normalized seams in generated mode plus two recovered faces give
        ''' "normalized-generated-solid-face-seams:3;recovered-linear-triangle-faces:2". The label
        ''' follows the generated flag alone.
        ''' </summary>
        Friend Function CreateSnapshot() As ModelTopologySnapshot
            If complete AndAlso hasBrep Then
                Dim importNotes As String = Nothing
                If normalizedNativeSeamCount > 0 Then
                    importNotes = If(normalizeGeneratedSolidFaceSeams,
                        "normalized-generated-solid-face-seams:",
                        "normalized-native-coplanar-triangular-seams:") & normalizedNativeSeamCount.ToString(CultureInfo.InvariantCulture)
                End If
                If recoveredLinearTriangleFaceCount > 0 Then
                    Dim recoveredFaceNote As String = "recovered-linear-triangle-faces:" & recoveredLinearTriangleFaceCount.ToString(CultureInfo.InvariantCulture)
                    importNotes = If(String.IsNullOrEmpty(importNotes), recoveredFaceNote, importNotes & ";" & recoveredFaceNote)
                End If
                Return New ModelTopologySnapshot(ModelTopologyKind.CompleteBrep, edges, importNotes, interiorEdges)
            End If
            ' Used when no shell was accepted and no code was recorded.
            If String.IsNullOrWhiteSpace(diagnosticCode) Then diagnosticCode = "topology-unavailable"
            Return New ModelTopologySnapshot(ModelTopologyKind.Unknown, Array.Empty(Of ModelTopologyEdge)(), diagnosticCode, Array.Empty(Of ModelTopologyEdge)())
        End Function

        ''' <summary>
        ''' Orders points by X, then Y, then Z.
        ''' </summary>
        Private Shared Function ComparePoints(first As ShellPointKey, second As ShellPointKey) As Integer
            Dim xOrder As Integer = first.X.CompareTo(second.X)
            If xOrder <> 0 Then Return xOrder
            Dim yOrder As Integer = first.Y.CompareTo(second.Y)
            If yOrder <> 0 Then Return yOrder
            Return first.Z.CompareTo(second.Z)
        End Function

        ''' <summary>
        ''' Negative zero equals zero, so both zeros return the literal positive zero; a key
        ''' therefore never stores a negative zero.
        ''' </summary>
        Private Shared Function NormalizeZero(value As Double) As Double
            If value = 0 Then Return 0
            Return value
        End Function

        Private Shared Function CombineHash(first As Integer, second As Integer) As Integer
            ' The multiplication is done in Long so it cannot overflow, and Mod keeps the
            ' magnitude below Integer.MaxValue so CInt always fits. For example, 10 and 3 give
            ' 3973.
            Return CInt((first * 397L + second) Mod Integer.MaxValue)
        End Function

        ''' <summary>
        ''' One triangle side as seen from its triangle: the opposite corner, the unit normal, and
        ''' the face's point list, which is the same list instance for every triangle of a face.
        ''' </summary>
        Private NotInheritable Class NativeTriangleSide
            Friend Sub New(thirdPoint As Vector3D, sideNormalX As Double, sideNormalY As Double, sideNormalZ As Double, sidePoints As IReadOnlyList(Of Vector3D))
                Me.Third = thirdPoint
                Me.NormalX = sideNormalX
                Me.NormalY = sideNormalY
                Me.NormalZ = sideNormalZ
                Me.FacePoints = sidePoints
            End Sub

            Friend ReadOnly Property Third As Vector3D
            Friend ReadOnly Property NormalX As Double
            Friend ReadOnly Property NormalY As Double
            Friend ReadOnly Property NormalZ As Double
            Friend ReadOnly Property FacePoints As IReadOnlyList(Of Vector3D)
        End Class

        ''' <summary>
        ''' Value key for one quantized point; equality and hash both use exact coordinates after
        ''' zero normalization.
        ''' </summary>
        Private Structure ShellPointKey
            Implements IEquatable(Of ShellPointKey)

            Friend Sub New(pointX As Double, pointY As Double, pointZ As Double)
                Me.X = ModelTopologyCollector.NormalizeZero(pointX)
                Me.Y = ModelTopologyCollector.NormalizeZero(pointY)
                Me.Z = ModelTopologyCollector.NormalizeZero(pointZ)
            End Sub

            Friend Sub New(point As Vector3D)
                Me.New(point.X, point.Y, point.Z)
            End Sub

            Friend ReadOnly X As Double
            Friend ReadOnly Y As Double
            Friend ReadOnly Z As Double

            ''' <summary>Сравнивает координаты точно, без допуска.</summary>
            Public Overloads Function Equals(other As ShellPointKey) As Boolean Implements IEquatable(Of ShellPointKey).Equals
                Return X.Equals(other.X) AndAlso Y.Equals(other.Y) AndAlso Z.Equals(other.Z)
            End Function

            Public Overrides Function Equals(value As Object) As Boolean
                Return TypeOf value Is ShellPointKey AndAlso Equals(DirectCast(value, ShellPointKey))
            End Function

            Public Overrides Function GetHashCode() As Integer
                Return CombineHash(CombineHash(X.GetHashCode(), Y.GetHashCode()), Z.GetHashCode())
            End Function
        End Structure

        ''' <summary>
        ''' Unordered pair of point keys identifying one edge, whatever the direction in which it
        ''' was met.
        ''' </summary>
        Private Structure ShellEdgeKey
            Implements IEquatable(Of ShellEdgeKey)

            ''' <summary>Создаёт ключ напрямую из координат вершин.</summary>
            Friend Sub New(ax As Double, ay As Double, az As Double, bx As Double, by As Double, bz As Double)
                Me.New(New ShellPointKey(ax, ay, az), New ShellPointKey(bx, by, bz))
            End Sub

            Friend Sub New(a As Vector3D, b As Vector3D)
                Me.New(New ShellPointKey(a), New ShellPointKey(b))
            End Sub

            ''' <summary>
            ''' For example, (1,0,0)-(0,5,0) and (0,5,0)-(1,0,0) both store First (0,5,0) and Second
            ''' (1,0,0).
            ''' </summary>
            Private Sub New(a As ShellPointKey, b As ShellPointKey)
                ' Смена порядка вершин в соседней грани не создаёт второе ребро того же самого шва.
                If ComparePoints(a, b) <= 0 Then
                    First = a
                    Second = b
                Else
                    First = b
                    Second = a
                End If
            End Sub

            Friend ReadOnly First As ShellPointKey
            Friend ReadOnly Second As ShellPointKey

            Public Overloads Function Equals(other As ShellEdgeKey) As Boolean Implements IEquatable(Of ShellEdgeKey).Equals
                Return First.Equals(other.First) AndAlso Second.Equals(other.Second)
            End Function

            Public Overrides Function Equals(value As Object) As Boolean
                Return TypeOf value Is ShellEdgeKey AndAlso Equals(DirectCast(value, ShellEdgeKey))
            End Function

            Public Overrides Function GetHashCode() As Integer
                Return CombineHash(First.GetHashCode(), Second.GetHashCode())
            End Function

            ''' <summary>
            ''' Edges rebuilt from keys carry no flags.
            ''' </summary>
            Friend Function ToModelEdge() As ModelTopologyEdge
                Return New ModelTopologyEdge(
                    New ModelPoint3(First.X, First.Y, First.Z),
                    New ModelPoint3(Second.X, Second.Y, Second.Z),
                    ModelTopologyEdgeFlags.None)
            End Function
        End Structure
    End Class

    ''' <summary>
    ''' Holds one body's segments with its source until the half-width is final and contours can be
    ''' drawn.
    ''' </summary>
    Private NotInheritable Class BodySlice
        Friend ReadOnly Segments As List(Of BridgeSectionSegment)
        Friend ReadOnly Source As BridgeSectionSource

        Friend Sub New(sliceSegments As List(Of BridgeSectionSegment), sliceSource As BridgeSectionSource)
            Me.Segments = sliceSegments
            Me.Source = sliceSource
        End Sub
    End Class

    ''' <summary>
    ''' Yields surface triangles lazily, keeping only those that may reach the section window.
    ''' </summary>
    Private Shared Iterator Function SurfaceTriangles(surface As Surface, frame As BridgeSectionFrame, halfWidth As Double) As IEnumerable(Of Double())
        If surface Is Nothing OrElse surface.Triangles Is Nothing OrElse surface.Points Is Nothing Then Return

        Dim triangles As SurfaceTriangleArray = surface.Triangles
        Dim points As SurfacePointArray = surface.Points
        For index = 0 To triangles.Count - 1
            Dim triangle = triangles(index)
            ' Removed triangles and indices outside the point array are skipped rather than
            ' raised.
            If triangle.IsRemoved OrElse triangle.A < 0 OrElse triangle.A >= points.Count OrElse triangle.B < 0 OrElse triangle.B >= points.Count OrElse triangle.C < 0 OrElse triangle.C >= points.Count Then Continue For
            Dim first = points(triangle.A)
            Dim second = points(triangle.B)
            Dim third = points(triangle.C)
            ' A triangle with any removed corner is skipped as well.
            If first.IsRemoved OrElse second.IsRemoved OrElse third.IsRemoved Then Continue For
            Dim candidate = MakeTriangle(first.Vertex, second.Vertex, third.Vertex)
            ' Coarse prefilter with SectionTolerance slack; the exact cut is left to
            ' SliceTriangles.
            If Not BridgeSectionGeometry.TriangleMayIntersectWindow(candidate, frame, halfWidth, SectionTolerance) Then Continue For
            Yield candidate
        Next
    End Function

    ''' <summary>
    ''' Packs three points as x, y, z each, nine values in all.
    ''' </summary>
    Private Shared Function MakeTriangle(first As Vector3D, second As Vector3D, third As Vector3D) As Double()
        Return {first.X, first.Y, first.Z, second.X, second.Y, second.Z, third.X, third.Y, third.Z}
    End Function

    Private Shared Function BuildSourceKey(entity As DwgEntity, data As StructureElement) As String
        Return BridgeSectionSourceIdentity.BuildCanonicalKey(data)
    End Function

    ''' <summary>
    ''' Lenient shell path: derives the mesh origin and triangulates without collecting topology.
    ''' </summary>
    Private Shared Sub TriangulateShell(shell As Shell, origin As Vector3D, accumulatedMatrix As Matrix, worldOrigin As Vector3D, result As IList(Of Double()))
        Dim meshOrigin = ShellMeshOrigin(origin, accumulatedMatrix, worldOrigin)
        TriangulateShellAtMeshOrigin(shell, origin, accumulatedMatrix, meshOrigin, result)
    End Sub

    ''' <summary>Переводит начало мировых координат в локальные координаты сетки.</summary>
    Private Shared Function ShellMeshOrigin(origin As Vector3D, accumulatedMatrix As Matrix, worldOrigin As Vector3D) As Vector3D
        ' The mesh origin is chosen so that TransformBrepVertex maps it back onto worldOrigin.
        ' Single-precision offsets measured from it stay small near the section.
        Dim invertedMatrix = Matrix.Invert(accumulatedMatrix)
        Return Vector3D.Transform(worldOrigin, invertedMatrix) + origin
    End Function

    ''' <summary>Триангулирует BRep и переводит треугольники в координаты мира для сечения.</summary>
    Private Shared Sub TriangulateShellAtMeshOrigin(shell As Shell, origin As Vector3D, accumulatedMatrix As Matrix, meshOrigin As Vector3D, result As IList(Of Double()))
        Dim modelVertices As New List(Of Vector3F)()
        Dim normals As New List(Of Vector3F)()
        Dim vertexIndices As New List(Of Integer)()

        ' Fills single-precision positions relative to meshOrigin and an index list with three
        ' entries per triangle.
        Tools.FaceTriangulation(shell.Faces, meshOrigin, modelVertices, normals, vertexIndices)

        For i As Integer = 0 To vertexIndices.Count - 3 Step 3
            Dim first As Vector3D = ShellVertex(meshOrigin, modelVertices, vertexIndices(i), origin, accumulatedMatrix)
            Dim second As Vector3D = ShellVertex(meshOrigin, modelVertices, vertexIndices(i + 1), origin, accumulatedMatrix)
            Dim third As Vector3D = ShellVertex(meshOrigin, modelVertices, vertexIndices(i + 2), origin, accumulatedMatrix)
            result.Add(MakeTriangle(first, second, third))
        Next
    End Sub

    Private Shared Function ShellVertex(meshOrigin As Vector3D, positions As IList(Of Vector3F), index As Integer, origin As Vector3D, worldMatrix As Matrix) As Vector3D
        ' An index outside the position list raises instead of being skipped.
        If index < 0 OrElse index >= positions.Count Then
            Throw New InvalidOperationException("Некорректный индекс вершины BRep.")
        End If
        Return TransformBrepVertex(meshOrigin + positions(index).Vector, origin, worldMatrix)
    End Function

    ''' <summary>
    ''' Subtracts the body origin, then applies the accumulated matrix.
    ''' </summary>
    Friend Shared Function TransformBrepVertex(vertex As Vector3D, origin As Vector3D, worldMatrix As Matrix) As Vector3D
        Return Vector3D.Transform(vertex - origin, worldMatrix)
    End Function

    Private Shared Sub CollectTriangles(element As ImElement, accumulatedMatrix As Matrix, worldOrigin As Vector3D, path As IList(Of ImElement), result As IList(Of Double()))
        ' Only ancestors on the current path block recursion, so an element shared by siblings is
        ' collected each time it is referenced, while a cycle is silently cut.
        If element Is Nothing OrElse path.Any(Function(item) Object.ReferenceEquals(item, element)) Then Return

        path.Add(element)
        Try
            Dim wrapper = TryCast(element, ImElementWrapper)
            If wrapper IsNot Nothing Then
                ' A wrapper passes its element on with the same matrix.
                CollectTriangles(wrapper.Element, accumulatedMatrix, worldOrigin, path, result)
                Return
            End If

            Dim body = TryCast(element, StaticSolidElement)
            If body IsNot Nothing Then
                Dim shell = body.GetBrep()
                If shell IsNot Nothing Then TriangulateShell(shell, body.Origin, accumulatedMatrix, worldOrigin, result)
                Return
            End If

            ' Обычная сетка 3D-элемента хранит локальные координаты и обязана пройти
            ' через совмещённую матрицу.
            Dim model = element.GetModel()
            If model IsNot Nothing AndAlso model.Meshes IsNot Nothing Then
                For Each mesh In model.Meshes.Values
                    If mesh IsNot Nothing Then
                        ' The mesh matrix is composed before the accumulated one, in the same
                        ' order as reference matrices.
                        AddMeshTriangles(mesh, mesh.Matrix * accumulatedMatrix, result)
                    End If
                Next
            End If

            Dim references = element.GetReferences()
            If references Is Nothing Then Return
            For Each reference In references
                If reference IsNot Nothing Then
                    CollectTriangles(reference.Element, reference.GetMatrix() * accumulatedMatrix, worldOrigin, path, result)
                End If
            Next
        Finally
            ' The path is popped even on an early Return or an exception, so sibling branches see
            ' only their own ancestors.
            path.RemoveAt(path.Count - 1)
        End Try
    End Sub

    Private Shared Sub CollectTrianglesStrict(element As ImElement, accumulatedMatrix As Matrix, worldOrigin As Vector3D, path As IList(Of ImElement), result As IList(Of Double()), topology As ModelTopologyCollector)
        ' Strict walk: a Nothing element or a cycle raises instead of being skipped.
        If element Is Nothing Then Throw New InvalidOperationException("Структура 3D-элемента содержит пустую ссылку.")
        If path.Any(Function(item) Object.ReferenceEquals(item, element)) Then Throw New InvalidOperationException("Структура 3D-элемента содержит циклическую ссылку.")

        path.Add(element)
        Try
            Dim wrapper = TryCast(element, ImElementWrapper)
            If wrapper IsNot Nothing Then
                Dim trianglesBefore = result.Count
                CollectTrianglesStrict(wrapper.Element, accumulatedMatrix, worldOrigin, path, result, topology)
                ' Every wrapper, solid and reference must add at least one triangle, or the walk
                ' raises.
                If result.Count = trianglesBefore Then Throw New InvalidOperationException("Вложенный 3D-элемент не предоставляет треугольную сетку.")
                Return
            End If

            Dim body = TryCast(element, StaticSolidElement)
            If body IsNot Nothing Then
                Dim shell = body.GetBrep()
                If shell Is Nothing Then Throw New InvalidOperationException("Твердое тело не предоставляет BRep.")
                Dim trianglesBefore = result.Count
                Dim meshOrigin = ShellMeshOrigin(body.Origin, accumulatedMatrix, worldOrigin)
                If topology Is Nothing Then
                    TriangulateShellAtMeshOrigin(shell, body.Origin, accumulatedMatrix, meshOrigin, result)
                Else
                    topology.AddShell(shell, body.Origin, accumulatedMatrix, meshOrigin, result)
                End If
                If result.Count = trianglesBefore Then Throw New InvalidOperationException("BRep не содержит треугольных граней.")
                Return
            End If

            ' Обычная сетка 3D-элемента хранит локальные координаты и обязана пройти
            ' через совмещённую матрицу.
            Dim model = element.GetModel()
            If model IsNot Nothing AndAlso model.Meshes IsNot Nothing Then
                For Each mesh In model.Meshes.Values
                    AddMeshTrianglesStrict(mesh, mesh.Matrix * accumulatedMatrix, result)
                    ' Generic meshes have no BRep, so the topology becomes Unknown with
                    ' "generic-mesh" unless an earlier code was already recorded.
                    If topology IsNot Nothing Then topology.MarkUnknown("generic-mesh")
                Next
            End If

            Dim references = element.GetReferences()
            If references Is Nothing Then Return
            For Each reference In references
                If reference Is Nothing OrElse reference.Element Is Nothing Then Throw New InvalidOperationException("Структура 3D-элемента содержит пустую ссылку.")
                Dim trianglesBefore = result.Count
                CollectTrianglesStrict(reference.Element, reference.GetMatrix() * accumulatedMatrix, worldOrigin, path, result, topology)
                If result.Count = trianglesBefore Then Throw New InvalidOperationException("Вложенный 3D-элемент не предоставляет треугольную сетку.")
            Next
        Finally
            path.RemoveAt(path.Count - 1)
        End Try
    End Sub

    ''' <summary>
    ''' Lenient: an absent mesh adds nothing, and triangles with an index at or past the position
    ''' count are skipped.
    ''' </summary>
    Private Shared Sub AddMeshTriangles(mesh As MeshGeometry3D, worldMatrix As Matrix, result As IList(Of Double()))
        If mesh Is Nothing OrElse mesh.Positions Is Nothing OrElse mesh.TriangleIndices Is Nothing Then Return

        For index = 0 To mesh.TriangleIndices.Count - 1
            Dim triangle = mesh.TriangleIndices(index)
            If triangle.A >= mesh.Positions.Count OrElse triangle.B >= mesh.Positions.Count OrElse triangle.C >= mesh.Positions.Count Then Continue For

            Dim first = Vector3D.Transform(mesh.Positions(CInt(triangle.A)).Vector, worldMatrix)
            Dim second = Vector3D.Transform(mesh.Positions(CInt(triangle.B)).Vector, worldMatrix)
            Dim third = Vector3D.Transform(mesh.Positions(CInt(triangle.C)).Vector, worldMatrix)
            result.Add(MakeTriangle(first, second, third))
        Next
    End Sub

    ''' <summary>
    ''' Strict: an absent or empty mesh, a negative or out-of-range index, or a non-finite
    ''' transformed point raises.
    ''' </summary>
    Private Shared Sub AddMeshTrianglesStrict(mesh As MeshGeometry3D, worldMatrix As Matrix, result As IList(Of Double()))
        If mesh Is Nothing OrElse mesh.Positions Is Nothing OrElse mesh.TriangleIndices Is Nothing Then Throw New InvalidOperationException("Сетка 3D-элемента не задана.")
        If mesh.Positions.Count = 0 OrElse mesh.TriangleIndices.Count = 0 Then Throw New InvalidOperationException("Сетка 3D-элемента пуста.")

        For index = 0 To mesh.TriangleIndices.Count - 1
            Dim triangle = mesh.TriangleIndices(index)
            If triangle.A < 0 OrElse triangle.B < 0 OrElse triangle.C < 0 OrElse triangle.A >= mesh.Positions.Count OrElse triangle.B >= mesh.Positions.Count OrElse triangle.C >= mesh.Positions.Count Then Throw New InvalidOperationException("Сетка 3D-элемента содержит некорректный индекс вершины.")
            Dim first = Vector3D.Transform(mesh.Positions(CInt(triangle.A)).Vector, worldMatrix)
            Dim second = Vector3D.Transform(mesh.Positions(CInt(triangle.B)).Vector, worldMatrix)
            Dim third = Vector3D.Transform(mesh.Positions(CInt(triangle.C)).Vector, worldMatrix)
            If Not FinitePoint(first) OrElse Not FinitePoint(second) OrElse Not FinitePoint(third) Then Throw New InvalidOperationException("Сетка 3D-элемента содержит неконечные координаты.")
            result.Add(MakeTriangle(first, second, third))
        Next
    End Sub

    ''' <summary>
    ''' True only when all three coordinates are neither NaN nor infinite.
    ''' </summary>
    Private Shared Function FinitePoint(point As Vector3D) As Boolean
        Return Not Double.IsNaN(point.X) AndAlso Not Double.IsInfinity(point.X) AndAlso Not Double.IsNaN(point.Y) AndAlso Not Double.IsInfinity(point.Y) AndAlso Not Double.IsNaN(point.Z) AndAlso Not Double.IsInfinity(point.Z)
    End Function
End Class
