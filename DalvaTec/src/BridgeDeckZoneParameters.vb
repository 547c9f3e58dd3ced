' Holds one deck zone's settings: a new hyphen-free GUID id, region and slab references by id
' string, optional station bounds, leveling offsets and a layer list that starts empty.
Imports System
Imports System.Collections.Generic

Public Class BridgeDeckZoneParameters
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Name As String = String.Empty
    Public Property RegionId As String = String.Empty
    Public Property Support As BridgeDeckLayerSupport
    Public Property SlabId As String = String.Empty
    ''' <summary>
    ''' Both station bounds are nullable, so an unset bound is Nothing rather than zero.
    ''' </summary>
    Public Property StartStation As Double?
    Public Property EndStation As Double?
    Public Property LevelingStartOffset As Double
    Public Property LevelingEndOffset As Double
    Public Property Layers As List(Of BridgeDeckLayer) = New List(Of BridgeDeckLayer)()
End Class
