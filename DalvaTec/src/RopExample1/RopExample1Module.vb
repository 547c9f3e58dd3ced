Imports System.IO
Imports Topomatic.ApplicationPlatform
Imports Topomatic.ApplicationPlatform.Core
Imports Topomatic.ApplicationPlatform.Plugins
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

Namespace RopExample1
    ''' <summary>
    ''' The bridge plug-in module: it starts the plug-in's services and offers the commands the host
    ''' runs by name (ribbon, palette, grips and the voice assistant call them through
    ''' Plugins.Execute). The commands are in the partial files beside this one.
    ''' </summary>
    Partial Public Class RopExample1Module
        Inherits PluginInitializator

        Private _voice As BridgeVoiceLocalController

        Public Overrides Sub Initialize(factory As PluginFactory)
            MyBase.Initialize(factory)
            ' Custom entities first: a drawing read later must find their activators.
            BridgeConePlanEntity.RegisterActivator()
            BridgeBeamPlanEntity.RegisterActivator()
            BridgeMonolithPlanEntity.RegisterActivator()
            RunStartStep(Sub() Deployment.UtilityConfiguration.EnsureConfigured())
            RunStartStep(Sub() Deployment.UpdateStartup.CheckIfDue())
            RunStartStep(Sub() BridgeHelpService.Instance.Initialize())
            RunStartStep(Sub() StartPalette())
            RunStartStep(Sub() _voice = New BridgeVoiceLocalController(Me))
        End Sub

        ''' <summary>The palette and the ribbon status that reads it (RopExample1Module.Palette.vb).</summary>
        Partial Private Sub StartPalette()
        End Sub

        ''' <summary>A start step that fails is reported and does not stop the others.</summary>
        Private Shared Sub RunStartStep(action As Action)
            Try
                action()
            Catch ex As Exception
                Trace.WriteLine("Mirobex: " & ex.Message)
            End Try
        End Sub

        ''' <summary>Facts of the active plan for the voice assistant.</summary>
        Friend Function CreateVoiceSnapshot() As BridgeVoiceContextSnapshot
            Return BridgeVoiceContextSnapshot.Create(PlanView)
        End Function

#Region "Context"

        ''' <summary>The plan view of the active project, or Nothing.</summary>
        Friend Shared ReadOnly Property PlanView As CadView
            Get
                Return BridgePlanContextResolver.GetPlanView()
            End Get
        End Property

        ''' <summary>The window dialogs are shown over.</summary>
        Friend Shared ReadOnly Property Owner As IWin32Window
            Get
                Dim view = PlanView
                Dim form = If(view Is Nothing, Nothing, view.FindForm())
                If form IsNot Nothing AndAlso form.MdiParent IsNot Nothing Then Return form.MdiParent
                If form IsNot Nothing Then Return form
                If ApplicationHost.Current IsNot Nothing AndAlso ApplicationHost.Current.MainForm IsNot Nothing Then Return ApplicationHost.Current.MainForm.Form
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' The bridges model to work in: the one with this id, else the one shown on the plan,
        ''' else the first of the project. Nothing (with a message) when the project has none.
        ''' </summary>
        Friend Shared Function ResolveEntry(Optional modelId As String = Nothing, Optional quiet As Boolean = False) As BridgeModelEntry
            Dim models = BridgePlanContextResolver.GetModels()
            Dim entry As BridgeModelEntry = Nothing
            If Not String.IsNullOrWhiteSpace(modelId) Then entry = models.FirstOrDefault(Function(item) item.Id = modelId)
            If entry Is Nothing Then
                Dim layer = BridgePlanContextResolver.Resolve(PlanView)
                If layer IsNot Nothing Then entry = models.FirstOrDefault(Function(item) ReferenceEquals(item.Root, layer.BridgeModel))
            End If
            If entry Is Nothing Then entry = models.FirstOrDefault()
            If entry Is Nothing Then
                If Not quiet Then ShowMessage("В проекте нет модели мостов. Создайте её командой «Создать сооружение».")
                Return Nothing
            End If
            If PlanView IsNot Nothing Then BridgePlanContextResolver.Attach(PlanView, entry.Root)
            Return entry
        End Function

        Friend Shared Function SubobjectChoices() As List(Of BridgeDeckSubobjectChoice)
            Return BridgePlanContextResolver.GetModels().Select(Function(item) New BridgeDeckSubobjectChoice(item.Id, item.DisplayName)).ToList()
        End Function

        ''' <summary>
        ''' The bridge the command works on: the requested one, else the one selected on the plan,
        ''' else the first; Nothing when the model has none.
        ''' </summary>
        Friend Shared Function ResolveStructureId(drawing As Drawing, requestedId As String) As String
            Dim choices = GetStructureChoices(drawing, False)
            If Not String.IsNullOrWhiteSpace(requestedId) AndAlso choices.Any(Function(item) item.Id = requestedId) Then Return requestedId
            Dim selected = SelectedBridgeId()
            If selected.Length > 0 AndAlso choices.Any(Function(item) item.Id = selected) Then Return selected
            Return choices.Select(Function(item) item.Id).FirstOrDefault()
        End Function

        Private Shared Function SelectedBridgeId() As String
            Dim view = PlanView
            If view Is Nothing Then Return String.Empty
            For Each item In view.SelectionSet
                Dim presentation = TryCast(item, BridgePresentationObject)
                If presentation IsNot Nothing Then Return presentation.IdStructure
                Dim data As StructureElement = Nothing
                If BridgeTaggedEntityIndex.TryReadStructureData(TryCast(item, DwgEntity), data) Then Return BridgeDrawingGroupManager.GetGroupName(data.IdStructure)
            Next
            Return String.Empty
        End Function

        ''' <summary>The alignment named by the bridge or the parameters; a message when it is missing.</summary>
        Friend Shared Function RequireAlignment(name As String) As Topomatic.Alg.Alignment
            Dim alignment As Topomatic.Alg.Alignment = Nothing
            If Not FuncAlignment.getAlignmentByName(name, alignment) OrElse alignment Is Nothing Then
                Throw New InvalidOperationException("Трасса «" & name & "» не найдена в проекте.")
            End If
            Return alignment
        End Function

        ''' <summary>Names of the project's alignments (road models).</summary>
        Friend Shared Function AlignmentNames() As String()
            Return PluginCoreOps.FilterModels(Function(model) model IsNot Nothing AndAlso model.Uri IsNot Nothing AndAlso
                                                  String.Equals(Path.GetExtension(model.Uri.LastPathComponent), ".roadx", StringComparison.OrdinalIgnoreCase)).
                Select(Function(model) Path.GetFileNameWithoutExtension(model.Uri.LastPathComponent)).
                Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(name) name, StringComparer.CurrentCultureIgnoreCase).ToArray()
        End Function

        ''' <summary>The project's terrain surfaces as (name, reference) choices, the bridge's own deck surface first.</summary>
        Friend Shared Function SurfaceChoices(bridgeId As String) As Object()
            Dim result As New List(Of BridgeConeRoadModelChoice)()
            If Not String.IsNullOrWhiteSpace(bridgeId) AndAlso bridgeId <> NewStructureId Then
                result.Add(New BridgeConeRoadModelChoice("Поверхность мостового полотна", BridgeDeckBuilder.GetSurfaceReference(bridgeId)))
            End If
            For Each model In PluginCoreOps.FilterModels(Function(item) item IsNot Nothing AndAlso item.Uri IsNot Nothing AndAlso
                                                             String.Equals(Path.GetExtension(item.Uri.LastPathComponent), ".dtm", StringComparison.OrdinalIgnoreCase))
                result.Add(New BridgeConeRoadModelChoice(Path.GetFileNameWithoutExtension(model.Uri.LastPathComponent), model.Uri.LastPathComponent))
            Next
            ' Typed array: the combo's binding reads DisplayName/RelativePath from the element type.
            Return result.ToArray()
        End Function

        ''' <summary>The station of a point picked on the plan, on the alignment.</summary>
        Friend Shared Function PickStation(alignment As Topomatic.Alg.Alignment, prompt As String) As Double?
            If alignment Is Nothing Then Return Nothing
            Dim point = BridgePlanPicker.PickPoint(PlanView, prompt)
            If Not point.HasValue Then Return Nothing
            Dim station As Double
            Dim offset As Double
            If Not alignment.Plan.CompoundLine.PosToStaOffset(point.Value, station, offset) Then
                ShowMessage("Точка не проецируется на трассу.")
                Return Nothing
            End If
            Return station
        End Function

        Friend Shared Sub ShowMessage(text As String)
            MessageBox.Show(Owner, text, "Мосты", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Sub

        Friend Shared Sub ShowError(ex As Exception)
            Dim message = ex.Message
            Dim aggregate = TryCast(ex, AggregateException)
            If aggregate IsNot Nothing Then message = String.Join(Environment.NewLine, aggregate.Flatten().InnerExceptions.Select(Function(item) item.Message))
            MessageBox.Show(Owner, message, "Мосты", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

        ''' <summary>Repaints the views after a model change.</summary>
        Friend Shared Sub RefreshViews()
            Dim view = PlanView
            If view IsNot Nothing Then view.Invalidate()
            If ApplicationHost.Current IsNot Nothing Then ApplicationHost.Current.RefreshGui()
        End Sub

#End Region

#Region "Utility folders"

        ''' <summary>The DesignBridge folder of the tools utility root (Deployment.UtilityConfiguration).</summary>
        Friend Shared ReadOnly Property DesignBridgeFolder As String
            Get
                Return ApplicationMessages.QuavatraFilesPath
            End Get
        End Property

        ''' <summary>The deck scheme library (JSON files).</summary>
        Friend Shared ReadOnly Property DeckSchemesDirectory As String
            Get
                Return Path.Combine(DesignBridgeFolder, "DeckSchemes")
            End Get
        End Property

        ''' <summary>The pavement layer-set library (JSON files).</summary>
        Friend Shared ReadOnly Property PavementSchemesDirectory As String
            Get
                Return Path.Combine(DesignBridgeFolder, "PavementSchemes")
            End Get
        End Property

        ''' <summary>The stock (read-only) beam albums.</summary>
        Friend Shared ReadOnly Property StockBeamsDirectory As String
            Get
                Return Path.Combine(DesignBridgeFolder, "Beams")
            End Get
        End Property

        ''' <summary>The style template of generated entities; empty when the file is missing.</summary>
        Friend Shared ReadOnly Property TemplateXml As String
            Get
                Dim path = IO.Path.Combine(DesignBridgeFolder, "ProjectStyles.xml")
                Return If(File.Exists(path), path, String.Empty)
            End Get
        End Property

#End Region

#Region "Voice"

        ''' <summary>Turns the local voice assistant on or off.</summary>
        Public Sub BridgeVoiceAssistant()
            Try
                If _voice Is Nothing Then _voice = New BridgeVoiceLocalController(Me)
                _voice.Toggle()
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

#End Region

    End Class
End Namespace
