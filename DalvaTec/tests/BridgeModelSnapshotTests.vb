Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.Foundation.Brep
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Visualization
Imports Topomatic.Visualization.Runtime

' MirobexBridgesModel keeps its drawing and surface in shared fields, so tests that set them must
' not run at the same time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A single test that tags a beam and a deck patch, runs a beam placement transaction whose
''' mutations are followed by a failure, and then checks that the drawing and surface objects got
''' their contents back.
''' </summary>
Public Class BridgeModelSnapshotTests

    ''' <summary>
    ''' Rebuild/transaction: a beam placement that fails after it has removed a tagged 3D beam and a
    ''' deck patch and added a stray entity is rolled back from the snapshot bytes; the beam with its
    ''' record, its body and its id, and the patch with its triangles, are back in the same drawing
    ''' and surface.
    ''' </summary>
    <Fact>
    Public Sub FailedBeamPlacementBringsBackTheTaggedBeamAndTheDeckPatch()
        Dim drawing As New DwgModelSpace()
        ' The arrangement is built over the drawing and then set back on it, so each refers to the
        ' other before the model is assembled.
        Dim arrangement As New Topomatic.Alg.Arrangement(drawing, New Topomatic.Arrangements.ModelFinder(IO.Path.GetTempPath()))
        drawing.Arrangement = arrangement
        Dim points As New List(Of Vector3D)()
        ' A 5 by 5 grid at 10 m spacing gives 25 points, with elevation 100 + x: a rise of 1 m per
        ' 10 m column, from 100 at x = 0 to 104 at x = 40.
        For x = 0 To 4
            For y = 0 To 4
                points.Add(New Vector3D(x * 10.0, y * 10.0, 100.0 + x))
            Next
        Next
        Dim surface = Topomatic.Sfc.Surface.FromPoints(points)
        surface.Situation = drawing
        ' The root holds these exact instances, and the Assert.Same checks after the rollback
        ' compare against them.
        Dim root As New MirobexBridgesModel() With {.Arrangement = arrangement, .Drawing = drawing, .Surface = surface}

        Dim layer = drawing.Layers.Add("ИССО-3D_Балки")
        Dim body As New StaticSolidElement("beam", "SmdxElement", New ImProperties(), Tools.Cylinder(0.5, 0.5, 12.0, 8), New ImDocuments())
        Dim beam As New DwgModel3DElement() With {.Element = body, .Position = New Vector3D(5, 20, 101), .Normal = Vector3D.UnitX}
        drawing.ActiveSpace.Add(beam)
        ' This layer name is asserted after restore, so the layer must be restored with the beam.
        beam.Layer = layer
        Dim record As New StructureElement("Балка", StructureElement.classStructure.BeamI, StructureElement.typeObject.modelBeam, "Балка 1",
                                           "{}", "bridge-1", Guid.NewGuid().ToString("N"), String.Empty, String.Empty)
        ' IdElement is a fresh "N"-format GUID, so the match after the rollback shows that this
        ' very record came back.
        FuncXRecords.setXRecords(beam, StructureElement.tableXRecords.PROJECT_STRUCTURES, record, "")
        ' The id and body triangle count are captured before the transaction and compared against
        ' the restored entity.
        Dim beamId = beam.ObjectID
        Dim bodyTriangles = beam.Cache.Count

        ' Code 7 and the first four triangles tied to this patch are the state the assertions
        ' expect to find again.
        Dim patch = surface.Patchs.Add()
        patch.Code = 7
        For index = 0 To 3
            surface.Triangles(index).Patch = patch.Handle
        Next

        Dim failure = Assert.Throws(Of InvalidOperationException)(
            Sub()
                ' The second lambda mutates the drawing and surface, and the third throws
                ' afterwards, so the failure comes after all the changes.
                BridgeRebuildService.ExecuteBeamPlacementTransaction(
                    root,
                    Nothing,
                    Sub()
                        ' This removes the beam, adds a stray line, drops the patch, clears every
                        ' triangle's patch and adds a new patch; each of these must be undone.
                        drawing.ActiveSpace.Entities.Remove(beam)
                        drawing.ActiveSpace.Add(New DwgLine() With {.StartPoint = New Vector3D(0, 0, 0), .EndPoint = New Vector3D(1, 1, 0)})
                        surface.Patchs.Remove(patch.Handle)
                        For Each triangle In surface.Triangles
                            triangle.Patch = 0
                        Next
                        surface.Patchs.Add()
                    End Sub,
                    Sub()
                        Throw New InvalidOperationException("опоры не обновлены")
                    End Sub)
            End Sub)

        ' The propagated exception carries a Data entry marking the rollback as completed.
        Assert.Equal(True, failure.Data("Mirobex.ModelRollbackCompleted"))
        Assert.False(root.Modified)
        Assert.Same(drawing, root.Drawing)
        Assert.Same(surface, root.Surface)

        ' Exactly one entity remains, so the stray line is gone and only the beam is back.
        Dim restored = Assert.Single(drawing.ActiveSpace.Entities)
        Dim data As StructureElement = Nothing
        Assert.True(BridgeTaggedEntityIndex.TryReadStructureData(restored, data))
        Assert.Equal(record.IdElement, data.IdElement)
        Assert.Equal(StructureElement.typeObject.modelBeam, data.Name)
        Assert.Equal(beamId, restored.ObjectID)
        Assert.Equal("ИССО-3D_Балки", restored.Layer.Name)
        Dim restoredBeam = Assert.IsType(Of DwgModel3DElement)(restored)
        Assert.IsType(Of StaticSolidElement)(restoredBeam.Element)
        Assert.Equal(bodyTriangles, restoredBeam.Cache.Count)
        Assert.Equal(New Vector3D(5, 20, 101), restoredBeam.Position)

        ' Only the original patch handle remains, so the patch added inside the failed action is
        ' gone.
        Assert.Equal({patch.Handle}, surface.Patchs.Select(Function(item) item.Handle).ToArray())
        Assert.Equal(7, surface.Patchs(patch.Handle).Code)
        Assert.Equal(4, surface.Triangles.Where(Function(triangle) triangle.Patch = patch.Handle).Count())
        ' The patch handle counter is restored as well: the next Add returns the handle right
        ' after the original patch.
        Assert.Equal(patch.Handle + 1, surface.Patchs.Add().Handle)
    End Sub

End Class
