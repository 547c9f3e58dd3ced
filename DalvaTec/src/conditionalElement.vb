' Holds one structural element's data together with its placement: element number, sub-pillar,
' row, column and pillar side. Every value is a plain read-write property with no validation,
' events or shared state.
Imports Topomatic.Acax.Export


Public Class conditionalElement
    Dim _numberElement As Integer
    Dim _numberSubPillar As Integer
    Dim _numberRow As Integer
    Dim _numberColl As Integer


    Dim _sideElement As Pillar.SidePillarElement
    Dim _dataElement As StructureElement
    ''' <summary>
    ''' The default constructor zeroes every index, sets the side to None and creates a fresh empty
    ''' StructureElement, so DataElement starts populated.
    ''' </summary>
    Public Sub New()
        _numberElement = 0
        _numberSubPillar = 0
        _numberRow = 0
        _numberColl = 0
        _sideElement = Pillar.SidePillarElement.None
        _dataElement = New StructureElement
    End Sub
    ''' <summary>
    ''' Only the number and data are set here. Sub-pillar, row and column stay at Integer's default
    ''' of 0. The side stays at the enum's zero value, which need not be None.
    ''' </summary>
    Public Sub New(Number As Integer, DataElement As StructureElement)
        _numberElement = Number
        _dataElement = DataElement
    End Sub

    Property NumberElement As Integer
        Get
            Return _numberElement
        End Get
        Set(value As Integer)
            _numberElement = value
        End Set
    End Property
    Property NumberSubPillar As Integer
        Get
            Return _numberSubPillar
        End Get
        Set(value As Integer)
            _numberSubPillar = value
        End Set
    End Property

    Property NumberRow As Integer
        Get
            Return _numberRow
        End Get
        Set(value As Integer)
            _numberRow = value
        End Set
    End Property

    Property NumberColl As Integer
        Get
            Return _numberColl
        End Get
        Set(value As Integer)
            _numberColl = value
        End Set
    End Property
    ''' <summary>
    ''' Any enum value is accepted, including None.
    ''' </summary>
    Property SideElement As Pillar.SidePillarElement
        Get
            Return _sideElement
        End Get
        Set(value As Pillar.SidePillarElement)
            _sideElement = value
        End Set
    End Property

    Property DataElement As StructureElement
        Get
            Return _dataElement
        End Get
        Set(value As StructureElement)
            _dataElement = value
        End Set
    End Property

End Class
