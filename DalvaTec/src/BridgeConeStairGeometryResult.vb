''' <summary>
''' Holds the computed geometry of one bridge-cone stair: its flights, landings, concrete body
''' wedges, rail segments, walking and bearing profiles, components, and the scalar figures and
''' support-check results. The constructors of the result, flight and landing classes are Friend, so
''' only code in the same assembly creates them. The collection properties return fixed list
''' instances that the producing code fills in place. Body wedges and rail segments take all their
''' values in their constructors and expose them read-only. Designed supports are different: the
''' whole collection is swapped through SetDesignedSupports, and DesignedSupports never returns
''' Nothing.
''' </summary>
Public NotInheritable Class BridgeConeStairGeometryResult
    ''' <summary>
    ''' Each list field is created once and never reassigned. Its property hands out this same
    ''' instance, so the producer adds items directly, and any reader sees later changes.
    ''' </summary>
    Private ReadOnly _Flights As New List(Of BridgeConeStairFlightGeometry)()
    Private ReadOnly _Landings As New List(Of BridgeConeStairLandingGeometry)()
    Private ReadOnly _BodyWedges As New List(Of BridgeConeStairBodyWedge)()
    Private ReadOnly _RailSegments As New List(Of BridgeConeStairRailGeometry)()
    Private ReadOnly _WalkingProfile As New List(Of BridgeConeDesignPoint)()
    Private ReadOnly _BearingProfile As New List(Of BridgeConeDesignPoint)()
    Private ReadOnly _Components As New List(Of BridgeConeStairComponentGeometry)()

    ''' <summary>
    ''' Friend, so code outside the assembly can read a result but cannot create one; every scalar
    ''' property starts at its type default until the producer sets it.
    ''' </summary>
    Friend Sub New()
    End Sub

    Public Property StairId As String
    Public Property Name As String
    Public Property Anchor As BridgeConeDesignPoint
    Public Property DirectionX As Double
    Public Property DirectionY As Double
    Public Property Width As Double
    Public Property StartSetback As Double
    Public ReadOnly Property Flights As List(Of BridgeConeStairFlightGeometry)
        Get
            Return Me._Flights
        End Get
    End Property
    Public ReadOnly Property Landings As List(Of BridgeConeStairLandingGeometry)
        Get
            Return Me._Landings
        End Get
    End Property
    Public ReadOnly Property BodyWedges As List(Of BridgeConeStairBodyWedge)
        Get
            Return Me._BodyWedges
        End Get
    End Property
    Public ReadOnly Property RailSegments As List(Of BridgeConeStairRailGeometry)
        Get
            Return Me._RailSegments
        End Get
    End Property
    Public ReadOnly Property WalkingProfile As List(Of BridgeConeDesignPoint)
        Get
            Return Me._WalkingProfile
        End Get
    End Property
    Public ReadOnly Property BearingProfile As List(Of BridgeConeDesignPoint)
        Get
            Return Me._BearingProfile
        End Get
    End Property
    Public ReadOnly Property Components As List(Of BridgeConeStairComponentGeometry)
        Get
            Return Me._Components
        End Get
    End Property

    ''' <summary>
    ''' ConstructionType, Note and the figures below are plain auto-properties with no validation.
    ''' Any consistency between them depends entirely on the code that fills the result.
    ''' </summary>
    Public Property ConstructionType As BridgeConeStairConstructionType
    Public Property Note As String

    ''' <summary>
    ''' Friend, so this count is visible only inside the assembly and is not part of the public
    ''' shape of the result.
    ''' </summary>
    Friend Property AssemblyPrimitiveCount As Integer


    Public Property ConcreteVolume As Double
    Public Property WalkingProfileRaise As Double
    Public Property CenterAvailableLength As Double


    Public Property BuiltLength As Double
    Public Property TerminalDrop As Double
    Public Property RequiresEndConnection As Boolean
    Public Property Warning As String

    Public Property SupportCheckStatus As BridgeConeStairSupportCheckStatus
    ''' <summary>
    ''' The class does not require KnownSupportSampleCount to stay within SupportSampleCount, or
    ''' KnownSupportBearingArea within SupportBearingArea. Whoever fills the result must keep each
    ''' pair consistent.
    ''' </summary>
    Public Property KnownSupportSampleCount As Integer
    Public Property SupportSampleCount As Integer
    Public Property SupportBearingArea As Double
    Public Property KnownSupportBearingArea As Double
    Public Property SupportCheckNote As String
    ''' <summary>
    ''' These four are Nullable(Of Double), so Nothing stays distinct from a measured 0.0. Readers
    ''' must check HasValue before using them.
    ''' </summary>
    Public Property MaximumCutDepth As Double?
    Public Property MaximumBearingGap As Double?
    Public Property MinimumSignedSupportClearance As Double?
    Public Property TerminalClearance As Double?


    ''' <summary>
    ''' The compiled and resolved profiles are Friend, so they are available to assembly code that
    ''' works with this result but are hidden from public consumers.
    ''' </summary>
    Friend Property DesignedCompiledProfile As BridgeConeStairCompiledProfile


    Friend Property DesignedResolvedProfile As BridgeConeStairResolvedProfile

    ''' <summary>
    ''' Starts as an empty read-only collection, so DesignedSupports returns an empty list rather
    ''' than Nothing, even if SetDesignedSupports is never called.
    ''' </summary>
    Private designedSupportSnapshot As Collections.ObjectModel.ReadOnlyCollection(Of BridgeConeStairDesignedSupportResult) = (New List(Of BridgeConeStairDesignedSupportResult)()).AsReadOnly()
    ''' <summary>
    ''' Exposed as IList, but the object behind it is a ReadOnlyCollection, so Add, Remove or
    ''' setting an item throws NotSupportedException. Changes must go through SetDesignedSupports.
    ''' </summary>
    Friend ReadOnly Property DesignedSupports As IList(Of BridgeConeStairDesignedSupportResult)
        Get
            Return Me.designedSupportSnapshot
        End Get
    End Property

    ''' <summary>
    ''' Replaces the whole snapshot with the collection passed in and does not copy it. A
    ''' ReadOnlyCollection wraps its source list, so edits to that list still show through. Passing
    ''' Nothing installs a fresh empty collection, which keeps DesignedSupports non-null.
    ''' </summary>
    Friend Sub SetDesignedSupports(values As Collections.ObjectModel.ReadOnlyCollection(Of BridgeConeStairDesignedSupportResult))
        Me.designedSupportSnapshot = If(values, (New List(Of BridgeConeStairDesignedSupportResult)()).AsReadOnly())
    End Sub
End Class

''' <summary>
''' One piece of the stair body, described by a top and a bottom ring of vertices plus a volume
''' supplied by the caller. Nothing here derives the volume from the vertices.
''' </summary>
Public NotInheritable Class BridgeConeStairBodyWedge
    ''' <summary>
    ''' Stores the two vertex lists by reference and does not copy them. The properties are
    ''' read-only, but the lists themselves can still be changed by the creator or by any reader.
    ''' </summary>
    Friend Sub New(topVertices As List(Of BridgeConeDesignPoint), bottomVertices As List(Of BridgeConeDesignPoint), volume As Double)
        _TopVertices = topVertices
        _BottomVertices = bottomVertices
        _Volume = volume
    End Sub

    Private ReadOnly _TopVertices As List(Of BridgeConeDesignPoint)
    Private ReadOnly _BottomVertices As List(Of BridgeConeDesignPoint)
    Private ReadOnly _Volume As Double
    Public ReadOnly Property TopVertices As List(Of BridgeConeDesignPoint)
        Get
            Return _TopVertices
        End Get
    End Property
    Public ReadOnly Property BottomVertices As List(Of BridgeConeDesignPoint)
        Get
            Return _BottomVertices
        End Get
    End Property

    Public ReadOnly Property Volume As Double
        Get
            Return _Volume
        End Get
    End Property

End Class

''' <summary>
''' One flight of the stair. It holds settable counts, distances and dimensions, plus its own
''' profile and wedge lists, which keep fixed instances like those on the result.
''' </summary>
Public NotInheritable Class BridgeConeStairFlightGeometry
    Friend Sub New()
    End Sub

    Private _FlightIndex As Integer
    Private _RiserCount As Integer
    Private _InternalRiserCount As Integer
    Private _LandingTransitionCount As Integer
    Private _Rise As Double
    Private _TreadDepth As Double
    Private _StartDistance As Double
    Private _EndDistance As Double
    Private _SourceSegmentId As String
    Private _Mark As String
    Private _Thickness As Double
    ''' <summary>
    ''' These per-flight lists are separate instances from the result's WalkingProfile,
    ''' BearingProfile and BodyWedges. Filling one does not fill the other.
    ''' </summary>
    Private ReadOnly _WalkingProfile As New List(Of BridgeConeDesignPoint)()
    Private ReadOnly _BearingProfile As New List(Of BridgeConeDesignPoint)()
    Private ReadOnly _BodyWedges As New List(Of BridgeConeStairBodyWedge)()
    Public Property FlightIndex As Integer
        Get
            Return _FlightIndex
        End Get
        Set(value As Integer)
            _FlightIndex = value
        End Set
    End Property

    Public Property RiserCount As Integer
        Get
            Return _RiserCount
        End Get
        Set(value As Integer)
            _RiserCount = value
        End Set
    End Property

    Public Property InternalRiserCount As Integer
        Get
            Return _InternalRiserCount
        End Get
        Set(value As Integer)
            _InternalRiserCount = value
        End Set
    End Property

    Public Property LandingTransitionCount As Integer
        Get
            Return _LandingTransitionCount
        End Get
        Set(value As Integer)
            _LandingTransitionCount = value
        End Set
    End Property

    Public Property Rise As Double
        Get
            Return _Rise
        End Get
        Set(value As Double)
            _Rise = value
        End Set
    End Property

    Public Property TreadDepth As Double
        Get
            Return _TreadDepth
        End Get
        Set(value As Double)
            _TreadDepth = value
        End Set
    End Property

    Public Property StartDistance As Double
        Get
            Return _StartDistance
        End Get
        Set(value As Double)
            _StartDistance = value
        End Set
    End Property

    Public Property EndDistance As Double
        Get
            Return _EndDistance
        End Get
        Set(value As Double)
            _EndDistance = value
        End Set
    End Property

    Public Property SourceSegmentId As String
        Get
            Return _SourceSegmentId
        End Get
        Set(value As String)
            _SourceSegmentId = value
        End Set
    End Property

    Public Property Mark As String
        Get
            Return _Mark
        End Get
        Set(value As String)
            _Mark = value
        End Set
    End Property

    Public Property Thickness As Double
        Get
            Return _Thickness
        End Get
        Set(value As Double)
            _Thickness = value
        End Set
    End Property

    Public ReadOnly Property WalkingProfile As List(Of BridgeConeDesignPoint)
        Get
            Return _WalkingProfile
        End Get
    End Property

    Public ReadOnly Property BearingProfile As List(Of BridgeConeDesignPoint)
        Get
            Return _BearingProfile
        End Get
    End Property

    Public ReadOnly Property BodyWedges As List(Of BridgeConeStairBodyWedge)
        Get
            Return _BodyWedges
        End Get
    End Property
End Class

''' <summary>
''' One landing, with the same pattern as a flight: plain settable scalars and a fixed BodyWedges
''' list that the producer fills in place.
''' </summary>
Public NotInheritable Class BridgeConeStairLandingGeometry
    Friend Sub New()
    End Sub

    Private _Length As Double
    Private _Width As Double
    Private _StartDistance As Double
    Private _EndDistance As Double
    Private _TopElevation As Double
    Private _SourceSegmentId As String
    Private _Mark As String
    Private _Thickness As Double
    Private ReadOnly _BodyWedges As New List(Of BridgeConeStairBodyWedge)()
    Public Property Length As Double
        Get
            Return _Length
        End Get
        Set(value As Double)
            _Length = value
        End Set
    End Property

    Public Property Width As Double
        Get
            Return _Width
        End Get
        Set(value As Double)
            _Width = value
        End Set
    End Property

    Public Property StartDistance As Double
        Get
            Return _StartDistance
        End Get
        Set(value As Double)
            _StartDistance = value
        End Set
    End Property

    Public Property EndDistance As Double
        Get
            Return _EndDistance
        End Get
        Set(value As Double)
            _EndDistance = value
        End Set
    End Property

    Public Property TopElevation As Double
        Get
            Return _TopElevation
        End Get
        Set(value As Double)
            _TopElevation = value
        End Set
    End Property

    Public Property SourceSegmentId As String
        Get
            Return _SourceSegmentId
        End Get
        Set(value As String)
            _SourceSegmentId = value
        End Set
    End Property

    Public Property Mark As String
        Get
            Return _Mark
        End Get
        Set(value As String)
            _Mark = value
        End Set
    End Property

    Public Property Thickness As Double
        Get
            Return _Thickness
        End Get
        Set(value As Double)
            _Thickness = value
        End Set
    End Property

    Public ReadOnly Property BodyWedges As List(Of BridgeConeStairBodyWedge)
        Get
            Return _BodyWedges
        End Get
    End Property
End Class

''' <summary>
''' A single straight rail member between two points. All its values are set in the constructor and
''' exposed read-only.
''' </summary>
Public NotInheritable Class BridgeConeStairRailGeometry
    ''' <summary>
    ''' Public shortcut that delegates to the full constructor with both kinds set to Unknown,
    ''' OwnerIndex set to -1 and SectionSize equal to diameter. For example, New(a, b, 0.05)
    ''' produces Diameter 0.05, SectionSize 0.05, OwnerIndex -1.
    ''' </summary>
    Public Sub New(first As BridgeConeDesignPoint, last As BridgeConeDesignPoint, diameter As Double)
        Me.New(first, last, diameter, BridgeConeStairRailMemberKind.Unknown, BridgeConeStairRailOwnerKind.Unknown, -1, diameter)
    End Sub

    ''' <summary>
    ''' Friend, so member kind, owner and a separate section size can be set only from inside the
    ''' assembly. No argument is checked, and the points are stored as given.
    ''' </summary>
    Friend Sub New(first As BridgeConeDesignPoint, last As BridgeConeDesignPoint, diameter As Double, memberKind As BridgeConeStairRailMemberKind, ownerKind As BridgeConeStairRailOwnerKind, ownerIndex As Integer, sectionSize As Double)
        _First = first
        _Last = last
        _Diameter = diameter
        _MemberKind = memberKind
        _OwnerKind = ownerKind
        _OwnerIndex = ownerIndex
        _SectionSize = sectionSize
    End Sub
    Private ReadOnly _First As BridgeConeDesignPoint
    Private ReadOnly _Last As BridgeConeDesignPoint
    Private ReadOnly _Diameter As Double
    Private ReadOnly _MemberKind As BridgeConeStairRailMemberKind
    Private ReadOnly _OwnerKind As BridgeConeStairRailOwnerKind
    ''' <summary>
    ''' Index of the owning element, read together with OwnerKind. The public constructor stores -1
    ''' here alongside OwnerKind.Unknown.
    ''' </summary>
    Private ReadOnly _OwnerIndex As Integer
    ''' <summary>
    ''' Stored separately from Diameter. The two match only when the public constructor is used or
    ''' the caller passes equal values.
    ''' </summary>
    Private ReadOnly _SectionSize As Double

    Public ReadOnly Property First As BridgeConeDesignPoint
        Get
            Return _First
        End Get
    End Property

    Public ReadOnly Property Last As BridgeConeDesignPoint
        Get
            Return _Last
        End Get
    End Property

    Public ReadOnly Property Diameter As Double
        Get
            Return _Diameter
        End Get
    End Property

    Public ReadOnly Property MemberKind As BridgeConeStairRailMemberKind
        Get
            Return _MemberKind
        End Get
    End Property

    Public ReadOnly Property OwnerKind As BridgeConeStairRailOwnerKind
        Get
            Return _OwnerKind
        End Get
    End Property

    Public ReadOnly Property OwnerIndex As Integer
        Get
            Return _OwnerIndex
        End Get
    End Property

    Public ReadOnly Property SectionSize As Double
        Get
            Return _SectionSize
        End Get
    End Property
End Class
