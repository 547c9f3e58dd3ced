' Holds the drawing geometry of one beam row section as immutable objects: a row with its parts,
' each part with closed contours of 2D view points, and an overall U/V bounding box. Callers build
' the innermost objects first: contours, then parts, then bounds, and finally the row geometry
' that takes them all. Each constructor that receives a sequence copies it into a list wrapped
' read-only, so later changes to the caller's sequence do not reach these objects.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.ObjectModel

#Disable Warning BC42376, BC42105, BC42106, BC31091, BC36043, BC42353, BC36716

Namespace DrawingCore
Friend NotInheritable Class BeamRowSectionGeometry
    Private ReadOnly partsValue As ReadOnlyCollection(Of BeamRowSectionPart)

    Friend Sub New(rowNumber As Integer, parts As IEnumerable(Of BeamRowSectionPart), bounds As BeamRowSectionBounds)
        ' Both arguments are checked before any property is assigned, so an invalid call throws
        ' before any state is set.
        If parts Is Nothing Then
            Throw New ArgumentNullException(NameOf(parts))
        End If
        If bounds Is Nothing Then
            Throw New ArgumentNullException(NameOf(bounds))
        End If

        Me.RowNumber = rowNumber
        ' ToList copies the sequence once at construction, and the ReadOnlyCollection wrapper
        ' stops callers from changing Parts through a cast to IList.
        partsValue = New ReadOnlyCollection(Of BeamRowSectionPart)(DirectCast(parts.ToList(), IList(Of BeamRowSectionPart)))
        Me.Bounds = bounds
    End Sub

    Friend ReadOnly Property RowNumber As Integer

    Friend ReadOnly Property Parts As IReadOnlyList(Of BeamRowSectionPart)
        Get
            Return partsValue
        End Get
    End Property

    Friend ReadOnly Property Bounds As BeamRowSectionBounds

End Class

Friend NotInheritable Class BeamRowSectionPart
    Private ReadOnly contoursValue As ReadOnlyCollection(Of BeamRowSectionContour)

    ''' <summary>
    ''' Unlike the row constructor, contours is not checked here, so a Nothing sequence makes ToList
    ''' throw ArgumentNullException; the U range is stored as given without checking its order.
    ''' </summary>
    Friend Sub New(rawElementId As String, spanNumber As Integer, rowNumber As Integer, axisRawId As String, contours As IEnumerable(Of BeamRowSectionContour), minimumU As Double, maximumU As Double, ByVal topMarkerStart As ViewPoint2, ByVal topMarkerEnd As ViewPoint2)
        Me.RawElementId = rawElementId
        Me.SpanNumber = spanNumber
        Me.RowNumber = rowNumber
        Me.AxisRawId = axisRawId
        contoursValue = New ReadOnlyCollection(Of BeamRowSectionContour)(DirectCast(contours.ToList(), IList(Of BeamRowSectionContour)))
        Me.MinimumU = minimumU
        Me.MaximumU = maximumU
        Me.TopMarkerStart = topMarkerStart
        Me.TopMarkerEnd = topMarkerEnd
    End Sub

    Friend ReadOnly Property RawElementId As String

    Friend ReadOnly Property SpanNumber As Integer

    Friend ReadOnly Property RowNumber As Integer

    Friend ReadOnly Property AxisRawId As String

    Friend ReadOnly Property Contours As IReadOnlyList(Of BeamRowSectionContour)
        Get
            Return contoursValue
        End Get
    End Property

    Friend ReadOnly Property MinimumU As Double

    Friend ReadOnly Property MaximumU As Double
    Friend ReadOnly Property TopMarkerStart As ViewPoint2
    Friend ReadOnly Property TopMarkerEnd As ViewPoint2
End Class

Friend NotInheritable Class BeamRowSectionContour
    Private ReadOnly pointsValue As ReadOnlyCollection(Of ViewPoint2)

    Friend Sub New(points As IEnumerable(Of ViewPoint2))
        ' The copied points keep their input order, and an empty sequence gives an empty contour.
        pointsValue = New ReadOnlyCollection(Of ViewPoint2)(DirectCast(points.ToList(), IList(Of ViewPoint2)))
    End Sub

    Friend ReadOnly Property Points As IReadOnlyList(Of ViewPoint2)
        Get
            Return pointsValue
        End Get
    End Property

    ''' <summary>
    ''' Reports True for every contour, whatever its points, including an empty contour.
    ''' </summary>
    Friend ReadOnly Property Closed As Boolean
        Get
            Return True
        End Get
    End Property

End Class

Friend NotInheritable Class BeamRowSectionBounds
    ''' <summary>
    ''' The four limits are stored as given; nothing checks that each minimum is at most its
    ''' maximum.
    ''' </summary>
    Friend Sub New(minimumU As Double, maximumU As Double, minimumV As Double, maximumV As Double)
        Me.MinimumU = minimumU
        Me.MaximumU = maximumU
        Me.MinimumV = minimumV
        Me.MaximumV = maximumV
    End Sub

    Friend ReadOnly Property MinimumU As Double

    Friend ReadOnly Property MaximumU As Double

    Friend ReadOnly Property MinimumV As Double

    Friend ReadOnly Property MaximumV As Double

End Class
End Namespace
#Enable Warning BC42376, BC42105, BC42106, BC31091, BC36043, BC42353, BC36716
