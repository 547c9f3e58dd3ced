' Implements the commands for the editable stair profile and its supports. Most profile commands
' follow one path: ReadDesignedProfileOperationSource returns a source stair and fills a reference
' geometry. A BridgeConeStairDesignedLayoutOperations method turns that source and the geometry's
' DesignedResolvedProfile into a candidate. RequirePreview builds the candidate's geometry, and
' PublishDesignedProfileCandidate publishes it. Any exception skips the publish step and goes to
' ShowError. Support commands use the same read, build and publish order through
' PublishDesignedSupportCandidate. The flags designedProfileOperationRead and
' designedSupportReadPublishedOnly are set only around ReadControls calls and are cleared in
' Finally blocks.
Option Strict On
Imports System.Globalization
Imports System.IO

Partial Public NotInheritable Class BridgeConeStairDesignerDialog
    Inherits Form

    ''' <summary>
    ''' Moves the selected interior node to the station and relative elevation typed in the fields.
    ''' Both numbers are parsed before the layout is touched, so bad input is reported before any
    ''' preview is built.
    ''' </summary>
    Private Sub ApplyDesignedNode(sender As Object, e As EventArgs)
        Try
            If designedProfileNodeId Is Nothing Then
                Throw New InvalidDataException("Выберите узел профиля.")
            End If
            Dim station = ParseNumber(designedNodeStationText, "Положение узла")
            Dim relativeElevation = ParseNumber(designedNodeElevationText, "Отметка узла")
            Dim geometry As BridgeConeStairGeometryResult = Nothing
            ' VB evaluates arguments left to right, so ReadDesignedProfileOperationSource fills
            ' geometry before geometry.DesignedResolvedProfile is read. If the arguments are
            ' reordered, the code dereferences Nothing.
            Dim candidate =
                BridgeConeStairDesignedLayoutOperations.MoveNode(
                    ReadDesignedProfileOperationSource(True, False, geometry, False),
                    geometry.DesignedResolvedProfile,
                    designedProfileNodeId,
                    station,
                    relativeElevation)
            Dim candidateGeometry = RequirePreview(candidate)
            ' The current segment and node ids are passed on so the editor keeps the same
            ' selection after publishing.
            PublishDesignedProfileCandidate(candidate, candidateGeometry, designedProfileSegmentId, designedProfileNodeId)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the step count, thickness and mark of the selected segment, and the width too when
    ''' the segment is a landing. There are two paths: a recovery candidate read straight from the
    ''' controls, or the normal path through UpdateSegment and then SetLandingWidth.
    ''' </summary>
    Private Sub ApplyDesignedSegment(sender As Object, e As EventArgs)
        Try
            If designedProfileSegmentId Is Nothing Then
                Throw New InvalidDataException("Выберите участок профиля.")
            End If
            Dim stepCount As Integer
            ' The step count is parsed as an invariant-culture integer, so "12" is accepted and
            ' "12.5" or "12,0" is rejected.
            If Not Integer.TryParse(designedStepCountText.Text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, stepCount) Then
                Throw New InvalidDataException("Число ступеней должно быть целым числом.")
            End If
            Dim thickness = ParseNumber(designedThicknessText, "Толщина участка")

            Dim segmentIndex As Integer
            Dim selectedSegment = FindDesignedSegment(designedProfileSegmentId, segmentIndex)
            ' Dirtiness is an ordinal text comparison against the baseline, so "1.5" against
            ' "1.50" counts as a change even though the value is the same.
            Dim landingWidthDirty = Not String.Equals(
                designedLandingWidthText.Text, designedLandingWidthBaseline, StringComparison.Ordinal)
            Dim editedLandingWidth As Double? = Nothing
            ' The landing width is parsed only for landings. A blank field gives Nothing, which
            ' means no explicit width.
            If selectedSegment IsNot Nothing AndAlso selectedSegment.Kind = BridgeConeStairDesignedSegmentKind.Landing Then
                editedLandingWidth = ParseDesignedLandingWidth()
            End If

            Dim landingWidthRecoveryCandidate As BridgeConeStairDesignParameters = Nothing
            ' When this returns True, the candidate comes from the controls rather than from the
            ' layout operations, and the normal path below is skipped entirely.
            If TryReadLandingWidthRecoveryCandidate(
                selectedSegment,
                landingWidthDirty,
                editedLandingWidth,
                stepCount,
                thickness,
                landingWidthRecoveryCandidate) Then
                Dim landingWidthRecoveryGeometry = RequirePreview(landingWidthRecoveryCandidate)
                PublishDesignedProfileCandidate(
                    landingWidthRecoveryCandidate,
                    landingWidthRecoveryGeometry,
                    designedProfileSegmentId,
                    designedProfileNodeId)
                Return
            End If

            Dim geometry As BridgeConeStairGeometryResult = Nothing
            ' This is the normal path. It uses the same argument order rule as in
            ' ApplyDesignedNode: geometry must be filled by the first argument before its resolved
            ' profile is read.
            Dim candidate =
                BridgeConeStairDesignedLayoutOperations.UpdateSegment(
                    ReadDesignedProfileOperationSource(False, True, geometry, False),
                    geometry.DesignedResolvedProfile,
                    designedProfileSegmentId,
                    stepCount,
                    thickness,
                    designedMarkText.Text)
            ' SetLandingWidth runs on top of UpdateSegment's result only when the width text
            ' changed. It reuses the resolved profile of the original geometry, and
            ' editedLandingWidth may be Nothing.
            If landingWidthDirty AndAlso selectedSegment IsNot Nothing AndAlso
                    selectedSegment.Kind = BridgeConeStairDesignedSegmentKind.Landing Then
                candidate = BridgeConeStairDesignedLayoutOperations.SetLandingWidth(
                    candidate, geometry.DesignedResolvedProfile, designedProfileSegmentId, editedLandingWidth)
            End If
            Dim candidateGeometry = RequirePreview(candidate)
            PublishDesignedProfileCandidate(candidate, candidateGeometry, designedProfileSegmentId, designedProfileNodeId)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Trims before testing, so a field holding only spaces also yields Nothing. Any other text
    ''' goes through ParseNumber with the field's label.
    ''' </summary>
    Private Function ParseDesignedLandingWidth() As Double?
        If designedLandingWidthText.Text.Trim().Length = 0 Then
            Return Nothing
        End If
        Return ParseNumber(designedLandingWidthText, "Ширина площадки")
    End Function

    ''' <summary>
    ''' Builds a candidate directly from the controls for one case. The preview must be stale, the
    ''' width text must have changed, and the selected landing must have a stored width below the
    ''' stair width. It returns True with the segment's step count, thickness, width and mark
    ''' written into the candidate. In every other case it returns False with candidate set to
    ''' Nothing. Example: with a stair width of 2.0 and a stored landing width of 1.6, a new width
    ''' of 2.2 gives a recovery candidate and 1.8 throws. A stored width of 2.0 returns False.
    ''' </summary>
    Private Function TryReadLandingWidthRecoveryCandidate(
            selectedSegment As BridgeConeStairDesignedLayoutSegmentParameters,
            landingWidthDirty As Boolean,
            landingWidth As Double?,
            stepCount As Integer,
            thickness As Double,
            ByRef candidate As BridgeConeStairDesignParameters) As Boolean
        candidate = Nothing
        ' If any of these conditions fails, the caller falls back to the normal UpdateSegment
        ' path.
        If Not previewStale OrElse Not landingWidthDirty OrElse selectedSegment Is Nothing OrElse
                selectedSegment.Kind <> BridgeConeStairDesignedSegmentKind.Landing OrElse
                Not selectedSegment.LandingWidth.HasValue Then
            Return False
        End If
        ' Pending node or endpoint edits would be folded silently into a candidate read from the
        ' controls, so they must be applied first.
        If DesignedNodeFieldsDirty() Then
            Throw New InvalidDataException("Сначала примените изменения выбранного узла.")
        End If
        If DesignedEndpointFieldsDirty() Then
            Throw New InvalidDataException("Сначала примените изменения отметок концов профиля.")
        End If
        ' The flag is held only for the ReadControls call. The Finally block clears it even when
        ' ReadControls throws.
        designedProfileOperationRead = True
        Try
            candidate = ReadControls(working.Stairs(currentIndex).Id, False, Nothing)
        Finally
            designedProfileOperationRead = False
        End Try
        ' A stored width that already reaches the stair width needs no recovery, so the candidate
        ' is dropped.
        If selectedSegment.LandingWidth.Value >= candidate.Width Then
            candidate = Nothing
            Return False
        End If
        ' A blank new width (Nothing) passes this check and clears the landing width in the
        ' candidate.
        If landingWidth.HasValue AndAlso landingWidth.Value < candidate.Width Then
            Throw New InvalidDataException("Ширина площадки не может быть меньше ширины лестницы.")
        End If
        ' Single throws unless exactly one segment has this id. ApplyDesignedSegment catches that
        ' exception and shows it.
        Dim candidateSegment = candidate.DesignedProfile.Layout.Segments.Single(
            Function(item) String.Equals(item.Id, designedProfileSegmentId, StringComparison.Ordinal))
        candidateSegment.StepCount = stepCount
        candidateSegment.Thickness = thickness
        candidateSegment.LandingWidth = landingWidth
        candidateSegment.Mark = designedMarkText.Text
        Return True
    End Function

    ''' <summary>
    ''' Widens every landing whose stored width is below the stair width up to the stair width.
    ''' Landings without a width, or already wider, are left as they are. Example: with a stair
    ''' width of 2.4, landings of 2.0, none and 3.0 become 2.4, none and 3.0.
    ''' </summary>
    Private Sub FitDesignedLandingWidths(sender As Object, e As EventArgs)
        Try
            ' The candidate is read from the controls, so unapplied profile edits would be mixed
            ' into it. The command refuses to run until they are applied.
            If DesignedNodeFieldsDirty() OrElse DesignedSegmentFieldsDirty() OrElse DesignedEndpointFieldsDirty() Then
                Throw New InvalidDataException("Сначала примените изменения на вкладке «Профиль».")
            End If
            ' Same flag pattern as in TryReadLandingWidthRecoveryCandidate. The flag is set only
            ' while ReadControls runs.
            designedProfileOperationRead = True
            Dim currentStair As BridgeConeStairDesignParameters
            Try
                currentStair = ReadControls(working.Stairs(currentIndex).Id, False, Nothing)
            Finally
                designedProfileOperationRead = False
            End Try
            If currentStair.DesignedProfile Is Nothing OrElse currentStair.DesignedProfile.Layout Is Nothing Then
                Throw New InvalidDataException("Редактируемый профиль не задан.")
            End If
            ' The segments are changed in place on the freshly read candidate, not on working, so
            ' nothing is stored until the publish step.
            For Each segment In currentStair.DesignedProfile.Layout.Segments
                If segment.Kind = BridgeConeStairDesignedSegmentKind.Landing AndAlso
                        segment.LandingWidth.HasValue AndAlso segment.LandingWidth.Value < currentStair.Width Then
                    segment.LandingWidth = currentStair.Width
                End If
            Next
            Dim geometry = RequirePreview(currentStair)
            PublishDesignedProfileCandidate(currentStair, geometry, designedProfileSegmentId, designedProfileNodeId)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Splits the selected flight. The source is read before the segment id is required, so a
    ''' failure to read the source is reported first.
    ''' </summary>
    Private Sub SplitDesignedFlight(sender As Object, e As EventArgs)
        Try
            Dim geometry As BridgeConeStairGeometryResult = Nothing
            Dim source = ReadDesignedProfileOperationSource(False, False, geometry, False)
            Dim segmentId = RequireDesignedSegmentId()
            Dim candidate = BridgeConeStairDesignedLayoutOperations.SplitFlight(
                source, geometry.DesignedResolvedProfile, segmentId)
            Dim candidateGeometry = RequirePreview(candidate)
            PublishDesignedProfileCandidate(candidate, candidateGeometry, segmentId, designedProfileNodeId)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a landing with the typed length and thickness. It then selects the new landing and
    ''' clears the node selection.
    ''' </summary>
    Private Sub InsertDesignedLanding(sender As Object, e As EventArgs)
        Try
            Dim landingLength = ParseNumber(designedLandingLengthText, "Длина площадки")
            Dim landingThickness = ParseNumber(designedLandingThicknessText, "Толщина площадки")
            Dim geometry As BridgeConeStairGeometryResult = Nothing
            Dim source = ReadDesignedProfileOperationSource(False, False, geometry, False)
            ' Segment ids are recorded before the insert so the new landing can be found
            ' afterwards as the first id that was not there before.
            Dim beforeIds = New HashSet(Of String)(source.DesignedProfile.Layout.Segments.Select(Function(item) item.Id), StringComparer.Ordinal)
            Dim candidate = BridgeConeStairDesignedLayoutOperations.InsertLanding(
                source, geometry.DesignedResolvedProfile, RequireDesignedSegmentId(), landingLength, landingThickness)
            ' First throws if InsertLanding added no new id. The catch block then reports the
            ' error.
            Dim newLandingId = candidate.DesignedProfile.Layout.Segments.First(Function(item) Not beforeIds.Contains(item.Id)).Id
            Dim candidateGeometry = RequirePreview(candidate)
            PublishDesignedProfileCandidate(candidate, candidateGeometry, newLandingId, Nothing)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs whenever the construction settings change. If the user has not entered a landing
    ''' thickness, the field is refilled with the current construction value. The preview is
    ''' refreshed in every case.
    ''' </summary>
    Private Sub DesignedConstructionConfigurationChanged(sender As Object, e As EventArgs)
        Dim landingThickness As Double
        If designedModeActive AndAlso Not designedLandingThicknessAuthored AndAlso
                currentIndex >= 0 AndAlso currentIndex < working.Stairs.Count AndAlso
                TryCurrentDesignedLandingThickness(working.Stairs(currentIndex), landingThickness) Then
            ' designedLandingThicknessUpdating is true only while the text is assigned
            ' programmatically.
            designedLandingThicknessUpdating = True
            designedLandingThicknessText.Text = FormatNumber(landingThickness)
            designedLandingThicknessUpdating = False
        End If
        RefreshStairPreview()
    End Sub

    ''' <summary>
    ''' Merges the selected segment with the next one, which must be of the same kind. The
    ''' properties come from the segment chosen in the property-source combo.
    ''' </summary>
    Private Sub MergeDesignedSegments(sender As Object, e As EventArgs)
        Try
            Dim geometry As BridgeConeStairGeometryResult = Nothing
            Dim source = ReadDesignedProfileOperationSource(False, False, geometry, False)
            Dim firstSegmentId = RequireDesignedSegmentId()
            Dim firstIndex As Integer
            ' The index comes from the layout stored for working.Stairs(currentIndex) and is then
            ' used to index the source layout.
            Dim firstSegment = FindDesignedSegment(firstSegmentId, firstIndex)
            ' When the last segment is selected there is no next segment, so index + 1 equals
            ' Count and the merge is refused.
            If firstSegment Is Nothing OrElse firstIndex + 1 >= source.DesignedProfile.Layout.Segments.Count Then
                Throw New InvalidDataException("Выбранный участок не имеет следующего участка того же типа.")
            End If
            Dim secondSegment = source.DesignedProfile.Layout.Segments(firstIndex + 1)
            If secondSegment.Kind <> firstSegment.Kind Then
                Throw New InvalidDataException("Объединяемые участки должны иметь одинаковый тип.")
            End If
            Dim propertySourceId = RequireDesignedPropertySourceId()
            ' The segment kind decides between the flight merge and the landing merge. Both
            ' receive the same ids and property source.
            Dim candidate = If(firstSegment.Kind = BridgeConeStairDesignedSegmentKind.Flight,
                BridgeConeStairDesignedLayoutOperations.MergeAdjacentFlights(
                    source, geometry.DesignedResolvedProfile, firstSegmentId, secondSegment.Id, propertySourceId),
                BridgeConeStairDesignedLayoutOperations.MergeAdjacentLandings(
                    source, geometry.DesignedResolvedProfile, firstSegmentId, secondSegment.Id, propertySourceId))
            Dim candidateGeometry = RequirePreview(candidate)
            PublishDesignedProfileCandidate(candidate, candidateGeometry, firstSegmentId, Nothing)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the selected landing and then selects a neighbouring flight. The previous segment is
    ''' preferred if it is a flight; otherwise the next one is used.
    ''' </summary>
    Private Sub DeleteDesignedLanding(sender As Object, e As EventArgs)
        Try
            Dim geometry As BridgeConeStairGeometryResult = Nothing
            Dim source = ReadDesignedProfileOperationSource(False, False, geometry, False)
            Dim landingId = RequireDesignedSegmentId()
            Dim landingIndex = source.DesignedProfile.Layout.Segments.FindIndex(
                Function(item) String.Equals(item.Id, landingId, StringComparison.Ordinal))
            Dim preferredFlightId As String = Nothing
            ' Example: deleting L in [F1, L, F2] prefers F1. In [L, F2] there is no previous
            ' segment, so F2 is chosen.
            If landingIndex > 0 AndAlso source.DesignedProfile.Layout.Segments(landingIndex - 1).Kind = BridgeConeStairDesignedSegmentKind.Flight Then
                preferredFlightId = source.DesignedProfile.Layout.Segments(landingIndex - 1).Id
            ElseIf landingIndex >= 0 AndAlso landingIndex + 1 < source.DesignedProfile.Layout.Segments.Count AndAlso
                    source.DesignedProfile.Layout.Segments(landingIndex + 1).Kind = BridgeConeStairDesignedSegmentKind.Flight Then
                preferredFlightId = source.DesignedProfile.Layout.Segments(landingIndex + 1).Id
            End If
            Dim candidate = BridgeConeStairDesignedLayoutOperations.DeleteLanding(
                source, geometry.DesignedResolvedProfile, landingId, RequireDesignedPropertySourceId())
            Dim candidateGeometry = RequirePreview(candidate)
            ' If the preferred flight no longer exists after the delete, the first segment is
            ' selected. This assumes the resulting layout still has at least one segment.
            If preferredFlightId Is Nothing OrElse Not candidate.DesignedProfile.Layout.Segments.Any(
                    Function(item) String.Equals(item.Id, preferredFlightId, StringComparison.Ordinal)) Then
                preferredFlightId = candidate.DesignedProfile.Layout.Segments(0).Id
            End If
            PublishDesignedProfileCandidate(candidate, candidateGeometry, preferredFlightId, Nothing)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the material pieces dialog for the selected landing. The landing's computed length is
    ''' taken from geometry.DesignedCompiledProfile.
    ''' </summary>
    Private Sub EditDesignedLandingMaterialPieces(sender As Object, e As EventArgs)
        Try
            Dim geometry As BridgeConeStairGeometryResult = Nothing
            Dim source = ReadDesignedProfileOperationSource(False, False, geometry, False)
            Dim selectedSegmentId = RequireDesignedSegmentId()
            Dim selectedSegment = source.DesignedProfile.Layout.Segments.FirstOrDefault(
                Function(item) String.Equals(item.Id, selectedSegmentId, StringComparison.Ordinal))
            If selectedSegment Is Nothing OrElse selectedSegment.Kind <> BridgeConeStairDesignedSegmentKind.Landing Then
                Throw New InvalidDataException("Выберите площадку проектного профиля.")
            End If
            ' The length comes from the compiled profile rather than the layout, so a landing with
            ' no compiled counterpart cannot be edited here.
            Dim compiledSegment = geometry.DesignedCompiledProfile.Segments.FirstOrDefault(
                Function(item) String.Equals(item.Id, selectedSegmentId, StringComparison.Ordinal))
            If compiledSegment Is Nothing Then
                Throw New InvalidDataException("Расчётная длина площадки недоступна.")
            End If
            Dim candidate As BridgeConeStairDesignParameters = Nothing
            Dim candidateGeometry As BridgeConeStairGeometryResult = Nothing
            ' The dialog calls this closure to commit pieces. Each call rebuilds and previews a
            ' candidate and overwrites the captured candidate and candidateGeometry. The last
            ' successful commit is what gets published.
            Dim commitPieces As Func(Of List(Of BridgeConeStairDesignedLandingMaterialPieceParameters), Boolean) =
                Function(pieces As List(Of BridgeConeStairDesignedLandingMaterialPieceParameters)) As Boolean
                    candidate = BridgeConeStairDesignedLayoutOperations.SetLandingMaterialPieces(
                        source, geometry.DesignedResolvedProfile, selectedSegmentId, pieces)
                    candidateGeometry = RequirePreview(candidate)
                    Return True
                End Function
            Using piecesDialog As New BridgeConeStairLandingMaterialPiecesDialog(
                    compiledSegment.Length, selectedSegment.Mark, selectedSegment.MaterialPieces, commitPieces)
                ' Closing the dialog without OK leaves the profile unchanged.
                If piecesDialog.ShowDialog(Me) <> DialogResult.OK Then
                    Return
                End If
            End Using
            ' If the dialog returned OK without a successful commit, nothing validated exists to
            ' publish.
            If candidate Is Nothing OrElse candidateGeometry Is Nothing Then
                Throw New InvalidDataException("Изменения материала площадки не были проверены.")
            End If
            PublishDesignedProfileCandidate(candidate, candidateGeometry, selectedSegmentId, designedProfileNodeId)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rounds the layout to the display precision chosen in the combo.
    ''' </summary>
    Private Sub RoundDesignedLayout(sender As Object, e As EventArgs)
        Try
            Dim geometry As BridgeConeStairGeometryResult = Nothing
            Dim source = ReadDesignedProfileOperationSource(False, False, geometry, False)
            Dim candidate = BridgeConeStairDesignedLayoutOperations.RoundLayout(
                source, geometry.DesignedResolvedProfile, DesignedDisplayPrecision())
            Dim candidateGeometry = RequirePreview(candidate)
            PublishDesignedProfileCandidate(candidate, candidateGeometry, designedProfileSegmentId, designedProfileNodeId)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when no stair is selected or the stair has no designed profile.
    ''' </summary>
    Private Function CurrentDesignedLayout() As BridgeConeStairDesignedLayoutParameters
        If currentIndex < 0 OrElse currentIndex >= working.Stairs.Count Then
            Return Nothing
        End If
        Dim profile = working.Stairs(currentIndex).DesignedProfile
        Return If(profile Is Nothing, Nothing, profile.Layout)
    End Function

    ''' <summary>
    ''' Looks up an interior node by exact ordinal id. A Nothing id or a missing layout gives
    ''' Nothing.
    ''' </summary>
    Private Function FindDesignedNode(id As String) As BridgeConeStairDesignedLayoutNodeParameters
        Dim layout = CurrentDesignedLayout()
        Return If(layout Is Nothing OrElse id Is Nothing, Nothing,
            layout.InteriorNodes.FirstOrDefault(Function(item) String.Equals(item.Id, id, StringComparison.Ordinal)))
    End Function

    ''' <summary>
    ''' Returns the matching segment and its position. When nothing matches, it returns Nothing and
    ''' index stays -1.
    ''' </summary>
    Private Function FindDesignedSegment(id As String, ByRef index As Integer) As BridgeConeStairDesignedLayoutSegmentParameters
        index = -1
        Dim layout = CurrentDesignedLayout()
        If layout Is Nothing OrElse id Is Nothing Then
            Return Nothing
        End If
        For i = 0 To layout.Segments.Count - 1
            If String.Equals(layout.Segments(i).Id, id, StringComparison.Ordinal) Then
                index = i
                Return layout.Segments(i)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The segment id is the Tag of the grid's current row. A missing row or Tag gives Nothing.
    ''' </summary>
    Private Function CurrentDesignedSegmentId() As String
        Return If(designedSegmentGrid.CurrentRow Is Nothing OrElse designedSegmentGrid.CurrentRow.Tag Is Nothing,
            Nothing, CStr(designedSegmentGrid.CurrentRow.Tag))
    End Function

    ''' <summary>
    ''' Blank and whitespace-only ids are rejected the same way as Nothing.
    ''' </summary>
    Private Function RequireDesignedSegmentId() As String
        Dim id = CurrentDesignedSegmentId()
        If String.IsNullOrWhiteSpace(id) Then
            Throw New InvalidDataException("Выберите участок профиля.")
        End If
        Return id
    End Function

    Private Function RequireDesignedPropertySourceId() As String
        Dim id = CurrentDesignedIdentity(designedPropertySourceCombo)
        If String.IsNullOrWhiteSpace(id) Then
            Throw New InvalidDataException("Выберите участок, из которого следует взять свойства.")
        End If
        Return id
    End Function

    Private Shared Function CurrentDesignedIdentity(combo As ComboBox) As String
        Dim selected = TryCast(combo.SelectedItem, DesignedProfileIdentityItem)
        Return If(selected Is Nothing, Nothing, selected.Id)
    End Function

    ''' <summary>
    ''' Selects the item whose id matches. If none matches, it uses fallbackIndex when that index is
    ''' in range; otherwise -1 clears the selection. Example: with 3 items, a missing id and a
    ''' fallback of 0, item 0 is selected.
    ''' </summary>
    Private Shared Sub SelectDesignedIdentity(combo As ComboBox, id As String, fallbackIndex As Integer)
        Dim selectedIndex = -1
        If id IsNot Nothing Then
            For index = 0 To combo.Items.Count - 1
                Dim item = TryCast(combo.Items(index), DesignedProfileIdentityItem)
                If item IsNot Nothing AndAlso String.Equals(item.Id, id, StringComparison.Ordinal) Then
                    selectedIndex = index
                    Exit For
                End If
            Next
        End If
        If selectedIndex < 0 AndAlso fallbackIndex >= 0 AndAlso fallbackIndex < combo.Items.Count Then
            selectedIndex = fallbackIndex
        End If
        combo.SelectedIndex = selectedIndex
    End Sub

    ''' <summary>
    ''' Accepts only 1 to 4 from the combo. Anything else, including "5" or no selection, gives 3.
    ''' </summary>
    Private Function DesignedDisplayPrecision() As Integer
        Dim result As Integer
        If designedDisplayPrecisionCombo.SelectedItem IsNot Nothing AndAlso
            Integer.TryParse(designedDisplayPrecisionCombo.SelectedItem.ToString(), result) AndAlso
            result >= 1 AndAlso result <= 4 Then
            Return result
        End If
        Return 3
    End Function

    ''' <summary>
    ''' Builds a format with digits optional decimals. Example: with 3 digits the format is "0.###",
    ''' so 2.0 prints "2" and 1.23456 prints "1.235".
    ''' </summary>
    Private Shared Function DisplayNumber(value As Double, digits As Integer) As String
        Return value.ToString("0." & New String("#"c, digits), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' For legacy monolithic stairs the thickness is the slab thickness plus the maximum riser
    ''' height; for example, 0.2 + 0.15 gives 0.35. Precast and steel stairs use the StepThickness
    ''' of the assembly configuration derived from the stair.
    ''' </summary>
    Private Shared Function DefaultDesignedLandingThickness(stair As BridgeConeStairDesignParameters) As Double
        Select Case stair.ConstructionType
            Case BridgeConeStairConstructionType.LegacyMonolithic
                Return stair.SlabThickness + stair.MaximumRiserHeight
            Case BridgeConeStairConstructionType.PrecastConcrete
                Return BridgeConeStairConstructionConverter.CreateDesignedAssemblyConfiguration(
                    stair).StepThickness
            Case BridgeConeStairConstructionType.Steel
                Return BridgeConeStairConstructionConverter.CreateDesignedAssemblyConfiguration(
                    stair).StepThickness
            Case Else
                Throw New InvalidDataException("Неизвестный тип конструкции лестницы.")
        End Select
    End Function

    ''' <summary>
    ''' Prefers the live value from the construction editor and falls back to the stored stair's
    ''' default when that value is unusable.
    ''' </summary>
    Private Function CurrentDesignedLandingThickness(stair As BridgeConeStairDesignParameters) As Double
        Dim result As Double
        If TryCurrentDesignedLandingThickness(stair, result) Then
            Return result
        End If
        Return DefaultDesignedLandingThickness(stair)
    End Function

    ''' <summary>
    ''' Legacy monolithic stairs never read the editor and always succeed with the default. For
    ''' other types, the editor's step thickness is accepted only if it is finite and positive. An
    ''' InvalidDataException from the editor gives False, while other exceptions propagate.
    ''' </summary>
    Private Function TryCurrentDesignedLandingThickness(
            stair As BridgeConeStairDesignParameters,
            ByRef result As Double) As Boolean
        If stair.ConstructionType = BridgeConeStairConstructionType.LegacyMonolithic Then
            result = DefaultDesignedLandingThickness(stair)
            Return True
        End If
        Try
            result = designedConstructionEditor.ReadConfiguration().StepThickness
            Return Not Double.IsNaN(result) AndAlso Not Double.IsInfinity(result) AndAlso result > 0.0
        Catch ex As InvalidDataException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds the support editor to its tab and wires its requests to the handlers below. The section
    ''' request is routed to ShowSectionCurrentTab.
    ''' </summary>
    Private Sub InitializeDesignedSupportEditor()
        designedSupportsPage.Controls.Add(designedSupportEditor)
        AddHandler designedSupportEditor.ApplyRequested, AddressOf ApplyDesignedSupport
        AddHandler designedSupportEditor.DeleteRequested, AddressOf DeleteDesignedSupport
        AddHandler designedSupportEditor.CreateLayoutRequested, AddressOf CreateDesignedSupportLayout
        AddHandler designedSupportEditor.ShowSectionRequested, Sub(sender As Object, e As EventArgs) ShowSectionCurrentTab()
        AddHandler designedSupportEditor.FitHeightRequested, AddressOf FitDesignedSupportHeight
    End Sub

    ''' <summary>
    ''' Without a designed profile, the editor is loaded empty, with LegacyMonolithic as a
    ''' placeholder construction type.
    ''' </summary>
    Private Sub LoadDesignedSupportEditor(
            stair As BridgeConeStairDesignParameters,
            Optional selectedSupportId As String = Nothing)
        If stair Is Nothing OrElse stair.DesignedProfile Is Nothing Then
            designedSupportEditor.LoadSupports(
                Nothing,
                Nothing,
                BridgeConeStairConstructionType.LegacyMonolithic,
                Nothing)
            Return
        End If
        designedSupportEditor.LoadSupports(
            stair.DesignedProfile.Supports,
            stair.DesignedProfile.Layout,
            stair.ConstructionType,
            selectedSupportId)
    End Sub

    ''' <summary>
    ''' Does nothing when no stair is selected. Otherwise it reads the stair with supports from the
    ''' controls, builds the preview and keeps the same support selected.
    ''' </summary>
    Private Sub ApplyDesignedSupport(sender As Object, e As EventArgs)
        If currentIndex < 0 OrElse currentIndex >= working.Stairs.Count Then
            Return
        End If
        Try
            Dim supportId = designedSupportEditor.SelectedSupportId
            Dim candidate = ReadControls(working.Stairs(currentIndex).Id, True, Nothing)
            Dim geometry = RequirePreview(candidate)
            PublishDesignedSupportCandidate(candidate, geometry, supportId)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the selected support. The stair is read while designedSupportReadPublishedOnly is
    ''' set. Its supports are then replaced by the editor's published list without the selected one,
    ''' and the result is published with no support selected.
    ''' </summary>
    Private Sub DeleteDesignedSupport(sender As Object, e As EventArgs)
        If currentIndex < 0 OrElse currentIndex >= working.Stairs.Count Then
            Return
        End If
        Try
            designedSupportReadPublishedOnly = True
            Dim candidate As BridgeConeStairDesignParameters
            Try
                candidate = ReadControls(working.Stairs(currentIndex).Id, True, Nothing)
            Finally
                designedSupportReadPublishedOnly = False
            End Try
            candidate.DesignedProfile.Supports = designedSupportEditor.ReadPublishedSupportsWithoutSelected()
            Dim geometry = RequirePreview(candidate)
            PublishDesignedSupportCandidate(candidate, geometry, Nothing)
        Catch ex As Exception
            ' The flag is cleared again on the error path, so it is false after every exit.
            designedSupportReadPublishedOnly = False
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fits the selected support's height through BridgeConeStairGeometry. RequirePreview is handed
    ''' over as the geometry builder, and baseGeometry is the reference.
    ''' </summary>
    Private Sub FitDesignedSupportHeight(sender As Object, e As EventArgs)
        If currentIndex < 0 OrElse currentIndex >= working.Stairs.Count Then
            Return
        End If
        Try
            Dim supportId = designedSupportEditor.SelectedSupportId
            Dim candidate = BridgeConeStairGeometry.FitDesignedSupportHeight(
                ReadControls(working.Stairs(currentIndex).Id, True, Nothing),
                baseGeometry,
                supportId,
                Function(value) RequirePreview(value))
            Dim geometry = RequirePreview(candidate)
            PublishDesignedSupportCandidate(candidate, geometry, supportId)
        Catch ex As Exception
            ' The failure is shown both inside the support editor and through ShowError.
            designedSupportEditor.ShowFitHeightFailure(ex.Message)
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts the stair's profile into an editable layout. The stair is stored directly in
    ''' working, and both editors are reloaded with the first segment selected. The supports tab is
    ''' then opened.
    ''' </summary>
    Private Sub CreateDesignedSupportLayout(sender As Object, e As EventArgs)
        If currentIndex < 0 OrElse currentIndex >= working.Stairs.Count Then
            Return
        End If
        Try
            Dim reference As BridgeConeStairGeometryResult = Nothing
            Dim candidate = BridgeConeStairDesignedLayoutOperations.CreateEditable(
                ReadDesignedProfileOperationSource(False, False, reference, False),
                reference.DesignedResolvedProfile)
            Dim geometry = RequirePreview(candidate)
            working.Stairs(currentIndex) = candidate
            LoadDesignedProfileEditor(candidate, geometry, candidate.DesignedProfile.Layout.Segments(0).Id, Nothing)
            LoadDesignedSupportEditor(candidate)
            ApplyBuiltPreview(candidate, geometry)
            editorTabs.SelectedTab = designedSupportsPage
            stairList.Refresh()
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the candidate at currentIndex, reloads the support editor with the given selection
    ''' and applies the built preview. Callers must have checked currentIndex, because
    ''' working.Stairs(currentIndex) is written without a bounds check.
    ''' </summary>
    Private Sub PublishDesignedSupportCandidate(
            candidate As BridgeConeStairDesignParameters,
            geometry As BridgeConeStairGeometryResult,
            selectedSupportId As String)
        working.Stairs(currentIndex) = candidate
        LoadDesignedSupportEditor(candidate, selectedSupportId)
        ApplyBuiltPreview(candidate, geometry)
        editorTabs.SelectedTab = designedSupportsPage
        stairList.Refresh()
    End Sub

    ''' <summary>
    ''' Routes the preview's section drag and handle-click events, and the editor tab changes, to
    ''' the profile drag handlers.
    ''' </summary>
    Private Sub InitializeDesignedProfileDrag()
        AddHandler preview.SectionDragStarted, AddressOf ProfileSectionDragStarted
        AddHandler preview.SectionDragMoved, AddressOf ProfileSectionDragMoved
        AddHandler preview.SectionDragFinished, AddressOf ProfileSectionDragFinished
        AddHandler preview.SectionDragCancelled, AddressOf ProfileSectionDragCancelled
        AddHandler preview.SectionHandleClicked, AddressOf ProfileSectionHandleClicked
        AddHandler editorTabs.SelectedIndexChanged, AddressOf ProfileEditorTabChanged
    End Sub

End Class
