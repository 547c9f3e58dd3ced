' Holds the validated, immutable settings for drawing one support and compares two such settings
' by content. The constructor checks every argument, copies each input sequence into its own list,
' and enforces that IDs are unique within references, displays and dimension settings.
' SemanticallyEquals relies on that uniqueness: it indexes the other instance's items by ID and
' looks up each of its own. The Shared helpers compare views, displays, hatches and references
' field by field. ReferenceIdentityEquals is Friend, so it can be reused outside the class.
Imports System.Collections.ObjectModel

Namespace DrawingCore
Public NotInheritable Class SupportDrawingSettings
    Private ReadOnly referencesValue As ReadOnlyCollection(Of SourceElementReference)
    Private ReadOnly displaysValue As ReadOnlyCollection(Of SupportElementDisplay)
    Private ReadOnly dimensionSettingsValue As ReadOnlyCollection(Of SupportDimensionSettings)

    Public Sub New(scope As SupportScope,
                   references As IEnumerable(Of SourceElementReference),
                   frontView As SupportViewDefinition,
                   sectionView As SupportViewDefinition,
                   displays As IEnumerable(Of SupportElementDisplay),
                   dimensionSettings As IEnumerable(Of SupportDimensionSettings),
                   style As CubeDrawingStyle,
                   titleFields As CubeDrawingTitleFields,
                   showHiddenLines As Boolean)
        ' Null checks cover every reference-type argument before any sequence is enumerated. If a
        ' check fails, no state is assigned.
        If scope Is Nothing Then Throw New ArgumentNullException("scope")
        If references Is Nothing Then Throw New ArgumentNullException("references")
        If frontView Is Nothing Then Throw New ArgumentNullException("frontView")
        If sectionView Is Nothing Then Throw New ArgumentNullException("sectionView")
        If displays Is Nothing Then Throw New ArgumentNullException("displays")
        If dimensionSettings Is Nothing Then Throw New ArgumentNullException("dimensionSettings")
        If style Is Nothing Then Throw New ArgumentNullException("style")
        If titleFields Is Nothing Then Throw New ArgumentNullException("titleFields")

        ' Each sequence is enumerated once into a new list. Later changes to the caller's source
        ' do not reach this instance.
        Dim referenceList = New List(Of SourceElementReference)()
        Dim rawIds = New HashSet(Of String)(StringComparer.Ordinal)
        For Each reference In references
            If reference Is Nothing Then
                Throw New ArgumentException("Коллекция содержит пустую ссылку.", "references")
            End If
            ' Every reference must belong to the same support as the settings. A reference whose
            ' scope does not match fails the whole construction.
            If Not scope.Matches(reference.Scope) Then
                Throw New ArgumentException("Ссылка относится к другой опоре.", "references")
            End If
            ' HashSet.Add returns False on a repeat, so a second reference with an ordinally equal
            ' raw ID throws. IDs that differ only in case are kept as distinct.
            If Not rawIds.Add(reference.RawElementId) Then
                Throw New ArgumentException("Raw ID ссылки должен быть уникальным.", "references")
            End If
            referenceList.Add(reference)
        Next

        Dim displayList = New List(Of SupportElementDisplay)()
        Dim ids = New HashSet(Of String)(StringComparer.Ordinal)
        For Each display In displays
            If display Is Nothing Then
                Throw New ArgumentException("Коллекция содержит пустую настройку элемента.", "displays")
            End If
            ' Display binding IDs must be unique, by the same ordinal rule as references.
            ' SemanticallyEquals depends on this to build its lookup.
            If Not ids.Add(display.BindingId) Then
                Throw New ArgumentException("Идентификатор настройки элемента должен быть уникальным.", "displays")
            End If
            displayList.Add(display)
        Next

        Dim dimensionList = New List(Of SupportDimensionSettings)()
        Dim dimensionIds = New HashSet(Of String)(StringComparer.Ordinal)
        For Each dimension In dimensionSettings
            If dimension Is Nothing Then
                Throw New ArgumentException("Коллекция содержит пустую настройку размера.", "dimensionSettings")
            End If
            ' Dimension IDs are unique under the same rule. This keeps the dictionary Add calls in
            ' SemanticallyEquals from hitting a duplicate key.
            If Not dimensionIds.Add(dimension.DimensionId) Then
                Throw New ArgumentException("Идентификатор настройки размера должен быть уникальным.", "dimensionSettings")
            End If
            dimensionList.Add(dimension)
        Next

        Me.Scope = scope
        Me.referencesValue = New ReadOnlyCollection(Of SourceElementReference)(referenceList)
        Me.FrontView = frontView
        Me.SectionView = sectionView
        Me.displaysValue = New ReadOnlyCollection(Of SupportElementDisplay)(displayList)
        Me.dimensionSettingsValue = New ReadOnlyCollection(Of SupportDimensionSettings)(dimensionList)
        Me.Style = style
        Me.TitleFields = titleFields
        Me.ShowHiddenLines = showHiddenLines
    End Sub

    Public ReadOnly Property Scope As SupportScope
    Public ReadOnly Property References As IReadOnlyList(Of SourceElementReference)
        Get
            Return referencesValue
        End Get
    End Property
    Public ReadOnly Property FrontView As SupportViewDefinition
    Public ReadOnly Property SectionView As SupportViewDefinition
    Public ReadOnly Property Displays As IReadOnlyList(Of SupportElementDisplay)
        Get
            Return displaysValue
        End Get
    End Property
    Public ReadOnly Property DimensionSettings As IReadOnlyList(Of SupportDimensionSettings)
        Get
            Return dimensionSettingsValue
        End Get
    End Property
    Public ReadOnly Property Style As CubeDrawingStyle
    Public ReadOnly Property TitleFields As CubeDrawingTitleFields
    Public ReadOnly Property ShowHiddenLines As Boolean

    ''' <summary>
    ''' Order-insensitive equality. Each collection is matched by ID rather than by position. For
    ''' example, references {A, B} equal {B, A}, but {A, B} against {A, C} fails when B is not
    ''' found.
    ''' </summary>
    Public Function SemanticallyEquals(other As SupportDrawingSettings) As Boolean
        ' Scalar parts and collection counts are checked first. Equal counts plus every own ID
        ' being found in the other means the ID sets are identical, because IDs are unique on both
        ' sides.
        If other Is Nothing OrElse
           Not Scope.Matches(other.Scope) OrElse
           Not ViewsEqual(FrontView, other.FrontView) OrElse
           Not ViewsEqual(SectionView, other.SectionView) OrElse
           Not Style.SemanticallyEquals(other.Style) OrElse
           Not TitleFields.SemanticallyEquals(other.TitleFields) OrElse
           Me.ShowHiddenLines <> other.ShowHiddenLines OrElse
           Me.References.Count <> other.References.Count OrElse
           Me.Displays.Count <> other.Displays.Count OrElse
           Me.DimensionSettings.Count <> other.DimensionSettings.Count Then
            Return False
        End If

        ' Add cannot throw here, since the other instance's constructor already rejected duplicate
        ' raw IDs.
        Dim otherReferences = New Dictionary(Of String, SourceElementReference)(StringComparer.Ordinal)
        For Each reference In other.References
            otherReferences.Add(reference.RawElementId, reference)
        Next
        For Each reference In Me.References
            Dim matched As SourceElementReference = Nothing
            If Not otherReferences.TryGetValue(reference.RawElementId, matched) OrElse
               Not ReferenceIdentityEquals(reference, matched) Then
                Return False
            End If
        Next

        Dim otherDisplays = New Dictionary(Of String, SupportElementDisplay)(StringComparer.Ordinal)
        For Each display In other.Displays
            otherDisplays.Add(display.BindingId, display)
        Next
        For Each display In Me.Displays
            Dim matchedDisplay As SupportElementDisplay = Nothing
            If Not otherDisplays.TryGetValue(display.BindingId, matchedDisplay) OrElse
               Not DisplaysEqual(display, matchedDisplay) Then
                Return False
            End If
        Next

        Dim otherDimensionSettings = New Dictionary(Of String, SupportDimensionSettings)(StringComparer.Ordinal)
        For Each dimension In other.DimensionSettings
            otherDimensionSettings.Add(dimension.DimensionId, dimension)
        Next
        ' Only Visible and the Offset coordinates decide dimension equality. Other members of the
        ' dimension settings do not affect the result.
        For Each dimension In Me.DimensionSettings
            Dim matchedDimension As SupportDimensionSettings = Nothing
            If Not otherDimensionSettings.TryGetValue(dimension.DimensionId, matchedDimension) _
               OrElse dimension.Visible <> matchedDimension.Visible _
               OrElse dimension.Offset.X <> matchedDimension.Offset.X _
               OrElse dimension.Offset.Y <> matchedDimension.Offset.Y Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Reports False if either side is Nothing, including when both are. A reference matches only
    ''' when scope, raw ID, logical kind and representation all agree.
    ''' </summary>
    Friend Shared Function ReferenceIdentityEquals(left As SourceElementReference,
                                                   right As SourceElementReference) As Boolean
        Return left IsNot Nothing AndAlso
               right IsNot Nothing AndAlso
               left.Scope.Matches(right.Scope) AndAlso
               String.Equals(left.RawElementId, right.RawElementId, StringComparison.Ordinal) AndAlso
               String.Equals(left.LogicalKind, right.LogicalKind, StringComparison.Ordinal) AndAlso
               left.Representation = right.Representation
    End Function

    ''' <summary>
    ''' No null checks, because the constructor guarantees both views exist. All listed fields,
    ''' including the section position and scale denominator, are compared with plain equality.
    ''' </summary>
    Private Shared Function ViewsEqual(left As SupportViewDefinition,
                                       right As SupportViewDefinition) As Boolean
        Return String.Equals(left.ViewId, right.ViewId, StringComparison.Ordinal) AndAlso
               left.Kind = right.Kind AndAlso
               left.PaperOrigin.X = right.PaperOrigin.X AndAlso
               left.PaperOrigin.Y = right.PaperOrigin.Y AndAlso
               left.ScaleDenominator = right.ScaleDenominator AndAlso
               left.SectionYMetres = right.SectionYMetres
    End Function

    ''' <summary>
    ''' Binding IDs are not compared here, because the caller already matched the pair by BindingId.
    ''' Either hatch may be absent and is handled by HatchesEqual.
    ''' </summary>
    Private Shared Function DisplaysEqual(left As SupportElementDisplay,
                                          right As SupportElementDisplay) As Boolean
        Return left.IncludeInSection = right.IncludeInSection AndAlso
               left.AllowCut = right.AllowCut AndAlso
               HatchesEqual(left.BaseHatch, right.BaseHatch) AndAlso
               HatchesEqual(left.SectionHatchOverride, right.SectionHatchOverride)
    End Function

    Private Shared Function HatchesEqual(left As SupportHatchSettings,
                                         right As SupportHatchSettings) As Boolean
        ' Two missing hatches count as equal. Exactly one missing returns False, since left Is
        ' right is then False.
        If left Is Nothing OrElse right Is Nothing Then Return left Is right
        Return left.Enabled = right.Enabled AndAlso
               left.AngleDegrees = right.AngleDegrees AndAlso
               left.SpacingMm = right.SpacingMm
    End Function
End Class
End Namespace
