' Holds what a bridge-cone design dialog works with: a preview builder that turns design
' parameters into a list of geometry results, fixed flags for standalone and legacy-replacement
' use, an optional owner model, and an editor state that is only ever passed out or taken in as a
' copy. The constructor requires only the builder. Callers set the remaining Friend properties
' afterwards. Two factories build standalone contexts with no real surface. One substitutes a
' synthetic tilted plane wherever terrain sampling is needed, and the other builds standard cones
' and rejects any terrain-dependent option.
Option Strict On
Option Explicit On

''' <summary>
''' Контекст диалога 3D-проектирования конуса.
''' </summary>
Public NotInheritable Class BridgeConeDesignDialogContext
    ''' <summary>
    ''' Backing store for EditorState. Outside the constructor it is read and written only through
    ''' Clone, so no caller shares this instance.
    ''' </summary>
    Private editorStateValue As BridgeConeStandardEditorState

    Public Sub New(ByVal previewBuilder As BridgeConeDesignPreviewBuilder,
                   Optional ByVal standalone As Boolean = False,
                   Optional ByVal legacyReplacementRequired As Boolean = False,
                   Optional ByVal surfaceOwnerModel As Topomatic.Arrangements.ArrangementModel = Nothing)
        ' The builder is the only mandatory argument. The optional ones default to a
        ' non-standalone context with no legacy replacement and no owner model.
        If previewBuilder Is Nothing Then
            Throw New ArgumentNullException(NameOf(previewBuilder))
        End If

        _PreviewBuilder = previewBuilder
        _IsStandalone = standalone
        _LegacyReplacementRequired = legacyReplacementRequired
        _SurfaceOwnerModel = surfaceOwnerModel
        ' Starting with an empty state gives the EditorState getter something to clone even if the
        ' property is never assigned.
        editorStateValue = New BridgeConeStandardEditorState()
    End Sub

    ''' <summary>
    ''' Строитель предварительного 3D.
    ''' </summary>
    Public ReadOnly Property PreviewBuilder As BridgeConeDesignPreviewBuilder

    ''' <summary>
    ''' Контекст автономного проектирования.
    ''' </summary>
    Public ReadOnly Property IsStandalone As Boolean

    ''' <summary>
    ''' Требуется замена устаревшего конуса.
    ''' </summary>
    Public ReadOnly Property LegacyReplacementRequired As Boolean

    ''' <summary>
    ''' Модель, которой принадлежит поверхность.
    ''' </summary>
    Public ReadOnly Property SurfaceOwnerModel As Topomatic.Arrangements.ArrangementModel

    ''' <summary>
    ''' Путь к файлу состояния проектирования.
    ''' </summary>
    Friend Property ViewStatePath As String

    ''' <summary>
    ''' Если диалог открыт для новой стандартной работы конуса, то значение становится True.
    ''' </summary>
    Friend Property IsStandardWorkflow As Boolean

    Friend Property StandardInitializationNote As String

    ''' <summary>
    ''' Фабрика сэмплера рельефа, которая будет использоваться для проектирования конуса.
    ''' </summary>
    Friend Property RoadTransitionTerrainSamplerFactory As BridgeConeRoadTransitionTerrainSamplerFactory

    ''' <summary>
    ''' Разрешает экспорт перехода в CAD.
    ''' </summary>
    Friend Property AllowRoadTransitionCad As Boolean

    ''' <summary>
    ''' Both accessors clone. Edits to a returned object have no effect until it is assigned back,
    ''' and later changes to an assigned object do not reach the stored state.
    ''' </summary>
    Friend Property EditorState As BridgeConeStandardEditorState
        Get
            Return BridgeConeStandardEditorState.Clone(editorStateValue)
        End Get
        Set(value As BridgeConeStandardEditorState)
            editorStateValue = BridgeConeStandardEditorState.Clone(value)
        End Set
    End Property

    Public Shared Function CreateStandalone() As BridgeConeDesignDialogContext
        Dim builder As New BridgeConeDesignPreviewBuilder(
            Function(parameters As BridgeConeDesignParameters)
                Dim results As New List(Of BridgeConeDesignGeometryResult)()
                ' Disabled cones are skipped, so the results hold one entry per enabled cone in
                ' list order. With no enabled cones the list is empty.
                For Each cone As BridgeConeEndDesignParameters In parameters.Cones.Where(Function(item As BridgeConeEndDesignParameters) item.Enabled)
                    Dim terrainSampler As BridgeConeTerrainSampler = Nothing
                    ' A sampler is built only when the cone uses terrain ground, or when an
                    ' enabled free-plan monolithic stair must follow terrain strictly. Otherwise
                    ' Build receives Nothing as the sampler.
                    If cone.GroundMode = BridgeConeDesignGroundMode.TerrainSurface OrElse
                       cone.Stairs.Any(Function(stair As BridgeConeStairDesignParameters) stair.Enabled AndAlso
                                           stair.PlacementMode = BridgeConeStairPlacementMode.FreePlan AndAlso
                                           stair.ConstructionType = BridgeConeStairConstructionType.Monolithic AndAlso
                                           stair.VerticalMode = BridgeConeStairVerticalMode.StrictTerrainSurface) Then
                        terrainSampler = New BridgeConeTerrainSampler(
                            Function(x As Double, y As Double, ByRef elevation As Double)
                                ' This is a synthetic plane based on the cone's ground elevation.
                                ' For example, with ground 100, x = 10 and y = 20, the result is
                                ' 100 + 0.15 - 0.2 = 99.95. The function always returns True, so
                                ' every sample succeeds.
                                elevation = cone.GroundElevation + 0.015 * x - 0.01 * y
                                Return True
                            End Function)
                    End If
                    results.Add(BridgeConeDesignGeometry.Build(cone,
                                                               parameters.BoundaryStep,
                                                               parameters.RadialSegmentCount,
                                                               parameters.MaxRayLength,
                                                               parameters.DaylightTolerance,
                                                               terrainSampler,
                                                               Nothing,
                                                               Nothing,
                                                               Nothing))
                Next
                Return results
            End Function)

        ' Only the standalone flag is set. IsStandardWorkflow stays False and the editor state
        ' stays the constructor's empty instance.
        Return New BridgeConeDesignDialogContext(
            builder,
            standalone:=True)
    End Function

    Public Shared Function CreateStandardStandalone() As BridgeConeDesignDialogContext
        Dim builder As New BridgeConeDesignPreviewBuilder(
            Function(parameters As BridgeConeDesignParameters)
                ' Validation happens before any cone is built, so invalid parameters fail without
                ' producing partial results.
                BridgeConeDesignGeometry.ValidateParameters(parameters)
                Dim results As New List(Of BridgeConeDesignGeometryResult)()
                For Each cone As BridgeConeEndDesignParameters In parameters.Cones.Where(Function(item As BridgeConeEndDesignParameters) item.Enabled)
                    ' There is no terrain fallback here. A single enabled cone with a ground mode
                    ' other than constant elevation aborts the whole preview.
                    If cone.GroundMode <> BridgeConeDesignGroundMode.ConstantElevation Then
                        Throw New InvalidOperationException("В автономном режиме типового конуса недоступна поверхность ЦМР.")
                    End If
                    ' Unlike the first factory, this check ignores construction type. Any enabled
                    ' free-plan stair in strict terrain mode is rejected, not only monolithic
                    ' ones.
                    If cone.Stairs.Any(Function(stair As BridgeConeStairDesignParameters) stair.Enabled AndAlso
                                           stair.PlacementMode = BridgeConeStairPlacementMode.FreePlan AndAlso
                                           stair.VerticalMode = BridgeConeStairVerticalMode.StrictTerrainSurface) Then
                        Throw New InvalidOperationException("Строгая привязка лестницы к ЦМР недоступна без реальной поверхности.")
                    End If
                    ' Each cone's standard reference is created from its own StandardReference
                    ' value just before the build.
                    results.Add(BridgeConeDesignGeometry.BuildStandard(cone,
                                                                       BridgeConeDesignGeometry.CreateStandardReference(cone.StandardReference),
                                                                       parameters.BoundaryStep,
                                                                       parameters.RadialSegmentCount,
                                                                       parameters.MaxRayLength,
                                                                       parameters.DaylightTolerance,
                                                                       Nothing,
                                                                       Nothing))
                Next
                Return results
            End Function)

        ' The initializer marks the standard workflow and assigns a fresh editor state, which the
        ' setter stores as a clone.
        Return New BridgeConeDesignDialogContext(
            builder,
            standalone:=True) With {
                .IsStandardWorkflow = True,
                .EditorState = New BridgeConeStandardEditorState()}
    End Function
End Class
