' Holds the shared state for building bridge cross sections: a context with the project, plan
' view, surfaces, structure data and preset axes; a definition for each section; source records
' that link drawn entities back to structure data; and a build result that collects the generated
' geometry. Each definition keeps a reference to its context and derives its frame and caption
' from its own fields. A build result either owns its drawing or borrows one, and Dispose acts on
' that choice. When it owns the drawing, the whole drawing is disposed. When it borrows one, only
' its own geometry is detached and disposed.
Imports Topomatic.ApplicationPlatform
Imports Topomatic.Cad.View
Imports Topomatic.Cad.Foundation
Imports Topomatic.Arrangements
Imports Topomatic.Dwg
Imports Topomatic.Alg
Imports Topomatic.Sfc
Imports Topomatic.Dwg.Entities

Friend NotInheritable Class BridgeSectionContext
    Friend Property Project As Project
    Friend Property PlanView As CadView
    Friend Property Layer As BridgePlanCompoundLayer
    Friend Property Arrangement As ArrangementModel
    Friend Property Drawing As Drawing
    Friend Property Record As BridgeTaggedEntityRecord
    Friend Property Alignment As Alignment
    Friend Property ProjectSurface As Surface
    Friend Property EarthSurface As Surface
    Friend Property ProjectSurfaceName As String
    Friend Property EarthSurfaceName As String
    Friend Property SurfaceWarnings As String
    Friend Property TrackedBridgeId As String
    Friend Property SourceSelected As Action(Of BridgeSectionSource)
    Friend ReadOnly Property StructureData As New Dictionary(Of StructureElement.typeObject, List(Of StructureElement))
    Friend ReadOnly Property Presets As New List(Of BridgeSectionPreset)
    Friend ReadOnly Property FailedSurfaceKeys As New HashSet(Of String)(StringComparer.Ordinal)

    Friend ReadOnly Property Bridge As Bridges
        Get
            ' Without a record there is no bridge, so every width-dependent value falls back to
            ' defaults.
            Return If(Record Is Nothing, Nothing, Record.Bridge)
        End Get
    End Property

    Friend ReadOnly Property BridgeId As String
        Get
            ' A non-blank tracked id takes priority over the record's id. An empty or whitespace
            ' tracked id is ignored.
            If Not String.IsNullOrWhiteSpace(TrackedBridgeId) Then Return TrackedBridgeId
            ' With neither a tracked id nor a record, the result is an empty string rather than
            ' Nothing.
            Return If(Record Is Nothing, String.Empty, Record.IdStructure)
        End Get
    End Property

    Friend ReadOnly Property DefaultHalfWidth As Double
        Get
            ' With no bridge, the half width falls back to 20.
            If Bridge Is Nothing Then Return 20.0
            ' The wider side plus a 5 margin, never below 10. For example, widths 3 and 7 give
            ' 7+5=12, while widths 2 and 4 give 4+5=9, which is raised to 10.
            Return Math.Max(10.0, Math.Max(Bridge.LeftStructureWidth, Bridge.RightStructureWidth) + 5.0)
        End Get
    End Property
End Class

Friend NotInheritable Class BridgeSectionPreset
    Friend Property Caption As String
    Friend Property Axis As DwgLine
    Friend Property SupportNumber As Integer
    Friend Property SpanNumber As Integer
    Friend Property IsBearingAxis As Boolean

    Public Overrides Function ToString() As String
        ' Any conversion of a preset to text shows its caption.
        Return Caption
    End Function
End Class

Friend NotInheritable Class BridgeSectionDefinition
    Private _halfWidth As Double

    ''' <summary>
    ''' Each new definition gets a fresh 32-hex-digit GUID with no hyphens. CopyIdentityFrom can
    ''' later replace it.
    ''' </summary>
    Friend ReadOnly Property Id As String = Guid.NewGuid().ToString("N")

    Friend Sub New(context As BridgeSectionContext, station As Double, origin As Vector2D, tangent As Vector2D, angleDegrees As Double, halfWidth As Double, presetCaption As String, number As Integer)
        Me.Context = context
        Me.Station = station
        Me.Origin = origin
        Me.Tangent = tangent
        Me.AngleDegrees = angleDegrees
        Me.HalfWidth = halfWidth
        ' A null caption is stored as an empty string.
        Me.PresetCaption = If(presetCaption, String.Empty)
        Me.Number = number
    End Sub

    Friend ReadOnly Property Context As BridgeSectionContext
    Friend ReadOnly Property Number As Integer
    Friend ReadOnly Property Station As Double
    Friend ReadOnly Property Origin As Vector2D
    Friend ReadOnly Property Tangent As Vector2D
    Friend ReadOnly Property AngleDegrees As Double

    Friend Property HalfWidth As Double
        Get
            Return _halfWidth
        End Get
        Private Set(value As Double)
            _halfWidth = value
        End Set
    End Property

    Friend ReadOnly Property PresetCaption As String
    Friend Property PresetSupportNumber As Integer
    Friend Property PresetSpanNumber As Integer
    Friend Property PresetIsBearingAxis As Boolean

    Friend Sub ExpandHalfWidth(value As Double)
        ' The half width only grows. Equal or smaller values are ignored, so repeated calls keep
        ' the largest value seen.
        If value > HalfWidth Then HalfWidth = value
    End Sub

    Friend Sub Renumber(value As Integer)
        ' Section numbers must be positive. Zero or a negative value throws, and the current
        ' number stays unchanged.
        If value <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(value))
        ' Writing the backing field lets the read-only Number change internally. Caption reflects
        ' the new number on its next read.
        _Number = value
    End Sub

    Friend Sub SetPresetIdentity(preset As BridgeSectionPreset)
        ' Passing Nothing leaves the existing preset identity untouched.
        If preset Is Nothing Then Return
        PresetSupportNumber = preset.SupportNumber
        PresetSpanNumber = preset.SpanNumber
        PresetIsBearingAxis = preset.IsBearingAxis
    End Sub

    Friend Sub CopyIdentityFrom(source As BridgeSectionDefinition)
        If source Is Nothing Then Return
        ' A definition takes over the source's Id and preset identity so it keeps the source's
        ' identity. Number, station, geometry and caption stay its own.
        _Id = source.Id
        PresetSupportNumber = source.PresetSupportNumber
        PresetSpanNumber = source.PresetSpanNumber
        PresetIsBearingAxis = source.PresetIsBearingAxis
    End Sub

    Friend ReadOnly Property Frame As BridgeSectionFrame
        Get
            ' A new frame is built on each read from the current origin, tangent and angle.
            Return New BridgeSectionFrame(Origin.X, Origin.Y, Tangent.X, Tangent.Y, AngleDegrees)
        End Get
    End Property

    Friend ReadOnly Property Caption As String
        Get
            Return "Сечение " & Number.ToString() & " — " & BridgeSectionGeometry.FormatStationDisplay(Station)
        End Get
    End Property
End Class

Friend NotInheritable Class BridgeSectionSource
    Friend Property Key As String
    Friend Property GeometryRole As String
    Friend Property Entity As DwgEntity
    Friend Property Data As StructureElement
    Friend Property Value As Object
    Friend Property Caption As String
End Class

Friend NotInheritable Class BridgeSectionBuildResult
    Implements IDisposable

    ''' <summary>
    ''' This flag makes a second Dispose call do nothing.
    ''' </summary>
    Private _disposed As Boolean

    Friend Property Definition As BridgeSectionDefinition
    Friend Property Drawing As Drawing
    Friend ReadOnly Property Sources As New Dictionary(Of String, BridgeSectionSource)(StringComparer.Ordinal)
    Friend ReadOnly Property EntitySources As New Dictionary(Of DwgEntity, BridgeSectionSource)()
    Friend ReadOnly Property GeometryEntities As New List(Of DwgEntity)()
    Friend ReadOnly Property FailedSourceKeys As New HashSet(Of String)(StringComparer.Ordinal)
    Friend ReadOnly Property IdentityErrors As New List(Of String)()
    Friend ReadOnly Property Warnings As New List(Of String)()
    Friend Property SegmentCount As Integer
    ''' <summary>
    ''' Ownership defaults to true, so the drawing is disposed unless ReleaseDrawingOwnership is
    ''' called first.
    ''' </summary>
    Friend Property OwnsDrawing As Boolean = True

    Friend Sub TakeDrawingOwnership()
        OwnsDrawing = True
    End Sub

    Friend Sub ReleaseDrawingOwnership()
        OwnsDrawing = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        If Drawing IsNot Nothing AndAlso OwnsDrawing Then
            Drawing.Dispose()
            Drawing = Nothing
        ElseIf Drawing IsNot Nothing Then
            ' A borrowed drawing must survive. Only GeometryEntities are handed over, together
            ' with a detach action and a dispose action.
            BridgeSectionPendingCleanup.Execute(
                GeometryEntities,
                Sub(entity)
                    If Drawing.ActiveSpace.Entities.Contains(entity) Then
                        Drawing.ActiveSpace.Entities.Remove(entity)
                    End If
                    ' If an entity is still in the active space after removal, an exception is
                    ' thrown instead of silently leaving the geometry attached.
                    If Drawing.ActiveSpace.Entities.Contains(entity) Then
                        Throw New InvalidOperationException("Не удалось отделить временную геометрию сечения от чертежа.")
                    End If
                    ' The entity is dropped from EntitySources so the lookup no longer points at
                    ' detached geometry.
                    EntitySources.Remove(entity)
                End Sub,
                Sub(entity)
                    entity.Dispose()
                End Sub)
            ' The reference is cleared without disposing the drawing, which belongs to someone
            ' else.
            Drawing = Nothing
        End If
        ' The flag is set only after cleanup finishes. If the cleanup throws, the flag stays false
        ' and Dispose can be called again.
        _disposed = True
    End Sub
End Class
