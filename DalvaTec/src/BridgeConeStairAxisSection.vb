' Holds the segments of an axis section as pairs of station and elevation, grouped into a finished
' list and a ground list. Each segment keeps its endpoints exactly as they were passed, with no
' ordering or range checks. The result copies both incoming lists before wrapping them read-only,
' so the caller can reuse or change its own lists afterwards without affecting the stored section.
Imports System.Collections.ObjectModel

Friend NotInheritable Class BridgeConeStairAxisSectionSegment
    Private ReadOnly firstStation As Double
    Private ReadOnly firstElevation As Double
    Private ReadOnly lastStation As Double
    Private ReadOnly lastElevation As Double

    ''' <summary>
    ''' Start and end are stored as given, and nothing checks that the start station comes before
    ''' the end station.
    ''' </summary>
    Friend Sub New(ByVal startStation As Double, ByVal startZ As Double, ByVal endStation As Double, ByVal endZ As Double)
        firstStation = startStation
        firstElevation = startZ
        lastStation = endStation
        lastElevation = endZ
    End Sub

    Friend ReadOnly Property StartStation As Double
        Get
            Return firstStation
        End Get
    End Property

    Friend ReadOnly Property StartZ As Double
        Get
            Return firstElevation
        End Get
    End Property

    Friend ReadOnly Property EndStation As Double
        Get
            Return lastStation
        End Get
    End Property

    Friend ReadOnly Property EndZ As Double
        Get
            Return lastElevation
        End Get
    End Property
End Class

Friend NotInheritable Class BridgeConeStairAxisSectionResult
    Private ReadOnly finished As ReadOnlyCollection(Of BridgeConeStairAxisSectionSegment)
    Private ReadOnly ground As ReadOnlyCollection(Of BridgeConeStairAxisSectionSegment)

    Friend Sub New(ByVal finishedSegments As List(Of BridgeConeStairAxisSectionSegment), ByVal groundSegments As List(Of BridgeConeStairAxisSectionSegment))
        ' Copying into a new list before AsReadOnly separates the result from the caller's list. A
        ' Nothing argument makes the List constructor throw ArgumentNullException.
        finished = New List(Of BridgeConeStairAxisSectionSegment)(finishedSegments).AsReadOnly()
        ground = New List(Of BridgeConeStairAxisSectionSegment)(groundSegments).AsReadOnly()
    End Sub

    Friend ReadOnly Property FinishedSegments As IReadOnlyList(Of BridgeConeStairAxisSectionSegment)
        Get
            Return finished
        End Get
    End Property

    Friend ReadOnly Property GroundSegments As IReadOnlyList(Of BridgeConeStairAxisSectionSegment)
        Get
            Return ground
        End Get
    End Property
End Class
