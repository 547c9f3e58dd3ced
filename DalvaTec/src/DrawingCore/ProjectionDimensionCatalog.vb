' Defines immutable records for projection dimensions and a catalog that indexes them. A placement
' holds where a dimension is drawn: two witness points, a label, an emitter policy, three
' baselines and a resolved paper offset. A catalog entry ties a unique dimension key to a view, an
' orientation, an automatic flag, an authored offset and an optional placement. The catalog
' constructor checks and copies a sequence of entries once, keeping a key-sorted read-only list
' and an ordinal dictionary for lookups by key.
Imports System.Collections.ObjectModel

Namespace DrawingCore
''' <summary>
''' Stores each value exactly as passed, with no validation, and exposes them only through read-only
''' properties, so a placement cannot change after construction.
''' </summary>
Friend NotInheritable Class ProjectionDimensionPlacement
    Friend Sub New(
            ByVal firstWitness As PaperPoint2,
            ByVal secondWitness As PaperPoint2,
            ByVal label As String,
            ByVal emitterPolicy As ProjectionDimensionEmitterPolicy,
            ByVal naturalBaseline As Double,
            ByVal authoredBaseline As Double,
            ByVal resolvedBaseline As Double,
            ByVal resolvedPaperManualOffset As PaperPoint2)
        _FirstWitness = firstWitness
        _SecondWitness = secondWitness
        _Label = label
        _EmitterPolicy = emitterPolicy
        _NaturalBaseline = naturalBaseline
        _AuthoredBaseline = authoredBaseline
        _ResolvedBaseline = resolvedBaseline
        _ResolvedPaperManualOffset = resolvedPaperManualOffset
    End Sub

    Friend ReadOnly Property FirstWitness As PaperPoint2
    Friend ReadOnly Property SecondWitness As PaperPoint2
    Friend ReadOnly Property Label As String
    Friend ReadOnly Property EmitterPolicy As ProjectionDimensionEmitterPolicy
    Friend ReadOnly Property NaturalBaseline As Double
    Friend ReadOnly Property AuthoredBaseline As Double
    Friend ReadOnly Property ResolvedBaseline As Double
    Friend ReadOnly Property ResolvedPaperManualOffset As PaperPoint2
End Class

Friend NotInheritable Class ProjectionDimensionCatalogEntry
    ''' <summary>
    ''' Derives ViewId from the view through LegacyViewId; the view itself is not validated here.
    ''' </summary>
    Friend Sub New(
            ByVal dimensionKey As String,
            ByVal view As ProjectionKind,
            ByVal orientation As ProjectionDimensionOrientation,
            ByVal isAutomatic As Boolean,
            ByVal authoredPaperManualOffset As PaperPoint2,
            ByVal placement As ProjectionDimensionPlacement)
        _DimensionKey = dimensionKey
        _ViewId = LegacyViewId(view)
        _View = view
        _Orientation = orientation
        _IsAutomatic = isAutomatic
        _AuthoredPaperManualOffset = authoredPaperManualOffset
        _Placement = placement
    End Sub

    Friend Sub New(
            ByVal dimensionKey As String,
            ByVal viewId As String,
            ByVal view As ProjectionKind,
            ByVal orientation As ProjectionDimensionOrientation,
            ByVal isAutomatic As Boolean,
            ByVal authoredPaperManualOffset As PaperPoint2,
            ByVal placement As ProjectionDimensionPlacement)
        ' Chains to the first constructor, so ViewId is briefly the legacy name and is then
        ' replaced by the validated viewId. Both checks run before the object is returned, so a
        ' failing check throws and no entry is produced.
        Me.New(dimensionKey, view, orientation, isAutomatic, authoredPaperManualOffset, placement)
        ProjectionAnnotationValidation.OrthographicView(view, "view")
        _ViewId = SheetViewIdentity.Validate(viewId, view)
    End Sub

    ''' <summary>
    ''' Maps the four listed kinds to lowercase names; any other kind yields Nothing, so ViewId is
    ''' Nothing for such entries when this path is used.
    ''' </summary>
    Private Shared Function LegacyViewId(ByVal view As ProjectionKind) As String
        Select Case view
            Case ProjectionKind.Front
                Return "front"
            Case ProjectionKind.Top
                Return "top"
            Case ProjectionKind.Left
                Return "left"
            Case ProjectionKind.Isometric
                Return "isometric"
            Case Else
                Return Nothing
        End Select
    End Function

    Friend ReadOnly Property DimensionKey As String
    Friend ReadOnly Property ViewId As String
    Friend ReadOnly Property View As ProjectionKind
    Friend ReadOnly Property Orientation As ProjectionDimensionOrientation
    Friend ReadOnly Property IsAutomatic As Boolean
    Friend ReadOnly Property AuthoredPaperManualOffset As PaperPoint2
    Friend ReadOnly Property Placement As ProjectionDimensionPlacement

    ''' <summary>
    ''' An entry may be catalogued without a placement, and this reports whether one exists; callers
    ''' should check it before reading Placement.
    ''' </summary>
    Friend ReadOnly Property IsAvailable As Boolean
        Get
            Return Placement IsNot Nothing
        End Get
    End Property
End Class

Friend NotInheritable Class ProjectionDimensionDescriptorCatalog
    ''' <summary>
    ''' Created once when the type is initialized, from an empty array, so Empty returns the same
    ''' instance on every call.
    ''' </summary>
    Private Shared ReadOnly emptyValue As _
        New ProjectionDimensionDescriptorCatalog(Array.Empty(Of ProjectionDimensionCatalogEntry)())
    Private ReadOnly entriesValue As ReadOnlyCollection(Of ProjectionDimensionCatalogEntry)
    ''' <summary>
    ''' Uses ordinal comparison, so keys differing only in case are distinct entries.
    ''' </summary>
    Private ReadOnly entriesByKey As Dictionary(Of String, ProjectionDimensionCatalogEntry)

    Friend Sub New(ByVal entries As IEnumerable(Of ProjectionDimensionCatalogEntry))
        If entries Is Nothing Then
            Throw New ArgumentNullException(NameOf(entries))
        End If

        Dim values As New List(Of ProjectionDimensionCatalogEntry)()
        Dim byKey As New Dictionary(Of String, ProjectionDimensionCatalogEntry)(StringComparer.Ordinal)
        ' Any Nothing entry or repeated key throws, and the constructor stops at that point, so no
        ' partly filled catalog is ever returned.
        For Each entry As ProjectionDimensionCatalogEntry In entries
            If entry Is Nothing Then
                Throw New ArgumentException(
                    "Каталог содержит пустую запись размера.",
                    NameOf(entries))
            End If
            ' An entry whose DimensionKey is Nothing makes this dictionary call throw
            ' ArgumentNullException rather than the duplicate error below.
            If byKey.ContainsKey(entry.DimensionKey) Then
                Throw New ArgumentException(
                    "Каталог содержит повторный ключ размера.",
                    NameOf(entries))
            End If

            byKey.Add(entry.DimensionKey, entry)
            values.Add(entry)
        Next entry

        ' Ordinal sorting makes Entries independent of input order; for example, keys "b", "a",
        ' "A" come out as "A", "a", "b", because uppercase letters sort before lowercase in
        ' ordinal order.
        values.Sort(Function(first As ProjectionDimensionCatalogEntry,
                             second As ProjectionDimensionCatalogEntry) _
                StringComparer.Ordinal.Compare(first.DimensionKey, second.DimensionKey))
        ' The wrapped list is held only here, so callers of Entries cannot add, remove or reorder
        ' entries.
        entriesValue = New ReadOnlyCollection(Of ProjectionDimensionCatalogEntry)(values)
        entriesByKey = byKey
    End Sub

    Friend Shared ReadOnly Property Empty As ProjectionDimensionDescriptorCatalog
        Get
            Return emptyValue
        End Get
    End Property

    Friend ReadOnly Property Entries As IReadOnlyList(Of ProjectionDimensionCatalogEntry)
        Get
            Return entriesValue
        End Get
    End Property

    ''' <summary>
    ''' Returns False for a Nothing key instead of passing it on, because the dictionary would throw
    ''' on it. entry is Nothing whenever the result is False.
    ''' </summary>
    Friend Function TryGet(
            ByVal dimensionKey As String,
            ByRef entry As ProjectionDimensionCatalogEntry) As Boolean
        entry = Nothing
        If dimensionKey Is Nothing Then
            Return False
        End If
        Return entriesByKey.TryGetValue(dimensionKey, entry)
    End Function
End Class
End Namespace
