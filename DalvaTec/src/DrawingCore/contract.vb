' Holds the snapshot that an annotation editor works from for one working-drawing page. It also
' rebuilds page definitions when a source element reference, or a single annotation binding, is
' swapped for another. The state object keeps the session, page state, definition, version
' counters and build output together, so its members describe one moment. The editing helpers do
' not modify the lists they read. They build new settings, view and annotation objects from the
' old ones and return a definition produced through WithSettings and WithAnnotations.
' ReferencesEqual is the matching rule that ReplaceReference uses at each place a reference can
' appear.
Imports System.Collections.ObjectModel

Namespace DrawingCore
''' <summary>
''' Every field is assigned only in the constructor and exposed through getters, so an instance
''' keeps the values it was built with.
''' </summary>
Friend NotInheritable Class WorkingDrawingAnnotationEditorState
    ''' <summary>
    ''' A private copy of the choices passed in, wrapped read-only, so callers cannot add or remove
    ''' entries later.
    ''' </summary>
    Private ReadOnly choicesValue As ReadOnlyCollection(Of ProjectionElementChoice)
    Private _Owner As WorkingDrawingBookSession
    Private _PageState As WorkingDrawingBookPageState
    Private _EventRevision As Long
    Private _RuntimeSession As ProjectionDrawingSession
    Private _RuntimeResult As ProjectionSheetBuildResult
    Private _PageId As String
    Private _Definition As WorkingDrawingPageDefinition
    Private _BookVersion As Long

    ''' <summary>
    ''' definitionValue must not be Nothing, because its Id is read here.
    ''' </summary>
    Friend Sub New(
        ownerValue As WorkingDrawingBookSession,
        pageStateValue As WorkingDrawingBookPageState,
        definitionValue As WorkingDrawingPageDefinition,
        choices As IEnumerable(Of ProjectionElementChoice),
        bookVersionValue As Long,
        eventRevisionValue As Long,
        sessionValue As ProjectionDrawingSession,
        resultValue As ProjectionSheetBuildResult
    )
        _Owner = ownerValue
        _PageState = pageStateValue
        _Definition = definitionValue
        ' PageId is captured once from the definition at construction and does not follow later
        ' definitions.
        _PageId = definitionValue.Id
        ' ToList takes a snapshot of the enumerable, so later changes to the caller's source are
        ' not seen; a Nothing choices argument makes ToList throw.
        choicesValue = New ReadOnlyCollection(Of ProjectionElementChoice)(choices.ToList())
        _BookVersion = bookVersionValue
        _EventRevision = eventRevisionValue
        _RuntimeSession = sessionValue
        _RuntimeResult = resultValue
    End Sub

    Friend ReadOnly Property Owner As WorkingDrawingBookSession
        Get
            Return _Owner
        End Get
    End Property

    Friend ReadOnly Property PageState As WorkingDrawingBookPageState
        Get
            Return _PageState
        End Get
    End Property

    Friend ReadOnly Property EventRevision As Long
        Get
            Return _EventRevision
        End Get
    End Property

    Friend ReadOnly Property RuntimeSession As ProjectionDrawingSession
        Get
            Return _RuntimeSession
        End Get
    End Property

    Friend ReadOnly Property RuntimeResult As ProjectionSheetBuildResult
        Get
            Return _RuntimeResult
        End Get
    End Property

    Friend ReadOnly Property PageId As String
        Get
            Return _PageId
        End Get
    End Property

    Friend ReadOnly Property Definition As WorkingDrawingPageDefinition
        Get
            Return _Definition
        End Get
    End Property

    Friend ReadOnly Property BookVersion As Long
        Get
            Return _BookVersion
        End Get
    End Property

    Friend ReadOnly Property Choices As IReadOnlyList(Of ProjectionElementChoice)
        Get
            Return choicesValue
        End Get
    End Property
End Class

''' <summary>
''' Stateless helpers that produce edited copies of a page definition; the private constructor
''' prevents instances.
''' </summary>
Friend NotInheritable Class ProjectionAnnotationEditing
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Two references match only when both are non-Nothing, their scopes match and raw id, semantic
    ''' key and logical kind agree ordinally (case-sensitive), and their representations are equal.
    ''' Two Nothing references therefore do not match.
    ''' </summary>
    Friend Shared Function ReferencesEqual(left As SourceElementReference, right As SourceElementReference) As Boolean
        Return left IsNot Nothing AndAlso right IsNot Nothing AndAlso
            left.Scope.Matches(right.Scope) AndAlso
            String.Equals(left.RawElementId, right.RawElementId, StringComparison.Ordinal) AndAlso
            String.Equals(left.SemanticKey, right.SemanticKey, StringComparison.Ordinal) AndAlso
            String.Equals(left.LogicalKind, right.LogicalKind, StringComparison.Ordinal) AndAlso
            left.Representation = right.Representation
    End Function

    ''' <summary>
    ''' Swaps every reference equal to oldReference for replacement in three places: the settings
    ''' reference list, each view's section element overrides, and the annotation bindings. All
    ''' other settings and annotation parts are carried over unchanged.
    ''' </summary>
    Friend Shared Function ReplaceReference(definition As WorkingDrawingPageDefinition, oldReference As SourceElementReference, replacement As SourceElementReference) As WorkingDrawingPageDefinition
        Dim settings As ProjectionDrawingSettings = definition.Settings
        Dim references As New List(Of SourceElementReference)()
        ' Only the top-level reference list is de-duplicated, by raw element id, keeping the first
        ' occurrence. Example: with references [A(id 1), B(id 2)], replacing A with C(id 2) yields
        ' [C]. B is dropped because id 2 was already added.
        Dim seenIds As New HashSet(Of String)(StringComparer.Ordinal)
        For Each reference As SourceElementReference In settings.References
            Dim effective As SourceElementReference = If(ReferencesEqual(reference, oldReference), replacement, reference)
            If seenIds.Add(effective.RawElementId) Then
                references.Add(effective)
            End If
        Next

        Dim views As New List(Of ProjectionViewSettings)()
        For Each viewSettings As ProjectionViewSettings In settings.Views
            Dim sectionElements As New List(Of ProjectionSectionElementOverride)()
            ' Section overrides are not de-duplicated; each keeps its visibility, section and cut
            ' flags, and only its reference may change.
            For Each sectionElement As ProjectionSectionElementOverride In viewSettings.SectionElements
                sectionElements.Add(New ProjectionSectionElementOverride(
                    If(ReferencesEqual(sectionElement.Reference, oldReference), replacement, sectionElement.Reference),
                    sectionElement.VisibleInView,
                    sectionElement.IncludeInSection,
                    sectionElement.AllowCut))
            Next
            ' Each view is rebuilt with all of its other settings passed through in the same
            ' order, and only the section element list is new.
            views.Add(New ProjectionViewSettings(
                viewSettings.ViewId,
                viewSettings.View,
                viewSettings.Enabled,
                viewSettings.PaperOffset,
                viewSettings.HiddenMode,
                viewSettings.SectionMode,
                viewSettings.LocalCoordinateMetres,
                viewSettings.SectionHatch,
                sectionElements,
                viewSettings.ScaleDenominatorOverride,
                viewSettings.LinkedToFront,
                viewSettings.BeamRowNumber,
                viewSettings.SectionDesignation,
                viewSettings.SectionCutHostViewId))
        Next

        ' Apart from the rebuilt references and views, every settings value is passed through as
        ' it was.
        Dim updatedSettings As New ProjectionDrawingSettings(
            settings.Scope,
            settings.Kind,
            settings.SelectionMode,
            references,
            settings.ScaleDenominator,
            settings.Origin,
            settings.ShowHiddenLines,
            settings.Style,
            settings.TitleFields,
            settings.PlanAnnotationOptions,
            views,
            settings.HiddenPlanCategoryKeys,
            settings.PlanCategoryStyles)

        Dim bindings As New List(Of SourceElementBinding)()
        ' Bindings keep their ids, so annotations that point at a binding id follow the new
        ' reference without being rewritten.
        For Each binding As SourceElementBinding In definition.Annotations.Bindings
            bindings.Add(New SourceElementBinding(binding.BindingId, If(ReferencesEqual(binding.Reference, oldReference), replacement, binding.Reference)))
        Next

        Dim annotations As New ProjectionAnnotationDocument(
            bindings,
            definition.Annotations.Dimensions,
            definition.Annotations.Leaders,
            definition.Annotations.LevelMarks,
            definition.Annotations.FreeTexts,
            definition.Annotations.AutomaticDimensionOffsets,
            definition.Annotations.DimensionGroups,
            definition.Annotations.ShowAutomaticDimensions)
        ' Settings are applied first and annotations second, so the returned definition carries
        ' both changes.
        Return definition.WithSettings(updatedSettings).WithAnnotations(annotations)
    End Function

    ''' <summary>
    ''' Points the binding with the given id at replacement and leaves the page settings and every
    ''' other annotation part alone. Throws on a Nothing definition or replacement, a blank id, or
    ''' an id with no binding.
    ''' </summary>
    Friend Shared Function ReplaceAnnotationBinding(definition As WorkingDrawingPageDefinition, bindingId As String, replacement As SourceElementReference) As WorkingDrawingPageDefinition
        If definition Is Nothing Then
            Throw New ArgumentNullException(NameOf(definition))
        End If
        If String.IsNullOrWhiteSpace(bindingId) Then
            Throw New ArgumentException("Не указана привязка аннотации.", NameOf(bindingId))
        End If
        If replacement Is Nothing Then
            Throw New ArgumentNullException(NameOf(replacement))
        End If

        Dim found As Boolean = False
        Dim bindings As New List(Of SourceElementBinding)()
        For Each binding As SourceElementBinding In definition.Annotations.Bindings
            ' The id is compared ordinally, and every binding with that id is replaced, not just
            ' the first.
            If String.Equals(binding.BindingId, bindingId, StringComparison.Ordinal) Then
                bindings.Add(New SourceElementBinding(binding.BindingId, replacement))
                found = True
            Else
                bindings.Add(binding)
            End If
        Next
        ' The check comes after the loop, so an unknown id fails without producing a definition.
        If Not found Then
            Throw New KeyNotFoundException("Привязка аннотации не найдена.")
        End If

        Dim annotations As New ProjectionAnnotationDocument(
            bindings,
            definition.Annotations.Dimensions,
            definition.Annotations.Leaders,
            definition.Annotations.LevelMarks,
            definition.Annotations.FreeTexts,
            definition.Annotations.AutomaticDimensionOffsets,
            definition.Annotations.DimensionGroups,
            definition.Annotations.ShowAutomaticDimensions)
        Return definition.WithAnnotations(annotations)
    End Function
End Class
End Namespace
