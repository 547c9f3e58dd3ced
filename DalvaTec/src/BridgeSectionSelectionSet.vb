' Wraps another selection set so that selection in a bridge-section drawing layer works on the
' objects the layer resolves. It also keeps protected entities from being erased, transformed, put
' on the clipboard, property-edited or given grips. Each per-object call first passes its argument
' through the layer's ResolveEntity or ResolveSelectionObject, then forwards it to the inner set.
' Hit-test and frame queries call the inner set with no filter, resolve each hit, and only then
' apply the caller's predicate. Every protection check goes through SelectedProtectedEntities,
' which rescans the inner selection on each call, so the answers always follow the inner set's
' current state.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View
Imports Topomatic.Dwg.Entities
Imports Topomatic.Stg

Friend NotInheritable Class BridgeSectionSelectionSet
    Inherits SelectionSet

    ''' <summary>
    ''' Maps raw items to entities and selection objects, and decides which entities are protected.
    ''' </summary>
    Private ReadOnly _layer As BridgeSectionDrawingLayer
    ''' <summary>
    ''' Holds the actual selection state; this class stores none of its own and delegates storage
    ''' and most operations here.
    ''' </summary>
    Private ReadOnly _inner As SelectionSet

    Friend Sub New(ByVal layer As BridgeSectionDrawingLayer, ByVal inner As SelectionSet)
        MyBase.New(layer)
        _layer = layer
        _inner = inner
    End Sub

    Public Overrides ReadOnly Property Count() As Integer
        Get
            ' Counts by enumerating this set, so the result is the number of distinct non-null
            ' resolved objects, not the inner count. For example, three inner items that resolve
            ' to one object count as 1, and every call walks the whole inner selection.
            Return Enumerable.Cast(Of Object)(Me).Count()
        End Get
    End Property

    Public Overrides ReadOnly Property SupportClipboard() As Boolean
        Get
            ' Requires both that no selected entity is protected and that the inner set supports
            ' the feature; the other Support properties below follow the same rule.
            Return Not HasProtectedSelection() AndAlso _inner.SupportClipboard
        End Get
    End Property

    Public Overrides ReadOnly Property SupportCopyTransform() As Boolean
        Get
            Return Not HasProtectedSelection() AndAlso _inner.SupportCopyTransform
        End Get
    End Property

    Public Overrides ReadOnly Property SupportDragAndDrop() As Boolean
        Get
            Return Not HasProtectedSelection() AndAlso _inner.SupportDragAndDrop
        End Get
    End Property

    Public Overrides ReadOnly Property SupportTransform() As Boolean
        Get
            Return Not HasProtectedSelection() AndAlso _inner.SupportTransform
        End Get
    End Property

    Public Overrides Sub Clear()
        _inner.Clear()
    End Sub

    Public Overrides Sub [Erase]()
        ' Collected before erasing so the same list can be used to restore the selection
        ' afterwards.
        Dim protectedEntities = SelectedProtectedEntities()
        ' Deselecting protected entities first keeps them out of the inner Erase.
        For Each entity In protectedEntities
            _inner.Select(entity, False)
        Next
        Try
            _inner.Erase()
        Finally
            ' Runs even if Erase throws; the IsOwned check avoids re-selecting an entity the inner
            ' set no longer owns.
            For Each entity In protectedEntities
                If _inner.IsOwned(entity) Then _inner.Select(entity, True)
            Next
        End Try
    End Sub

    Public Overrides Sub GetObjectsByFrame(ByVal mode As Topomatic.Cad.View.Hints.FrameSelectType, ByVal rect As RectangleD, ByVal match As Predicate(Of Object), ByVal action As Action(Of Object))
        ' Passes no filter to the inner call so the caller's predicate sees resolved objects
        ' rather than raw items; items that resolve to Nothing are dropped.
        _inner.GetObjectsByFrame(mode, rect, Nothing,
                                 Sub(item)
                                     Dim resolved = _layer.ResolveSelectionObject(item)
                                     If resolved Is Nothing Then Return
                                     If match Is Nothing OrElse match(resolved) Then action(resolved)
                                 End Sub)
    End Sub

    Public Overrides Sub GetObjectsByPolygon(ByVal mode As Topomatic.Cad.View.Hints.FrameSelectType, ByVal pointsList As List(Of Vector2D), ByVal match As Predicate(Of Object), ByVal action As Action(Of Object))
        ' Same resolve-then-filter pattern as the frame query.
        _inner.GetObjectsByPolygon(mode, pointsList, Nothing,
                                   Sub(item)
                                       Dim resolved = _layer.ResolveSelectionObject(item)
                                       If resolved Is Nothing Then Return
                                       If match Is Nothing OrElse match(resolved) Then action(resolved)
                                   End Sub)
    End Sub

    Public Overrides Function IsOwned(ByVal obj As Object) As Boolean
        Dim entity = _layer.ResolveEntity(obj)
        ' When ResolveEntity gives Nothing, the original object goes to the inner set unchanged;
        ' the other per-object members use the same fallback.
        Return _inner.IsOwned(If(TryCast(entity, Object), obj))
    End Function

    Public Overrides Function IsSelected(ByVal obj As Object) As Boolean
        Dim entity = _layer.ResolveEntity(obj)
        Return _inner.IsSelected(If(TryCast(entity, Object), obj))
    End Function

    Public Overrides Function IsEnable(ByVal obj As Object) As Boolean
        Dim entity = _layer.ResolveEntity(obj)
        Return _inner.IsEnable(If(TryCast(entity, Object), obj))
    End Function

    Public Overrides Sub [Select](ByVal item As Object, ByVal bFlag As Boolean)
        Dim entity = _layer.ResolveEntity(item)
        _inner.Select(If(TryCast(entity, Object), item), bFlag)
    End Sub

    Public Overrides Sub [Select](ByVal items As IEnumerable, ByVal bFlag As Boolean)
        ' BeginSelect and EndSelect bracket the whole batch, and the Finally makes sure EndSelect
        ' runs on the early return or on an exception.
        BeginSelect()
        Try
            ' A null sequence clears the entire selection whatever bFlag is, instead of doing
            ' nothing.
            If items Is Nothing Then
                Clear()
                Return
            End If

            For Each item In items
                [Select](item, bFlag)
            Next
        Finally
            EndSelect()
        End Try
    End Sub

    Public Overrides Function SupportCopyProperties(ByVal obj As Object) As Boolean
        Dim entity = _layer.ResolveEntity(obj)
        ' A protected entity reports no support even when the inner set would allow it.
        Return Not _layer.IsProtected(entity) AndAlso _inner.SupportCopyProperties(If(TryCast(entity, Object), obj))
    End Function

    Public Overrides Function SupportPasteProperties(ByVal obj As Object, ByVal data As StgNode) As Boolean
        Dim entity = _layer.ResolveEntity(obj)
        Return Not _layer.IsProtected(entity) AndAlso _inner.SupportPasteProperties(If(TryCast(entity, Object), obj), data)
    End Function

    Public Overrides Sub CopyProperties(ByVal obj As Object, ByVal data As StgNode)
        Dim entity = _layer.ResolveEntity(obj)
        ' Protected entities are skipped silently here, unlike GetTransformData and Transform,
        ' which throw.
        If _layer.IsProtected(entity) Then Return
        _inner.CopyProperties(If(TryCast(entity, Object), obj), data)
    End Sub

    Public Overrides Sub PasteProperties(ByVal obj As Object, ByVal data As StgNode)
        Dim entity = _layer.ResolveEntity(obj)
        If _layer.IsProtected(entity) Then Return
        _inner.PasteProperties(If(TryCast(entity, Object), obj), data)
    End Sub

    Public Overrides Function GetTransformData() As Object
        ' Throws instead of returning empty data, so callers should check SupportTransform first.
        If HasProtectedSelection() Then Throw New NotSupportedException()
        Return _inner.GetTransformData()
    End Function

    Public Overrides Sub PaintTransformData(ByVal data As Object, ByVal pen As Topomatic.Cad.Foundation.CadPen)
        ' Painting is forwarded without any protection check.
        _inner.PaintTransformData(data, pen)
    End Sub

    Public Overrides Sub Transform(ByVal data As Object, ByVal transformMatrix As Matrix, ByVal copy As Boolean)
        If HasProtectedSelection() Then Throw New NotSupportedException()
        _inner.Transform(data, transformMatrix, copy)
    End Sub

    Protected Overrides Function GetClipboardData() As Topomatic.Stg.IStgSerializable
        ' Same guard as the property, so protected selections cannot reach the inner clipboard
        ' code.
        If Not SupportClipboard Then Throw New NotSupportedException()
        ' The clipboard methods are Protected on the inner set's type, so they are reached by
        ' reflection rather than called directly.
        Return DirectCast(InvokeInnerClipboardMethod("GetClipboardData", Type.EmptyTypes, Nothing), Topomatic.Stg.IStgSerializable)
    End Function

    Protected Overrides Sub PaintClipboardData(ByVal data As Topomatic.Stg.IStgSerializable, ByVal pen As Topomatic.Cad.Foundation.CadPen)
        If Not SupportClipboard Then Throw New NotSupportedException()
        InvokeInnerClipboardMethod("PaintClipboardData", New Type() {GetType(Topomatic.Stg.IStgSerializable), GetType(Topomatic.Cad.Foundation.CadPen)}, New Object() {data, pen})
    End Sub

    Protected Overrides Sub AddClipboardData(ByVal data As Topomatic.Stg.IStgSerializable, ByVal transformMatrix As Topomatic.Cad.Foundation.Matrix, ByVal basePoint As Topomatic.Cad.Foundation.Vector3D, ByVal [select] As Boolean)
        If Not SupportClipboard Then Throw New NotSupportedException()
        InvokeInnerClipboardMethod("AddClipboardData", New Type() {GetType(Topomatic.Stg.IStgSerializable), GetType(Topomatic.Cad.Foundation.Matrix), GetType(Topomatic.Cad.Foundation.Vector3D), GetType(Boolean)}, New Object() {data, transformMatrix, basePoint, [select]})
    End Sub

    Private Function InvokeInnerClipboardMethod(ByVal name As String, ByVal parameterTypes() As Type, ByVal arguments() As Object) As Object
        ' Looks up a non-public instance method with exactly these parameter types on the inner
        ' set's runtime type.
        Dim method = _inner.GetType().GetMethod(name, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic, Nothing, parameterTypes, Nothing)
        ' A missing method fails loudly, naming the inner type and the method.
        If method Is Nothing Then Throw New MissingMethodException(_inner.GetType().FullName, name)
        ' An exception raised inside the target comes back wrapped by reflection in a
        ' TargetInvocationException.
        Return method.Invoke(_inner, arguments)
    End Function

    Private Function HasProtectedSelection() As Boolean
        ' Builds the full list only to test whether it is empty, so the cost grows with the size
        ' of the inner selection.
        Return SelectedProtectedEntities().Count > 0
    End Function

    ''' <summary>
    ''' Walks the inner selection and returns each protected entity once, even if several items
    ''' resolve to it, in order of first appearance.
    ''' </summary>
    Private Function SelectedProtectedEntities() As List(Of DwgEntity)
        Dim entities As New List(Of DwgEntity)
        For Each item In _inner
            Dim entity = _layer.ResolveEntity(item)
            If _layer.IsProtected(entity) AndAlso Not entities.Contains(entity) Then entities.Add(entity)
        Next
        Return entities
    End Function

    Public Overrides Iterator Function GetEnumerator() As IEnumerator
        ' The HashSet drops repeats when several inner items resolve to one object; null
        ' resolutions are skipped.
        Dim yielded = New HashSet(Of Object)()
        For Each item In _inner
            Dim resolved = _layer.ResolveSelectionObject(item)
            If resolved IsNot Nothing AndAlso yielded.Add(resolved) Then
                Yield resolved
            End If
        Next
    End Function

    Public Overrides Iterator Function GetObjectsAtPoint(ByVal point As Vector3D, ByVal match As Predicate(Of Object), ByVal waitTimeOut As Integer) As IEnumerable(Of KeyValuePair(Of Double, Object))
        ' Keeps the Key from the inner hit as is and replaces the value with its resolved object;
        ' unlike GetEnumerator, duplicates are not removed.
        For Each item In _inner.GetObjectsAtPoint(point, Nothing, waitTimeOut)
            Dim resolved = _layer.ResolveSelectionObject(item.Value)
            If resolved IsNot Nothing AndAlso (match Is Nothing OrElse match(resolved)) Then Yield New KeyValuePair(Of Double, Object)(item.Key, resolved)
        Next
    End Function

    Public Overrides Iterator Function GetObjectsAtRay(ByVal ray As Ray3D, ByVal match As Predicate(Of Object), ByVal waitTimeOut As Integer) As IEnumerable(Of KeyValuePair(Of Double, Object))
        ' Same as the point query, with the inner ray hits as the source.
        For Each item In _inner.GetObjectsAtRay(ray, Nothing, waitTimeOut)
            Dim resolved = _layer.ResolveSelectionObject(item.Value)
            If resolved IsNot Nothing AndAlso (match Is Nothing OrElse match(resolved)) Then Yield New KeyValuePair(Of Double, Object)(item.Key, resolved)
        Next
    End Function

    Public Overrides Iterator Function GetObjectsAtFrustum(ByVal frustum As BoundingFrustum, ByVal match As Predicate(Of Object), ByVal waitTimeOut As Integer) As IEnumerable(Of KeyValuePair(Of Vector3D, Object))
        ' Same as the point query, except that the Key here is a Vector3D.
        For Each item In _inner.GetObjectsAtFrustum(frustum, Nothing, waitTimeOut)
            Dim resolved = _layer.ResolveSelectionObject(item.Value)
            If resolved IsNot Nothing AndAlso (match Is Nothing OrElse match(resolved)) Then Yield New KeyValuePair(Of Vector3D, Object)(item.Key, resolved)
        Next
    End Function

    Public Overrides Iterator Function GetSelectable() As IEnumerable
        ' Removes duplicates the same way GetEnumerator does.
        Dim yielded = New HashSet(Of Object)()
        For Each item In _inner.GetSelectable()
            Dim resolved = _layer.ResolveSelectionObject(item)
            If resolved IsNot Nothing AndAlso yielded.Add(resolved) Then
                Yield resolved
            End If
        Next
    End Function

    Public Overrides Iterator Function GetObjectGrips(ByVal obj As Object) As IEnumerable(Of Topomatic.Cad.View.IGrip)
        Dim entity = _layer.ResolveEntity(obj)
        ' A protected entity yields no grips, so it cannot be edited through them; Return inside
        ' an iterator ends the sequence empty.
        If _layer.IsProtected(entity) Then Return
        For Each grip In _inner.GetObjectGrips(If(TryCast(entity, Object), obj))
            Yield grip
        Next
    End Function
End Class
