Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports DalvaTec.Deployment
Imports Topomatic.Cad.Foundation

''' <summary>Constructors, voice, updates, settings, licence and help.</summary>
<Collection("Bridges model")>
Public Class ToolsAndServicesTests

    ''' <summary>
    ''' Each call makes a new folder under the system temp path, named with a GUID in "N" form (32
    ''' hex digits, no hyphens), so tests never share files; every caller deletes it recursively in
    ''' its Finally block.
    ''' </summary>
    Private Shared Function TempFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "dalvatec-tools-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Saves a user beam, finds it through the album catalog, reads it back two ways, checks its
    ''' plan outline and top mesh by area, then lays it on a bridge and rebuilds the deck over it.
    ''' </summary>
    <Fact>
    Public Sub ASavedUserBeamIsOfferedByTheAlbumCatalogAndReadBack()
        ' Discover gets this folder as its user root and Nothing for the other root, so the one
        ' entry it finds must be the beam saved here.
        Dim userRoot = TempFolder()
        Try
            Dim draft As New BridgeCustomBeamDraft() With {
                .Definition = BridgeCustomBeamEditorModel.CreatePreset("I", 1.2, 0.9, 0.12), .Length = 12.0,
                .AlbumName = "UserAlbum", .Model = "B-12", .A = 0.3, .B = 0.3}
            ' Save returns the path of the XML it wrote, which the catalog entry must report back
            ' unchanged.
            Dim saved = BridgeCustomBeamAlbumStore.Save(userRoot, draft, False)

            ' Single fails the test unless the catalog lists exactly one album.
            Dim entry = BridgeCustomBeamAlbumCatalog.Discover(Nothing, userRoot).Single()
            Assert.True(entry.IsUser)
            Assert.Equal(saved, entry.XmlPath)
            ' The draft is looked up inside the album file by its model name.
            Dim read = BridgeCustomBeamAlbumStore.ReadDraft(entry.XmlPath, "B-12")
            Assert.Equal(12.0, read.Length, 6)
            Assert.Equal(0.3, read.A, 6)
            ' Read as the beam layout reads it and laid level on a span 45° off the X axis, its plan
            ' outline is one closed contour around the 12 × 1.2 top.
            Dim beam = New BridgeCustomBeamAlbumCache().ReadAlbum(entry.XmlPath).Single()
            ' The placement points are span apart and the beam overhangs them by a and b: 12 − 0.3
            ' − 0.3 = 11.4, so the full 12 m length is restored at the ends.
            Dim span = beam.lenght - beam.a - beam.b
            ' Both points sit at height 100, so the beam lies level and its plan length is the
            ' full 12 m whatever the heading.
            Dim outline = BridgeCustomBeamPlacementGeometry.CreatePlanOutline(beam, New Vector3D(0, 0, 100), New Vector3D(span * Math.Cos(Math.PI / 4), span * Math.Sin(Math.PI / 4), 100))
            ' Shoelace formula: sums the cross products of consecutive ring points and halves the
            ' result. The ring must repeat its first point at the end, which the next assertion
            ' checks. Abs makes the winding direction irrelevant.
            Dim area As Func(Of Vector2D(), Double) = Function(ring) Math.Abs(Enumerable.Range(1, ring.Length - 1).Sum(Function(i) ring(i - 1).X * ring(i).Y - ring(i).X * ring(i - 1).Y)) / 2
            Assert.Equal(outline(0), outline(outline.Length - 1))
            ' 12 m long × 1.2 m wide = 14.4; rotating the beam by 45° leaves the area unchanged.
            Assert.Equal(14.4, area(outline), 6)
            ' On a 2 % grade its end faces, square to its axis, lean out by their drop; the plan is still one contour.
            Dim grade = Math.Atan(0.02)
            ' The points are span apart in plan and rise 0.02 × span, so the axis climbs at
            ' exactly that grade.
            Dim rising = BridgeCustomBeamPlacementGeometry.CreatePlanOutline(beam, New Vector3D(40.3, 1, 98.7), New Vector3D(40.3 + span, 1, 98.7 + span * 0.02))
            ' The width is 1.2 and the plan length is the span plus the overhangs a + b shortened
            ' by cos(grade), plus the 0.9 depth leaning out by sin(grade). That gives 11.4 + 0.6 ×
            ' 0.9998 + 0.9 × 0.019996 ≈ 12.0179, so the area is about 14.4215.
            Assert.Equal(1.2 * (span + (beam.a + beam.b) * Math.Cos(grade) + 0.9 * Math.Sin(grade)), area(rising), 6)
            ' Laid 15° off the X axis on that grade, the lower flange's top lies under the upper one; the deck
            ' takes the visible top, once over the plan.
            Dim top = BridgeCustomBeamPlacementGeometry.CreateWorldTopMesh(beam, New Vector3D(0, 0, 100), New Vector3D(span * Math.Cos(Math.PI / 12), span * Math.Sin(Math.PI / 12), 100 + span * 0.02))
            ' Signed triangle areas from the 2D cross product are summed. The sum equals the
            ' outline's area only if every triangle winds the same positive way and no plan point
            ' is covered twice, so hidden lower-flange faces must be left out.
            Assert.Equal(area(rising), top.Triangles.Sum(Function(t) ((top.Vertices(t.B).X - top.Vertices(t.A).X) * (top.Vertices(t.C).Y - top.Vertices(t.A).Y) -
                                                                     (top.Vertices(t.B).Y - top.Vertices(t.A).Y) * (top.Vertices(t.C).X - top.Vertices(t.A).X)) / 2), 6)
            ' Saving the same draft again into the same root is refused.
            Assert.Throws(Of InvalidOperationException)(Function() BridgeCustomBeamAlbumStore.Save(userRoot, draft, False))

            ' Laid in two spans of five rows 2 m apart on a road rising 0.5 %, the deck is rebuilt over their
            ' tops, joined across the pier.
            Dim alignment = StraightRoad(New Vector2D(200, 0), 200, 101.0)
            Dim root = NewBridgesModel()
            ' The axis runs from x = 40 to x = 80 along the straight road.
            Dim axis = AddBridgeAxis(root.Drawing, 6.0, True, Nothing, New Vector2D(40, 0), New Vector2D(80, 0))
            ' The first build is given no bridge objects (Nothing), so it lays the deck before any
            ' beams exist.
            Assert.True(BridgeDeckBuilder.Build(root, axis.DWGEntity, alignment, DefaultDeck(), Nothing, True, Nothing))
            ' Rows 1–5 get offsets 2 × row − 6, giving −4, −2, 0, 2 and 4 m, so the rows are 2 m
            ' apart and centred on the axis.
            PlaceBeams(root, axis, alignment, BridgeDeckBuilder.ResolveSurface(root.Arrangement, "bridge-1"), True, beam,
                       Enumerable.Range(1, 5).ToDictionary(Function(row) row, Function(row) New Double() {2.0 * row - 6.0, 0.1}))
            ' The second build passes the axis's bridge objects, so the deck is rebuilt over the
            ' beams that were just placed.
            Assert.True(BridgeDeckBuilder.Build(root, axis.DWGEntity, alignment, DefaultDeck(), axis.getBridge().getBridgeObjects(axis.DWGEntity), True, Nothing))
        Finally
            ' Recursive delete also removes any subfolders Save created.
            Directory.Delete(userRoot, True)
        End Try
    End Sub

    ''' <summary>
    ''' A rack saved by name must be listed and loaded back with the same design height and station
    ''' count.
    ''' </summary>
    <Fact>
    Public Sub ASavedRackIsListedAndLoadedForThePierForms()
        Dim root = TempFolder()
        Try
            ' The loaded DesignHeight is checked against 5.0, so the third preset argument becomes
            ' the design height.
            Dim rack = BridgeCustomRackGeometry.CreatePreset(BridgeCustomRackPreset.Rectangle, 1.2, 0.8, 5.0)
            rack.Name = "Rack1"
            BridgeCustomRackLibrary.Save(rack, root)

            ' ListNames must return exactly the one name saved, not the file name.
            Assert.Equal(New String() {"Rack1"}, BridgeCustomRackLibrary.ListNames(root))
            Dim loaded = BridgeCustomRackLibrary.Load("Rack1", root)
            Assert.Equal(5.0, loaded.DesignHeight, 6)
            ' Comparing the station counts shows the whole section definition survived the round
            ' trip, not only the scalar fields.
            Assert.Equal(rack.Definition.Stations.Count, loaded.Definition.Stations.Count)
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    ''' <summary>
    ''' The same model reply yields a plan for the plain command, and is refused when the spoken
    ''' phrase is negated or the target is unknown.
    ''' </summary>
    <Fact>
    Public Sub TheModelPlanBecomesAnOpenStepUnlessThePhraseIsNegated()
        ' The model's answer contains one "open" step aimed at BridgeFences, with a reply citing
        ' one source key.
        Const modelJson = "{""version"":1,""steps"":[{""kind"":""open"",""target"":""BridgeFences"",""argument"":""""}]," &
                          """reply"":{""text"":""Открываю."",""sourceKeys"":[""assistant.capabilities""],""missingData"":false}}"
        ' The allowed keys include the single key the reply cites.
        Dim keys = New String() {"assistant.capabilities"}
        Dim plan As BridgeVoiceTurnPlan = Nothing
        Dim message As String = Nothing

        ' On failure, message becomes the assertion's text, so the planner's reason shows in the
        ' test output.
        Assert.True(BridgeVoiceTurnPlanner.TryCreatePlan("открой ограждения", modelJson, keys, plan, message), message)
        Dim stepValue = plan.Steps.Single()
        Assert.Equal("open", stepValue.Kind)
        Assert.Equal("BridgeFences", stepValue.Target)

        ' The negated phrase is refused even though the model still asks to open, and plan is
        ' reset to Nothing rather than keeping the earlier result.
        Assert.False(BridgeVoiceTurnPlanner.TryCreatePlan("не открывай ограждения", modelJson, keys, plan, message))
        Assert.Null(plan)
        ' Swapping in a target name the planner does not know makes it refuse the plan.
        Assert.False(BridgeVoiceTurnPlanner.TryCreatePlan("открой ограждения", modelJson.Replace("BridgeFences", "DeleteEverything"), keys, plan, message))
    End Sub

    ''' <summary>
    ''' Parses a two-asset runtime manifest, plans downloads against the installed assets, and
    ''' rejects plain HTTP or an escaping relative path.
    ''' </summary>
    <Fact>
    Public Sub TheRuntimeManifestPlansOnlyMissingOrChangedAssetsFromHttpsSources()
        ' Each string is 64 characters long, the length of a hex SHA-256 digest, so the hashes
        ' pass the shape check.
        Dim hashA = New String("a"c, 64)
        Dim hashB = New String("b"c, 64)
        Dim json = "{""schemaVersion"":2,""runtimeVersion"":""r1"",""assets"":[" &
                   "{""id"":""llama"",""url"":""https://mirobex.example/voice/llama.zip"",""sha256"":""" & hashA & """,""bytes"":10,""format"":""zip"",""relativePath"":""downloads/llama.zip"",""extractTo"":""llama""}," &
                   "{""id"":""llm-model"",""url"":""https://mirobex.example/voice/m.gguf"",""sha256"":""" & hashB & """,""bytes"":20,""format"":""file"",""relativePath"":""models/m.gguf"",""extractTo"":""""}]}"
        Dim manifest As BridgeVoiceRuntimeManifest = Nothing
        Dim message As String = Nothing

        Assert.True(BridgeVoiceRuntimeManifestParser.TryParse(json, manifest, message), message)
        ' The installed llama asset matches its hash and size, so it is skipped. The installed
        ' llm-model has hashA where the manifest asks for hashB, so it is the only asset due.
        Dim due = BridgeVoiceRuntimePlanner.CreateDownloadPlan(manifest, {New BridgeVoiceInstalledAsset("llama", hashA, 10), New BridgeVoiceInstalledAsset("llm-model", hashA, 20)})
        Assert.Equal("llm-model", due.Single().Asset.Id)

        ' An http URL for any asset makes the whole manifest invalid.
        Assert.False(BridgeVoiceRuntimeManifestParser.TryParse(json.Replace("https://mirobex.example/voice/m.gguf", "http://mirobex.example/voice/m.gguf"), manifest, message))
        ' A relative path that climbs out with ".." is refused.
        Assert.False(BridgeVoiceRuntimeManifestParser.TryParse(json.Replace("models/m.gguf", "../m.gguf"), manifest, message))
    End Sub

    ''' <summary>
    ''' Answers each request from the swappable Response delegate, so no network is used; the test
    ''' changes Response between calls.
    ''' </summary>
    Private NotInheritable Class ManifestHandler
        Inherits HttpMessageHandler
        Public Response As Func(Of HttpRequestMessage, HttpResponseMessage)
        Protected Overrides Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)
            Dim answer = Response(request)
            ' The request is attached to the answer as a real handler would, so client code that
            ' reads the response's RequestMessage finds it.
            answer.RequestMessage = request
            Return Task.FromResult(answer)
        End Function
    End Class

    ''' <summary>
    ''' The update client reads a served manifest, and a check fails once the server answers with a
    ''' redirect instead.
    ''' </summary>
    <Fact>
    Public Async Function TheCheckFindsTheServedReleaseAndRefusesARedirect() As Task
        Dim manifest = UpdateReleaseTests.Manifest(New String("c"c, 64), 6144).ToString()
        Dim handler As New ManifestHandler() With {
            .Response = Function(request) New HttpResponseMessage(HttpStatusCode.OK) With {.Content = New StringContent(manifest)}}
        Using client As New UpdateClient(handler)
            Dim release = Await client.CheckAsync(CancellationToken.None)
            Assert.True(release.IsNewerThan(New Version(1, 0, 0, 0)))

            ' This handler never follows redirects itself, so the client receives the 302 and its
            ' Location as sent. Any exception type satisfies the check.
            handler.Response = Function(request)
                                   Dim moved As New HttpResponseMessage(HttpStatusCode.Found)
                                   moved.Headers.Location = New Uri("https://elsewhere.example/stable.json")
                                   Return moved
                               End Function
            Await Assert.ThrowsAnyAsync(Of Exception)(Function() client.CheckAsync(CancellationToken.None))
        End Using
    End Function

    ''' <summary>
    ''' Tests the timing of update checks and whether a found release is announced.
    ''' </summary>
    <Fact>
    Public Sub TheHourlyCheckIsDueAfterAnHourAndAnnouncesEachNewerReleaseOnce()
        Dim last = New DateTime(2024, 5, 1, 10, 0, 0, DateTimeKind.Utc)
        ' The "O" format writes a round-trip ISO 8601 stamp, the form IsDue is given to parse.
        Dim stamp = last.ToString("O", Globalization.CultureInfo.InvariantCulture)

        ' With no stamp stored, a check is due at once.
        Assert.True(UpdateNotificationPolicy.IsDue(String.Empty, last))
        Assert.False(UpdateNotificationPolicy.IsDue(stamp, last.AddMinutes(59)))
        ' Exactly one hour after the stamp counts as due, so the boundary is inclusive.
        Assert.True(UpdateNotificationPolicy.IsDue(stamp, last.AddHours(1)))
        Assert.True(UpdateNotificationPolicy.ShouldNotify(New Version(1, 1, 0, 0), New Version(1, 0, 0, 0), String.Empty))
        ' A release whose version string has already been recorded as announced is not announced
        ' again.
        Assert.False(UpdateNotificationPolicy.ShouldNotify(New Version(1, 1, 0, 0), New Version(1, 0, 0, 0), "1.1.0.0"))
        ' A release equal to the installed version is never announced.
        Assert.False(UpdateNotificationPolicy.ShouldNotify(New Version(1, 0, 0, 0), New Version(1, 0, 0, 0), String.Empty))
    End Sub

    ''' <summary>
    ''' Only a folder containing all the required subfolders is taken as the utility root.
    ''' </summary>
    <Fact>
    Public Sub OnlyAFolderWithTheUtilityLayoutIsTakenAsTheUtilityRoot()
        Dim root = TempFolder()
        Try
            Dim utility = Path.Combine(root, "MirobexToolsUtility")
            Dim incomplete = Path.Combine(root, "Incomplete")
            ' The complete folder gets all three subfolders; the incomplete one gets only the
            ' first.
            For Each part In {Path.Combine("FileResources", "Sample"), Path.Combine("FileResources", "SHPForms"), Path.Combine("TopomaticRobur", "DesignBridge")}
                Directory.CreateDirectory(Path.Combine(utility, part))
            Next
            Directory.CreateDirectory(Path.Combine(incomplete, "FileResources", "Sample"))

            ' The complete folder wins whichever argument position it is passed in.
            Assert.Equal(utility, UtilityPathPolicy.Resolve(incomplete, utility))
            Assert.Equal(utility, UtilityPathPolicy.Resolve(utility, incomplete))
            ' When no candidate is complete, Resolve returns Nothing instead of a partial folder.
            Assert.Null(UtilityPathPolicy.Resolve(incomplete, Path.Combine(root, "missing")))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    ''' <summary>
    ''' Brings the form's awaits back through its own message queue, as on the program's UI thread. Mono's
    ''' WindowsFormsSynchronizationContext posts through one control made on the first thread that used
    ''' WinForms, whose queue this test's DoEvents does not pump when xunit runs it on another thread.
    ''' </summary>
    Private NotInheritable Class FormThreadContext
        Inherits SynchronizationContext
        Private ReadOnly owner As Control
        Public Sub New(owner As Control)
            Me.owner = owner
        End Sub
        ''' <summary>
        ''' BeginInvoke queues the callback on the owner control's thread, where the test's DoEvents
        ''' loop runs it.
        ''' </summary>
        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            owner.BeginInvoke(d, New Object() {state})
        End Sub
    End Class

    ''' <summary>
    ''' A local listener refuses activation with 403; the licence form must show the refusal and
    ''' leave the licence unactivated.
    ''' </summary>
    <Fact>
    Public Sub TheLicenceFormShowsTheServersRefusalAndActivatesNothing()
        ' Binding to port 0 lets the OS pick a free port, which is read back and released for
        ' HttpListener to use.
        Dim port As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        port = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' An HttpListener prefix must end with "/".
        Dim address = "http://127.0.0.1:" & port & "/"
        ' The thread's context is replaced below and put back in the Finally block.
        Dim previousContext = SynchronizationContext.Current
        Using listener As New HttpListener()
            listener.Prefixes.Add(address)
            listener.Start()
            ' The licence server's part: every request is refused.
            Dim serving = Task.Run(Sub()
                                       Dim context = listener.GetContext()
                                       Dim body = Text.Encoding.UTF8.GetBytes("{""activated"":false,""status"":""refused"",""message"":""Активация отклонена сервером лицензий.""}")
                                       context.Response.StatusCode = 403
                                       context.Response.OutputStream.Write(body, 0, body.Length)
                                       context.Response.Close()
                                   End Sub)
            ' The form reads its server address from this variable, so it calls the local
            ' listener; the variable is cleared in the Finally block.
            Environment.SetEnvironmentVariable(FormRegistration.ServerSetting, address)
            Try
                Using form As New FormRegistration()
                    form.Show()
                    ' The context is set after Show, so the form's awaits resume on the form's own
                    ' thread through FormThreadContext.
                    SynchronizationContext.SetSynchronizationContext(New FormThreadContext(form))
                    Dim boxes = FindAll(Of TextBox)(form)
                    ' The key goes into the second text box in the order FindAll returns them.
                    boxes(1).Text = "ABCD-1234"
                    ' The button is found by its caption, so changing the caption breaks this
                    ' test.
                    FindAll(Of Button)(form).First(Function(item) item.Text = "Активировать").PerformClick()
                    ' The loop waits up to 20 seconds, pumping messages every 20 ms so the queued
                    ' continuations run, until a label starts with the failure prefix.
                    Dim deadline = DateTime.UtcNow.AddSeconds(20)
                    Dim status As Label = Nothing
                    Do
                        Application.DoEvents()
                        Thread.Sleep(20)
                        status = FindAll(Of Label)(form).FirstOrDefault(Function(item) item.Text.StartsWith("Активация не выполнена", StringComparison.Ordinal))
                    Loop While status Is Nothing AndAlso DateTime.UtcNow < deadline

                    Assert.NotNull(status)
                    ' The status text must include the HTTP status code returned by the server.
                    Assert.Contains("403", status.Text)
                    Assert.False(form.boolShow)
                    Assert.NotEqual(DialogResult.OK, form.DialogResult)
                End Using
                ' Finishing within 5 s proves the form's request actually reached the listener.
                Assert.True(serving.Wait(5000))
            Finally
                ' Restoring here keeps the replaced context from leaking into other tests run on
                ' this thread.
                SynchronizationContext.SetSynchronizationContext(previousContext)
                Environment.SetEnvironmentVariable(FormRegistration.ServerSetting, Nothing)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SelectingAHelpTopicSelectsItsTargetAndAnUnknownTargetClearsIt()
        ' The topic is found by its visible title.
        Dim topic = BridgeHelpCatalog.CreateTopics().First(Function(item) item.Title = "Ограждения")
        Try
            BridgeHelpSelection.SelectTarget(topic.TargetId)
            ' The topic's TargetId resolves to the "fence" target.
            Assert.Equal("fence", BridgeHelpSelection.CurrentTarget)
            Assert.True(BridgeHelpSelection.IsSelected("fence"))

            ' An unknown target clears the selection to an empty target instead of keeping the
            ' previous one.
            BridgeHelpSelection.SelectTarget("no_such_button")
            Assert.False(BridgeHelpSelection.IsSelected("fence"))
            Assert.Equal(String.Empty, BridgeHelpSelection.CurrentTarget)
        Finally
            ' The selection is held in shared state, so it is cleared here to keep other tests
            ' unaffected.
            BridgeHelpSelection.Clear()
        End Try
    End Sub

    <Fact>
    Public Sub TypingOnlySpacesIntoTheEmptyHelpSearchKeepsTheTopicBeingRead()
        ' This takes the first child of the first topic that has children, so the test covers a
        ' nested topic.
        Dim nested = BridgeHelpCatalog.CreateTopics().First(Function(item) item.Children.Count > 0).Children(0)
        Using dialog As New BridgeHelpDialog()
            Assert.True(dialog.SelectTopic(nested.Id))

            ' The dialog has exactly one text box, the search field; whitespace alone must not
            ' replace the current topic.
            FindAll(Of TextBox)(dialog).Single().Text = "  "

            Assert.Equal(nested.Id, dialog.SelectedTopicId)
        End Using
    End Sub

End Class
