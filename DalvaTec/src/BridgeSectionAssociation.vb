' Defines the serializable data that ties an annotation point to bridge-section geometry, plus
' helpers that pick that geometry. An anchor records a source key, a geometry role and normalized
' coordinates. A resolution carries a status and, when resolved, a two-element point. The
' TryFindSegment overloads filter the model's reference segments by key and role and accept only a
' unique transformed match. BuildPointReference and TrySetPointReference fill a point reference's
' key and role, taking them from the closest curve when the reference lacks them.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json

Public Enum BridgeSectionStructuralConditionSeverity

    Warning = 0

    ErrorSeverity = 1

End Enum


''' <summary>
''' Missing means no segment has the anchor's key or role. Ambiguous means several distinct
''' candidates tie or the best is too far. Error means the anchor has no key or no finite segment
''' remains.
''' </summary>
Public Enum BridgeSectionAnchorResolutionStatus

    Resolved = 0

    Missing = 1

    Ambiguous = 2

    [Error] = 3

End Enum

Public NotInheritable Class BridgeSectionStructuralCondition

    Public Property Code As String

    Public Property Message As String

    Public Property Severity As BridgeSectionStructuralConditionSeverity

    Public Property TargetId As Integer?

    Public Property RelatedTargetId As Integer?

    Public Property AnchorName As String

End Class

''' <summary>
''' Normalized values are relative to the bounds of segments sharing the key and role. Overall
''' values are relative to all segments with the key, and are used when the role has vanished. Start
''' and end are stored in lexical order, so they do not depend on drawing direction.
''' </summary>
Public NotInheritable Class BridgeSectionAssociativeAnchor

    Inherits BridgeSectionModelSerializableObject

    Public Property SourceKey As String

    Public Property GeometryRole As String

    ''' <summary>
    ''' Fraction along the stored start-to-end direction, clamped to 0..1.
    ''' </summary>
    Public Property SegmentParameter As Double

    Public Property NormalizedStartX As Double
    Public Property NormalizedStartY As Double
    Public Property NormalizedEndX As Double
    Public Property NormalizedEndY As Double

    Public Property OverallNormalizedStartX As Double

    Public Property OverallNormalizedStartY As Double

    Public Property OverallNormalizedEndX As Double

    Public Property OverallNormalizedEndY As Double

    Public Property NormalizedPointX As Double

    Public Property NormalizedPointY As Double

    Public Property OverallNormalizedPointX As Double

    Public Property OverallNormalizedPointY As Double

    ''' <summary>
    ''' Raw drawing coordinates are kept out of JSON and are set only when the anchor is created in
    ''' memory.
    ''' </summary>
    <JsonIgnore>
    Public Property OriginalPointX As Double

    <JsonIgnore>
    Public Property OriginalPointY As Double

    ''' <summary>
    ''' Set only for intersection anchors whose two segments have different keys; when present,
    ''' Resolve takes the intersection path.
    ''' </summary>
    Public Property SecondaryAnchor As BridgeSectionAssociativeAnchor

End Class

Public NotInheritable Class BridgeSectionAnchorResolution

    Public ReadOnly Property Status As BridgeSectionAnchorResolutionStatus

    Public ReadOnly Property Point As Double()

    ''' <summary>
    ''' A Resolved status built with a missing or non-two-element point still reports False.
    ''' </summary>
    Public ReadOnly Property IsResolved As Boolean
        Get
            Return Status = BridgeSectionAnchorResolutionStatus.Resolved AndAlso
                Point IsNot Nothing AndAlso
                Point.Length = 2
        End Get
    End Property

    Public Sub New(ByVal status As BridgeSectionAnchorResolutionStatus, ByVal point As Double())
        Me.Status = status
        Me.Point = point
    End Sub

End Class

Friend Module BridgeSectionAnnotationGeometry

    ''' <summary>
    ''' A null model yields an empty array, so callers can enumerate without a null check.
    ''' </summary>
    <Extension>
    Public Function ReferenceSegments(ByVal model As BridgeSectionModel) As IEnumerable(Of BridgeSectionSegment)
        If model Is Nothing Then
            Return New BridgeSectionSegment(-1) {}
        End If

        Return BridgeSectionAssociationCapabilityGate.
            EnumerateReferenceSegments(model)
    End Function

    ''' <summary>
    ''' Pre-filters by key (ordinal) and role (case-insensitive), then the overload below filters
    ''' again after transforming.
    ''' </summary>
    Public Function TryFindSegment(ByVal model As BridgeSectionModel,
                                   ByVal sourceKey As String,
                                   ByVal role As String,
                                   ByRef segment As BridgeSectionSegment) As Boolean

        If model Is Nothing OrElse
                String.IsNullOrWhiteSpace(sourceKey) OrElse
                String.IsNullOrWhiteSpace(role) Then
            Return False
        End If

        Dim segments As List(Of BridgeSectionSegment) =
            ReferenceSegments(model).
                Where(Function(item As BridgeSectionSegment) item IsNot Nothing AndAlso
                          String.Equals(item.SourceKey, sourceKey, StringComparison.Ordinal) AndAlso
                          String.Equals(item.GeometryRole, role, StringComparison.OrdinalIgnoreCase)).
                ToList()

        If segments.Count = 0 Then
            Return False
        End If

        Return TryFindSegment(model, sourceKey, role, segments, segment)
    End Function

    Public Function TryFindSegment(ByVal model As BridgeSectionModel,
                                   ByVal sourceKey As String,
                                   ByVal role As String,
                                   ByVal segments As IEnumerable(Of BridgeSectionSegment),
                                   ByRef segment As BridgeSectionSegment) As Boolean

        Dim sourceSegments As List(Of BridgeSectionSegment)
        Dim candidates As List(Of BridgeSectionSegment)

        ' Cleared first so no False return leaves a stale segment in the caller's variable.
        segment = Nothing

        If model Is Nothing OrElse
                String.IsNullOrWhiteSpace(sourceKey) OrElse
                String.IsNullOrWhiteSpace(role) Then
            Return False
        End If

        ' The reference rectangle must have positive width and its top-left Y strictly above its
        ' bottom-right Y; a collapsed or inverted rectangle is rejected.
        If model.ReferenceTopLeftX >= model.ReferenceTopRightX OrElse
                model.ReferenceBottomRightY >= model.ReferenceTopLeftY Then
            Return False
        End If

        sourceSegments = BridgeSectionModelTransformer.GetAssociableSourceSegments(sourceKey, segments)

        candidates = BridgeSectionModelTransformer.Transform(sourceSegments,
                                                             model.ReferenceTopLeftX,
                                                             model.ReferenceTopLeftY,
                                                             model.ReferenceTopRightX,
                                                             model.ReferenceTopRightY,
                                                             model.ReferenceBottomRightY).
                Where(Function(item As BridgeSectionSegment) item IsNot Nothing AndAlso
                          String.Equals(item.SourceKey, sourceKey, StringComparison.Ordinal) AndAlso
                          String.Equals(item.GeometryRole, role, StringComparison.OrdinalIgnoreCase)).
                ToList()

        ' Zero or several matches among the transformed segments both fail; only a unique match is
        ' returned.
        If candidates.Count <> 1 Then
            Return False
        End If

        segment = candidates(0)
        Return True
    End Function

    ''' <summary>
    ''' The point (0, 0) yields Nothing. Otherwise a visible reference is returned when a key and
    ''' role can be attached, or a legacy reference when there is no model or no segment qualifies.
    ''' </summary>
    Public Function BuildPointReference(ByVal x As Double,
                                        ByVal y As Double,
                                        ByVal segments As IEnumerable(Of BridgeSectionSegment),
                                        ByVal model As BridgeSectionModel) As BridgeSectionPointReference

        Dim reference As BridgeSectionPointReference

        If x = 0R AndAlso
                y = 0R Then
            Return Nothing
        End If

        reference = BridgeSectionPointReference.CreateVisible(x, y, Nothing, Nothing)

        If model IsNot Nothing AndAlso
                TrySetPointReference(reference, x, y, segments, model) Then
            Return reference
        End If

        Return BridgeSectionPointReference.CreateLegacy(x, y, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Keeps the reference's key and role when both are non-blank. If either is blank, both are
    ''' replaced by those of the closest segment. The reference changes only on success.
    ''' </summary>
    Public Function TrySetPointReference(ByVal reference As BridgeSectionPointReference,
                                         ByVal x As Double,
                                         ByVal y As Double,
                                         ByVal segments As IEnumerable(Of BridgeSectionSegment),
                                         ByVal model As BridgeSectionModel) As Boolean

        Dim selected As BridgeSectionSegment = Nothing
        Dim sourceKey As String
        Dim geometryRole As String

        ' AndAlso binds tighter than OrElse, so only the exact point (0, 0) is rejected, not a
        ' point with one zero coordinate.
        If reference Is Nothing OrElse
                model Is Nothing OrElse
                x = 0R AndAlso
                y = 0R Then
            Return False
        End If

        sourceKey = reference.SourceKey
        geometryRole = reference.GeometryRole

        If String.IsNullOrWhiteSpace(sourceKey) OrElse
                String.IsNullOrWhiteSpace(geometryRole) Then

            selected = BridgeSectionGeometrySeparation.GetClosestToCurve(x, y, segments, model)

            If selected Is Nothing Then
                Return False
            End If

            sourceKey = selected.SourceKey
            geometryRole = selected.GeometryRole
        End If

        ' The closest segment may itself lack a key or role, so the pair is checked again before
        ' writing.
        If String.IsNullOrWhiteSpace(sourceKey) OrElse
                String.IsNullOrWhiteSpace(geometryRole) Then
            Return False
        End If

        reference.SourceKey = sourceKey
        reference.GeometryRole = geometryRole

        Return True
    End Function

End Module
