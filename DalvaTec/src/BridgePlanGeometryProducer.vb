' Turns tagged ModelSpace plan entities of one bridge into a sorted ProjectionPlanGeometrySnapshot
' of plan features and quality issues. CaptureCore drives the pass. Each entity is matched to a
' role descriptor, resolved to the source model rows that own it, converted into a primitive, and
' kept as a candidate under a hashed stable key. Candidates sharing a key merge into one feature
' with optional anchor curves, unless any of them failed or disagrees on identity. Failures are
' recorded per source kind as owner semantic keys. ApplyOwnerCoverage spreads them to every owned
' feature sharing an owner and drops those features, so a partly broken owner yields no owned plan
' features of that kind.
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports DalvaTec.DrawingCore
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

''' <summary>
''' Holds only shared members, and its constructor is private, so code outside the class cannot
''' create an instance. All work starts at Capture or CaptureWithDeckOwners, which both funnel into
''' CaptureCore.
''' </summary>
Friend NotInheritable Class BridgePlanGeometryProducer

    ''' <summary>
    ''' Used as the sweep of a full ellipse and as the modulus that PositiveSweep normalises open
    ''' curve sweeps into.
    ''' </summary>
    Private Const TwoPi As Double = Math.PI * 2

    ''' <summary>
    ''' Every candidate is built with this one appearance: opaque black ARGB, lineweight 0.25, the
    ''' Continuous linetype at scale 1, and a fixed fingerprint string. All candidates in a group
    ''' therefore carry equal fingerprints, and GroupAppearance returns this same instance for every
    ''' feature.
    ''' </summary>
    Private Shared ReadOnly NeutralAppearance As ProjectionPlanAppearance =
        New ProjectionPlanAppearance(
            Color.Black.ToArgb(),
            0.25,
            "Continuous",
            1.0,
            "drawing-lab-plan-appearance-v1")

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Captures the capability-driven bridge-wide plan projection snapshot from source-native rows.
    ''' </summary>
    ''' <param name="scope">Exact bridge and support-axis scope.</param>
    ''' <param name="models">Current raw source rows only.</param>
    ''' <param name="planEntities">Tagged ModelSpace plan primitives in iterator order.</param>
    ''' <param name="globalLinetypeScale">System-level DWG global linetype scale.</param>
    ''' <returns>Feature-scoped plan source objects.</returns>
    Friend Shared Function Capture(
        ByVal scope As SupportScope,
        ByVal models As IEnumerable(Of SourceElementSnapshot),
        ByVal planEntities As IEnumerable(Of DwgEntity),
        ByVal Optional globalLinetypeScale As Double = 1.0
    ) As ProjectionPlanGeometrySnapshot
        ' Runs without a deck owner graph. Deck base plans then resolve only through a direct
        ' raw-id match against deck layer models, category subtype keys stay Nothing, and
        ' ApplyOwnerCoverage skips deck coverage validation.
        Return CaptureCore(scope, models, planEntities, Nothing)
    End Function

    Friend Shared Function CaptureWithDeckOwners(
        ByVal scope As SupportScope,
        ByVal models As IEnumerable(Of SourceElementSnapshot),
        ByVal planEntities As IEnumerable(Of DwgEntity),
        ByVal deckOwnersGraph As BridgeDeckPlanOwnerGraph,
        ByVal Optional globalLinetypeScale As Double = 1.0
    ) As ProjectionPlanGeometrySnapshot
        ' Unlike Capture, a graph is mandatory here. Passing it turns on deck coverage validation,
        ' lets deck plans fall back to graph lookup when no direct raw-id owner exists, and
        ' supplies category subtype keys.
        If deckOwnersGraph Is Nothing Then Throw New ArgumentNullException(NameOf(deckOwnersGraph))
        Return CaptureCore(scope, models, planEntities, deckOwnersGraph)
    End Function

    ''' <summary>
    ''' Runs in two phases. The first loop filters entities and turns each one into a candidate or
    ''' an omission issue, recording failed stable keys and failed owners as it goes. The second
    ''' loop groups candidates into features and chooses anchor curves. Owner coverage, the
    ''' top-contour suppression and the final filtering and ordering then run in that order, because
    ''' each later step reads the failed-owner state or feature set produced by the one before.
    ''' </summary>
    Private Shared Function CaptureCore(
        ByVal scope As SupportScope,
        ByVal models As IEnumerable(Of SourceElementSnapshot),
        ByVal planEntities As IEnumerable(Of DwgEntity),
        ByVal deckOwnersGraph As BridgeDeckPlanOwnerGraph
    ) As ProjectionPlanGeometrySnapshot
        If scope Is Nothing Then Throw New ArgumentNullException(NameOf(scope))
        If models Is Nothing Then Throw New ArgumentNullException(NameOf(models))
        If planEntities Is Nothing Then Throw New ArgumentNullException(NameOf(planEntities))

        ' Materialised once because every owner lookup below enumerates the models again. Null
        ' rows are rejected up front since those lookups dereference each row's Reference without
        ' checking it.
        Dim modelSnapshot As List(Of SourceElementSnapshot) = models.ToList()
        If modelSnapshot.Any(Function(item) item Is Nothing) Then
            Throw New ArgumentException("The model list contains an empty item.", NameOf(models))
        End If

        ' May swap a legacy-layer graph for an Unavailable one when the deck layer models do not
        ' fit its mapping. Owner lookups use the result, but subtype keys and the coverage flag
        ' below still read the graph exactly as passed in.
        Dim effectiveOwners As BridgeDeckPlanOwnerGraph =
            ResolveEffectiveDeckOwners(deckOwnersGraph, modelSnapshot)
        Dim candidates As New List(Of Candidate)()
        Dim issues As New List(Of ProjectionPlanGeometryQualityIssue)()
        ' Stable keys of candidates that failed at any step. One failed entity under a key later
        ' discards every sibling entity that shares the key.
        Dim failedCandidates As New HashSet(Of String)(StringComparer.Ordinal)
        ' Maps a source kind to the owner semantic keys whose plan geometry of that kind is
        ' incomplete. It is filled during candidate building and grouping, grown by
        ' ApplyOwnerCoverage, and then used to drop owned features.
        Dim failedOwnersBySourceKind As New Dictionary(Of ProjectionPlanSourceKind, HashSet(Of String))()
        For Each entity As DwgEntity In planEntities
            If entity Is Nothing Then
                ' Thrown outside any Try, so a null entity aborts the whole capture instead of
                ' becoming an omission issue.
                Throw New InvalidOperationException("The plan entity list contains an empty item.")
            End If
            Dim data As StructureElement = SupportDrawingSourceAdapter.ReadTaggedRecordStrict(entity)
            ' Entities with no tagged record, a record for another bridge, or a role without a
            ' descriptor are skipped silently and produce no issue. The bridge id on the record is
            ' trimmed before the ordinal comparison, but scope.BridgeId is not.
            If data Is Nothing Then
                Continue For
            End If
            If Not String.Equals((If(data.IdStructure, String.Empty)).Trim(), scope.BridgeId, StringComparison.Ordinal) Then
                Continue For
            End If
            Dim descriptor As RoleDescriptor = RoleDescriptor.ForRole(data.Name)
            If descriptor Is Nothing Then
                Continue For
            End If
            Dim rawId As String = (If(data.IdElement, String.Empty)).Trim()
            ' Without a raw id no stable key can be formed. OmittedIssue then reports the source
            ' as "<missing id>", and because the issue has no feature key it survives the final
            ' issue filter.
            If rawId.Length = 0 Then
                issues.Add(
                    OmittedIssue("plan-source-id", rawId,
                                 data.Name.ToString(), "persistent source id is missing"))
                Continue For
            End If
            ' Computed before owner resolution so that a failure at any later step can be recorded
            ' against the key and also suppress sibling entities that share it.
            Dim key As String = StableKey(scope, data.Name.ToString(), rawId)
            Dim categorySubtypeKey As String = ResolveCategorySubtypeKey(data.Name, rawId, deckOwnersGraph)
            Dim owner As OwnerResolution
            Try
                ' Only the exception types accepted by IsCandidateFailure become omission issues;
                ' any other exception escapes Capture. Malformed or missing fence and owner JSON
                ' ends up here. No owner is known in this case, so nothing is added to the
                ' failed-owner map for it.
                owner = ResolveOwner(data, descriptor, modelSnapshot, effectiveOwners)
            Catch ex As Exception
                If Not IsCandidateFailure(ex) Then Throw
                failedCandidates.Add(key)
                issues.Add(OmittedIssue("plan-source-unsupported", rawId,
                                        data.Name.ToString(), ex.Message))
                Continue For
            End Try
            ' Owned sources whose owner resolved cleanly are kept even when the entity or its
            ' layer is hidden. Visibility is checked only when ownership fell back to an AllOnly
            ' resolution that carries an issue message.
            If Not IsEligible(entity, descriptor, owner) Then
                failedCandidates.Add(key)
                MarkFailedOwner(failedOwnersBySourceKind, owner, descriptor.SourceKind)
                issues.Add(OmittedIssue("plan-source-hidden", rawId,
                                        data.Name.ToString(), "entity or layer is hidden or disabled"))
                Continue For
            End If
            Try
                ' Unsupported entity types and non-finite or off-plane curves throw
                ' InvalidDataException inside CreatePrimitive. That marks both the key and the
                ' resolved owners as failed, so other owned features of the same kind and owner
                ' are dropped later as well.
                Dim primitive As ProjectionPlanPrimitive = CreatePrimitive(entity, descriptor)
                candidates.Add(New Candidate(
                    key,
                    rawId,
                    data.Name.ToString(),
                    descriptor.SourceKind,
                    owner,
                    categorySubtypeKey,
                    NeutralAppearance,
                    entity.GetType().FullName,
                    primitive))
            Catch ex As Exception
                If Not IsCandidateFailure(ex) Then Throw
                failedCandidates.Add(key)
                MarkFailedOwner(failedOwnersBySourceKind, owner, descriptor.SourceKind)
                issues.Add(OmittedIssue("plan-source-unsupported", rawId,
                                        data.Name.ToString(), ex.Message))
            End Try
        Next

        Dim features As New List(Of ProjectionPlanGeometryFeature)()
        ' GroupBy keeps the order in which keys first appear and the input order within each
        ' group. "first" is therefore the earliest entity met for the key, and its identity fields
        ' represent the whole feature.
        For Each group As IGrouping(Of String, Candidate) In candidates.GroupBy(Function(item) item.StableKey, StringComparer.Ordinal)
            Dim ordered As Candidate() = group.ToArray()
            Dim first As Candidate = ordered(0)
            Dim primitives As ProjectionPlanPrimitive()
            Dim anchorCurves As ProjectionPlanAnchorCurve()
            ' When any entity under the key failed, the successful siblings are not published
            ' either. Their owners are marked failed so that related owned features of the same
            ' kind are withdrawn too.
            If failedCandidates.Contains(group.Key) Then
                For Each missedCandidate As Candidate In ordered
                    MarkFailedOwner(failedOwnersBySourceKind, missedCandidate.Owner, missedCandidate.SourceKind)
                Next
                Continue For
            End If
            ' Every candidate is compared with the first one. A single mismatch in kind, role,
            ' owner, subtype key or runtime type drops the whole group and fails all of its
            ' owners.
            If ordered.Any(Function(item) Not first.HasCompatibleIdentity(item)) Then
                issues.Add(OmittedIssue(
                    "plan-source-conflict",
                    first.RawNativeId,
                    first.SourceRole,
                    "group identity disagreement"))
                For Each conflictedCandidate As Candidate In ordered
                    MarkFailedOwner(failedOwnersBySourceKind, conflictedCandidate.Owner, conflictedCandidate.SourceKind)
                Next
                Continue For
            End If
            ' Sorting by each primitive's revision hash makes the primitive order independent of
            ' the order in which entities were iterated, so identical drawings give identical
            ' features.
            primitives = ordered.Select(Function(item) item.Primitive).
                OrderBy(Function(item) PrimitiveKey(item), StringComparer.Ordinal).
                ToArray()
            anchorCurves = Array.Empty(Of ProjectionPlanAnchorCurve)()
            ' Axis centerlines get an anchor only when exactly one entity carries the key and its
            ' primitive is a line, an arc or an open polyline. The final flag is False for the
            ' bridge axis and True for the pillar, pillar-beam, pile and grillage axes.
            If IsCenterlineAxis(first.SourceKind, first.SourceRole) Then
                If ordered.Length > 1 Then
                    issues.Add(New ProjectionPlanGeometryQualityIssue(
                        "plan-axis-centerline-ambiguous",
                        "У оси «" & first.RawNativeId & "» (" & first.SourceRole &
                        ") найдено несколько исходных элементов; точная привязка к оси недоступна.",
                        first.StableKey))
                ElseIf primitives.Length = 1 AndAlso IsSupportedCenterline(primitives(0)) Then
                    anchorCurves = {New ProjectionPlanAnchorCurve(
                        "axis-centerline",
                        primitives(0),
                        Not String.Equals(first.SourceRole,
                                          StructureElement.typeObject.axisBridge.ToString(),
                                          StringComparison.Ordinal))}
                End If
            ElseIf IsBeamPlanContour(first.SourceKind, first.SourceRole, first.Owner) Then
                If ordered.Length > 1 Then
                    issues.Add(New ProjectionPlanGeometryQualityIssue(
                        "plan-beam-contour-ambiguous",
                        "У контура балки «" & first.RawNativeId &
                        "» найдено несколько исходных элементов; точная привязка к контуру недоступна.",
                        first.StableKey))
                ElseIf primitives.Length = 1 Then
                    Dim polyline As ProjectionPlanPolylinePrimitive = TryCast(primitives(0), ProjectionPlanPolylinePrimitive)
                    If polyline IsNot Nothing AndAlso polyline.Closed Then
                        anchorCurves = {New ProjectionPlanAnchorCurve(
                            "beam-plan-contour",
                            primitives(0),
                            False)}
                    End If
                End If
            ElseIf ordered.Length = 1 AndAlso primitives.Length = 1 AndAlso
                   IsUnambiguousStraightPrimitive(primitives(0)) Then
                anchorCurves = {New ProjectionPlanAnchorCurve(
                    "source-straight",
                    primitives(0),
                    False)}
            End If
            ' Identity fields come from the first candidate, which the compatibility check has
            ' already shown to agree with the rest of the group. Appearance is the only value
            ' combined across the group.
            features.Add(New ProjectionPlanGeometryFeature(
                first.StableKey,
                first.RawNativeId,
                first.SourceRole,
                first.SourceKind,
                first.Owner.Mode,
                first.Owner.SemanticKeys,
                GroupAppearance(ordered),
                primitives,
                anchorCurves,
                first.CategorySubtypeKey))
            ' The owner fallback message is tied to the feature's stable key. It is therefore
            ' published only if the feature survives coverage and suppression.
            If first.Owner.IssueMessage IsNot Nothing Then
                issues.Add(New ProjectionPlanGeometryQualityIssue(
                    "plan-owner-ambiguous",
                    first.Owner.IssueMessage,
                    first.StableKey))
            End If
        Next

        ' Must run after all features exist, because coverage checks and failure propagation look
        ' across features that share owners.
        features = ApplyOwnerCoverage(
            features,
            failedOwnersBySourceKind,
            modelSnapshot,
            deckOwnersGraph IsNot Nothing,
            issues)

        ' Owners that already have a special plan contour with an exact owner. The filter below
        ' drops exact top contours of the same owner key. For example, a beam owner that has both
        ' a beamPlanContour and a counterTopBeam keeps only the contour. Index 0 is the only key
        ' an exact owner holds.
        Dim supportedDirectOwners As HashSet(Of String) = New HashSet(Of String)(
            features.Where(Function(feature) feature.SourceKind = ProjectionPlanSourceKind.SpecialPlan AndAlso
                                             feature.OwnershipMode = ProjectionPlanOwnershipMode.ExactOwners).
                Select(Function(feature) feature.OwnerSemanticKeys(0)),
            StringComparer.Ordinal)
        features = features.Where(
            Function(feature) feature.SourceKind <> ProjectionPlanSourceKind.TopContour OrElse
                              feature.OwnershipMode <> ProjectionPlanOwnershipMode.ExactOwners OrElse
                              Not supportedDirectOwners.Contains(feature.OwnerSemanticKeys(0))).
            OrderBy(Function(feature) feature.StableKey, StringComparer.Ordinal).
            ToList()
        Dim featureKeys As HashSet(Of String) = New HashSet(Of String)(
            features.Select(Function(feature) feature.StableKey), StringComparer.Ordinal)
        ' Issues tied to a feature that was dropped are removed, while issues with no feature key
        ' are kept. The ordinal sort by code, message and key gives a stable order independent of
        ' input order.
        issues = issues.
            Where(Function(issue) issue.FeatureStableKey Is Nothing OrElse featureKeys.Contains(issue.FeatureStableKey)).
            OrderBy(Function(issue) issue.Code, StringComparer.Ordinal).
            ThenBy(Function(issue) issue.Message, StringComparer.Ordinal).
            ThenBy(Function(issue) If(issue.FeatureStableKey, String.Empty), StringComparer.Ordinal).
            ToList()
        Return New ProjectionPlanGeometrySnapshot(features, issues)
    End Function

    ''' <summary>
    ''' Converts one entity into a plan primitive, or throws InvalidDataException, which CaptureCore
    ''' treats as a per-candidate failure. Descriptors flagged as custom outline accept only the two
    ''' authored plan entity types. Every other role is dispatched on the concrete DWG type.
    ''' </summary>
    Private Shared Function CreatePrimitive(
        ByVal entity As DwgEntity,
        ByVal descriptor As RoleDescriptor
    ) As ProjectionPlanPrimitive
        If descriptor.CustomOutline Then
            Dim beamPlan As BridgeBeamPlanEntity = TryCast(entity, BridgeBeamPlanEntity)
            If beamPlan IsNot Nothing Then Return OutlinePrimitive(beamPlan.Outline)
            Dim monolith As BridgeMonolithPlanEntity = TryCast(entity, BridgeMonolithPlanEntity)
            If monolith IsNot Nothing Then Return OutlinePrimitive(monolith.Outline)
            Throw New InvalidDataException("The authored special contour has an unsupported entity type.")
        End If

        Dim line As DwgLine = TryCast(entity, DwgLine)
        If line IsNot Nothing Then
            Return New ProjectionPlanLinePrimitive(Point(line.StartPoint), Point(line.EndPoint))
        End If
        Dim polyline As DwgPolyline = TryCast(entity, DwgPolyline)
        If polyline IsNot Nothing Then
            ' Two-dimensional vertices are lifted to the polyline's Elevation. A plane normal of
            ' +Z is passed only when some vertex has a non-zero bulge; an all-straight polyline
            ' gets Nothing.
            Dim vertices As New List(Of ProjectionPlanPolylineVertex)(polyline.Count)
            Dim hasBulge As Boolean
            For Each vertex As BugleVector2D In polyline
                Dim bulge As Double = vertex.Bugle
                hasBulge = hasBulge OrElse bulge <> 0
                vertices.Add(New ProjectionPlanPolylineVertex(
                    New ModelPoint3(vertex.Vertex.X, vertex.Vertex.Y, polyline.Elevation),
                    bulge))
            Next
            Return New ProjectionPlanPolylinePrimitive(
                vertices,
                polyline.Closed,
                If(hasBulge, New ModelPoint3(0, 0, 1), Nothing))
        End If
        Dim polyline3 As DwgPolyline3D = TryCast(entity, DwgPolyline3D)
        If polyline3 IsNot Nothing Then
            ' Vertices keep their own Z values and get bulge 0, so a 3D polyline is always
            ' straight segments with no normal.
            Return New ProjectionPlanPolylinePrimitive(
                polyline3.Select(Function(item) New ProjectionPlanPolylineVertex(Point(item), 0)),
                polyline3.Closed,
                Nothing)
        End If
        Dim arc As DwgArc = TryCast(entity, DwgArc)
        If arc IsNot Nothing Then
            ' Only the angles are checked for finiteness. The arc is then described by centre, a
            ' +Z normal, a +X reference direction, radius, start angle and full sweep angle.
            If Not IsFinite(arc.StartAngle) OrElse Not IsFinite(arc.EndAngle) OrElse
               Not IsFinite(arc.FullAngle) Then
                Throw New InvalidDataException("The arc parameters are not finite.")
            End If
            Return New ProjectionPlanArcPrimitive(
                Point(arc.Center),
                New ModelPoint3(0, 0, 1),
                New ModelPoint3(1, 0, 0),
                arc.Radius,
                arc.StartAngle,
                arc.FullAngle)
        End If
        Dim circle As DwgCircle = TryCast(entity, DwgCircle)
        If circle IsNot Nothing Then
            Return New ProjectionPlanCirclePrimitive(
                Point(circle.Center),
                New ModelPoint3(0, 0, 1),
                circle.Radius)
        End If
        Dim ellipse As DwgEllipse = TryCast(entity, DwgEllipse)
        If ellipse IsNot Nothing Then
            Dim axis As Vector3D = ellipse.MajorAxe
            Dim minorRatio As Double = ellipse.MinorRatio
            ' Accepts only an ellipse lying in the XY plane. The major axis must be finite with Z
            ' exactly 0 and not of zero length, the minor ratio must lie in (0, 1], and both
            ' parameters must be finite. A closed ellipse sweeps 2π, and an open one sweeps the
            ' positive difference from PositiveSweep.
            If Not IsFinite(axis.X) OrElse Not IsFinite(axis.Y) OrElse
               Not IsFinite(axis.Z) OrElse axis.Z <> 0 OrElse
               (axis.X = 0 AndAlso axis.Y = 0) OrElse Not IsFinite(minorRatio) OrElse
               minorRatio <= 0 OrElse minorRatio > 1 OrElse
               Not IsFinite(ellipse.StartParam) OrElse Not IsFinite(ellipse.EndParam) Then
                Throw New InvalidDataException("The ellipse is not a finite XY ellipse with a supported minor ratio.")
            End If
            Return New ProjectionPlanEllipsePrimitive(
                Point(ellipse.Center),
                Point(axis),
                Point(ellipse.MinorAxe),
                ellipse.StartParam,
                If(ellipse.IsEllipse, TwoPi, PositiveSweep(ellipse.StartParam, ellipse.EndParam)))
        End If
        Throw New InvalidDataException("The plan entity type is unsupported.")
    End Function

    ''' <summary>
    ''' Authored outlines are flattened to Z = 0, forced closed and given zero bulges. A null
    ''' outline throws; a short outline does not, and vertex count is checked only later by
    ''' IsQualifyingDeckFootprint for deck footprints.
    ''' </summary>
    Private Shared Function OutlinePrimitive(
        ByVal points As IEnumerable(Of Vector2D)
    ) As ProjectionPlanPolylinePrimitive
        If points Is Nothing Then Throw New InvalidDataException("The authored contour has no vertices.")
        Return New ProjectionPlanPolylinePrimitive(
            points.Select(Function(item) New ProjectionPlanPolylineVertex(
                New ModelPoint3(item.X, item.Y, 0), 0)),
            True,
            Nothing)
    End Function

    Private Shared Function CreateAppearance(
        ByVal entity As DwgEntity,
        ByVal globalLinetypeScale As Double
    ) As ProjectionPlanAppearance
        If entity.Color = CadColor.ByBlock Then
            Throw New InvalidDataException("ByBlock color is unsupported for a direct ModelSpace entity.")
        End If
        If entity.Color = CadColor.Background Then
            Throw New InvalidDataException("Background color is unsupported for a direct ModelSpace entity.")
        End If
        Dim rawLinetype As DwgLinetype = entity.Linetype
        If IsByBlock(rawLinetype) Then
            Throw New InvalidDataException("ByBlock linetype is unsupported for a direct ModelSpace entity.")
        End If
        If entity.Lineweight = Lineweight.WEIGHT_BY_BLOCK Then
            Throw New InvalidDataException("ByBlock lineweight has no physical millimetre value.")
        End If
        Dim layer As DwgLayer = entity.Layer
        If layer IsNot Nothing Then
            If layer.Color = CadColor.ByBlock Then
                Throw New InvalidDataException("A ByBlock layer color has no direct owner context.")
            End If
            If entity.Color = CadColor.ByLayer AndAlso layer.Color = CadColor.Background Then
                Throw New InvalidDataException("An effective Background layer color is unsupported.")
            End If
        End If

        Dim layerColor As Color = Color.Black
        If layer IsNot Nothing Then
            Dim alpha As Integer = layer.Transparency.Value
            If alpha < 0 OrElse alpha > 255 Then
                Throw New InvalidDataException("Layer transparency requires an unavailable owner context.")
            End If
            layerColor = Color.FromArgb(
                alpha,
                CadColor.VisualColor(layer.Color, True, True, True))
        End If
        Dim effectiveColor As Color = DrawingConsts.EntityColor(
            entity.Color,
            entity.Transparency,
            layer,
            Color.Black,
            layerColor,
            True,
            True,
            True)
        Dim effectiveLinetype As DwgLinetype =
            DrawingConsts.EntityLinetype(entity, CType(Nothing, DwgLinetype))
        Dim effectiveLinetypeName As String =
            If(effectiveLinetype Is Nothing, "Continuous", effectiveLinetype.Name)
        If String.IsNullOrWhiteSpace(effectiveLinetypeName) OrElse IsByBlock(effectiveLinetype) Then
            Throw New InvalidDataException("The effective linetype cannot be resolved.")
        End If
        ValidateEffectiveLinetype(effectiveLinetype)
        Dim entityLinetypeScale As Double = entity.LinetypeScale
        If Not IsFinite(entityLinetypeScale) Then
            Throw New InvalidDataException("The entity linetype scale is invalid.")
        End If
        Dim combinedLinetypeScale As Double = entityLinetypeScale * globalLinetypeScale
        If Not IsFinite(combinedLinetypeScale) Then
            Throw New InvalidDataException("The effective linetype scale is invalid.")
        End If
        If combinedLinetypeScale <= 0 Then combinedLinetypeScale = 1.0
        Dim lineweightCode As Integer = ResolveLineweightCode(entity, layer)
        Return New ProjectionPlanAppearance(
            effectiveColor.ToArgb(),
            lineweightCode / 100.0,
            effectiveLinetypeName,
            combinedLinetypeScale,
            AppearanceFingerprint(
                entity, layer, rawLinetype, effectiveLinetype, globalLinetypeScale, True))
    End Function

    Private Shared Function ResolveLineweightCode(
        ByVal entity As DwgEntity,
        ByVal layer As DwgLayer
    ) As Integer
        Dim weightCode As Integer = CInt(entity.Lineweight)
        If weightCode = CInt(Lineweight.WEIGHT_BY_BLOCK) Then
            Throw New InvalidDataException("ByBlock lineweight is unsupported.")
        End If
        If weightCode = CInt(Lineweight.WEIGHT_BY_LAYER) Then
            weightCode = CInt(If(layer Is Nothing, DrawingConsts.DefaultLineWeight, layer.Lineweight))
        End If
        If weightCode < 0 Then weightCode = CInt(DrawingConsts.DefaultLineWeight)
        If weightCode < 0 OrElse Not [Enum].IsDefined(GetType(Lineweight), weightCode) Then
            Throw New InvalidDataException("The physical lineweight cannot be resolved.")
        End If
        Return weightCode
    End Function

    Private Shared Function AppearanceFingerprint(
        ByVal entity As DwgEntity,
        ByVal layer As DwgLayer,
        ByVal rawLinetype As DwgLinetype,
        ByVal effectiveLinetype As DwgLinetype,
        ByVal globalLinetypeScale As Double,
        ByVal Optional includeDisplayState As Boolean = True
    ) As String
        Return HashPayload(Sub(writer)
                               writer.Write("projection-plan-appearance-v2")
                               writer.Write(entity.GetType().FullName)
                               writer.Write(entity.Color.ToCompressValue())
                               writer.Write(entity.Transparency.Value)
                               writer.Write(CInt(entity.Lineweight))
                               WriteNumber(writer, entity.LinetypeScale)
                               WriteNumber(writer, globalLinetypeScale)
                               If includeDisplayState Then
                                   writer.Write(entity.IsVisible)
                                   writer.Write(entity.IsEnable)
                               End If
                               writer.Write(entity.IsBackgroud)
                               writer.Write(CInt(DrawingConsts.DefaultLineWeight))
                               WriteEntityAppearanceState(writer, entity)
                               WriteLinetype(writer, rawLinetype)
                               writer.Write(layer IsNot Nothing)
                               If layer IsNot Nothing Then
                                   writer.Write(If(layer.Name, String.Empty))
                                   writer.Write(layer.Color.ToCompressValue())
                                   writer.Write(layer.Transparency.Value)
                                   writer.Write(CInt(layer.Lineweight))
                                   If includeDisplayState Then
                                       writer.Write(layer.Visible)
                                       writer.Write(layer.Enable)
                                   End If
                                   writer.Write(layer.Plottable)
                                   WriteLinetype(writer, layer.Linetype)
                               End If
                               WriteLinetype(writer, effectiveLinetype)
                           End Sub)
    End Function

    ''' <summary>
    ''' Returns the first appearance unchanged when all fingerprints match. Otherwise the visual
    ''' values still come from the first item, and a new fingerprint hashes the count plus the
    ''' ordinally sorted fingerprints. For example, fingerprints {b, a} and {a, b} give the same
    ''' hash.
    ''' </summary>
    Private Shared Function GroupAppearance(
        ByVal items As IReadOnlyList(Of Candidate)
    ) As ProjectionPlanAppearance
        Dim first As ProjectionPlanAppearance = items(0).Appearance
        Dim stateFingerprints As String() = items.Select(
            Function(item) item.Appearance.SourceStateFingerprint).ToArray()
        If stateFingerprints.All(
            Function(value) String.Equals(value, first.SourceStateFingerprint, StringComparison.Ordinal)) Then
            Return first
        End If
        Array.Sort(stateFingerprints, StringComparer.Ordinal)
        Dim fingerprint As String = HashPayload(
            Sub(writer)
                writer.Write("projection-plan-appearance-source-states-v1")
                writer.Write(stateFingerprints.Length)
                For Each stateFingerprint As String In stateFingerprints
                    writer.Write(stateFingerprint)
                Next
            End Sub)
        Return New ProjectionPlanAppearance(
            first.EffectiveColorArgb,
            first.EffectiveLineweightMillimetres,
            first.EffectiveLinetypeName,
            first.EffectiveLinetypeScale,
            fingerprint)
    End Function

    Private Shared Sub WriteLinetype(
        ByVal writer As BinaryWriter,
        ByVal value As DwgLinetype
    )
        writer.Write(value IsNot Nothing)
        If value Is Nothing Then Return
        writer.Write(If(value.Name, String.Empty))
        writer.Write(If(value.Description, String.Empty))
        Dim pattern As LinetypePattern = value.LinetypePattern
        writer.Write(pattern IsNot Nothing)
        If pattern Is Nothing Then Return
        writer.Write(pattern.Count)
        For patternIndex As Integer = 0 To pattern.Count - 1
            Dim item As LinetypePatternItem = pattern(patternIndex)
            WriteNumber(writer, item.DashDotLength)
            writer.Write(CInt(item.ElementType))
            writer.Write(item.IsAbsoluteRotation)
            writer.Write(item.IsShape)
            writer.Write(item.IsSimpleDashDot)
            writer.Write(item.IsTextString)
            WriteNumber(writer, item.Height)
            WriteNumber(writer, item.Rotation)
            WriteNumber(writer, item.Scale)
            WriteNumber(writer, item.XOffset)
            WriteNumber(writer, item.YOffset)
            writer.Write(If(item.Filename, String.Empty))
            writer.Write(If(item.Style, String.Empty))
            writer.Write(If(item.TextString, String.Empty))
            writer.Write(CInt(item.ShapeNumber))
        Next
    End Sub

    Private Shared Sub ValidateEffectiveLinetype(
        ByVal value As DwgLinetype
    )
        If value Is Nothing OrElse value.LinetypePattern Is Nothing Then Return
        Dim pattern As LinetypePattern = value.LinetypePattern
        For patternIndex As Integer = 0 To pattern.Count - 1
            Dim item As LinetypePatternItem = pattern(patternIndex)
            If item.IsTextString Then
                Throw New InvalidDataException("An effective text linetype is unsupported.")
            End If
            If item.IsShape Then
                Throw New InvalidDataException("An effective shape linetype is unsupported.")
            End If
        Next
    End Sub

    Private Shared Sub WriteEntityAppearanceState(
        ByVal writer As BinaryWriter,
        ByVal entity As DwgEntity
    )
        Dim polyline As DwgPolyline = TryCast(entity, DwgPolyline)
        writer.Write(polyline IsNot Nothing)
        If polyline IsNot Nothing Then WriteNumber(writer, polyline.Width)

        Dim beamPlan As BridgeBeamPlanEntity = TryCast(entity, BridgeBeamPlanEntity)
        writer.Write(beamPlan IsNot Nothing)
        If beamPlan IsNot Nothing Then
            writer.Write(beamPlan.FillColor.ToCompressValue())
            writer.Write(If(beamPlan.HatchPatternName, String.Empty))
            WriteNumber(writer, beamPlan.HatchScale)
            WriteNumber(writer, beamPlan.HatchAngle)
        End If

        Dim monolith As BridgeMonolithPlanEntity = TryCast(entity, BridgeMonolithPlanEntity)
        writer.Write(monolith IsNot Nothing)
        If monolith IsNot Nothing Then
            writer.Write(monolith.FillColor.ToCompressValue())
            writer.Write(If(monolith.HatchPatternName, String.Empty))
            WriteNumber(writer, monolith.HatchScale)
            WriteNumber(writer, monolith.HatchAngle)
        End If
    End Sub

    ''' <summary>
    ''' Ownership modes decide the result first. Global and AllOnly descriptors return without any
    ''' lookup or message, and for deck base plans a direct raw-id match takes precedence over the
    ''' graph. Every path that cannot name exactly one owner ends in AllOnly with a message. That
    ''' message later becomes a plan-owner-ambiguous issue and keeps the visibility check in force.
    ''' </summary>
    Private Shared Function ResolveOwner(
        ByVal data As StructureElement,
        ByVal descriptor As RoleDescriptor,
        ByVal models As IReadOnlyList(Of SourceElementSnapshot),
        ByVal deckOwnersGraph As BridgeDeckPlanOwnerGraph
    ) As OwnerResolution
        If descriptor.OwnershipMode = ProjectionPlanOwnershipMode.Global Then
            Return OwnerResolution.GlobalValue()
        End If
        If descriptor.OwnershipMode = ProjectionPlanOwnershipMode.AllOnly Then
            Return OwnerResolution.AllOnlyValue(Nothing)
        End If
        Dim targetRole As StructureElement.typeObject = EffectiveTargetRole(data, descriptor)
        Dim matchesForOwner As List(Of SourceElementSnapshot)
        If data.Name = StructureElement.typeObject.bridgeDeckPlan Then
            Dim rawOwnerMatches As List(Of SourceElementSnapshot) =
                FindRawOwnerModels(models, targetRole, data.IdElement.Trim())
            If rawOwnerMatches.Count = 1 Then
                Return OwnerResolution.Exact(rawOwnerMatches(0).Reference.SemanticKey)
            ElseIf rawOwnerMatches.Count > 1 Then
                Return OwnerResolution.AllOnlyValue(OwnerUnavailableMessage(data))
            End If
            Return ResolveDeckBaseOwner(data, models, deckOwnersGraph)
        End If
        Dim ownerSemanticKey As String = Nothing
        Dim expectedDeckSlabOwnerIds As String() = Nothing
        ' A deck slab may belong to its own raw id or to the id before a trailing ":N", where N is
        ' a positive integer. For example, "deck:3" looks for "deck:3" and "deck", while "deck:0",
        ' ":5" and "deck:+3" look only for themselves. If both ids exist as slab models, the two
        ' matches make the owner ambiguous.
        If data.Name = StructureElement.typeObject.bridgeDeckSlabPlan Then
            Dim rawId As String = data.IdElement.Trim()
            Dim expectedRawIds As New List(Of String) From {rawId}
            Dim lastSeparatorIndex As Integer = rawId.LastIndexOf(":"c)
            Dim parsedOrdinal As Integer
            If lastSeparatorIndex > 0 AndAlso
               Integer.TryParse(
                   rawId.Substring(lastSeparatorIndex + 1),
                   NumberStyles.None,
                   CultureInfo.InvariantCulture,
                   parsedOrdinal) AndAlso
               parsedOrdinal > 0 Then
                expectedRawIds.Add(rawId.Substring(0, lastSeparatorIndex))
            End If
            expectedDeckSlabOwnerIds = expectedRawIds.ToArray()
        Else
            ' Every other owned role is matched by semantic key alone, ignoring logical kind. A
            ' key that builds to empty yields no matches and so an AllOnly result with a message.
            ownerSemanticKey = ExpectedSemanticKey(data, targetRole)
        End If
        If expectedDeckSlabOwnerIds IsNot Nothing Then
            matchesForOwner = models.Where(
                Function(item)
                    Return item.Reference.Representation = SourceRepresentation.Model AndAlso
                        String.Equals(item.Reference.LogicalKind, targetRole.ToString(), StringComparison.Ordinal) AndAlso
                        expectedDeckSlabOwnerIds.Contains(
                            item.Reference.RawElementId, StringComparer.Ordinal)
                End Function).
                ToList()
        ElseIf String.IsNullOrWhiteSpace(ownerSemanticKey) Then
            matchesForOwner = New List(Of SourceElementSnapshot)()
        Else
            matchesForOwner = models.Where(
                Function(item)
                    Return item.Reference.Representation = SourceRepresentation.Model AndAlso
                        String.Equals(item.Reference.SemanticKey, ownerSemanticKey, StringComparison.Ordinal)
                End Function).
                ToList()
        End If
        If matchesForOwner.Count = 1 Then
            Return OwnerResolution.Exact(matchesForOwner(0).Reference.SemanticKey)
        End If
        Return OwnerResolution.AllOnlyValue(OwnerUnavailableMessage(data))
    End Function

    ''' <summary>
    ''' Subtype keys apply only to deck base plans, and only when a graph was passed in; every other
    ''' role gets Nothing. Candidates compare this value, so differing subtype keys under one stable
    ''' key cause a conflict.
    ''' </summary>
    Private Shared Function ResolveCategorySubtypeKey(
        ByVal role As StructureElement.typeObject,
        ByVal rawId As String,
        ByVal deckOwnersGraph As BridgeDeckPlanOwnerGraph
    ) As String
        If role <> StructureElement.typeObject.bridgeDeckPlan OrElse deckOwnersGraph Is Nothing Then Return Nothing
        Return deckOwnersGraph.ResolveCategorySubtypeKey(rawId)
    End Function

    ''' <summary>
    ''' Only legacy-layer graphs are checked. Any deck layer model whose raw id is outside the
    ''' graph's expected set invalidates the graph. For example, with expected {L1, L2} and models
    ''' L1 and L3, the result is Unavailable naming "L3". Expected owners with no matching model do
    ''' not trigger this.
    ''' </summary>
    Private Shared Function ResolveEffectiveDeckOwners(
        ByVal deckOwnersGraph As BridgeDeckPlanOwnerGraph,
        ByVal models As IReadOnlyList(Of SourceElementSnapshot)
    ) As BridgeDeckPlanOwnerGraph
        If deckOwnersGraph Is Nothing OrElse Not deckOwnersGraph.UsesLegacyLayers Then Return deckOwnersGraph

        Dim expectedOwners As New HashSet(Of String)(
            deckOwnersGraph.ExpectedRawOwnerIds,
            StringComparer.Ordinal)
        Dim actualOwners As String() = models.Where(
            Function(model)
                Return model.Reference.Representation = SourceRepresentation.Model AndAlso
                   String.Equals(
                       model.Reference.LogicalKind,
                       StructureElement.typeObject.bridgeDeckLayerModel.ToString(),
                       StringComparison.Ordinal) AndAlso
                   Not expectedOwners.Contains(model.Reference.RawElementId)
            End Function).
            Select(Function(model) model.Reference.RawElementId).
            Distinct(StringComparer.Ordinal).
            OrderBy(Function(value) value, StringComparer.Ordinal).
            ToArray()
        If actualOwners.Length = 0 Then Return deckOwnersGraph
        Return BridgeDeckPlanOwnerGraph.Unavailable(
            "Состав моделей мостового полотна не соответствует устаревшему сопоставлению слоёв: " &
            String.Join(", ", actualOwners))
    End Function

    ''' <summary>
    ''' Without a graph the owner is unknown. KnownEmpty gives AllOnly with no issue, and
    ''' Unavailable carries the graph's own message. A mapped lookup needs each owner raw id to
    ''' match exactly one deck layer model with a semantic key not seen before. A missing, duplicate
    ''' or repeated owner makes the whole result ambiguous.
    ''' </summary>
    Private Shared Function ResolveDeckBaseOwner(
        ByVal data As StructureElement,
        ByVal models As IReadOnlyList(Of SourceElementSnapshot),
        ByVal deckOwnersGraph As BridgeDeckPlanOwnerGraph
    ) As OwnerResolution
        If deckOwnersGraph Is Nothing Then
            Return OwnerResolution.AllOnlyValue(OwnerUnavailableMessage(data))
        End If
        Dim lookup As BridgeDeckPlanOwnerLookup =
            deckOwnersGraph.Resolve(data.IdElement.Trim())
        Select Case lookup.Kind
            Case BridgeDeckPlanOwnerLookupKind.KnownEmpty
                Return OwnerResolution.AllOnlyValue(Nothing)
            Case BridgeDeckPlanOwnerLookupKind.Unavailable
                Return OwnerResolution.AllOnlyValue(lookup.IssueMessage)
            Case BridgeDeckPlanOwnerLookupKind.Mapped
                Dim rawOwnerModels As New List(Of String)()
                Dim ownerRawIds As New HashSet(Of String)(StringComparer.Ordinal)
                For Each rawOwnerId As String In lookup.OwnerRawIds
                    Dim matches As List(Of SourceElementSnapshot) =
                        FindRawOwnerModels(models, StructureElement.typeObject.bridgeDeckLayerModel, rawOwnerId)
                    If matches.Count <> 1 OrElse Not ownerRawIds.Add(matches(0).Reference.SemanticKey) Then
                        Return OwnerResolution.AllOnlyValue(
                            "Plan source '" & data.IdElement &
                            "' has an incomplete or ambiguous deck owner inventory; HLR fallback remains enabled.")
                    End If
                    rawOwnerModels.Add(matches(0).Reference.SemanticKey)
                Next
                ' A mapping that lists no owners is treated like KnownEmpty instead of producing a
                ' RequiresAll with no keys.
                If rawOwnerModels.Count = 0 Then
                    Return OwnerResolution.AllOnlyValue(Nothing)
                End If
                Return OwnerResolution.RequiresAll(rawOwnerModels)
            Case Else
                Throw New InvalidOperationException("Unsupported deck owner lookup result.")
        End Select
    End Function

    ''' <summary>
    ''' Matches model rows only, using ordinal comparison of both logical kind and raw id. Callers
    ''' decide what zero, one or several matches mean.
    ''' </summary>
    Private Shared Function FindRawOwnerModels(
        ByVal models As IEnumerable(Of SourceElementSnapshot),
        ByVal targetRole As StructureElement.typeObject,
        ByVal rawElementId As String
    ) As List(Of SourceElementSnapshot)
        Return models.Where(
            Function(model)
                Return model.Reference.Representation = SourceRepresentation.Model AndAlso
                    String.Equals(
                        model.Reference.LogicalKind,
                        targetRole.ToString(),
                        StringComparison.Ordinal) AndAlso
                    String.Equals(
                        model.Reference.RawElementId,
                        rawElementId,
                        StringComparison.Ordinal)
            End Function).
            ToList()
    End Function

    Private Shared Function OwnerUnavailableMessage(
        ByVal data As StructureElement
    ) As String
        Return "Plan source '" & data.IdElement & "' (" & data.Name.ToString() &
            ") has no unique model owner; HLR fallback remains enabled."
    End Function

    ''' <summary>
    ''' Fence plans may belong to either the rail or the body model, depending on FenceKind. Every
    ''' other role uses the target role from its descriptor.
    ''' </summary>
    Private Shared Function EffectiveTargetRole(
        ByVal data As StructureElement,
        ByVal descriptor As RoleDescriptor
    ) As StructureElement.typeObject
        If data.Name <> StructureElement.typeObject.bridgeFencePlan Then Return descriptor.TargetModelRole
        Return If(
            String.Equals(FenceOwnerPart(data.KeyParameter), "rail", StringComparison.Ordinal),
            StructureElement.typeObject.bridgeFenceRail,
            StructureElement.typeObject.bridgeFenceBodyModel)
    End Function

    ''' <summary>
    ''' Builds a copy of the plan record retargeted to the owner role and computes the owner's
    ''' canonical key from it. Transition slabs, edge consoles and fences first have their JSON
    ''' "Part" set to slab, body, or the fence part. The lower-cased role is appended, for example
    ''' "|role=bridgeedgeconsolemodel". An empty canonical key returns Nothing, which means no
    ''' owner.
    ''' </summary>
    Private Shared Function ExpectedSemanticKey(
        ByVal data As StructureElement,
        ByVal targetRole As StructureElement.typeObject
    ) As String
        Dim owner As New StructureElement() With {
            .IdStructure = data.IdStructure,
            .IdElement = data.IdElement,
            .ClassObject = data.ClassObject,
            .Name = targetRole,
            .KeyParameter = data.KeyParameter
        }
        If data.Name = StructureElement.typeObject.transitionSlabPlan Then
            owner.KeyParameter = WithJsonPart(data.KeyParameter, "slab")
        ElseIf data.Name = StructureElement.typeObject.bridgeEdgeConsolePlan Then
            owner.KeyParameter = WithJsonPart(data.KeyParameter, "body")
        ElseIf data.Name = StructureElement.typeObject.bridgeFencePlan Then
            owner.KeyParameter = WithJsonPart(data.KeyParameter, FenceOwnerPart(data.KeyParameter))
        End If
        Dim rawRelation As String = BridgeSectionSourceIdentity.BuildCanonicalKey(owner)
        If rawRelation.Length = 0 Then Return Nothing
        Return rawRelation & "|role=" & targetRole.ToString().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Adds or overwrites the "Part" property and reserialises the JSON without indentation. Blank
    ''' input throws InvalidDataException, and malformed JSON raises a Json.NET exception.
    ''' IsCandidateFailure accepts both.
    ''' </summary>
    Private Shared Function WithJsonPart(
        ByVal json As String,
        ByVal part As String
    ) As String
        If String.IsNullOrWhiteSpace(json) Then Throw New InvalidDataException("Owner parameters are missing.")
        Dim root As JObject = JObject.Parse(json)
        root("Part") = New JValue(part)
        Return root.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    ''' <summary>
    ''' Kinds 0 and 1 map to "body", and kinds 2 and 3 map to "rail". For example, {"FenceKind":2}
    ''' gives "rail". A missing token, a non-integer value or any other number throws, which omits
    ''' the candidate.
    ''' </summary>
    Private Shared Function FenceOwnerPart(
        ByVal json As String
    ) As String
        If String.IsNullOrWhiteSpace(json) Then Throw New InvalidDataException("Fence parameters are missing.")
        Dim kindToken As JToken = JObject.Parse(json)("FenceKind")
        If kindToken Is Nothing Then Throw New InvalidDataException("Fence kind is missing.")
        Dim parsed As Integer
        If Not Integer.TryParse(kindToken.ToString(), NumberStyles.Integer, CultureInfo.InvariantCulture, parsed) Then
            Throw New InvalidDataException("Fence kind is invalid.")
        End If
        Select Case parsed
            Case 0, 1 : Return "body"
            Case 2, 3 : Return "rail"
            Case Else : Throw New InvalidDataException("Fence kind has no supported plan owner.")
        End Select
    End Function

    ''' <summary>
    ''' An entity counts as shown only when it and its layer are both visible and enabled. An entity
    ''' with no layer is judged on its own flags.
    ''' </summary>
    Private Shared Function IsEligible(ByVal entity As DwgEntity) As Boolean
        If Not entity.IsVisible OrElse Not entity.IsEnable Then Return False
        Return entity.Layer Is Nothing OrElse (entity.Layer.Visible AndAlso entity.Layer.Enable)
    End Function

    Private Shared Function IsEligible(
        ByVal entity As DwgEntity,
        ByVal descriptor As RoleDescriptor,
        ByVal owner As OwnerResolution
    ) As Boolean
        ' Global and AllOnly descriptors are always accepted. So is any source whose owner
        ' resolved to exact owners, required owners or an AllOnly result without a message.
        If descriptor.OwnershipMode = ProjectionPlanOwnershipMode.Global OrElse
           descriptor.OwnershipMode = ProjectionPlanOwnershipMode.AllOnly Then Return True
        If owner IsNot Nothing AndAlso (owner.Mode = ProjectionPlanOwnershipMode.ExactOwners OrElse
                                        owner.Mode = ProjectionPlanOwnershipMode.RequiresAllOwners OrElse
                                        (owner.Mode = ProjectionPlanOwnershipMode.AllOnly AndAlso
                                         owner.IssueMessage Is Nothing)) Then
            Return True
        End If
        Return IsEligible(entity)
    End Function

    Private Shared Function IsByBlock(ByVal value As DwgLinetype) As Boolean
        Return value IsNot Nothing AndAlso
               String.Equals(value.Name, "ByBlock", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A deck footprint qualifies when exactly one deck layer model has both the feature's single
    ''' owner key and the feature's own raw id. It must also have at least one primitive, and every
    ''' primitive must be a closed polyline with three or more vertices. A closed two-vertex outline
    ''' therefore fails.
    ''' </summary>
    Private Shared Function IsQualifyingDeckFootprint(
        ByVal feature As ProjectionPlanGeometryFeature,
        ByVal models As IReadOnlyList(Of SourceElementSnapshot)
    ) As Boolean
        If feature.OwnershipMode <> ProjectionPlanOwnershipMode.ExactOwners OrElse
           feature.OwnerSemanticKeys.Count <> 1 OrElse
           Not String.Equals(
               feature.SourceRole,
               StructureElement.typeObject.bridgeDeckPlan.ToString(),
               StringComparison.Ordinal) Then Return False
        Dim ownerKey As String = feature.OwnerSemanticKeys(0)
        Return models.Where(
            Function(model)
                Return model.Reference.Representation = SourceRepresentation.Model AndAlso
                    String.Equals(
                        model.Reference.LogicalKind,
                        StructureElement.typeObject.bridgeDeckLayerModel.ToString(),
                        StringComparison.Ordinal) AndAlso
                    String.Equals(model.Reference.SemanticKey, ownerKey, StringComparison.Ordinal) AndAlso
                    String.Equals(
                        model.Reference.RawElementId,
                        feature.RawNativeId,
                        StringComparison.Ordinal)
            End Function).Count() = 1 AndAlso
               feature.Primitives.Count > 0 AndAlso
               feature.Primitives.All(
                   Function(primitive)
                       Dim polyline As ProjectionPlanPolylinePrimitive =
                           TryCast(primitive, ProjectionPlanPolylinePrimitive)
                       Return polyline IsNot Nothing AndAlso polyline.Closed AndAlso
                           polyline.Vertices.Count >= 3
                   End Function)
    End Function

    ''' <summary>
    ''' Only owner modes that name concrete owners contribute keys. Global and AllOnly resolutions
    ''' carry no keys and leave the map unchanged.
    ''' </summary>
    Private Shared Sub MarkFailedOwner(ByVal failedOwners As IDictionary(Of ProjectionPlanSourceKind, HashSet(Of String)),
                                       ByVal owner As OwnerResolution,
                                       ByVal sourceKind As ProjectionPlanSourceKind)
        If owner IsNot Nothing AndAlso
            (owner.Mode = ProjectionPlanOwnershipMode.ExactOwners OrElse
             owner.Mode = ProjectionPlanOwnershipMode.RequiresAllOwners) Then MarkFailedOwners(failedOwners, sourceKind, owner.SemanticKeys)
    End Sub

    ''' <summary>
    ''' Creates the set for a source kind the first time it is needed. Keys are added as a set, so
    ''' repeated failures of the same owner add nothing.
    ''' </summary>
    Private Shared Sub MarkFailedOwners(ByVal failedOwners As IDictionary(Of ProjectionPlanSourceKind, HashSet(Of String)),
                                        ByVal sourceKind As ProjectionPlanSourceKind,
                                        ByVal semanticKeys As IEnumerable(Of String))
        Dim owners As HashSet(Of String) = Nothing
        If Not failedOwners.TryGetValue(sourceKind, owners) Then
            owners = New HashSet(Of String)(StringComparer.Ordinal)
            failedOwners.Add(sourceKind, owners)
        End If
        For Each owner As String In semanticKeys
            owners.Add(owner)
        Next
    End Sub

    ''' <summary>
    ''' Deck coverage runs only when a graph was supplied. An exact deck plan that does not qualify
    ''' fails its owner. A RequiresAll deck plan fails only the owners that lack a qualifying
    ''' footprint of the same kind. The coverage issues carry no feature key, so they stay after the
    ''' feature is dropped.
    ''' </summary>
    Private Shared Function ApplyOwnerCoverage(
        ByVal features As List(Of ProjectionPlanGeometryFeature),
        ByVal failedOwners As IDictionary(Of ProjectionPlanSourceKind, HashSet(Of String)),
        ByVal models As IReadOnlyList(Of SourceElementSnapshot),
        ByVal validateDeckCoverage As Boolean,
        ByVal issues As ICollection(Of ProjectionPlanGeometryQualityIssue)
    ) As List(Of ProjectionPlanGeometryFeature)
        Dim qualifyingDeckFootprints As ProjectionPlanGeometryFeature() = Nothing
        If validateDeckCoverage Then
            qualifyingDeckFootprints = features.Where(
                Function(feature) IsQualifyingDeckFootprint(feature, models)).
                ToArray()
            For Each feature As ProjectionPlanGeometryFeature In features
                If feature.OwnershipMode = ProjectionPlanOwnershipMode.ExactOwners AndAlso
                   String.Equals(feature.SourceRole, StructureElement.typeObject.bridgeDeckPlan.ToString(),
                                 StringComparison.Ordinal) AndAlso
                   Not qualifyingDeckFootprints.Contains(feature) Then
                    MarkFailedOwners(failedOwners, feature.SourceKind, feature.OwnerSemanticKeys)
                    issues.Add(New ProjectionPlanGeometryQualityIssue(
                        "plan-owner-coverage",
                        "Прямой контур владельца '" & feature.RawNativeId &
                            "' не образует полный замкнутый плановый след.",
                        Nothing))
                End If
            Next
            For Each requiredFeature As ProjectionPlanGeometryFeature In
                features.Where(
                    Function(feature) feature.OwnershipMode = ProjectionPlanOwnershipMode.RequiresAllOwners AndAlso
                        String.Equals(feature.SourceRole, StructureElement.typeObject.bridgeDeckPlan.ToString(),
                                      StringComparison.Ordinal))
                Dim missing As String() = requiredFeature.OwnerSemanticKeys.
                    Where(Function(owner) Not qualifyingDeckFootprints.Any(
                        Function(footprint)
                            Return footprint.SourceKind = requiredFeature.SourceKind AndAlso
                                String.Equals(
                                    footprint.OwnerSemanticKeys(0),
                                    owner,
                                    StringComparison.Ordinal)
                        End Function)).
                    OrderBy(Function(value) value, StringComparer.Ordinal).
                    ToArray()
                If missing.Length > 0 Then
                    MarkFailedOwners(failedOwners, requiredFeature.SourceKind, missing)
                    issues.Add(New ProjectionPlanGeometryQualityIssue(
                        "plan-owner-coverage",
                        "Составной контур '" & requiredFeature.RawNativeId &
                            "' не подтверждён полными следами всех владельцев.",
                        Nothing))
                End If
            Next
        End If
        Dim changed As Boolean
        ' Spreads failure to a fixed point within each source kind. For example, with feature A
        ' owning {k1, k2}, feature B owning {k2, k3} and k1 failed, one pass adds k2 and then k3.
        ' The loop ends because the sets only grow and are bounded by the owner keys present.
        Do
            changed = False
            For Each feature As ProjectionPlanGeometryFeature In features
                If feature.OwnershipMode = ProjectionPlanOwnershipMode.ExactOwners OrElse
                   feature.OwnershipMode = ProjectionPlanOwnershipMode.RequiresAllOwners Then
                    Dim ownerValues As HashSet(Of String) = Nothing
                    If failedOwners.TryGetValue(feature.SourceKind, ownerValues) AndAlso
                       feature.OwnerSemanticKeys.Any(Function(owner) ownerValues.Contains(owner)) Then
                        Dim previousCount As Integer = ownerValues.Count
                        ownerValues.UnionWith(feature.OwnerSemanticKeys)
                        changed = changed OrElse ownerValues.Count <> previousCount
                    End If
                End If
            Next
        Loop While changed
        ' Unowned modes always pass. An owned feature is dropped when any of its owners failed for
        ' its own source kind; failures recorded under another kind do not affect it.
        Return features.Where(
            Function(feature)
                If feature.OwnershipMode <> ProjectionPlanOwnershipMode.ExactOwners AndAlso
                   feature.OwnershipMode <> ProjectionPlanOwnershipMode.RequiresAllOwners Then Return True
                Dim failedValues As HashSet(Of String) = Nothing
                Return Not failedOwners.TryGetValue(feature.SourceKind, failedValues) OrElse
                    Not feature.OwnerSemanticKeys.Any(Function(owner) failedValues.Contains(owner))
            End Function).
            ToList()
    End Function

    Private Shared Function Point(ByVal value As Vector3D) As ModelPoint3
        Return New ModelPoint3(value.X, value.Y, value.Z)
    End Function

    ''' <summary>
    ''' Returns a sweep in (0, 2π]. VB Mod keeps the sign of the dividend, so for start 5 and end 1
    ''' the sweep is -4 + 2π ≈ 2.283. For start 0 and end 7 it is about 0.717, and equal parameters
    ''' give 2π rather than 0.
    ''' </summary>
    Private Shared Function PositiveSweep(ByVal startValue As Double, ByVal endValue As Double) As Double
        If Not IsFinite(startValue) OrElse Not IsFinite(endValue) Then
            Throw New InvalidDataException("Curve parameters are not finite.")
        End If
        Dim sweep As Double = (endValue - startValue) Mod TwoPi
        If sweep <= 0 Then sweep += TwoPi
        Return sweep
    End Function

    ''' <summary>
    ''' Yields "plan:" followed by 64 hex digits. BinaryWriter length-prefixes each string, so
    ''' ("ab", "c") and ("a", "bc") hash differently. Including the support axis makes the same raw
    ''' id produce different keys under different support scopes.
    ''' </summary>
    Private Shared Function StableKey(ByVal scope As SupportScope,
                                      ByVal role As String, ByVal rawId As String) As String
        Return "plan:" & HashPayload(
            Sub(writer)
                writer.Write("projection-plan-stable-key-v1")
                writer.Write(scope.BridgeId)
                writer.Write(scope.SupportAxisRawId)
                writer.Write(role)
                writer.Write(rawId)
            End Sub)
    End Function

    ''' <summary>
    ''' The revision hash is used here only as an ordinal sort key, so primitives order by content
    ''' and not by entity order.
    ''' </summary>
    Private Shared Function PrimitiveKey(ByVal value As ProjectionPlanPrimitive) As String
        Return ProjectionPlanGeometryRevision.Compute(
            Sub(writer) value.WriteRevision(writer))
    End Function

    ''' <summary>
    ''' Pile and grillage axes count as centerlines even though their descriptors give them exact
    ''' owners instead of Global ownership.
    ''' </summary>
    Private Shared Function IsCenterlineAxis(ByVal sourceKind As ProjectionPlanSourceKind,
                                             ByVal sourceRole As String) As Boolean
        Return sourceKind = ProjectionPlanSourceKind.GlobalAxis AndAlso
            (String.Equals(sourceRole, StructureElement.typeObject.axisBridge.ToString(), StringComparison.Ordinal) OrElse
             String.Equals(sourceRole, StructureElement.typeObject.axisPillar.ToString(), StringComparison.Ordinal) OrElse
             String.Equals(sourceRole, StructureElement.typeObject.axisPillarBeams.ToString(), StringComparison.Ordinal) OrElse
             String.Equals(sourceRole, StructureElement.typeObject.axisPile.ToString(), StringComparison.Ordinal) OrElse
             String.Equals(sourceRole, StructureElement.typeObject.axisGrillage.ToString(), StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' Lines, arcs and open polylines qualify. Closed polylines, circles and ellipses cannot serve
    ''' as an axis centerline.
    ''' </summary>
    Private Shared Function IsSupportedCenterline(ByVal primitive As ProjectionPlanPrimitive) As Boolean
        If TypeOf primitive Is ProjectionPlanLinePrimitive OrElse
           TypeOf primitive Is ProjectionPlanArcPrimitive Then Return True
        Dim polyline As ProjectionPlanPolylinePrimitive = TryCast(primitive, ProjectionPlanPolylinePrimitive)
        Return polyline IsNot Nothing AndAlso Not polyline.Closed
    End Function

    ''' <summary>
    ''' A 3D polyline always passes, since CreatePrimitive gives its vertices zero bulge. A closed
    ''' bulge-free polyline also passes.
    ''' </summary>
    Private Shared Function IsUnambiguousStraightPrimitive(
        ByVal primitive As ProjectionPlanPrimitive
    ) As Boolean
        If TypeOf primitive Is ProjectionPlanLinePrimitive Then Return True
        Dim polyline As ProjectionPlanPolylinePrimitive = TryCast(primitive, ProjectionPlanPolylinePrimitive)
        Return polyline IsNot Nothing AndAlso
            polyline.Vertices.All(Function(vertex) vertex.Bulge = 0)
    End Function

    Private Shared Function IsBeamPlanContour(ByVal sourceKind As ProjectionPlanSourceKind,
                                              ByVal sourceRole As String,
                                              ByVal owner As OwnerResolution) As Boolean
        Return sourceKind = ProjectionPlanSourceKind.SpecialPlan AndAlso
            String.Equals(sourceRole, StructureElement.typeObject.beamPlanContour.ToString(), StringComparison.Ordinal) AndAlso
            owner IsNot Nothing AndAlso
            owner.Mode = ProjectionPlanOwnershipMode.ExactOwners
    End Function

    ''' <summary>
    ''' The writer is created with leaveOpen set to True, so disposing it leaves the stream
    ''' readable, and Flush runs before the bytes are read. The SHA-256 digest is rendered as 64
    ''' lower-case hex characters, independent of culture.
    ''' </summary>
    Private Shared Function HashPayload(
        ByVal writePayload As Action(Of BinaryWriter)
    ) As String
        Using stream As New MemoryStream()
            Using writer As New BinaryWriter(stream, Encoding.UTF8, True)
                writePayload(writer)
                writer.Flush()
            End Using
            Using sha As SHA256 = SHA256.Create()
                Dim builder As New StringBuilder()
                For Each item As Byte In sha.ComputeHash(stream.ToArray())
                    builder.Append(item.ToString("x2", CultureInfo.InvariantCulture))
                Next
                Return builder.ToString()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The "R" round-trip format in the invariant culture gives the same text, and so the same hash
    ''' input, for equal doubles on any machine.
    ''' </summary>
    Private Shared Sub WriteNumber(ByVal writer As BinaryWriter, ByVal value As Double)
        writer.Write(value.ToString("R", CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' The issue has no feature key, so the final filter keeps it even though no feature exists for
    ''' the source.
    ''' </summary>
    Private Shared Function OmittedIssue(ByVal code As String,
                                         ByVal rawId As String, ByVal role As String,
                                         ByVal reason As String) As ProjectionPlanGeometryQualityIssue
        Dim identity As String = If(String.IsNullOrWhiteSpace(rawId), "<missing id>", rawId)
        Return New ProjectionPlanGeometryQualityIssue(
            code,
            "Plan source '" & identity & "' (" & role & ") was omitted: " & reason & ".",
            Nothing)
    End Function

    ''' <summary>
    ''' These exception types mark a single source as omitted; any other type stops the whole
    ''' capture. ArgumentNullException counts as a subclass of ArgumentException, and Json.NET
    ''' reader errors count as subclasses of JsonException.
    ''' </summary>
    Private Shared Function IsCandidateFailure(ByVal value As Exception) As Boolean
        Return TypeOf value Is ArgumentException OrElse
            TypeOf value Is InvalidOperationException OrElse
            TypeOf value Is InvalidDataException OrElse
            TypeOf value Is OverflowException OrElse
            TypeOf value Is Newtonsoft.Json.JsonException
    End Function

    Private Shared Function IsFinite(ByVal value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Fixed per-role settings: which source kind the role produces, how it is owned, which model
    ''' role owns it, and whether its geometry comes from an authored outline instead of DWG curves.
    ''' </summary>
    Private NotInheritable Class RoleDescriptor

        Friend ReadOnly SourceKind As ProjectionPlanSourceKind
        Friend ReadOnly OwnershipMode As ProjectionPlanOwnershipMode
        Friend ReadOnly TargetModelRole As StructureElement.typeObject
        Friend ReadOnly CustomOutline As Boolean

        Private Sub New(ByVal kind As ProjectionPlanSourceKind,
                        ByVal mode As ProjectionPlanOwnershipMode,
                        ByVal targetRole As StructureElement.typeObject,
                        ByVal outline As Boolean)
            Me.SourceKind = kind
            Me.OwnershipMode = mode
            Me.TargetModelRole = targetRole
            Me.CustomOutline = outline
        End Sub

        ''' <summary>
        ''' Returns Nothing for any role not listed, and CaptureCore then skips the entity silently.
        ''' Three axis roles are Global, and the bridge boundary is AllOnly. Every other listed role
        ''' is owned by exactly one model of its target role, and only the two authored beam plan
        ''' roles use custom outlines.
        ''' </summary>
        Friend Shared Function ForRole(ByVal role As StructureElement.typeObject) As RoleDescriptor
            Select Case role
                Case StructureElement.typeObject.beamPlanContour
                    Return Owned(ProjectionPlanSourceKind.SpecialPlan, StructureElement.typeObject.modelBeam, True)
                Case StructureElement.typeObject.hatchSiteMonolitBeams
                    Return Owned(ProjectionPlanSourceKind.SpecialPlan, StructureElement.typeObject.modelSiteMonolitBeams, True)
                Case StructureElement.typeObject.counterTopBeam
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelBeam)
                Case StructureElement.typeObject.counterSiteMonolitBeamsTop
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelSiteMonolitBeams)
                Case StructureElement.typeObject.contourNozzleTop
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelNozzle)
                Case StructureElement.typeObject.counterRigelTop
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelRigel)
                Case StructureElement.typeObject.contourCabinetWallTop
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelCabinetWall)
                Case StructureElement.typeObject.contourCabinetWallPlateTop
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelCabinetWallPlate)
                Case StructureElement.typeObject.counterGrillageTop
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelGrillage)
                Case StructureElement.typeObject.counterPileTop
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelPile)
                Case StructureElement.typeObject.counterRackTop
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelRack)
                Case StructureElement.typeObject.counterLeftHandTop
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelLeftHand)
                Case StructureElement.typeObject.counterLeftHandCorniceTop
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelLeftHandCornice)
                Case StructureElement.typeObject.counterRightHandTop
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelRightHand)
                Case StructureElement.typeObject.counterRightHandCorniceTop
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelRightHandCornice)
                Case StructureElement.typeObject.counterLeftPostcardTop
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelLeftPostcard)
                Case StructureElement.typeObject.counterRightPostcardTop
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelRightPostcard)
                Case StructureElement.typeObject.counterSubFermentersTop
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelSubFermenters)
                Case StructureElement.typeObject.counterSubFermentersUTop
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelUSubFermenters)
                Case StructureElement.typeObject.counterPreparationTop
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelPreparation)
                Case StructureElement.typeObject.counterIcecutterTop
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelIcecutter)
                Case StructureElement.typeObject.counterSiteMonolitPillarTop
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.modelSiteMonolitPillar)
                Case StructureElement.typeObject.bridgeDeckPlan
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.bridgeDeckLayerModel)
                Case StructureElement.typeObject.bridgeDeckSlabPlan
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.bridgeDeckSlabModel)
                Case StructureElement.typeObject.transitionSlabPlan
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.transitionSlabModel)
                Case StructureElement.typeObject.bridgeEdgeConsolePlan
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.bridgeEdgeConsoleModel)
                Case StructureElement.typeObject.bridgeFencePlan
                    Return Owned(ProjectionPlanSourceKind.TopContour, StructureElement.typeObject.bridgeFenceBodyModel)
                Case StructureElement.typeObject.axisBridge,
                     StructureElement.typeObject.axisPillarBeams,
                     StructureElement.typeObject.axisPillar
                    Return New RoleDescriptor(ProjectionPlanSourceKind.GlobalAxis,
                                              ProjectionPlanOwnershipMode.Global,
                                              StructureElement.typeObject.OtherElement, False)
                Case StructureElement.typeObject.axisPile
                    Return Owned(ProjectionPlanSourceKind.GlobalAxis, StructureElement.typeObject.modelPile)
                Case StructureElement.typeObject.axisGrillage
                    Return Owned(ProjectionPlanSourceKind.GlobalAxis, StructureElement.typeObject.modelGrillage)
                Case StructureElement.typeObject.boundaresBridge
                    Return New RoleDescriptor(ProjectionPlanSourceKind.SpecialPlan,
                                              ProjectionPlanOwnershipMode.AllOnly,
                                              StructureElement.typeObject.OtherElement, False)
                Case Else
                    Return Nothing
            End Select
        End Function

        Private Shared Function Owned(ByVal kind As ProjectionPlanSourceKind,
                                      ByVal target As StructureElement.typeObject,
                                      Optional ByVal outline As Boolean = False) As RoleDescriptor
            Return New RoleDescriptor(kind, ProjectionPlanOwnershipMode.ExactOwners, target, outline)
        End Function

    End Class

    ''' <summary>
    ''' An immutable result of owner resolution. Exact holds one key, and RequiresAll holds keys in
    ''' ordinal order. AllOnly and Global hold no keys, with AllOnly optionally carrying a message.
    ''' </summary>
    Private NotInheritable Class OwnerResolution

        Friend ReadOnly Mode As ProjectionPlanOwnershipMode
        Friend ReadOnly SemanticKeys As IReadOnlyList(Of String)
        Friend ReadOnly IssueMessage As String

        Private Sub New(ByVal modeValue As ProjectionPlanOwnershipMode,
                        ByVal keys As IEnumerable(Of String),
                        ByVal message As String)
            Me.Mode = modeValue
            ' Keys are copied to an array, so the resolution does not change if the source
            ' sequence changes later.
            Me.SemanticKeys = keys.ToArray()
            Me.IssueMessage = message
        End Sub

        Friend Shared Function Exact(ByVal value As String) As OwnerResolution
            Return New OwnerResolution(
                ProjectionPlanOwnershipMode.ExactOwners, {value}, Nothing)
        End Function

        Friend Shared Function RequiresAll(ByVal values As IEnumerable(Of String)) As OwnerResolution
            ' Sorting here makes two resolutions with the same owner set compare equal in
            ' SemanticallyEquals, whatever order the graph listed the owners in.
            Return New OwnerResolution(ProjectionPlanOwnershipMode.RequiresAllOwners,
                                       values.OrderBy(Function(value) value, StringComparer.Ordinal),
                                       Nothing)
        End Function

        Friend Shared Function AllOnlyValue(ByVal message As String) As OwnerResolution
            Return New OwnerResolution(ProjectionPlanOwnershipMode.AllOnly,
                                       Array.Empty(Of String)(), message)
        End Function

        Friend Shared Function GlobalValue() As OwnerResolution
            Return New OwnerResolution(ProjectionPlanOwnershipMode.Global,
                                       Array.Empty(Of String)(), Nothing)
        End Function

        ''' <summary>
        ''' Compares mode and ordered keys only. Two resolutions that differ only in their issue
        ''' message are treated as the same owner.
        ''' </summary>
        Friend Function SemanticallyEquals(ByVal other As OwnerResolution) As Boolean
            Return other IsNot Nothing AndAlso
                Mode = other.Mode AndAlso
                SemanticKeys.SequenceEqual(other.SemanticKeys, StringComparer.Ordinal)
        End Function

    End Class

    ''' <summary>
    ''' One converted entity awaiting grouping under its stable key. The appearance and primitive
    ''' are the per-entity data; the other fields form the identity that every entity under the key
    ''' must share.
    ''' </summary>
    Private NotInheritable Class Candidate

        Friend ReadOnly StableKey As String
        Friend ReadOnly RawNativeId As String
        Friend ReadOnly SourceRole As String
        Friend ReadOnly SourceKind As ProjectionPlanSourceKind
        Friend ReadOnly Owner As OwnerResolution
        Friend ReadOnly CategorySubtypeKey As String
        Friend ReadOnly Appearance As ProjectionPlanAppearance
        Friend ReadOnly RuntimeTypeFullName As String
        Friend ReadOnly Primitive As ProjectionPlanPrimitive

        Friend Sub New(ByVal key As String, ByVal nativeId As String,
                       ByVal role As String, ByVal kind As ProjectionPlanSourceKind,
                       ByVal ownerValue As OwnerResolution, ByVal subtypeKey As String,
                       ByVal appearanceValue As ProjectionPlanAppearance, ByVal typeFullName As String,
                       ByVal primitiveValue As ProjectionPlanPrimitive)
            Me.StableKey = key
            Me.RawNativeId = nativeId
            Me.SourceRole = role
            Me.SourceKind = kind
            Me.Owner = ownerValue
            Me.CategorySubtypeKey = subtypeKey
            Me.Appearance = appearanceValue
            Me.RuntimeTypeFullName = typeFullName
            Me.Primitive = primitiveValue
        End Sub

        ''' <summary>
        ''' Raw id is not compared because it is already part of the stable key, and appearance is
        ''' not compared because GroupAppearance merges it. A DwgLine and a DwgPolyline under one
        ''' key differ in runtime type and produce a conflict.
        ''' </summary>
        Friend Function HasCompatibleIdentity(ByVal other As Candidate) As Boolean
            Return other IsNot Nothing AndAlso
                SourceKind = other.SourceKind AndAlso
                String.Equals(SourceRole, other.SourceRole, StringComparison.Ordinal) AndAlso
                Owner.SemanticallyEquals(other.Owner) AndAlso
                String.Equals(CategorySubtypeKey, other.CategorySubtypeKey, StringComparison.Ordinal) AndAlso
                String.Equals(RuntimeTypeFullName, other.RuntimeTypeFullName, StringComparison.Ordinal)
        End Function

    End Class

End Class
