Imports Newtonsoft.Json
Imports Topomatic.Cad.Foundation

''' <summary>
''' Rack (column) of a support, stored as the KeyParameter of the axisRack record. Number is the
''' rack's place along the cap, NumberSubPillars the sub-support it belongs to.
''' </summary>
<Serializable()>
Public Class RackPillar
    Inherits PillarElement

    Public Enum TypeRack
        None = 0
        Circle = 1
        Square = 2
        Octagonal = 3
        Trapezoidal = 4
        Custom = 5
    End Enum

    Public Property RackType As TypeRack = TypeRack.Circle
    Public Property NumberSubPillars As Integer
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property CustomGeometry As BridgeCustomRackDefinition
    Public Property Diameter As Double
    Public Property WidthTop As Double
    Public Property WidthBottom As Double
    Public Property Height As Double
    ''' <summary>The height is kept as given instead of reaching down to the grillage.</summary>
    Public Property FixedHeight As Boolean
    ''' <summary>Embedment of the rack top in the cap, metres.</summary>
    Public Property TopSeal As Double
    ''' <summary>Rotation of the section in plan, radians.</summary>
    Public Property Rotation As Double
    ''' <summary>Shift of the rack from its laid-out place along the placement direction, metres.</summary>
    Public Property OffsetAxisX As Double
    ''' <summary>Plan centre found by the last layout (with OffsetAxisX), run time only.</summary>
    <JsonIgnore()>
    Public Property LayoutRawCenter As Vector2D?
    ''' <summary>Unit direction the racks are laid out in, run time only.</summary>
    <JsonIgnore()>
    Public Property LayoutPlacementDirection As Vector2D?

    ''' <summary>
    ''' The racks of a sub-support (0: every sub-support) ordered by number; Nothing when there are
    ''' none. An unreadable record gives a Nothing entry.
    ''' </summary>
    Public Shared Function getRackPillarToArray(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                                numberPillar As Integer, numberSubPillar As Integer) As RackPillar()
        Return ReadAll(Of RackPillar)(FindElements(objects, numberPillar, numberSubPillar, {"NumberSubPillars", "NumberSubPillar"},
                                                   StructureElement.typeObject.axisRack))
    End Function

    ''' <summary>
    ''' Lays the racks out along the rigel axis (or the nozzle axis when there is no rigel): evenly
    ''' between the face clearances OffsetLeftRack and OffsetRightRack, one rack in the middle,
    ''' each shifted by its OffsetAxisX. Sets LayoutRawCenter and LayoutPlacementDirection; with
    ''' updatePoints also the rack's centre and axis points, its height reaching down to the top of
    ''' the grillage unless FixedHeight. Returns the racks that fit between the faces.
    ''' </summary>
    Public Shared Function CalculateLayoutRacks(nozzle As NozzlePillar, rigel As RigelPillar, grillage As GrillagePillar,
                                                racks As RackPillar(), updatePoints As Boolean) As List(Of RackPillar)
        Dim placed As New List(Of RackPillar)()
        If racks Is Nothing OrElse racks.Length = 0 Then Return placed
        Dim cap As PillarElement = If(CType(rigel, PillarElement), nozzle)
        If cap Is Nothing OrElse cap._elementBridgePoint Is Nothing Then Return placed
        Dim leftFace As Double = If(rigel IsNot Nothing, rigel.OffsetLeftRack, nozzle.OffsetLeftRack)
        Dim rightFace As Double = If(rigel IsNot Nothing, rigel.OffsetRightRack, nozzle.OffsetRightRack)

        Dim start As Vector3D = cap._elementBridgePoint.StartAxisPoint
        Dim [end] As Vector3D = cap._elementBridgePoint.EndAxisPoint
        Dim dx As Double = [end].X - start.X, dy As Double = [end].Y - start.Y
        Dim length As Double = Math.Sqrt(dx * dx + dy * dy)
        If Double.IsNaN(length) OrElse length <= 0 Then Return placed
        Dim ux As Double = dx / length, uy As Double = dy / length

        Dim ordered = racks.Where(Function(rack) rack IsNot Nothing).ToList()
        Dim count As Integer = ordered.Count
        Dim firstHalf As Double = HalfSize(ordered(0))
        Dim lastHalf As Double = HalfSize(ordered(count - 1))
        Dim from As Double = leftFace + firstHalf
        Dim [to] As Double = length - rightFace - lastHalf
        If [to] < from Then Return placed

        Dim grillageTop As Double? = TopOf(grillage)
        For index As Integer = 0 To count - 1
            Dim rack As RackPillar = ordered(index)
            Dim station As Double = If(count = 1, (from + [to]) / 2, from + index * ([to] - from) / (count - 1))
            Dim x As Double = start.X + ux * (station + rack.OffsetAxisX)
            Dim y As Double = start.Y + uy * (station + rack.OffsetAxisX)
            rack.LayoutRawCenter = New Vector2D(x, y)
            rack.LayoutPlacementDirection = New Vector2D(ux, uy)
            If updatePoints Then
                Dim ratio As Double = Math.Min(1.0, Math.Max(0.0, (station + rack.OffsetAxisX) / length))
                Dim top As Double = start.Z + ([end].Z - start.Z) * ratio
                If Not rack.FixedHeight AndAlso grillageTop.HasValue AndAlso top - grillageTop.Value > 0 Then
                    rack.Height = top - grillageTop.Value
                End If
                If rack._elementBridgePoint Is Nothing Then rack._elementBridgePoint = New PointsCollections()
                rack._elementBridgePoint.CenterTopPoint = New Vector3D(x, y, top)
                rack._elementBridgePoint.CenterBottomPoint = New Vector3D(x, y, top - rack.Height)
                rack._elementBridgePoint.StartAxisPoint = New Vector3D(x, y, top)
                rack._elementBridgePoint.EndAxisPoint = New Vector3D(x, y, top - rack.Height)
                rack.NumberPillar = cap.NumberPillar
            End If
            placed.Add(rack)
        Next
        Return placed
    End Function

    ''' <summary>Half the size of the rack section along the cap.</summary>
    Private Shared Function HalfSize(rack As RackPillar) As Double
        Select Case rack.RackType
            Case TypeRack.Trapezoidal : Return Math.Max(rack.WidthTop, rack.WidthBottom) / 2
            Case TypeRack.Custom, TypeRack.None : Return 0
            Case Else : Return Math.Max(0, rack.Diameter) / 2
        End Select
    End Function

    ''' <summary>Highest point of the grillage outline, when it has one.</summary>
    Private Shared Function TopOf(grillage As GrillagePillar) As Double?
        If grillage Is Nothing OrElse grillage._elementBridgePoint Is Nothing OrElse
           grillage._elementBridgePoint.ListPointModel Is Nothing OrElse grillage._elementBridgePoint.ListPointModel.Count = 0 Then Return Nothing
        Return grillage._elementBridgePoint.ListPointModel.Values.Where(Function(point) point IsNot Nothing).
            Select(Function(point) CType(point.Z, Double?)).DefaultIfEmpty(Nothing).Max()
    End Function
End Class
