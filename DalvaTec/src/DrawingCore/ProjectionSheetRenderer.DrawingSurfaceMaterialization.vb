' Holds the private data carriers the sheet renderer uses for view layout, plan caption placement,
' pile plan dimensioning and glyph identity tracking. ProjectionLayout is the central piece: it
' keys one ProjectionLayoutEntry per view id, and its writers create entries on demand while its
' readers never create them and fall back to Nothing, RectangleF.Empty or False. Most of the other
' types are small value holders that are filled once through their constructors.
' PileDimensionObstacleCatalog owns the GraphicsPath objects in InkPaths and must be disposed to
' release them. SheetGlyphPathReferenceComparer lets hashed collections tell glyph paths apart by
' instance rather than by content.
Imports System.Drawing.Drawing2D

Namespace DrawingCore

    Partial Public NotInheritable Class ProjectionSheetRenderer

#Region "Nested Types"

        ''' <summary>
        ''' Input for plan caption placement: the top view's rectangle plus an optional footer
        ''' rectangle.
        ''' </summary>
        Private NotInheritable Class PlanCaptionPlacementContext

            Friend Sub New(
                topViewBoundsValue As RectangleF,
                footerBoundsValue As RectangleF?)

                TopViewBounds = topViewBoundsValue
                FooterBounds = footerBoundsValue

            End Sub

            Friend ReadOnly Property TopViewBounds As RectangleF

            ''' <summary>
            ''' Nullable, so a sheet without a footer is represented by Nothing rather than by an
            ''' empty rectangle that could be mistaken for a real area at the origin.
            ''' </summary>
            Friend ReadOnly Property FooterBounds As RectangleF?

        End Class

        ''' <summary>
        ''' Immutable result of one caption position search: the chosen Y, whether that spot was
        ''' clean, whether any visible candidate was found, and an integer score for comparing
        ''' candidates.
        ''' </summary>
        Private NotInheritable Class PlanCaptionSearchResult

            Friend Sub New(
                yValue As Double,
                cleanValue As Boolean,
                hasVisibleCandidateValue As Boolean,
                scoreValue As Integer)

                Y = yValue
                Clean = cleanValue
                HasVisibleCandidate = hasVisibleCandidateValue
                Score = scoreValue

            End Sub

            Friend ReadOnly Property Y As Double

            Friend ReadOnly Property Clean As Boolean

            Friend ReadOnly Property HasVisibleCandidate As Boolean

            Friend ReadOnly Property Score As Integer

        End Class

        ''' <summary>
        ''' Mutable per-view record stored by ProjectionLayout; ViewId and View are fixed at
        ''' creation, while the placement fields are filled in later by the layout's setters.
        ''' </summary>
        Private NotInheritable Class ProjectionLayoutEntry

            Friend Sub New(
                viewId As String,
                view As ProjectionKind)

                Me.ViewId = viewId
                Me.View = view

            End Sub

            Friend ReadOnly Property ViewId As String

            Friend ReadOnly Property View As ProjectionKind

            Friend Property Origin As PaperPoint2

            Friend Property Bounds As RectangleF

            ''' <summary>
            ''' Needed because Bounds defaults to an all-zero rectangle, which equals
            ''' RectangleF.Empty; only this flag separates "bounds never set" from "bounds set to an
            ''' empty rectangle".
            ''' </summary>
            Friend Property HasBounds As Boolean

            Friend Property ClearanceBounds As RectangleF

        End Class

        ''' <summary>
        ''' Immutable pairing of a view id with its projection kind.
        ''' </summary>
        Private NotInheritable Class ProjectionAnnotationInteractionOwner

            Friend Sub New(
                viewId As String,
                view As ProjectionKind)

                Me.ViewId = viewId
                Me.View = view

            End Sub

            Friend ReadOnly Property ViewId As String

            Friend ReadOnly Property View As ProjectionKind

        End Class

        ''' <summary>
        ''' Immutable snapshot of one view's id, kind and rectangle, detached from the mutable
        ''' layout entry.
        ''' </summary>
        Private NotInheritable Class ViewValidationBounds

            Friend Sub New(
                viewId As String,
                viewKind As ProjectionKind,
                bounds As RectangleF)

                Me.ViewId = viewId
                Me.ViewKind = viewKind
                Me.Bounds = bounds

            End Sub

            Friend ReadOnly Property ViewId As String

            Friend ReadOnly Property ViewKind As ProjectionKind

            Friend ReadOnly Property Bounds As RectangleF

        End Class

        ''' <summary>
        ''' Compares glyph paths by object identity, so two distinct instances with equal content
        ''' still count as different keys in sets and dictionaries.
        ''' </summary>
        Private NotInheritable Class SheetGlyphPathReferenceComparer
            Implements IEqualityComparer(Of SheetGlyphPath)

            ''' <summary>
            ''' Shared stateless instance; the private constructor leaves this as the only way to
            ''' get one.
            ''' </summary>
            Friend Shared ReadOnly Instance As New SheetGlyphPathReferenceComparer()

            Private Sub New()
            End Sub

            Public Overloads Function Equals(first As SheetGlyphPath, second As SheetGlyphPath) _
                As Boolean _
                Implements IEqualityComparer(Of SheetGlyphPath).Equals

                Return ReferenceEquals(first, second)

            End Function

            Public Overloads Function GetHashCode(value As SheetGlyphPath) As Integer _
                Implements IEqualityComparer(Of SheetGlyphPath).GetHashCode

                ' Nothing hashes to 0, which agrees with Equals because ReferenceEquals(Nothing,
                ' Nothing) is True.
                If value Is Nothing Then Return 0
                ' RuntimeHelpers.GetHashCode ignores any GetHashCode override on SheetGlyphPath
                ' and returns the identity hash, matching the reference test in Equals.
                Return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(value)

            End Function

        End Class

        ''' <summary>
        ''' Registry of view placement keyed by view id; each id is bound to exactly one projection
        ''' kind from the moment its entry is first created.
        ''' </summary>
        Private NotInheritable Class ProjectionLayout

            ''' <summary>
            ''' Ordinal comparison makes ids case- and culture-sensitive, so ids that differ only in
            ''' letter case get separate entries.
            ''' </summary>
            Private ReadOnly entriesById As _
                New Dictionary(Of String, ProjectionLayoutEntry)(StringComparer.Ordinal)

            ''' <summary>
            ''' Shared lookup for every reader and writer. With create False a missing id yields
            ''' Nothing; with create True a new entry is added. Example: after SetViewOrigin(id,
            ''' Top), ViewHasBounds(id, Top) is False and ViewBounds(id, Top) returns Empty, while
            ''' ViewBounds(id, Front) raises an exception because the stored entry's kind is Top.
            ''' </summary>
            Private Function Entry(
                viewId As String,
                view As ProjectionKind,
                create As Boolean) _
                As ProjectionLayoutEntry

                ' Both checks run before the dictionary is touched, so they apply to plain reads
                ' as well as to writes.
                ValidateOrthographicView(view)
                SheetViewIdentity.Validate(viewId, view)

                Dim entryValue As ProjectionLayoutEntry = Nothing
                If entriesById.TryGetValue(viewId, entryValue) Then
                    ' An id that is reused with a different kind is rejected instead of silently
                    ' returning the other view's data.
                    If entryValue.View <> view Then
                        Throw New ArgumentException(
                            "Вид не соответствует идентификатору.",
                            NameOf(viewId))
                    End If

                    Return entryValue
                End If

                ' Readers pass False so that querying an unplaced view never leaves an empty entry
                ' behind.
                If Not create Then Return Nothing

                entryValue = New ProjectionLayoutEntry(viewId, view)
                entriesById.Add(viewId, entryValue)
                Return entryValue

            End Function

            Friend Sub SetViewOrigin(
                viewId As String,
                view As ProjectionKind,
                origin As PaperPoint2)

                Entry(viewId, view, True).Origin = origin

            End Sub

            Friend Function ViewOrigin(
                viewId As String,
                view As ProjectionKind) _
                As PaperPoint2

                Dim entryValue = Entry(viewId, view, False)
                ' A missing entry and an entry whose origin was never assigned both come back as
                ' Nothing, so callers cannot tell these two cases apart.
                If entryValue Is Nothing Then Return Nothing

                Return entryValue.Origin

            End Function

            Friend Sub SetViewBounds(
                viewId As String,
                view As ProjectionKind,
                bounds As RectangleF)

                Dim entryValue = Entry(viewId, view, True)
                ' Bounds and HasBounds are always written together here, which keeps the flag in
                ' step with the rectangle.
                entryValue.Bounds = bounds
                entryValue.HasBounds = True

            End Sub

            Friend Function ViewBounds(
                viewId As String,
                view As ProjectionKind) _
                As RectangleF

                Dim entryValue = Entry(viewId, view, False)
                ' Callers that must separate "no bounds" from a genuinely empty rectangle should
                ' check ViewHasBounds first.
                If entryValue Is Nothing Then Return RectangleF.Empty

                Return entryValue.Bounds

            End Function

            Friend Function ViewHasBounds(
                viewId As String,
                view As ProjectionKind) _
                As Boolean

                Dim entryValue = Entry(viewId, view, False)
                ' False both for an unknown id and for a view that has only an origin or clearance
                ' bounds.
                Return Not entryValue Is Nothing AndAlso entryValue.HasBounds

            End Function

            Friend Sub SetViewClearanceBounds(
                viewId As String,
                view As ProjectionKind,
                bounds As RectangleF)

                Entry(viewId, view, True).ClearanceBounds = bounds

            End Sub

            Friend Function ViewClearanceBounds(
                viewId As String,
                view As ProjectionKind) _
                As RectangleF

                Dim entryValue = Entry(viewId, view, False)
                If entryValue Is Nothing Then Return RectangleF.Empty

                Return entryValue.ClearanceBounds

            End Function

            ''' <summary>
            ''' The Front, Top and Left shortcuts below resolve the canonical id for their kind and
            ''' delegate to the id-based members, so their create-on-write and empty-on-read rules
            ''' are the same.
            ''' </summary>
            Friend Property FrontOrigin As PaperPoint2
                Get
                    Dim viewId = SheetViewIdentity.CanonicalId(ProjectionKind.Front)
                    Return ViewOrigin(viewId, ProjectionKind.Front)
                End Get
                Set(value As PaperPoint2)
                    Dim viewId = SheetViewIdentity.CanonicalId(ProjectionKind.Front)
                    SetViewOrigin(viewId, ProjectionKind.Front, value)
                End Set
            End Property

            Friend Property TopOrigin As PaperPoint2
                Get
                    Dim viewId = SheetViewIdentity.CanonicalId(ProjectionKind.Top)
                    Return ViewOrigin(viewId, ProjectionKind.Top)
                End Get
                Set(value As PaperPoint2)
                    Dim viewId = SheetViewIdentity.CanonicalId(ProjectionKind.Top)
                    SetViewOrigin(viewId, ProjectionKind.Top, value)
                End Set
            End Property

            Friend Property LeftOrigin As PaperPoint2
                Get
                    Dim viewId = SheetViewIdentity.CanonicalId(ProjectionKind.Left)
                    Return ViewOrigin(viewId, ProjectionKind.Left)
                End Get
                Set(value As PaperPoint2)
                    Dim viewId = SheetViewIdentity.CanonicalId(ProjectionKind.Left)
                    SetViewOrigin(viewId, ProjectionKind.Left, value)
                End Set
            End Property

            Friend ReadOnly Property FrontPaperBounds As RectangleF
                Get
                    Dim viewId = SheetViewIdentity.CanonicalId(ProjectionKind.Front)
                    Return ViewBounds(viewId, ProjectionKind.Front)
                End Get
            End Property

            Friend ReadOnly Property TopPaperBounds As RectangleF
                Get
                    Dim viewId = SheetViewIdentity.CanonicalId(ProjectionKind.Top)
                    Return ViewBounds(viewId, ProjectionKind.Top)
                End Get
            End Property

            ''' <summary>
            ''' Exposed for the top view only, and as read-only; clearance bounds for any view are
            ''' set through SetViewClearanceBounds.
            ''' </summary>
            Friend ReadOnly Property TopClearancePaperBounds As RectangleF
                Get
                    Dim viewId = SheetViewIdentity.CanonicalId(ProjectionKind.Top)
                    Return ViewClearanceBounds(viewId, ProjectionKind.Top)
                End Get
            End Property

            Friend ReadOnly Property LeftPaperBounds As RectangleF
                Get
                    Dim viewId = SheetViewIdentity.CanonicalId(ProjectionKind.Left)
                    Return ViewBounds(viewId, ProjectionKind.Left)
                End Get
            End Property

            Friend ReadOnly Property FrontHasBounds As Boolean
                Get
                    Dim viewId = SheetViewIdentity.CanonicalId(ProjectionKind.Front)
                    Return ViewHasBounds(viewId, ProjectionKind.Front)
                End Get
            End Property

            Friend ReadOnly Property TopHasBounds As Boolean
                Get
                    Dim viewId = SheetViewIdentity.CanonicalId(ProjectionKind.Top)
                    Return ViewHasBounds(viewId, ProjectionKind.Top)
                End Get
            End Property

            Friend ReadOnly Property LeftHasBounds As Boolean
                Get
                    Dim viewId = SheetViewIdentity.CanonicalId(ProjectionKind.Left)
                    Return ViewHasBounds(viewId, ProjectionKind.Left)
                End Get
            End Property

            ''' <summary>
            ''' Plain stored value that is independent of the per-view entries and is not touched by
            ''' any of the methods above.
            ''' </summary>
            Friend Property CombinedScreenBounds As RectangleF

        End Class

        ''' <summary>
        ''' Groups the dimension chains belonging to one support and block index pair.
        ''' </summary>
        Private NotInheritable Class PilePlanBlockDimensions

            Friend Sub New(
                support As Integer,
                block As Integer,
                chains As IEnumerable(Of PilePlanDimensionChain))

                Me.Support = support
                Me.Block = block
                ' ToArray copies the sequence once at construction, so later changes to the source
                ' do not reach this object; a Nothing sequence makes the constructor throw.
                Me.Chains = chains.ToArray()

            End Sub

            Friend ReadOnly Property Support As Integer

            Friend ReadOnly Property Block As Integer

            Friend ReadOnly Property Chains As PilePlanDimensionChain()

        End Class

        ''' <summary>
        ''' Collects the shapes that pile dimension placement must avoid; it is meant to be used in
        ''' a Using block or disposed explicitly.
        ''' </summary>
        Private NotInheritable Class PileDimensionObstacleCatalog
            Implements IDisposable

            Friend ReadOnly GeometryPaths As New List(Of GraphicsPath)()

            Friend ReadOnly InkPaths As New List(Of GraphicsPath)()

            Friend ReadOnly Curves As New List(Of SheetCurve)()

            Public Sub Dispose() Implements IDisposable.Dispose
                ' Only the ink paths are disposed; the geometry paths and curves are just removed
                ' from their lists, and clearing all three leaves the catalog empty if it is used
                ' again.
                For Each pathValue As GraphicsPath In InkPaths
                    pathValue.Dispose()
                Next

                GeometryPaths.Clear()
                InkPaths.Clear()
                Curves.Clear()
            End Sub

        End Class

        ''' <summary>
        ''' Immutable straight segment running from endpoint A to endpoint B in paper coordinates.
        ''' </summary>
        Private NotInheritable Class PileLinePiece

            Friend ReadOnly A As PaperPoint2
            Friend ReadOnly B As PaperPoint2

            Friend Sub New(a As PaperPoint2, b As PaperPoint2)
                Me.A = a : Me.B = b
            End Sub
        End Class

#End Region

    End Class

End Namespace
