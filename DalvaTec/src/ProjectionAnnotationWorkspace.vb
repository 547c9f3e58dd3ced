' Keeps an editable annotation draft for projection views, seeded from a basis that the host
' captures at construction. Each edit builds a whole new ProjectionAnnotationDocument from the
' current draft and hands it to AdoptDraft together with the annotation id to select. Overloads
' that take only a ProjectionKind turn it into a view id with LegacyCanonicalViewId and forward to
' the matching ById method. Apply methods update an existing annotation while keeping its exact
' witness points, and create one when the id is unknown. A set of pick fields tracks a multi-stage
' interactive pick; the repick guide reads them.
Imports DalvaTec.DrawingCore
Imports System.ComponentModel

Partial Friend NotInheritable Class ProjectionAnnotationWorkspace
Implements IDisposable

  ''' <summary>
  ''' Used once, in the constructor, through CaptureBasis; the workspace keeps the reference.
  ''' </summary>
  Private ReadOnly host As IProjectionAnnotationWorkspaceHost
  ''' <summary>
  ''' History holds whole documents rather than diffs; UndoValues and RedoValues hand these same
  ''' stack objects to callers.
  ''' </summary>
  Private ReadOnly undoValueStack As New Stack(Of ProjectionAnnotationDocument)
  Private ReadOnly redoValueStack As New Stack(Of ProjectionAnnotationDocument)
  ''' <summary>
  ''' Captured once in the constructor; its Annotations become the first draft.
  ''' </summary>
  Private basisValue As IProjectionAnnotationWorkspaceBasis
  ''' <summary>
  ''' Replaced as a whole on each edit, never mutated; every builder below reads its collections and
  ''' passes them on to a new document.
  ''' </summary>
  Private draftValue As ProjectionAnnotationDocument
  Private previewCandidateValue As IProjectionAnnotationWorkspaceCandidate
  ''' <summary>
  ''' Compared ordinally in the setter, so ids that differ only by case count as different
  ''' annotations.
  ''' </summary>
  Private currentAnnotationIdValue As String
  Private completedValue As Boolean
  Private disposedValue As Boolean
  ''' <summary>
  ''' The repick guide is produced only while this is LeaderAnchor or LevelAnchor.
  ''' </summary>
  Private pickStageValue As ProjectionElementPickStage
  Private pickMapValue As ProjectionPickMap
  Private pickPreviewCandidate As IProjectionAnnotationWorkspaceCandidate
  ''' <summary>
  ''' Exposed through FirstProjectionPickCandidate; the second candidate has no public accessor
  ''' here.
  ''' </summary>
  Private firstPickCandidateValue As ProjectionPickCandidate
  Private secondPickCandidateValue As ProjectionPickCandidate
  Private dimensionPlacementCandidateValue As IProjectionAnnotationWorkspaceCandidate
  Private leaderPickAnchorValue As ProjectionLeaderPickAnchor
  Private leaderPickTextValue As String
  Private levelPickOffsetValue As PaperPoint2
  Private levelPickDatumModeValue As ProjectionLevelDatumMode
  Private levelPickDatumElevationValue As Double
  Private freeTextPickTextValue As String
  Private pickViewId As String
  Private pickView As ProjectionKind
  Private pickAxis As SemanticAxis
  ''' <summary>
  ''' Nullable, so "no fallback axis" is a separate state from any SemanticAxis value.
  ''' </summary>
  Private pickAutoAxisFallback As SemanticAxis?
  Private pickOperationValue As ProjectionAnnotationPickOperation
  Private pickAnnotationIdValue As String
  Private pickDimensionTerminalValue As ProjectionDimensionTerminal
  ''' <summary>
  ''' Fixed end of the anchor repick guide; when it is Nothing, TryGetAnnotationAnchorRepickGuide
  ''' returns False.
  ''' </summary>
  Private anchorRepickPlacementValue As ProjectionAnnotationAnchorRepickPlacement

  ''' <summary>
  ''' Raised by the CurrentAnnotationId setter after the id has been stored, so handlers already see
  ''' the new value.
  ''' </summary>
  Friend Event StateChanged As EventHandler
  Friend Event BasisChanged As EventHandler

  ''' <summary>
  ''' Rejects a null host before any call on it. The basis goes through RequiredBasis, and its
  ''' Annotations seed the draft, so a new workspace starts with nothing changed from the basis.
  ''' </summary>
  Friend Sub New(host As IProjectionAnnotationWorkspaceHost)
    If host Is Nothing Then
      Throw New ArgumentNullException(NameOf(host))
    End If

    Me.host = host
    basisValue = RequiredBasis(host.CaptureBasis())
    draftValue = basisValue.Annotations
  End Sub


  Friend ReadOnly Property Basis As IProjectionAnnotationWorkspaceBasis
    Get
      Return basisValue
    End Get
  End Property

  Friend ReadOnly Property Draft As ProjectionAnnotationDocument
    Get
      Return draftValue
    End Get
  End Property

  Friend ReadOnly Property PreviewCandidate As IProjectionAnnotationWorkspaceCandidate
    Get
      Return previewCandidateValue
    End Get
  End Property

  ''' <summary>
  ''' Setting the same id again, null included, returns before any pick is cancelled and before
  ''' StateChanged is raised. Any other value cancels the projection pick before the switch, so pick
  ''' fields gathered for the old annotation are not applied to the new one.
  ''' </summary>
  Friend Property CurrentAnnotationId As String
    Get
      Return currentAnnotationIdValue
    End Get
    Set(value As String)
      ThrowIfUnavailable()
      If String.Equals(currentAnnotationIdValue, value, StringComparison.Ordinal) Then
        Return
      End If

      CancelProjectionPick()
      currentAnnotationIdValue = value
      RaiseEvent StateChanged(Me, EventArgs.Empty)
    End Set
  End Property

  ''' <summary>
  ''' Returns the live stack instead of a copy, so a push or pop by a caller changes the workspace's
  ''' history directly.
  ''' </summary>
  Friend ReadOnly Property UndoValues As Stack(Of ProjectionAnnotationDocument)
    Get
      Return undoValueStack
    End Get
  End Property

  Friend ReadOnly Property RedoValues As Stack(Of ProjectionAnnotationDocument)
    Get
      Return redoValueStack
    End Get
  End Property

  Friend ReadOnly Property IsCompleted As Boolean
    Get
      Return completedValue
    End Get
  End Property

  Friend ReadOnly Property PickStage As ProjectionElementPickStage
    Get
      Return pickStageValue
    End Get
  End Property

  Friend ReadOnly Property FirstProjectionPickCandidate As ProjectionPickCandidate
    Get
      Return firstPickCandidateValue
    End Get
  End Property

  Friend ReadOnly Property LeaderPickAnchor As ProjectionLeaderPickAnchor
    Get
      Return leaderPickAnchorValue
    End Get
  End Property

  ''' <summary>
  ''' Builds the rubber-band guide for moving an anchor. It returns False with guide Nothing when
  ''' the point or the placement is missing, or when no anchor stage is active. SideLevel placements
  ''' get a three-point elbow; every other kind gets a straight two-point segment from the cursor to
  ''' the fixed point.
  ''' </summary>
  Friend Function TryGetAnnotationAnchorRepickGuide(candidatePaperPoint As PaperPoint2,
                                                     ByRef guide As ProjectionAnnotationAnchorRepickGuide) As Boolean
    guide = Nothing
    ' Read into a local so the null check and the geometry below use the same placement object.
    Dim placement = anchorRepickPlacementValue
    If candidatePaperPoint Is Nothing OrElse placement Is Nothing OrElse
       (pickStageValue <> ProjectionElementPickStage.LeaderAnchor AndAlso
        pickStageValue <> ProjectionElementPickStage.LevelAnchor) Then
      Return False
    End If

    If placement.Kind = ProjectionAnnotationAnchorRepickKind.SideLevel Then
      ' The rise is worked out from the signed vertical gap between the fixed point and the
      ' cursor, together with the placement's RiseSign. For example, with the cursor at (10, 30)
      ' and FixedY = 50, the gap passed in is 20; if the renderer returns r, the elbow sits at y =
      ' 30 + r.
      Dim appliedRise = ProjectionSheetRenderer.SideLevelAppliedRise(
        placement.FixedY - candidatePaperPoint.Y,
        placement.RiseSign)
      Dim triggerY = candidatePaperPoint.Y + appliedRise
      ' Goes vertically from the cursor to triggerY, then horizontally to FixedX. With the example
      ' above and FixedX = 60, the points are (10, 30), (10, 30 + r) and (60, 30 + r).
      guide = New ProjectionAnnotationAnchorRepickGuide(
        New PaperPoint2() {
          candidatePaperPoint,
          New PaperPoint2(candidatePaperPoint.X, triggerY),
          New PaperPoint2(placement.FixedX, triggerY)})
    Else
      guide = New ProjectionAnnotationAnchorRepickGuide(
        New PaperPoint2() {candidatePaperPoint, New PaperPoint2(placement.FixedX, placement.FixedY)})
    End If

    Return True
  End Function

  ''' <summary>
  ''' Copies every collection of the draft unchanged and flips only the flag for showing automatic
  ''' dimensions; the current annotation stays selected.
  ''' </summary>
  Friend Sub SetAutomaticDimensions(value As Boolean)
    ThrowIfUnavailable()
    Dim document As New ProjectionAnnotationDocument(Draft.Bindings, Draft.Dimensions, Draft.Leaders, Draft.LevelMarks, Draft.FreeTexts, Draft.AutomaticDimensionOffsets, Draft.DimensionGroups, value)
    AdoptDraft(document, CurrentAnnotationId)
  End Sub

  Friend Function SetLinearDimension(annotationId As String,
                                     view As ProjectionKind,
                                     axis As SemanticAxis,
                                     firstReference As SourceElementReference,
                                     firstExtremum As SemanticExtremum,
                                     secondReference As SourceElementReference,
                                     secondExtremum As SemanticExtremum,
                                     offset As PaperPoint2,
                                     textOverride As String) As String
    ' Maps the ProjectionKind to its canonical view id so that old callers reach the same path as
    ' id-based callers.
    Return SetLinearDimensionById(
      annotationId,
      LegacyCanonicalViewId(view),
      view,
      axis,
      firstReference,
      firstExtremum,
      secondReference,
      secondExtremum,
      offset,
      textOverride)
  End Function

  Friend Function SetLinearDimensionById(annotationId As String,
                                         viewId As String,
                                         view As ProjectionKind,
                                         axis As SemanticAxis,
                                         firstReference As SourceElementReference,
                                         firstExtremum As SemanticExtremum,
                                         secondReference As SourceElementReference,
                                         secondExtremum As SemanticExtremum,
                                         offset As PaperPoint2,
                                         textOverride As String) As String
    ' Checks the target view before any document is built. No witnesses are passed on, so a
    ' dimension set this way has no exact anchor points, even when it replaces one that had them.
    EnsureSemanticAnnotationView(viewId, view)
    Return ReplaceLinearDimension(
      annotationId,
      viewId,
      view,
      axis,
      firstReference,
      firstExtremum,
      secondReference,
      secondExtremum,
      offset,
      textOverride,
      Nothing,
      Nothing)
  End Function

  Friend Function ApplyLinearDimensionFields(annotationId As String,
                                             view As ProjectionKind,
                                             axis As SemanticAxis,
                                             firstReference As SourceElementReference,
                                             firstExtremum As SemanticExtremum,
                                             secondReference As SourceElementReference,
                                             secondExtremum As SemanticExtremum,
                                             offset As PaperPoint2,
                                             textOverride As String) As String
    Return ApplyLinearDimensionFieldsById(
      annotationId,
      LegacyCanonicalViewId(view),
      view,
      axis,
      firstReference,
      firstExtremum,
      secondReference,
      secondExtremum,
      offset,
      textOverride)
  End Function

  ''' <summary>
  ''' Updates an existing dimension found by ordinal id. When none matches, the call becomes a plain
  ''' set, and a null id then gets a new GUID further on. Each end that already has a witness keeps
  ''' its stored source and extremum, and the caller may not change the source. Ends without a
  ''' witness take the values passed in.
  ''' </summary>
  Friend Function ApplyLinearDimensionFieldsById(annotationId As String,
                                                 viewId As String,
                                                 view As ProjectionKind,
                                                 axis As SemanticAxis,
                                                 firstReference As SourceElementReference,
                                                 firstExtremum As SemanticExtremum,
                                                 secondReference As SourceElementReference,
                                                 secondExtremum As SemanticExtremum,
                                                 offset As PaperPoint2,
                                                 textOverride As String) As String
    ThrowIfUnavailable()
    Dim existing = Draft.Dimensions.FirstOrDefault(Function(item) String.Equals(item.AnnotationId, annotationId, StringComparison.Ordinal))
    If existing Is Nothing Then
      Return SetLinearDimensionById(
        annotationId,
        viewId,
        view,
        axis,
        firstReference,
        firstExtremum,
        secondReference,
        secondExtremum,
        offset,
        textOverride)
    End If

    ' The retained witnesses are checked against the target view before the references are
    ' compared, so a move to an incompatible view fails even when the sources match.
    EnsureRetainedWitnessesCompatibleWithTarget(viewId, view, New ProjectionAnchorWitness() {existing.FirstWitness, existing.SecondWitness})
    Dim targetFirstReference = firstReference
    Dim targetFirstExtremum = firstExtremum
    Dim targetFirstWitness = existing.FirstWitness
    If existing.FirstWitness IsNot Nothing Then
      ' Rebuilds the stored source from the binding id so that it can be compared with the
      ' caller's reference.
      Dim existingFirstReference = BindingReference(existing.FirstFeature.BindingId)
      If Not ProjectionAnnotationEditing.ReferencesEqual(
        existingFirstReference,
        firstReference) Then
        Throw New InvalidOperationException("Источник первой точной точки нельзя изменить без явного перевыбора.")
      End If

      ' The stored reference and extremum win over the arguments, so an extremum passed for a
      ' witnessed end is silently ignored.
      targetFirstReference = existingFirstReference
      targetFirstExtremum = existing.FirstFeature.Extremum
    End If

    Dim targetSecondReference = secondReference
    Dim targetSecondExtremum = secondExtremum
    Dim targetSecondWitness = existing.SecondWitness
    If existing.SecondWitness IsNot Nothing Then
      Dim existingSecondReference = BindingReference(existing.SecondFeature.BindingId)
      If Not ProjectionAnnotationEditing.ReferencesEqual(
        existingSecondReference,
        secondReference) Then
        Throw New InvalidOperationException("Источник второй точной точки нельзя изменить без явного перевыбора.")
      End If

      targetSecondReference = existingSecondReference
      targetSecondExtremum = existing.SecondFeature.Extremum
    End If

    Return ReplaceLinearDimension(
      annotationId,
      viewId,
      view,
      axis,
      targetFirstReference,
      targetFirstExtremum,
      targetSecondReference,
      targetSecondExtremum,
      offset,
      textOverride,
      targetFirstWitness,
      targetSecondWitness)
  End Function

  ''' <summary>
  ''' Shared end point of the set and apply paths for linear dimensions. The resolved id is returned
  ''' so that callers learn a generated one.
  ''' </summary>
  Private Function ReplaceLinearDimension(annotationId As String,
                                          viewId As String,
                                          view As ProjectionKind,
                                          axis As SemanticAxis,
                                          firstReference As SourceElementReference,
                                          firstExtremum As SemanticExtremum,
                                          secondReference As SourceElementReference,
                                          secondExtremum As SemanticExtremum,
                                          offset As PaperPoint2,
                                          textOverride As String,
                                          firstWitness As ProjectionAnchorWitness,
                                          secondWitness As ProjectionAnchorWitness) As String
    ' Only Nothing causes generation, as a 32-digit hex GUID in "N" format. An empty or blank id
    ' passes through here and is rejected by CreateLinearDimensionDocument.
    Dim id = If(annotationId, Guid.NewGuid().ToString("N"))
    Dim document = CreateLinearDimensionDocument(
      id,
      viewId,
      view,
      axis,
      firstReference,
      firstExtremum,
      secondReference,
      secondExtremum,
      offset,
      textOverride,
      firstWitness,
      secondWitness)
    AdoptDraft(document, id)
    Return id
  End Function

  ''' <summary>
  ''' Validates the inputs and builds the next document with this dimension added or replaced.
  ''' Bindings are interned into a copied list, and everything other than bindings and dimensions is
  ''' carried over from the draft unchanged.
  ''' </summary>
  Private Function CreateLinearDimensionDocument(annotationId As String,
                                                 viewId As String,
                                                 view As ProjectionKind,
                                                 axis As SemanticAxis,
                                                 firstReference As SourceElementReference,
                                                 firstExtremum As SemanticExtremum,
                                                 secondReference As SourceElementReference,
                                                 secondExtremum As SemanticExtremum,
                                                 offset As PaperPoint2,
                                                 textOverride As String,
                                                 firstWitness As ProjectionAnchorWitness,
                                                 secondWitness As ProjectionAnchorWitness) As ProjectionAnnotationDocument
    ThrowIfUnavailable()
    If String.IsNullOrWhiteSpace(annotationId) Then
      Throw New ArgumentException("Не задан идентификатор размера.", NameOf(annotationId))
    End If
    If firstReference Is Nothing Then
      Throw New ArgumentNullException(NameOf(firstReference))
    End If
    If secondReference Is Nothing Then
      Throw New ArgumentNullException(NameOf(secondReference))
    End If
    If offset Is Nothing Then
      Throw New ArgumentNullException(NameOf(offset))
    End If
    ' Runs after the argument checks, so a null reference or offset is reported before any view
    ' problem.
    ValidateViewById(viewId, view)

    ' Ids are unique across kinds: a dimension may not reuse a leader's id. ReplaceLeader enforces
    ' the reverse.
    If Draft.Leaders.Any(Function(item) String.Equals(item.AnnotationId, annotationId, StringComparison.Ordinal)) Then
      Throw New InvalidOperationException("Идентификатор уже принадлежит выноске.")
    End If

    Dim existingGroupedDimension = Draft.Dimensions.FirstOrDefault(Function(item) String.Equals(item.AnnotationId, annotationId, StringComparison.Ordinal))
    ' When this replaces a dimension, ValidateGroupedDimensionReplacement checks the new view,
    ' axis and offset against the old one.
    If existingGroupedDimension IsNot Nothing Then
      ValidateGroupedDimensionReplacement(
        existingGroupedDimension,
        viewId,
        view,
        axis,
        offset)
    End If
    ' Works on a copy, so interning new bindings does not touch Draft.Bindings unless the new
    ' document is adopted.
    Dim bindings = New List(Of SourceElementBinding)(Draft.Bindings)
    ' The old binding ids are passed to InternReference, so a replaced dimension is offered its
    ' previous bindings.
    Dim firstBindingId = If(existingGroupedDimension Is Nothing, Nothing, existingGroupedDimension.FirstFeature.BindingId)
    Dim firstBinding = InternReference(firstReference, firstBindingId, bindings)
    Dim secondBindingId = If(existingGroupedDimension Is Nothing, Nothing, existingGroupedDimension.SecondFeature.BindingId)
    Dim secondBinding = InternReference(secondReference, secondBindingId, bindings)
    ' Both features use the same axis, so a linear dimension always measures along one axis
    ' between two extrema.
    Dim dimension = New ProjectionLinearDimensionIntent(
      annotationId,
      viewId,
      view,
      New SemanticFeatureReference(firstBinding, axis, firstExtremum),
      New SemanticFeatureReference(secondBinding, axis, secondExtremum),
      offset,
      textOverride,
      firstWitness,
      secondWitness)
    ' Drops the old entry by ordinal id and appends the new one, so a replaced dimension moves to
    ' the end of the list.
    Dim dimensions = Draft.Dimensions.Where(Function(item) Not String.Equals(item.AnnotationId, annotationId, StringComparison.Ordinal)).ToList()
    dimensions.Add(dimension)
    Return New ProjectionAnnotationDocument(bindings, dimensions, Draft.Leaders, Draft.LevelMarks, Draft.FreeTexts, Draft.AutomaticDimensionOffsets, Draft.DimensionGroups, Draft.ShowAutomaticDimensions)
  End Function

  Friend Function SetLeader(annotationId As String,
                            view As ProjectionKind,
                            reference As SourceElementReference,
                            axis As SemanticAxis,
                            extremum As SemanticExtremum,
                            offset As PaperPoint2,
                            text As String) As String
    ' Legacy overload that derives the canonical view id from the ProjectionKind.
    Return SetLeaderById(
      annotationId,
      LegacyCanonicalViewId(view),
      view,
      reference,
      axis,
      extremum,
      offset,
      text)
  End Function

  Friend Function SetLeaderById(annotationId As String,
                                viewId As String,
                                view As ProjectionKind,
                                reference As SourceElementReference,
                                axis As SemanticAxis,
                                extremum As SemanticExtremum,
                                offset As PaperPoint2,
                                text As String) As String
    ' Checks the view first, then replaces with no witness, which drops any exact anchor point of
    ' an existing leader.
    EnsureSemanticAnnotationView(viewId, view)
    Return ReplaceLeader(annotationId, viewId, view, reference, axis, extremum, offset, text, Nothing)
  End Function

  Friend Function ApplyLeaderFields(annotationId As String,
                                    view As ProjectionKind,
                                    reference As SourceElementReference,
                                    axis As SemanticAxis,
                                    extremum As SemanticExtremum,
                                    offset As PaperPoint2,
                                    text As String) As String
    Return ApplyLeaderFieldsById(
      annotationId,
      LegacyCanonicalViewId(view),
      view,
      reference,
      axis,
      extremum,
      offset,
      text)
  End Function

  ''' <summary>
  ''' Leader version of the dimension apply path, with one anchor. An unknown id falls back to a
  ''' plain set. A witnessed anchor keeps its stored source and extremum, and a different source
  ''' throws; the new axis, offset and text always apply.
  ''' </summary>
  Friend Function ApplyLeaderFieldsById(annotationId As String,
                                        viewId As String,
                                        view As ProjectionKind,
                                        reference As SourceElementReference,
                                        axis As SemanticAxis,
                                        extremum As SemanticExtremum,
                                        offset As PaperPoint2,
                                        text As String) As String
    ThrowIfUnavailable()
    Dim existing = Draft.Leaders.FirstOrDefault(Function(item) String.Equals(item.AnnotationId, annotationId, StringComparison.Ordinal))
    If existing Is Nothing Then
      Return SetLeaderById(
        annotationId,
        viewId,
        view,
        reference,
        axis,
        extremum,
        offset,
        text)
    End If

    ' Checks the kept witness against the target view before the source comparison below.
    EnsureRetainedWitnessesCompatibleWithTarget(viewId, view, New ProjectionAnchorWitness() {existing.AnchorWitness})
    Dim targetReference = reference
    Dim targetExtremum = extremum
    Dim targetWitness = existing.AnchorWitness
    If existing.AnchorWitness IsNot Nothing Then
      Dim existingReference = BindingReference(existing.AnchorFeature.BindingId)
      If Not ProjectionAnnotationEditing.ReferencesEqual(
        existingReference,
        reference) Then
        Throw New InvalidOperationException("Источник точной точки выноски нельзя изменить без явного перевыбора.")
      End If

      targetReference = existingReference
      targetExtremum = existing.AnchorFeature.Extremum
    End If

    Return ReplaceLeader(
      annotationId,
      viewId,
      view,
      targetReference,
      axis,
      targetExtremum,
      offset,
      text,
      targetWitness)
  End Function

  ''' <summary>
  ''' Validates and builds the next document with this leader added or replaced, then adopts it with
  ''' the leader selected. The id is resolved before the cross-kind check, so a generated GUID is
  ''' the id that gets tested.
  ''' </summary>
  Private Function ReplaceLeader(annotationId As String,
                                 viewId As String,
                                 view As ProjectionKind,
                                 reference As SourceElementReference,
                                 axis As SemanticAxis,
                                 extremum As SemanticExtremum,
                                 offset As PaperPoint2,
                                 text As String,
                                 anchorWitness As ProjectionAnchorWitness) As String
    ThrowIfUnavailable()
    If reference Is Nothing Then
      Throw New ArgumentNullException(NameOf(reference))
    End If
    If offset Is Nothing Then
      Throw New ArgumentNullException(NameOf(offset))
    End If
    ValidateViewById(viewId, view)

    Dim id = If(annotationId, Guid.NewGuid().ToString("N"))
    ' A leader may not take an id that already belongs to a dimension.
    If Draft.Dimensions.Any(Function(item) String.Equals(item.AnnotationId, id, StringComparison.Ordinal)) Then
      Throw New InvalidOperationException("Идентификатор уже принадлежит размеру.")
    End If

    Dim existingGroupedLeader = Draft.Leaders.FirstOrDefault(Function(item) String.Equals(item.AnnotationId, id, StringComparison.Ordinal))
    ' Copies the bindings and passes the old anchor binding id as a hint, as in the dimension
    ' path, so a replaced leader is offered its previous binding.
    Dim bindings = New List(Of SourceElementBinding)(Draft.Bindings)
    Dim anchorBindingId = If(existingGroupedLeader Is Nothing, Nothing, existingGroupedLeader.AnchorFeature.BindingId)
    Dim anchorBinding = InternReference(reference, anchorBindingId, bindings)
    Dim leader = New ProjectionLeaderIntent(
      id,
      viewId,
      view,
      New SemanticFeatureReference(anchorBinding, axis, extremum),
      offset,
      text,
      anchorWitness)
    ' Removes the old leader with this id and appends the new one, so edited leaders move to the
    ' end of the list.
    Dim leaders = Draft.Leaders.Where(Function(item) Not String.Equals(item.AnnotationId, id, StringComparison.Ordinal)).ToList()
    leaders.Add(leader)
    Dim document = New ProjectionAnnotationDocument(bindings, Draft.Dimensions, leaders, Draft.LevelMarks, Draft.FreeTexts, Draft.AutomaticDimensionOffsets, Draft.DimensionGroups, Draft.ShowAutomaticDimensions)
    AdoptDraft(document, id)
    Return id
  End Function

  ''' <summary>
  ''' Legacy overload that maps the view kind to its canonical view id.
  ''' </summary>
  Friend Function SetLevelMark(annotationId As String,
                               view As ProjectionKind,
                               reference As SourceElementReference,
                               anchorWitness As ProjectionAnchorWitness,
                               offset As PaperPoint2,
                               datumMode As ProjectionLevelDatumMode,
                               datumElevationMetres As Double) As String
    Return SetLevelMarkById(
      annotationId,
      LegacyCanonicalViewId(view),
      view,
      reference,
      anchorWitness,
      offset,
      datumMode,
      datumElevationMetres)
  End Function

  ''' <summary>
  ''' Unlike the dimension and leader set methods, this goes straight to ReplaceLevelMark without
  ''' EnsureSemanticAnnotationView, and the caller provides the anchor witness directly.
  ''' </summary>
  Friend Function SetLevelMarkById(annotationId As String,
                                   viewId As String,
                                   view As ProjectionKind,
                                   reference As SourceElementReference,
                                   anchorWitness As ProjectionAnchorWitness,
                                   offset As PaperPoint2,
                                   datumMode As ProjectionLevelDatumMode,
                                   datumElevationMetres As Double) As String
    Return ReplaceLevelMark(
      annotationId,
      viewId,
      view,
      reference,
      anchorWitness,
      offset,
      datumMode,
      datumElevationMetres)
  End Function

  ''' <summary>
  ''' Edits only the offset and the datum fields of a level mark. No source reference is taken here,
  ''' so the anchor cannot be changed through this method.
  ''' </summary>
  Friend Function ApplyLevelMarkFields(annotationId As String,
                                       view As ProjectionKind,
                                       offset As PaperPoint2,
                                       datumMode As ProjectionLevelDatumMode,
                                       datumElevationMetres As Double) As String
    Return ApplyLevelMarkFieldsById(
      annotationId,
      LegacyCanonicalViewId(view),
      view,
      offset,
      datumMode,
      datumElevationMetres)
  End Function
End Class
