' Converts a bridge-cone stair's design parameters to another construction type (monolithic,
' precast concrete or steel) without altering the caller's object. Convert copies the stair
' through a JSON round trip and switches its type. For precast or steel it then either keeps the
' authored flight layout with the target family's preset materials, or builds one straight flight
' from the explicit plan and profile. Material and section values come from
' BridgeConeStairAssemblyPresets, optionally overlaid by the designed profile's stored
' configuration for the active type. Step counts are chosen inside the stair's minimum and maximum
' riser and tread bounds.
Imports System.IO
Imports Newtonsoft.Json

Friend NotInheritable Class BridgeConeStairConstructionConverter
    ''' <summary>
    ''' Absorbs floating-point noise in the step-count rounding and the height check. For example, a
    ''' ratio of 5.0000000001 still rounds up to 5 steps, not 6.
    ''' </summary>
    Private Const Tolerance As Double = 1.0E-08

    ''' <summary>
    ''' Has only shared members, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Always returns a new copy, even when nothing changes. The caller's stair is never modified.
    ''' </summary>
    Friend Shared Function Convert(stair As BridgeConeStairDesignParameters, targetType As BridgeConeStairConstructionType) As BridgeConeStairDesignParameters
        If stair Is Nothing Then Throw New ArgumentNullException(NameOf(stair))
        ' Enum.IsDefined rejects integers cast to the enum that have no named member.
        If Not [Enum].IsDefined(GetType(BridgeConeStairConstructionType), targetType) Then Throw New InvalidDataException("Тип конструкции лестницы не задан.")
        Dim converted = CloneStair(stair)
        ' An unchanged type returns the copy without passing through
        ' BridgeConeStairGeometry.Validate.
        If converted.ConstructionType = targetType Then Return converted
        converted.ConstructionType = targetType
        ' Monolithic keeps whatever Assembly was copied; only the type and validation change.
        If targetType = BridgeConeStairConstructionType.Monolithic Then
            BridgeConeStairGeometry.Validate(converted)
            Return converted
        End If
        ' Existing flights keep their layout and only take new material settings. With no flights,
        ' a layout is generated from the plan and profile instead.
        If HasLayout(converted.Assembly) Then
            converted.Assembly = AdaptMaterialConfiguration(converted, converted.Assembly)
        Else
            converted.Assembly = CreateSingleFlightAssembly(converted)
        End If
        BridgeConeStairGeometry.Validate(converted)
        Return converted
    End Function

    Private Shared Function CreateSingleFlightAssembly(stair As BridgeConeStairDesignParameters) As BridgeConeStairAssemblyParameters
        ' Only a free-plan stair with an explicit straight profile supplies the run length and
        ' elevations that the generated flight needs; every other combination throws.
        If stair.PlacementMode <> BridgeConeStairPlacementMode.FreePlan OrElse stair.VerticalMode <> BridgeConeStairVerticalMode.ExplicitStraightProfile Then Throw New InvalidDataException("Пустую сборную схему можно создать только для лестницы с явным планом и профилем.")
        Return CreateSingleFlightAssembly(stair, stair.PlanRunLength, stair.ProfileUpperElevation, stair.ProfileLowerElevation)
    End Function

    Friend Shared Function CreateSingleFlightAssembly(stair As BridgeConeStairDesignParameters, runLength As Double, upperElevation As Double, lowerElevation As Double) As BridgeConeStairAssemblyParameters
        Return CreateSingleFlightAssembly(stair, runLength, upperElevation, lowerElevation, CreateDesignedAssemblyConfiguration(stair))
    End Function

    ''' <summary>
    ''' Mutates and returns the given configuration. Its elevation, offsets, flights, platforms,
    ''' supports, beams and note are overwritten, while material fields are left as supplied.
    ''' Example: run 3.0, upper 10.0, lower 8.5 gives height 1.5; with 10 steps the riser is 0.15
    ''' and the tread spacing is 0.3.
    ''' </summary>
    Friend Shared Function CreateSingleFlightAssembly(stair As BridgeConeStairDesignParameters, runLength As Double, upperElevation As Double, lowerElevation As Double, configuration As BridgeConeStairAssemblyParameters) As BridgeConeStairAssemblyParameters
        If configuration Is Nothing Then Throw New ArgumentNullException(NameOf(configuration))
        RequireFinitePositive(runLength, "Длина лестницы в плане")
        RequireFinite(upperElevation, "Верхняя отметка профиля")
        RequireFinite(lowerElevation, "Нижняя отметка профиля")
        Dim height = upperElevation - lowerElevation
        ' Rejects an upper elevation that is not above the lower one. It also rejects a difference
        ' that overflows to infinity.
        If Not IsFinite(height) OrElse height <= Tolerance Then Throw New InvalidDataException("Верхняя отметка явного профиля должна быть выше нижней отметки.")
        ' Resolved before any assignment, so a failure here leaves the configuration untouched.
        Dim stepCount = ResolveSingleFlightStepCount(stair, runLength, height)
        configuration.TopElevation = upperElevation
        configuration.StartOffset = 0
        configuration.TerminalDrop = 0
        configuration.Flights = New List(Of BridgeConeStairAssemblyFlightParameters) From {New BridgeConeStairAssemblyFlightParameters With {
            .StartStation = 0,
            .StepCount = stepCount,
            .RiserHeight = height / stepCount,
            .TreadSpacing = runLength / stepCount,
            .StringerMark = String.Empty
        }}
        configuration.Platforms = New List(Of BridgeConeStairAssemblyPlatformParameters)()
        configuration.Supports = New List(Of BridgeConeStairAssemblySupportParameters)()
        configuration.BearingBeams = New List(Of BridgeConeStairAssemblyBearingBeamParameters)()
        configuration.Note = String.Empty
        Return configuration
    End Function

    ''' <summary>
    ''' Returns the fewest steps for which riser height and tread spacing both stay within the
    ''' stair's bounds.
    ''' </summary>
    Friend Shared Function ResolveSingleFlightStepCount(stair As BridgeConeStairDesignParameters, runLength As Double, height As Double) As Integer
        RequireFinitePositive(runLength, "Длина лестницы в плане")
        RequireFinitePositive(height, "Высота лестницы")
        ValidateStepBounds(stair)
        ' lowerCount is the fewest steps that keep riser and tread at or below their maxima, and
        ' upperCount is the most that keep them at or above their minima. Example: height 1.5,
        ' risers 0.12 to 0.18, run 3.0, treads 0.28 to 0.40. This gives lower = max(9, 8) = 9 and
        ' upper = min(12, 10) = 10, so 9 steps are returned (riser about 0.167, tread about
        ' 0.333).
        Dim lowerCount = Math.Max(Math.Ceiling(height / stair.MaximumRiserHeight - Tolerance), Math.Ceiling(runLength / stair.MaximumTreadDepth - Tolerance))
        Dim upperCount = Math.Min(Math.Floor(height / stair.MinimumRiserHeight + Tolerance), Math.Floor(runLength / stair.MinimumTreadDepth + Tolerance))
        ' An empty range means no integer count satisfies all four bounds. The upper limit check
        ' also keeps the CInt conversion from overflowing.
        If Not IsFinite(lowerCount) OrElse Not IsFinite(upperCount) OrElse lowerCount < 1 OrElse lowerCount > Integer.MaxValue OrElse upperCount < lowerCount Then Throw New InvalidDataException("Для марша нельзя подобрать число ступеней в заданных пределах.")
        Return CInt(lowerCount)
    End Function

    ''' <summary>
    ''' Starts from the preset of the stair's current family and overlays any stored designed
    ''' configuration. Layout lists come back empty for the caller to fill.
    ''' </summary>
    Friend Shared Function CreateDesignedAssemblyConfiguration(stair As BridgeConeStairDesignParameters) As BridgeConeStairAssemblyParameters
        If stair Is Nothing Then Throw New ArgumentNullException(NameOf(stair))
        If stair.ConstructionType <> BridgeConeStairConstructionType.PrecastConcrete AndAlso stair.ConstructionType <> BridgeConeStairConstructionType.Steel Then Throw New InvalidDataException("Для проектного профиля не задано семейство сборной лестницы.")
        Dim result = TargetTemplate(stair)
        Dim active = ActiveDesignedConfiguration(stair)
        ' With no stored configuration, the preset values are used unchanged.
        If active IsNot Nothing Then ApplyDesignedConfiguration(result, active)
        result.Flights = New List(Of BridgeConeStairAssemblyFlightParameters)()
        result.Platforms = New List(Of BridgeConeStairAssemblyPlatformParameters)()
        result.Supports = New List(Of BridgeConeStairAssemblySupportParameters)()
        result.BearingBeams = New List(Of BridgeConeStairAssemblyBearingBeamParameters)()
        result.Note = String.Empty
        Return result
    End Function

    ''' <summary>
    ''' Builds defaults purely from the target family's preset and ignores any configuration stored
    ''' on the designed profile.
    ''' </summary>
    Friend Shared Function CreateDefaultDesignedConstructionParameters(stair As BridgeConeStairDesignParameters, targetType As BridgeConeStairConstructionType) As BridgeConeStairDesignedConstructionParameters
        If stair Is Nothing Then Throw New ArgumentNullException(NameOf(stair))
        If targetType <> BridgeConeStairConstructionType.PrecastConcrete AndAlso targetType <> BridgeConeStairConstructionType.Steel Then Throw New InvalidDataException("Для проектного профиля не задано семейство сборной лестницы.")
        Return ConfigurationFromAssembly(TargetTemplate(stair, targetType))
    End Function

    ''' <summary>
    ''' Monolithic stairs use the slab thickness. Steel with grating treads uses the grating bar
    ''' height, and every other precast or steel case uses step thickness. Other types throw inside
    ''' CreateDesignedAssemblyConfiguration.
    ''' </summary>
    Friend Shared Function DefaultDesignedFlightThickness(stair As BridgeConeStairDesignParameters) As Double
        If stair Is Nothing Then Throw New ArgumentNullException(NameOf(stair))
        Dim result As Double
        If stair.ConstructionType = BridgeConeStairConstructionType.Monolithic Then
            result = stair.SlabThickness
        Else
            Dim configuration = CreateDesignedAssemblyConfiguration(stair)
            result = If(stair.ConstructionType = BridgeConeStairConstructionType.Steel AndAlso configuration.TreadKind = BridgeConeStairTreadKind.Grating, configuration.GratingBarHeight, configuration.StepThickness)
        End If
        ' Fails if the chosen value is zero, negative or not finite.
        RequireFinitePositive(result, "Толщина проектного марша")
        Return result
    End Function

    ''' <summary>
    ''' Layout values come from the authored assembly and material values from the target preset;
    ''' the stored designed configuration is not applied here. The lists are assigned by reference,
    ''' which in Convert belong to the cloned stair only.
    ''' </summary>
    Private Shared Function AdaptMaterialConfiguration(stair As BridgeConeStairDesignParameters, authored As BridgeConeStairAssemblyParameters) As BridgeConeStairAssemblyParameters
        Dim result = TargetTemplate(stair)
        result.TopElevation = authored.TopElevation
        result.StartOffset = authored.StartOffset
        result.TerminalDrop = authored.TerminalDrop
        result.Flights = authored.Flights
        result.Platforms = authored.Platforms
        result.Supports = authored.Supports
        result.BearingBeams = authored.BearingBeams
        ' A null note becomes an empty string.
        result.Note = If(authored.Note, String.Empty)
        Return result
    End Function

    Private Shared Function TargetTemplate(stair As BridgeConeStairDesignParameters) As BridgeConeStairAssemblyParameters
        Return TargetTemplate(stair, stair.ConstructionType)
    End Function

    ''' <summary>
    ''' Every type other than Steel, including Monolithic, receives the Ls4 preset's assembly.
    ''' </summary>
    Private Shared Function TargetTemplate(stair As BridgeConeStairDesignParameters, targetType As BridgeConeStairConstructionType) As BridgeConeStairAssemblyParameters
        If targetType = BridgeConeStairConstructionType.Steel Then Return BridgeConeStairAssemblyPresets.CreateSteel(stair).Assembly
        Return BridgeConeStairAssemblyPresets.CreateLs4(stair).Assembly
    End Function

    ''' <summary>
    ''' Returns Nothing when the profile or its configurations are missing. Any non-steel type reads
    ''' the PrecastConcrete slot.
    ''' </summary>
    Private Shared Function ActiveDesignedConfiguration(stair As BridgeConeStairDesignParameters) As BridgeConeStairDesignedConstructionParameters
        If stair.DesignedProfile Is Nothing OrElse stair.DesignedProfile.ConstructionConfigurations Is Nothing Then Return Nothing
        Return If(stair.ConstructionType = BridgeConeStairConstructionType.Steel, stair.DesignedProfile.ConstructionConfigurations.Steel, stair.DesignedProfile.ConstructionConfigurations.PrecastConcrete)
    End Function

    ''' <summary>
    ''' Mirror of ApplyDesignedConfiguration over the same fields, so a field added to one should be
    ''' added to both. Section profiles are cloned so that the two objects never share section
    ''' instances.
    ''' </summary>
    Private Shared Function ConfigurationFromAssembly(source As BridgeConeStairAssemblyParameters) As BridgeConeStairDesignedConstructionParameters
        Return New BridgeConeStairDesignedConstructionParameters With {
            .StepDepth = source.StepDepth,
            .StepThickness = source.StepThickness,
            .TreadKind = source.TreadKind,
            .SteelDensity = source.SteelDensity,
            .GratingBarWidth = source.GratingBarWidth,
            .GratingBarHeight = source.GratingBarHeight,
            .GratingBarSpacing = source.GratingBarSpacing,
            .StringerWidth = source.StringerWidth,
            .StringerDepth = source.StringerDepth,
            .StringerCount = source.StringerCount,
            .StringerBearingLength = source.StringerBearingLength,
            .StringerUpperBearingLength = source.StringerUpperBearingLength,
            .StringerLowerBearingLength = source.StringerLowerBearingLength,
            .SteelSeatLength = source.SteelSeatLength,
            .SteelSeatWidth = source.SteelSeatWidth,
            .SteelSeatThickness = source.SteelSeatThickness,
            .SteelSeatWebThickness = source.SteelSeatWebThickness,
            .SteelSeatClearance = source.SteelSeatClearance,
            .StringerProfile = CloneSection(source.StringerProfile),
            .PlatformFrameProfile = CloneSection(source.PlatformFrameProfile),
            .PostProfile = CloneSection(source.PostProfile),
            .HandrailProfile = CloneSection(source.HandrailProfile),
            .InfillProfile = CloneSection(source.InfillProfile),
            .InfillSpacing = source.InfillSpacing
        }
    End Function

    ''' <summary>
    ''' Overwrites material and section fields only; layout fields on the target stay as they were.
    ''' </summary>
    Private Shared Sub ApplyDesignedConfiguration(target As BridgeConeStairAssemblyParameters, source As BridgeConeStairDesignedConstructionParameters)
        target.StepDepth = source.StepDepth
        target.StepThickness = source.StepThickness
        target.TreadKind = source.TreadKind
        target.SteelDensity = source.SteelDensity
        target.GratingBarWidth = source.GratingBarWidth
        target.GratingBarHeight = source.GratingBarHeight
        target.GratingBarSpacing = source.GratingBarSpacing
        target.StringerWidth = source.StringerWidth
        target.StringerDepth = source.StringerDepth
        target.StringerCount = source.StringerCount
        target.StringerBearingLength = source.StringerBearingLength
        target.StringerUpperBearingLength = source.StringerUpperBearingLength
        target.StringerLowerBearingLength = source.StringerLowerBearingLength
        target.SteelSeatLength = source.SteelSeatLength
        target.SteelSeatWidth = source.SteelSeatWidth
        target.SteelSeatThickness = source.SteelSeatThickness
        target.SteelSeatWebThickness = source.SteelSeatWebThickness
        target.SteelSeatClearance = source.SteelSeatClearance
        target.StringerProfile = CloneSection(source.StringerProfile)
        target.PlatformFrameProfile = CloneSection(source.PlatformFrameProfile)
        target.PostProfile = CloneSection(source.PostProfile)
        target.HandrailProfile = CloneSection(source.HandrailProfile)
        target.InfillProfile = CloneSection(source.InfillProfile)
        target.InfillSpacing = source.InfillSpacing
    End Sub

    ''' <summary>
    ''' A null section stays null rather than becoming an empty section.
    ''' </summary>
    Private Shared Function CloneSection(source As BridgeConeStairSectionParameters) As BridgeConeStairSectionParameters
        If source Is Nothing Then Return Nothing
        Return New BridgeConeStairSectionParameters With {
            .SectionKind = source.SectionKind,
            .Width = source.Width,
            .Height = source.Height,
            .WallThickness = source.WallThickness
        }
    End Function

    ''' <summary>
    ''' A null assembly, a null flight list and an empty flight list all count as having no layout.
    ''' </summary>
    Private Shared Function HasLayout(value As BridgeConeStairAssemblyParameters) As Boolean
        Return value IsNot Nothing AndAlso value.Flights IsNot Nothing AndAlso value.Flights.Count > 0
    End Function

    Private Shared Sub ValidateStepBounds(stair As BridgeConeStairDesignParameters)
        RequireFinitePositive(stair.MinimumRiserHeight, "Минимальная высота подступенка")
        RequireFinitePositive(stair.MaximumRiserHeight, "Максимальная высота подступенка")
        RequireFinitePositive(stair.MinimumTreadDepth, "Минимальная глубина проступи")
        RequireFinitePositive(stair.MaximumTreadDepth, "Максимальная глубина проступи")
        ' Equal minimum and maximum values are allowed, which pins the dimension to a single
        ' value.
        If stair.MinimumRiserHeight > stair.MaximumRiserHeight OrElse stair.MinimumTreadDepth > stair.MaximumTreadDepth Then Throw New InvalidDataException("Минимальные размеры ступеней превышают максимальные.")
    End Sub

    Private Shared Sub RequireFinitePositive(value As Double, caption As String)
        ' Zero is rejected along with negatives, NaN and infinities.
        If Not IsFinite(value) OrElse value <= 0 Then Throw New InvalidDataException($"{caption} должна быть положительным числом.")
    End Sub

    Private Shared Sub RequireFinite(value As Double, caption As String)
        If Not IsFinite(value) Then Throw New InvalidDataException($"{caption} содержит недопустимое число.")
    End Sub

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not (Double.IsNaN(value) OrElse Double.IsInfinity(value))
    End Function

    Private Shared Function CloneStair(value As BridgeConeStairDesignParameters) As BridgeConeStairDesignParameters
        ' The serialize-then-deserialize round trip gives a deep copy of every serialized member.
        ' ObjectCreationHandling.Replace makes the deserializer create fresh collections and
        ' objects instead of adding to ones a constructor already filled, so default list entries
        ' are not duplicated.
        Return JsonConvert.DeserializeObject(Of BridgeConeStairDesignParameters)(JsonConvert.SerializeObject(value), New JsonSerializerSettings() With {.ObjectCreationHandling = ObjectCreationHandling.Replace})
    End Function
End Class
