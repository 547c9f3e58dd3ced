Option Strict On
Option Explicit On

''' <summary>
''' Монолитная плита в зонах, где слои уложены по балкам и отдельной верхней плиты нет.
''' </summary>
Public Class BridgeMonolithicSlabParameters
    Public Property Id As String
    Public Property Name As String
    Public Property RegionId As String
    Public Property StartStation As Double
    Public Property EndStation As Double

    ''' <summary>
    ''' Толщина плиты.
    ''' </summary>
    Public Property Thickness As Double

    ''' <summary>
    ''' Отступ верха плиты вниз от верха конструктивного слоя чистового покрытия.
    ''' </summary>
    Public Property TopOffsetFromFinishedDeck As Double
    Public Property SkewClipContour As List(Of BridgeDeckPlanPoint)

    ''' <summary>
    ''' Each new slab gets a fresh 32-hex-digit Id. JSON values replace these defaults on load.
    ''' Both stations start at zero, which validation rejects until EndStation exceeds
    ''' StartStation.
    ''' </summary>
    Public Sub New()
        Id = Guid.NewGuid().ToString("N")
        Name = String.Empty
        RegionId = String.Empty
        Thickness = 0.18
        SkewClipContour = New List(Of BridgeDeckPlanPoint)()
    End Sub
End Class
