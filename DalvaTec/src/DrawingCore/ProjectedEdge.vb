' Immutable result of projecting one box edge: the two view-space end points, whether the edge is
' hidden, and optionally the model vertices it came from plus an id. CubeProjector.Project fills
' every field, with an id such as "0-1" built from vertex indexes. When a visible duplicate
' replaces a hidden entry, the kept edge carries the replacing edge's source data.
Option Strict On
Option Explicit On

Imports System

Namespace DrawingCore
    Public NotInheritable Class ProjectedEdge
        Private _A As ViewPoint2
        Private _B As ViewPoint2
        Private _IsHidden As Boolean
        Private _SourceA As ModelPoint3
        Private _SourceB As ModelPoint3
        Private _SourceId As String

        ''' <summary>
        ''' Leaves SourceA, SourceB and SourceId as Nothing, so readers of those properties must
        ''' allow null.
        ''' </summary>
        Public Sub New(a As ViewPoint2, b As ViewPoint2, isHidden As Boolean)
            Me.New(a, b, isHidden, Nothing, Nothing, Nothing)
        End Sub

        Public Sub New(a As ViewPoint2,
                       b As ViewPoint2,
                       isHidden As Boolean,
                       sourceA As ModelPoint3,
                       sourceB As ModelPoint3,
                       sourceId As String)
            ' Only the projected end points are required; the source fields are stored as given,
            ' including Nothing.
            If a Is Nothing Then
                Throw New ArgumentNullException("a")
            End If
            If b Is Nothing Then
                Throw New ArgumentNullException("b")
            End If

            _A = a
            _B = b
            _IsHidden = isHidden
            _SourceA = sourceA
            _SourceB = sourceB
            _SourceId = sourceId
        End Sub

        Public ReadOnly Property A As ViewPoint2
            Get
                Return _A
            End Get
        End Property

        Public ReadOnly Property B As ViewPoint2
            Get
                Return _B
            End Get
        End Property

        Public ReadOnly Property IsHidden As Boolean
            Get
                Return _IsHidden
            End Get
        End Property

        Public ReadOnly Property SourceA As ModelPoint3
            Get
                Return _SourceA
            End Get
        End Property

        Public ReadOnly Property SourceB As ModelPoint3
            Get
                Return _SourceB
            End Get
        End Property

        Public ReadOnly Property SourceId As String
            Get
                Return _SourceId
            End Get
        End Property
    End Class
End Namespace
