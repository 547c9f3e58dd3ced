' Turns a stored association document and a newer source capture into a refresh plan without
' changing either input. Each binding is resolved against the capture, only exact matches are
' accepted, and any miss ends the plan before dimensions are measured. Each dimension is then
' remeasured as the distance along one local axis between two extreme vertex coordinates of its
' bound elements, and a successful plan carries a new document tied to the capture. Failures come
' back as plans that keep the original document and list the issues, and exceptions raised while
' planning become such plans instead of escaping.
Option Strict On
Option Explicit On
Option Infer Off
Imports System
Imports System.Collections.Generic
Imports System.Linq

Namespace DrawingCore
Public NotInheritable Class DrawingAssociationEngine

    ''' <summary>
    ''' The private constructor means the class is used only through its shared functions.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function PlanRefresh(ByVal document As DrawingAssociationDocument, ByVal capture As SourceCapture) As RefreshPlan
        If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
        If capture Is Nothing Then Throw New ArgumentNullException(NameOf(capture))
        ' A capture from another scope is rejected before any binding is resolved. The issue has
        ' an empty binding id because it concerns the whole document.
        If Not document.LastKnownCapture.Scope.Matches(capture.Scope) Then
            Return Failed(document, New RefreshIssue(String.Empty, ReferenceResolutionKind.Incompatible, "Снимок относится к другой опоре."))
        End If
        Try
            Dim issues As New List(Of RefreshIssue)()
            Dim resolvedByBinding As New Dictionary(Of String, SourceElementSnapshot)(StringComparer.Ordinal)
            Dim updatedBindings As New List(Of SourceElementBinding)()
            ' Resolved elements are keyed by BindingId so dimensions can find them. Ids are unique
            ' in any document, so Add cannot collide.
            For Each binding As SourceElementBinding In document.Bindings
                Dim resolution As ReferenceResolution = SourceReferenceResolver.Resolve(binding.Reference, capture)
                ' Only Exact counts as resolved. ReplacementCandidate and every other kind become
                ' an issue carrying the resolver's message.
                If resolution.Kind = ReferenceResolutionKind.Exact Then
                    resolvedByBinding.Add(binding.BindingId, resolution.Element)
                    ' The binding keeps its id but takes the reference of the element found in the
                    ' new capture.
                    updatedBindings.Add(New SourceElementBinding(binding.BindingId, resolution.Element.Reference))
                Else
                    issues.Add(New RefreshIssue(binding.BindingId, resolution.Kind, resolution.Message))
                End If
            Next
            ' Binding problems end the plan here, so dimension issues are reported only when every
            ' binding resolved.
            If issues.Count <> 0 Then Return New RefreshPlan(False, document, issues)
            Dim updatedDimensions As New List(Of DrawingDimensionIntent)()
            For Each dimension As DrawingDimensionIntent In document.Dimensions
                ' Measuring needs both ends on one axis. A mismatch records an issue and moves on,
                ' so every bad dimension is reported in one pass.
                If dimension.FirstFeature.Axis <> dimension.SecondFeature.Axis Then
                    issues.Add(New RefreshIssue(dimension.FirstFeature.BindingId, ReferenceResolutionKind.Exact, "Обе семантические границы размера должны использовать одну ось."))
                    Continue For
                End If
                Dim firstValue As Double
                If Not TryResolveFeature(dimension.FirstFeature, capture.Frame, resolvedByBinding, firstValue) Then
                    issues.Add(New RefreshIssue(dimension.FirstFeature.BindingId, ReferenceResolutionKind.Exact, "У разрешенного источника отсутствуют вершины для семантического признака."))
                    Continue For
                End If
                Dim secondValue As Double
                If Not TryResolveFeature(dimension.SecondFeature, capture.Frame, resolvedByBinding, secondValue) Then
                    issues.Add(New RefreshIssue(dimension.SecondFeature.BindingId, ReferenceResolutionKind.Exact, "У разрешенного источника отсутствуют вершины для семантического признака."))
                    Continue For
                End If
                ' For example, a first feature of X minimum over local X values 1.0, 3.5 and 2.0
                ' gives 1.0, and a second feature of X maximum over 4.0 and 6.25 gives 6.25, so
                ' the stored length is 5.25. Abs keeps the result non-negative whichever end is
                ' larger, as DrawingDimensionIntent requires.
                Dim computedMetres As Double = Math.Abs(secondValue - firstValue)
                ContractValidation.Finite(computedMetres, NameOf(capture))
                ' The manual paper offset is carried over unchanged, and only the computed length
                ' is replaced.
                updatedDimensions.Add(New DrawingDimensionIntent(dimension.DimensionId, dimension.FirstFeature, dimension.SecondFeature, dimension.PaperManualOffset, computedMetres))
            Next
            If issues.Count <> 0 Then Return New RefreshPlan(False, document, issues)
            ' The proposed document takes the new capture as its last known capture and keeps the
            ' old style. Its constructor rechecks scope, id uniqueness and feature references.
            Dim proposed As New DrawingAssociationDocument(capture, updatedBindings, updatedDimensions, document.Style)
            Return New RefreshPlan(True, proposed, Array.Empty(Of RefreshIssue)())
        Catch ex As Exception
            Return Failed(document, New RefreshIssue(String.Empty, ReferenceResolutionKind.Error, "Обновление не сформировано: " & ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Finds the extreme coordinate a feature asks for across all vertices of its resolved element,
    ''' measured in the capture frame's local axes. It returns False when the binding was not
    ''' resolved or the element has no triangles, because hasValue then stays False and coordinate
    ''' is left at 0.
    ''' </summary>
    Private Shared Function TryResolveFeature(ByVal feature As SemanticFeatureReference,
                                              ByVal frame As SourceFrame,
                                              ByVal resolvedByBinding As IDictionary(Of String, SourceElementSnapshot),
                                              ByRef coordinate As Double) As Boolean
        Dim element As SourceElementSnapshot = Nothing
        If Not resolvedByBinding.TryGetValue(feature.BindingId, element) Then Return False
        Dim hasValue As Boolean = False
        Dim best As Double = 0.0R
        ' Shared vertices are visited once per triangle, and repeats cannot change a minimum or
        ' maximum.
        For Each triangle As ModelTriangle In element.Triangles
            Accumulate(frame.ToLocal(triangle.A), feature, hasValue, best)
            Accumulate(frame.ToLocal(triangle.B), feature, hasValue, best)
            Accumulate(frame.ToLocal(triangle.C), feature, hasValue, best)
        Next
        coordinate = best
        Return hasValue
    End Function

    Private Shared Sub Accumulate(ByVal point As ModelPoint3, ByVal feature As SemanticFeatureReference, ByRef hasValue As Boolean, ByRef best As Double)
        Dim candidate As Double
        Select Case feature.Axis
            Case SemanticAxis.X
                candidate = point.X
            Case SemanticAxis.Y
                candidate = point.Y
            Case SemanticAxis.Z
                candidate = point.Z
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(feature))
        End Select
        ' The first vertex seeds the running value whatever the extremum, so later vertices
        ' compare against a real coordinate rather than the 0.0 start.
        If Not hasValue Then
            best = candidate
            hasValue = True
            Return
        End If
        If feature.Extremum = SemanticExtremum.Minimum Then
            If candidate < best Then best = candidate
        ElseIf feature.Extremum = SemanticExtremum.Maximum Then
            If candidate > best Then best = candidate
        Else
            Throw New ArgumentOutOfRangeException(NameOf(feature))
        End If
    End Sub

    ''' <summary>
    ''' RefreshPlan needs a document even when it cannot be applied, so failures return the
    ''' unchanged input document with a single issue.
    ''' </summary>
    Private Shared Function Failed(ByVal document As DrawingAssociationDocument, ByVal issue As RefreshIssue) As RefreshPlan
        Return New RefreshPlan(False, document, New RefreshIssue() {issue})
    End Function

End Class
End Namespace
