' Holds the data an annotation workspace is built on: drawing settings, the annotation document
' and a list of element choices, exposed through IProjectionAnnotationWorkspaceBasis. The
' constructor rejects any Nothing argument and any Nothing entry in the choices, so readers of the
' properties need no null checks.
Imports System.Collections.ObjectModel

Friend NotInheritable Class ProjectionAnnotationWorkspaceBasis
    Implements IProjectionAnnotationWorkspaceBasis

    Private ReadOnly choicesValue As ReadOnlyCollection(
        Of DrawingCore.ProjectionElementChoice)

    Friend Sub New(
        ByVal settings As DrawingCore.ProjectionDrawingSettings,
        ByVal annotations As DrawingCore.ProjectionAnnotationDocument,
        ByVal choices As IEnumerable(Of DrawingCore.ProjectionElementChoice))
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
        If annotations Is Nothing Then Throw New ArgumentNullException(NameOf(annotations))
        If choices Is Nothing Then Throw New ArgumentNullException(NameOf(choices))

        ' ToList copies the sequence once. Later changes to the caller's collection do not reach
        ' Choices, and a lazy query is evaluated only here.
        Dim choiceList As List(Of DrawingCore.ProjectionElementChoice) =
            choices.ToList()
        If choiceList.Any(Function(item) item Is Nothing) Then
            Throw New ArgumentException(
                "Список элементов содержит пустое значение.",
                NameOf(choices))
        End If
        Me.Settings = settings
        Me.Annotations = annotations
        ' The ReadOnlyCollection wraps the private copy, so consumers cannot add or remove
        ' choices.
        Me.choicesValue = New ReadOnlyCollection(Of DrawingCore.ProjectionElementChoice)(
            choiceList)

    End Sub

    Public ReadOnly Property Settings As DrawingCore.ProjectionDrawingSettings Implements IProjectionAnnotationWorkspaceBasis.Settings

    Public ReadOnly Property Annotations As DrawingCore.ProjectionAnnotationDocument Implements IProjectionAnnotationWorkspaceBasis.Annotations

    Public ReadOnly Property Choices As IReadOnlyList(
        Of DrawingCore.ProjectionElementChoice) Implements IProjectionAnnotationWorkspaceBasis.Choices
        Get
            Return Me.choicesValue
        End Get
    End Property

End Class
