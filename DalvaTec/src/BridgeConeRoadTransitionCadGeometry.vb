' Turns points picked in CAD into edits of a standard road transition. It can edit the typed
' transition parameters: move a target-section point, append a guide node, or set the left or
' right extent. It can also apply the same picks to the editor draft, whose rows and extents are
' held as invariant-culture text. Each editing function validates its input and writes the change
' into a clone, which it returns; any invalid input raises InvalidDataException. An extent is the
' station, measured along the full guide polyline, of the guide point nearest the pick. Helpers
' also collect the distinct road elevation references across cones and rename one of them.
Imports System.Globalization
Imports System.IO

''' <summary>
''' Правит параметры стандартного сопряжения по точкам, указанным в CAD.
''' Редактор применяет результат к черновику, а не к физическому файлу.
''' </summary>
Friend NotInheritable Class BridgeConeRoadTransitionCadGeometry
  ''' <summary>
  ''' Private so the class cannot be instantiated; all members are Shared.
  ''' </summary>
  Private Sub New()
  End Sub

  Friend Shared Function MoveTargetXY(source As BridgeConeStandardRoadTransitionParameters,
                                      targetIndex As Integer,
                                      x As Double,
                                      y As Double) As BridgeConeStandardRoadTransitionParameters
    ' Coordinates are checked before cloning, so NaN or infinite picks fail before any work is
    ' done.
    ValidateFinitePlanPoint(x, y)
    Dim result = CloneTransition(source)
    ' Rejects a missing section, an out-of-range index, or a null entry at that index.
    If result.TargetSection Is Nothing OrElse targetIndex < 0 OrElse targetIndex >= result.TargetSection.Count OrElse
       result.TargetSection(targetIndex) Is Nothing Then
      Throw New InvalidDataException("Выбрана несуществующая точка профиля дороги.")
    End If

    Dim existing = result.TargetSection(targetIndex)
    ' The point is replaced with a new object that takes the picked plan position and keeps the
    ' old elevation. CloneTransition already deep-copied the section, so the source stays
    ' unchanged.
    result.TargetSection(targetIndex) = New BridgeConeRoadTransitionPoint() With {
        .X = x,
        .Y = y,
        .Z = existing.Z
    }
    Return result
  End Function

  Friend Shared Function AppendGuideXY(source As BridgeConeStandardRoadTransitionParameters,
                                       side As BridgeConeRoadTransitionGuideSide,
                                       x As Double,
                                       y As Double) As BridgeConeStandardRoadTransitionParameters
    ValidateFinitePlanPoint(x, y)
    Dim result = CloneTransition(source)
    ' Any side value other than Left selects the right guide.
    Dim nodes As List(Of BridgeConeCrestPathPoint) = If(side = BridgeConeRoadTransitionGuideSide.Left, result.LeftGuideNodes, result.RightGuideNodes)
    If nodes Is Nothing Then
      Throw New InvalidDataException("Линия бровки дороги не задана.")
    End If

    ' The node is appended after the last node, so the guide grows from its current end.
    nodes.Add(New BridgeConeCrestPathPoint() With {.X = x, .Y = y})
    Return result
  End Function

  Friend Shared Function SetExtent(source As BridgeConeStandardRoadTransitionParameters,
                                   side As BridgeConeRoadTransitionGuideSide,
                                   fullGuide As IList(Of BridgeConeDesignPoint),
                                   x As Double,
                                   y As Double,
                                   tolerance As Double) As BridgeConeStandardRoadTransitionParameters
    ValidateFinitePlanPoint(x, y)
    ' The tolerance must be finite and positive; it also serves as the smallest extent that is
    ' accepted.
    If Not IsFinite(tolerance) OrElse tolerance <= 0.0R Then
      Throw New InvalidDataException("Допуск выбора длины сопряжения задан неверно.")
    End If

    ' Example: guide (0,0), (10,0), (10,10) and a pick at (12,4). The first segment clamps to
    ' (10,0), at squared distance 20. The second projects to (10,4), at squared distance 4. The
    ' station is therefore 10 + 4 = 14.
    Dim extent = ProjectStation(fullGuide, x, y)
    ' A NaN result (fewer than two guide points, or a non-finite vertex) fails the finiteness
    ' test. A pick near the guide start gives an extent at or below the tolerance and is rejected.
    If Not IsFinite(extent) OrElse extent <= tolerance Then
      Throw New InvalidDataException("Длина сопряжения должна быть положительной.")
    End If

    Dim result = CloneTransition(source)
    If side = BridgeConeRoadTransitionGuideSide.Left Then
      result.LeftExtent = extent
    Else
      result.RightExtent = extent
    End If

    Return result
  End Function

  Friend Shared Function CollectRoadReferences(settings As BridgeConeDesignParameters) As List(Of String)
    Dim result As New List(Of String)()
    ' A null settings object or a missing cone list gives an empty list rather than an error.
    If settings Is Nothing OrElse settings.Cones Is Nothing Then
      Return result
    End If

    For Each cone In settings.Cones
      ' Skips null cones and blank references. Duplicates are compared case-insensitively, so the
      ' first spelling wins and order of first appearance is kept.
      If cone Is Nothing OrElse String.IsNullOrWhiteSpace(cone.RoadElevationModelReference) OrElse
         result.Any(Function(value) String.Equals(value, cone.RoadElevationModelReference, StringComparison.OrdinalIgnoreCase)) Then
        Continue For
      End If
      result.Add(cone.RoadElevationModelReference)
    Next

    Return result
  End Function

  Friend Shared Function ReplaceRoadReference(settings As BridgeConeDesignParameters,
                                              oldReference As String,
                                              newReference As String) As BridgeConeDesignParameters
    If settings Is Nothing Then
      Throw New InvalidDataException("Не заданы параметры конусов.")
    End If

    ' Edits go into the clone that is returned, not into the settings passed in.
    Dim result = BridgeConeDesignParameters.Clone(settings)
    If result.Cones Is Nothing Then
      Return result
    End If

    For Each cone In result.Cones
      ' Matching here is exact and case-sensitive, unlike the case-insensitive de-duplication in
      ' CollectRoadReferences.
      If cone IsNot Nothing AndAlso String.Equals(cone.RoadElevationModelReference, oldReference, StringComparison.Ordinal) Then
        cone.RoadElevationModelReference = newReference
      End If
    Next

    Return result
  End Function

  Friend Shared Function ApplyEditorPick(state As BridgeConeRoadTransitionEditorState,
                                         request As BridgeConeRoadTransitionCadRequest,
                                         localX As Double,
                                         localY As Double,
                                         tolerance As Double) As BridgeConeRoadTransitionEditorState
    If state Is Nothing OrElse request Is Nothing Then
      Throw New InvalidDataException("Не задан черновик редактора сопряжения.")
    End If

    ValidateFinitePlanPoint(localX, localY)
    Dim result = state.Clone()
    Select Case request.Kind
      Case BridgeConeRoadTransitionCadRequestKind.MoveTargetPoint
        ' The row must exist and hold at least three cells (X, Y, Z). Only cells 0 and 1 are
        ' overwritten, so the elevation cell is kept.
        If result.TargetRows Is Nothing OrElse request.TargetIndex < 0 OrElse request.TargetIndex >= result.TargetRows.Count OrElse
           result.TargetRows(request.TargetIndex) Is Nothing OrElse result.TargetRows(request.TargetIndex).Length < 3 Then
          Throw New InvalidDataException("Выбрана несуществующая точка профиля дороги.")
        End If
        ' Written as round-trip ("R") strings, so the draft text parses back to the same Double.
        result.TargetRows(request.TargetIndex)(0) = FormatDouble(localX)
        result.TargetRows(request.TargetIndex)(1) = FormatDouble(localY)
      Case BridgeConeRoadTransitionCadRequestKind.AppendGuidePoint
        Dim rows = If(request.GuideSide = BridgeConeRoadTransitionGuideSide.Left, result.LeftGuideRows, result.RightGuideRows)
        If rows Is Nothing Then
          Throw New InvalidDataException("Линия бровки дороги не задана.")
        End If
        ' A guide row has two cells, X and Y, with no elevation.
        rows.Add(New Object() {FormatDouble(localX), FormatDouble(localY)})
      Case BridgeConeRoadTransitionCadRequestKind.SetExtent
        ' Unlike SetExtent, the coordinates are not rejected before projection; a bad guide
        ' surfaces here as a NaN extent.
        Dim extent = ProjectStation(request.FullGuide, localX, localY)
        ' An invalid tolerance raises the same message as an extent that is too short.
        If Not IsFinite(tolerance) OrElse tolerance <= 0.0R OrElse Not IsFinite(extent) OrElse extent <= tolerance Then
          Throw New InvalidDataException("Длина сопряжения должна быть положительной.")
        End If
        If request.GuideSide = BridgeConeRoadTransitionGuideSide.Left Then
          result.LeftExtentText = FormatDouble(extent)
        Else
          result.RightExtentText = FormatDouble(extent)
        End If
      Case Else
        Throw New InvalidDataException("Запрос CAD-редактора не поддерживается.")
    End Select

    Return result
  End Function

  Friend Shared Function ApplyEditorImport(state As BridgeConeRoadTransitionEditorState,
                                           imported As BridgeConeStandardRoadTransitionParameters) As BridgeConeRoadTransitionEditorState
    If state Is Nothing OrElse imported Is Nothing OrElse imported.TargetSection Is Nothing Then
      Throw New InvalidDataException("Не задан импортированный профиль дороги.")
    End If

    Dim result = state.Clone()
    ' Target rows are rebuilt as three-element arrays holding the Double values themselves, not
    ' strings, and they replace any existing rows.
    result.TargetRows = imported.TargetSection.Select(Function(pointValue) New Object() {pointValue.X, pointValue.Y, pointValue.Z}).ToList()
    ' Crest indices are zero-based in the parameters but one-based in the draft text; for example,
    ' index 0 is shown as "1".
    result.LeftCrestIndexText = (imported.TargetLeftCrestIndex + 1).ToString(CultureInfo.InvariantCulture)
    result.RightCrestIndexText = (imported.TargetRightCrestIndex + 1).ToString(CultureInfo.InvariantCulture)
    Return result
  End Function

  ''' <summary>
  ''' Copies each point into a new object, so edits to the clone never reach the source. Null lists
  ''' and null entries stay null.
  ''' </summary>
  Private Shared Function CloneTransition(source As BridgeConeStandardRoadTransitionParameters) As BridgeConeStandardRoadTransitionParameters
    If source Is Nothing Then
      Throw New InvalidDataException("Не заданы параметры сопряжения.")
    End If

    Return New BridgeConeStandardRoadTransitionParameters() With {
        .Enabled = source.Enabled,
        .TargetSection = If(source.TargetSection Is Nothing, Nothing, source.TargetSection.Select(Function(item) If(item Is Nothing, Nothing, New BridgeConeRoadTransitionPoint() With {.X = item.X, .Y = item.Y, .Z = item.Z})).ToList()),
        .LeftGuideNodes = If(source.LeftGuideNodes Is Nothing, Nothing, source.LeftGuideNodes.Select(Function(item) If(item Is Nothing, Nothing, New BridgeConeCrestPathPoint() With {.X = item.X, .Y = item.Y})).ToList()),
        .RightGuideNodes = If(source.RightGuideNodes Is Nothing, Nothing, source.RightGuideNodes.Select(Function(item) If(item Is Nothing, Nothing, New BridgeConeCrestPathPoint() With {.X = item.X, .Y = item.Y})).ToList()),
        .TargetLeftCrestIndex = source.TargetLeftCrestIndex,
        .TargetRightCrestIndex = source.TargetRightCrestIndex,
        .LeftExtent = source.LeftExtent,
        .RightExtent = source.RightExtent
    }
  End Function

  Private Shared Function ProjectStation(points As IList(Of BridgeConeDesignPoint), x As Double, y As Double) As Double
    ' Fewer than two points gives NaN, which the callers reject.
    If points Is Nothing OrElse points.Count < 2 Then
      Return Double.NaN
    End If

    Dim bestDistance = Double.PositiveInfinity
    Dim bestStation = Double.NaN
    ' Holds the total length of the segments already processed, so a projection's station is this
    ' value plus its offset within the current segment.
    Dim station = 0.0R
    For segment As Integer = 1 To points.Count - 1
      Dim first = points(segment - 1)
      Dim second = points(segment)
      ' Any non-finite vertex stops the search and returns NaN rather than skipping that segment.
      If Not IsFinite(first.X) OrElse Not IsFinite(first.Y) OrElse Not IsFinite(second.X) OrElse Not IsFinite(second.Y) Then
        Return Double.NaN
      End If

      Dim deltaX = second.X - first.X
      Dim deltaY = second.Y - first.Y
      Dim lengthSq = deltaX * deltaX + deltaY * deltaY
      ' Zero-length segments are skipped and add nothing to the station.
      If lengthSq <= 0.0R OrElse Not IsFinite(lengthSq) Then
        Continue For
      End If

      Dim segmentLength = Math.Sqrt(lengthSq)
      ' t is the position of the perpendicular foot on the segment, clamped to 0..1 so the
      ' projection stays within the segment's ends.
      Dim t = Math.Max(0.0R, Math.Min(1.0R, ((x - first.X) * deltaX + (y - first.Y) * deltaY) / lengthSq))
      Dim projectedX = first.X + t * deltaX
      Dim projectedY = first.Y + t * deltaY
      ' The squared distance is enough for comparison, so no square root is taken.
      Dim distance = (x - projectedX) ^ 2 + (y - projectedY) ^ 2
      ' The comparison is strict, so on a tie the earlier segment, with the smaller station, is
      ' kept.
      If distance < bestDistance Then
        bestDistance = distance
        bestStation = station + t * segmentLength
      End If

      station += segmentLength
    Next

    Return bestStation
  End Function

  Private Shared Sub ValidateFinitePlanPoint(x As Double, y As Double)
    If Not IsFinite(x) OrElse Not IsFinite(y) Then
      Throw New InvalidDataException("Координаты CAD-точки должны быть конечными.")
    End If
  End Sub

  Private Shared Function FormatDouble(value As Double) As String
    ' Invariant culture keeps "." as the decimal separator whatever the machine's locale.
    Return value.ToString("R", CultureInfo.InvariantCulture)
  End Function

  Private Shared Function IsFinite(value As Double) As Boolean
    Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
  End Function
End Class
