Imports System.Data
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

''' <summary>The palette «Искусственные сооружения» over tagged records.</summary>
Public Class BridgePaletteTests

    ''' <summary>
    ''' Tag adds the entity first, then attaches a PROJECT_STRUCTURES record for "bridge-1" with a
    ''' fresh GUID; a bridge axis gets no ClassBridgeObject, and every other role gets Pillars.
    ''' </summary>
    Private Shared Function Tag(drawing As DwgModelSpace, entity As DwgEntity, role As StructureElement.typeObject,
                                classObject As StructureElement.classStructure, keyParameter As String) As DwgEntity
        drawing.ActiveSpace.Add(entity)
        Dim record As New StructureElement("Мосты и путепроводы", classObject, role, StructureElement.GetDescription(role), keyParameter,
                                           "bridge-1", Guid.NewGuid().ToString("N"), String.Empty, String.Empty) With {
                                           .ClassBridgeObject = If(role = StructureElement.typeObject.axisBridge, Nothing, StructureElement.classBridge.Pillars)}
        FuncXRecords.setXRecords(entity, StructureElement.tableXRecords.PROJECT_STRUCTURES, record, "")
        Return entity
    End Function

    ''' <summary>A bridge axis, the axes of supports 1 and 2, and the rigel body of support 2 (its own Number is 1).</summary>
    Private Shared Function NewBridge(drawing As DwgModelSpace, ByRef rigel As DwgEntity) As DwgEntity
        ' The serialized Bridges name "Мост 1" is the text expected on the bridge tree node.
        Dim axis = Tag(drawing, New DwgPolyline(), StructureElement.typeObject.axisBridge, StructureElement.classStructure.OtherObject,
                       JsonConvert.SerializeObject(New Bridges() With {.NameBridge = "Мост 1"}))
        ' Supports 1 and 2 are vertical lines at x = 15 and x = 30 running from y = -7.5 to 7.5,
        ' so each is 15 m long; Number and NumberPillar both equal the loop index.
        For number = 1 To 2
            Tag(drawing, New DwgLine() With {.StartPoint = New Vector3D(number * 15.0, -7.5, 0), .EndPoint = New Vector3D(number * 15.0, 7.5, 0)},
                StructureElement.typeObject.axisPillar, StructureElement.classStructure.MiddlePillar,
                JsonConvert.SerializeObject(New Pillar() With {.Number = number, .NumberPillar = number}))
        Next
        ' The rigel's NumberPillar 2 puts it under support 2, so that support has two child nodes
        ' (axis and rigel) while support 1 has one.
        rigel = Tag(drawing, New DwgPolyline(), StructureElement.typeObject.modelRigel, StructureElement.classStructure.RigelPillar,
                    "{""Number"":1,""NumberPillar"":2}")
        Return axis
    End Function

    <Fact>
    Public Sub ASupportElementIsListedUnderTheSupportItNames()
        Dim drawing As New DwgModelSpace()
        Dim rigel As DwgEntity = Nothing
        NewBridge(drawing, rigel)
        ' Indexing all tagged entities must yield exactly one bridge record, keyed by its axis.
        Dim record = BridgeTaggedEntityIndex.Build(drawing.ActiveSpace.Entities.OfType(Of DwgEntity)().ToList()).Values.Single()

        Using palette As New PanelProjectBridge()
            Dim bridgeNode = palette.CreateBridgeNode(record)
            Assert.Equal("Мост 1", bridgeNode.Text)
            ' The supports group is found by its text prefix, since the node text may carry more
            ' after "Опоры".
            Dim supports = bridgeNode.Nodes.Cast(Of TreeNode)().Single(Function(node) node.Text.StartsWith("Опоры"))
            ' This maps each support node's text to its child count, for the per-support checks
            ' below.
            Dim piers = supports.Nodes.Cast(Of TreeNode)().ToDictionary(Function(node) node.Text, Function(node) node.Nodes.Count)
            Assert.Equal(1, piers("Опора №1"))
            Assert.Equal(2, piers("Опора №2"))
        End Using
    End Sub

    <Fact>
    Public Sub DeletingTheSupportsKeepsTheirAxesAndTheBridge()
        Dim drawing As New DwgModelSpace()
        Dim arrangement As New Topomatic.Alg.Arrangement(drawing, New Topomatic.Arrangements.ModelFinder(IO.Path.GetTempPath()))
        drawing.Arrangement = arrangement
        ' A three-point surface is the smallest one the model can be given.
        Dim surface = Topomatic.Sfc.Surface.FromPoints({New Vector3D(0, 0, 100), New Vector3D(50, 0, 100), New Vector3D(0, 50, 100)}.ToList())
        surface.Situation = drawing
        Dim root As New MirobexBridgesModel() With {.Arrangement = arrangement, .Drawing = drawing, .Surface = surface}
        Dim rigel As DwgEntity = Nothing
        Dim axis = NewBridge(drawing, rigel)

        ' The Supports scope must remove the rigel but keep the support axis lines and the bridge
        ' axis.
        BridgeRebuildService.RemoveBridgeComponents(root, axis, BridgeDeletionScope.Supports)

        Assert.False(drawing.ActiveSpace.Entities.Contains(rigel))
        Assert.True(drawing.ActiveSpace.Entities.Contains(axis))
        Assert.Equal(2, drawing.ActiveSpace.Entities.OfType(Of DwgLine)().Count())
    End Sub

    <Fact>
    Public Sub TheSupportAxesReportListsEachSupportWithItsLength()
        Dim drawing As New DwgModelSpace()
        Dim rigel As DwgEntity = Nothing
        Dim axis = NewBridge(drawing, rigel)
        Dim bridge As New Bridges()
        ' A fresh Bridges instance is enough to collect the objects tied to the axis.
        Dim table = PanelProjectBridge.SupportAxesReport(bridge, bridge.getBridgeObjects(axis))

        Assert.Equal(2, table.Rows.Count)
        ' There is one row per support, in support number order.
        Assert.Equal({"1", "2"}, table.Rows.Cast(Of DataRow)().Select(Function(row) CStr(row("Опора"))).ToArray())
        ' Row 1 is support 2, whose 15 m length is formatted with "F3" in the current culture, so
        ' the expected string is built the same way.
        Assert.Equal((15.0).ToString("F3"), CStr(table.Rows(1)("Длина, м")))
    End Sub

End Class
