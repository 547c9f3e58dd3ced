Imports Topomatic.Dwg.Entities

''' <summary>
''' The tagged entities of one bridge: every entity whose structure record carries the bridge's
''' id, and the bridge parameters read from its main axis (Nothing while the axis is missing).
''' </summary>
Public NotInheritable Class BridgeTaggedEntityRecord

    Public Sub New(idStructure As String)
        Me.IdStructure = If(idStructure, String.Empty)
    End Sub

    Public ReadOnly Property IdStructure As String
    Public Property Bridge As Bridges
    ''' <summary>The main axis entity of the bridge (axisBridge), when found.</summary>
    Public Property AxisEntity As DwgEntity
    Public ReadOnly Property Entities As New List(Of DwgEntity)()

End Class

''' <summary>
''' Reads structure records from entities without throwing and groups tagged entities by bridge.
''' </summary>
Public NotInheritable Class BridgeTaggedEntityIndex

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The non-throwing counterpart of SupportDrawingSourceAdapter.ReadTaggedRecordStrict: the
    ''' typed table PROJECT_STRUCTURES first, then the legacy PROJECT_BRIDGE. False for Nothing, for
    ''' an entity without a record and for a malformed record.
    ''' </summary>
    Public Shared Function TryReadStructureData(entity As DwgEntity, ByRef data As StructureElement) As Boolean
        data = Nothing
        If entity Is Nothing Then Return False
        Dim result As StructureElement = Nothing
        Try
            If FuncXRecords.getXRecords(entity, result, StructureElement.tableXRecords.PROJECT_STRUCTURES) OrElse
               FuncXRecords.getXRecords(entity, result, StructureElement.tableXRecords.PROJECT_BRIDGE) Then
                data = result
            End If
        Catch
            data = Nothing
        End Try
        Return data IsNot Nothing
    End Function

    ''' <summary>
    ''' Group key → record of every tagged entity. The bridge parameters come from the entity tagged
    ''' axisBridge; entities without an id are skipped.
    ''' </summary>
    Public Shared Function Build(entities As IEnumerable(Of DwgEntity)) As Dictionary(Of String, BridgeTaggedEntityRecord)
        Dim result As New Dictionary(Of String, BridgeTaggedEntityRecord)(StringComparer.Ordinal)
        If entities Is Nothing Then Return result
        For Each entity In entities
            Dim data As StructureElement = Nothing
            If Not TryReadStructureData(entity, data) Then Continue For
            Dim key = BridgeDrawingGroupManager.GetGroupName(data.IdStructure)
            If key.Length = 0 Then Continue For
            Dim record As BridgeTaggedEntityRecord = Nothing
            If Not result.TryGetValue(key, record) Then
                record = New BridgeTaggedEntityRecord(key)
                result.Add(key, record)
            End If
            record.Entities.Add(entity)
            If data.Name = StructureElement.typeObject.axisBridge Then
                Dim bridge As Bridges = Nothing
                Try
                    bridge = data.getBridge()
                Catch
                    bridge = Nothing
                End Try
                If bridge IsNot Nothing Then
                    record.Bridge = bridge
                    record.AxisEntity = entity
                End If
            End If
        Next
        Return result
    End Function

End Class
