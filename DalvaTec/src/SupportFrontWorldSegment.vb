''' <summary>
''' Visible front-view edge in world coordinates, tagged with the owning support, element kind and
''' binding id; the constructor requires both endpoints, a positive owner and a non-blank binding
''' id, and the instance is read-only afterwards.
''' </summary>
Friend NotInheritable Class SupportFrontWorldSegment
    Friend Sub New(a As DrawingCore.ModelPoint3, b As DrawingCore.ModelPoint3, owner As Integer, kind As SupportPreviewElementKind, bindingId As String)
        If a Is Nothing Then
            Throw New ArgumentNullException(NameOf(a))
        End If
        If b Is Nothing Then
            Throw New ArgumentNullException(NameOf(b))
        End If
        If owner <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(owner))
        End If
        If String.IsNullOrWhiteSpace(bindingId) Then
            Throw New ArgumentException("Идентификатор видимого ребра не задан.", NameOf(bindingId))
        End If

        Me.A = a
        Me.B = b
        Me.Owner = owner
        Me.Kind = kind
        Me.BindingId = bindingId
    End Sub

    Friend ReadOnly Property A As DrawingCore.ModelPoint3
    Friend ReadOnly Property B As DrawingCore.ModelPoint3
    Friend ReadOnly Property Owner As Integer
    Friend ReadOnly Property Kind As SupportPreviewElementKind
    Friend ReadOnly Property BindingId As String
End Class
