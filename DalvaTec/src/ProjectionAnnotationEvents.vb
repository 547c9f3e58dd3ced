' Carries immutable data for the projection annotation editor: status message arguments for
' events, a grip that marks an annotation's anchor on a view at a paper point, and a guide line of
' paper points for re-picking an anchor. Each constructor checks its input and throws an argument
' exception on bad data, so every built object has only valid values. None of these types holds a
' link to the others.
Imports System.ComponentModel
Imports DalvaTec.DrawingCore

#Region "Event Args"

Friend NotInheritable Class ProjectionAnnotationStatusEventArgs
    Inherits EventArgs

    Friend Sub New(ByVal message As String, ByVal isError As Boolean)
        ' A null message is stored as String.Empty, so handlers can read Message without a null
        ' check.
        Me.Message = If(message, String.Empty)
        Me.IsError = isError
    End Sub

    Friend ReadOnly Property Message As String

    Friend ReadOnly Property IsError As Boolean

End Class

#End Region

#Region "Grips"

Friend NotInheritable Class ProjectionAnnotationAnchorGrip

    Friend Sub New(ByVal annotationId As String,
                   ByVal viewId As String,
                   ByVal kind As ProjectionAnnotationAnchorGripKind,
                   ByVal paperPoint As PaperPoint2)
        ' IsNullOrWhiteSpace rejects null, empty and blank ids alike; Kind is not checked, so any
        ' enum value is accepted.
        If String.IsNullOrWhiteSpace(annotationId) Then
            Throw New ArgumentException("Не задана аннотация привязки.", NameOf(annotationId))
        End If
        If String.IsNullOrWhiteSpace(viewId) Then
            Throw New ArgumentException("Не задан вид привязки.", NameOf(viewId))
        End If

        If paperPoint Is Nothing Then
            Throw New ArgumentNullException(NameOf(paperPoint))
        End If

        Me.AnnotationId = annotationId
        Me.ViewId = viewId
        Me.Kind = kind
        Me.PaperPoint = paperPoint
    End Sub

    Friend ReadOnly Property AnnotationId As String

    Friend ReadOnly Property ViewId As String

    Friend ReadOnly Property Kind As ProjectionAnnotationAnchorGripKind

    Friend ReadOnly Property PaperPoint As PaperPoint2

End Class

Friend NotInheritable Class ProjectionAnnotationAnchorRepickGuide

    Friend Sub New(ByVal points As IEnumerable(Of PaperPoint2))
        If points Is Nothing Then
            Throw New ArgumentNullException(NameOf(points))
        End If

        ' The sequence is enumerated once, into a new array, so later changes to the source
        ' sequence do not alter Points.
        Dim materializedPoints = points.ToArray()
        ' A single point fails, and so do three points with one Nothing among them, even though
        ' the message speaks only of the count.
        If materializedPoints.Length < 2 _
            OrElse materializedPoints.Any(Function(item) item Is Nothing) Then
            Throw New ArgumentException("Направляющая должна содержать не менее двух точек.", NameOf(points))
        End If

        Me.Points = materializedPoints
    End Sub

    Friend ReadOnly Property Points As IReadOnlyList(Of PaperPoint2)

End Class

#End Region
