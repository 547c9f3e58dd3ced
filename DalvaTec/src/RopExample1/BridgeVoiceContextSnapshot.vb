' Collects facts about the saved bridges in the drawing behind a CAD view and turns them into
' compact JSON for a voice-assistant prompt. Create finds the plan layer, reads the saved
' structure choices and builds a stamp from them. It then scans the active space once, collecting
' beam facts from every entity that carries structure data. Each saved, non-new choice then
' becomes a bridge entry whose beam summary is drawn from that shared list. ToPromptJson
' serializes the entries, and SourceKeys depends on whether any were collected.
Option Strict On

Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Topomatic.Cad.View
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Visualization.Runtime

Namespace RopExample1
    Friend NotInheritable Class BridgeVoiceContextSnapshot
        Friend ReadOnly Property Bridges As New List(Of BridgeVoiceBridgeSnapshot)
        Friend Property ContextStamp As String

        ''' <summary>
        ''' Bridge keys are left out when no bridge was collected, for example when Create returned
        ''' early.
        ''' </summary>
        Friend ReadOnly Property SourceKeys As String()
            Get
                If Bridges.Count = 0 Then
                    Return {"assistant.capabilities", "help.catalog"}
                End If

                Return {"assistant.capabilities", "bridge.summary", "bridge.beams", "help.catalog"}
            End Get
        End Property

        Friend Shared Function Create(cadView As CadView) As BridgeVoiceContextSnapshot
            Dim result As New BridgeVoiceContextSnapshot()
            Dim plan As BridgePlanCompoundLayer = BridgePlanContextResolver.Resolve(cadView)
            ' Without a plan or drawing, the snapshot stays empty: ContextStamp stays Nothing and
            ' SourceKeys returns two keys.
            If plan Is Nothing OrElse plan.Drawing Is Nothing Then Return result

            Dim drawing As Drawing = plan.Drawing
            Dim savedChoices = GetStructureChoices(drawing, False)
            ' RuntimeHelpers.GetHashCode reflects the Drawing instance, not its contents, so the
            ' stamp changes when the drawing object or the saved ids change; a drawing hashing to
            ' 123 with saved ids A and B gives "123:A|B".
            result.ContextStamp = $"{RuntimeHelpers.GetHashCode(drawing).ToString(CultureInfo.InvariantCulture)}:{String.Join("|", savedChoices.Where(Function(item) Not item.IsNew).Select(Function(item) item.Id))}"

            Dim actualBeams As New List(Of BridgeVoiceBeamFact)()
            For Each actualEntity As DwgEntity In drawing.ActiveSpace.Entities.OfType(Of DwgEntity)()
                Dim [structure] As StructureElement = Nothing
                ' Entities without structure data are skipped; all others are recorded, beam or
                ' not.
                If Not BridgeTaggedEntityIndex.TryReadStructureData(actualEntity, [structure]) Then Continue For
                ' Only model-beam structures have span and row numbers; every other structure
                ' records 0 for both.
                Dim beam As ModelBeam = If([structure].Name = StructureElement.typeObject.modelBeam, [structure].getModelBeam(), Nothing)
                actualBeams.Add(New BridgeVoiceBeamFact(
                        actualEntity.ObjectID.ToString(),
                        [structure].IdStructure,
                        CInt([structure].Name),
                        TypeOf actualEntity Is DwgModel3DElement,
                        If(beam Is Nothing, 0, beam.numberProlet),
                        If(beam Is Nothing, 0, beam.numberRow)))
            Next

            For Each choice In savedChoices.Where(Function(item) Not item.IsNew AndAlso item.AxisData IsNot Nothing)
                Dim bridge As Bridges = Nothing
                ' Any failure in getBridge is swallowed, so the name falls back to DisplayName and
                ' SpanCount is 0.
                Try
                    bridge = choice.AxisData.getBridge()
                Catch
                End Try
                Dim name = If(bridge Is Nothing OrElse String.IsNullOrWhiteSpace(bridge.NameBridge), choice.DisplayName, bridge.NameBridge)
                result.Bridges.Add(New BridgeVoiceBridgeSnapshot() With {
                    .Id = choice.Id,
                    .Name = name,
                    .SpanCount = If(bridge Is Nothing, 0, bridge.ProletCount),
                    .Beams = BridgeVoiceModelQuery.SummarizeActualBeamModels(actualBeams, choice.Id)
                })
            Next

            Return result
        End Function

        Friend Function ToPromptJson(selectedBridgeId As String) As String
            Dim array As New JArray()
            For Each bridge In Bridges
                array.Add(New JObject() From {
                    {"id", bridge.Id},
                    {"name", bridge.Name},
                    {"spanCount", bridge.SpanCount},
                    {"actualBeamTotal", bridge.Beams.Total},
                    {"actualBeamsWithoutSpan", bridge.Beams.WithoutSpan},
                    {"actualBeamsBySpan", New JArray(bridge.Beams.BySpan.Select(Function(item) New JObject() From {{"span", item.SpanNumber}, {"count", item.Count}}))}
                })
            Next

            ' A Nothing selection is written as an empty string, and Formatting.None keeps the
            ' JSON on one line.
            Return New JObject() From {
                {"selectedBridgeId", If(selectedBridgeId, String.Empty)},
                {"bridges", array},
                {"factsNote", "actualBeam* means live unique 3D entities of type 163; spanCount is the saved bridge design value"}
            }.ToString(Formatting.None)
        End Function
    End Class

    Friend NotInheritable Class BridgeVoiceBridgeSnapshot
        Friend Property Id As String
        Friend Property Name As String
        Friend Property SpanCount As Integer
        Friend Property Beams As BridgeVoiceBeamSummary
    End Class
End Namespace
