' Holds a model's points in one serializable object: two two-element lists back the center and
' axis point properties, and two integer-keyed PointStructure dictionaries are exposed directly.
' Each point property reads or writes a fixed index, so both lists must keep exactly two entries.
Imports Topomatic.Cad.Foundation

<Serializable()>
Public Class PointsCollections
    ''' <summary>
    ''' Index 0 is the top center and index 1 the bottom; both start as default vectors, so reading
    ''' before setting returns defaults instead of failing.
    ''' </summary>
    Dim _centerPoint As New List(Of Vector3D) From {
            New Vector3D, New Vector3D}


    ''' <summary>
    ''' Index 0 is the axis start and index 1 the end.
    ''' </summary>
    Dim _axisPoints As New List(Of Vector3D) From {
             New Vector3D, New Vector3D}

    Dim _listPointModel As New Dictionary(Of Integer, PointStructure)
    Dim _listPointModelSecond As New Dictionary(Of Integer, PointStructure)


    ''' <summary>
    ''' Browsable(False), used on every property here, hides them from property grids.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property CenterTopPoint As Vector3D
        Get
            Return _centerPoint(0)
        End Get
        Set(value As Vector3D)
            _centerPoint(0) = value
        End Set
    End Property
    <System.ComponentModel.Browsable(False)>
    Public Property CenterBottomPoint As Vector3D
        Get
            Return _centerPoint(1)
        End Get
        Set(value As Vector3D)
            _centerPoint(1) = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property StartAxisPoint As Vector3D
        Get
            Return _axisPoints(0)
        End Get
        Set(value As Vector3D)
            _axisPoints(0) = value
        End Set
    End Property


    <System.ComponentModel.Browsable(False)>
    Public Property EndAxisPoint As Vector3D
        Get
            Return _axisPoints(1)
        End Get
        Set(value As Vector3D)
            _axisPoints(1) = value
        End Set
    End Property

    ''' <summary>
    ''' The getter hands out the live dictionary, so callers' edits change this object; the setter
    ''' swaps in a whole new one.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property ListPointModel() As Dictionary(Of Integer, PointStructure)
        Get
            Return _listPointModel
        End Get
        Set(ByVal Value As Dictionary(Of Integer, PointStructure))
            _listPointModel = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ListPointSecondModel() As Dictionary(Of Integer, PointStructure)
        Get
            Return _listPointModelSecond
        End Get
        Set(ByVal Value As Dictionary(Of Integer, PointStructure))
            _listPointModelSecond = Value
        End Set
    End Property

End Class
