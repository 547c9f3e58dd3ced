' Adapts one page of a WorkingDrawingBookSession to the generic annotation workspace host
' contract. CaptureBasis takes the book's editor state for the page and wraps it in a basis object
' that records this host as its owner. The other interface members unwrap their argument through
' NativeState or NativeCandidate, which throw unless the object was made by this same host over
' this same book, and then delegate to the book. Candidates built from a basis are wrapped the
' same way, so a basis must come from this host's CaptureBasis and a candidate from its
' BuildCandidate.
Imports DalvaTec.DrawingCore

Friend NotInheritable Class WorkingDrawingBookAnnotationHost
    Implements IProjectionAnnotationWorkspaceHost

    ''' <summary>
    ''' Every operation delegates to this session; the page id is used only when capturing state,
    ''' since the other calls carry state explicitly.
    ''' </summary>
    Private ReadOnly book As WorkingDrawingBookSession
    Private ReadOnly pageIdValue As String

    ''' <summary>
    ''' Both values are fixed here and cannot change, so one host always serves one page of one
    ''' book.
    ''' </summary>
    Friend Sub New(ByVal book As WorkingDrawingBookSession,
                   ByVal pageId As String)
        If book Is Nothing Then
            Throw New System.ArgumentNullException(NameOf(book))
        End If
        If String.IsNullOrWhiteSpace(pageId) Then
            Throw New System.ArgumentException("Не указан лист.", NameOf(pageId))
        End If

        Me.book = book
        Me.pageIdValue = pageId
    End Sub

    Friend ReadOnly Property PageId As String
        Get
            Return Me.pageIdValue
        End Get
    End Property

    Friend Function CaptureEditorState() As WorkingDrawingAnnotationEditorState
        Return Me.book.CaptureAnnotationEditorState(Me.pageIdValue)
    End Function

    Friend Sub ValidateEditorState(ByVal editorState As WorkingDrawingAnnotationEditorState)
        Me.book.ValidateAnnotationEditorState(editorState)
    End Sub

    Friend Function IsDefinitionCurrent(ByVal editorState As WorkingDrawingAnnotationEditorState) As Boolean
        Return Me.book.IsAnnotationEditorDefinitionCurrent(editorState)
    End Function

    ''' <summary>
    ''' Returns the book's native candidate, while the interface version below wraps it so that it
    ''' can be traced back to this host.
    ''' </summary>
    Friend Function BuildCandidate(
        ByVal editorState As WorkingDrawingAnnotationEditorState,
        ByVal annotations As ProjectionAnnotationDocument) As WorkingDrawingAnnotationCandidate
        Return Me.book.BuildAnnotationCandidate(editorState, annotations)
    End Function

    Friend Sub CommitCandidate(ByVal candidate As WorkingDrawingAnnotationCandidate)
        Me.book.CommitAnnotationCandidate(candidate)
    End Sub

    Friend Sub RefreshAll()
        Me.book.RefreshAll()
    End Sub

    ''' <summary>
    ''' Four checks reject a basis: wrong type, made by another host, no state, or state owned by
    ''' another book. A basis from a second host over the same book and page still fails the second
    ''' check, even though its state's owner matches.
    ''' </summary>
    Friend Function NativeState(ByVal basis As IProjectionAnnotationWorkspaceBasis) As WorkingDrawingAnnotationEditorState
        Dim nativeBasis = TryCast(basis, WorkingDrawingBookAnnotationBasis)
        If nativeBasis Is Nothing _
            OrElse Not Object.ReferenceEquals(nativeBasis.OwnerHost, Me) _
            OrElse nativeBasis.NativeState Is Nothing _
            OrElse Not Object.ReferenceEquals(nativeBasis.NativeState.Owner, Me.book) Then
            Throw New System.InvalidOperationException("Состояние редактора принадлежит другому комплекту.")
        End If

        Return nativeBasis.NativeState
    End Function

    ''' <summary>
    ''' Same four checks as NativeState, applied to candidates, so a candidate from another host or
    ''' book is refused before the book commits it.
    ''' </summary>
    Friend Function NativeCandidate(ByVal candidate As IProjectionAnnotationWorkspaceCandidate) As WorkingDrawingAnnotationCandidate
        Dim wrappedCandidate = TryCast(candidate, WorkingDrawingBookAnnotationCandidate)
        If wrappedCandidate Is Nothing _
            OrElse Not Object.ReferenceEquals(wrappedCandidate.OwnerHost, Me) _
            OrElse wrappedCandidate.NativeCandidate Is Nothing _
            OrElse Not Object.ReferenceEquals(wrappedCandidate.NativeCandidate.Owner, Me.book) Then
            Throw New System.InvalidOperationException("Кандидат аннотаций принадлежит другому комплекту.")
        End If

        Return wrappedCandidate.NativeCandidate
    End Function

    ''' <summary>
    ''' The interface members are private, so outside callers reach them only through the interface,
    ''' where each argument is unwrapped and ownership-checked before the book sees it.
    ''' </summary>
    Private Function IProjectionAnnotationWorkspaceHost_CaptureBasis() As IProjectionAnnotationWorkspaceBasis _
        Implements IProjectionAnnotationWorkspaceHost.CaptureBasis
        Return New WorkingDrawingBookAnnotationBasis(Me, Me.CaptureEditorState())
    End Function

    Private Sub IProjectionAnnotationWorkspaceHost_ValidateBasis(ByVal basis As IProjectionAnnotationWorkspaceBasis) _
        Implements IProjectionAnnotationWorkspaceHost.ValidateBasis
        Me.ValidateEditorState(Me.NativeState(basis))
    End Sub

    Private Function IProjectionAnnotationWorkspaceHost_IsDefinitionCurrent(ByVal basis As IProjectionAnnotationWorkspaceBasis) As Boolean _
        Implements IProjectionAnnotationWorkspaceHost.IsDefinitionCurrent
        Return Me.IsDefinitionCurrent(Me.NativeState(basis))
    End Function

    Private Function IProjectionAnnotationWorkspaceHost_BuildCandidate(
        ByVal basis As IProjectionAnnotationWorkspaceBasis,
        ByVal annotations As ProjectionAnnotationDocument) As IProjectionAnnotationWorkspaceCandidate _
        Implements IProjectionAnnotationWorkspaceHost.BuildCandidate
        ' Wrapping with Me as owner is what lets CommitCandidate accept this candidate later.
        Return New WorkingDrawingBookAnnotationCandidate(Me, Me.BuildCandidate(Me.NativeState(basis), annotations))
    End Function

    Private Sub IProjectionAnnotationWorkspaceHost_CommitCandidate(ByVal candidate As IProjectionAnnotationWorkspaceCandidate) _
        Implements IProjectionAnnotationWorkspaceHost.CommitCandidate
        Me.CommitCandidate(Me.NativeCandidate(candidate))
    End Sub

    Private Sub IProjectionAnnotationWorkspaceHost_Refresh() _
        Implements IProjectionAnnotationWorkspaceHost.Refresh
        Me.RefreshAll()
    End Sub

End Class
''' <summary>
''' Pairs the captured native editor state with the host that captured it, and answers the
''' interface's settings, annotations and choices from a snapshot built once in the constructor.
''' </summary>
Friend NotInheritable Class WorkingDrawingBookAnnotationBasis
    Implements IProjectionAnnotationWorkspaceBasis

    Private ReadOnly snapshot As ProjectionAnnotationWorkspaceBasis

    Friend Sub New(ByVal ownerHostValue As WorkingDrawingBookAnnotationHost,
                   ByVal nativeStateValue As WorkingDrawingAnnotationEditorState)
        If ownerHostValue Is Nothing Then Throw New ArgumentNullException(NameOf(ownerHostValue))
        If nativeStateValue Is Nothing Then Throw New ArgumentNullException(NameOf(nativeStateValue))
        Me.OwnerHost = ownerHostValue
        Me.NativeState = nativeStateValue
        ' Reads Definition without a null check, so a state whose Definition is Nothing fails here
        ' with a null reference; the interface properties then read from this snapshot, not from
        ' NativeState.
        Me.snapshot = New ProjectionAnnotationWorkspaceBasis(
            nativeStateValue.Definition.Settings,
            nativeStateValue.Definition.Annotations,
            nativeStateValue.Choices)
    End Sub

    Friend ReadOnly Property OwnerHost As WorkingDrawingBookAnnotationHost

    Friend ReadOnly Property NativeState As WorkingDrawingAnnotationEditorState

    Public ReadOnly Property Settings As ProjectionDrawingSettings _
        Implements IProjectionAnnotationWorkspaceBasis.Settings
        Get
            Return Me.snapshot.Settings
        End Get
    End Property

    Public ReadOnly Property Annotations As ProjectionAnnotationDocument _
        Implements IProjectionAnnotationWorkspaceBasis.Annotations
        Get
            Return Me.snapshot.Annotations
        End Get
    End Property

    Public ReadOnly Property Choices As IReadOnlyList(Of ProjectionElementChoice) _
        Implements IProjectionAnnotationWorkspaceBasis.Choices
        Get
            Return Me.snapshot.Choices
        End Get
    End Property

End Class
''' <summary>
''' Wraps a native candidate together with the host that built it; Result, IsDisposed and Dispose
''' all forward to the native candidate, so the wrapper keeps no state of its own.
''' </summary>
Friend NotInheritable Class WorkingDrawingBookAnnotationCandidate
    Implements IProjectionAnnotationWorkspaceCandidate

    Friend Sub New(ByVal ownerHostValue As WorkingDrawingBookAnnotationHost,
                   ByVal nativeCandidateValue As WorkingDrawingAnnotationCandidate)
        If ownerHostValue Is Nothing Then Throw New ArgumentNullException(NameOf(ownerHostValue))
        If nativeCandidateValue Is Nothing Then Throw New ArgumentNullException(NameOf(nativeCandidateValue))
        Me.OwnerHost = ownerHostValue
        Me.NativeCandidate = nativeCandidateValue
    End Sub

    Friend ReadOnly Property OwnerHost As WorkingDrawingBookAnnotationHost

    Friend ReadOnly Property NativeCandidate As WorkingDrawingAnnotationCandidate

    Public ReadOnly Property Result As ProjectionSheetBuildResult _
        Implements IProjectionAnnotationWorkspaceCandidate.Result
        Get
            Return Me.NativeCandidate.Result
        End Get
    End Property

    Public ReadOnly Property IsDisposed As Boolean _
        Implements IProjectionAnnotationWorkspaceCandidate.IsDisposed
        Get
            Return Me.NativeCandidate.IsDisposed
        End Get
    End Property

    ''' <summary>
    ''' Disposing the wrapper disposes the native candidate, and IsDisposed then reports that
    ''' candidate's state.
    ''' </summary>
    Public Sub Dispose() _
        Implements IProjectionAnnotationWorkspaceCandidate.Dispose
        Me.NativeCandidate.Dispose()
    End Sub

End Class
