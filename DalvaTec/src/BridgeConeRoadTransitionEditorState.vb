' Holds two data carriers for the road transition editor. The first is a request describing a CAD
' action by kind, target index, guide side and optional guide points; the second is the editor's
' form state, with its text fields and row lists. Each keeps its lists apart from outside
' references: the request copies its guide points both in and out, and the state copies its rows
' in Clone.
Option Strict On
Option Explicit On

Imports System.Collections.Generic

Friend NotInheritable Class BridgeConeRoadTransitionCadRequest

    Public Sub New(ByVal kind As BridgeConeRoadTransitionCadRequestKind,
                   ByVal targetIndex As Integer,
                   ByVal guideSide As BridgeConeRoadTransitionGuideSide,
                   Optional ByVal fullGuide As IEnumerable(Of BridgeConeDesignPoint) = Nothing)
        _Kind = kind
        _TargetIndex = targetIndex
        _GuideSide = guideSide
        ' The guide sequence is read once into a private list, so later changes to the source do
        ' not reach the request; a Nothing argument stays Nothing.
        fullGuideValue = If(fullGuide Is Nothing, Nothing, fullGuide.ToList())
    End Sub

    Public ReadOnly Property Kind As BridgeConeRoadTransitionCadRequestKind
    Public ReadOnly Property TargetIndex As Integer
    Public ReadOnly Property GuideSide As BridgeConeRoadTransitionGuideSide

    Private ReadOnly fullGuideValue As List(Of BridgeConeDesignPoint)

    Public ReadOnly Property FullGuide As List(Of BridgeConeDesignPoint)
        Get
            ' Each read returns a new list, so callers can change it without affecting the
            ' request.
            Return If(fullGuideValue Is Nothing, Nothing, fullGuideValue.ToList())
        End Get
    End Property

End Class

Friend NotInheritable Class BridgeConeRoadTransitionEditorState

    ''' <summary>
    ''' Each row is an Object array. The lists start empty rather than Nothing, although Clone also
    ''' accepts Nothing.
    ''' </summary>
    Public Property TargetRows As New List(Of Object())()
    Public Property LeftGuideRows As New List(Of Object())()
    Public Property RightGuideRows As New List(Of Object())()
    Public Property LeftCrestIndexText As String = String.Empty
    Public Property RightCrestIndexText As String = String.Empty
    Public Property LeftExtentText As String = String.Empty
    Public Property RightExtentText As String = String.Empty
    Public Property Enabled As Boolean
    Public Property SelectedTabIndex As Integer
    Public Property SelectedTargetRow As Integer
    Public Property GuideSide As BridgeConeRoadTransitionGuideSide

    Public Function Clone() As BridgeConeRoadTransitionEditorState
        Return New BridgeConeRoadTransitionEditorState With {
            .TargetRows = CloneRows(TargetRows),
            .LeftGuideRows = CloneRows(LeftGuideRows),
            .RightGuideRows = CloneRows(RightGuideRows),
            .LeftCrestIndexText = LeftCrestIndexText,
            .RightCrestIndexText = RightCrestIndexText,
            .LeftExtentText = LeftExtentText,
            .RightExtentText = RightExtentText,
            .Enabled = Enabled,
            .SelectedTabIndex = SelectedTabIndex,
            .SelectedTargetRow = SelectedTargetRow,
            .GuideSide = GuideSide
        }
    End Function

    Private Shared Function CloneRows(ByVal source As List(Of Object())) As List(Of Object())
        Return If(source Is Nothing, Nothing,
            source.Select(Function(row As Object())
                              ' Array.Clone copies each row array shallowly: the arrays are new,
                              ' but the objects in their cells are shared with the source.
                              Return If(row Is Nothing, Nothing, CType(row.Clone(), Object()))
                          End Function).ToList())
    End Function

End Class
