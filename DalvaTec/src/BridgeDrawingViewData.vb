' Holds the data gathered for a bridge drawing view: caption text, bounding boxes, scale,
' placement, entity lists, paired model and paper coordinates, and warnings. It has no logic of
' its own, so other code fills it and reads it back. Its list properties are created with the
' object and cannot be swapped for other lists; they can only be filled.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Dwg.Tables

NotInheritable Class BridgeDrawingViewData

    Friend Property Caption As String

    Friend Property Subtitle As String

    Friend Property Bounds As Topomatic.Cad.Foundation.BoundingBox2D

    Friend Property DimensionBounds As Topomatic.Cad.Foundation.BoundingBox2D

    Friend Property OriginalBounds As Topomatic.Cad.Foundation.BoundingBox2D

    ''' <summary>
    ''' Starts at zero until it is assigned.
    ''' </summary>
    Friend Property ScaleDenominator As Double

    ''' <summary>
    ''' Array properties start as Nothing until assigned, unlike the list properties, which always
    ''' exist.
    ''' </summary>
    Friend Property Placement As Double()

    Friend ReadOnly Property Entities As New List(Of DwgEntity)

    Friend ReadOnly Property DimensionEntities As New List(Of DwgEntity)

    Friend ReadOnly Property SupportStations As New List(Of Double)

    Friend ReadOnly Property SupportModelX As New List(Of Double)

    Friend ReadOnly Property SupportModelY As New List(Of Double)

    Friend ReadOnly Property SupportPaperX As New List(Of Double)

    Friend ReadOnly Property SupportPaperY As New List(Of Double)

    Friend ReadOnly Property FeatureModelX As New List(Of Double)

    Friend ReadOnly Property FeaturePaperX As New List(Of Double)

    Friend Property HasElevationAnchors As Boolean

    Friend Property LowElevationAnchor As Double()

    Friend Property HighElevationAnchor As Double()

    Friend Property LowElevationPaperPoint As Double()

    Friend Property HighElevationPaperPoint As Double()

    Friend ReadOnly Property ElevationAnchors As New List(Of Double())

    Friend ReadOnly Property ElevationPaperPoints As New List(Of Double())

    ''' <summary>
    ''' Defaults to True, as does the vertical flag, so both dimensions are on unless code clears
    ''' them.
    ''' </summary>
    Friend Property AddHorizontalDimension As Boolean = True

    Friend Property AddVerticalDimension As Boolean = True

    Friend Property IsPlan As Boolean

    Friend Property WidthModelPoints As Double()

    Friend Property WidthPaperPoints As Double()

    ''' <summary>
    ''' Starts empty; text is added to it.
    ''' </summary>
    Friend ReadOnly Property Warnings As New List(Of String)

End Class
