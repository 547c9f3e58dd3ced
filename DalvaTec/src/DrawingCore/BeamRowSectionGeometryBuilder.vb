' Builds a longitudinal section drawing for one row of beams. Input elements are first filtered to
' model beams that the optional section overrides allow to be cut, and the span/row pairs and axis
' ids are checked for uniqueness across all rows. Each beam of the chosen row then gets its own
' tolerances, derived from its axis length and its distance from the frame origin. Its triangles
' are moved into a slicing space and sliced, and each contour is checked as a valid polygon. The
' parts are sorted, and their points give the row bounds. GetEligibleRows and Create share
' ValidateParticipants, so both reject the same inputs.
Imports System.Globalization

Namespace DrawingCore

	''' <summary>
	''' Создаёт независимую геометрию продольного сечения для одного ряда балок.
	''' </summary>
	Friend NotInheritable Class BeamRowSectionGeometryBuilder
		''' <summary>
		''' Relative rounding factor that CreatePart multiplies by twice the largest origin distance
		''' to get a station tolerance that grows with coordinate magnitude.
		''' </summary>
		Private Const UnitRoundoff As Double = 0.00000005960464477539063R
		''' <summary>
		''' Lower clamp on the station tolerance; any derived tolerance above
		''' MaximumStationTolerance rejects the beam instead of being clamped.
		''' </summary>
		Private Const MinimumStationTolerance As Double = 0.00001R
		Private Const MaximumStationTolerance As Double = 0.001R
		''' <summary>
		''' Lower clamp for the direction tolerance, which is compared with the plan length of the
		''' unit axis and with its projection on the frame X axis.
		''' </summary>
		Private Const MinimumDirectionRatio As Double = 0.000001R

		''' <summary>
		''' Only shared members exist, so the constructor is private and no instance is ever
		''' created.
		''' </summary>
		Private Sub New()
		End Sub

		''' <summary>
		''' Возвращает отсортированный список рядов, по которым можно построить продольные разрезы.
		''' </summary>
		Friend Shared Function GetEligibleRows(
			ByVal elements As IEnumerable(Of SourceElementSnapshot),
			ByVal sectionElements As IEnumerable(Of ProjectionSectionElementOverride)
		) As IReadOnlyList(Of Integer)
			' Validation covers every element, so an invalid or duplicate participant in any row
			' throws instead of being skipped.
			Dim participants As List(Of BeamParticipant) = ValidateParticipants(elements, sectionElements)
			' Row numbers are deduplicated and sorted ascending; with no participants the list is
			' empty.
			Return New ObjectModel.ReadOnlyCollection(Of Integer)(
				participants.Select(Function(item) item.Axis.RowNumber).Distinct().OrderBy(Function(value) value).ToList())
		End Function

		''' <summary>
		''' Строит геометрию продольного сечения участвующих балок выбранного ряда.
		''' </summary>
		Friend Shared Function Create(
			ByVal frame As SourceFrame,
			ByVal elements As IEnumerable(Of SourceElementSnapshot),
			ByVal sectionElements As IEnumerable(Of ProjectionSectionElementOverride),
			ByVal rowNumber As Integer
		) As BeamRowSectionGeometry
			If frame Is Nothing Then
				Throw New ArgumentNullException(NameOf(frame))
			End If

			' Validation runs over all rows before filtering, so a duplicate span/row pair or axis
			' id elsewhere in the model also aborts this row.
			Dim participants As List(Of BeamParticipant) = ValidateParticipants(elements, sectionElements) _
				.Where(Function(item) item.Axis.RowNumber = rowNumber).ToList()
			If participants.Count = 0 Then
				Throw New InvalidOperationException("Ряд балок " + rowNumber.ToString(CultureInfo.InvariantCulture) + " отсутствует в выбранной модели.")
			End If

			' A single factory is shared by all contour validity checks of this row.
			Dim factory As New NetTopologySuite.Geometries.GeometryFactory()
			Dim parts As New List(Of BeamRowSectionPart)()
			For Each participant As BeamParticipant In participants
				parts.Add(CreatePart(frame, participant, factory))
			Next

			' Sorting by start U, then end U, span, axis id and element id gives a deterministic
			' order, even for beams with equal extents.
			parts.Sort(AddressOf CompareParts)
			' The infinite seeds become finite as soon as any contour point is seen.
			Dim minimumU As Double = Double.PositiveInfinity
			Dim maximumU As Double = Double.NegativeInfinity
			Dim minimumV As Double = Double.PositiveInfinity
			Dim maximumV As Double = Double.NegativeInfinity

			For Each part As BeamRowSectionPart In parts
				For Each contourValue As BeamRowSectionContour In part.Contours
					For Each point As ViewPoint2 In contourValue.Points
						minimumU = Math.Min(minimumU, point.U)
						maximumU = Math.Max(maximumU, point.U)
						minimumV = Math.Min(minimumV, point.V)
						maximumV = Math.Max(maximumV, point.V)
					Next point
				Next contourValue
			Next part

			' Catches the case of no points at all. CreatePart already rejects a part with no
			' contours, and CreateContour rejects a contour with fewer than three finite points.
			If Not Finite(minimumU) OrElse
				Not Finite(maximumU) OrElse
				Not Finite(minimumV) OrElse
				Not Finite(maximumV) Then
				Throw New InvalidOperationException("Продольное сечение ряда " + rowNumber.ToString(CultureInfo.InvariantCulture) + " не содержит геометрии.")
			End If

			Return New BeamRowSectionGeometry(
				rowNumber,
				parts,
				New BeamRowSectionBounds(minimumU, maximumU, minimumV, maximumV))
		End Function

		''' <summary>
		''' Selects the elements that take part in the section and enforces the rules both public
		''' methods depend on. Each participant is a model beam with an axis, and no two share a
		''' span/row pair or an axis id.
		''' </summary>
		Private Shared Function ValidateParticipants(
			ByVal elements As IEnumerable(Of SourceElementSnapshot),
			ByVal sectionElements As IEnumerable(Of ProjectionSectionElementOverride)
		) As List(Of BeamParticipant)
			If elements Is Nothing Then
				Throw New ArgumentNullException(NameOf(elements))
			End If

			' A null override collection counts as empty; it is materialized once because it is
			' searched for every element.
			Dim sectionSettings As List(Of ProjectionSectionElementOverride) =
				If(sectionElements, Enumerable.Empty(Of ProjectionSectionElementOverride)()).ToList()
			If sectionSettings.Any(Function(item) item Is Nothing) Then
				Throw New ArgumentException("Коллекция настроек разреза содержит пустой элемент.", NameOf(sectionElements))
			End If

			Dim participants As New List(Of BeamParticipant)()
			For Each elementValue As SourceElementSnapshot In elements
				' A null element is reported as a model problem rather than as a bad argument.
				If elementValue Is Nothing Then
					Throw New InvalidOperationException("Выбранная модель содержит пустой элемент.")
				End If

				' Elements with any other representation are ignored without error.
				If elementValue.Reference.Representation = SourceRepresentation.Model Then
					' If several overrides match the same reference, the first one wins.
					Dim settings As ProjectionSectionElementOverride =
						sectionSettings.FirstOrDefault(Function(candidate) ProjectionSectionElementOverride.FullReferenceEquals(
							candidate.Reference,
							elementValue.Reference))
					' AndAlso binds tighter than OrElse. An element with no override always
					' participates, and one with an override needs all three flags set.
					If settings Is Nothing OrElse settings.VisibleInView AndAlso settings.IncludeInSection AndAlso settings.AllowCut Then
						Dim rawElementId As String = elementValue.Reference.RawElementId
						' The kind check comes after the participation decision. A non-beam model
						' element with no excluding override therefore fails the whole call
						' instead of being skipped.
						If Not String.Equals(elementValue.Reference.LogicalKind, "modelBeam", StringComparison.Ordinal) Then
							Throw ParticipantFailure(rawElementId, "элемент не является балкой modelBeam")
						End If
						If elementValue.BeamAxis Is Nothing Then
							Throw ParticipantFailure(rawElementId, "отсутствуют данные физической оси балки")
						End If
						participants.Add(New BeamParticipant(elementValue, elementValue.BeamAxis))
					End If
				End If
			Next

			Dim spanRowPairs As New Dictionary(Of String, BeamParticipant)(StringComparer.Ordinal)
			Dim axisIds As New Dictionary(Of String, BeamParticipant)(StringComparer.Ordinal)
			For Each participant As BeamParticipant In participants
				' Key such as "3|2" for span 3, row 2, built with invariant culture so the text
				' does not depend on locale.
				Dim spanRowText As String = participant.Axis.SpanNumber.ToString(CultureInfo.InvariantCulture) +
					"|" + participant.Axis.RowNumber.ToString(CultureInfo.InvariantCulture)
				Dim previous As BeamParticipant = Nothing
				If spanRowPairs.TryGetValue(spanRowText, previous) Then
					Throw New InvalidOperationException(
						"Пара пролёт/ряд " + participant.Axis.SpanNumber.ToString(CultureInfo.InvariantCulture) +
						"/" + participant.Axis.RowNumber.ToString(CultureInfo.InvariantCulture) +
						" повторяется у элементов «" + previous.Element.Reference.RawElementId +
						"» и «" + participant.Element.Reference.RawElementId + "».")
				End If
				spanRowPairs.Add(spanRowText, participant)

				' The previous variable is reused; both dictionaries keep the first participant so
				' the message can name both elements.
				If axisIds.TryGetValue(participant.Axis.AxisRawId, previous) Then
					Throw New InvalidOperationException(
						"Идентификатор оси «" + participant.Axis.AxisRawId +
						"» повторяется у элементов «" + previous.Element.Reference.RawElementId +
						"» и «" + participant.Element.Reference.RawElementId + "».")
				End If
				axisIds.Add(participant.Axis.AxisRawId, participant)
			Next

			' Participants keep the input order; sorting happens later on the built parts.
			Return participants
		End Function

		''' <summary>
		''' Turns one beam into a section part. The tolerances are derived first, and then the axis
		''' and the real mesh are checked for agreement. After that the triangles are transformed,
		''' sliced and checked, and the part's U range and axis endpoints are recorded.
		''' </summary>
		Private Shared Function CreatePart(
			ByVal frame As SourceFrame,
			ByVal participant As BeamParticipant,
			ByVal geometryFactory As NetTopologySuite.Geometries.GeometryFactory
		) As BeamRowSectionPart
			Dim elementValue As SourceElementSnapshot = participant.Element
			Dim axis As SourceBeamAxisSnapshot = participant.Axis
			Dim rawElementId As String = elementValue.Reference.RawElementId
			' Vertices are gathered per triangle, so shared corners repeat; an element without
			' triangles fails here.
			Dim vertices As List(Of ModelPoint3) = ElementVertices(elementValue)
			If vertices.Count = 0 Then
				Throw ParticipantFailure(rawElementId, "модель не содержит треугольников")
			End If

			Dim axisDirection As Direction3 = DirectionBetween(axis.PhysicalStart, axis.PhysicalEnd, rawElementId)
			' Starting from 1 keeps the tolerance from shrinking for geometry close to the frame
			' origin. The scale is the largest distance from the origin to the bearing points, the
			' physical points or any vertex.
			Dim referenceScale As Double = 1R
			referenceScale = Math.Max(referenceScale, Distance(frame.Origin, axis.BearingStart, rawElementId))
			referenceScale = Math.Max(referenceScale, Distance(frame.Origin, axis.BearingEnd, rawElementId))
			referenceScale = Math.Max(referenceScale, Distance(frame.Origin, axis.PhysicalStart, rawElementId))
			referenceScale = Math.Max(referenceScale, Distance(frame.Origin, axis.PhysicalEnd, rawElementId))
			For Each vertex As ModelPoint3 In vertices
				referenceScale = Math.Max(referenceScale, Distance(frame.Origin, vertex, rawElementId))
			Next

			' Example: axis length 12 and scale 100 give 1.2e-7 and about 1.19e-5, so the
			' tolerance is about 1.19e-5. The maximum 0.001 is exceeded once the scale passes
			' about 8389 or the axis length passes 100000.
			Dim stationTolerance As Double = Math.Max(
				MinimumStationTolerance,
				Math.Max(
					axisDirection.Length * 0.00000001R,
					UnitRoundoff * 2R * referenceScale))
			If Not Finite(stationTolerance) OrElse stationTolerance > MaximumStationTolerance Then
				Throw ParticipantFailure(rawElementId, "точность координат недостаточна для достоверного сечения")
			End If
			' With the example above, 4 × 1.19e-5 / 12 ≈ 3.97e-6, which beats the 1e-6 floor. It
			' exceeds 1 only when the axis is shorter than four station tolerances.
			Dim directionTolerance As Double = Math.Max(
				MinimumDirectionRatio,
				4R * stationTolerance / axisDirection.Length)
			If Not Finite(directionTolerance) OrElse directionTolerance > 1R Then
				Throw ParticipantFailure(rawElementId, "направление физической оси численно неустойчиво")
			End If

			' Plan length of the unit axis. Near-vertical axes fall below the tolerance and are
			' rejected.
			Dim gradeLength As Double = SafeLength2(axisDirection.X, axisDirection.Y, rawElementId)
			' The absolute value ignores which way the axis runs along frame X. It only rejects
			' axes nearly perpendicular to it.
			Dim gradeDirection As Double = Math.Abs(
				axisDirection.X * frame.XAxis.X +
				axisDirection.Y * frame.XAxis.Y +
				axisDirection.Z * frame.XAxis.Z)
			If Not Finite(gradeDirection) OrElse gradeLength < directionTolerance OrElse gradeDirection < directionTolerance Then
				Throw ParticipantFailure(rawElementId, "ось не задаёт устойчивое продольное направление")
			End If
			Dim supportDirection As Direction2 = DirectionBetweenXY(axis.BearingStart, axis.BearingEnd, rawElementId)
			' Rotating the bearing plan direction by +90° gives the plan normal (−y, x).
			Dim normalX As Double = -supportDirection.Y
			Dim normalY As Double = supportDirection.X
			Dim planeNormalToUpward As Double =
				normalX * frame.YAxis.X +
				normalY * frame.YAxis.Y
			If Not Finite(planeNormalToUpward) Then
				Throw ParticipantFailure(rawElementId, "направление плоскости сечения не является конечным")
			End If
			' The normal is flipped so that it points along the plan part of the frame Y axis; an
			' exact zero keeps the unflipped normal.
			If planeNormalToUpward < 0R Then
				normalX = -normalX
				normalY = -normalY
			End If

			' Every vertex must project onto the physical axis between 0 and its length. For
			' length 12 and tolerance 1.19e-5, the minimum must lie within ±1.19e-5 and the
			' maximum within 12 ± 1.19e-5.
			Dim adaptedMinimumU As Double = Double.PositiveInfinity
			Dim adaptedMaximumU As Double = Double.NegativeInfinity
			For Each vertex As ModelPoint3 In vertices
				Dim vertexStation As Double = Station(vertex, axis.PhysicalStart, axisDirection, rawElementId)
				adaptedMinimumU = Math.Min(adaptedMinimumU, vertexStation)
				adaptedMaximumU = Math.Max(adaptedMaximumU, vertexStation)
			Next
			If Not Finite(adaptedMinimumU) OrElse
				Not Finite(adaptedMaximumU) OrElse
				Math.Abs(adaptedMinimumU) > stationTolerance OrElse
				Math.Abs(adaptedMaximumU - axisDirection.Length) > stationTolerance Then
				Throw ParticipantFailure(rawElementId, "фактическая геометрия не совпадает с физической длиной балки")
			End If

			' Each triangle becomes nine doubles in the layout produced by TransformTriangle.
			Dim sourceTriangles As New List(Of Double())()
			For Each triangle As ModelTriangle In elementValue.Triangles
				sourceTriangles.Add(TransformTriangle(triangle, frame, axis.BearingStart, normalX, normalY, rawElementId))
			Next

			Dim contours As List(Of BridgeSectionContour)
			' The slicer gets the transformed triangles and a zero argument; any exception it
			' throws is rewrapped with the beam id.
			Try
				contours = SupportDrawingGeometry.Slice(sourceTriangles, 0R)
			Catch exception As Exception
				Throw ParticipantFailure(rawElementId, "не удалось построить сечение: " + exception.Message)
			End Try

			If contours.Count = 0 Then
				Throw ParticipantFailure(rawElementId, "сечение не содержит контуров")
			End If

			Dim finishedContours As New List(Of BeamRowSectionContour)()
			Dim minimumU As Double = Double.PositiveInfinity
			Dim maximumU As Double = Double.NegativeInfinity
			' The part's U range comes from its finished contour points and drives CompareParts
			' and the row bounds.
			For Each sourceContour As BridgeSectionContour In contours
				Dim contour As BeamRowSectionContour = CreateContour(sourceContour, geometryFactory, rawElementId)
				finishedContours.Add(contour)
				For Each point As ViewPoint2 In contour.Points
					minimumU = Math.Min(minimumU, point.U)
					maximumU = Math.Max(maximumU, point.U)
				Next point
			Next sourceContour

			' Axis endpoints are stored as frame-local X and Y, in the same view space as the
			' contour points.
			Dim localStart As ModelPoint3 = frame.ToLocal(axis.PhysicalStart)
			Dim localEnd As ModelPoint3 = frame.ToLocal(axis.PhysicalEnd)
			Return New BeamRowSectionPart(
				rawElementId,
				axis.SpanNumber,
				axis.RowNumber,
				axis.AxisRawId,
				finishedContours,
				minimumU,
				maximumU,
				New ViewPoint2(localStart.X, localStart.Y),
				New ViewPoint2(localEnd.X, localEnd.Y))
		End Function

		''' <summary>
		''' Turns one slicer contour into view points. It requires a closed contour of at least
		''' three finite points that forms a valid polygon of positive area.
		''' </summary>
		Private Shared Function CreateContour(
			ByVal source As BridgeSectionContour,
			ByVal geometryFactory As NetTopologySuite.Geometries.GeometryFactory,
			ByVal rawElementId As String
		) As BeamRowSectionContour
			If source Is Nothing OrElse Not source.Closed OrElse source.Points.Count < 3 Then
				Throw ParticipantFailure(rawElementId, "сечение содержит открытый или вырожденный контур")
			End If

			Dim points As New List(Of ViewPoint2)()
			' Each point needs at least two finite values; any further values are ignored.
			For Each point As Double() In source.Points
				If point Is Nothing OrElse
					point.Length < 2 OrElse
					Not Finite(point(0)) OrElse
					Not Finite(point(1)) Then
					Throw ParticipantFailure(rawElementId, "сечение содержит неконечную вершину")
				End If
				points.Add(New ViewPoint2(point(0), point(1)))
			Next

			Dim localPolygon As NetTopologySuite.Geometries.Polygon
			Try
				' Validity and area are computed on coordinates relative to the first point, which
				' keeps their magnitudes small.
				Dim origin As ViewPoint2 = points(0)
				' A VB array bound is the upper index, so this has Count + 1 slots; the last slot
				' closes the ring.
				Dim localPoints(points.Count) As NetTopologySuite.Geometries.Coordinate
				For index As Integer = 0 To points.Count - 1
					localPoints(index) = New NetTopologySuite.Geometries.Coordinate(
						points(index).U - origin.U,
						points(index).V - origin.V)
				Next index
				' The closing coordinate is a copy of the first one rather than the same instance.
				localPoints(localPoints.Length - 1) = New NetTopologySuite.Geometries.Coordinate(localPoints(0))
				localPolygon = geometryFactory.CreatePolygon(geometryFactory.CreateLinearRing(localPoints))
			Catch exception As Exception
				Throw ParticipantFailure(rawElementId, "не удалось проверить контур: " + exception.Message)
			End Try
			' Zero or negative area and self-intersection are rejected. The returned contour keeps
			' the original absolute points, not the shifted ones.
			If localPolygon.IsEmpty OrElse
				Not localPolygon.IsValid OrElse
				Not Finite(localPolygon.Area) OrElse
				localPolygon.Area <= 0R Then
				Throw ParticipantFailure(rawElementId, "сечение содержит недопустимый контур")
			End If

			Return New BeamRowSectionContour(points)
		End Function

		''' <summary>
		''' Maps each vertex to three values: frame-local X, signed plan offset from the bearing
		''' start along the normal, and frame-local Z. Frame-local Y is dropped. Example: bearing
		''' start (0,0) with normal (0,1) puts a vertex at plan (5,2) at offset 2.
		''' </summary>
		Private Shared Function TransformTriangle(
			ByVal triangle As ModelTriangle,
			ByVal frame As SourceFrame,
			ByVal bearingStart As ModelPoint3,
			ByVal normalX As Double,
			ByVal normalY As Double,
			ByVal rawElementId As String
		) As Double()
			Dim values(8) As Double
			Dim points() As ModelPoint3 = {triangle.A, triangle.B, triangle.C}
			For index As Integer = 0 To points.Length - 1
				Dim localPoint As ModelPoint3 = frame.ToLocal(points(index))
				Dim supportU As Double = points(index).X - bearingStart.X
				Dim supportV As Double = points(index).Y - bearingStart.Y
				Dim negativeV As Double = supportU * normalX + supportV * normalY
				If Not Finite(localPoint.X) OrElse
					Not Finite(localPoint.Z) OrElse
					Not Finite(supportU) OrElse
					Not Finite(supportV) OrElse
					Not Finite(negativeV) Then
					Throw ParticipantFailure(rawElementId, "преобразование геометрии дало неконечную координату")
				End If
				values(index * 3) = localPoint.X
				values(index * 3 + 1) = negativeV
				values(index * 3 + 2) = localPoint.Z
			Next index
			Return values
		End Function

		''' <summary>
		''' Every triangle contributes its three corners in A, B, C order, duplicates included.
		''' </summary>
		Private Shared Function ElementVertices(ByVal elementValue As SourceElementSnapshot) As List(Of ModelPoint3)
			Dim vertices As New List(Of ModelPoint3)()
			For Each triangle As ModelTriangle In elementValue.Triangles
				vertices.Add(triangle.A)
				vertices.Add(triangle.B)
				vertices.Add(triangle.C)
			Next
			Return vertices
		End Function

		''' <summary>
		''' Returns the unit vector from first to last together with the original length. Non-finite
		''' input throws inside SafeLength3, and coincident points throw here.
		''' </summary>
		Private Shared Function DirectionBetween(ByVal first As ModelPoint3, ByVal last As ModelPoint3, ByVal rawElementId As String) As Direction3
			Dim dx As Double = last.X - first.X
			Dim dy As Double = last.Y - first.Y
			Dim dz As Double = last.Z - first.Z
			Dim length As Double = SafeLength3(dx, dy, dz, rawElementId)
			If length <= 0R Then
				Throw ParticipantFailure(rawElementId, "физическая ось имеет нулевую длину")
			End If
			Return New Direction3(dx / length, dy / length, dz / length, length)
		End Function

		''' <summary>
		''' Unit direction in plan only, ignoring Z. Dividing by the larger component first keeps
		''' the squares from overflowing. Example: (3,4) scales to (0.75,1), length 1.25, giving
		''' (0.6,0.8).
		''' </summary>
		Private Shared Function DirectionBetweenXY(ByVal first As ModelPoint3, ByVal last As ModelPoint3, ByVal rawElementId As String) As Direction2
			Dim dx As Double = last.X - first.X
			Dim dy As Double = last.Y - first.Y
			If Not Finite(dx) OrElse Not Finite(dy) Then
				Throw ParticipantFailure(rawElementId, "несущая ось имеет неконечное направление в плане")
			End If

			Dim scale As Double = Math.Max(Math.Abs(dx), Math.Abs(dy))
			If scale <= 0R Then
				Throw ParticipantFailure(rawElementId, "несущая ось не имеет направления в плане")
			End If
			Dim normalizedX As Double = dx / scale
			Dim normalizedY As Double = dy / scale
			Dim length As Double = Math.Sqrt(normalizedX * normalizedX + normalizedY * normalizedY)
			If Not Finite(length) OrElse length <= 0R Then
				Throw ParticipantFailure(rawElementId, "несущая ось имеет неустойчивое направление в плане")
			End If
			Return New Direction2(normalizedX / length, normalizedY / length)
		End Function

		Private Shared Function Distance(ByVal first As ModelPoint3, ByVal last As ModelPoint3, ByVal rawElementId As String) As Double
			Return SafeLength3(last.X - first.X, last.Y - first.Y, last.Z - first.Z, rawElementId)
		End Function

		''' <summary>
		''' Signed distance of the point along the unit direction, measured from the origin point.
		''' </summary>
		Private Shared Function Station(
			ByVal point As ModelPoint3,
			ByVal origin As ModelPoint3,
			ByVal direction As Direction3,
			ByVal rawElementId As String
		) As Double
			Dim dx As Double = point.X - origin.X
			Dim dy As Double = point.Y - origin.Y
			Dim dz As Double = point.Z - origin.Z
			Dim value As Double = dx * direction.X + dy * direction.Y + dz * direction.Z
			If Not Finite(dx) OrElse
				Not Finite(dy) OrElse
				Not Finite(dz) OrElse
				Not Finite(value) Then
				Throw ParticipantFailure(rawElementId, "осевая координата вершины не является конечной")
			End If
			Return value
		End Function

		''' <summary>
		''' Plan vector length using the same max-component scaling. Example: (3,4) gives 4 ×
		''' √(0.5625 + 1) = 5. A zero vector returns 0 and leaves the decision to the caller.
		''' </summary>
		Private Shared Function SafeLength2(ByVal x As Double, ByVal y As Double, ByVal rawElementId As String) As Double
			If Not Finite(x) OrElse Not Finite(y) Then
				Throw ParticipantFailure(rawElementId, "вектор содержит неконечную координату")
			End If

			Dim scale As Double = Math.Max(Math.Abs(x), Math.Abs(y))
			If scale = 0R Then
				Return 0R
			End If

			Dim normalizedX As Double = x / scale
			Dim normalizedY As Double = y / scale
			Dim length As Double = scale * Math.Sqrt(normalizedX * normalizedX + normalizedY * normalizedY)
			If Not Finite(length) Then
				Throw ParticipantFailure(rawElementId, "длина вектора не является конечной")
			End If
			Return length
		End Function

		''' <summary>
		''' Three-dimensional version of SafeLength2; a zero vector likewise returns 0 rather than
		''' throwing.
		''' </summary>
		Private Shared Function SafeLength3(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal rawElementId As String) As Double
			If Not Finite(x) OrElse Not Finite(y) OrElse Not Finite(z) Then
				Throw ParticipantFailure(rawElementId, "вектор содержит неконечную координату")
			End If

			Dim scale As Double = Math.Max(Math.Abs(x), Math.Max(Math.Abs(y), Math.Abs(z)))
			If scale = 0R Then
				Return 0R
			End If

			Dim normalizedX As Double = x / scale
			Dim normalizedY As Double = y / scale
			Dim normalizedZ As Double = z / scale
			Dim length As Double = scale * Math.Sqrt(normalizedX * normalizedX + normalizedY * normalizedY + normalizedZ * normalizedZ)
			If Not Finite(length) Then
				Throw ParticipantFailure(rawElementId, "длина вектора не является конечной")
			End If
			Return length
		End Function

		''' <summary>
		''' Orders parts along the section; ordinal string comparison keeps the order independent of
		''' culture.
		''' </summary>
		Private Shared Function CompareParts(ByVal left As BeamRowSectionPart, ByVal right As BeamRowSectionPart) As Integer
			Dim comparison As Integer = left.MinimumU.CompareTo(right.MinimumU)
			If comparison <> 0 Then
				Return comparison
			End If
			comparison = left.MaximumU.CompareTo(right.MaximumU)
			If comparison <> 0 Then
				Return comparison
			End If
			comparison = left.SpanNumber.CompareTo(right.SpanNumber)
			If comparison <> 0 Then
				Return comparison
			End If
			comparison = StringComparer.Ordinal.Compare(left.AxisRawId, right.AxisRawId)
			If comparison <> 0 Then
				Return comparison
			End If
			Return StringComparer.Ordinal.Compare(left.RawElementId, right.RawElementId)
		End Function

		''' <summary>
		''' Only builds the exception; callers throw it so the error carries the beam id.
		''' </summary>
		Private Shared Function ParticipantFailure(ByVal rawElementId As String, ByVal message As String) As InvalidOperationException
			Return New InvalidOperationException("Балка «" + rawElementId + "»: " + message + ".")
		End Function

		''' <summary>
		''' True for any value that is neither NaN nor positive or negative infinity.
		''' </summary>
		Private Shared Function Finite(ByVal value As Double) As Boolean
			Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
		End Function

		''' <summary>
		''' Pairs an element with its beam axis so that validation and part building share one
		''' reference.
		''' </summary>
		Private NotInheritable Class BeamParticipant
			Friend ReadOnly Element As SourceElementSnapshot
			Friend ReadOnly Axis As SourceBeamAxisSnapshot

			Friend Sub New(ByVal elementValue As SourceElementSnapshot, ByVal axisValue As SourceBeamAxisSnapshot)
				Element = elementValue
				Axis = axisValue
			End Sub
		End Class

		''' <summary>
		''' Unit plan vector; DirectionBetweenXY only builds it after normalization.
		''' </summary>
		Private Structure Direction2
			Friend ReadOnly X As Double
			Friend ReadOnly Y As Double

			Friend Sub New(ByVal xValue As Double, ByVal yValue As Double)
				Me.X = xValue
				Me.Y = yValue
			End Sub
		End Structure

		''' <summary>
		''' Компоненты и длина единичного вектора; длина сохраняется для выбора безопасной точности.
		''' </summary>
		Private Structure Direction3
			Friend ReadOnly X As Double
			Friend ReadOnly Y As Double
			Friend ReadOnly Z As Double
			Friend ReadOnly Length As Double

			Friend Sub New(ByVal xValue As Double, ByVal yValue As Double, ByVal zValue As Double, ByVal lengthValue As Double)
				Me.X = xValue
				Me.Y = yValue
				Me.Z = zValue
				Me.Length = lengthValue
			End Sub
		End Structure
	End Class

End Namespace
