' Holds the finished geometry of a plan preview: title, info and plot rectangles, a content top
' value and positioned legend entries. Every value is set once in the constructor and exposed
' read-only, so a built layout cannot change.
Imports System.Drawing
Imports System.Collections.Generic

Friend NotInheritable Class BridgeConePlanPreviewLayout
    Private ReadOnly legendEntriesValue As IReadOnlyList(Of BridgeConePlanPreviewLegendEntry)

    Friend Sub New(
            ByVal newTitleBounds As RectangleF,
            ByVal entries As IEnumerable(Of BridgeConePlanPreviewLegendEntry),
            ByVal newInfoBounds As RectangleF,
            ByVal newPlotBounds As RectangleF,
            ByVal newContentTop As Single)
        Me.TitleBounds = newTitleBounds
        ' Copying into a new List detaches the legend from the caller's sequence before wrapping
        ' it read-only; a null sequence makes the List constructor throw ArgumentNullException.
        Me.legendEntriesValue = New List(Of BridgeConePlanPreviewLegendEntry)(entries).AsReadOnly()
        Me.InfoBounds = newInfoBounds
        Me.PlotBounds = newPlotBounds
        Me.ContentTop = newContentTop
    End Sub

    Friend ReadOnly Property TitleBounds As RectangleF
    Friend ReadOnly Property LegendEntries As IReadOnlyList(Of BridgeConePlanPreviewLegendEntry)
        Get

            Return Me.legendEntriesValue
        End Get
    End Property
    Friend ReadOnly Property InfoBounds As RectangleF
    Friend ReadOnly Property PlotBounds As RectangleF
    Friend ReadOnly Property ContentTop As Single
End Class

''' <summary>
''' Pairs one legend label with the rectangle it occupies; both values are fixed at construction.
''' </summary>
Friend NotInheritable Class BridgeConePlanPreviewLegendEntry

    Friend Sub New(ByVal entryText As String, ByVal entryBounds As RectangleF)
        Me.Text = entryText
        Me.Bounds = entryBounds
    End Sub

    Friend ReadOnly Property Text As String
    Friend ReadOnly Property Bounds As RectangleF
End Class
