Imports System.IO
Imports System.Runtime.CompilerServices
Imports Topomatic.ApplicationPlatform
Imports Topomatic.ApplicationPlatform.Core
Imports Topomatic.ApplicationPlatform.Plugins
Imports Topomatic.Cad.View
Imports Topomatic.Dwg

''' <summary>A bridges model of the project: its project-tree node and its runtime root.</summary>
Public NotInheritable Class BridgeModelEntry
    Public Sub New(model As IProjectModel, root As MirobexBridgesModel)
        Me.Model = model
        Me.Root = root
    End Sub

    Public ReadOnly Property Model As IProjectModel
    Public ReadOnly Property Root As MirobexBridgesModel

    ''' <summary>The id of the model in choice lists: its path in the project.</summary>
    Public ReadOnly Property Id As String
        Get
            Return If(Model Is Nothing OrElse Model.Uri Is Nothing, String.Empty, Model.Uri.ToString())
        End Get
    End Property

    Public ReadOnly Property DisplayName As String
        Get
            Dim name = PluginCoreOps.GetFileName(Model)
            Return If(String.IsNullOrWhiteSpace(name), "Мосты", Path.GetFileNameWithoutExtension(name))
        End Get
    End Property
End Class

''' <summary>
''' Finds the bridges plan of a view and the bridges models of the active project. A bridges model
''' is a project model of type <see cref="ModelType"/> (file extension <see cref="ModelExtension"/>); its object is the
''' arrangement of the model (or its drawing), which the plug-in wraps in a MirobexBridgesModel
''' and registers with BridgeModelRuntime.
''' </summary>
Public NotInheritable Class BridgePlanContextResolver

    ''' <summary>Model type of a bridges model in the project tree.</summary>
    Public Const ModelType As String = "bridges"

    ''' <summary>File extension of a bridges model.</summary>
    Public Const ModelExtension As String = ".arr"

    Private Shared ReadOnly Roots As New ConditionalWeakTable(Of Object, MirobexBridgesModel)()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The bridges layer of the view. The plan view of the active project gets one for the first
    ''' bridges model when it has none yet. Nothing when the view shows no bridges model.
    ''' </summary>
    Public Shared Function Resolve(cadView As CadView) As BridgePlanCompoundLayer
        If cadView Is Nothing OrElse cadView.IsDisposed Then Return Nothing
        Dim layer = cadView.Layers.OfType(Of BridgePlanCompoundLayer)().FirstOrDefault()
        If layer IsNot Nothing Then
            If layer.BridgeModel Is Nothing Then Return Nothing
            Return layer
        End If
        If Not ReferenceEquals(cadView, GetPlanView()) Then Return Nothing
        Dim entry = GetModels().FirstOrDefault()
        If entry Is Nothing Then Return Nothing
        Return Attach(cadView, entry.Root)
    End Function

    ''' <summary>Shows the model in the view: the existing bridges layer is pointed at it, or one is added.</summary>
    Public Shared Function Attach(cadView As CadView, root As MirobexBridgesModel) As BridgePlanCompoundLayer
        If cadView Is Nothing OrElse root Is Nothing Then Return Nothing
        Dim layer = cadView.Layers.OfType(Of BridgePlanCompoundLayer)().FirstOrDefault()
        If layer Is Nothing Then
            layer = New BridgePlanCompoundLayer(root)
            cadView.AddLayer(layer)
        ElseIf Not ReferenceEquals(layer.BridgeModel, root) Then
            layer.SelectionSet.Clear()
            layer.BridgeModel = root
        End If
        cadView.Invalidate()
        Return layer
    End Function

    ''' <summary>The CadView of the active project's plan window, or Nothing.</summary>
    Public Shared Function GetPlanView() As CadView
        Try
            Return Topomatic.Cad.View.Design.CadViewDesignUtils.OnCadViewSelect(Consts.PlanWindow)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>The bridges models of the active project, in tree order.</summary>
    Public Shared Function GetModels() As List(Of BridgeModelEntry)
        Dim result As New List(Of BridgeModelEntry)()
        If ApplicationHost.Current Is Nothing OrElse ApplicationHost.Current.ActiveProject Is Nothing Then Return result
        Dim models = PluginCoreOps.FilterModels(Function(model) IsBridgesModel(model))
        For Each model In models
            Dim root = GetRoot(model)
            If root IsNot Nothing Then result.Add(New BridgeModelEntry(model, root))
        Next
        Return result
    End Function

    Friend Shared Function IsBridgesModel(model As IProjectModel) As Boolean
        If model Is Nothing Then Return False
        If String.Equals(model.ModelType, ModelType, StringComparison.OrdinalIgnoreCase) Then Return True
        Dim name = PluginCoreOps.GetFileName(model)
        Return Not String.IsNullOrEmpty(name) AndAlso String.Equals(Path.GetExtension(name), ModelExtension, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The runtime root of a bridges model: the model object itself when it is one, otherwise the
    ''' root bound to its arrangement or drawing (made and registered on first use).
    ''' </summary>
    Public Shared Function GetRoot(model As IProjectModel) As MirobexBridgesModel
        If model Is Nothing Then Return Nothing
        Dim value As Object
        Try
            value = model.Model
            If value Is Nothing Then value = PluginCoreOps.LockReadContainer(Of Object)(model)
        Catch
            Return Nothing
        End Try
        If value Is Nothing Then Return Nothing
        Dim root = TryCast(value, MirobexBridgesModel)
        If root IsNot Nothing Then Return root
        SyncLock Roots
            If Roots.TryGetValue(value, root) Then Return root
            Dim arrangement = TryCast(value, Topomatic.Alg.Arrangement)
            Dim drawing = TryCast(value, Drawing)
            If arrangement Is Nothing AndAlso drawing Is Nothing Then
                Dim plain = TryCast(value, Topomatic.Arrangements.ArrangementModel)
                If plain Is Nothing Then Return Nothing
                drawing = plain.Drawing
            End If
            If arrangement Is Nothing Then
                arrangement = New Topomatic.Alg.Arrangement(drawing, New Topomatic.Arrangements.ModelFinder(ProjectFolder()))
            End If
            If arrangement.Drawing Is Nothing Then arrangement.Drawing = New DwgModelSpace()
            root = New MirobexBridgesModel() With {.OwnsModel = True}
            root.Arrangement = arrangement
            root.Drawing = arrangement.Drawing
            root.Surface = New Topomatic.Sfc.Surface() With {.Name = PluginCoreOps.GetFileName(model), .Situation = root.Drawing}
            Roots.Add(value, root)
        End SyncLock
        BridgeModelRuntime.Register(root, root.Arrangement)
        Return root
    End Function

    ''' <summary>The project model holding the given root, or Nothing.</summary>
    Public Shared Function FindModel(root As MirobexBridgesModel) As IProjectModel
        If root Is Nothing Then Return Nothing
        Return GetModels().Where(Function(item) ReferenceEquals(item.Root, root)).Select(Function(item) item.Model).FirstOrDefault()
    End Function

    Private Shared Function ProjectFolder() As String
        Try
            Dim fileName = ApplicationHost.Current.ActiveProject.FileName
            If Not String.IsNullOrWhiteSpace(fileName) Then Return Path.GetDirectoryName(Path.GetFullPath(fileName))
        Catch
        End Try
        Return Environment.CurrentDirectory
    End Function

End Class
