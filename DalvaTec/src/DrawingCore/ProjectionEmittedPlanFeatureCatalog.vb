' Collects emitted plan-geometry features and the anchor curves attached to them into a read-only
' registry. The constructor rejects null items, a view id used with two kinds, duplicate
' identities and curves without a feature, so every later query runs against a consistent set.
' Features are keyed by EmittedIdentity, a value built from the view id, the projection kind and
' the reference's scope ids, raw id, semantic key, logical kind and representation. Curves are
' keyed by EmittedCurveIdentity, which adds a primitive key and a geometry revision. Contains and
' TryGetCurve turn a ProjectionKind into its canonical id and delegate to the ById variants, which
' do the hash lookups.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace DrawingCore

''' <summary>
''' Semantic registry of emitted plan geometry and its anchor curves. It
''' compares model identity rather than DWG handles.
''' </summary>
Friend NotInheritable Class ProjectionEmittedPlanFeatureCatalog

    ''' <summary>
    ''' Features in the order they were supplied, exposed read-only once both validation loops have
    ''' passed.
    ''' </summary>
    Private ReadOnly entriesValue As _
        ReadOnlyCollection(Of ProjectionEmittedPlanFeature)

    ''' <summary>
    ''' Curves in input order; each has passed the orphan check and the duplicate check in the
    ''' constructor.
    ''' </summary>
    Private ReadOnly curveEntriesValue As _
        ReadOnlyCollection(Of ProjectionEmittedPlanCurve)

    ''' <summary>
    ''' Value identities of all features, shared by the curve check in the constructor and by
    ''' ContainsById.
    ''' </summary>
    Private ReadOnly identitiesValue As _
        HashSet(Of EmittedIdentity)

    ''' <summary>
    ''' Curve lookup keyed by feature identity plus primitive key and revision, read only by
    ''' TryGetCurveById.
    ''' </summary>
    Private ReadOnly curveEntriesByIdentity As _
        Dictionary(Of EmittedCurveIdentity, ProjectionEmittedPlanCurve)

    Private ReadOnly viewKindsByIdValue As Dictionary(Of String, ProjectionKind)

    ''' <summary>
    ''' Feature-only overload that passes an empty curve sequence, so the catalog still answers
    ''' Contains but every TryGetCurve returns False.
    ''' </summary>
    Friend Sub New(
            entries As IEnumerable(Of ProjectionEmittedPlanFeature))

        Me.New(
            entries,
            Array.Empty(Of ProjectionEmittedPlanCurve)())
    End Sub

    Friend Sub New(
            entries As IEnumerable(Of ProjectionEmittedPlanFeature),
            curves As IEnumerable(Of ProjectionEmittedPlanCurve))

        If entries Is Nothing Then
            Throw New ArgumentNullException(NameOf(entries))
        End If

        If curves Is Nothing Then
            Throw New ArgumentNullException(NameOf(curves))
        End If

        Dim validEntries =
            New List(Of ProjectionEmittedPlanFeature)()

        Dim identities =
            New HashSet(Of EmittedIdentity)()
        Dim viewKinds = New Dictionary(Of String, ProjectionKind)(StringComparer.Ordinal)

        ' One pass over the entries in which the first bad item throws, and no fields are assigned
        ' until both loops finish, so no half-built catalog exists.
        For Each entry In entries

            If entry Is Nothing Then
                Throw New ArgumentException(
                    "Каталог содержит пустую запись.",
                    NameOf(entries))
            End If

            ' A view id is bound to the first ProjectionKind it appears with: "top"/Top followed
            ' by "top"/Front throws, while a second "top"/Top entry passes this check.
            Dim existingKind As ProjectionKind
            If viewKinds.TryGetValue(entry.ViewId, existingKind) Then
                If existingKind <> entry.View Then
                    Throw New ArgumentException(
                        "Один идентификатор каталога относится к разным видам.",
                        NameOf(entries))
                End If
            Else
                viewKinds.Add(entry.ViewId, entry.View)
            End If

            ' HashSet.Add returns False for an equal identity, so two separate entry objects with
            ' the same view id, kind and reference fields are rejected as duplicates.
            If Not identities.Add(
                New EmittedIdentity(
                    entry.ViewId, entry.View, entry.Reference)) Then

                Throw New ArgumentException(
                    "Каталог содержит повторную плановую геометрию одного вида.",
                    NameOf(entries))
            End If

            validEntries.Add(entry)
        Next

        Dim validCurves = New List(Of ProjectionEmittedPlanCurve)()
        Dim curveIdentities = New Dictionary(Of EmittedCurveIdentity, ProjectionEmittedPlanCurve)()
        ' Curves are checked against the features collected above, which is why all entries are
        ' processed first.
        For Each curve In curves
            If curve Is Nothing Then Throw New ArgumentException("Каталог содержит пустую запись кривой.", NameOf(curves))
            Dim existingKind As ProjectionKind
            ' Only a clash with a view id already known is reported here; a curve whose view id no
            ' entry uses falls through and fails the feature check below, since its identity
            ' cannot be in the set.
            If viewKinds.TryGetValue(curve.ViewId, existingKind) AndAlso existingKind <> curve.View Then
                Throw New ArgumentException("Один идентификатор каталога относится к разным видам.", NameOf(curves))
            End If
            Dim featureIdentity = New EmittedIdentity(curve.ViewId, curve.View, curve.Reference)
            ' Each curve must anchor to an existing feature with the same view id, kind and
            ' reference identity fields.
            If Not identities.Contains(featureIdentity) Then Throw New ArgumentException("Якорная кривая не имеет соответствующей записи плановой геометрии.", NameOf(curves))
            ' Two curves on one feature are distinct if their primitive key or revision differs
            ' ordinally; matching all three parts makes a duplicate.
            Dim curveIdentity = New EmittedCurveIdentity(featureIdentity, curve.PrimitiveKey, curve.FeatureGeometryRevision)
            If curveIdentities.ContainsKey(curveIdentity) Then Throw New ArgumentException("Каталог содержит повторную якорную кривую одного вида.", NameOf(curves))
            curveIdentities.Add(curveIdentity, curve)
            validCurves.Add(curve)
        Next

        Me.entriesValue =
            New ReadOnlyCollection(Of ProjectionEmittedPlanFeature)(
                validEntries)

        Me.curveEntriesValue =
            New ReadOnlyCollection(Of ProjectionEmittedPlanCurve)(
                validCurves)

        Me.identitiesValue = identities
        Me.curveEntriesByIdentity = curveIdentities
        Me.viewKindsByIdValue = viewKinds
    End Sub

    Friend ReadOnly Property Entries _
        As IReadOnlyList(Of ProjectionEmittedPlanFeature)

        Get
            Return Me.entriesValue
        End Get
    End Property

    Friend ReadOnly Property CurveEntries _
        As IReadOnlyList(Of ProjectionEmittedPlanCurve)

        Get
            Return Me.curveEntriesValue
        End Get
    End Property

    ''' <summary>
    ''' Kinds other than Front, Top and Left return False without any lookup.
    ''' </summary>
    Friend Function Contains(
            view As ProjectionKind,
            reference As SourceElementReference) _
        As Boolean

        Dim viewId As String = Nothing
        If Not TryCanonicalViewId(view, viewId) Then Return False
        Return ContainsById(viewId, view, reference)
    End Function

    Friend Function ContainsById(
            viewId As String,
            view As ProjectionKind,
            reference As SourceElementReference) _
        As Boolean

        ' The null and PlanGeometry checks run first because AndAlso short-circuits and
        ' EmittedIdentity's constructor dereferences reference; a reference with any other
        ' representation is reported as absent.
        Return viewId IsNot Nothing AndAlso
               reference IsNot Nothing AndAlso
               reference.Representation =
                   SourceRepresentation.PlanGeometry AndAlso
               identitiesValue.Contains(
                   New EmittedIdentity(
                       viewId, view, reference))
    End Function

    ''' <summary>
    ''' entry is cleared first so it is Nothing on every False path, including an unsupported view
    ''' kind.
    ''' </summary>
    Friend Function TryGetCurve(
            view As ProjectionKind,
            reference As SourceElementReference,
            primitiveKey As String,
            featureGeometryRevision As String,
            ByRef entry As ProjectionEmittedPlanCurve) As Boolean

        entry = Nothing
        Dim viewId As String = Nothing
        If Not TryCanonicalViewId(view, viewId) Then Return False
        Return TryGetCurveById(viewId, view, reference, primitiveKey, featureGeometryRevision, entry)
    End Function

    Friend Function TryGetCurveById(
            viewId As String,
            view As ProjectionKind,
            reference As SourceElementReference,
            primitiveKey As String,
            featureGeometryRevision As String,
            ByRef entry As ProjectionEmittedPlanCurve) As Boolean

        entry = Nothing
        ' A blank or whitespace primitive key or revision returns False before the lookup; keys
        ' compare ordinally, so "Arc1" and "arc1" are different curves.
        Return viewId IsNot Nothing AndAlso
               reference IsNot Nothing AndAlso
               reference.Representation = SourceRepresentation.PlanGeometry AndAlso
               Not String.IsNullOrWhiteSpace(primitiveKey) AndAlso
               Not String.IsNullOrWhiteSpace(featureGeometryRevision) AndAlso
               curveEntriesByIdentity.TryGetValue(
                   New EmittedCurveIdentity(
                       New EmittedIdentity(viewId, view, reference),
                       primitiveKey,
                       featureGeometryRevision),
                   entry)
    End Function

    ''' <summary>
    ''' Maps the three supported kinds to lower-case ids; entries must carry the same strings for
    ''' the kind-based lookups to find them.
    ''' </summary>
    Private Shared Function TryCanonicalViewId(
            view As ProjectionKind,
            ByRef viewId As String) As Boolean

        Select Case view
            Case ProjectionKind.Front
                viewId = "front"

            Case ProjectionKind.Top
                viewId = "top"

            Case ProjectionKind.Left
                viewId = "left"

            Case Else
                viewId = Nothing
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Value key for an anchor curve: a feature identity plus primitive key and geometry revision,
    ''' with the two strings compared ordinally.
    ''' </summary>
    Private Structure EmittedCurveIdentity
        Implements IEquatable(Of EmittedCurveIdentity)

        Private ReadOnly FeatureIdentity As EmittedIdentity
        Private ReadOnly PrimitiveKey As String
        Private ReadOnly FeatureGeometryRevision As String

        Friend Sub New(featureIdentity As EmittedIdentity, primitiveKey As String, featureGeometryRevision As String)
            Me.FeatureIdentity = featureIdentity
            Me.PrimitiveKey = primitiveKey
            Me.FeatureGeometryRevision = featureGeometryRevision
        End Sub

        Public Overloads Function Equals(other As EmittedCurveIdentity) As Boolean _
            Implements IEquatable(Of EmittedCurveIdentity).Equals
            Return Me.FeatureIdentity.Equals(other.FeatureIdentity) AndAlso
                   String.Equals(Me.PrimitiveKey, other.PrimitiveKey, StringComparison.Ordinal) AndAlso
                   String.Equals(Me.FeatureGeometryRevision, other.FeatureGeometryRevision, StringComparison.Ordinal)
        End Function

        Public Overrides Function Equals(value As Object) As Boolean
            Return TypeOf value Is EmittedCurveIdentity AndAlso Equals(DirectCast(value, EmittedCurveIdentity))
        End Function

        ''' <summary>
        ''' Chains the feature hash through CombineHash for both strings; every step is masked to 31
        ''' bits, so the final CInt cannot overflow.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Dim hash = CombineHash(CombineHash(Me.FeatureIdentity.GetHashCode() And Integer.MaxValue, Me.PrimitiveKey), Me.FeatureGeometryRevision)
            Return CInt(hash And 2147483647L)
        End Function

        ''' <summary>
        ''' Multiplies the running hash by 397, XORs in the masked ordinal string hash and keeps the
        ''' low 31 bits; hash 1 with string hash 5 gives 397 Xor 5 = 392. Nothing is hashed as the
        ''' empty string.
        ''' </summary>
        Private Shared Function CombineHash(hash As Long, value As String) As Long
            Return ((hash * 397L) Xor (StringComparer.Ordinal.GetHashCode(If(value, String.Empty)) And Integer.MaxValue)) And 2147483647L
        End Function
    End Structure

    ''' <summary>
    ''' Value key for a plan feature: the view id and kind plus fields copied from the reference, so
    ''' two distinct SourceElementReference objects with equal fields match. A non-null reference is
    ''' required.
    ''' </summary>
    Private Structure EmittedIdentity

        Implements System.IEquatable(Of EmittedIdentity)

        Private ReadOnly ViewId As String
        Private ReadOnly View As ProjectionKind
        Private ReadOnly BridgeId As String
        Private ReadOnly AxisId As String
        Private ReadOnly RawId As String
        Private ReadOnly StableKey As String
        Private ReadOnly SourceRole As String
        Private ReadOnly Representation As SourceRepresentation

        Friend Sub New(
                viewId As String,
                view As ProjectionKind,
                reference As SourceElementReference)

            Me.ViewId = viewId
            Me.View = view
            Me.BridgeId = reference.Scope.BridgeId
            Me.AxisId = reference.Scope.SupportAxisRawId
            Me.RawId = reference.RawElementId
            Me.StableKey = reference.SemanticKey
            Me.SourceRole = reference.LogicalKind
            Me.Representation = reference.Representation
        End Sub

        ''' <summary>
        ''' Every field must match, and strings compare ordinally, so a case difference in any id
        ''' produces a different identity.
        ''' </summary>
        Public Overloads Function Equals(
                other As EmittedIdentity) As Boolean _
            Implements IEquatable(Of EmittedIdentity).Equals

            Return String.Equals(
                       Me.ViewId,
                       other.ViewId,
                       StringComparison.Ordinal) AndAlso
                   Me.View = other.View AndAlso
                   String.Equals(
                       Me.BridgeId,
                       other.BridgeId,
                       StringComparison.Ordinal) AndAlso
                   String.Equals(
                       Me.AxisId,
                       other.AxisId,
                       StringComparison.Ordinal) AndAlso
                   String.Equals(
                       Me.RawId,
                       other.RawId,
                       StringComparison.Ordinal) AndAlso
                   String.Equals(
                       Me.StableKey,
                       other.StableKey,
                       StringComparison.Ordinal) AndAlso
                   String.Equals(
                       Me.SourceRole,
                       other.SourceRole,
                       StringComparison.Ordinal) AndAlso
                   Me.Representation = other.Representation
        End Function

        Public Overrides Function Equals(value As Object) As Boolean
            Return TypeOf value Is EmittedIdentity AndAlso
                   Me.Equals(DirectCast(value, EmittedIdentity))
        End Function

        ''' <summary>
        ''' Seeds with the view id hash times 397 XOR the kind, chains the five strings through
        ''' CombineHash, then folds in the representation; the 31-bit masks keep each intermediate
        ''' non-negative, so the final CInt fits.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return CInt(((CombineHash(CombineHash(CombineHash(CombineHash(CombineHash(
                (((StringComparer.Ordinal.GetHashCode(If(Me.ViewId, String.Empty)) And Integer.MaxValue) * 397L) Xor (CInt(Me.View) And Integer.MaxValue)) And 2147483647L,
                Me.BridgeId),
                Me.AxisId),
                Me.RawId),
                Me.StableKey),
                Me.SourceRole) * 397L) Xor CInt(Me.Representation)) And 2147483647L)
        End Function

        Private Shared Function CombineHash(
                hash As Long,
                value As String) As Long

            Return ((hash * 397L) Xor
                    (StringComparer.Ordinal.GetHashCode(
                        If(value, String.Empty)) And Integer.MaxValue)) And 2147483647L
        End Function

    End Structure

End Class
End Namespace
