' Turns transition-slab panel parameters into plan and 3D geometry at either end of a bridge axis
' polyline. Build or BuildAtCurrentFrame first validates the whole parameter set. Then, for each
' enabled panel, BuildPanel takes an end frame from the polyline, or from the alignment when a
' station shift or transverse offset is in play. It resolves two near anchor corners from a
' cabinet-wall tooth edge or from manual values, and fans the profile rows out along a skewed
' direction. Each panel yields top and bottom grids of near/far point pairs, a footprint polygon
' and optional bedding and sleeper grids, and all footprints are then checked pairwise for
' overlap.
Imports NetTopologySuite.Geometries
Imports Topomatic.Alg
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities

Public NotInheritable Class BridgeTransitionSlabGeometry
  ''' <summary>
  ''' Local frame at one end of the axis: the end point, a unit vector pointing away from the
  ''' structure and a unit transverse vector. Transverse is the left normal of the travel direction
  ''' along the axis, so it points the same way at both ends; for an axis running along +X,
  ''' Transverse is (0,1) at both ends while Outward is (-1,0) at Start and (1,0) at Finish.
  ''' </summary>
  Private NotInheritable Class EndFrame
    Private Sub New(axisEnd As Vector2D, outward As Vector2D, transverse As Vector2D)
      Me.AxisEnd = axisEnd
      Me.Outward = outward
      Me.Transverse = transverse
    End Sub

    Friend Shared Function Create(axis As DwgPolyline, endPosition As BridgeTransitionSlabEndPosition,
                                  currentAlignment As Topomatic.Alg.Alignment,
                                  stationDelta As Double, frameTransverseOffset As Double) As EndFrame
      Dim axisEnd As Vector2D
      Dim outward As Vector2D
      ' Without an alignment the direction comes from the end segment of the polyline. The chord
      ' is rotated by twice the arctangent of that segment's Bugle value, negated at the start, so
      ' a zero Bugle keeps the chord direction unchanged.
      If endPosition = BridgeTransitionSlabEndPosition.Start Then
        axisEnd = axis.Item(0).Vertex
        outward = axis.Item(1).Vertex - axisEnd
        outward = Rotate(outward, -2.0R * System.Math.Atan(axis.Item(0).Bugle))
      Else
        axisEnd = axis.Item(axis.Count - 1).Vertex
        outward = axisEnd - axis.Item(axis.Count - 2).Vertex
        outward = Rotate(outward, 2.0R * System.Math.Atan(axis.Item(axis.Count - 2).Bugle))
      End If

      ' With an alignment the end point is re-projected: its station is shifted by stationDelta,
      ' its offset is replaced by frameTransverseOffset rather than kept, and the direction
      ' becomes the alignment tangent at the new station.
      If currentAlignment IsNot Nothing Then
        Dim oldStation As Double
        Dim oldOffset As Double
        If Not currentAlignment.Plan.CompoundLine.PosToStaOffset(axisEnd, oldStation, oldOffset) Then
          Throw New InvalidOperationException("Не удалось определить пикет конца оси сооружения.")
        End If

        oldStation += stationDelta
        Dim frameOrigin As Vector2D
        If Not currentAlignment.Plan.CompoundLine.StaOffsetToPos(oldStation, frameTransverseOffset, frameOrigin) Then
          Throw New InvalidOperationException("Конец оси сооружения после перемещения выходит за пределы трассы.")
        End If
        axisEnd = frameOrigin

        Dim angle = BridgeRotationGeometry.GetTangentAngle(currentAlignment, oldStation)
        outward = New Vector2D(System.Math.Cos(angle), System.Math.Sin(angle))
      End If

      ' Only the polyline path can reach here with a zero vector, when the end segment's two
      ' vertices coincide; the direction built from the tangent angle already has unit length.
      If outward.Length <= BridgeTransitionSlabGeometry.Tolerance Then
        Throw New InvalidOperationException("Концевой участок оси мостового сооружения имеет нулевую длину.")
      End If
      outward.Normalize()
      ' Transverse is taken before the start flip so it stays the left normal of the travel
      ' direction at both ends.
      Dim transverse As New Vector2D(-outward.Y, outward.X)
      If endPosition = BridgeTransitionSlabEndPosition.Start Then outward = -outward

      Return New EndFrame(axisEnd, outward, transverse)
    End Function

    ''' <summary>
    ''' Counterclockwise rotation of a plan vector by angle radians.
    ''' </summary>
    Private Shared Function Rotate(value As Vector2D, angle As Double) As Vector2D
      Dim sinA = Math.Sin(angle)
      Dim cosA = Math.Cos(angle)
      Return New Vector2D(value.X * cosA - value.Y * sinA, value.X * sinA + value.Y * cosA)
    End Function

    Friend ReadOnly Property AxisEnd As Vector2D
    Friend ReadOnly Property Outward As Vector2D
    Friend ReadOnly Property Transverse As Vector2D
  End Class

  ''' <summary>
  ''' Shared absolute tolerance for the length, offset, area and determinant checks throughout this
  ''' class.
  ''' </summary>
  Public Const Tolerance As Double = 0.000001R

  Private Sub New()
  End Sub

  ''' <summary>
  ''' The default set holds exactly two disabled panels, one per end. An end whose cabinet wall has
  ''' a usable tooth edge gets AutomaticTooth with Width equal to the edge length; otherwise it gets
  ''' ManualAxis and keeps the panel's default width.
  ''' </summary>
  Public Shared Function CreateDefault(axisEntity As DwgEntity, bridge As Bridges, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As BridgeTransitionSlabParameters
    Dim parameters = New BridgeTransitionSlabParameters()
    For Each endPosition In New BridgeTransitionSlabEndPosition() {BridgeTransitionSlabEndPosition.Start, BridgeTransitionSlabEndPosition.Finish}
      Dim panel = New BridgeTransitionSlabPanelParameters() With {
        .EndPosition = endPosition,
        .Name = If(endPosition = BridgeTransitionSlabEndPosition.Start, "Переходная плита в начале", "Переходная плита в конце")
      }
      Dim automaticWidth = 0R
      If TryGetAutomaticAnchorWidth(endPosition, bridge, objects, automaticWidth) Then
        panel.AnchorMode = BridgeTransitionSlabAnchorMode.AutomaticTooth
        panel.Width = automaticWidth
        panel.Enabled = False
      Else
        panel.AnchorMode = BridgeTransitionSlabAnchorMode.ManualAxis
        panel.Enabled = False
      End If
      parameters.Panels.Add(panel)
    Next
    Return parameters
  End Function

  Public Shared Function Build(axisEntity As DwgEntity, bridge As Bridges, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)), parameters As BridgeTransitionSlabParameters) As List(Of BridgeTransitionSlabPanelGeometry)
    ' Uses a zero station shift and the bridge's own TransverseOffset. If that offset exceeds
    ' Tolerance, BuildAtCurrentFrame must find the bridge's alignment by name; otherwise frames
    ' come straight from the polyline.
    Return BuildAtCurrentFrame(axisEntity, bridge, objects, parameters, Nothing, 0.0R, bridge.TransverseOffset)
  End Function

  ''' <summary>
  ''' Builds geometry for each enabled panel, in the order of parameters.Panels. Disabled panels
  ''' produce no entry, so result indexes need not match Panels indexes.
  ''' </summary>
  Friend Shared Function BuildAtCurrentFrame(axisEntity As DwgEntity, bridge As Bridges,
                                             objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                             parameters As BridgeTransitionSlabParameters,
                                             currentAlignment As Topomatic.Alg.Alignment,
                                             pendingStationDelta As Double,
                                             frameTransverseOffset As Double) As List(Of BridgeTransitionSlabPanelGeometry)
    If axisEntity Is Nothing Then Throw New ArgumentNullException(NameOf(axisEntity))
    If bridge Is Nothing Then Throw New ArgumentNullException(NameOf(bridge))
    ValidateContract(parameters)

    Dim axis = TryCast(axisEntity, DwgPolyline)
    If axis Is Nothing OrElse axis.Count < 2 Then
      Throw New InvalidOperationException("Ось мостового сооружения не содержит достаточной геометрии для переходных плит.")
    End If
    If Not IsFinite(pendingStationDelta) Then Throw New ArgumentOutOfRangeException(NameOf(pendingStationDelta))
    If Not IsFinite(frameTransverseOffset) Then Throw New ArgumentOutOfRangeException(NameOf(frameTransverseOffset))

    ' An alignment is looked up only when a shift or offset actually needs one; a blank or unknown
    ' AlignmentName then fails the whole build.
    If currentAlignment Is Nothing AndAlso
       (Math.Abs(pendingStationDelta) > BridgeTransitionSlabGeometry.Tolerance OrElse
        Math.Abs(frameTransverseOffset) > BridgeTransitionSlabGeometry.Tolerance) Then
      If String.IsNullOrWhiteSpace(bridge.AlignmentName) OrElse
         Not FuncAlignment.getAlignmentByName(bridge.AlignmentName, currentAlignment) OrElse
         currentAlignment Is Nothing Then
        Throw New InvalidOperationException("Не найдена трасса для актуальной привязки переходных плит: " & bridge.AlignmentName)
      End If
    End If

    Dim result = New List(Of BridgeTransitionSlabPanelGeometry)()
    For Each panel In parameters.Panels
      If panel Is Nothing OrElse Not panel.Enabled Then Continue For
      result.Add(BuildPanel(axis, bridge, objects, panel, currentAlignment, pendingStationDelta, frameTransverseOffset))
    Next
    ' Overlap can only be checked once every panel is built, since it compares footprints
    ' pairwise.
    ValidateOverlap(result)
    Return result
  End Function

  ''' <summary>
  ''' Structural checks applied to every panel, enabled or not: version 1, a non-null list without
  ''' null entries, non-blank Ids unique under case-sensitive ordinal comparison, and defined values
  ''' for all four mode enums. Numeric values are checked only for enabled panels, so a disabled
  ''' panel may carry values that would not build.
  ''' </summary>
  Public Shared Sub ValidateContract(parameters As BridgeTransitionSlabParameters)
    If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))
    If parameters.Version <> 1 Then
      Throw New InvalidOperationException("Неподдерживаемая версия параметров переходных плит.")
    End If
    If parameters.Panels Is Nothing Then
      Throw New InvalidOperationException("Список переходных плит не задан.")
    End If

    Dim ids = New HashSet(Of String)(StringComparer.Ordinal)
    For Each panel In parameters.Panels
      If panel Is Nothing Then
        Throw New InvalidOperationException("Список переходных плит содержит пустой элемент.")
      End If
      If String.IsNullOrWhiteSpace(panel.Id) OrElse Not ids.Add(panel.Id) Then
        Throw New InvalidOperationException("Переходные плиты должны иметь непустые уникальные идентификаторы.")
      End If
      If Not [Enum].IsDefined(GetType(BridgeTransitionSlabEndPosition), panel.EndPosition) OrElse
         Not [Enum].IsDefined(GetType(BridgeTransitionSlabAnchorMode), panel.AnchorMode) OrElse
         Not [Enum].IsDefined(GetType(BridgeTransitionSlabProfileOffsetMode), panel.ProfileOffsetMode) OrElse
         Not [Enum].IsDefined(GetType(BridgeTransitionSlabElevationMode), panel.ElevationMode) Then
        Throw New InvalidOperationException(PanelCaption(panel) & ": параметры содержат неподдерживаемый режим.")
      End If
      If panel.Enabled Then ValidatePanelValues(panel)
    Next
  End Sub

  ''' <summary>
  ''' Stricter variant that also requires every panel, disabled ones included, to pass the numeric
  ''' checks.
  ''' </summary>
  Public Shared Sub ValidateStoredContract(parameters As BridgeTransitionSlabParameters)
    ValidateContract(parameters)
    For Each panel In parameters.Panels
      ValidatePanelValues(panel)
    Next
  End Sub

  ''' <summary>
  ''' Width stays 0 and False is returned when no tooth edge is found; a found edge still yields
  ''' False if its length is not finite or not above Tolerance.
  ''' </summary>
  Public Shared Function TryGetAutomaticAnchorWidth(endPosition As BridgeTransitionSlabEndPosition, bridge As Bridges, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)), ByRef width As Double) As Boolean
    width = 0.0R
    Dim first = Vector3D.Empty
    Dim second = Vector3D.Empty
    If Not TryGetToothEdge(endPosition, bridge, objects, first, second) Then Return False
    width = (second - first).Length
    Return IsFinite(width) AndAlso width > Tolerance
  End Function

  Private Shared Function BuildPanel(axis As DwgPolyline, bridge As Bridges, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                     panel As BridgeTransitionSlabPanelParameters,
                                     currentAlignment As Topomatic.Alg.Alignment,
                                     stationDelta As Double, frameTransverseOffset As Double) As BridgeTransitionSlabPanelGeometry
    ' Re-checked here because the divisions and interpolations below depend on these values being
    ' positive, finite and ordered.
    ValidatePanelValues(panel)
    Dim frame = EndFrame.Create(axis, panel.EndPosition, currentAlignment, stationDelta, frameTransverseOffset)

    Dim anchorFirst As Vector3D
    Dim anchorSecond As Vector3D
    If panel.AnchorMode = BridgeTransitionSlabAnchorMode.AutomaticTooth Then
      If Not TryGetToothEdge(panel.EndPosition, bridge, objects, anchorFirst, anchorSecond) Then
        Throw New InvalidOperationException(PanelCaption(panel) & ": на крайней шкафной стенке отсутствует зуб упора. Выберите ручную привязку к оси.")
      End If
      ' Ordering the edge along Transverse makes fraction 0 the -Transverse corner and fraction 1
      ' the +Transverse corner. A positive TransverseOffset therefore moves the panel toward
      ' +Transverse at either end.
      OrderEdge(anchorFirst, anchorSecond, frame.Transverse)
      ValidateAutomaticWidth(panel, anchorFirst, anchorSecond)
      Dim edgeFirst = anchorFirst
      Dim edgeSecond = anchorSecond
      Dim rowVector = edgeSecond - edgeFirst
      Dim toothWidth = rowVector.Length
      ' The panel is centred on the edge midpoint shifted by TransverseOffset, then trimmed to
      ' Width. For example, a 10 m edge with Width 4 and offset 1 gives fraction 0.6 and halfWidth
      ' 0.2, so anchors fall at 0.4 and 0.8 of the edge, 4 m and 8 m from its first corner. Z is
      ' interpolated along the edge as well.
      Dim fraction = 0.5R + panel.TransverseOffset / toothWidth
      Dim halfWidth = panel.Width / (2.0R * toothWidth)
      anchorFirst = Interpolate(edgeFirst, edgeSecond, fraction - halfWidth)
      anchorSecond = Interpolate(edgeFirst, edgeSecond, fraction + halfWidth)
    ElseIf panel.AnchorMode = BridgeTransitionSlabAnchorMode.ManualAxis Then
      ' In manual mode Gap is folded into the centre here, whereas tooth anchors get it per
      ' profile point below. Anchor elevations come directly from ManualNearBottomLeft on the
      ' -Transverse side and ManualNearBottomRight on the +Transverse side.
      Dim center = frame.AxisEnd + frame.Transverse * panel.TransverseOffset + frame.Outward * (panel.ManualStationOffset + panel.Gap)
      anchorFirst = New Vector3D(center - frame.Transverse * (panel.Width / 2.0R), panel.ManualNearBottomLeft)
      anchorSecond = New Vector3D(center + frame.Transverse * (panel.Width / 2.0R), panel.ManualNearBottomRight)
    Else
      Throw New InvalidOperationException(PanelCaption(panel) & ": не задан способ привязки.")
    End If

    ' Skew turns Outward toward +Transverse, and 0° keeps Outward. The rule that |skew| stays
    ' below 89° keeps the cosine positive, so the slab always heads away from the structure.
    Dim skewRadians = panel.SkewDegrees * Math.PI / 180.0R
    Dim direction As Vector2D = frame.Outward * Math.Cos(skewRadians) + frame.Transverse * Math.Sin(skewRadians)
    If direction.Length <= Tolerance Then Throw New InvalidOperationException(PanelCaption(panel) & ": направление плиты не определено.")
    direction.Normalize()

    Dim top = New List(Of List(Of Vector3D))()
    Dim bottomBeforeStructures = New List(Of List(Of Vector3D))()
    ' Each profile point becomes one grid row holding a near/far pair. The near point sits on the
    ' anchor line at the point's fraction, and the far point lies along direction at a length
    ' interpolated between LeftLength at fraction 0 and RightLength at fraction 1; for example,
    ' LeftLength 4, RightLength 6 and fraction 0.25 give 4.5.
    For Each profilePoint In panel.ProfilePoints
      Dim fraction = ProfileFraction(panel, profilePoint.Offset)
      Dim anchor As Vector3D
      If panel.AnchorMode = BridgeTransitionSlabAnchorMode.AutomaticTooth Then
        anchor = Interpolate(anchorFirst, anchorSecond, fraction)
        anchor = New Vector3D(anchor.Pos + frame.Outward * panel.Gap, anchor.Z)
      Else
        anchor = Interpolate(anchorFirst, anchorSecond, fraction)
      End If
      Dim length = panel.LeftLength + (panel.RightLength - panel.LeftLength) * fraction
      Dim farCenter = anchor.Pos + direction * length
      ' The anchor's Z is the reference for RelativeToAnchor elevations. With the default profile,
      ' the near underside therefore sits at anchor level and the top 0.12 above it.
      Dim baseline = anchor.Z
      Dim topNear = ResolveElevation(panel, profilePoint.TopNear, baseline)
      Dim topFar = ResolveElevation(panel, profilePoint.TopFar, baseline)
      Dim bottomNear = ResolveElevation(panel, profilePoint.BottomNear, baseline)
      Dim bottomFar = ResolveElevation(panel, profilePoint.BottomFar, baseline)
      ' Thickness must exceed Tolerance at both ends of every row.
      If topNear - bottomNear <= Tolerance OrElse topFar - bottomFar <= Tolerance Then
        Throw New InvalidOperationException(PanelCaption(panel) & ": верх профиля должен быть выше низа у опоры и на дальнем торце.")
      End If
      top.Add(New List(Of Vector3D)() From {New Vector3D(anchor.Pos, topNear), New Vector3D(farCenter, topFar)})
      bottomBeforeStructures.Add(New List(Of Vector3D)() From {New Vector3D(anchor.Pos, bottomNear), New Vector3D(farCenter, bottomFar)})
    Next

    Dim footprint = CreateFootprint(top, panel)
    Dim boundary = CreateBoundary(top)
    Dim beddingTop As List(Of List(Of Vector3D)) = Nothing
    Dim beddingBottom As List(Of List(Of Vector3D)) = Nothing
    ' Bedding sits directly under the slab bottom with constant thickness. The sleeper hangs from
    ' the bedding bottom when bedding is on, and from the slab bottom otherwise.
    If panel.BeddingEnabled Then
      beddingTop = CloneGrid(bottomBeforeStructures)
      beddingBottom = OffsetGridZ(beddingTop, -panel.BeddingThickness)
    End If
    Dim highStructureTop As List(Of List(Of Vector3D)) = Nothing
    Dim highStructureBottom As List(Of List(Of Vector3D)) = Nothing
    If panel.SleeperEnabled Then
      CreateSleeper(panel, If(panel.BeddingEnabled, beddingBottom, bottomBeforeStructures), highStructureTop, highStructureBottom)
    End If

    Return New BridgeTransitionSlabPanelGeometry(panel, top, bottomBeforeStructures, boundary, footprint, beddingTop, beddingBottom, highStructureTop, highStructureBottom)
  End Function

  ''' <summary>
  ''' Value checks that keep BuildPanel's arithmetic defined. They cover positive sizes, finite
  ''' anchor values, a non-negative Gap, skew under 89°, at least two profile points with offsets
  ''' rising by more than Tolerance, and positive bedding and sleeper sizes when those layers are
  ''' enabled.
  ''' </summary>
  Private Shared Sub ValidatePanelValues(panel As BridgeTransitionSlabPanelParameters)
    Dim caption = PanelCaption(panel)
    If panel.EndPosition <> BridgeTransitionSlabEndPosition.Start AndAlso panel.EndPosition <> BridgeTransitionSlabEndPosition.Finish Then
      Throw New InvalidOperationException(caption & ": не выбран конец моста.")
    End If
    If Not IsPositive(panel.Width) Then Throw New InvalidOperationException(caption & ": ширина должна быть положительной, м.")
    If Not IsPositive(panel.LeftLength) OrElse Not IsPositive(panel.RightLength) Then
      Throw New InvalidOperationException(caption & ": длины слева и справа должны быть положительными, м.")
    End If
    For Each value In {panel.TransverseOffset, panel.Gap, panel.SkewDegrees, panel.ManualStationOffset, panel.ManualNearBottomLeft, panel.ManualNearBottomRight}
      If Not IsFinite(value) Then
        Throw New InvalidOperationException(caption & ": параметры привязки содержат некорректное число.")
      End If
    Next
    If panel.Gap < 0.0R Then Throw New InvalidOperationException(caption & ": зазор не может быть отрицательным.")
    If Math.Abs(panel.SkewDegrees) >= 89.0R Then Throw New InvalidOperationException(caption & ": угол косины должен быть меньше 89° по модулю.")
    If panel.ProfilePoints Is Nothing OrElse panel.ProfilePoints.Count < 2 Then
      Throw New InvalidOperationException(caption & ": задайте минимум две точки поперечного профиля.")
    End If
    Dim previousOffset = Double.NegativeInfinity
    For Each point In panel.ProfilePoints
      If point Is Nothing OrElse Not IsFinite(point.Offset) OrElse
         Not IsFinite(point.TopNear) OrElse Not IsFinite(point.TopFar) OrElse
         Not IsFinite(point.BottomNear) OrElse Not IsFinite(point.BottomFar) Then
        Throw New InvalidOperationException(caption & ": профиль содержит некорректное число.")
      End If
      If point.Offset <= previousOffset + Tolerance Then
        Throw New InvalidOperationException(caption & ": смещения профиля должны строго возрастать.")
      End If
      previousOffset = point.Offset
    Next
    ' Profile offsets must span exactly the panel width, so profile fractions run from 0 to 1; for
    ' example, in Absolute mode with Width 4 the offsets must start at 0 and end at 4.
    Dim profileWidth = If(panel.ProfileOffsetMode = BridgeTransitionSlabProfileOffsetMode.Normalized, 1.0R, panel.Width)
    If Math.Abs(panel.ProfilePoints(0).Offset) > Tolerance OrElse
       Math.Abs(panel.ProfilePoints(panel.ProfilePoints.Count - 1).Offset - profileWidth) > Tolerance Then
      Throw New InvalidOperationException(caption & ": первая и последняя точки профиля должны совпадать с краями плиты.")
    End If
    If panel.BeddingEnabled AndAlso Not IsPositive(panel.BeddingThickness) Then
      Throw New InvalidOperationException(caption & ": толщина бетонной подготовки должна быть положительной, м.")
    End If
    If panel.SleeperEnabled Then
      If Not IsPositive(panel.SleeperDistance) OrElse Not IsPositive(panel.SleeperWidth) OrElse Not IsPositive(panel.SleeperHeight) Then
        Throw New InvalidOperationException(caption & ": размеры и положение лежня должны быть положительными, м.")
      End If
      ' The sleeper's far edge must stay within the shorter of the two lengths. With lengths 4 and
      ' 6, SleeperDistance 3 allows SleeperWidth 1 but not 1.5.
      If panel.SleeperDistance + panel.SleeperWidth > Math.Min(panel.LeftLength, panel.RightLength) + Tolerance Then
        Throw New InvalidOperationException(caption & ": лежень выходит за дальний торец плиты.")
      End If
    End If
  End Sub

  ''' <summary>
  ''' The panel must fit on the tooth edge around its midpoint. A 10 m edge with Width 4 allows
  ''' |TransverseOffset| up to 3, since 3 + 2 = 5 reaches half the edge.
  ''' </summary>
  Private Shared Sub ValidateAutomaticWidth(panel As BridgeTransitionSlabPanelParameters, first As Vector3D, second As Vector3D)
    Dim toothWidth = (second - first).Length
    If panel.Width > toothWidth + Tolerance OrElse Math.Abs(panel.TransverseOffset) + panel.Width / 2.0R > toothWidth / 2.0R + Tolerance Then
      Throw New InvalidOperationException(PanelCaption(panel) & ": заданная ширина и поперечное смещение выходят за верхнюю грань зуба упора.")
    End If
  End Sub

  ''' <summary>
  ''' Reads the edge from the first cabinet wall that matches: its pillar is 1 at the start or
  ''' ProletCount + 1 at the finish, WidthPl is positive, and it carries points coded leftPt1 and
  ''' leftPt2. The result rests on that first match, and a degenerate edge there returns False
  ''' without trying later walls.
  ''' </summary>
  Private Shared Function TryGetToothEdge(endPosition As BridgeTransitionSlabEndPosition, bridge As Bridges, objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)), ByRef first As Vector3D, ByRef second As Vector3D) As Boolean
    first = Vector3D.Empty
    second = Vector3D.Empty
    If bridge Is Nothing OrElse objects Is Nothing Then Return False
    Dim cabinetWalls As List(Of StructureElement) = Nothing
    If Not objects.TryGetValue(StructureElement.typeObject.axisCabinetWall, cabinetWalls) OrElse cabinetWalls Is Nothing Then Return False
    Dim targetPillar = If(endPosition = BridgeTransitionSlabEndPosition.Start, 1, bridge.ProletCount + 1)
    For Each element In cabinetWalls
      If element Is Nothing Then Continue For
      Dim pillar = element.getCabinetWallPillar()
      If pillar Is Nothing OrElse pillar.NumberPillar <> targetPillar OrElse pillar.WidthPl <= 0.0R Then Continue For
      If pillar._elementBridgePoint Is Nothing OrElse pillar._elementBridgePoint.ListPointSecondModel Is Nothing Then Continue For
      Dim leftFirst = FindPoint(pillar._elementBridgePoint.ListPointSecondModel, "leftPt1")
      Dim leftSecond = FindPoint(pillar._elementBridgePoint.ListPointSecondModel, "leftPt2")
      If leftFirst Is Nothing OrElse leftSecond Is Nothing Then Continue For
      first = New Vector3D(leftFirst.X, leftFirst.Y, leftFirst.Z)
      second = New Vector3D(leftSecond.X, leftSecond.Y, leftSecond.Z)
      Return (second - first).Length > Tolerance
    Next
    Return False
  End Function

  ''' <summary>
  ''' Linear search that returns the first non-null point whose code matches exactly, in the
  ''' dictionary's enumeration order; keys are ignored.
  ''' </summary>
  Private Shared Function FindPoint(points As Dictionary(Of Integer, PointStructure), code As String) As PointStructure
    For Each point In points.Values
      If point IsNot Nothing AndAlso String.Equals(point.Code, code, StringComparison.Ordinal) Then Return point
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Swaps the ends when the edge points against transverse, meaning a negative dot product in
  ''' plan; an edge exactly perpendicular to transverse is left as it is.
  ''' </summary>
  Private Shared Sub OrderEdge(ByRef first As Vector3D, ByRef second As Vector3D, transverse As Vector2D)
    Dim vector = second.Pos - first.Pos
    If vector.X * transverse.X + vector.Y * transverse.Y < 0.0R Then
      Dim item = first
      first = second
      second = item
    End If
  End Sub

  ''' <summary>
  ''' The plan outline must be a valid polygon with area above Tolerance. This rejects rows that
  ''' cross, for example far ends that swap sides.
  ''' </summary>
  Private Shared Function CreateFootprint(top As List(Of List(Of Vector3D)), panel As BridgeTransitionSlabPanelParameters) As Polygon
    Dim boundary = CreateBoundary(top)
    Dim coordinates = New List(Of Coordinate)()
    For Each point In boundary
      coordinates.Add(New Coordinate(point.X, point.Y))
    Next
    ' The ring is closed by repeating the first coordinate, as NetTopologySuite polygons require.
    coordinates.Add(coordinates(0).Copy())
    Dim polygon = New GeometryFactory().CreatePolygon(coordinates.ToArray())
    If Not polygon.IsValid OrElse polygon.Area <= Tolerance Then
      Throw New InvalidOperationException(PanelCaption(panel) & ": контур на плане самопересекается или вырожден.")
    End If

    ' Each cell between neighbouring rows must have a non-zero shoelace sum (twice its signed
    ' area) with the same sign as the first cell, so no cell folds over its neighbours.
    Dim sign = 0.0R
    For rowIndex = 0 To top.Count - 2
      Dim area = SignedArea(top(rowIndex)(0).Pos, top(rowIndex)(1).Pos, top(rowIndex + 1)(1).Pos, top(rowIndex + 1)(0).Pos)
      If Math.Abs(area) <= Tolerance Then
        Throw New InvalidOperationException(PanelCaption(panel) & ": ячейка плиты на плане вырождена.")
      End If
      If sign = 0.0R Then
        sign = Math.Sign(area)
      ElseIf Math.Sign(area) <> Math.Sign(sign) Then
        Throw New InvalidOperationException(PanelCaption(panel) & ": ячейки плиты на плане имеют разное направление.")
      End If
    Next
    Return polygon
  End Function

  ''' <summary>
  ''' Builds the outline ring without a closing point: near points in row order, then far points in
  ''' reverse. Rows A, B, C give A0, B0, C0, C1, B1, A1.
  ''' </summary>
  Private Shared Function CreateBoundary(grid As List(Of List(Of Vector3D))) As List(Of Vector3D)
    Dim result = New List(Of Vector3D)()
    For index = 0 To grid.Count - 1
      result.Add(grid(index)(0))
    Next
    For index = grid.Count - 1 To 0 Step -1
      result.Add(grid(index)(1))
    Next
    Return result
  End Function

  ''' <summary>
  ''' Compares each pair of footprints once. A shared edge or corner has no area and passes, while
  ''' any overlap area above Tolerance fails with both panels named.
  ''' </summary>
  Private Shared Sub ValidateOverlap(values As List(Of BridgeTransitionSlabPanelGeometry))
    For firstIndex = 0 To values.Count - 2
      For secondIndex = firstIndex + 1 To values.Count - 1
        Dim area = values(firstIndex).Footprint.Intersection(values(secondIndex).Footprint).Area
        If area > BridgeTransitionSlabGeometry.Tolerance Then
          Throw New InvalidOperationException(PanelCaption(values(firstIndex).Panel) & " пересекается с плитой «" &
                                              DisplayName(values(secondIndex).Panel) & "» на плане.")
        End If
      Next
    Next
  End Sub

  ''' <summary>
  ''' Builds the sleeper grid cell by cell over the source bottom rows. Per cell the sample
  ''' fractions are 0, 1 and the two sleeper edge distances divided by the near-to-far length of the
  ''' cell's second row, kept only inside [0, 1], then clamped, sorted and cleared of
  ''' near-duplicates; distance 1, width 0.5 and length 4 give 0, 0.25, 0.375, 1. Each fraction
  ''' yields one row from the point at SleeperDistance to the point at SleeperDistance +
  ''' SleeperWidth, with the bottom row lowered by SleeperHeight.
  ''' </summary>
  Private Shared Sub CreateSleeper(panel As BridgeTransitionSlabPanelParameters, sourceBottom As List(Of List(Of Vector3D)), ByRef top As List(Of List(Of Vector3D)), ByRef bottom As List(Of List(Of Vector3D)))
    top = New List(Of List(Of Vector3D))()
    bottom = New List(Of List(Of Vector3D))()

    Dim firstEdge = panel.SleeperDistance
    Dim secondEdge = panel.SleeperDistance + panel.SleeperWidth
    For rowIndex = 0 To sourceBottom.Count - 2
      Dim rowVector = sourceBottom(rowIndex + 1)(1).Pos - sourceBottom(rowIndex + 1)(0).Pos
      Dim rowWidth = rowVector.Length
      Dim fractions As List(Of Double) = New List(Of Double)() From {0.0R, firstEdge / rowWidth, secondEdge / rowWidth, 1.0R}
      fractions = fractions.Where(Function(value) value >= -Tolerance AndAlso value <= 1.0R + Tolerance).
                           Select(Function(value) Math.Max(0.0R, Math.Min(1.0R, value))).OrderBy(Function(value) value).ToList()

      Dim uniqueFractions = New List(Of Double)()
      For Each fraction In fractions
        If uniqueFractions.Count = 0 OrElse Math.Abs(fraction - uniqueFractions(uniqueFractions.Count - 1)) > BridgeTransitionSlabGeometry.Tolerance Then
          uniqueFractions.Add(fraction)
        End If
      Next

      For fractionIndex = 0 To uniqueFractions.Count - 1
        ' The first fraction of each later cell lands on the row shared with the previous cell, so
        ' it is skipped to avoid a duplicate row.
        If rowIndex > 0 AndAlso fractionIndex = 0 Then Continue For
        Dim nearPoint = SampleBottomCell(sourceBottom, rowIndex, uniqueFractions(fractionIndex), firstEdge)
        Dim farPoint = SampleBottomCell(sourceBottom, rowIndex, uniqueFractions(fractionIndex), secondEdge)
        top.Add(New List(Of Vector3D)() From {nearPoint, farPoint})
        bottom.Add(New List(Of Vector3D)() From {New Vector3D(nearPoint.Pos, nearPoint.Z - panel.SleeperHeight), New Vector3D(farPoint.Pos, farPoint.Z - panel.SleeperHeight)})
      Next
    Next
  End Sub

  ''' <summary>
  ''' Samples the bottom surface of one cell at a transverse fraction between row and row + 1 and at
  ''' a distance along the slab. The position lies on the line between the interpolated near and far
  ''' edges. The elevation comes from one of the cell's two triangles, split along the diagonal from
  ''' the first near point to the second far point, picked by which side of that diagonal the
  ''' fraction and distance fall on.
  ''' </summary>
  Private Shared Function SampleBottomCell(grid As List(Of List(Of Vector3D)), row As Integer, transverseFraction As Double, station As Double) As Vector3D
    Dim firstNear = grid(row)(0)
    Dim firstFar = grid(row)(1)
    Dim secondFar = grid(row + 1)(1)
    Dim secondNear = grid(row + 1)(0)
    Dim nearEdge = Interpolate(firstNear, secondNear, transverseFraction)
    Dim farEdge = Interpolate(firstFar, secondFar, transverseFraction)
    Dim rowWidth = (farEdge.Pos - nearEdge.Pos).Length
    Dim pointPosition = nearEdge.Pos + (farEdge.Pos - nearEdge.Pos) * (station / rowWidth)
    Dim firstDistance = (secondFar.Pos - secondNear.Pos).Length
    Dim elevation As Double
    If transverseFraction <= station / firstDistance + BridgeTransitionSlabGeometry.Tolerance Then
      elevation = TriangleElevation(pointPosition, firstNear, firstFar, secondFar)
    Else
      elevation = TriangleElevation(pointPosition, firstNear, secondFar, secondNear)
    End If
    Return New Vector3D(pointPosition, elevation)
  End Function

  ''' <summary>
  ''' Barycentric interpolation in plan: a and b weight first and second, and third gets the rest. A
  ''' near-zero denominator means the three points are collinear in plan.
  ''' </summary>
  Private Shared Function TriangleElevation(point As Vector2D, first As Vector3D, second As Vector3D, third As Vector3D) As Double
    Dim denominator = (second.Y - third.Y) * (first.X - third.X) + (third.X - second.X) * (first.Y - third.Y)
    If Math.Abs(denominator) <= BridgeTransitionSlabGeometry.Tolerance Then
      Throw New InvalidOperationException("Низ переходной плиты содержит вырожденный треугольник.")
    End If
    Dim a = ((second.Y - third.Y) * (point.X - third.X) + (third.X - second.X) * (point.Y - third.Y)) / denominator
    Dim b = ((third.Y - first.Y) * (point.X - third.X) + (first.X - third.X) * (point.Y - third.Y)) / denominator
    Return a * first.Z + b * second.Z + (1.0R - a - b) * third.Z
  End Function

  ''' <summary>
  ''' Builds new outer and row lists, so the bedding grid is not the same list instance as the slab
  ''' bottom grid.
  ''' </summary>
  Private Shared Function CloneGrid(source As List(Of List(Of Vector3D))) As List(Of List(Of Vector3D))
    Return source.Select(Function(row) row.ToList()).ToList()
  End Function

  Private Shared Function OffsetGridZ(source As List(Of List(Of Vector3D)), offset As Double) As List(Of List(Of Vector3D))
    Return source.Select(Function(row) row.Select(Function(point) New Vector3D(point.Pos, point.Z + offset)).ToList()).ToList()
  End Function

  ''' <summary>
  ''' Absolute offsets are divided by Width, so 1 on a 4 m panel gives 0.25; Normalized offsets
  ''' serve as fractions directly.
  ''' </summary>
  Private Shared Function ProfileFraction(panel As BridgeTransitionSlabPanelParameters, offset As Double) As Double
    If panel.ProfileOffsetMode = BridgeTransitionSlabProfileOffsetMode.Normalized Then Return offset
    Return offset / panel.Width
  End Function

  ''' <summary>
  ''' Absolute mode returns the stored value unchanged, while RelativeToAnchor adds the anchor's Z.
  ''' </summary>
  Private Shared Function ResolveElevation(panel As BridgeTransitionSlabPanelParameters, value As Double, baseline As Double) As Double
    If panel.ElevationMode <> BridgeTransitionSlabElevationMode.RelativeToAnchor Then Return value
    Return baseline + value
  End Function

  ''' <summary>
  ''' Linear interpolation of all three coordinates; fractions outside [0, 1] extrapolate.
  ''' </summary>
  Private Shared Function Interpolate(first As Vector3D, second As Vector3D, fraction As Double) As Vector3D
    Return first + (second - first) * fraction
  End Function

  ''' <summary>
  ''' Shoelace sum for a quadrilateral: twice the signed area, positive for counterclockwise vertex
  ''' order.
  ''' </summary>
  Private Shared Function SignedArea(first As Vector2D, second As Vector2D, third As Vector2D, fourth As Vector2D) As Double
    Return (first.X * second.Y - second.X * first.Y) +
           (second.X * third.Y - third.X * second.Y) +
           (third.X * fourth.Y - fourth.X * third.Y) +
           (fourth.X * first.Y - first.X * fourth.Y)
  End Function

  ''' <summary>
  ''' Returns the trimmed name when one is set, otherwise the Id.
  ''' </summary>
  Private Shared Function DisplayName(panel As BridgeTransitionSlabPanelParameters) As String
    If Not String.IsNullOrWhiteSpace(panel.Name) Then Return panel.Name.Trim()
    Return panel.Id
  End Function

  Private Shared Function PanelCaption(panel As BridgeTransitionSlabPanelParameters) As String
    Return "Переходная плита «" & DisplayName(panel) & "»"
  End Function

  ''' <summary>
  ''' A value counts as positive only if it is finite and above Tolerance, so anything up to 1e-6 is
  ''' treated as non-positive.
  ''' </summary>
  Private Shared Function IsPositive(value As Double) As Boolean
    Return IsFinite(value) AndAlso value > BridgeTransitionSlabGeometry.Tolerance
  End Function

  Private Shared Function IsFinite(value As Double) As Boolean
    Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
  End Function
End Class
