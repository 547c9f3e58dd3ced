' Shows built bridge sections as CAD view tabs in one document window per project, and lets a
' drawing layer expose protected entities as read-only proxies. BridgeSectionWindowHost opens or
' reuses the window and pairs each tab with a BridgeSectionFrameController keyed by the tab UID.
' It watches each tab control's Disposed event to drop closed tabs and renumber the rest, and it
' disposes itself when the last tab goes. Its Dispose reports to the owner through the callback
' given to the constructor. BridgeSectionDrawingLayer keeps one BridgeSectionReadOnlyEntity per
' protected entity, maps selected entities or sub-entities to these proxies and back, and unwraps
' a proxy before highlighting.
Imports Topomatic.ApplicationPlatform
Imports TD = Topomatic.Dwg

Friend NotInheritable Class BridgeSectionWindowHost
    Implements IDisposable

    Private ReadOnly _project As Project
    Private ReadOnly _window As IFramableDocumentWindow
    Private ReadOnly _closed As Action(Of BridgeSectionWindowHost)
    ''' <summary>
    ''' Controllers keyed by frame UID, which is "bridge-section-" plus the definition Id, compared
    ''' ordinally; the count of this map drives NextSectionNumber.
    ''' </summary>
    Private ReadOnly _frames As New Dictionary(Of String, BridgeSectionFrameController)(StringComparer.Ordinal)
    ''' <summary>
    ''' Reverse map from each tab control to its UID, needed because the Disposed handler receives
    ''' only the control as sender.
    ''' </summary>
    Private ReadOnly _frameControls As New Dictionary(Of Control, String)()
    Private _disposed As Boolean

    ''' <summary>
    ''' If the project already has a window with this UID it is reused; a window that is not
    ''' framable leaves _window Nothing, so the constructor throws.
    ''' </summary>
    Friend Sub New(project As Project, windowUid As String, closed As Action(Of BridgeSectionWindowHost))
        _project = project
        _closed = closed

        Dim existingWindow As IDocumentWindow = Nothing
        If project.TryGetWindow(windowUid, existingWindow) Then
            _window = TryCast(existingWindow, IFramableDocumentWindow)
        Else
            _window = project.AddDocumentWindow(windowUid, "Сечения моста", False)
        End If
        If _window Is Nothing Then Throw New InvalidOperationException("Не удалось открыть окно сечений.")

        _window.CloseButton = True
        _window.Text = "Сечения моста"
        _window.DisplayTabs = True
        _window.SupportAddFrame = False
    End Sub

    Friend ReadOnly Property IsDisposed As Boolean
        Get
            Return _disposed
        End Get
    End Property

    ''' <summary>
    ''' Computed, not stored: with two tracked sections it yields 3, and after one tab closes it
    ''' drops back to 2.
    ''' </summary>
    Friend ReadOnly Property NextSectionNumber As Integer
        Get
            Return _frames.Count + 1
        End Get
    End Property

    ''' <summary>
    ''' Creates a tab, binds a controller to it, registers it in both maps and then activates it. On
    ''' any failure the registration is undone. The result is disposed directly only if no
    ''' controller was created; otherwise the controller is disposed. Closing the tab is then
    ''' attempted with its own errors ignored, and the original exception is rethrown.
    ''' </summary>
    Friend Sub AddSection(result As BridgeSectionBuildResult)
        If _disposed Then Throw New ObjectDisposedException(NameOf(BridgeSectionWindowHost))

        Dim definition = result.Definition
        Dim frameUid = "bridge-section-" & definition.Id
        Dim frame As IDocumentWindowFrame = Nothing
        Dim controller As BridgeSectionFrameController = Nothing
        Try
            frame = _window.AddCadViewFrame(frameUid, definition.Caption)
            If frame Is Nothing Then Throw New InvalidOperationException("Не удалось создать вкладку сечения.")
            frame.SupportClose = True
            frame.SupportRemove = True

            controller = New BridgeSectionFrameController(frame, result)
            frame.Tag = controller
            ' Dictionary.Add throws on a UID that is already present, meaning a definition Id
            ' already shown, and that sends control to the cleanup below.
            _frames.Add(frameUid, controller)
            _frameControls.Add(frame.Control, frameUid)
            AddHandler frame.Control.Disposed, AddressOf OnFrameControlDisposed
            _window.ActiveFrame = frame
            _window.Activate()
        Catch
            If frame IsNot Nothing Then
                RemoveHandler frame.Control.Disposed, AddressOf OnFrameControlDisposed
                _frameControls.Remove(frame.Control)
                _frames.Remove(frameUid)
                frame.Tag = Nothing
            End If
            If controller Is Nothing Then
                result.Dispose()
            Else
                controller.Dispose()
            End If
            If frame IsNot Nothing Then
                Try
                    frame.Close()
                Catch
                End Try
            End If
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Runs when a tab's control is disposed. Controls not found in the map are ignored. If the
    ''' closed tab was the last one, the whole host is disposed and the owner is notified; otherwise
    ''' the remaining tabs are renumbered.
    ''' </summary>
    Private Sub OnFrameControlDisposed(sender As Object, e As EventArgs)
        Dim frameControl = TryCast(sender, Control)
        Dim frameUid As String = Nothing
        If frameControl IsNot Nothing AndAlso _frameControls.TryGetValue(frameControl, frameUid) Then
            RemoveFrame(frameUid, frameControl)
            If _frames.Count = 0 Then
                Dispose()
            Else
                RenumberFrames()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks a snapshot of the window's frames in tab order and skips frames this host does not
    ''' track. For example, if the middle one of three tabs is closed, the remaining two are
    ''' numbered 1 and 2.
    ''' </summary>
    Private Sub RenumberFrames()
        Dim displayNumber As Integer = 1
        For Each frame In _window.GetFrames().ToList()
            Dim controller As BridgeSectionFrameController = Nothing
            If _frames.TryGetValue(frame.UID, controller) Then
                controller.Renumber(displayNumber)
                frame.Caption = controller.Caption
                displayNumber += 1
            End If
        Next
    End Sub

    Private Sub RemoveFrame(frame As IDocumentWindowFrame)
        RemoveFrame(frame.UID, frame.Control)
        frame.Tag = Nothing
    End Sub

    ''' <summary>
    ''' The handler is detached before the controller is disposed, so a later disposal of the same
    ''' control cannot re-enter this removal.
    ''' </summary>
    Private Sub RemoveFrame(frameUid As String, control As Control)
        If control IsNot Nothing Then
            RemoveHandler control.Disposed, AddressOf OnFrameControlDisposed
            _frameControls.Remove(control)
        End If

        Dim controller As BridgeSectionFrameController = Nothing
        If _frames.TryGetValue(frameUid, controller) Then
            _frames.Remove(frameUid)
            controller.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' _disposed is set before the loop, so any nested call returns at once. Every frame still in
    ''' the window is unregistered, and only after that is the closed callback invoked, which lets
    ''' the manager forget this host.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True

        For Each frame In _window.GetFrames().ToList()
            RemoveFrame(frame)
        Next

        _frames.Clear()
        _frameControls.Clear()
        If _closed IsNot Nothing Then _closed(Me)
    End Sub

End Class

''' <summary>
''' Selection item that wraps a protected entity; ToString falls back to a fixed caption when the
''' wrapped entity is Nothing.
''' </summary>
Friend NotInheritable Class BridgeSectionReadOnlyEntity
    Friend Sub New(sourceEntity As TD.Entities.DwgEntity)
        Me.Entity = sourceEntity
    End Sub

    Friend ReadOnly Property Entity As TD.Entities.DwgEntity

    Public Overrides Function ToString() As String
        If Entity IsNot Nothing Then Return Entity.EntityName
        Return "Элемент сечения"
    End Function
End Class

Friend NotInheritable Class BridgeSectionDrawingLayer
    Inherits TD.Layer.DrawingLayer

    ''' <summary>
    ''' Protected entities, each paired in _proxies with exactly one proxy object, so the same
    ''' entity always resolves to the same proxy.
    ''' </summary>
    Private ReadOnly _protectedEntities As HashSet(Of TD.Entities.DwgEntity)
    Private ReadOnly _proxies As New Dictionary(Of TD.Entities.DwgEntity, BridgeSectionReadOnlyEntity)()
    Private ReadOnly _selectionSet As BridgeSectionSelectionSet

    Friend Sub New(name As String, protectedEntities As IEnumerable(Of TD.Entities.DwgEntity))
        MyBase.New(name)
        If protectedEntities Is Nothing Then
            _protectedEntities = New HashSet(Of TD.Entities.DwgEntity)()
        Else
            _protectedEntities = New HashSet(Of TD.Entities.DwgEntity)(protectedEntities)
        End If
        For Each entity In _protectedEntities
            _proxies(entity) = New BridgeSectionReadOnlyEntity(entity)
        Next
        ' The wrapper gets this layer and the base layer's own selection set, and the SelectionSet
        ' override returns that wrapper.
        _selectionSet = New BridgeSectionSelectionSet(Me, MyBase.SelectionSet)
    End Sub

    Public Overrides ReadOnly Property SelectionSet As Topomatic.Cad.View.SelectionSet
        Get
            Return _selectionSet
        End Get
    End Property

    Friend Function IsProtected(entity As TD.Entities.DwgEntity) As Boolean
        Return entity IsNot Nothing AndAlso _protectedEntities.Contains(entity)
    End Function

    ''' <summary>
    ''' Rebuilds both collections from scratch; Nothing items are skipped, and duplicates are
    ''' skipped because HashSet.Add returns False for them.
    ''' </summary>
    Friend Sub ReplaceProtectedEntities(entities As IEnumerable(Of TD.Entities.DwgEntity))
        _protectedEntities.Clear()
        _proxies.Clear()
        If entities IsNot Nothing Then
            For Each entity In entities
                If entity IsNot Nothing AndAlso _protectedEntities.Add(entity) Then
                    _proxies(entity) = New BridgeSectionReadOnlyEntity(entity)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' A proxy passes through unchanged, and a sub-entity is resolved to its owner. A protected
    ''' entity becomes its proxy, and anything else is returned as given.
    ''' </summary>
    Friend Function ResolveSelectionObject(item As Object) As Object
        Dim proxy = TryCast(item, BridgeSectionReadOnlyEntity)
        If proxy IsNot Nothing Then Return proxy

        Dim entity = TryCast(item, TD.Entities.DwgEntity)
        If entity Is Nothing Then
            Dim subEntity = TryCast(item, TD.DwgSubEntity)
            If subEntity IsNot Nothing Then entity = subEntity.Owner
        End If
        Dim result As BridgeSectionReadOnlyEntity = Nothing
        If entity IsNot Nothing AndAlso _proxies.TryGetValue(entity, result) Then
            Return result
        End If
        Return item
    End Function

    ''' <summary>
    ''' Inverse of ResolveSelectionObject: it yields the real entity for a proxy, an entity or a
    ''' sub-entity, and Nothing for any other object.
    ''' </summary>
    Friend Function ResolveEntity(item As Object) As TD.Entities.DwgEntity
        Dim proxy = TryCast(item, BridgeSectionReadOnlyEntity)
        If proxy IsNot Nothing Then Return proxy.Entity

        Dim entity = TryCast(item, TD.Entities.DwgEntity)
        If entity IsNot Nothing Then Return entity
        Dim subEntity = TryCast(item, TD.DwgSubEntity)
        Return If(subEntity Is Nothing, Nothing, subEntity.Owner)
    End Function

    ''' <summary>
    ''' The base highlighting receives the wrapped entity instead of the proxy.
    ''' </summary>
    Protected Overrides Sub OnHilightObject(pen As Topomatic.Cad.Foundation.CadPen, obj As Object)
        Dim proxy = TryCast(obj, BridgeSectionReadOnlyEntity)
        MyBase.OnHilightObject(pen, If(proxy Is Nothing, obj, proxy.Entity))
    End Sub

End Class
