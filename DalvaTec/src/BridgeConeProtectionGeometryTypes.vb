''' <summary>
''' Holds the results of protection-layer geometry: a per-layer quantity record, a per-layer
''' geometry that pairs bottom and top point grids with that record, and an overall result that
''' collects the layers together with a finished surface grid and total volumes. The quantity and
''' layer-geometry objects are built only through Friend constructors and expose read-only
''' properties. The overall result is filled in after construction: callers add to its layer list
''' and set its surface and volume properties. A geometric volume may be absent (Nothing);
''' HasGeometricVolume reports this, and a reason string sits alongside it.
''' </summary>
Public NotInheritable Class BridgeConeProtectionLayerQuantity
  Private _LayerId As String
  Private _Material As String
  Private _Ordinal As Int32
  Private _NominalThickness As Double
  Private _BaseArea As Double
  Private _TopArea As Double
  Private _EstimatedVolume As Double
  ''' <summary>
  ''' Nothing means no geometric volume was obtained for this layer; HasGeometricVolume and the
  ''' unavailable reason describe that case.
  ''' </summary>
  Private _GeometricVolume As Double?
  ''' <summary>
  ''' Nullable like the geometric volume; it is stored exactly as the caller passes it, with no link
  ''' to whether the volume itself is present.
  ''' </summary>
  Private _EquivalentThickness As Double?
  Private _GeometricVolumeUnavailableReason As String

  Friend Sub New(layerId As String, material As String, ordinal As Int32, nominalThickness As Double, baseArea As Double, topArea As Double, estimatedVolume As Double, geometricVolume As Double?, equivalentThickness As Double?, geometricVolumeUnavailableReason As String)
    _LayerId = layerId
    _Material = material
    _Ordinal = ordinal
    _NominalThickness = nominalThickness
    _BaseArea = baseArea
    _TopArea = topArea
    _EstimatedVolume = estimatedVolume
    _GeometricVolume = geometricVolume
    _EquivalentThickness = equivalentThickness
    ' A null reason is stored as an empty string, so readers never need a null check. The reason
    ' is kept whether or not a geometric volume was supplied.
    _GeometricVolumeUnavailableReason = If(geometricVolumeUnavailableReason, String.Empty)
  End Sub

  Public ReadOnly Property LayerId As String
    Get
      Return _LayerId
    End Get
  End Property

  Public ReadOnly Property Material As String
    Get
      Return _Material
    End Get
  End Property

  Public ReadOnly Property Ordinal As Int32
    Get
      Return _Ordinal
    End Get
  End Property

  Public ReadOnly Property NominalThickness As Double
    Get
      Return _NominalThickness
    End Get
  End Property

  Public ReadOnly Property BaseArea As Double
    Get
      Return _BaseArea
    End Get
  End Property

  Public ReadOnly Property TopArea As Double
    Get
      Return _TopArea
    End Get
  End Property

  Public ReadOnly Property EstimatedVolume As Double
    Get
      Return _EstimatedVolume
    End Get
  End Property

  Public ReadOnly Property GeometricVolume As Double?
    Get
      Return _GeometricVolume
    End Get
  End Property

  Public ReadOnly Property EquivalentThickness As Double?
    Get
      Return _EquivalentThickness
    End Get
  End Property

  Public ReadOnly Property HasGeometricVolume As Boolean
    Get
      ' Computed from the nullable value on each read rather than stored, so it cannot disagree
      ' with GeometricVolume.
      Return GeometricVolume.HasValue
    End Get
  End Property

  Public ReadOnly Property GeometricVolumeUnavailableReason As String
    Get
      Return _GeometricVolumeUnavailableReason
    End Get
  End Property
End Class

Public NotInheritable Class BridgeConeProtectionLayerGeometry
  ''' <summary>
  ''' The grids are kept as the references passed in, so later changes the caller makes to those
  ''' lists show through these properties.
  ''' </summary>
  Private _BottomGrid As List(Of List(Of BridgeConeDesignPoint))
  Private _TopGrid As List(Of List(Of BridgeConeDesignPoint))
  Private _Quantity As BridgeConeProtectionLayerQuantity

  Friend Sub New(bottomGrid As List(Of List(Of BridgeConeDesignPoint)), topGrid As List(Of List(Of BridgeConeDesignPoint)), quantity As BridgeConeProtectionLayerQuantity)
    _BottomGrid = bottomGrid
    _TopGrid = topGrid
    _Quantity = quantity
  End Sub

  Public ReadOnly Property BottomGrid As List(Of List(Of BridgeConeDesignPoint))
    Get
      Return _BottomGrid
    End Get
  End Property

  Public ReadOnly Property TopGrid As List(Of List(Of BridgeConeDesignPoint))
    Get
      Return _TopGrid
    End Get
  End Property

  Public ReadOnly Property Quantity As BridgeConeProtectionLayerQuantity
    Get
      Return _Quantity
    End Get
  End Property
End Class

Public NotInheritable Class BridgeConeProtectionGeometryResult
  Private _LayerGeometries As List(Of BridgeConeProtectionLayerGeometry)

  Friend Sub New()
    ' The list is created once here; the property below exposes the same instance, and callers
    ' fill it by adding layers.
    _LayerGeometries = New List(Of BridgeConeProtectionLayerGeometry)()
    FinishedSurfaceGrid = New List(Of List(Of BridgeConeDesignPoint))()
    ' The total starts at 0 rather than Nothing, so a new result reports HasGeometricVolume as
    ' True until a caller sets it to Nothing.
    GeometricVolume = 0R
    GeometricVolumeUnavailableReason = String.Empty
  End Sub

  ''' <summary>
  ''' The property is read-only, but the list it returns is mutable; this is how layers are added.
  ''' </summary>
  Public ReadOnly Property LayerGeometries As List(Of BridgeConeProtectionLayerGeometry)
    Get
      Return _LayerGeometries
    End Get
  End Property

  Public Property FinishedSurfaceGrid As List(Of List(Of BridgeConeDesignPoint))
  Public Property EstimatedVolume As Double
  Public Property GeometricVolume As Double?

  Public ReadOnly Property HasGeometricVolume As Boolean
    Get
      Return GeometricVolume.HasValue
    End Get
  End Property

  ''' <summary>
  ''' Starts as an empty string from the constructor; nothing here ties it to the value of
  ''' GeometricVolume.
  ''' </summary>
  Public Property GeometricVolumeUnavailableReason As String
End Class
