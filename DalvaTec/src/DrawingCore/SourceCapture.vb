' Builds an immutable capture of the source elements for one support scope, with a frame, a
' generation label and a revision hash. Two shorter overloads chain into the full constructor,
' defaulting annotations to Nothing and plan geometry to the empty snapshot. A fourth constructor
' derives the frame from axis points instead. Each constructor copies the element sequence once,
' rejecting null entries and elements from another scope, then hashes scope, frame and elements
' through StableContractHash. When plan geometry is present, its revision is folded into the
' source revision, and each feature owner must match exactly one model element.
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq
Imports DalvaTec.DrawingCore

Namespace DrawingCore

    Public NotInheritable Class SourceCapture
        Private ReadOnly elementsValue As ReadOnlyCollection(Of SourceElementSnapshot)

        ''' <summary>
        ''' Without annotations or plan geometry, SourceRevision is the plain element hash and
        ''' AnnotationRevision stays Nothing.
        ''' </summary>
        Public Sub New(scope As SupportScope,
                       snapshotGeneration As String,
                       frame As SourceFrame,
                       elements As IEnumerable(Of SourceElementSnapshot))
            Me.New(scope, snapshotGeneration, frame, elements, Nothing, ProjectionPlanGeometrySnapshot.Empty)
        End Sub

        Public Sub New(scope As SupportScope,
                       snapshotGeneration As String,
                       frame As SourceFrame,
                       elements As IEnumerable(Of SourceElementSnapshot),
                       bridgePlanAnnotations As BridgePlanAnnotationSnapshot)
            Me.New(scope,
                   snapshotGeneration,
                   frame,
                   elements,
                   bridgePlanAnnotations,
                   ProjectionPlanGeometrySnapshot.Empty)
        End Sub

        Public Sub New(scope As SupportScope,
                       snapshotGeneration As String,
                       frame As SourceFrame,
                       elements As IEnumerable(Of SourceElementSnapshot),
                       bridgePlanAnnotations As BridgePlanAnnotationSnapshot,
                       planGeometry As ProjectionPlanGeometrySnapshot)
            If scope Is Nothing Then
                Throw New ArgumentNullException(NameOf(scope))
            End If

            If frame Is Nothing Then
                Throw New ArgumentNullException(NameOf(frame))
            End If

            If elements Is Nothing Then
                Throw New ArgumentNullException(NameOf(elements))
            End If

            If planGeometry Is Nothing Then
                Throw New ArgumentNullException(NameOf(planGeometry))
            End If

            ' The sequence is enumerated only here, so a single-pass source is safe to pass in.
            ' The same list then feeds geometry validation, the read-only collection and the hash,
            ' so all three see the same elements in input order.
            Dim validatedElements = New List(Of SourceElementSnapshot)()
            For Each element In elements
                If element Is Nothing Then
                    Throw New ArgumentException("Коллекция содержит пустой снимок элемента.", NameOf(elements))
                End If

                If Not scope.Matches(element.Reference.Scope) Then
                    Throw New ArgumentException("Снимок элемента относится к другой опоре.", NameOf(elements))
                End If

                validatedElements.Add(element)
            Next

            ' Runs after the scope check, so owner counts only include elements already accepted
            ' for this scope.
            ValidatePlanGeometry(validatedElements, planGeometry, NameOf(planGeometry))

            Me.Scope = scope
            ' The generation label is checked after the elements, so an element error is reported
            ' before a blank label.
            Me.SnapshotGeneration = ContractValidation.RequiredText(snapshotGeneration, NameOf(snapshotGeneration))
            Me.Frame = frame
            Me.elementsValue = New ReadOnlyCollection(Of SourceElementSnapshot)(validatedElements)
            Me.SourceRevision = StableContractHash.Capture(scope, frame, validatedElements)
            ' With empty geometry the revision stays the plain hash, which matches what the
            ' shorter overloads produce for the same inputs.
            If Not planGeometry.IsEmpty Then
                Me.SourceRevision = StableContractHash.CaptureWithPlanGeometry(Me.SourceRevision, planGeometry.Revision)
            End If
            Me.BridgePlanAnnotations = bridgePlanAnnotations
            ' AnnotationRevision copies the annotation snapshot's own revision and is Nothing when
            ' no annotations are given.
            Me.AnnotationRevision = If(bridgePlanAnnotations Is Nothing, Nothing, bridgePlanAnnotations.AnnotationRevision)
            Me.PlanGeometry = planGeometry
        End Sub

        ''' <summary>
        ''' Builds the frame from two axis points, with previousFrame passed straight to
        ''' SourceFrame.Create. This path never carries annotations or plan geometry, so no geometry
        ''' check is needed.
        ''' </summary>
        Public Sub New(scope As SupportScope,
                       snapshotGeneration As String,
                       axisStart As ModelPoint3,
                       axisEnd As ModelPoint3,
                       elements As IEnumerable(Of SourceElementSnapshot),
                       Optional previousFrame As SourceFrame = Nothing)
            If scope Is Nothing Then
                Throw New ArgumentNullException(NameOf(scope))
            End If

            If axisStart Is Nothing Then
                Throw New ArgumentNullException(NameOf(axisStart))
            End If

            If axisEnd Is Nothing Then
                Throw New ArgumentNullException(NameOf(axisEnd))
            End If

            If elements Is Nothing Then
                Throw New ArgumentNullException(NameOf(elements))
            End If

            Dim validatedElements = New List(Of SourceElementSnapshot)()
            For Each element In elements
                If element Is Nothing Then
                    Throw New ArgumentException("Коллекция содержит пустой снимок элемента.", NameOf(elements))
                End If

                If Not scope.Matches(element.Reference.Scope) Then
                    Throw New ArgumentException("Снимок элемента относится к другой опоре.", NameOf(elements))
                End If

                validatedElements.Add(element)
            Next

            Me.Scope = scope
            Me.SnapshotGeneration = ContractValidation.RequiredText(snapshotGeneration, NameOf(snapshotGeneration))
            Me.Frame = SourceFrame.Create(axisStart, axisEnd, previousFrame)
            Me.elementsValue = New ReadOnlyCollection(Of SourceElementSnapshot)(validatedElements)
            ' Hashes the frame that Create produced rather than the raw axis points.
            Me.SourceRevision = StableContractHash.Capture(scope, Me.Frame, validatedElements)
            Me.BridgePlanAnnotations = Nothing
            Me.AnnotationRevision = Nothing
            Me.PlanGeometry = ProjectionPlanGeometrySnapshot.Empty
        End Sub

        Public ReadOnly Property Scope As SupportScope
        Public ReadOnly Property SnapshotGeneration As String
        Public ReadOnly Property Frame As SourceFrame
        Public ReadOnly Property Elements As IReadOnlyList(Of SourceElementSnapshot)
            Get
                Return elementsValue
            End Get
        End Property
        Public ReadOnly Property SourceRevision As String
        Public ReadOnly Property BridgePlanAnnotations As BridgePlanAnnotationSnapshot
        Public ReadOnly Property AnnotationRevision As String
        Public ReadOnly Property PlanGeometry As ProjectionPlanGeometrySnapshot

        ''' <summary>
        ''' Each distinct owner key across all features must match exactly one element with the
        ''' Model representation. For example, owners A and B with model elements A, A and B fail
        ''' because A counts 2. An owner with no model element fails with a count of 0.
        ''' </summary>
        Private Shared Sub ValidatePlanGeometry(elements As IEnumerable(Of SourceElementSnapshot),
                                                planGeometry As ProjectionPlanGeometrySnapshot,
                                                parameterName As String)
            If planGeometry.IsEmpty Then
                Return
            End If

            ' The comparison is ordinal and case-sensitive. The set drops owners that repeat
            ' across features, so each owner is counted once.
            Dim ownerKeys = New HashSet(Of String)(
                planGeometry.Features.SelectMany(Function(feature) feature.OwnerSemanticKeys),
                StringComparer.Ordinal)
            Dim ownerCounts = New Dictionary(Of String, Integer)(StringComparer.Ordinal)
            For Each ownerKey In ownerKeys
                ownerCounts.Add(ownerKey, 0)
            Next

            For Each element In elements
                ' Elements of any other representation are skipped, so they neither satisfy nor
                ' break the one-to-one rule, even when their key matches an owner.
                If element.Reference.Representation <> SourceRepresentation.Model Then
                    Continue For
                End If

                Dim semanticKey = element.Reference.SemanticKey
                ' Model elements whose key owns no feature are ignored, so the geometry need not
                ' cover every element.
                If ownerKeys.Contains(semanticKey) Then
                    ownerCounts(semanticKey) += 1
                End If
            Next

            For Each ownerKey In ownerKeys
                If ownerCounts(ownerKey) <> 1 Then
                    Throw New ArgumentException(
                        "Владелец плановой геометрии должен однозначно соответствовать модели снимка.",
                        parameterName)
                End If
            Next
        End Sub

    End Class

End Namespace
