' Holds the settings for one bridge deck: the station range, the elevation source, surface
' references, a clip contour and an ordered list of cross-section elements. CreateDefault builds a
' symmetric default deck by calling AddDefaultSide once for each side. AddDefaultSide creates
' every element through CreateElement, so all of them start enabled and with no curb height. The
' owner graph reads Elements side by side in list order, so the order in which elements are added
' matters.
Imports System.Collections.Generic

Public Class BridgeDeckParameters
    Public Property Version As Integer = 1
    Public Property Name As String = "По умолчанию"
    Public Property AlignmentReference As String = String.Empty
    Public Property ElevationSource As BridgeDeckElevationSource = BridgeDeckElevationSource.LongitudinalProfile
    Public Property SurfaceReference As String = String.Empty
    Public Property StartStation As Double = 0.0R
    Public Property EndStation As Double = 100.0R
    Public Property SurfacePatchHandle As Integer = 0
    Public Property SurfacePointStart As Integer = 0
    Public Property SurfacePointCount As Integer = 0
    ''' <summary>
    ''' Both lists start empty rather than Nothing on a new instance, although callers can still
    ''' assign Nothing; the owner graph's validation copy replaces a Nothing ClipContour with an
    ''' empty list.
    ''' </summary>
    Public Property ClipContour As List(Of BridgeDeckPlanPoint) = New List(Of BridgeDeckPlanPoint)()
    Public Property Elements As List(Of BridgeDeckElement) = New List(Of BridgeDeckElement)()

    ''' <summary>
    ''' Left is added before Right, so the result holds 14 elements: indices 0–6 are the left side
    ''' and 7–13 are the right side, each in the same seven-step order.
    ''' </summary>
    Public Shared Function CreateDefault() As BridgeDeckParameters
        Dim result As New BridgeDeckParameters()
        AddDefaultSide(result.Elements, BridgeDeckSide.Left)
        AddDefaultSide(result.Elements, BridgeDeckSide.Right)
        Return result
    End Function

    ''' <summary>
    ''' The carriageway strips slope at -20 permille and the sidewalk at +20. The lane widths add up
    ''' to 1.375 + 1.0 + 3.75 + 3.75 + 2.5 = 12.375 per side before the curb and the 3.0 sidewalk.
    ''' </summary>
    Private Shared Sub AddDefaultSide(elements As List(Of BridgeDeckElement), side As BridgeDeckSide)
        Dim suffix As String = If(side = BridgeDeckSide.Left, "слева", "справа")
        elements.Add(CreateElement(side, BridgeDeckElementKind.Median, "Разделительная полоса " & suffix, 1.375R, -20.0R))
        elements.Add(CreateElement(side, BridgeDeckElementKind.Safety, "Внутренняя полоса безопасности " & suffix, 1.0R, -20.0R))
        elements.Add(CreateElement(side, BridgeDeckElementKind.Lane, "Полоса движения 1 " & suffix, 3.75R, -20.0R))
        elements.Add(CreateElement(side, BridgeDeckElementKind.Lane, "Полоса движения 2 " & suffix, 3.75R, -20.0R))
        elements.Add(CreateElement(side, BridgeDeckElementKind.Safety, "Наружная полоса безопасности " & suffix, 2.5R, -20.0R))
        ' The curb has zero width and zero slope, and only its height is set. The height has to be
        ' assigned after CreateElement returns, because CreateElement always resets CurbHeight to
        ' 0.
        Dim curb As BridgeDeckElement = CreateElement(side, BridgeDeckElementKind.Curb, "Бортовой камень " & suffix, 0.0R, 0.0R)
        curb.CurbHeight = 0.15R
        elements.Add(curb)
        elements.Add(CreateElement(side, BridgeDeckElementKind.Sidewalk, "Тротуар " & suffix, 3.0R, 20.0R))
    End Sub

    Private Shared Function CreateElement(side As BridgeDeckSide, kind As BridgeDeckElementKind, name As String, width As Double, slopePermille As Double) As BridgeDeckElement
        Return New BridgeDeckElement() With {
            .Side = side,
            .Kind = kind,
            .Name = name,
            .Enabled = True,
            .Width = width,
            .SlopePermille = slopePermille,
            .CurbHeight = 0.0R
        }
    End Function
End Class
