Imports System.IO
Imports Newtonsoft.Json
Imports Topomatic.Dwg.Entities

''' <summary>
''' Bridge-level parameters, stored as the KeyParameter of the bridge axis record (axisBridge),
''' and the operations that collect the tagged records of a bridge from its drawing.
''' </summary>
<Serializable()>
Public Class Bridges

    ''' <summary>How beams are laid: at a fixed length, or floating between the supports.</summary>
    Public Enum typePlacementBeam
        fixedBeamLenght = 0
        float = 1
    End Enum

    Public Property NameBridge As String = String.Empty
    Public Property AlignmentName As String = String.Empty
    Public Property EarthSurfaceName As String = String.Empty
    ''' <summary>Offset of the structure axis from the alignment, metres (left negative).</summary>
    Public Property TransverseOffset As Double
    ''' <summary>Shift of the bridge along the alignment from startPlacementPosition, metres.</summary>
    Public Property HorizontalOffset As Double
    ''' <summary>Station where placement starts, metres.</summary>
    Public Property startPlacementPosition As Double
    ''' <summary>Number of spans; the supports run from 1 to ProletCount + 1.</summary>
    Public Property ProletCount As Integer
    Public Property LeftStructureWidth As Double
    Public Property RightStructureWidth As Double
    ''' <summary>Nothing when the structure parameters never said which surface beams follow.</summary>
    Public Property UseStructureParametersSurface As Boolean?
    Public Property TypeBridge As typePlacementBeam = typePlacementBeam.fixedBeamLenght
    ''' <summary>
    ''' Conditional beam rows of the bridge: row number → {alignment offset, surface offset}.
    ''' </summary>
    Public Property ConditionalRows As New Dictionary(Of Integer, Double())()

    ''' <summary>
    ''' Every tagged record of the bridge whose axis is given, grouped by role: the records in the
    ''' axis's drawing that carry the same structure id. Nothing when the axis has no record.
    ''' </summary>
    Public Function getBridgeObjects(axisEntity As DwgEntity) As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))
        If axisEntity Is Nothing Then Return Nothing
        Dim axis As StructureElement = ReadRecord(axisEntity)
        If axis Is Nothing OrElse String.IsNullOrWhiteSpace(axis.IdStructure) Then Return Nothing
        Dim drawing As Topomatic.Dwg.Drawing = DrawingOf(axisEntity)
        If drawing Is Nothing OrElse drawing.ActiveSpace Is Nothing Then Return Nothing

        Dim bridgeId As String = axis.IdStructure.Trim()
        Dim result As New Dictionary(Of StructureElement.typeObject, List(Of StructureElement))()
        For Each entity As DwgEntity In drawing.ActiveSpace.Entities.ToList()
            Dim data As StructureElement = If(ReferenceEquals(entity, axisEntity), axis, ReadRecord(entity))
            If data Is Nothing OrElse data.IdStructure Is Nothing OrElse
               Not String.Equals(data.IdStructure.Trim(), bridgeId, StringComparison.Ordinal) Then Continue For
            Dim items As List(Of StructureElement) = Nothing
            If Not result.TryGetValue(data.Name, items) Then
                items = New List(Of StructureElement)()
                result.Add(data.Name, items)
            End If
            items.Add(data)
        Next
        Return result
    End Function

    ''' <summary>The beam axes of the bridge: span number → row number → record.</summary>
    Public Function getBeams(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement))
        Dim result As New SortedDictionary(Of Integer, SortedDictionary(Of Integer, StructureElement))()
        Dim items As List(Of StructureElement) = Nothing
        If objects IsNot Nothing AndAlso objects.TryGetValue(StructureElement.typeObject.axisBeam, items) AndAlso items IsNot Nothing Then
            For Each item In items
                Dim beam As BeamI = If(item Is Nothing, Nothing, item.getBeamI())
                If beam Is Nothing Then Continue For
                If Not result.ContainsKey(beam.numberProlet) Then result.Add(beam.numberProlet, New SortedDictionary(Of Integer, StructureElement)())
                ' A repeated span and row keeps the first record.
                If Not result(beam.numberProlet).ContainsKey(beam.numberRow) Then result(beam.numberProlet).Add(beam.numberRow, item)
            Next
        End If
        Return result.ToDictionary(Function(pair) pair.Key, Function(pair) New Dictionary(Of Integer, StructureElement)(pair.Value))
    End Function

    ''' <summary>
    ''' The support axes of the bridge by support number. A non-empty filter keeps only the axes
    ''' whose class (ClassObject) has that name. Each list holds at least two entries: item 0 is
    ''' the support's axis record and item 1 the record carrying its Pillar parameters, which the
    ''' rebuild and rotation services read and write back; a support with one record has it in both.
    ''' </summary>
    Public Function getPillars(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                               filter As String) As Dictionary(Of Integer, List(Of StructureElement))
        Dim result As New SortedDictionary(Of Integer, List(Of StructureElement))()
        Dim items As List(Of StructureElement) = Nothing
        If objects IsNot Nothing AndAlso objects.TryGetValue(StructureElement.typeObject.axisPillar, items) AndAlso items IsNot Nothing Then
            For Each item In items
                If item Is Nothing Then Continue For
                If Not String.IsNullOrWhiteSpace(filter) AndAlso
                   Not String.Equals(item.ClassObject.ToString(), filter.Trim(), StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim number As Integer = Pillar.AxisNumber(item)
                If number <= 0 Then Continue For
                If Not result.ContainsKey(number) Then result.Add(number, New List(Of StructureElement)())
                result(number).Add(item)
            Next
        End If
        For Each list In result.Values
            If list.Count = 1 Then list.Add(list(0))
        Next
        Return New Dictionary(Of Integer, List(Of StructureElement))(result)
    End Function

    ''' <summary>The conditional rows in row order (a copy).</summary>
    Public Function getConditionalRows() As Dictionary(Of Integer, Double())
        Dim result As New Dictionary(Of Integer, Double())()
        If ConditionalRows Is Nothing Then Return result
        For Each pair In ConditionalRows.OrderBy(Function(item) item.Key)
            result.Add(pair.Key, If(pair.Value Is Nothing, Nothing, DirectCast(pair.Value.Clone(), Double())))
        Next
        Return result
    End Function

    ''' <summary>The placement trajectories of the bridge by row number.</summary>
    Public Function getTrajectoryPlacementBeams(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) As Dictionary(Of Integer, StructureElement)
        Dim result As New Dictionary(Of Integer, StructureElement)()
        Dim items As List(Of StructureElement) = Nothing
        If objects Is Nothing OrElse Not objects.TryGetValue(StructureElement.typeObject.axisTrajectoryPlacementBeams, items) OrElse items Is Nothing Then Return result
        For Each item In items
            Dim data As TrajectoryPlacementBeams = If(item Is Nothing, Nothing, item.getAxisPlacementBeams())
            If data Is Nothing Then Continue For
            If result.ContainsKey(data.NumberRows) Then
                Throw New InvalidDataException("Найдено несколько траекторий ряда №" & data.NumberRows.ToString() & ".")
            End If
            result.Add(data.NumberRows, item)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds the monolith sections between the beams. With rebuild the sections named by the
    ''' existing monolith records are kept, otherwise every gap is filled. fullMonolith makes the
    ''' sections follow the beam ends; a positive thickness replaces the automatic one.
    ''' </summary>
    Public Function CreateMonolithingBeams(drawing As Topomatic.Dwg.Drawing,
                                           beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
                                           bridgeId As String,
                                           objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                           rebuild As Boolean,
                                           templateXml As String,
                                           fullMonolith As Boolean,
                                           thickness As Double) As Boolean
        If drawing Is Nothing OrElse beams Is Nothing OrElse beams.Count = 0 OrElse String.IsNullOrWhiteSpace(bridgeId) Then Return False
        Dim parameters As BridgeMonolithParameters =
            If(rebuild, BridgeMonolithGeometry.CreateFromLegacy(beams, objects), BridgeMonolithGeometry.CreateDefault(beams))
        For Each interval In parameters.Intervals
            interval.Type1FollowBeamEnds = fullMonolith
            If thickness > 0 Then
                interval.Type1AutomaticThickness = False
                interval.Type1Thickness = thickness
            End If
        Next
        BridgeMonolithBuilder.Build(drawing, bridgeId, beams, objects, parameters, templateXml)
        Return True
    End Function

    ''' <summary>{alignment offset, surface offset} of the row a beam lies in.</summary>
    Public Shared Function GetRebuildRowOffsets(beam As BeamI) As Double()
        If beam Is Nothing Then Return Nothing
        Return New Double() {beam.offsetAlignment, beam.offsetSurface}
    End Function

    ''' <summary>Throws when a placement value of the bridge is not a finite number.</summary>
    Public Shared Sub EnsureFinitePlacementValues(bridge As Bridges)
        If bridge Is Nothing Then Throw New ArgumentNullException(NameOf(bridge))
        For Each value In {bridge.TransverseOffset, bridge.HorizontalOffset, bridge.startPlacementPosition,
                           bridge.LeftStructureWidth, bridge.RightStructureWidth}
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
                Throw New InvalidDataException("Параметры размещения сооружения содержат недопустимое значение.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes the records of the given roles from the drawing and from the objects map.
    ''' </summary>
    Friend Shared Sub RemoveElements(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                     ParamArray roles As StructureElement.typeObject())
        If objects Is Nothing Then Return
        For Each role In roles
            Dim items As List(Of StructureElement) = Nothing
            If Not objects.TryGetValue(role, items) Then Continue For
            If items IsNot Nothing Then
                For Each item In items
                    If item Is Nothing OrElse item.DWGEntity Is Nothing Then Continue For
                    Dim drawing As Topomatic.Dwg.Drawing = DrawingOf(item.DWGEntity)
                    If drawing IsNot Nothing AndAlso drawing.ActiveSpace.Entities.Contains(item.DWGEntity) Then
                        drawing.ActiveSpace.Entities.Remove(item.DWGEntity)
                    End If
                Next
            End If
            objects.Remove(role)
        Next
    End Sub

    ''' <summary>The record of an entity (typed table first, then the legacy one), or Nothing.</summary>
    Friend Shared Function ReadRecord(entity As DwgEntity) As StructureElement
        If entity Is Nothing OrElse Not entity.HasExtensionDictionary Then Return Nothing
        For Each table In {StructureElement.tableXRecords.PROJECT_STRUCTURES, StructureElement.tableXRecords.PROJECT_BRIDGE}
            Dim data As New StructureElement()
            If FuncXRecords.getXRecords(entity, data, table) Then
                data.DWGEntity = entity
                data.IdObject = CStr(entity.ObjectID)
                Return data
            End If
        Next
        Return Nothing
    End Function

    Private Shared Function DrawingOf(entity As DwgEntity) As Topomatic.Dwg.Drawing
        Return entity.Drawing
    End Function
End Class
