' Reaches Friend members: compiled once DalvaTec.vbproj holds <InternalsVisibleTo Include="DalvaTec.Tests" />.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Threading.Tasks
Imports DalvaTec.Deployment
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Sfc

''' <summary>
''' Checks elevation lookup on a surface triangulated from points that all lie on one plane, so any
''' triangle's linear interpolation must give that plane's value.
''' </summary>
Public Class BridgeConeTerrainQuerySessionTests

    <Fact>
    Public Sub ElevationIsInterpolatedInTheSurfaceTrianglesAndAbsentOutside()
        ' Ground plane z = 100 + 0.1x + 0.2y sampled on a 3 x 3 grid of 10 m.
        Dim points As New List(Of Vector3D)()
        ' x and y each take 0, 10 and 20, so the nine points cover the square 0..20 in both
        ' directions.
        For x = 0 To 20 Step 10
            For y = 0 To 20 Step 10
                points.Add(New Vector3D(x, y, 100 + 0.1 * x + 0.2 * y))
            Next
        Next
        Dim session As New BridgeConeTerrainQuerySession(Surface.FromPoints(points))
        Dim elevation As Double

        ' At (3, 4) the plane gives 100 + 0.3 + 0.8 = 101.1, whichever triangle of the grid holds
        ' the point.
        Assert.True(session.TryGetElevation(New Vector2D(3, 4), elevation))
        Assert.Equal(101.1, elevation, 9)
        ' (10, 10) is the middle grid point, shared by several triangles; 100 + 1 + 2 = 103.
        Assert.True(session.TryGetElevation(New Vector2D(10, 10), elevation))
        Assert.Equal(103.0, elevation, 9)
        ' x = 25 lies past the grid's x range of 0..20, so the lookup reports False and sets the
        ' out value to NaN instead of leaving the previous 103.
        Assert.False(session.TryGetElevation(New Vector2D(25, 5), elevation))
        Assert.True(Double.IsNaN(elevation))
        ' A NaN coordinate is refused with an exception, not answered with False like a point
        ' outside the surface.
        Assert.Throws(Of InvalidDataException)(Function() session.TryGetElevation(New Vector2D(Double.NaN, 1), elevation))
    End Sub

End Class

Public Class BridgeConeDesignParametersStoreTests

    <Fact>
    Public Sub ConeParametersRoundTripThroughTheAxis()
        ' Changes a scalar and adds to both lists, so the round trip covers values beyond the
        ' defaults.
        Dim axis = NewAxis()
        Dim saved = BridgeConeDesignParameters.CreateDefaults()
        saved.BoundaryStep = 2.5
        saved.StructureLineUids.Add(7)
        saved.OwnedElementIds.Add("cone-body")

        BridgeConeDesignParametersStore.SaveToAxis(axis, saved)
        Dim loaded As BridgeConeDesignParameters = Nothing
        Dim message As String = Nothing

        Assert.True(BridgeConeDesignParametersStore.TryLoadFromAxis(axis, loaded, message), message)
        ' Comparing the two JSON serializations checks every serialized member without needing an
        ' equality method on the parameters type.
        Assert.Equal(Newtonsoft.Json.JsonConvert.SerializeObject(saved), Newtonsoft.Json.JsonConvert.SerializeObject(loaded))
    End Sub

    <Fact>
    Public Sub AStoredRecordOfAnotherVersionIsRefused()
        Dim axis = NewAxis()
        BridgeConeDesignParametersStore.SaveToAxis(axis, BridgeConeDesignParameters.CreateDefaults())
        ' Rewrites the "Version" entry in the store's dictionary on the axis's extension
        ' dictionary, leaving the rest of the saved record as it was.
        axis.GetExtensionDictionary().GetDictionary(BridgeConeDesignParametersStore.DictionaryName).SetString("Version", "2")
        Dim loaded As BridgeConeDesignParameters = Nothing
        Dim message As String = Nothing

        ' HasAny still finds the record, but loading refuses it: it returns False, leaves the
        ' result Nothing and gives a message.
        Assert.True(BridgeConeDesignParametersStore.HasAny(axis))
        Assert.False(BridgeConeDesignParametersStore.TryLoadFromAxis(axis, loaded, message))
        Assert.Null(loaded)
        Assert.NotNull(message)
    End Sub

End Class

Public Class UpdateClientTests

    ''' <summary>
    ''' Answers every request with 200 and whatever Body holds at the time of the call, so the test
    ''' can change the body between two downloads on the same client.
    ''' </summary>
    Private NotInheritable Class InstallerHandler
        Inherits HttpMessageHandler
        Public Body As Byte()
        Protected Overrides Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)
            Return Task.FromResult(New HttpResponseMessage(HttpStatusCode.OK) With {.Content = New ByteArrayContent(Body), .RequestMessage = request})
        End Function
    End Class

    <Fact>
    Public Async Function OnlyAnInstallerMatchingTheManifestHashIsKept() As Task
        Dim genuine = Text.Encoding.ASCII.GetBytes("MZ installer 1.2.3.4")
        ' The manifest gets the uppercase hex SHA-256 of the genuine bytes (dashes removed) and
        ' their length.
        Dim hash = BitConverter.ToString(SHA256.Create().ComputeHash(genuine)).Replace("-", "")
        Dim release = UpdateRelease.Parse(UpdateReleaseTests.Manifest(hash, genuine.Length).ToString())
        ' A fresh folder per run keeps runs apart; the Finally block deletes it with everything in
        ' it.
        Dim folder = Path.Combine(Path.GetTempPath(), "dalvatec-update-" & Guid.NewGuid().ToString("N"))
        Dim handler As New InstallerHandler() With {.Body = genuine}
        Try
            Using client As New UpdateClient(handler)
                Dim installer = Await client.DownloadInstallerAsync(release, folder, Nothing, CancellationToken.None)
                Assert.Equal(genuine, File.ReadAllBytes(installer))

                ' Both strings are 20 ASCII characters, so the tampered body has the manifest's
                ' length and only the hash can tell them apart.
                handler.Body = Text.Encoding.ASCII.GetBytes("MZ installer 6.6.6.6")
                Await Assert.ThrowsAsync(Of InvalidDataException)(Function() client.DownloadInstallerAsync(release, folder, Nothing, CancellationToken.None))
                ' After the refused download the folder still holds only the first installer: the
                ' rejected bytes are not left behind and the kept file is not replaced.
                Assert.Equal(New String() {installer}, Directory.GetFiles(folder))
            End Using
        Finally
            Directory.Delete(folder, True)
        End Try
    End Function

End Class

Public Class SupportRecordTests

    <Fact>
    Public Sub ARecordWrittenOnAnEntityIsReadBackStrictly()
        Dim drawing As New Drawing()
        Dim rack As New DwgPolyline()
        drawing.ActiveSpace.Add(rack)
        ' The padded element id " rack-7 " is read back trimmed as "rack-7".
        Dim written As New StructureElement() With {
            .Name = StructureElement.typeObject.modelRack, .ClassObject = StructureElement.classStructure.MiddlePillar,
            .KeyParameter = "{""NumberPillar"":3}", .IdStructure = "bridge-1", .IdElement = " rack-7 "}

        ' The last argument is stored as the record's note and comes back as Note.
        Assert.True(FuncXRecords.setXRecords(rack, StructureElement.tableXRecords.PROJECT_STRUCTURES, written, "checked"))
        Dim read = SupportDrawingSourceAdapter.ReadTaggedRecordStrict(rack)

        Assert.Equal(StructureElement.typeObject.modelRack, read.Name)
        Assert.Equal(StructureElement.classStructure.MiddlePillar, read.ClassObject)
        Assert.Equal("rack-7", read.IdElement)
        Assert.Equal("checked", read.Note)
        Assert.Same(rack, read.DWGEntity)
        ' The support number 3 comes from the NumberPillar field in the record's KeyParameter
        ' JSON.
        Assert.Equal(3, SupportDrawingSourceAdapter.ReadSupportNumber(read, False))

        ' A bridge id of only a space counts as missing: after the record on the same entity is
        ' rewritten, the strict read throws instead of returning it.
        written.IdStructure = " "
        FuncXRecords.setXRecords(rack, StructureElement.tableXRecords.PROJECT_STRUCTURES, written, Nothing)
        Assert.Throws(Of InvalidOperationException)(Function() SupportDrawingSourceAdapter.ReadTaggedRecordStrict(rack))
    End Sub

End Class

Public Class BridgeObjectsTests

    ''' <summary>
    ''' Adds a polyline to the drawing and tags it with a PROJECT_STRUCTURES record of the given
    ''' role and bridge id and a fresh element id.
    ''' </summary>
    Private Shared Function Tagged(drawing As Drawing, role As StructureElement.typeObject, bridgeId As String) As DwgPolyline
        Dim entity As New DwgPolyline()
        drawing.ActiveSpace.Add(entity)
        FuncXRecords.setXRecords(entity, StructureElement.tableXRecords.PROJECT_STRUCTURES,
            New StructureElement() With {.Name = role, .IdStructure = bridgeId, .IdElement = Guid.NewGuid().ToString()}, Nothing)
        Return entity
    End Function

    <Fact>
    Public Sub OnlyTheRecordsOfTheAxisBridgeAreCollectedByRole()
        Dim drawing As New Drawing()
        Dim axis = Tagged(drawing, StructureElement.typeObject.axisBridge, "bridge-1")
        Tagged(drawing, StructureElement.typeObject.modelBeam, "bridge-1")
        ' Same bridge id with spaces around it; it is still collected, so padding is ignored when
        ' ids are matched.
        Tagged(drawing, StructureElement.typeObject.modelBeam, " bridge-1 ")
        Tagged(drawing, StructureElement.typeObject.modelBeam, "bridge-2")
        ' An untagged polyline, used at the end as an entity without a record.
        drawing.ActiveSpace.Add(New DwgPolyline())

        Dim objects = New Bridges().getBridgeObjects(axis)

        ' Two beams: "bridge-1" and " bridge-1 " match the axis, while "bridge-2" is left out.
        Assert.Equal(2, objects(StructureElement.typeObject.modelBeam).Count)
        Assert.Same(axis, objects(StructureElement.typeObject.axisBridge).Single().DWGEntity)
        ' The last entity is the untagged polyline, and for it the result is Nothing, not an empty
        ' dictionary.
        Assert.Null(New Bridges().getBridgeObjects(drawing.ActiveSpace.Entities.Last()))
    End Sub

End Class
