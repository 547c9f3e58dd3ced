' Defines the immutable records that carry projected view geometry for a projection sheet, plus
' two bounds accumulators. The factory methods of ProjectionViewGeometry decide which fields a
' view holds: normal and plan views carry a hidden-line projection, section and beam-row views
' carry section parts, and a disabled view carries only its settings.
' ProjectionViewGeometryCatalog stores finished geometries by view id and lets callers fetch them
' by id or by projection kind. ViewGeometryBoundsBuilder folds points into a ViewGeometryBounds
' and yields Nothing when no point was included, which matches the Nothing bounds the factories
' pass for views without section extents.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Collections.ObjectModel
Imports Topomatic.Alg

Namespace DrawingCore
    Partial Public NotInheritable Class ProjectionSheetRenderer
        Implements IDisposable

        Partial Private NotInheritable Class ProjectionPlanViewComposition
            ''' <summary>
            ''' Every sequence is snapshotted with ToArray, so later changes to the caller's
            ''' collections do not reach this object, and a Nothing sequence throws
            ''' ArgumentNullException from the LINQ or HashSet call. The bounds and the outset are
            ''' stored as given, with no check that they are non-null or ordered.
            ''' </summary>
            Friend Sub New(
                retainedSegments As IEnumerable(Of SupportHiddenLineSegment),
                features As IEnumerable(Of ProjectionPlanRenderFeature),
                planBounds As ViewGeometryBounds,
                dimensionBounds As ViewGeometryBounds,
                renderedAxisKeys As IEnumerable(Of String),
                fallbackAxes As IEnumerable(Of ProjectionFallbackAxisGeometry),
                explicitStrokeOutsetMm As Double,
                qualityNotes As IEnumerable(Of String))

                retainedSegmentsValue = New ReadOnlyCollection(Of SupportHiddenLineSegment)(retainedSegments.ToArray())
                featuresValue = New ReadOnlyCollection(Of ProjectionPlanRenderFeature)(features.ToArray())
                ' Axis keys go into an ordinal, case-sensitive set, so exact duplicates collapse:
                ' the keys "A", "A" and "a" leave two entries. Lookups through RenderedAxisKeys
                ' compare the same way.
                renderedAxisKeysValue = New HashSet(Of String)(renderedAxisKeys, StringComparer.Ordinal)
                fallbackAxesValue = New ReadOnlyCollection(Of ProjectionFallbackAxisGeometry)(fallbackAxes.ToArray())
                qualityNotesValue = New ReadOnlyCollection(Of String)(qualityNotes.ToArray())
                _PlanBounds = planBounds
                _DimensionBounds = dimensionBounds
                _ExplicitStrokeOutsetMm = explicitStrokeOutsetMm
            End Sub

            ''' <summary>
            ''' Returns the read-only wrapper built in the constructor, so callers cannot add,
            ''' remove or replace segments through it.
            ''' </summary>
            Friend ReadOnly Property RetainedSegments As IReadOnlyList(Of SupportHiddenLineSegment)
                Get
                    Return Me.retainedSegmentsValue
                End Get
            End Property

            Friend ReadOnly Property Features As IReadOnlyList(Of ProjectionPlanRenderFeature)
                Get
                    Return Me.featuresValue
                End Get
            End Property

            Friend ReadOnly Property PlanBounds As ViewGeometryBounds
                Get
                    Return _PlanBounds
                End Get
            End Property

            Friend ReadOnly Property DimensionBounds As ViewGeometryBounds
                Get
                    Return _DimensionBounds
                End Get
            End Property

            ''' <summary>
            ''' CreatePlan copies this value into the owning ProjectionViewGeometry, so a plan
            ''' view's outset comes from here rather than from a separate factory argument.
            ''' </summary>
            Friend ReadOnly Property ExplicitStrokeOutsetMm As Double
                Get
                    Return _ExplicitStrokeOutsetMm
                End Get
            End Property

            Friend ReadOnly Property RenderedAxisKeys As ISet(Of String)
                Get
                    Return Me.renderedAxisKeysValue
                End Get
            End Property

            Friend ReadOnly Property FallbackAxes As IReadOnlyList(Of ProjectionFallbackAxisGeometry)
                Get
                    Return Me.fallbackAxesValue
                End Get
            End Property

            Friend ReadOnly Property QualityNotes As IReadOnlyList(Of String)
                Get
                    Return Me.qualityNotesValue
                End Get
            End Property

            Private _PlanBounds As ViewGeometryBounds
            Private _DimensionBounds As ViewGeometryBounds
            Private _ExplicitStrokeOutsetMm As Double
        End Class

        ' Sheet-level store for assigned orthographic projection geometry.
        Private NotInheritable Class ProjectionViewGeometryCatalog
            ''' <summary>
            ''' Keyed by Settings.ViewId with ordinal comparison; the kind-based members reach
            ''' entries only through SheetViewIdentity.CanonicalId.
            ''' </summary>
            Private ReadOnly geometriesById As Dictionary(Of String, ProjectionViewGeometry)

            Public Sub New()
                Me.geometriesById = New Dictionary(Of String, ProjectionViewGeometry)(StringComparer.Ordinal)
            End Sub

            ''' <summary>
            ''' Both validations run before insertion, so a geometry that fails either check is
            ''' never stored. A second geometry with the same ViewId makes Dictionary.Add throw
            ''' ArgumentException and leaves the first one in place.
            ''' </summary>
            Friend Sub Add(geometry As ProjectionViewGeometry)
                If geometry Is Nothing Then Throw New ArgumentNullException(NameOf(geometry))
                ValidateOrthographicView(geometry.Settings.View)
                SheetViewIdentity.Validate(geometry.Settings.ViewId, geometry.Settings.View)

                Me.geometriesById.Add(geometry.Settings.ViewId, geometry)
            End Sub

            Friend Default ReadOnly Property Item(viewId As String) As ProjectionViewGeometry
                Get
                    ' A missing id throws KeyNotFoundException; the kind-based TryGetValue is the
                    ' path that reports absence without throwing.
                    Return Me.geometriesById(viewId)
                End Get
            End Property

            Friend Default ReadOnly Property Item(view As ProjectionKind) As ProjectionViewGeometry
                Get
                    ValidateOrthographicView(view)
                    ' Finds an entry only when its stored ViewId equals CanonicalId(view); a
                    ' geometry added under any other id is reachable by string id and through
                    ' Values but not through this overload.
                    Return Me.geometriesById(SheetViewIdentity.CanonicalId(view))
                End Get
            End Property

            ''' <summary>
            ''' The view check runs before the lookup, so whatever it does for a kind it rejects
            ''' happens ahead of any False result. On a miss the dictionary sets geometry to
            ''' Nothing.
            ''' </summary>
            Friend Function TryGetValue(view As ProjectionKind, ByRef geometry As ProjectionViewGeometry) As Boolean
                ValidateOrthographicView(view)
                Return Me.geometriesById.TryGetValue(SheetViewIdentity.CanonicalId(view), geometry)
            End Function

            Friend ReadOnly Property Values As IEnumerable(Of ProjectionViewGeometry)
                Get
                    ' Returns the dictionary's live value collection, so entries added later
                    ' appear through an existing reference, and calling Add while enumerating it
                    ' throws InvalidOperationException. Order follows the dictionary and is not
                    ' sorted by view.
                    Return Me.geometriesById.Values
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Immutable per-view result; the private constructor forces creation through the factories
        ''' below, each fixing which fields are set. Fields a factory does not supply stay Nothing,
        ''' False or zero, so readers must check NormalProjection, PlanComposition, BeamRowGeometry
        ''' and the bounds before use.
        ''' </summary>
        Private NotInheritable Class ProjectionViewGeometry
            Private Sub New(
                settings As ProjectionViewSettings,
                normalProjection As SupportHiddenLineProjectionResult,
                planComposition As ProjectionPlanViewComposition,
                sectionParts As IEnumerable(Of ProjectionSectionPartGeometry),
                diagnostics As IEnumerable(Of String),
                sectionBounds As ViewGeometryBounds,
                closedSectionBounds As ViewGeometryBounds,
                hasOpenContours As Boolean,
                Optional beamRowGeometry As BeamRowSectionGeometry = Nothing,
                Optional explicitStrokeOutsetMm As Double = 0.0R,
                Optional normalBounds As ViewGeometryBounds = Nothing)

                Me.Settings = settings
                Me.NormalProjection = normalProjection
                Me.PlanComposition = planComposition
                ' Parts and diagnostics are copied into lists, so a Nothing sequence throws here;
                ' factories that have none pass Enumerable.Empty, which gives empty lists rather
                ' than Nothing.
                Me.SectionParts = New ReadOnlyCollection(Of ProjectionSectionPartGeometry)(sectionParts.ToList())
                Me.Diagnostics = New ReadOnlyCollection(Of String)(diagnostics.ToList())
                Me.SectionBounds = sectionBounds
                Me.ClosedSectionBounds = closedSectionBounds
                Me.HasOpenContours = hasOpenContours
                Me.BeamRowGeometry = beamRowGeometry
                Me.ExplicitStrokeOutsetMm = explicitStrokeOutsetMm
                Me.NormalBounds = normalBounds
            End Sub

            ''' <summary>
            ''' Carries only the settings: no projection, no composition, empty parts and
            ''' diagnostics, no bounds, HasOpenContours False and a zero outset.
            ''' </summary>
            Friend Shared Function CreateDisabled(settings As ProjectionViewSettings) As ProjectionViewGeometry
                Return New ProjectionViewGeometry(settings, Nothing, Nothing, Enumerable.Empty(Of ProjectionSectionPartGeometry)(), Enumerable.Empty(Of String)(), Nothing, Nothing, False)
            End Function

            Friend Shared Function CreateNormal(
                settings As ProjectionViewSettings,
                projection As SupportHiddenLineProjectionResult,
                normalBounds As ViewGeometryBounds,
                diagnostics As IEnumerable(Of String),
                Optional explicitStrokeOutsetMm As Double = 0.0R) As ProjectionViewGeometry

                ' Sets NormalProjection and NormalBounds; PlanComposition, the section bounds and
                ' BeamRowGeometry stay Nothing and SectionParts stays empty.
                Return New ProjectionViewGeometry(settings, projection, Nothing, Enumerable.Empty(Of ProjectionSectionPartGeometry)(), diagnostics, Nothing, Nothing, False, explicitStrokeOutsetMm:=explicitStrokeOutsetMm, normalBounds:=normalBounds)
            End Function

            Friend Shared Function CreatePlan(
                settings As ProjectionViewSettings,
                projection As SupportHiddenLineProjectionResult,
                composition As ProjectionPlanViewComposition,
                normalBounds As ViewGeometryBounds,
                diagnostics As IEnumerable(Of String)) As ProjectionViewGeometry

                ' Same shape as CreateNormal plus the composition, whose ExplicitStrokeOutsetMm
                ' becomes the view's outset; because the composition is dereferenced here, passing
                ' Nothing throws NullReferenceException.
                Return New ProjectionViewGeometry(settings, projection, composition, Enumerable.Empty(Of ProjectionSectionPartGeometry)(), diagnostics, Nothing, Nothing, False, explicitStrokeOutsetMm:=composition.ExplicitStrokeOutsetMm, normalBounds:=normalBounds)
            End Function

            Friend Shared Function CreateSection(
                settings As ProjectionViewSettings,
                parts As IEnumerable(Of ProjectionSectionPartGeometry),
                diagnostics As IEnumerable(Of String),
                bounds As ViewGeometryBounds,
                closedBounds As ViewGeometryBounds,
                hasOpenContours As Boolean) As ProjectionViewGeometry

                ' Section views carry no hidden-line projection or composition. bounds and
                ' closedBounds are stored separately as given, with hasOpenContours recorded next
                ' to them, and the outset stays zero.
                Return New ProjectionViewGeometry(settings, Nothing, Nothing, parts, diagnostics, bounds, closedBounds, hasOpenContours)
            End Function

            Friend Shared Function CreateBeamRowSection(
                settings As ProjectionViewSettings,
                parts As IEnumerable(Of ProjectionSectionPartGeometry),
                bounds As ViewGeometryBounds,
                rowGeometry As BeamRowSectionGeometry) As ProjectionViewGeometry

                ' Passes the same bounds object for both SectionBounds and ClosedSectionBounds,
                ' records HasOpenContours as False and supplies no diagnostics; this is the only
                ' factory that sets BeamRowGeometry.
                Return New ProjectionViewGeometry(settings, Nothing, Nothing, parts, Enumerable.Empty(Of String)(), bounds, bounds, False, rowGeometry)
            End Function

            Friend ReadOnly Property Settings As ProjectionViewSettings
            Friend ReadOnly Property NormalProjection As SupportHiddenLineProjectionResult
            Friend ReadOnly Property PlanComposition As ProjectionPlanViewComposition
            Friend ReadOnly Property ExplicitStrokeOutsetMm As Double
            Friend ReadOnly Property SectionParts As IReadOnlyList(Of ProjectionSectionPartGeometry)
            Friend ReadOnly Property Diagnostics As IReadOnlyList(Of String)
            Friend ReadOnly Property NormalBounds As ViewGeometryBounds
            Friend ReadOnly Property SectionBounds As ViewGeometryBounds
            Friend ReadOnly Property ClosedSectionBounds As ViewGeometryBounds
            Friend ReadOnly Property HasOpenContours As Boolean
            Friend ReadOnly Property BeamRowGeometry As BeamRowSectionGeometry
        End Class

        ''' <summary>
        ''' Plain value record: the constructor stores every argument as given without null or range
        ''' checks, so the thickness and both points carry whatever the caller computed.
        ''' </summary>
        Private NotInheritable Class HlrSolidJoinIncident
            Friend Sub New(vertexKey As String, sourceEdgeKey As String, commonPoint As PaperPoint2, otherPoint As PaperPoint2, thickness As Double, trace As SupportHiddenLineSourceTrace)
                Me.VertexKey = vertexKey
                Me.SourceEdgeKey = sourceEdgeKey
                Me.CommonPoint = commonPoint
                Me.OtherPoint = otherPoint
                Me.Thickness = thickness
                Me.Trace = trace
            End Sub

            Friend ReadOnly Property VertexKey As String
            Friend ReadOnly Property SourceEdgeKey As String
            Friend ReadOnly Property CommonPoint As PaperPoint2
            Friend ReadOnly Property OtherPoint As PaperPoint2
            Friend ReadOnly Property Thickness As Double
            Friend ReadOnly Property Trace As SupportHiddenLineSourceTrace
        End Class


        ' ============================================================
        ' SECTION GEOMETRY AND FLATTENING
        ' ============================================================

        Private NotInheritable Class DisplaySectionNode
            ''' <summary>
            ''' Pairs a display point with a raw vertex index; the index is not checked against any
            ''' vertex list here.
            ''' </summary>
            Friend Sub New(point As ViewPoint2, rawVertexIndex As Integer)
                Me.Point = point
                Me.RawVertexIndex = rawVertexIndex
            End Sub

            Friend ReadOnly Property Point As ViewPoint2
            Friend ReadOnly Property RawVertexIndex As Integer
        End Class

        Private NotInheritable Class DisplaySectionEdge
            ''' <summary>
            ''' rawEdgeIndices is copied in the order given and exposed as OrderedRawEdgeIndices, so
            ''' callers that depend on that order must supply it already ordered; a Nothing sequence
            ''' throws ArgumentNullException.
            ''' </summary>
            Friend Sub New(firstNode As DisplaySectionNode, lastNode As DisplaySectionNode, rawEdgeIndices As IEnumerable(Of Integer), maximumRemovedDeviationMetres As Double)
                Me.FirstNode = firstNode
                Me.LastNode = lastNode
                Me.rawEdgeIndicesValue = New ReadOnlyCollection(Of Integer)(rawEdgeIndices.ToList())
                Me.MaximumRemovedDeviationMetres = maximumRemovedDeviationMetres
            End Sub

            Friend ReadOnly Property FirstNode As DisplaySectionNode
            Friend ReadOnly Property LastNode As DisplaySectionNode
            Friend ReadOnly Property OrderedRawEdgeIndices As IReadOnlyList(Of Integer)
                Get
                    Return Me.rawEdgeIndicesValue
                End Get
            End Property
            Friend ReadOnly Property MaximumRemovedDeviationMetres As Double

            Private ReadOnly rawEdgeIndicesValue As ReadOnlyCollection(Of Integer)
        End Class

        Private NotInheritable Class DisplaySectionPath
            ''' <summary>
            ''' Closed is an explicit flag, not inferred from whether the first and last nodes
            ''' coincide, and nodes and edges are copied without checking that the edges connect the
            ''' listed nodes. isRawFallback defaults to False.
            ''' </summary>
            Friend Sub New(nodes As IEnumerable(Of DisplaySectionNode), edges As IEnumerable(Of DisplaySectionEdge), closed As Boolean, Optional isRawFallback As Boolean = False)
                Me.nodesValue = New ReadOnlyCollection(Of DisplaySectionNode)(nodes.ToList())
                Me.edgesValue = New ReadOnlyCollection(Of DisplaySectionEdge)(edges.ToList())
                Me.Closed = closed
                Me.IsRawFallback = isRawFallback
            End Sub

            Friend ReadOnly Property Nodes As IReadOnlyList(Of DisplaySectionNode)
                Get
                    Return Me.nodesValue
                End Get
            End Property
            Friend ReadOnly Property Edges As IReadOnlyList(Of DisplaySectionEdge)
                Get
                    Return Me.edgesValue
                End Get
            End Property
            Friend ReadOnly Property Closed As Boolean
            Friend ReadOnly Property IsRawFallback As Boolean

            Private ReadOnly nodesValue As ReadOnlyCollection(Of DisplaySectionNode)
            Private ReadOnly edgesValue As ReadOnlyCollection(Of DisplaySectionEdge)
        End Class

        Private NotInheritable Class DisplaySectionArcRun
            ''' <summary>
            ''' Stores the run exactly as passed; nothing here checks that StartEdgeIndex plus
            ''' EdgeCount stays inside a path's edge list, that the radius is positive or that the
            ''' sweep sign matches any direction.
            ''' </summary>
            Friend Sub New(
                startEdgeIndex As Integer,
                edgeCount As Integer,
                center As ViewPoint2,
                radiusMetres As Double,
                startAngleRadians As Double,
                sweepAngleRadians As Double,
                maximumRadialResidualMetres As Double,
                maximumChordSagittaMetres As Double)

                Me.StartEdgeIndex = startEdgeIndex
                Me.EdgeCount = edgeCount
                Me.Center = center
                Me.RadiusMetres = radiusMetres
                Me.StartAngleRadians = startAngleRadians
                Me.SweepAngleRadians = sweepAngleRadians
                Me.MaximumRadialResidualMetres = maximumRadialResidualMetres
                Me.MaximumChordSagittaMetres = maximumChordSagittaMetres
            End Sub

            Friend ReadOnly Property StartEdgeIndex As Integer
            Friend ReadOnly Property EdgeCount As Integer
            Friend ReadOnly Property Center As ViewPoint2
            Friend ReadOnly Property RadiusMetres As Double
            Friend ReadOnly Property StartAngleRadians As Double
            Friend ReadOnly Property SweepAngleRadians As Double
            Friend ReadOnly Property MaximumRadialResidualMetres As Double
            Friend ReadOnly Property MaximumChordSagittaMetres As Double
        End Class

        Private NotInheritable Class DisplaySectionStrokePrimitive
            ''' <summary>
            ''' Endpoints and tangents share the PaperPoint2 type; the tangents are stored as given,
            ''' with no normalisation.
            ''' </summary>
            Friend Sub New(first As PaperPoint2, last As PaperPoint2, startTangent As PaperPoint2, endTangent As PaperPoint2)
                Me.First = first
                Me.Last = last
                Me.StartTangent = startTangent
                Me.EndTangent = endTangent
            End Sub

            Friend ReadOnly Property First As PaperPoint2
            Friend ReadOnly Property Last As PaperPoint2
            Friend ReadOnly Property StartTangent As PaperPoint2
            Friend ReadOnly Property EndTangent As PaperPoint2
        End Class
        Private NotInheritable Class ProjectionSectionPartGeometry
            ''' <summary>
            ''' Bare-id form: Reference and SourceRevision stay Nothing, so code that reads them
            ''' must handle parts built this way.
            ''' </summary>
            Friend Sub New(rawElementId As String, contours As IEnumerable(Of ProjectionSectionContourGeometry))
                Me.RawElementId = rawElementId
                Me.Contours = New ReadOnlyCollection(Of ProjectionSectionContourGeometry)(contours.ToList())
            End Sub

            ''' <summary>
            ''' Reference form: RawElementId is taken from the reference, so the two always agree
            ''' for parts built here, and sourceRevision passes through
            ''' ContractValidation.RequiredText before it is stored.
            ''' </summary>
            Friend Sub New(reference As SourceElementReference, sourceRevision As String, contours As IEnumerable(Of ProjectionSectionContourGeometry))
                If reference Is Nothing Then Throw New ArgumentNullException(NameOf(reference))
                Me.Reference = reference
                Me.SourceRevision = ContractValidation.RequiredText(sourceRevision, NameOf(sourceRevision))
                Me.RawElementId = reference.RawElementId
                Me.Contours = New ReadOnlyCollection(Of ProjectionSectionContourGeometry)(contours.ToList())
            End Sub

            Friend ReadOnly Property RawElementId As String
            Friend ReadOnly Property Reference As SourceElementReference
            Friend ReadOnly Property SourceRevision As String
            Friend ReadOnly Property Contours As IReadOnlyList(Of ProjectionSectionContourGeometry)
        End Class

        Private NotInheritable Class ProjectionSectionContourGeometry
            ''' <summary>
            ''' Points are copied in order and Closed is kept as a flag; the point list is not
            ''' altered to add or drop a repeated closing point.
            ''' </summary>
            Friend Sub New(points As IEnumerable(Of ViewPoint2), closed As Boolean)
                Me.Points = New ReadOnlyCollection(Of ViewPoint2)(points.ToList())
                Me.Closed = closed
            End Sub

            Friend ReadOnly Property Points As IReadOnlyList(Of ViewPoint2)
            Friend ReadOnly Property Closed As Boolean
        End Class

        Private NotInheritable Class ViewGeometryBounds
            ''' <summary>
            ''' Stores the four extents as given with no check that each minimum is at most its
            ''' maximum, so bounds built by hand can describe an inverted box.
            ''' </summary>
            Friend Sub New(minimumU As Double, maximumU As Double, minimumV As Double, maximumV As Double)
                Me.MinimumU = minimumU
                Me.MaximumU = maximumU
                Me.MinimumV = minimumV
                Me.MaximumV = maximumV
            End Sub

            Friend ReadOnly Property MinimumU As Double
            Friend ReadOnly Property MaximumU As Double
            Friend ReadOnly Property MinimumV As Double
            Friend ReadOnly Property MaximumV As Double
        End Class

        Private NotInheritable Class ViewGeometryBoundsBuilder
            ''' <summary>
            ''' Starting each minimum at positive infinity and each maximum at negative infinity
            ''' lets the first Include of finite values replace all four, since any finite number
            ''' wins in Math.Min and Math.Max.
            ''' </summary>
            Public Sub New()
                Me.minimumUValue = Double.PositiveInfinity
                Me.maximumUValue = Double.NegativeInfinity
                Me.minimumVValue = Double.PositiveInfinity
                Me.maximumVValue = Double.NegativeInfinity
            End Sub

            Friend ReadOnly Property HasPoints As Boolean
                Get
                    ' Only the minimum U is tested: one Include with a finite u makes it finite,
                    ' so checking this single field is enough for finite input.
                    Return Not Double.IsInfinity(Me.minimumUValue)
                End Get
            End Property

            ''' <summary>
            ''' Worked example: Include(2, 5) then Include(-1, 3) leaves U from -1 to 2 and V from 3
            ''' to 5. A NaN coordinate makes that extent NaN from then on, because Math.Min and
            ''' Math.Max return NaN when either argument is NaN.
            ''' </summary>
            Friend Sub Include(u As Double, v As Double)
                Me.minimumUValue = Math.Min(Me.minimumUValue, u)
                Me.maximumUValue = Math.Max(Me.maximumUValue, u)
                Me.minimumVValue = Math.Min(Me.minimumVValue, v)
                Me.maximumVValue = Math.Max(Me.maximumVValue, v)
            End Sub

            Friend Function CreateBounds() As ViewGeometryBounds
                ' Returns Nothing for an empty builder instead of an infinite box, matching the
                ' Nothing bounds the factories use for absent extents.
                If Not Me.HasPoints Then Return Nothing
                Return New ViewGeometryBounds(Me.minimumUValue, Me.maximumUValue, Me.minimumVValue, Me.maximumVValue)
            End Function

            Private minimumUValue As Double
            Private maximumUValue As Double
            Private minimumVValue As Double
            Private maximumVValue As Double
        End Class

        ''' <summary>
        ''' Three-dimensional counterpart of the builder over model points, with public mutable
        ''' fields and no method that produces a bounds object, so callers read the fields directly.
        ''' </summary>
        Private NotInheritable Class LocalBounds
            Friend MinimumX As Double = Double.PositiveInfinity
            Friend MaximumX As Double = Double.NegativeInfinity
            Friend MinimumY As Double = Double.PositiveInfinity
            Friend MaximumY As Double = Double.NegativeInfinity
            Friend MinimumZ As Double = Double.PositiveInfinity
            Friend MaximumZ As Double = Double.NegativeInfinity

            Friend ReadOnly Property HasPoints As Boolean
                Get
                    ' As in the 2D builder, only MinimumX is checked; after one Include of a point
                    ' with finite coordinates, all six fields hold that point's values.
                    Return Not Double.IsInfinity(MinimumX)
                End Get
            End Property

            Friend Sub Include(point As ModelPoint3)
                MinimumX = Math.Min(MinimumX, point.X)
                MaximumX = Math.Max(MaximumX, point.X)
                MinimumY = Math.Min(MinimumY, point.Y)
                MaximumY = Math.Max(MaximumY, point.Y)
                MinimumZ = Math.Min(MinimumZ, point.Z)
                MaximumZ = Math.Max(MaximumZ, point.Z)
            End Sub
        End Class

    End Class
End Namespace
