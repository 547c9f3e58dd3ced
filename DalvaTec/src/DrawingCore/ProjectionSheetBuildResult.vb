' Carries everything produced by one projection sheet build: the sheet document, source capture,
' settings, annotations and their resolution, pick map, emitted feature catalogs, dimension
' catalog, render spec and a copied list of quality notes. It also keeps private validation state
' from the build: the renderer that produced it, a primitive fingerprint and an initial-validity
' flag. The publish and intact checks pass this state back to that renderer. Disposal releases the
' document once.
Imports System.Collections.ObjectModel

Namespace DrawingCore
Public NotInheritable Class ProjectionSheetBuildResult
    Implements IDisposable

    ''' <summary>
    ''' When this is Nothing, every CanPublish and IsIntact call returns False without contacting a
    ''' renderer.
    ''' </summary>
    Private ReadOnly owner As ProjectionSheetRenderer
    ''' <summary>
    ''' Never exposed; it is handed unchanged to the owner's check methods together with this
    ''' result.
    ''' </summary>
    Private ReadOnly primitiveFingerprint As String
    Private ReadOnly initiallyValid As Boolean
    Private ReadOnly qualityNotesValue As ReadOnlyCollection(Of String)
    ''' <summary>
    ''' Set only by Dispose; the other properties stay readable after disposal.
    ''' </summary>
    Private disposedValue As Boolean

    Friend Sub New(
            ByVal ownerValue As ProjectionSheetRenderer,
            ByVal documentValue As SheetDocument,
            ByVal captureValue As SourceCapture,
            ByVal settingsValue As ProjectionDrawingSettings,
            ByVal annotationsValue As ProjectionAnnotationDocument,
            ByVal annotationResolutionValue As ProjectionAnnotationResolution,
            ByVal pickMapValue As ProjectionPickMap,
            ByVal emittedPlanFeaturesValue As ProjectionEmittedPlanFeatureCatalog,
            ByVal emittedSectionFeaturesValue As ProjectionEmittedSectionFeatureCatalog,
            ByVal dimensionCatalogValue As ProjectionDimensionDescriptorCatalog,
            ByVal renderSpecValue As SheetRenderSpec,
            ByVal initiallyValidValue As Boolean,
            ByVal primitiveFingerprintValue As String,
            ByVal qualityNotes As IEnumerable(Of String))
        owner = ownerValue
        _Document = documentValue
        _SourceCapture = captureValue
        _Settings = settingsValue
        _Annotations = annotationsValue
        _AnnotationResolution = annotationResolutionValue
        _PickMap = pickMapValue
        _EmittedPlanFeatures = emittedPlanFeaturesValue
        _EmittedSectionFeatures = emittedSectionFeaturesValue
        _DimensionCatalog = dimensionCatalogValue
        _RenderSpec = renderSpecValue
        initiallyValid = initiallyValidValue
        primitiveFingerprint = primitiveFingerprintValue
        ' Copies the notes into a new list, so later changes to the source sequence do not show in
        ' QualityNotes.
        qualityNotesValue = New ReadOnlyCollection(Of String)(qualityNotes.ToList())
    End Sub

    Public ReadOnly Property Document As SheetDocument
    Public ReadOnly Property SourceCapture As SourceCapture
    Public ReadOnly Property Settings As ProjectionDrawingSettings
    Public ReadOnly Property Annotations As ProjectionAnnotationDocument
    Public ReadOnly Property AnnotationResolution As ProjectionAnnotationResolution
    Friend ReadOnly Property PickMap As ProjectionPickMap
    Friend ReadOnly Property EmittedPlanFeatures As ProjectionEmittedPlanFeatureCatalog
    Friend ReadOnly Property EmittedSectionFeatures As ProjectionEmittedSectionFeatureCatalog
    Friend ReadOnly Property DimensionCatalog As ProjectionDimensionDescriptorCatalog
    Public ReadOnly Property RenderSpec As SheetRenderSpec
    Public ReadOnly Property QualityNotes As IReadOnlyList(Of String)
        Get
            Return qualityNotesValue
        End Get
    End Property

    Public ReadOnly Property IsDisposed As Boolean
        Get
            Return disposedValue
        End Get
    End Property

    ''' <summary>
    ''' Checks against the result's own RenderSpec, so no spec comparison is made before the owner
    ''' is asked.
    ''' </summary>
    Public Function CanPublish(ByVal session As ProjectionDrawingSession) As Boolean
        Return owner IsNot Nothing AndAlso
               owner.CanPublishResult(Me, session, RenderSpec, primitiveFingerprint, initiallyValid)
    End Function

    ''' <summary>
    ''' AndAlso keeps the order: a Nothing spec is rejected before SemanticallyEquals is called, and
    ''' the owner is consulted only when the requested spec semantically matches the stored one.
    ''' Unlike CanPublish, initiallyValid is not passed.
    ''' </summary>
    Public Function IsIntact(
            ByVal session As ProjectionDrawingSession,
            ByVal requestedRenderSpec As SheetRenderSpec) As Boolean
        Return owner IsNot Nothing AndAlso
               requestedRenderSpec IsNot Nothing AndAlso
               requestedRenderSpec.SemanticallyEquals(RenderSpec) AndAlso
               owner.IsIntactResult(Me, session, requestedRenderSpec, primitiveFingerprint)
    End Function

    ''' <summary>
    ''' Applies the same null and semantic-equality checks as IsIntact, then passes the caller's
    ''' requested spec, not the stored one, to the owner's publish check along with initiallyValid.
    ''' </summary>
    Public Function CanPublish(
            ByVal session As ProjectionDrawingSession,
            ByVal requestedRenderSpec As SheetRenderSpec) As Boolean
        Return owner IsNot Nothing AndAlso
               requestedRenderSpec IsNot Nothing AndAlso
               requestedRenderSpec.SemanticallyEquals(RenderSpec) AndAlso
               owner.CanPublishResult(
                   Me,
                   session,
                   requestedRenderSpec,
                   primitiveFingerprint,
                   initiallyValid)
    End Function

    ''' <summary>
    ''' Lets internal code reach the producing renderer, which is Nothing when the result was built
    ''' without an owner.
    ''' </summary>
    Friend ReadOnly Property OwnerForValidation As ProjectionSheetRenderer
        Get
            Return owner
        End Get
    End Property

    ''' <summary>
    ''' Repeat calls return at once. The flag is set before Document.Dispose, so if that call
    ''' throws, a later Dispose does not try again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If disposedValue Then
            Return
        End If

        disposedValue = True
        Document.Dispose()
    End Sub
End Class
End Namespace
