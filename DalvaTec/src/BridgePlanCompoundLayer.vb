Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View
Imports Topomatic.Cad.View.Hints
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

''' <summary>
''' The plan view layer of a bridges model: it shows the model's drawing, selects its entities and
''' puts the bridge grips on the selected ones (support skew and gaps on a support axis, the cone
''' handles on a cone plan).
''' </summary>
Public Class BridgePlanCompoundLayer
    Inherits Topomatic.Dwg.Layer.DrawingLayer

    Friend Shared ReadOnly LayerId As New Guid("{7C1D6A52-1F0B-4F2B-9C39-5E2B7B8D4A61}")

    ''' <summary>Every layer created, so a reloaded model can be rebound in all views.</summary>
    Private Shared ReadOnly Layers As New List(Of WeakReference)()

    Private ReadOnly _selection As PlanSelectionSet
    Private _bridgeModel As MirobexBridgesModel

    Public Sub New(bridgeModel As MirobexBridgesModel)
        MyBase.New("Мосты")
        _selection = New PlanSelectionSet(Me)
        Me.BridgeModel = bridgeModel
        SyncLock Layers
            Layers.RemoveAll(Function(item) Not item.IsAlive)
            Layers.Add(New WeakReference(Me))
        End SyncLock
    End Sub

    Public Overrides ReadOnly Property LayerGuid As Guid
        Get
            Return LayerId
        End Get
    End Property

    ''' <summary>The bridges model shown; setting it shows its drawing.</summary>
    Public Property BridgeModel As MirobexBridgesModel
        Get
            Return _bridgeModel
        End Get
        Set(value As MirobexBridgesModel)
            _bridgeModel = value
            Drawing = If(value Is Nothing, Nothing, CType(value.Drawing, Drawing))
            If CadView IsNot Nothing Then CadView.Invalidate()
        End Set
    End Property

    Public Overrides ReadOnly Property SelectionSet As SelectionSet
        Get
            Return _selection
        End Get
    End Property

    Private ReadOnly Property BaseSelection As SelectionSet
        Get
            Return MyBase.SelectionSet
        End Get
    End Property

    ''' <summary>
    ''' After a model has been reloaded (rollback), every layer that shows it takes its drawing
    ''' again and drops a selection of entities that are gone.
    ''' </summary>
    Public Shared Sub RebindModel(root As MirobexBridgesModel)
        If root Is Nothing Then Return
        Dim alive As List(Of BridgePlanCompoundLayer)
        SyncLock Layers
            alive = Layers.Select(Function(item) TryCast(item.Target, BridgePlanCompoundLayer)).Where(Function(item) item IsNot Nothing).ToList()
        End SyncLock
        For Each planLayer In alive
            If planLayer.BridgeModel Is Nothing Then Continue For
            If ReferenceEquals(planLayer.BridgeModel, root) OrElse ReferenceEquals(planLayer.BridgeModel.Arrangement, root.Arrangement) Then
                planLayer.BridgeModel = root
                planLayer.SelectionSet.Clear()
            End If
        Next
    End Sub

    ''' <summary>The grips of a selected plan object.</summary>
    Friend Function CreateGrips(obj As Object) As IEnumerable(Of IGrip)
        Dim result As New List(Of IGrip)()
        Dim view = CadView
        Dim drawing = Me.Drawing
        If view Is Nothing OrElse drawing Is Nothing Then Return result
        Dim cone = TryCast(obj, BridgeConePlanEntity)
        If cone IsNot Nothing Then
            result.AddRange(BridgeConePlanEntityController.CreateGrips(view, drawing, cone))
            Return result
        End If
        Dim entity = TryCast(obj, DwgEntity)
        Dim data As StructureElement = Nothing
        If Not BridgeTaggedEntityIndex.TryReadStructureData(entity, data) Then Return result
        If data.Name = StructureElement.typeObject.axisPillar Then
            result.AddRange(CreateSupportGrips(view, drawing, TryCast(entity, DwgLine), data))
        End If
        Return result
    End Function

    ''' <summary>
    ''' The skew badge of a support axis, and the two gap badges at its ends when the support is an
    ''' intermediate one.
    ''' </summary>
    Private Shared Function CreateSupportGrips(view As CadView, drawing As Drawing, axis As DwgLine, data As StructureElement) As IEnumerable(Of IGrip)
        Dim result As New List(Of IGrip)()
        If axis Is Nothing OrElse axis.Length <= 0 Then Return result
        Dim pillar As Pillar = Nothing
        Try
            pillar = data.getPillar()
        Catch
            pillar = Nothing
        End Try
        Dim supportNumber = Global.DalvaTec.Pillar.AxisNumber(data)
        If supportNumber <= 0 Then Return result
        Dim bridgeId = BridgeDrawingGroupManager.GetGroupName(data.IdStructure)
        Dim bridge As Bridges = Nothing
        Dim index = BridgeTaggedEntityIndex.Build(drawing.ActiveSpace.Entities.OfType(Of DwgEntity)())
        Dim record As BridgeTaggedEntityRecord = Nothing
        If index.TryGetValue(bridgeId, record) Then bridge = record.Bridge

        Dim skew = Double.NaN
        Dim tangentAngle = Double.NaN
        Dim pivot As New Vector3D((axis.StartPoint.X + axis.EndPoint.X) / 2.0, (axis.StartPoint.Y + axis.EndPoint.Y) / 2.0, 0.0)
        Dim alignment As Topomatic.Alg.Alignment = Nothing
        If bridge IsNot Nothing AndAlso FuncAlignment.getAlignmentByName(bridge.AlignmentName, alignment) AndAlso alignment IsNot Nothing Then
            Dim station As Double
            Dim offset As Double
            Dim position As Vector2D
            Dim direction As Vector2D
            If alignment.Plan.CompoundLine.PosToStaOffset(pivot.Pos, station, offset) AndAlso
               alignment.Plan.CompoundLine.GetTangentPosition(station, position, direction) Then
                ' The host gives the tangent as its two end points.
                direction -= position
                tangentAngle = Math.Atan2(direction.Y, direction.X)
                skew = SkewDegrees(direction, axis)
                pivot = New Vector3D(pivot.X, pivot.Y, 0.0)
            End If
        End If
        Dim rotation As New BridgeSupportRotationGrip(view, drawing, bridgeId, supportNumber, axis, skew, pivot, tangentAngle)
        result.Add(rotation)
        result.AddRange(rotation.CreateHitProxies())

        If pillar IsNot Nothing AndAlso bridge IsNot Nothing AndAlso BridgeSupportGapEditing.IsIntermediateSupport(supportNumber, bridge.ProletCount) Then
            ' The left gap faces the start of the bridge: the axis end lying to the left of the
            ' route direction is taken as the left one.
            Dim leftAtStart = True
            If Not Double.IsNaN(tangentAngle) Then
                Dim normal As New Vector2D(-Math.Sin(tangentAngle), Math.Cos(tangentAngle))
                Dim along = axis.EndPoint.Pos - axis.StartPoint.Pos
                leftAtStart = along.X * normal.X + along.Y * normal.Y < 0
            End If
            For Each side In {BridgeSupportGapSide.Left, BridgeSupportGapSide.Right}
                Dim millimeters = If(side = BridgeSupportGapSide.Left, pillar.Clearence, pillar.RightClearence) * 1000.0
                Dim gap As New BridgeSupportGapGrip(view, drawing, bridgeId, supportNumber, side, BridgeSupportGapEditing.ResolveEndpoint(axis, leftAtStart, side), millimeters)
                result.Add(gap)
                result.AddRange(gap.CreateHitProxies())
            Next
        End If
        Return result
    End Function

    ''' <summary>Signed angle in degrees between the route normal and the support axis, in (-90, 90].</summary>
    Friend Shared Function SkewDegrees(routeDirection As Vector2D, axis As DwgLine) As Double
        Dim normal As New Vector2D(-routeDirection.Y, routeDirection.X)
        Dim along = axis.EndPoint.Pos - axis.StartPoint.Pos
        Dim angle = (Math.Atan2(along.Y, along.X) - Math.Atan2(normal.Y, normal.X)) * 180.0 / Math.PI
        While angle > 90.0
            angle -= 180.0
        End While
        While angle <= -90.0
            angle += 180.0
        End While
        Return angle
    End Function

    ''' <summary>
    ''' The selection of the layer: which entities exist and lie under the cursor is the drawing
    ''' layer's; the grips are the bridge's.
    ''' </summary>
    Private NotInheritable Class PlanSelectionSet
        Inherits SelectionSet

        Private ReadOnly _owner As BridgePlanCompoundLayer

        Public Sub New(owner As BridgePlanCompoundLayer)
            MyBase.New(owner)
            _owner = owner
        End Sub

        Public Overrides Function GetSelectable() As IEnumerable
            Return _owner.BaseSelection.GetSelectable()
        End Function

        Public Overrides Function IsEnable(obj As Object) As Boolean
            Return _owner.BaseSelection.IsEnable(obj)
        End Function

        Public Overrides Function GetObjectsAtPoint(point As Vector3D, match As Predicate(Of Object), waitTimeOut As Integer) As IEnumerable(Of KeyValuePair(Of Double, Object))
            Return _owner.BaseSelection.GetObjectsAtPoint(point, match, waitTimeOut)
        End Function

        Public Overrides Sub GetObjectsByFrame(mode As FrameSelectType, rect As RectangleD, match As Predicate(Of Object), action As Action(Of Object))
            _owner.BaseSelection.GetObjectsByFrame(mode, rect, match, action)
        End Sub

        Public Overrides Sub [Erase]()
            Dim drawing = _owner.Drawing
            If drawing IsNot Nothing Then
                For Each entity In Me.Cast(Of Object)().OfType(Of DwgEntity)().ToList()
                    If drawing.ActiveSpace.Entities.Contains(entity) Then drawing.ActiveSpace.Entities.Remove(entity)
                Next
            End If
            Clear()
        End Sub

        Public Overrides Function GetObjectGrips(obj As Object) As IEnumerable(Of IGrip)
            Return _owner.CreateGrips(obj)
        End Function
    End Class

End Class
