' Keeps the current association document for one editing session, together with an undo stack and
' what is known about the source's latest state. Refresh asks DrawingAssociationEngine for a plan
' and, when the plan can be applied and differs from the current document, pushes the current
' document and switches to the proposed one. Style and offset edits push and replace the same way,
' and Undo pops. Freshness, and through it CanExport, is Current only when the document has been
' verified against its own capture, nothing has forced staleness, and the document's capture
' revision equals the last observed source revision.
Option Strict On
Option Explicit On
Option Infer Off
Imports System
Imports System.Collections.Generic

Namespace DrawingCore
Public NotInheritable Class DrawingAssociationSession

    ''' <summary>
    ''' Every replacement of documentValue pushes the previous document here first. Nothing in this
    ''' class clears the stack.
    ''' </summary>
    Private ReadOnly undoDocuments As New Stack(Of DrawingAssociationDocument)()
    Private documentValue As DrawingAssociationDocument
    Private observedGenerationValue As String
    Private observedRevisionValue As String
    ''' <summary>
    ''' Set when the source is reported changed without new identifiers, or when a refresh fails. It
    ''' is cleared by MarkSourceChanged with identifiers and at the start of Refresh.
    ''' </summary>
    Private forcedStale As Boolean
    ''' <summary>
    ''' True when the document replans against its own last known capture into an equivalent
    ''' document. It is recomputed on construction and Undo, and set after a successful refresh.
    ''' </summary>
    Private documentVerified As Boolean

    Public Sub New(ByVal document As DrawingAssociationDocument,
                   ByVal observedSnapshotGeneration As String,
                   ByVal observedSourceRevision As String)
        If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
        documentValue = document
        observedGenerationValue = ContractValidation.RequiredText(observedSnapshotGeneration, NameOf(observedSnapshotGeneration))
        observedRevisionValue = ContractValidation.RequiredText(observedSourceRevision, NameOf(observedSourceRevision))
        ' A document whose stored lengths or references no longer match its own capture starts
        ' Stale even if the revisions agree.
        documentVerified = IsDocumentCoherent(document)
    End Sub

    Public ReadOnly Property Document As DrawingAssociationDocument
        Get
            Return documentValue
        End Get
    End Property

    Public ReadOnly Property ObservedSnapshotGeneration As String
        Get
            Return observedGenerationValue
        End Get
    End Property

    Public ReadOnly Property ObservedSourceRevision As String
        Get
            Return observedRevisionValue
        End Get
    End Property

    Public ReadOnly Property Freshness As AssociationFreshness
        Get
            ' A verified document whose capture revision differs from the observed revision is
            ' still Stale, and forcedStale alone is enough to make it Stale.
            If Not documentVerified OrElse forcedStale OrElse
               Not String.Equals(documentValue.LastKnownCapture.SourceRevision, observedRevisionValue, StringComparison.Ordinal) Then
                Return AssociationFreshness.Stale
            End If
            Return AssociationFreshness.Current
        End Get
    End Property

    Public ReadOnly Property CanExport As Boolean
        Get
            Return Freshness = AssociationFreshness.Current
        End Get
    End Property

    ''' <summary>
    ''' With no arguments the session only marks itself stale and keeps the observed values. With
    ''' arguments, both pass through RequiredText before either field is assigned, so a rejected
    ''' value leaves both observed values as they were. Clearing forcedStale then leaves freshness
    ''' to the revision comparison.
    ''' </summary>
    Public Sub MarkSourceChanged(Optional ByVal snapshotGeneration As String = Nothing, Optional ByVal sourceRevision As String = Nothing)
        If snapshotGeneration Is Nothing AndAlso sourceRevision Is Nothing Then
            forcedStale = True
            Return
        End If
        Dim generation As String = ContractValidation.RequiredText(snapshotGeneration, NameOf(snapshotGeneration))
        observedRevisionValue = ContractValidation.RequiredText(sourceRevision, NameOf(sourceRevision))
        observedGenerationValue = generation
        forcedStale = False
    End Sub

    Public Function Refresh(ByVal capture As SourceCapture) As RefreshPlan
        If capture Is Nothing Then Throw New ArgumentNullException(NameOf(capture))
        ' The observed values are updated before planning, so even a failed plan leaves the
        ' session recording this capture's revision and, through forcedStale, Stale.
        observedGenerationValue = capture.SnapshotGeneration
        observedRevisionValue = capture.SourceRevision
        forcedStale = False
        Dim plan As RefreshPlan = DrawingAssociationEngine.PlanRefresh(documentValue, capture)
        If Not plan.CanApply Then
            forcedStale = True
            Return plan
        End If
        ' An equivalent proposal is not pushed, so refreshing twice against the same capture adds
        ' no undo step. It still marks the current document as verified.
        If DocumentsEquivalent(documentValue, plan.ProposedDocument) Then
            documentVerified = True
            Return plan
        End If
        undoDocuments.Push(documentValue)
        documentValue = plan.ProposedDocument
        documentVerified = True
        Return plan
    End Function

    ''' <summary>
    ''' Exceptions from the factory, and from Refresh itself such as one for a null capture, become
    ''' a failed plan holding the current document and force the session stale.
    ''' </summary>
    Public Function Refresh(ByVal captureFactory As Func(Of SourceCapture)) As RefreshPlan
        If captureFactory Is Nothing Then Throw New ArgumentNullException(NameOf(captureFactory))
        Try
            Return Refresh(captureFactory.Invoke())
        Catch ex As Exception
            forcedStale = True
            Return New RefreshPlan(False, documentValue, New RefreshIssue() {New RefreshIssue(String.Empty, ReferenceResolutionKind.Error, "Не удалось получить снимок источника: " & ex.Message)})
        End Try
    End Function

    Public Sub SetStyle(ByVal style As CubeDrawingStyle)
        If style Is Nothing Then Throw New ArgumentNullException(NameOf(style))
        ' An edit that changes nothing returns without pushing, so the undo history holds only
        ' real changes.
        If documentValue.Style.SemanticallyEquals(style) Then Return
        undoDocuments.Push(documentValue)
        ' A style-only change keeps the capture, bindings and dimensions, so documentVerified is
        ' left as it was.
        documentValue = New DrawingAssociationDocument(documentValue.LastKnownCapture, documentValue.Bindings, documentValue.Dimensions, style)
    End Sub

    Public Sub SetDimensionOffset(ByVal dimensionId As String, ByVal offset As PaperPoint2)
        Dim id As String = ContractValidation.RequiredText(dimensionId, NameOf(dimensionId))
        If offset Is Nothing Then Throw New ArgumentNullException(NameOf(offset))
        Dim found As Boolean = False
        Dim changed As Boolean = False
        Dim updated As New List(Of DrawingDimensionIntent)()
        For Each dimension As DrawingDimensionIntent In documentValue.Dimensions
            If String.Equals(dimension.DimensionId, id, StringComparison.Ordinal) Then
                found = True
                ' Offsets are compared exactly, component by component. An equal offset leaves the
                ' dimension as it is, and if nothing changed no undo step is added.
                If dimension.PaperManualOffset.X = offset.X AndAlso dimension.PaperManualOffset.Y = offset.Y Then
                    updated.Add(dimension)
                Else
                    ' The stored length is kept as it is, and only a refresh recomputes it.
                    updated.Add(New DrawingDimensionIntent(dimension.DimensionId, dimension.FirstFeature, dimension.SecondFeature, offset, dimension.LastComputedMetres))
                    changed = True
                End If
            Else
                updated.Add(dimension)
            End If
        Next
        ' An unknown id throws before any state changes.
        If Not found Then Throw New ArgumentException("Размер не найден.", NameOf(dimensionId))
        If Not changed Then Return
        undoDocuments.Push(documentValue)
        documentValue = New DrawingAssociationDocument(documentValue.LastKnownCapture, documentValue.Bindings, updated, documentValue.Style)
    End Sub

    Public Function Undo() As Boolean
        If undoDocuments.Count = 0 Then Return False
        documentValue = undoDocuments.Pop()
        ' The restored document is re-verified against its own capture. The observed revision is
        ' not rolled back, so a restored document whose capture revision differs from it reads
        ' Stale.
        documentVerified = IsDocumentCoherent(documentValue)
        Return True
    End Function

    ''' <summary>
    ''' Replans a document against the capture it already holds. A coherent document reproduces
    ''' itself, so any difference in references or lengths marks it unverified.
    ''' </summary>
    Private Shared Function IsDocumentCoherent(ByVal document As DrawingAssociationDocument) As Boolean
        Dim plan As RefreshPlan = DrawingAssociationEngine.PlanRefresh(document, document.LastKnownCapture)
        Return plan.CanApply AndAlso DocumentsEquivalent(document, plan.ProposedDocument)
    End Function

    ''' <summary>
    ''' Compares position by position, so the same bindings or dimensions in a different order count
    ''' as different. Lengths and offsets are compared exactly with no tolerance, and captures are
    ''' compared only by SourceRevision.
    ''' </summary>
    Private Shared Function DocumentsEquivalent(ByVal left As DrawingAssociationDocument,
                                                ByVal right As DrawingAssociationDocument) As Boolean
        If left Is Nothing OrElse right Is Nothing OrElse
           Not String.Equals(left.LastKnownCapture.SourceRevision, right.LastKnownCapture.SourceRevision, StringComparison.Ordinal) OrElse
           Not left.Style.SemanticallyEquals(right.Style) OrElse
           left.Bindings.Count <> right.Bindings.Count OrElse
           left.Dimensions.Count <> right.Dimensions.Count Then
            Return False
        End If
        For index As Integer = 0 To left.Bindings.Count - 1
            Dim leftBinding As SourceElementBinding = left.Bindings(index)
            Dim rightBinding As SourceElementBinding = right.Bindings(index)
            If Not String.Equals(leftBinding.BindingId, rightBinding.BindingId, StringComparison.Ordinal) OrElse
               Not ReferencesEqual(leftBinding.Reference, rightBinding.Reference) Then
                Return False
            End If
        Next
        For index As Integer = 0 To left.Dimensions.Count - 1
            Dim leftDimension As DrawingDimensionIntent = left.Dimensions(index)
            Dim rightDimension As DrawingDimensionIntent = right.Dimensions(index)
            If Not String.Equals(leftDimension.DimensionId, rightDimension.DimensionId, StringComparison.Ordinal) OrElse
               Not FeaturesEqual(leftDimension.FirstFeature, rightDimension.FirstFeature) OrElse
               Not FeaturesEqual(leftDimension.SecondFeature, rightDimension.SecondFeature) OrElse
               leftDimension.PaperManualOffset.X <> rightDimension.PaperManualOffset.X OrElse
               leftDimension.PaperManualOffset.Y <> rightDimension.PaperManualOffset.Y OrElse
               leftDimension.LastComputedMetres <> rightDimension.LastComputedMetres Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Scope is compared through Matches, and the remaining reference fields by ordinal string
    ''' equality or value equality.
    ''' </summary>
    Private Shared Function ReferencesEqual(ByVal left As SourceElementReference, ByVal right As SourceElementReference) As Boolean
        Return left.Scope.Matches(right.Scope) AndAlso
               String.Equals(left.RawElementId, right.RawElementId, StringComparison.Ordinal) AndAlso
               String.Equals(left.SemanticKey, right.SemanticKey, StringComparison.Ordinal) AndAlso
               String.Equals(left.LogicalKind, right.LogicalKind, StringComparison.Ordinal) AndAlso
               left.Representation = right.Representation
    End Function

    Private Shared Function FeaturesEqual(ByVal left As SemanticFeatureReference, ByVal right As SemanticFeatureReference) As Boolean
        Return String.Equals(left.BindingId, right.BindingId, StringComparison.Ordinal) AndAlso
               left.Axis = right.Axis AndAlso
               left.Extremum = right.Extremum
    End Function

End Class
End Namespace
