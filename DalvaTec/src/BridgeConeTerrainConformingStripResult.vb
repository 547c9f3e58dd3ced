''' <summary>
''' Holds the output of a terrain-conforming strip: a result wraps a list of cells with a plan area
''' and a volume, and each cell holds a top triangle, a bottom triangle, face triangles and its own
''' volume. Both classes only store what their constructors receive and hand it back unchanged.
''' </summary>
Public NotInheritable Class BridgeConeTerrainConformingStripResult
    Public ReadOnly Property Cells As List(Of BridgeConeTerrainConformingCell)
        Get
            Return _Cells
        End Get
    End Property
    Public ReadOnly Property PlanArea As Double
        Get
            Return _PlanArea
        End Get
    End Property
    Public ReadOnly Property Volume As Double
        Get
            Return _Volume
        End Get
    End Property

    Private _Cells As List(Of BridgeConeTerrainConformingCell)
    Private _PlanArea As Double
    Private _Volume As Double
    ''' <summary>
    ''' Friend, so only code in this assembly can build a result; the list is stored by reference,
    ''' so later changes to it show through Cells.
    ''' </summary>
    Friend Sub New(cells As List(Of BridgeConeTerrainConformingCell), planArea As Double, volume As Double)
        _Cells = cells
        _PlanArea = planArea
        _Volume = volume
    End Sub
End Class

''' <summary>
''' Each triangle here is a plain List of points, so nothing in this class enforces that it holds
''' exactly three.
''' </summary>
Public NotInheritable Class BridgeConeTerrainConformingCell
    Public ReadOnly Property TopTriangle As List(Of BridgeConeDesignPoint)
        Get
            Return _TopTriangle
        End Get
    End Property
    Public ReadOnly Property BottomTriangle As List(Of BridgeConeDesignPoint)
        Get
            Return _BottomTriangle
        End Get
    End Property
    Public ReadOnly Property FaceTriangles As List(Of List(Of BridgeConeDesignPoint))
        Get
            Return _FaceTriangles
        End Get
    End Property
    Public ReadOnly Property Volume As Double
        Get
            Return _Volume
        End Get
    End Property

    Private _TopTriangle As List(Of BridgeConeDesignPoint)
    Private _BottomTriangle As List(Of BridgeConeDesignPoint)
    Private _FaceTriangles As List(Of List(Of BridgeConeDesignPoint))
    Private _Volume As Double
    ''' <summary>
    ''' Like the result constructor, this stores all four arguments as given, with no copy or check.
    ''' </summary>
    Friend Sub New(topTriangle As List(Of BridgeConeDesignPoint), bottomTriangle As List(Of BridgeConeDesignPoint), faces As List(Of List(Of BridgeConeDesignPoint)), volume As Double)
        _TopTriangle = topTriangle
        _BottomTriangle = bottomTriangle
        _FaceTriangles = faces
        _Volume = volume
    End Sub
End Class
