' Holds the editable geometry of a stair assembly and builds two ready-made stair designs from it.
' BridgeConeStairAssemblyParameters is a mutable bag of dimensions and element lists.
' BridgeConeStairAssemblyPresets copies a caller's design, overwrites its width, handrail and
' construction type, and attaches an assembly. The steel preset starts from the precast assembly's
' stations and elevations, swaps the sections, and recomputes the post heights from the platforms
' it keeps.
Imports System.Collections.Generic

Public NotInheritable Class BridgeConeStairAssemblyParameters

    ''' <summary>
    ''' Creates every list empty and every profile as a non-null empty section, so callers can add
    ''' to them or read them without null checks. TopElevation, StartOffset, TreadKind, the base
    ''' plate sizes and TerminalDrop keep their type defaults of zero.
    ''' </summary>
    Public Sub New()
        Flights = New List(Of BridgeConeStairAssemblyFlightParameters)()
        Platforms = New List(Of BridgeConeStairAssemblyPlatformParameters)()
        Supports = New List(Of BridgeConeStairAssemblySupportParameters)()
        BearingBeams = New List(Of BridgeConeStairAssemblyBearingBeamParameters)()
        StringerProfile = New BridgeConeStairSectionParameters()
        SupportProfile = New BridgeConeStairSectionParameters()
        PlatformFrameProfile = New BridgeConeStairSectionParameters()
        PostProfile = New BridgeConeStairSectionParameters()
        HandrailProfile = New BridgeConeStairSectionParameters()
        InfillProfile = New BridgeConeStairSectionParameters()
        StepDepth = 0.35
        StepThickness = 0.07
        GratingBarWidth = 0.02
        GratingBarHeight = 0.03
        GratingBarSpacing = 0.1
        SteelDensity = 7850.0
        StringerWidth = 0.2
        StringerDepth = 0.3
        StringerCount = 1
        StringerBearingLength = 0.75
        StringerUpperBearingLength = 0.32
        StringerLowerBearingLength = 0.43
        SteelSeatLength = 0.2
        SteelSeatWidth = 0.1
        SteelSeatThickness = 0.008
        SteelSeatWebThickness = 0.008
        SteelSeatClearance = 0.02
        InfillSpacing = 0.15
        Note = String.Empty
    End Sub

    Public Property TopElevation As Double
    Public Property StartOffset As Double
    Public Property StepDepth As Double
    Public Property StepThickness As Double
    Public Property TreadKind As BridgeConeStairTreadKind
    Public Property SteelDensity As Double

    Public Property GratingBarWidth As Double
    Public Property GratingBarHeight As Double
    Public Property GratingBarSpacing As Double

    Public Property StringerWidth As Double
    Public Property StringerDepth As Double

    Public Property StringerCount As Integer
    Public Property StringerBearingLength As Double
    Public Property StringerUpperBearingLength As Double
    Public Property StringerLowerBearingLength As Double

    Public Property SteelSeatLength As Double
    Public Property SteelSeatWidth As Double
    Public Property SteelSeatThickness As Double
    Public Property SteelSeatWebThickness As Double
    Public Property SteelSeatClearance As Double

    Public Property StringerProfile As BridgeConeStairSectionParameters
    Public Property SupportProfile As BridgeConeStairSectionParameters
    Public Property PlatformFrameProfile As BridgeConeStairSectionParameters

    Public Property BasePlateWidth As Double
    Public Property BasePlateLength As Double
    Public Property BasePlateThickness As Double

    Public Property Flights As List(Of BridgeConeStairAssemblyFlightParameters)
    Public Property Platforms As List(Of BridgeConeStairAssemblyPlatformParameters)
    Public Property Supports As List(Of BridgeConeStairAssemblySupportParameters)
    Public Property BearingBeams As List(Of BridgeConeStairAssemblyBearingBeamParameters)
    Public Property PostProfile As BridgeConeStairSectionParameters
    Public Property HandrailProfile As BridgeConeStairSectionParameters
    Public Property InfillProfile As BridgeConeStairSectionParameters
    Public Property InfillSpacing As Double
    Public Property TerminalDrop As Double
    Public Property Note As String

End Class

Public NotInheritable Class BridgeConeStairAssemblyPresets

    ''' <summary>
    ''' The private constructor stops instances from being created, so the class is used only
    ''' through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Works on a copy, so the caller's stair is left unchanged. The assembly is built fresh on
    ''' each call, so results never share lists.
    ''' </summary>
    Public Shared Function CreateLs4(stair As BridgeConeStairDesignParameters) As BridgeConeStairDesignParameters
        Dim result As BridgeConeStairDesignParameters = CloneStair(stair)
        result.ConstructionType = BridgeConeStairConstructionType.PrecastConcrete
        result.Width = 0.75
        result.HandrailSide = BridgeConeStairHandrailSide.Left
        result.HandrailHeight = 1.1
        result.PostSpacing = 0.9
        result.Assembly = CreateLs4Assembly()
        Return result
    End Function

    ''' <summary>
    ''' Reuses the precast layout so the stations and elevations stay identical, then replaces the
    ''' stringer, support and platform frame sections with hollow and channel sections.
    ''' </summary>
    Public Shared Function CreateSteel(stair As BridgeConeStairDesignParameters) As BridgeConeStairDesignParameters
        Dim result As BridgeConeStairDesignParameters = CloneStair(stair)
        result.ConstructionType = BridgeConeStairConstructionType.Steel
        result.Width = 1.0
        result.HandrailSide = BridgeConeStairHandrailSide.Both
        result.HandrailHeight = 1.1
        result.PostSpacing = 0.9

        Dim assembly As BridgeConeStairAssemblyParameters = CreateLs4Assembly()
        assembly.StepThickness = 0.01
        assembly.TreadKind = BridgeConeStairTreadKind.Grating
        assembly.StringerCount = 2
        assembly.StringerBearingLength = 0.0
        assembly.StringerProfile = SectionValue(BridgeConeStairSectionKind.RectangularHollow, 0.1, 0.2, 0.01)
        assembly.SupportProfile = SectionValue(BridgeConeStairSectionKind.RectangularHollow, 0.08, 0.08, 0.004)
        assembly.PlatformFrameProfile = SectionValue(BridgeConeStairSectionKind.Channel, 0.05, 0.1, 0.005)
        assembly.BasePlateWidth = 0.25
        assembly.BasePlateLength = 0.3
        assembly.BasePlateThickness = 0.02
        For Each platform As BridgeConeStairAssemblyPlatformParameters In assembly.Platforms
            platform.Thickness = 0.01
            platform.Mark = "Стальная площадка"
        Next
        ' The steel variant carries no bearing beams, so the beam from the precast layout is
        ' dropped.
        assembly.BearingBeams.Clear()
        ' Only supports with posts are resized; ФМ1 keeps its footing only. First needs at least
        ' one platform, and the precast layout supplies seven.
        For Each support As BridgeConeStairAssemblySupportParameters In assembly.Supports.Where(Function(item) item.HasPost)
            ' Picks the platform whose start or end station lies nearest the support. For ОС2 at
            ' 6.165, the platform starting at 6.17 is 0.005 away. For ОС1, the platforms at 0.75
            ' and 1.51 are each 0.005 away, and both have a top of 36.275, so the height comes out
            ' the same whichever is chosen.
            Dim platform As BridgeConeStairAssemblyPlatformParameters = assembly.Platforms.OrderBy(Function(item) Math.Min(Math.Abs(item.StartStation - support.Station), Math.Abs(item.StartStation + item.Length - support.Station))).First()
            Dim topSupport As Double = support.FootingBottomElevation + support.FootingHeight + assembly.BasePlateThickness
            Dim bottomPlatform As Double = platform.TopElevation - platform.Thickness - assembly.PlatformFrameProfile.Height
            ' This is the clear gap from the top of the base plate to the underside of the
            ' platform frame. For ОС2 that is 33.935 − 0.01 − 0.1 = 33.825 minus 31.965 + 0.3 +
            ' 0.02 = 32.285, giving 1.54. The floor of 0.1 keeps the height positive when a
            ' platform sits too low.
            support.PostHeight = Math.Max(0.1, bottomPlatform - topSupport)
        Next
        assembly.Note = "Редактируемая стальная схема: сечения, узлы, сварные соединения и несущая способность требуют проверки проектировщиком."

        result.Assembly = assembly
        Return result
    End Function

    ''' <summary>
    ''' Builds the precast layout from fixed numbers. The elevations chain through the risers:
    ''' 36.275 − 13 × 0.18 = 33.935 for the fourth platform, then each 15-step flight drops 2.7. The
    ''' last platform, at 25.655, sits a further 0.18 lower, equal to TerminalDrop.
    ''' </summary>
    Private Shared Function CreateLs4Assembly() As BridgeConeStairAssemblyParameters
        Dim assembly As New BridgeConeStairAssemblyParameters With {
            .TopElevation = 36.275,
            .StartOffset = -1.0,
            .StepDepth = 0.35,
            .StepThickness = 0.07,
            .TreadKind = BridgeConeStairTreadKind.SolidPlate,
            .StringerWidth = 0.2,
            .StringerDepth = 0.3,
            .StringerCount = 1,
            .StringerBearingLength = 0.75,
            .StringerUpperBearingLength = 0.32,
            .StringerLowerBearingLength = 0.43,
            .TerminalDrop = 0.18,
            .Note = "Верхняя продольная длина 0,6 м принята по совпадающим контурам сечений 5–5 и 4–4 на физической странице 35 КЖ7; форма фундамента упрощена, высоты коротких вертикальных участков не размерены; подготовка, подливка, подбетонка, закладные детали и армирование не моделируются.",
            .StringerProfile = SectionValue(BridgeConeStairSectionKind.SolidRectangle, 0.2, 0.3, 0.0),
            .SupportProfile = SectionValue(BridgeConeStairSectionKind.SolidRectangle, 0.6, 0.6, 0.0),
            .PlatformFrameProfile = SectionValue(BridgeConeStairSectionKind.SolidRectangle, 0.2, 0.3, 0.0),
            .PostProfile = SectionValue(BridgeConeStairSectionKind.RectangularHollow, 0.08, 0.08, 0.004),
            .HandrailProfile = SectionValue(BridgeConeStairSectionKind.RectangularHollow, 0.08, 0.06, 0.003),
            .InfillProfile = SectionValue(BridgeConeStairSectionKind.RectangularHollow, 0.04, 0.02, 0.002)
        }

        ' Each flight starts where a platform ends. For example, 2.26 = 1.51 + 0.75 and 6.92 =
        ' 6.17 + 0.75.
        AddFlight(assembly, 2.26, 13, "К2")
        AddFlight(assembly, 6.92, 15, "К1")
        AddFlight(assembly, 12.18, 15, "К1")
        AddFlight(assembly, 17.44, 15, "К1")

        ' The first three platforms abut at the top level and give a 2.25 m landing. The rest sit
        ' between flights.
        AddPlatform(assembly, 0.0, 36.275)
        AddPlatform(assembly, 0.75, 36.275)
        AddPlatform(assembly, 1.51, 36.275)
        AddPlatform(assembly, 6.17, 33.935)
        AddPlatform(assembly, 11.43, 31.235)
        AddPlatform(assembly, 16.69, 28.535)
        AddPlatform(assembly, 21.94, 25.655)

        ' Each post support is placed 0.005 before the start of a platform. The first support has
        ' no post.
        AddSupport(assembly, 0.25, 35.605, False, 1.18, 0.6, 1.0, 0.5, "ФМ1")
        AddSupport(assembly, 1.505, 34.305, True, 1.4, 1.18, 0.6, 0.6, "ОС1")
        AddSupport(assembly, 6.165, 31.965, True, 1.4, 1.18, 0.6, 0.6, "ОС2")
        AddSupport(assembly, 11.425, 29.265, True, 1.4, 1.18, 0.6, 0.6, "ОС3")
        AddSupport(assembly, 16.685, 26.565, True, 1.4, 1.18, 0.6, 0.6, "ОС4")
        AddSupport(assembly, 21.945, 23.865, True, 1.4, 1.18, 0.6, 0.6, "ОС5")

        assembly.BearingBeams.Add(New BridgeConeStairAssemblyBearingBeamParameters With {
            .StartStation = 0.0,
            .Length = 1.5,
            .TopElevation = 36.205,
            .Width = 0.2,
            .Depth = 0.3,
            .Mark = "БЛ1"
        })
        Return assembly
    End Function

    ''' <summary>
    ''' Every flight gets the same 0.18 riser and 0.3 tread spacing. Only the start station, step
    ''' count and stringer mark vary.
    ''' </summary>
    Private Shared Sub AddFlight(target As BridgeConeStairAssemblyParameters, station As Double, count As Integer, mark As String)
        target.Flights.Add(New BridgeConeStairAssemblyFlightParameters With {
            .StartStation = station,
            .StepCount = count,
            .RiserHeight = 0.18,
            .TreadSpacing = 0.3,
            .StringerMark = mark
        })
    End Sub

    ''' <summary>
    ''' The length of 0.75 is shared by all platforms, and the neighbouring station values rely on
    ''' it to make platforms meet flights. The thickness of 0.07 is overwritten by the steel preset.
    ''' </summary>
    Private Shared Sub AddPlatform(target As BridgeConeStairAssemblyParameters, station As Double, elevation As Double)
        target.Platforms.Add(New BridgeConeStairAssemblyPlatformParameters With {
            .StartStation = station,
            .Length = 0.75,
            .TopElevation = elevation,
            .Thickness = 0.07,
            .Mark = "ПЛ75.75.7"
        })
    End Sub

    ''' <summary>
    ''' The footing height of 0.3 is fixed here. PostHeight 1.3 is only a starting value, which
    ''' CreateSteel recomputes for supports with posts. PostWidth and PostDepth stay at 0.6 in both
    ''' presets.
    ''' </summary>
    Private Shared Sub AddSupport(target As BridgeConeStairAssemblyParameters, station As Double, bottomElevation As Double, hasPost As Boolean, bottomWidth As Double, bottomLength As Double, topWidth As Double, topLength As Double, mark As String)
        target.Supports.Add(New BridgeConeStairAssemblySupportParameters With {
            .Station = station,
            .FootingBottomElevation = bottomElevation,
            .FootingHeight = 0.3,
            .FootingBottomWidth = bottomWidth,
            .FootingBottomLength = bottomLength,
            .FootingTopWidth = topWidth,
            .FootingTopLength = topLength,
            .HasPost = hasPost,
            .PostWidth = 0.6,
            .PostDepth = 0.6,
            .PostHeight = 1.3,
            .Mark = mark
        })
    End Sub

    ''' <summary>
    ''' A wall of 0.0 is passed for solid rectangles, where the value plays no role in the shape.
    ''' </summary>
    Private Shared Function SectionValue(kind As BridgeConeStairSectionKind, width As Double, height As Double, wall As Double) As BridgeConeStairSectionParameters
        Return New BridgeConeStairSectionParameters With {
            .SectionKind = kind,
            .Width = width,
            .Height = height,
            .WallThickness = wall
        }
    End Function

    ''' <summary>
    ''' Makes a copy through a JSON round trip, so later edits never reach the caller's object. Only
    ''' members that serialize are carried over.
    ''' </summary>
    Private Shared Function CloneStair(stair As BridgeConeStairDesignParameters) As BridgeConeStairDesignParameters
        If stair Is Nothing Then Throw New ArgumentNullException(NameOf(stair))
        ' With Replace, Json.NET assigns new collections and objects instead of filling the ones a
        ' constructor already created. Without it, lists that a constructor fills would get the
        ' serialized items appended, and the list contents would be doubled.
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of BridgeConeStairDesignParameters)(
            Newtonsoft.Json.JsonConvert.SerializeObject(stair),
            New Newtonsoft.Json.JsonSerializerSettings With {.ObjectCreationHandling = Newtonsoft.Json.ObjectCreationHandling.Replace})
    End Function

End Class
