' Holds the output of one drawing sheet: the geometry lists, the warnings, the style, title and
' render settings, and the layout data for each view (bounds, origin and interaction bounds). Each
' view's layout lives in one LayoutEntry, stored both in a dictionary keyed by view id and in a
' list kept in registration order. Every Friend setter goes through GetOrRegisterEntry, which
' creates the entry on first use and ties the id to one projection. The six public dictionaries
' are built once in the constructor as live views over those entries, so they show later setter
' calls and ClearViewLayouts without being rebuilt. The projection-keyed dictionaries show only
' entries whose id is the canonical id for their projection, while the id-keyed ones show every
' entry that has the value set.
Imports System.Collections.Generic
Imports System.Collections
Imports System.Drawing

Namespace DrawingCore

    Public NotInheritable Class SheetDocument
        Implements IDisposable

        ''' <summary>
        ''' Selects which of an entry's three optional values a generic helper reads. EntryHasValue
        ''' returns False for an unknown kind, while EntryValue throws for one.
        ''' </summary>
        Private Enum LayoutValueKind
            Bounds
            Origin
            InteractionBounds
        End Enum

        ''' <summary>
        ''' A dedicated delegate is needed because the lookup writes its result through a ByRef
        ''' parameter, and Func delegates cannot declare ByRef parameters.
        ''' </summary>
        Private Delegate Function TryGetValueCallback(Of TKey, TValue)(
            key As TKey,
            ByRef value As TValue) As Boolean

        ' Раскладки видов хранятся в закрытом словаре по идентификатору и в списке в порядке регистрации.
        ' `ExactPairs` и `CanonicalPairs` перечисляют раскладки в порядке вставки.
        Private ReadOnly layoutEntriesById As New Dictionary(Of String, LayoutEntry)(StringComparer.Ordinal)
        ''' <summary>
        ''' Only GetOrRegisterEntry adds entries and only ClearViewLayouts removes them, and each of
        ''' them updates this list and the dictionary together. Because of this, both always hold
        ''' the same set of entries.
        ''' </summary>
        Private ReadOnly layoutEntriesInOrder As New List(Of LayoutEntry)()

        Public ReadOnly Lines As New List(Of SheetLine)
        Public ReadOnly Curves As New List(Of SheetCurve)
        Public ReadOnly Polygons As New List(Of SheetPolygon)
        ''' <summary>Текстовые обводки только этого листа. Пути освобождаются вместе с листом.</summary>
        Public ReadOnly TextPaths As New List(Of SheetGlyphPath)
        ''' <summary>
        ''' IsValid depends only on this list, so adding any warning makes the sheet invalid.
        ''' </summary>
        Public ReadOnly Warnings As New List(Of String)

        ''' <summary>Вид → прямоугольник bounding-box в локальных координатах бумаги листа.</summary>
        Public ReadOnly ViewBounds As IReadOnlyDictionary(Of ProjectionKind, RectangleF)
        ''' <summary>Вид → точка отсчета участка темы, занимаемого видом, в координатах бумаги листа.</summary>
        Public ReadOnly ViewOrigins As IReadOnlyDictionary(Of ProjectionKind, PaperPoint2)
        ''' <summary>Вид → объединение bounding-box геометрии полностью поддерживаемых бизнес-объектов листа.</summary>
        Public ReadOnly ViewInteractionBounds As IReadOnlyDictionary(Of ProjectionKind, RectangleF)

        ''' <summary>Идентификатор вида → bounding-box в локальных координатах бумаги листа.</summary>
        Public ReadOnly ViewBoundsById As IReadOnlyDictionary(Of String, RectangleF)
        ''' <summary>Идентификатор вида → точка отсчета участка темы.</summary>
        Public ReadOnly ViewOriginsById As IReadOnlyDictionary(Of String, PaperPoint2)
        ''' <summary>Идентификатор вида → объединение bounding-box геометрии полностью поддерживаемых бизнес-объектов листа.</summary>
        Public ReadOnly ViewInteractionBoundsById As IReadOnlyDictionary(Of String, RectangleF)

        Private _Style As CubeDrawingStyle
        Private _TitleFields As CubeDrawingTitleFields
        Private _RenderSpec As SheetRenderSpec

        ''' <summary>Внутренний конструктор с форматом листа по умолчанию; новые листы должны создаваться через SheetDocumentBuilder.</summary>
        Friend Sub New(style As CubeDrawingStyle, titleFields As CubeDrawingTitleFields)
            ' Passes the call to the three-argument constructor, so the same null checks apply to
            ' style and titleFields.
            Me.New(
                style,
                titleFields,
                New SheetRenderSpec(
                    SheetPageFormat.LegacyA3Landscape,
                    SheetTitleProfile.Legacy,
                    1,
                    1,
                    Nothing))
        End Sub

        ''' <summary>Внутренний конструктор документа. Внешние вызыватели должны создавать листы через SheetDocumentBuilder.</summary>
        Friend Sub New(style As CubeDrawingStyle, titleFields As CubeDrawingTitleFields, renderSpec As SheetRenderSpec)
            ' The arguments are checked before anything is assigned, so a failed construction
            ' never leaves a partly built document.
            If style Is Nothing Then Throw New ArgumentNullException("style")
            If titleFields Is Nothing Then Throw New ArgumentNullException("titleFields")
            If renderSpec Is Nothing Then Throw New ArgumentNullException("renderSpec")
            _Style = style
            _TitleFields = titleFields
            _RenderSpec = renderSpec
            ' Each dictionary gets a lambda that walks this instance's entries on every
            ' enumeration or Count, rather than a snapshot. The lookup methods are bound through
            ' AddressOf, so keyed reads also see the current state of the entries.
            ViewBounds = New ReadOnlyLayoutDictionary(Of ProjectionKind, RectangleF)(Function() CanonicalPairs(Of RectangleF)(LayoutValueKind.Bounds), AddressOf TryGetCanonicalBounds)
            ViewOrigins = New ReadOnlyLayoutDictionary(Of ProjectionKind, PaperPoint2)(Function() CanonicalPairs(Of PaperPoint2)(LayoutValueKind.Origin), AddressOf TryGetCanonicalOrigin)
            ViewInteractionBounds = New ReadOnlyLayoutDictionary(Of ProjectionKind, RectangleF)(Function() CanonicalPairs(Of RectangleF)(LayoutValueKind.InteractionBounds), AddressOf TryGetCanonicalInteractionBounds)
            ViewBoundsById = New ReadOnlyLayoutDictionary(Of String, RectangleF)(Function() ExactPairs(Of RectangleF)(LayoutValueKind.Bounds), AddressOf TryGetExactBounds)
            ViewOriginsById = New ReadOnlyLayoutDictionary(Of String, PaperPoint2)(Function() ExactPairs(Of PaperPoint2)(LayoutValueKind.Origin), AddressOf TryGetExactOrigin)
            ViewInteractionBoundsById = New ReadOnlyLayoutDictionary(Of String, RectangleF)(Function() ExactPairs(Of RectangleF)(LayoutValueKind.InteractionBounds), AddressOf TryGetExactInteractionBounds)
        End Sub

        Public ReadOnly Property Style As CubeDrawingStyle
            Get
                Return _Style
            End Get
        End Property

        Public ReadOnly Property TitleFields As CubeDrawingTitleFields
            Get
                Return _TitleFields
            End Get
        End Property

        Public ReadOnly Property RenderSpec As SheetRenderSpec
            Get
                Return _RenderSpec
            End Get
        End Property

        ''' <summary>
        ''' Valid means only that no warning has been recorded. The layout data and geometry are not
        ''' checked.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Warnings.Count = 0
            End Get
        End Property

        ''' <summary>
        ''' Creates an entry with no values. Such an entry does not appear in any public dictionary
        ''' until a value is set, but it already fixes the entry's place in enumeration order and
        ''' binds the id to this projection.
        ''' </summary>
        Friend Sub RegisterView(viewId As String, view As ProjectionKind)
            SheetViewIdentity.Validate(viewId, view)
            GetOrRegisterEntry(viewId, view)
        End Sub

        ''' <summary>
        ''' Overwrites any earlier bounds. The Has flag is what makes the value visible, including
        ''' an Empty rectangle.
        ''' </summary>
        Friend Sub SetViewBounds(viewId As String, view As ProjectionKind, bounds As RectangleF)
            SheetViewIdentity.Validate(viewId, view)
            Dim layout = GetOrRegisterEntry(viewId, view)
            layout.Bounds = bounds
            layout.HasBounds = True
        End Sub

        ''' <summary>
        ''' Uses the id from SheetViewIdentity.CanonicalId. The projection-keyed dictionaries list
        ''' an entry only when its id equals the string from TryCanonicalId.
        ''' </summary>
        Friend Sub SetViewBounds(view As ProjectionKind, bounds As RectangleF)
            SetViewBounds(SheetViewIdentity.CanonicalId(view), view, bounds)
        End Sub

        Friend Sub SetViewOrigin(viewId As String, view As ProjectionKind, origin As PaperPoint2)
            SheetViewIdentity.Validate(viewId, view)
            ' Because Origin is a reference, this check ensures that HasOrigin = True implies a
            ' non-null Origin. CopyViewLayoutsTo depends on this when it reads X and Y.
            If origin Is Nothing Then Throw New ArgumentNullException("origin")
            Dim layout = GetOrRegisterEntry(viewId, view)
            layout.Origin = origin
            layout.HasOrigin = True
        End Sub

        Friend Sub SetViewOrigin(view As ProjectionKind, origin As PaperPoint2)
            SetViewOrigin(SheetViewIdentity.CanonicalId(view), view, origin)
        End Sub

        Friend Sub SetViewInteractionBounds(viewId As String, view As ProjectionKind, bounds As RectangleF)
            SheetViewIdentity.Validate(viewId, view)
            Dim layout = GetOrRegisterEntry(viewId, view)
            layout.InteractionBounds = bounds
            layout.HasInteractionBounds = True
        End Sub

        Friend Sub SetViewInteractionBounds(view As ProjectionKind, bounds As RectangleF)
            SetViewInteractionBounds(SheetViewIdentity.CanonicalId(view), view, bounds)
        End Sub

        ''' <summary>
        ''' Grows the interaction bounds to include the new rectangle. For example, (0,0,10,10)
        ''' united with (5,5,10,10) gives (0,0,15,15).
        ''' </summary>
        Friend Sub UnionViewInteractionBounds(viewId As String, view As ProjectionKind, bounds As RectangleF)
            SheetViewIdentity.Validate(viewId, view)
            Dim layout = GetOrRegisterEntry(viewId, view)
            ' The Has flag is checked instead of starting from RectangleF.Empty. Uniting with
            ' Empty at (0,0) would stretch the result to include the origin point: a first
            ' rectangle of (5,5,2,2) would become (0,0,7,7).
            layout.InteractionBounds =
                If(layout.HasInteractionBounds,
                    RectangleF.Union(layout.InteractionBounds, bounds),
                    bounds)
            layout.HasInteractionBounds = True
        End Sub

        Friend Sub UnionViewInteractionBounds(view As ProjectionKind, bounds As RectangleF)
            UnionViewInteractionBounds(SheetViewIdentity.CanonicalId(view), view, bounds)
        End Sub

        ''' <summary>
        ''' Only the interaction values are dropped. The entries stay registered, so their ids,
        ''' projections, order, bounds and origins are unchanged.
        ''' </summary>
        Friend Sub ClearViewInteractionBounds()
            For Each layout As LayoutEntry In layoutEntriesInOrder
                layout.HasInteractionBounds = False
                layout.InteractionBounds = System.Drawing.RectangleF.Empty
            Next
        End Sub

        ''' <summary>
        ''' The interaction bounds of entries that have bounds are set to a copy of those bounds.
        ''' Entries without bounds end with no interaction bounds, including any they had before.
        ''' </summary>
        Friend Sub ResetViewInteractionBoundsFromViewBounds()
            ClearViewInteractionBounds()
            For Each entry In layoutEntriesInOrder
                If entry.HasBounds Then
                    entry.InteractionBounds = entry.Bounds
                    entry.HasInteractionBounds = True
                End If
            Next
        End Sub

        ''' <summary>
        ''' Removes the entries entirely, unlike ClearViewInteractionBounds. After this, an id can
        ''' be registered again with a different projection.
        ''' </summary>
        Friend Sub ClearViewLayouts()
            layoutEntriesById.Clear()
            layoutEntriesInOrder.Clear()
        End Sub

        ''' <summary>
        ''' Copies layouts in registration order, so the target's new entries keep the source's
        ''' order. Entries with nothing to copy are skipped, so the target gets no empty
        ''' registrations. When includeInteractionBounds is False, the target's existing interaction
        ''' bounds are left as they are.
        ''' </summary>
        Friend Sub CopyViewLayoutsTo(target As SheetDocument, includeInteractionBounds As Boolean)
            If target Is Nothing Then Throw New ArgumentNullException("target")
            For Each entry In layoutEntriesInOrder
                If Not (entry.HasBounds OrElse entry.HasOrigin OrElse
                        (includeInteractionBounds AndAlso entry.HasInteractionBounds)) Then
                    Continue For
                End If
                ' If the target already has this id under another projection, GetOrRegisterEntry
                ' throws here. The entries copied before that point remain in the target.
                target.RegisterView(entry.ViewId, entry.View)
                If entry.HasBounds Then target.SetViewBounds(entry.ViewId, entry.View, entry.Bounds)
                If entry.HasOrigin Then
                    ' A new PaperPoint2 is built so the target entry does not hold the same origin
                    ' instance as this document.
                    target.SetViewOrigin(entry.ViewId, entry.View, New PaperPoint2(entry.Origin.X, entry.Origin.Y))
                End If
                If includeInteractionBounds AndAlso entry.HasInteractionBounds Then
                    target.SetViewInteractionBounds(entry.ViewId, entry.View, entry.InteractionBounds)
                End If
            Next
        End Sub

        ''' <summary>
        ''' The dictionary uses ordinal comparison, so "front" and "Front" are separate ids. An id
        ''' that is already registered returns its existing entry, so every setter changes the one
        ''' shared entry for that view.
        ''' </summary>
        Private Function GetOrRegisterEntry(viewId As String, view As ProjectionKind) As LayoutEntry
            Dim existing As LayoutEntry = Nothing
            If layoutEntriesById.TryGetValue(viewId, existing) Then
                ' An id is permanently tied to the first projection it was registered with, until
                ' ClearViewLayouts is called.
                If existing.View <> view Then
                    Throw New ArgumentException("Идентификатор вида уже зарегистрирован для другой ориентации.", "viewId")
                End If
                Return existing
            End If

            Dim entry As New LayoutEntry(viewId, view)
            layoutEntriesById.Add(viewId, entry)
            layoutEntriesInOrder.Add(entry)
            Return entry
        End Function

        Private Shared Function EntryHasValue(entry As LayoutEntry, kind As LayoutValueKind) As Boolean
            Select Case kind
                Case LayoutValueKind.Bounds
                    Return entry.HasBounds
                Case LayoutValueKind.Origin
                    Return entry.HasOrigin
                Case LayoutValueKind.InteractionBounds
                    Return entry.HasInteractionBounds
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' A LayoutValueKind value is turned into TValue by boxing with CObj and then using
        ''' DirectCast. This works only when the caller pairs Bounds or InteractionBounds with
        ''' RectangleF and Origin with PaperPoint2. Any other pairing throws InvalidCastException.
        ''' </summary>
        Private Shared Function EntryValue(Of TValue)(entry As LayoutEntry, kind As LayoutValueKind) As TValue
            Select Case kind
                Case LayoutValueKind.Bounds
                    Return DirectCast(CObj(entry.Bounds), TValue)
                Case LayoutValueKind.Origin
                    Return DirectCast(CObj(entry.Origin), TValue)
                Case LayoutValueKind.InteractionBounds
                    Return DirectCast(CObj(entry.InteractionBounds), TValue)
                Case Else
                    Throw New ArgumentOutOfRangeException("kind")
            End Select
        End Function

        ''' <summary>
        ''' Returns False and resets value to its default when the id is unknown or when the entry
        ''' lacks this value. A Nothing viewId makes Dictionary.TryGetValue throw
        ''' ArgumentNullException.
        ''' </summary>
        Private Function TryGetExactValue(Of TValue)(viewId As String, kind As LayoutValueKind, ByRef value As TValue) As Boolean
            Dim entry As LayoutEntry = Nothing
            If layoutEntriesById.TryGetValue(viewId, entry) AndAlso EntryHasValue(entry, kind) Then
                value = EntryValue(Of TValue)(entry, kind)
                Return True
            End If

            value = Nothing
            Return False
        End Function

        ''' <summary>
        ''' Maps the projection to its fixed id and looks that id up. A view registered only under a
        ''' custom id, such as a second Top view, cannot be found through a projection key.
        ''' </summary>
        Private Function TryGetCanonicalValue(Of TValue)(
            view As ProjectionKind,
            kind As LayoutValueKind,
            ByRef value As TValue) As Boolean
            Dim viewId As String = Nothing
            If TryCanonicalId(view, viewId) Then Return TryGetExactValue(viewId, kind, value)
            value = Nothing
            Return False
        End Function

        ''' <summary>
        ''' Only these four projections have a canonical id. Any other ProjectionKind returns False,
        ''' so it never appears in the projection-keyed dictionaries.
        ''' </summary>
        Private Shared Function TryCanonicalId(
            view As ProjectionKind,
            ByRef viewId As String) As Boolean
            Select Case view
                Case ProjectionKind.Front
                    viewId = "front"
                Case ProjectionKind.Top
                    viewId = "top"
                Case ProjectionKind.Left
                    viewId = "left"
                Case ProjectionKind.Isometric
                    viewId = "isometric"
                Case Else
                    viewId = Nothing
                    Return False
            End Select
            Return True
        End Function

        ''' <summary>
        ''' The six wrappers below fix the kind and type parameter so they match
        ''' TryGetValueCallback, and the constructor binds them to the dictionaries.
        ''' </summary>
        Private Function TryGetExactBounds(viewId As String, ByRef value As System.Drawing.RectangleF) As Boolean
            Return TryGetExactValue(viewId, LayoutValueKind.Bounds, value)
        End Function

        Private Function TryGetExactOrigin(viewId As String, ByRef value As PaperPoint2) As Boolean
            Return TryGetExactValue(viewId, LayoutValueKind.Origin, value)
        End Function

        Private Function TryGetExactInteractionBounds(viewId As String, ByRef value As System.Drawing.RectangleF) As Boolean
            Return TryGetExactValue(viewId, LayoutValueKind.InteractionBounds, value)
        End Function

        Private Function TryGetCanonicalBounds(
            view As ProjectionKind,
            ByRef value As System.Drawing.RectangleF) As Boolean
            Return TryGetCanonicalValue(view, LayoutValueKind.Bounds, value)
        End Function

        Private Function TryGetCanonicalOrigin(
            view As ProjectionKind,
            ByRef value As PaperPoint2) As Boolean
            Return TryGetCanonicalValue(view, LayoutValueKind.Origin, value)
        End Function

        Private Function TryGetCanonicalInteractionBounds(
            view As ProjectionKind,
            ByRef value As System.Drawing.RectangleF) As Boolean
            Return TryGetCanonicalValue(view, LayoutValueKind.InteractionBounds, value)
        End Function

        ''' <summary>
        ''' Releases only the glyph paths. The other lists and the layout entries are left
        ''' untouched. The list is then emptied, so a second call does nothing.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each path In TextPaths
                path.Dispose()
            Next
            TextPaths.Clear()
        End Sub

        ''' <summary>
        ''' Has flags sit next to each value because RectangleF is a structure and cannot be
        ''' Nothing. The flags tell an unset value apart from one set to RectangleF.Empty.
        ''' </summary>
        Private NotInheritable Class LayoutEntry
            Friend ReadOnly ViewId As String
            Friend ReadOnly View As ProjectionKind
            Friend HasBounds As Boolean
            Friend Bounds As System.Drawing.RectangleF
            Friend HasOrigin As Boolean
            Friend Origin As PaperPoint2
            Friend HasInteractionBounds As Boolean
            Friend InteractionBounds As System.Drawing.RectangleF

            Friend Sub New(viewId As String, view As ProjectionKind)
                Me.ViewId = viewId
                Me.View = view
            End Sub
        End Class

        ''' <summary>
        ''' A read-only collection that calls its factory again on every member call, so it reflects
        ''' the current entries. Count and Contains enumerate the whole sequence each time. Members
        ''' that would change the collection throw NotSupportedException.
        ''' </summary>
        Private NotInheritable Class LiveCollection(Of TValue)
            Implements ICollection(Of TValue), ICollection

            Private ReadOnly valuesFactory As Func(Of IEnumerable(Of TValue))

            Friend Sub New(valuesFactory As Func(Of IEnumerable(Of TValue)))
                Me.valuesFactory = valuesFactory
            End Sub

            Public ReadOnly Property Count As Integer Implements ICollection(Of TValue).Count, ICollection.Count
                Get
                    Return valuesFactory().Count()
                End Get
            End Property

            Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of TValue).IsReadOnly
                Get
                    Return True
                End Get
            End Property

            Private ReadOnly Property IsSynchronized As Boolean Implements ICollection.IsSynchronized
                Get
                    Return False
                End Get
            End Property

            Private ReadOnly Property SyncRoot As Object Implements ICollection.SyncRoot
                Get
                    Return Me
                End Get
            End Property

            Public Function GetEnumerator() As IEnumerator(Of TValue) _
                Implements IEnumerable(Of TValue).GetEnumerator
                Return valuesFactory().GetEnumerator()
            End Function

            Private Function NonGenericEnumerator() As IEnumerator _
                Implements IEnumerable.GetEnumerator
                Return GetEnumerator()
            End Function

            Public Function Contains(item As TValue) As Boolean Implements ICollection(Of TValue).Contains
                Return valuesFactory().Contains(item)
            End Function

            Public Sub CopyTo(array As TValue(), arrayIndex As Integer) _
                Implements ICollection(Of TValue).CopyTo
                ' The values are first copied into a List, so List.CopyTo performs its usual
                ' checks on null, index and capacity before writing anything.
                valuesFactory().ToList().CopyTo(array, arrayIndex)
            End Sub

            ''' <summary>
            ''' This non-generic copy does no capacity check up front. If the array is too short,
            ''' SetValue throws partway through, after the earlier items have already been written.
            ''' </summary>
            Private Sub CopyTo(array As Array, index As Integer) Implements ICollection.CopyTo
                If array Is Nothing Then Throw New ArgumentNullException("array")
                For Each item In valuesFactory()
                    array.SetValue(item, index)
                    index += 1
                Next
            End Sub

            Private Sub Add(item As TValue) Implements ICollection(Of TValue).Add
                Throw New NotSupportedException()
            End Sub

            Private Sub Clear() Implements ICollection(Of TValue).Clear
                Throw New NotSupportedException()
            End Sub

            Private Function Remove(item As TValue) As Boolean _
                Implements ICollection(Of TValue).Remove
                Throw New NotSupportedException()
            End Function
        End Class

        ''' <summary>
        ''' Adapts two delegates into a read-only dictionary: pairsFactory for enumeration and
        ''' Count, and tryGetValueCallback for keyed access. Both read the same layout entries, so
        ''' lookups and enumeration agree. The key and value collections are created once here, but
        ''' they are live.
        ''' </summary>
        Private NotInheritable Class ReadOnlyLayoutDictionary(Of TKey, TValue)
            Implements IReadOnlyDictionary(Of TKey, TValue), IDictionary

            Private ReadOnly pairsFactory As Func(Of IEnumerable(Of KeyValuePair(Of TKey, TValue)))
            Private ReadOnly tryGetValueCallback As TryGetValueCallback(Of TKey, TValue)
            Private ReadOnly keyCollection As LiveCollection(Of TKey)
            Private ReadOnly valueCollection As LiveCollection(Of TValue)

            Friend Sub New(
                pairsFactory As Func(Of IEnumerable(Of KeyValuePair(Of TKey, TValue))),
                tryGetValueCallback As TryGetValueCallback(Of TKey, TValue))
                Me.pairsFactory = pairsFactory
                Me.tryGetValueCallback = tryGetValueCallback
                keyCollection = New LiveCollection(Of TKey)(
                    Function() pairsFactory().[Select](Function(pair) pair.Key))
                valueCollection = New LiveCollection(Of TValue)(
                    Function() pairsFactory().[Select](Function(pair) pair.Value))
            End Sub

            Public ReadOnly Property Count As Integer _
                Implements IReadOnlyCollection(Of KeyValuePair(Of TKey, TValue)).Count, ICollection.Count
                Get
                    Return pairsFactory().Count()
                End Get
            End Property

            ''' <summary>
            ''' A key whose entry is missing or lacks this value throws KeyNotFoundException, the
            ''' same as Dictionary does.
            ''' </summary>
            Public ReadOnly Property Item(key As TKey) As TValue Implements IReadOnlyDictionary(Of TKey, TValue).Item
                Get
                    Dim value As TValue = Nothing
                    If tryGetValueCallback(key, value) Then Return value
                    Throw New KeyNotFoundException()
                End Get
            End Property

            Public ReadOnly Property Keys As IEnumerable(Of TKey) _
                Implements IReadOnlyDictionary(Of TKey, TValue).Keys
                Get
                    Return keyCollection
                End Get
            End Property

            Public ReadOnly Property Values As IEnumerable(Of TValue) _
                Implements IReadOnlyDictionary(Of TKey, TValue).Values
                Get
                    Return valueCollection
                End Get
            End Property

            Private ReadOnly Property IDictionary_Keys As ICollection Implements IDictionary.Keys
                Get
                    Return keyCollection
                End Get
            End Property

            Private ReadOnly Property IDictionary_Values As ICollection Implements IDictionary.Values
                Get
                    Return valueCollection
                End Get
            End Property

            Private ReadOnly Property IsReadOnly As Boolean Implements IDictionary.IsReadOnly
                Get
                    Return True
                End Get
            End Property

            Private ReadOnly Property IsFixedSize As Boolean Implements IDictionary.IsFixedSize
                Get
                    Return True
                End Get
            End Property

            Private ReadOnly Property IsSynchronized As Boolean Implements ICollection.IsSynchronized
                Get
                    Return False
                End Get
            End Property

            Private ReadOnly Property SyncRoot As Object Implements ICollection.SyncRoot
                Get
                    Return Me
                End Get
            End Property

            ''' <summary>
            ''' Like Hashtable, the non-generic indexer returns Nothing for a missing key or a key
            ''' of the wrong type instead of throwing. Only a Nothing key throws.
            ''' </summary>
            Private Property IDictionary_Item(key As Object) As Object Implements IDictionary.Item
                Get
                    If key Is Nothing Then Throw New ArgumentNullException("key")
                    If TypeOf key IsNot TKey Then Return Nothing
                    Dim value As TValue = Nothing
                    Return If(tryGetValueCallback(DirectCast(key, TKey), value), CObj(value), Nothing)
                End Get
                Set
                    Throw New NotSupportedException()
                End Set
            End Property

            Public Function ContainsKey(key As TKey) As Boolean Implements IReadOnlyDictionary(Of TKey, TValue).ContainsKey
                Dim value As TValue = Nothing
                Return tryGetValueCallback(key, value)
            End Function

            Public Function TryGetValue(key As TKey, ByRef value As TValue) As Boolean _
                Implements IReadOnlyDictionary(Of TKey, TValue).TryGetValue
                Return tryGetValueCallback(key, value)
            End Function

            Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of TKey, TValue)) _
                Implements IEnumerable(Of KeyValuePair(Of TKey, TValue)).GetEnumerator
                Return pairsFactory().GetEnumerator()
            End Function

            Private Function NonGenericEnumerator() As IEnumerator _
                Implements IEnumerable.GetEnumerator
                Return GetEnumerator()
            End Function

            Private Function IDictionary_GetEnumerator() As IDictionaryEnumerator _
                Implements IDictionary.GetEnumerator
                Return New LayoutDictionaryEnumerator(Of TKey, TValue)(GetEnumerator())
            End Function

            Private Function IDictionary_Contains(key As Object) As Boolean Implements IDictionary.Contains
                If key Is Nothing Then Throw New ArgumentNullException("key")
                Return TypeOf key Is TKey AndAlso ContainsKey(DirectCast(key, TKey))
            End Function

            ''' <summary>
            ''' When the target is a DictionaryEntry array, each pair is written as a
            ''' DictionaryEntry. Any other array type receives boxed KeyValuePair values, and
            ''' SetValue throws if the element type cannot hold them.
            ''' </summary>
            Private Sub CopyTo(array As Array, index As Integer) Implements ICollection.CopyTo
                If array Is Nothing Then Throw New ArgumentNullException("array")
                For Each pair In pairsFactory()
                    If TypeOf array Is DictionaryEntry() Then
                        array.SetValue(New DictionaryEntry(pair.Key, pair.Value), index)
                    Else
                        array.SetValue(pair, index)
                    End If
                    index += 1
                Next
            End Sub

            Private Sub Add(key As Object, value As Object) Implements IDictionary.Add
                Throw New NotSupportedException()
            End Sub

            Private Sub Clear() Implements IDictionary.Clear
                Throw New NotSupportedException()
            End Sub

            Private Sub Remove(key As Object) Implements IDictionary.Remove
                Throw New NotSupportedException()
            End Sub
        End Class

        ''' <summary>
        ''' Wraps the generic pair enumerator for IDictionary. Current returns a DictionaryEntry,
        ''' and Key and Value read the inner enumerator's current pair.
        ''' </summary>
        Private NotInheritable Class LayoutDictionaryEnumerator(Of TKey, TValue)
            Implements IDictionaryEnumerator

            Private ReadOnly inner As IEnumerator(Of KeyValuePair(Of TKey, TValue))

            Friend Sub New(inner As IEnumerator(Of KeyValuePair(Of TKey, TValue)))
                Me.inner = inner
            End Sub

            Public ReadOnly Property Entry As DictionaryEntry Implements IDictionaryEnumerator.Entry
                Get
                    Return New DictionaryEntry(inner.Current.Key, inner.Current.Value)
                End Get
            End Property

            Public ReadOnly Property Key As Object Implements IDictionaryEnumerator.Key
                Get
                    Return inner.Current.Key
                End Get
            End Property

            Public ReadOnly Property Value As Object Implements IDictionaryEnumerator.Value
                Get
                    Return inner.Current.Value
                End Get
            End Property

            Private ReadOnly Property Current As Object Implements IEnumerator.Current
                Get
                    Return Entry
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                Return inner.MoveNext()
            End Function

            ''' <summary>
            ''' The inner enumerator comes from an Iterator function, and such enumerators throw
            ''' NotSupportedException on Reset.
            ''' </summary>
            Public Sub Reset() Implements IEnumerator.Reset
                inner.Reset()
            End Sub
        End Class

        ''' <summary>
        ''' Yields pairs lazily in registration order, skipping entries that lack the value. Because
        ''' this walks the List directly, registering a new view while a caller is still enumerating
        ''' makes the List enumerator throw InvalidOperationException.
        ''' </summary>
        Private Iterator Function ExactPairs(Of TValue)(
            kind As LayoutValueKind) As IEnumerable(Of KeyValuePair(Of String, TValue))
            For Each layout As LayoutEntry In layoutEntriesInOrder
                If EntryHasValue(layout, kind) Then
                    Yield New KeyValuePair(Of String, TValue)(layout.ViewId, EntryValue(Of TValue)(layout, kind))
                End If
            Next
        End Function

        ''' <summary>
        ''' Lists an entry only when its id is exactly the canonical string for its projection. For
        ''' example, ("top", Top) appears under Top, while ("top-detail", Top) appears only in the
        ''' id-keyed dictionaries. Since ids are unique and each canonical id belongs to one
        ''' projection, each projection appears as a key at most once.
        ''' </summary>
        Private Iterator Function CanonicalPairs(Of TValue)(
            kind As LayoutValueKind) As IEnumerable(Of KeyValuePair(Of ProjectionKind, TValue))
            For Each layout As LayoutEntry In layoutEntriesInOrder
                Dim viewId As String = Nothing
                If TryCanonicalId(layout.View, viewId) AndAlso
                    String.Equals(layout.ViewId, viewId, StringComparison.Ordinal) AndAlso
                    EntryHasValue(layout, kind) Then
                    Yield New KeyValuePair(Of ProjectionKind, TValue)(
                        layout.View, EntryValue(Of TValue)(layout, kind))
                End If
            Next
        End Function

    End Class

End Namespace
