' Defines the data exchanged with the projection views editor: a sorted, duplicate-free set of
' beam rows with diagnostic text, and three event argument types for a view link toggle, an
' implicit unlink of views with a global scale change, and adding or removing a view by id. Each
' event argument type has Cancel and ErrorMessage properties for a handler to veto the change. The
' link toggle and unlink arguments also let a handler supply replacement views.
Imports DalvaTec.DrawingCore


Friend NotInheritable Class ProjectionBeamRowAvailability
    Public Sub New(rowsValue As IEnumerable(Of Integer), diagnosticValue As String)
        If rowsValue Is Nothing Then Throw New ArgumentNullException(NameOf(rowsValue))
        ' Rows are deduplicated and sorted ascending into a new list, so input {3, 1, 3} gives
        ' Rows = {1, 3}.
        _Rows = New System.Collections.ObjectModel.ReadOnlyCollection(Of Integer)(rowsValue.Distinct().OrderBy(Function(value) value).ToList())
        ' A null diagnostic becomes an empty string, so Diagnostic is never Nothing.
        _Diagnostic = If(diagnosticValue, String.Empty)
    End Sub
    Public ReadOnly Property Rows As IReadOnlyList(Of Integer)
    Public ReadOnly Property Diagnostic As String
End Class

Friend NotInheritable Class ProjectionViewLinkToggleEventArgs
    Inherits EventArgs
    Friend Sub New(currentViewValue As ProjectionViewSettings, candidateViewValue As ProjectionViewSettings)
        _CurrentView = currentViewValue
        _CandidateView = candidateViewValue
    End Sub
    Friend ReadOnly Property CurrentView As ProjectionViewSettings
    Friend ReadOnly Property CandidateView As ProjectionViewSettings
    ''' <summary>
    ''' Unlike the unlink arguments, ReplacementView has no default and stays Nothing unless a
    ''' handler sets it.
    ''' </summary>
    Friend Property ReplacementView As ProjectionViewSettings
    Friend Property Cancel As Boolean
    Friend Property ErrorMessage As String
End Class

Friend NotInheritable Class ProjectionViewImplicitUnlinkEventArgs
    Inherits EventArgs

    Friend Sub New(currentViewsValue As IEnumerable(Of ProjectionViewSettings), candidateViewsValue As IEnumerable(Of ProjectionViewSettings),
                   currentGlobalScaleValue As Double, candidateGlobalScaleValue As Double)
        ' Both sequences are copied with ToList, so a null sequence throws here.
        _CurrentViews = New System.Collections.ObjectModel.ReadOnlyCollection(Of ProjectionViewSettings)(currentViewsValue.ToList())
        _CandidateViews = New System.Collections.ObjectModel.ReadOnlyCollection(Of ProjectionViewSettings)(candidateViewsValue.ToList())
        _CurrentGlobalScale = currentGlobalScaleValue
        _CandidateGlobalScale = candidateGlobalScaleValue
        ' ReplacementViews defaults to the candidate list, so a handler that leaves it unchanged
        ' accepts the candidate views.
        ReplacementViews = CandidateViews
    End Sub

    Friend ReadOnly Property CurrentViews As IReadOnlyList(Of ProjectionViewSettings)
    Friend ReadOnly Property CandidateViews As IReadOnlyList(Of ProjectionViewSettings)
    Friend ReadOnly Property CurrentGlobalScale As Double
    Friend ReadOnly Property CandidateGlobalScale As Double
    Friend Property ReplacementViews As IReadOnlyList(Of ProjectionViewSettings)
    Friend Property Cancel As Boolean
    Friend Property ErrorMessage As String

End Class

Friend NotInheritable Class ProjectionViewCollectionChangeEventArgs
    Inherits EventArgs

    Friend Sub New(viewIdValue As String, isRemovalValue As Boolean)
        ' Both Nothing and an empty id are rejected with an ArgumentException.
        If String.IsNullOrEmpty(viewIdValue) Then
            Throw New ArgumentException("Идентификатор вида не задан.", NameOf(viewIdValue))
        End If

        _ViewId = viewIdValue
        _IsRemoval = isRemovalValue
    End Sub

    Friend ReadOnly Property ViewId As String
    Friend ReadOnly Property IsRemoval As Boolean
    Friend Property Cancel As Boolean
    Friend Property ErrorMessage As String

End Class
