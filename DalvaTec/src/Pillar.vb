Imports Newtonsoft.Json
Imports Topomatic.Dwg.Entities

''' <summary>
''' Support (pier) parameters, stored as the KeyParameter of the support axis record (axisPillar),
''' and the queries over the objects map of a bridge that find a support's records.
''' </summary>
<Serializable()>
Public Class Pillar
    Inherits PillarElement

    ''' <summary>Side of a pier element.</summary>
    Public Enum SidePillarElement
        None = 0
        Left = 1
        Right = 2
    End Enum

    ''' <summary>Gap to the beams before the support, metres.</summary>
    Public Property Clearence As Double
    ''' <summary>Gap to the beams after the support, metres.</summary>
    Public Property RightClearence As Double
    ''' <summary>Smallest gap allowed, metres.</summary>
    Public Property MinClearence As Double
    ''' <summary>The support whose axis fixes the position of the bridge.</summary>
    Public Property Defining As Boolean
    Public Property PresenceRacks As Boolean
    Public Property PresencGrillage As Boolean
    Public Property PresencPreparation As Boolean
    Public Property PileInRack As Boolean
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property PileLayout As PileLayoutDefinition
    Public Property CountSubPillars As Integer = 1
    Public Property SupportInstances As New List(Of SupportInstanceDefinition)()

    ''' <summary>
    ''' The options of sub-support n, with unset ones taken from this support. A sub-support
    ''' without its own entry gets the support's values.
    ''' </summary>
    Public Function ResolveSupportInstance(number As Integer) As SupportInstanceDefinition
        Dim wanted As Integer = Math.Max(1, number)
        Dim stored As SupportInstanceDefinition = Nothing
        If SupportInstances IsNot Nothing Then
            stored = SupportInstances.FirstOrDefault(Function(item) item IsNot Nothing AndAlso item.Number = wanted)
        End If
        If stored Is Nothing Then stored = New SupportInstanceDefinition With {.Number = wanted}
        Return stored.Resolve(Me)
    End Function

    ''' <summary>Stores the options of one sub-support, replacing an entry of the same number.</summary>
    Public Sub SetSupportInstance(instance As SupportInstanceDefinition)
        If instance Is Nothing Then Throw New ArgumentNullException(NameOf(instance))
        If SupportInstances Is Nothing Then SupportInstances = New List(Of SupportInstanceDefinition)()
        Dim number As Integer = Math.Max(1, instance.Number)
        SupportInstances.RemoveAll(Function(item) item Is Nothing OrElse item.Number = number)
        instance.Number = number
        SupportInstances.Add(instance)
        SupportInstances.Sort(Function(left, right) left.Number.CompareTo(right.Number))
    End Sub

    ''' <summary>Support number of an axis record: Number, else NumberPillar.</summary>
    Friend Shared Function AxisNumber(data As StructureElement) As Integer
        If data Is Nothing Then Return 0
        Return ReadFirstInteger(data.KeyParameter, New String() {"Number", "NumberPillar"})
    End Function

    ''' <summary>
    ''' The axis record of the support with the given number, or Nothing. With definingOnly only
    ''' the defining support's axis is returned.
    ''' </summary>
    Public Shared Function getAxisPillar(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                         number As Integer, Optional definingOnly As Boolean = False) As StructureElement
        Dim items As List(Of StructureElement) = Nothing
        If objects Is Nothing OrElse Not objects.TryGetValue(StructureElement.typeObject.axisPillar, items) OrElse items Is Nothing Then Return Nothing
        For Each item In items
            If item Is Nothing OrElse AxisNumber(item) <> number Then Continue For
            If definingOnly Then
                Dim data As Pillar = item.getPillar()
                If data Is Nothing OrElse Not data.Defining Then Continue For
            End If
            Return item
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The axis record of the defining support. When several are marked, the lowest number wins;
    ''' when none is, Nothing.
    ''' </summary>
    Public Shared Function GetDefiningAxis(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As StructureElement
        Dim items As List(Of StructureElement) = Nothing
        If objects Is Nothing OrElse Not objects.TryGetValue(StructureElement.typeObject.axisPillar, items) OrElse items Is Nothing Then Return Nothing
        Return items.Where(Function(item) item IsNot Nothing).
            Where(Function(item)
                      Dim data As Pillar = item.getPillar()
                      Return data IsNot Nothing AndAlso data.Defining
                  End Function).
            OrderBy(Function(item) AxisNumber(item)).
            FirstOrDefault()
    End Function

    ''' <summary>
    ''' The beams that rest on the support: item 0 holds the beams of span number - 1 (ending on
    ''' it), item 1 those of span number (starting on it), each keyed by row. Either may be empty.
    ''' </summary>
    Public Shared Function getBeamsPillarByNumber(number As Integer,
                                                  objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As List(Of Dictionary(Of Integer, StructureElement))
        Dim before As New Dictionary(Of Integer, StructureElement)()
        Dim after As New Dictionary(Of Integer, StructureElement)()
        Dim items As List(Of StructureElement) = Nothing
        If objects IsNot Nothing AndAlso objects.TryGetValue(StructureElement.typeObject.axisBeam, items) AndAlso items IsNot Nothing Then
            For Each item In items
                Dim beam As BeamI = If(item Is Nothing, Nothing, item.getBeamI())
                If beam Is Nothing Then Continue For
                If beam.numberProlet = number - 1 AndAlso Not before.ContainsKey(beam.numberRow) Then
                    before.Add(beam.numberRow, item)
                ElseIf beam.numberProlet = number AndAlso Not after.ContainsKey(beam.numberRow) Then
                    after.Add(beam.numberRow, item)
                End If
            Next
        End If
        Return New List(Of Dictionary(Of Integer, StructureElement)) From {before, after}
    End Function

    ''' <summary>
    ''' Removes the support axes of the bridge from its drawing and from the objects map, so that
    ''' placement draws them again.
    ''' </summary>
    Public Shared Sub removeAxisPillarFromBridge(bridge As Bridges,
                                                 objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)))
        Bridges.RemoveElements(objects, StructureElement.typeObject.axisPillar)
    End Sub

    ''' <summary>
    ''' Of the outlines of one body (for example its top and bottom ring), the one seen first from
    ''' the view: the lowest for a view from below, otherwise the highest.
    ''' </summary>
    Public Shared Function selectPointForDraw(bodies As List(Of Dictionary(Of String, ProjectionPoint)),
                                              view As ProjectionPoint.projectView) As Dictionary(Of String, ProjectionPoint)
        If bodies Is Nothing Then Return Nothing
        Dim candidates = bodies.Where(Function(body) body IsNot Nothing AndAlso body.Count > 0).ToList()
        If candidates.Count = 0 Then Return Nothing
        Dim fromBelow As Boolean = String.Equals(view.ToString(), "Bottom", StringComparison.OrdinalIgnoreCase)
        Dim level = Function(body As Dictionary(Of String, ProjectionPoint)) As Double
                        Dim points = body.Values.Where(Function(point) point IsNot Nothing).ToList()
                        If points.Count = 0 Then Return Double.NaN
                        Return points.Average(Function(point) point.originPoint.Z)
                    End Function
        Dim ordered = candidates.Where(Function(body) Not Double.IsNaN(level(body))).
            OrderBy(Function(body) If(fromBelow, level(body), -level(body))).ToList()
        Return If(ordered.Count = 0, candidates(0), ordered(0))
    End Function
End Class
