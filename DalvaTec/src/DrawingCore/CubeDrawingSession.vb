' Keeps the current state of a cuboid drawing in one State object: the model, two scales, an
' offset for each dimension, the style and the title fields. Every replaced State goes onto an
' undo stack. Each setter validates its input and compares it with the current State. Only when
' something differs does it build a new State and pass it to PushState, so an edit that changes
' nothing leaves no undo entry. CaptureSnapshot exports the state, while the snapshot constructor
' and ApplySnapshot import one. There is no redo; Undo pops the previous State.
Imports System.Collections.Generic
Imports System.Linq

Namespace DrawingCore
Public NotInheritable Class CubeDrawingSession
    ''' <summary>
    ''' Holds previous states with the most recent on top; it grows by one per effective change and
    ''' shrinks only through Undo.
    ''' </summary>
    Private ReadOnly _undo As New Stack(Of State)()
    ''' <summary>
    ''' Replaced as a whole and never mutated here, so the states kept on the undo stack stay as
    ''' they were.
    ''' </summary>
    Private _state As State

    Public Sub New(model As CuboidModel)
        If model Is Nothing Then
            Throw New ArgumentNullException(NameOf(model))
        End If

        ' All three keys must exist because GetDimensionOffset and SetDimensionOffset index the
        ' dictionary directly; each starts at a zero offset.
        Dim offsets As New Dictionary(Of String, PaperPoint2)(StringComparer.Ordinal) From {
            {CubeDimensionIds.Width, New PaperPoint2(0.0, 0.0)},
            {CubeDimensionIds.Height, New PaperPoint2(0.0, 0.0)},
            {CubeDimensionIds.Depth, New PaperPoint2(0.0, 0.0)}
        }

        ' Starts with scales 10 and 20, the default style and default title fields; this first
        ' state has no undo entry.
        _state = New State(model, 10.0, 20.0, offsets, CubeDrawingStyle.CreateDefault(), New CubeDrawingTitleFields())
    End Sub

    ''' <summary>
    ''' Restores a saved drawing without adding an undo entry; CopyOffsets supplies fresh point
    ''' copies.
    ''' </summary>
    Public Sub New(snapshot As CubeDrawingSnapshot)
        If snapshot Is Nothing Then
            Throw New ArgumentNullException(NameOf(snapshot))
        End If

        _state = New State(
            snapshot.Model,
            snapshot.OrthoScale,
            snapshot.IsoScale,
            snapshot.CopyOffsets(),
            snapshot.Style,
            snapshot.TitleFields)
    End Sub

    Public ReadOnly Property Model As CuboidModel
        Get
            Return _state.Model
        End Get
    End Property

    Public ReadOnly Property OrthoScale As Double
        Get
            Return _state.OrthoScale
        End Get
    End Property

    Public ReadOnly Property IsoScale As Double
        Get
            Return _state.IsoScale
        End Get
    End Property

    Public ReadOnly Property Style As CubeDrawingStyle
        Get
            Return _state.Style
        End Get
    End Property

    Public ReadOnly Property TitleFields As CubeDrawingTitleFields
        Get
            Return _state.TitleFields
        End Get
    End Property

    Public Sub SetModel(model As CuboidModel)
        SetParameters(model, _state.OrthoScale, _state.IsoScale)
    End Sub

    Public Sub SetScales(orthoScale As Double, isoScale As Double)
        SetParameters(_state.Model, orthoScale, isoScale)
    End Sub

    ''' <summary>
    ''' Model and both scales change as one step, so a combined edit is undone by a single Undo.
    ''' </summary>
    Public Sub SetParameters(model As CuboidModel, orthoScale As Double, isoScale As Double)
        If model Is Nothing Then
            Throw New ArgumentNullException(NameOf(model))
        End If

        ValidateScale(orthoScale, NameOf(orthoScale))
        ValidateScale(isoScale, NameOf(isoScale))

        ' Models are compared by width, height and depth only, so a new instance with the same
        ' sizes and unchanged scales neither pushes nor replaces the stored model.
        If Not ModelsEqual(model, _state.Model) OrElse
           orthoScale <> _state.OrthoScale OrElse
           isoScale <> _state.IsoScale Then
            PushState(New State(model, orthoScale, isoScale, _state.Offsets, _state.Style, _state.TitleFields))
        End If
    End Sub

    Public Sub SetDimensionOffset(dimensionId As String, offset As PaperPoint2)
        CubeDimensionIds.Validate(dimensionId)
        If offset Is Nothing Then
            Throw New ArgumentNullException(NameOf(offset))
        End If

        ' Validate has limited the key to the three ids that every State's dictionary holds.
        Dim previous = _state.Offsets(dimensionId)
        ' Only the changed key is replaced in a copy of the dictionary, leaving the previous
        ' State's dictionary on the undo stack untouched.
        If previous.X <> offset.X OrElse previous.Y <> offset.Y Then
            Dim offsets As New Dictionary(Of String, PaperPoint2)(_state.Offsets, StringComparer.Ordinal)
            offsets(dimensionId) = offset
            PushState(New State(_state.Model, _state.OrthoScale, _state.IsoScale, offsets, _state.Style, _state.TitleFields))
        End If
    End Sub

    Public Sub SetStyle(style As CubeDrawingStyle)
        If style Is Nothing Then
            Throw New ArgumentNullException(NameOf(style))
        End If

        SetAppearance(style, _state.TitleFields)
    End Sub

    Public Sub SetTitleFields(titleFields As CubeDrawingTitleFields)
        If titleFields Is Nothing Then
            Throw New ArgumentNullException(NameOf(titleFields))
        End If

        SetAppearance(_state.Style, titleFields)
    End Sub

    ''' <summary>
    ''' Style and title fields are replaced together as one undoable step; SemanticallyEquals means
    ''' a different instance with identical values is ignored.
    ''' </summary>
    Public Sub SetAppearance(style As CubeDrawingStyle, titleFields As CubeDrawingTitleFields)
        If style Is Nothing Then
            Throw New ArgumentNullException(NameOf(style))
        End If
        If titleFields Is Nothing Then
            Throw New ArgumentNullException(NameOf(titleFields))
        End If

        If Not _state.Style.SemanticallyEquals(style) OrElse
           Not _state.TitleFields.SemanticallyEquals(titleFields) Then
            PushState(New State(_state.Model, _state.OrthoScale, _state.IsoScale, _state.Offsets, style, titleFields))
        End If
    End Sub

    ''' <summary>
    ''' The snapshot constructor validates again and copies the offset points, so later session
    ''' edits do not reach the snapshot's offsets.
    ''' </summary>
    Public Function CaptureSnapshot() As CubeDrawingSnapshot
        Return New CubeDrawingSnapshot(_state.Model, _state.OrthoScale, _state.IsoScale, _state.Offsets, _state.Style, _state.TitleFields)
    End Function

    ''' <summary>
    ''' Unlike the snapshot constructor, this records an undo entry, and only when some value
    ''' differs from the current state.
    ''' </summary>
    Friend Sub ApplySnapshot(snapshot As CubeDrawingSnapshot)
        If snapshot Is Nothing Then
            Throw New ArgumentNullException(NameOf(snapshot))
        End If

        If Not CaptureSnapshot().SemanticallyEquals(snapshot) Then
            PushState(New State(
                snapshot.Model,
                snapshot.OrthoScale,
                snapshot.IsoScale,
                snapshot.CopyOffsets(),
                snapshot.Style,
                snapshot.TitleFields))
        End If
    End Sub

    Public Function GetDimensionOffset(dimensionId As String) As PaperPoint2
        CubeDimensionIds.Validate(dimensionId)
        Return _state.Offsets(dimensionId)
    End Function

    ''' <summary>
    ''' Returns the model size times 1000; for example, a Width of 0.12 gives 120. Case Else can
    ''' only be Depth because Validate ran first.
    ''' </summary>
    Public Function GetDimensionValue(dimensionId As String) As Double
        CubeDimensionIds.Validate(dimensionId)
        Select Case dimensionId
            Case CubeDimensionIds.Width
                Return _state.Model.Width * 1000.0
            Case CubeDimensionIds.Height
                Return _state.Model.Height * 1000.0
            Case Else
                Return _state.Model.Depth * 1000.0
        End Select
    End Function

    ''' <summary>
    ''' Returns False and changes nothing when the stack is empty.
    ''' </summary>
    Public Function Undo() As Boolean
        If _undo.Count = 0 Then
            Return False
        End If

        _state = _undo.Pop()
        Return True
    End Function

    ''' <summary>
    ''' Pushing the old State before replacing it makes each Undo return exactly the step before.
    ''' </summary>
    Private Sub PushState(nextState As State)
        _undo.Push(_state)
        _state = nextState
    End Sub

    ''' <summary>
    ''' Rejects zero, negative, NaN and infinite values; for example, 0 and -1 both throw.
    ''' </summary>
    Private Shared Sub ValidateScale(value As Double, parameterName As String)
        If value <= 0.0 OrElse Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New ArgumentException("Знаменатель масштаба должен быть конечным положительным числом.", parameterName)
        End If
    End Sub

    Private Shared Function ModelsEqual(left As CuboidModel, right As CuboidModel) As Boolean
        Return left.Width = right.Width AndAlso
               left.Height = right.Height AndAlso
               left.Depth = right.Depth
    End Function

    ''' <summary>
    ''' Holds one session step. The constructor copies the offsets into a new ordinal dictionary so
    ''' that no caller's dictionary is shared, but the PaperPoint2 references inside it are reused.
    ''' </summary>
    Private NotInheritable Class State
        Public ReadOnly Model As CuboidModel
        Public ReadOnly OrthoScale As Double
        Public ReadOnly IsoScale As Double
        Public ReadOnly Offsets As Dictionary(Of String, PaperPoint2)
        Public ReadOnly Style As CubeDrawingStyle
        Public ReadOnly TitleFields As CubeDrawingTitleFields

        Public Sub New(
            model As CuboidModel,
            orthoScale As Double,
            isoScale As Double,
            offsets As IDictionary(Of String, PaperPoint2),
            style As CubeDrawingStyle,
            titleFields As CubeDrawingTitleFields)

            Me.Model = model
            Me.OrthoScale = orthoScale
            Me.IsoScale = isoScale
            Me.Offsets = New Dictionary(Of String, PaperPoint2)(offsets, StringComparer.Ordinal)
            Me.Style = style
            Me.TitleFields = titleFields
        End Sub
    End Class
End Class
End Namespace
