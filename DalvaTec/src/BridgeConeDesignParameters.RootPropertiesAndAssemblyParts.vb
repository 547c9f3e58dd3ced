' Holds the data for bridge end cone designs: a display-only property bag for one cone, a root
' parameter object that is copied through Json.NET, and plain containers for stair parts.
' BridgeConeDesignParameters is the root. It owns the list of per-end cone parameters along with a
' terrain reference and numeric settings. Copies are made only by serialization: Clone writes the
' whole tree to a JSON string and reads it back through Deserialize. WithDraftStairs builds on
' Clone to make a variant without touching the source. The other classes are get/set containers
' whose setters store values as given.
Imports Newtonsoft.Json

''' <summary>
''' A flat, mostly text view of one cone, laid out for a PropertyGrid-style editor. Every property
''' carries Category, DisplayName and ReadOnly(True), so the grid groups them under four headings
''' and blocks editing there. Code can still assign through the public setters. The class holds no
''' logic or Json attributes and only mirrors values its caller assigns.
''' </summary>
Public NotInheritable Class BridgeConeDesignElementProperties
    Private _Name As String
    Private _Part As String
    Private _EndPosition As BridgeConeDesignEndPosition
    Private _SupportNumber As Integer
    Private _ApproachLength As Double
    Private _CrestDefinition As String
    Private _FrontSlopeRatio As Double
    Private _LeftSlopeRatio As Double
    Private _RightSlopeRatio As Double
    Private _CrestElevation As Double
    Private _CrestElevationDefinition As String
    Private _CrestElevationRange As String
    Private _TierOverrides As String
    Private _ProtectionLayers As String
    Private _Stairs As String
    Private _ToeTerrainConformance As String
    Private _SupportSubtraction As String

    <System.ComponentModel.Category("Конус")>
    <System.ComponentModel.DisplayName("Наименование")>
    <System.ComponentModel.ReadOnly(True)>
    Public Property Name As String
        Get
            Return Me._Name
        End Get
        Set(value As String)
            Me._Name = value
        End Set
    End Property

    <System.ComponentModel.Category("Конус")>
    <System.ComponentModel.DisplayName("Часть построения")>
    <System.ComponentModel.ReadOnly(True)>
    Public Property Part As String
        Get
            Return Me._Part
        End Get
        Set(value As String)
            Me._Part = value
        End Set
    End Property

    <System.ComponentModel.Category("Конус")>
    <System.ComponentModel.DisplayName("Крайняя опора")>
    <System.ComponentModel.ReadOnly(True)>
    Public Property EndPosition As BridgeConeDesignEndPosition
        Get
            Return Me._EndPosition
        End Get
        Set(value As BridgeConeDesignEndPosition)
            Me._EndPosition = value
        End Set
    End Property

    ''' <summary>
    ''' A plain integer with no link to EndPosition enforced here. CreateDefaults in the root class
    ''' pairs Start with support 1 and Finish with support 2.
    ''' </summary>
    <System.ComponentModel.Category("Конус")>
    <System.ComponentModel.DisplayName("Номер опоры")>
    <System.ComponentModel.ReadOnly(True)>
    Public Property SupportNumber As Integer
        Get
            Return Me._SupportNumber
        End Get
        Set(value As Integer)
            Me._SupportNumber = value
        End Set
    End Property

    ''' <summary>
    ''' The display name marks this value as metres; nothing converts or checks it.
    ''' </summary>
    <System.ComponentModel.Category("Геометрия")>
    <System.ComponentModel.DisplayName("Длина сопряжения, м")>
    <System.ComponentModel.ReadOnly(True)>
    Public Property ApproachLength As Double
        Get
            Return Me._ApproachLength
        End Get
        Set(value As Double)
            Me._ApproachLength = value
        End Set
    End Property

    <System.ComponentModel.Category("Геометрия")>
    <System.ComponentModel.DisplayName("Положение бровки")>
    <System.ComponentModel.ReadOnly(True)>
    Public Property CrestDefinition As String
        Get
            Return Me._CrestDefinition
        End Get
        Set(value As String)
            Me._CrestDefinition = value
        End Set
    End Property

    ''' <summary>
    ''' The display name reads 1:m, so the stored value is m alone. For a slope of 1:1.5, store 1.5,
    ''' not 0.667. The same holds for the left and right slopes below.
    ''' </summary>
    <System.ComponentModel.Category("Геометрия")>
    <System.ComponentModel.DisplayName("Торцевой откос 1:m")>
    <System.ComponentModel.ReadOnly(True)>
    Public Property FrontSlopeRatio As Double
        Get
            Return Me._FrontSlopeRatio
        End Get
        Set(value As Double)
            Me._FrontSlopeRatio = value
        End Set
    End Property

    <System.ComponentModel.Category("Геометрия")>
    <System.ComponentModel.DisplayName("Левый откос 1:m")>
    <System.ComponentModel.ReadOnly(True)>
    Public Property LeftSlopeRatio As Double
        Get
            Return Me._LeftSlopeRatio
        End Get
        Set(value As Double)
            Me._LeftSlopeRatio = value
        End Set
    End Property

    <System.ComponentModel.Category("Геометрия")>
    <System.ComponentModel.DisplayName("Правый откос 1:m")>
    <System.ComponentModel.ReadOnly(True)>
    Public Property RightSlopeRatio As Double
        Get
            Return Me._RightSlopeRatio
        End Get
        Set(value As Double)
            Me._RightSlopeRatio = value
        End Set
    End Property

    ''' <summary>
    ''' Labelled in metres. CrestElevationDefinition and CrestElevationRange beside it are free
    ''' text, and nothing here keeps the three consistent.
    ''' </summary>
    <System.ComponentModel.Category("Отметки")>
    <System.ComponentModel.DisplayName("Базовая ручная отметка, м")>
    <System.ComponentModel.ReadOnly(True)>
    Public Property CrestElevation As Double
        Get
            Return Me._CrestElevation
        End Get
        Set(value As Double)
            Me._CrestElevation = value
        End Set
    End Property

    <System.ComponentModel.Category("Отметки")>
    <System.ComponentModel.DisplayName("Источник отметок бровки")>
    <System.ComponentModel.ReadOnly(True)>
    Public Property CrestElevationDefinition As String
        Get
            Return Me._CrestElevationDefinition
        End Get
        Set(value As String)
            Me._CrestElevationDefinition = value
        End Set
    End Property

    <System.ComponentModel.Category("Отметки")>
    <System.ComponentModel.DisplayName("Диапазон отметок бровки, м")>
    <System.ComponentModel.ReadOnly(True)>
    Public Property CrestElevationRange As String
        Get
            Return Me._CrestElevationRange
        End Get
        Set(value As String)
            Me._CrestElevationRange = value
        End Set
    End Property

    ''' <summary>
    ''' All five composition entries are strings, so the grid shows whatever text the caller
    ''' formats; no list structure survives in this class.
    ''' </summary>
    <System.ComponentModel.Category("Состав")>
    <System.ComponentModel.DisplayName("Индивидуальные ярусы")>
    <System.ComponentModel.ReadOnly(True)>
    Public Property TierOverrides As String
        Get
            Return Me._TierOverrides
        End Get
        Set(value As String)
            Me._TierOverrides = value
        End Set
    End Property

    <System.ComponentModel.Category("Состав")>
    <System.ComponentModel.DisplayName("Слои укрепления")>
    <System.ComponentModel.ReadOnly(True)>
    Public Property ProtectionLayers As String
        Get
            Return Me._ProtectionLayers
        End Get
        Set(value As String)
            Me._ProtectionLayers = value
        End Set
    End Property

    <System.ComponentModel.Category("Состав")>
    <System.ComponentModel.DisplayName("Лестничные сходы")>
    <System.ComponentModel.ReadOnly(True)>
    Public Property Stairs As String
        Get
            Return Me._Stairs
        End Get
        Set(value As String)
            Me._Stairs = value
        End Set
    End Property

    <System.ComponentModel.Category("Состав")>
    <System.ComponentModel.DisplayName("Сопряжение подошвы с рельефом")>
    <System.ComponentModel.ReadOnly(True)>
    Public Property ToeTerrainConformance As String
        Get
            Return Me._ToeTerrainConformance
        End Get
        Set(value As String)
            Me._ToeTerrainConformance = value
        End Set
    End Property

    <System.ComponentModel.Category("Состав")>
    <System.ComponentModel.DisplayName("Вычитание существующей опоры")>
    <System.ComponentModel.ReadOnly(True)>
    Public Property SupportSubtraction As String
        Get
            Return Me._SupportSubtraction
        End Get
        Set(value As String)
            Me._SupportSubtraction = value
        End Set
    End Property

End Class

''' <summary>
''' The root of a cone design: global settings plus the Cones list. It has a public parameterless
''' constructor and public properties, so Json.NET can both write and rebuild it, and Clone relies
''' on that.
''' </summary>
Public NotInheritable Class BridgeConeDesignParameters
    Private _Version As Integer
    Private _TerrainSurfaceReference As String
    Private _BoundaryStep As Double
    Private _RadialSegmentCount As Integer
    Private _MaxRayLength As Double
    Private _DaylightTolerance As Double
    Private _Cones As List(Of BridgeConeEndDesignParameters)
    Private _StructureLineUids As List(Of Integer)
    Private _OwnedElementIds As List(Of String)

    ''' <summary>
    ''' Json.NET calls this constructor before applying a payload. Any member missing from the JSON
    ''' therefore keeps the value set here; for example, a payload without RadialSegmentCount yields
    ''' 24.
    ''' </summary>
    Public Sub New()
        ' Version is serialized with the rest, so Clone and Deserialize carry the number a payload
        ' holds rather than resetting it to 1.
        Me.Version = 1
        Me.TerrainSurfaceReference = String.Empty
        Me.BoundaryStep = 1.0R
        Me.RadialSegmentCount = 24
        Me.MaxRayLength = 150.0R
        Me.DaylightTolerance = 0.005R
        ' The lists start empty, not Nothing, so callers can Add at once, as CreateDefaults does.
        ' A payload holding an explicit JSON null for a list still sets that property to Nothing.
        Me.Cones = New List(Of BridgeConeEndDesignParameters)()
        Me.StructureLineUids = New List(Of Integer)()
        Me.OwnedElementIds = New List(Of String)()
    End Sub

    Public Property Version As Integer
        Get
            Return Me._Version
        End Get
        Set(value As Integer)
            Me._Version = value
        End Set
    End Property

    Public Property TerrainSurfaceReference As String
        Get
            Return Me._TerrainSurfaceReference
        End Get
        Set(value As String)
            Me._TerrainSurfaceReference = value
        End Set
    End Property

    Public Property BoundaryStep As Double
        Get
            Return Me._BoundaryStep
        End Get
        Set(value As Double)
            Me._BoundaryStep = value
        End Set
    End Property

    Public Property RadialSegmentCount As Integer
        Get
            Return Me._RadialSegmentCount
        End Get
        Set(value As Integer)
            Me._RadialSegmentCount = value
        End Set
    End Property

    Public Property MaxRayLength As Double
        Get
            Return Me._MaxRayLength
        End Get
        Set(value As Double)
            Me._MaxRayLength = value
        End Set
    End Property

    Public Property DaylightTolerance As Double
        Get
            Return Me._DaylightTolerance
        End Get
        Set(value As Double)
            Me._DaylightTolerance = value
        End Set
    End Property

    ''' <summary>
    ''' The setter replaces the whole list reference. Code holding the old list keeps editing a list
    ''' the instance no longer uses.
    ''' </summary>
    Public Property Cones As List(Of BridgeConeEndDesignParameters)
        Get
            Return Me._Cones
        End Get
        Set(value As List(Of BridgeConeEndDesignParameters))
            Me._Cones = value
        End Set
    End Property

    Public Property StructureLineUids As List(Of Integer)
        Get
            Return Me._StructureLineUids
        End Get
        Set(value As List(Of Integer))
            Me._StructureLineUids = value
        End Set
    End Property

    Public Property OwnedElementIds As List(Of String)
        Get
            Return Me._OwnedElementIds
        End Get
        Set(value As List(Of String))
            Me._OwnedElementIds = value
        End Set
    End Property

    ''' <summary>
    ''' Makes a deep copy by a JSON round trip: every public property is written out and read back
    ''' into new objects, so the copy shares no lists or cone instances with value. Data on nested
    ''' types that Json.NET does not serialize is lost in the copy. A Nothing input returns Nothing
    ''' directly instead of going through the serializer.
    ''' </summary>
    Public Shared Function Clone(value As BridgeConeDesignParameters) As BridgeConeDesignParameters
        If value Is Nothing Then
            Return Nothing
        End If

        Return BridgeConeDesignParameters.Deserialize(JsonConvert.SerializeObject(value))
    End Function

    ''' <summary>
    ''' A copy whose cone at coneIndex carries only the draft stair; this instance stays unchanged.
    ''' </summary>
    Friend Function WithDraftStairs(coneIndex As Integer, draft As BridgeConeStairDesignParameters) As BridgeConeDesignParameters
        ' Cloning first is what leaves Me unchanged. Writing to Me.Cones(coneIndex) directly would
        ' change the instance callers already hold.
        Dim result = Clone(Me)
        ' The whole Stairs list of that cone is replaced, so earlier stairs on it are dropped in
        ' the copy. Draft is stored by reference, not cloned, so later edits to draft show up in
        ' result. A coneIndex outside 0 to Cones.Count - 1 makes the List indexer throw
        ' ArgumentOutOfRangeException; with the two default cones only 0 and 1 work.
        result.Cones(coneIndex).Stairs = New List(Of BridgeConeStairDesignParameters) From {draft}
        Return result
    End Function

    ''' <summary>
    ''' Replace makes Json.NET create new collections and objects for payload values instead of
    ''' filling the ones the constructors already made. Under the default Auto setting, a list a
    ''' constructor pre-filled would get the payload's items appended after its own. Clone depends
    ''' on this so that copies match the source item for item.
    ''' </summary>
    Friend Shared Function Deserialize(payload As String) As BridgeConeDesignParameters
        ' Malformed JSON makes DeserializeObject throw. The JSON literal null returns Nothing,
        ' which callers must check before reading Cones.
        Return JsonConvert.DeserializeObject(Of BridgeConeDesignParameters)(
            payload,
            New JsonSerializerSettings() With {
                .ObjectCreationHandling = ObjectCreationHandling.Replace
            }
        )
    End Function

    ''' <summary>
    ''' Starts from the constructor defaults and adds exactly two cones in a fixed order. Cones(0)
    ''' is the Start end on support 1 and Cones(1) is the Finish end on support 2. Every other cone
    ''' setting is left as BridgeConeEndDesignParameters' own constructor sets it.
    ''' </summary>
    Public Shared Function CreateDefaults() As BridgeConeDesignParameters
        Dim parameters As BridgeConeDesignParameters = New BridgeConeDesignParameters()
        Dim startCone As BridgeConeEndDesignParameters = New BridgeConeEndDesignParameters() With {
            .Name = "Первый крайний конус",
            .EndPosition = BridgeConeDesignEndPosition.Start,
            .SupportNumber = 1
        }
        Dim finishCone As BridgeConeEndDesignParameters = New BridgeConeEndDesignParameters() With {
            .Name = "Последний крайний конус",
            .EndPosition = BridgeConeDesignEndPosition.Finish,
            .SupportNumber = 2
        }
        parameters.Cones.Add(startCone)
        parameters.Cones.Add(finishCone)
        Return parameters
    End Function
End Class

''' <summary>
''' Cross-section data for a stair part: a kind plus three dimensions. Nothing checks that
''' WallThickness fits within Width or Height, or that the dimensions are positive.
''' </summary>
Public NotInheritable Class BridgeConeStairSectionParameters
    Private _SectionKind As BridgeConeStairSectionKind
    Private _Width As Double
    Private _Height As Double
    Private _WallThickness As Double

    ''' <summary>
    ''' The kind is stored alongside the dimensions without deciding which of them apply. Every
    ''' field keeps its value whatever kind is chosen.
    ''' </summary>
    Public Property SectionKind As BridgeConeStairSectionKind
        Get
            Return Me._SectionKind
        End Get
        Set(value As BridgeConeStairSectionKind)
            Me._SectionKind = value
        End Set
    End Property

    Public Property Width As Double
        Get
            Return Me._Width
        End Get
        Set(value As Double)
            Me._Width = value
        End Set
    End Property

    Public Property Height As Double
        Get
            Return Me._Height
        End Get
        Set(value As Double)
            Me._Height = value
        End Set
    End Property

    Public Property WallThickness As Double
        Get
            Return Me._WallThickness
        End Get
        Set(value As Double)
            Me._WallThickness = value
        End Set
    End Property

End Class

''' <summary>
''' One run of steps, placed by StartStation. Nothing here derives totals from StepCount,
''' RiserHeight or TreadSpacing. A caller that needs the run's overall rise must multiply the values
''' itself, for example 10 steps at 0.15 give 1.5.
''' </summary>
Public NotInheritable Class BridgeConeStairAssemblyFlightParameters
    Private _StartStation As Double
    Private _StepCount As Integer
    Private _RiserHeight As Double
    Private _TreadSpacing As Double
    Private _StringerMark As String

    Public Property StartStation As Double
        Get
            Return Me._StartStation
        End Get
        Set(value As Double)
            Me._StartStation = value
        End Set
    End Property

    ''' <summary>
    ''' A zero or negative count is accepted as is. The class has no constructor, so an unset count
    ''' stays 0.
    ''' </summary>
    Public Property StepCount As Integer
        Get
            Return Me._StepCount
        End Get
        Set(value As Integer)
            Me._StepCount = value
        End Set
    End Property

    Public Property RiserHeight As Double
        Get
            Return Me._RiserHeight
        End Get
        Set(value As Double)
            Me._RiserHeight = value
        End Set
    End Property

    Public Property TreadSpacing As Double
        Get
            Return Me._TreadSpacing
        End Get
        Set(value As Double)
            Me._TreadSpacing = value
        End Set
    End Property

    ''' <summary>
    ''' StringerMark starts as Nothing until assigned, as do the Mark strings in the classes below.
    ''' </summary>
    Public Property StringerMark As String
        Get
            Return Me._StringerMark
        End Get
        Set(value As String)
            Me._StringerMark = value
        End Set
    End Property

End Class

''' <summary>
''' A landing placed by StartStation and Length along the stair, with TopElevation and Thickness
''' stored separately. Any bottom level must be worked out by the caller, for example a top of 5.0
''' with thickness 0.2 gives 4.8.
''' </summary>
Public NotInheritable Class BridgeConeStairAssemblyPlatformParameters
    Private _StartStation As Double
    Private _Length As Double
    Private _TopElevation As Double
    Private _Thickness As Double
    Private _Mark As String

    Public Property StartStation As Double
        Get
            Return Me._StartStation
        End Get
        Set(value As Double)
            Me._StartStation = value
        End Set
    End Property

    Public Property Length As Double
        Get
            Return Me._Length
        End Get
        Set(value As Double)
            Me._Length = value
        End Set
    End Property

    Public Property TopElevation As Double
        Get
            Return Me._TopElevation
        End Get
        Set(value As Double)
            Me._TopElevation = value
        End Set
    End Property

    Public Property Thickness As Double
        Get
            Return Me._Thickness
        End Get
        Set(value As Double)
            Me._Thickness = value
        End Set
    End Property

    Public Property Mark As String
        Get
            Return Me._Mark
        End Get
        Set(value As String)
            Me._Mark = value
        End Set
    End Property

End Class

''' <summary>
''' One support located by a single Station value. It has a footing described by bottom and top
''' sizes, so footings can be tapered, and an optional post.
''' </summary>
Public NotInheritable Class BridgeConeStairAssemblySupportParameters
    Private _Station As Double
    Private _FootingBottomElevation As Double
    Private _FootingHeight As Double
    Private _FootingBottomWidth As Double
    Private _FootingBottomLength As Double
    Private _FootingTopWidth As Double
    Private _FootingTopLength As Double
    Private _HasPost As Boolean
    Private _PostWidth As Double
    Private _PostDepth As Double
    Private _PostHeight As Double
    Private _Mark As String

    Public Property Station As Double
        Get
            Return Me._Station
        End Get
        Set(value As Double)
            Me._Station = value
        End Set
    End Property

    ''' <summary>
    ''' FootingBottomElevation and FootingHeight are kept apart. The footing top follows by adding
    ''' them, for example 3.0 plus 0.5 gives 3.5, and nothing here stores that sum.
    ''' </summary>
    Public Property FootingBottomElevation As Double
        Get
            Return Me._FootingBottomElevation
        End Get
        Set(value As Double)
            Me._FootingBottomElevation = value
        End Set
    End Property

    Public Property FootingHeight As Double
        Get
            Return Me._FootingHeight
        End Get
        Set(value As Double)
            Me._FootingHeight = value
        End Set
    End Property

    ''' <summary>
    ''' Bottom and top sizes are independent values. Equal pairs describe a straight-sided footing,
    ''' and no rule here requires the top to be the smaller one.
    ''' </summary>
    Public Property FootingBottomWidth As Double
        Get
            Return Me._FootingBottomWidth
        End Get
        Set(value As Double)
            Me._FootingBottomWidth = value
        End Set
    End Property

    Public Property FootingBottomLength As Double
        Get
            Return Me._FootingBottomLength
        End Get
        Set(value As Double)
            Me._FootingBottomLength = value
        End Set
    End Property

    Public Property FootingTopWidth As Double
        Get
            Return Me._FootingTopWidth
        End Get
        Set(value As Double)
            Me._FootingTopWidth = value
        End Set
    End Property

    Public Property FootingTopLength As Double
        Get
            Return Me._FootingTopLength
        End Get
        Set(value As Double)
            Me._FootingTopLength = value
        End Set
    End Property

    ''' <summary>
    ''' PostWidth, PostDepth and PostHeight are stored whatever HasPost holds. Setting HasPost to
    ''' False does not clear them, so readers must check the flag before using the post sizes.
    ''' </summary>
    Public Property HasPost As Boolean
        Get
            Return Me._HasPost
        End Get
        Set(value As Boolean)
            Me._HasPost = value
        End Set
    End Property

    Public Property PostWidth As Double
        Get
            Return Me._PostWidth
        End Get
        Set(value As Double)
            Me._PostWidth = value
        End Set
    End Property

    Public Property PostDepth As Double
        Get
            Return Me._PostDepth
        End Get
        Set(value As Double)
            Me._PostDepth = value
        End Set
    End Property

    Public Property PostHeight As Double
        Get
            Return Me._PostHeight
        End Get
        Set(value As Double)
            Me._PostHeight = value
        End Set
    End Property

    Public Property Mark As String
        Get
            Return Me._Mark
        End Get
        Set(value As String)
            Me._Mark = value
        End Set
    End Property

End Class

''' <summary>
''' A beam placed like a platform, by StartStation and Length, with TopElevation plus Width and
''' Depth. The values are stored as given, and no range or sign check is made on any of them.
''' </summary>
Public NotInheritable Class BridgeConeStairAssemblyBearingBeamParameters
    Private _StartStation As Double
    Private _Length As Double
    Private _TopElevation As Double
    Private _Width As Double
    Private _Depth As Double
    Private _Mark As String

    Public Property StartStation As Double
        Get
            Return Me._StartStation
        End Get
        Set(value As Double)
            Me._StartStation = value
        End Set
    End Property

    Public Property Length As Double
        Get
            Return Me._Length
        End Get
        Set(value As Double)
            Me._Length = value
        End Set
    End Property

    Public Property TopElevation As Double
        Get
            Return Me._TopElevation
        End Get
        Set(value As Double)
            Me._TopElevation = value
        End Set
    End Property

    Public Property Width As Double
        Get
            Return Me._Width
        End Get
        Set(value As Double)
            Me._Width = value
        End Set
    End Property

    ''' <summary>
    ''' Depth is stored apart from TopElevation. The beam's underside level follows by subtraction,
    ''' for example 4.0 minus 0.4 gives 3.6.
    ''' </summary>
    Public Property Depth As Double
        Get
            Return Me._Depth
        End Get
        Set(value As Double)
            Me._Depth = value
        End Set
    End Property

    Public Property Mark As String
        Get
            Return Me._Mark
        End Get
        Set(value As String)
            Me._Mark = value
        End Set
    End Property

End Class
