' Holds the editable, JSON-persisted settings of one bridge fence element and builds the default
' cross-section outlines it can use. Browsable(False) hides a property from a property grid, while
' Category and DisplayName group and label the visible ones. Newtonsoft throws on read when a
' Required.Always property is missing. A Required.Default property may be left out and then keeps
' its initializer, and a Required.AllowNull property must be present but may be null. The barrier
' outline takes three steps: a cosine-smoothed W centerline, a thickness offset on both sides
' joined into one loop, and a rescale to the requested box.
Imports System.ComponentModel
Imports System.Drawing
Imports Newtonsoft.Json

Public Class BridgeFenceElementParameters
    ''' <summary>
    ''' Each new instance gets a fresh 32-hex-digit GUID without hyphens. Because the key is
    ''' required, a loaded object takes the stored value instead.
    ''' </summary>
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property Id As String = Guid.NewGuid().ToString("N")
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property Name As String = "Новое ограждение"
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property Enabled As Boolean = False
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property Kind As BridgeFenceKind = BridgeFenceKind.Barrier
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property Side As BridgeFenceSide = BridgeFenceSide.Right
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property DeckElementId As String = String.Empty
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property AnchorLine As BridgeFenceAnchorLine = BridgeFenceAnchorLine.Outer
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property ReferenceLine As BridgeFenceReferenceLine = BridgeFenceReferenceLine.TrafficFace
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property StartOffset As Double = 0
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property EndOffset As Double = 20
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property LateralOffset As Double = 0
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property VerticalOffset As Double = 0
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property PlacementMode As BridgeFencePlacementMode = BridgeFencePlacementMode.Continuous
    <JsonProperty(Required:=Required.Always), Category("Размещение блоками"), DisplayName("Длина блока, м")> Public Property BlockLength As Double = 3
    <JsonProperty(Required:=Required.Always), Category("Размещение блоками"), DisplayName("Зазор между блоками, м")> Public Property BlockGap As Double = 0.02
    <JsonProperty(Required:=Required.Always), Category("Размещение блоками"), DisplayName("Сохранять короткий остаток")> Public Property KeepShortRemainder As Boolean = True
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property DetailLevel As BridgeFenceDetailLevel = BridgeFenceDetailLevel.Standard
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property MaterialPreset As BridgeFenceMaterialPreset = BridgeFenceMaterialPreset.GalvanizedSteel
    ''' <summary>
    ''' Stored as a packed ARGB integer rather than a Color, so it serializes as a plain number; the
    ''' default is opaque silver.
    ''' </summary>
    <JsonProperty(Required:=Required.Always), Category("Материал"), DisplayName("Пользовательский цвет ARGB")> Public Property CustomColorArgb As Integer = Color.Silver.ToArgb()
    <JsonProperty(Required:=Required.Always), Category("Материал"), DisplayName("Масштаб текстуры, м")> Public Property TextureScale As Double = 1
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property CurbStepBefore As Double = 0
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property CurbStepTop As Double = 0
    <JsonProperty(Required:=Required.Always), Category("Барьерное ограждение"), DisplayName("Шаг стоек, м")> Public Property PostSpacing As Double = 2
    <JsonProperty(Required:=Required.Always), Category("Барьерное ограждение"), DisplayName("Высота стойки над основанием, м")> Public Property PostHeight As Double = 0.82
    ''' <summary>
    ''' Required.Default lets JSON without this key load, keeping 0, which makes PostLength equal
    ''' PostHeight.
    ''' </summary>
    <JsonProperty(Required:=Required.Default), Category("Барьерное ограждение"), DisplayName("Заглубление стойки, м")> Public Property PostEmbedment As Double = 0
    ''' <summary>
    ''' Derived and not serialized. The setter keeps PostEmbedment fixed and moves PostHeight, so an
    ''' embedment of 0.3 and a length of 1.2 give a PostHeight of 0.9.
    ''' </summary>
    <JsonIgnore(), Browsable(False)> Public Property PostLength As Double
        Get
            Return PostHeight + PostEmbedment
        End Get
        Set(value As Double)
            PostHeight = value - PostEmbedment
        End Set
    End Property
    <JsonProperty(Required:=Required.Always), Category("Барьерное ограждение"), DisplayName("Ширина стойки, м")> Public Property PostWidth As Double = 0.052
    <JsonProperty(Required:=Required.Always), Category("Барьерное ограждение"), DisplayName("Размер стойки вдоль оси, м")> Public Property PostDepth As Double = 0.12
    <JsonProperty(Required:=Required.Default), Category("Барьерное ограждение"), DisplayName("Сечение стойки")> Public Property PostSectionKind As BridgeFencePostSectionKind = BridgeFencePostSectionKind.Channel
    <JsonProperty(Required:=Required.Default), Category("Барьерное ограждение"), DisplayName("Толщина стенки швеллера, м")> Public Property PostWebThickness As Double = 0.0048
    <JsonProperty(Required:=Required.Default), Category("Барьерное ограждение"), DisplayName("Толщина полок швеллера, м")> Public Property PostFlangeThickness As Double = 0.0078
    <JsonProperty(Required:=Required.Default), Category("Профилированная балка"), DisplayName("Высота центра балки, м")> Public Property RailCenterHeight As Double = 0.65
    <JsonProperty(Required:=Required.Always), Category("Профилированная балка"), DisplayName("Высота W-профиля, м")> Public Property RailHeight As Double = 0.312
    <JsonProperty(Required:=Required.Always), Category("Профилированная балка"), DisplayName("Глубина W-профиля, м")> Public Property RailDepth As Double = 0.083
    <JsonProperty(Required:=Required.Always), Category("Профилированная балка"), DisplayName("Толщина W-профиля, м")> Public Property RailThickness As Double = 0.004
    <JsonProperty(Required:=Required.Always), Category("Профилированная балка"), DisplayName("Автоматический W-профиль"), Description("При включении размеры W-профиля формируются из высоты, глубины и толщины. Редактирование таблицы профиля отключает этот режим.")> Public Property AutomaticRailProfile As Boolean = True
    <JsonProperty(Required:=Required.Always), Category("Крепления"), DisplayName("Длина консоли, м")> Public Property ConsoleLength As Double = 0.18
    <JsonProperty(Required:=Required.Always), Category("Крепления"), DisplayName("Высота консоли, м")> Public Property ConsoleHeight As Double = 0.12
    <JsonProperty(Required:=Required.Always), Category("Крепления"), DisplayName("Диаметр болта, м")> Public Property BoltDiameter As Double = 0.016
    <JsonProperty(Required:=Required.Always), Category("Детали"), DisplayName("Шаг отражателей, м")> Public Property ReflectorSpacing As Double = 4
    <JsonProperty(Required:=Required.Default), Category("Барьерное ограждение"), DisplayName("Вторая балка")> Public Property SecondaryRailEnabled As Boolean = False
    <JsonProperty(Required:=Required.Default), Category("Барьерное ограждение"), DisplayName("Высота центра второй балки, м")> Public Property SecondaryRailCenterHeight As Double = 0.35
    <JsonProperty(Required:=Required.Default), Category("Перильное ограждение"), DisplayName("Добавить перила")> Public Property RailingEnabled As Boolean = False
    <JsonProperty(Required:=Required.Default), Category("Перильное ограждение"), DisplayName("Стиль")> Public Property RailingStyle As BridgeFenceRailingStyle = BridgeFenceRailingStyle.HorizontalRails
    <JsonProperty(Required:=Required.Default), Category("Перильное ограждение"), DisplayName("Высота, м")> Public Property RailingHeight As Double = 1.1
    <JsonProperty(Required:=Required.Default), Category("Перильное ограждение"), DisplayName("Шаг заполнения, м")> Public Property RailingBarSpacing As Double = 0.15
    <JsonProperty(Required:=Required.Default), Category("Перильное ограждение"), DisplayName("Размер прутка, м")> Public Property RailingBarSize As Double = 0.04
    <JsonProperty(Required:=Required.Default), Category("Перильное ограждение"), DisplayName("Число горизонтальных ригелей")> Public Property RailingRailCount As Integer = 3
    <JsonProperty(Required:=Required.Always), Category("Декларативные характеристики"), DisplayName("Длина терминала, м (справочно)"), Description("Проектная характеристика терминального участка; отдельная геометрия терминала задаётся профилем и диапазоном ограждения.")> Public Property EndTerminalLength As Double = 4
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property PlacementContext As BridgeFencePlacementContext = BridgeFencePlacementContext.BridgeEdge
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property WalkwayContext As BridgeFenceWalkwayContext = BridgeFenceWalkwayContext.None
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property SectionRole As BridgeFenceSectionRole = BridgeFenceSectionRole.Working
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property ProductModel As String = String.Empty
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property Manufacturer As String = String.Empty
    <JsonProperty(Required:=Required.Always), Browsable(False)> Public Property TestProtocol As String = String.Empty
    ''' <summary>
    ''' AllowNull means the key must be present in JSON but may hold null, which leaves the claimed
    ''' value without a value. The same holds for the four claimed values below.
    ''' </summary>
    <JsonProperty(Required:=Required.AllowNull), Category("Заявленные характеристики изделия"), DisplayName("Уровень удерживающей способности У")> Public Property ClaimedU As Double?
    <JsonProperty(Required:=Required.AllowNull), Category("Заявленные характеристики изделия"), DisplayName("Рабочая ширина W, м")> Public Property ClaimedW As Double?
    <JsonProperty(Required:=Required.AllowNull), Category("Заявленные характеристики изделия"), DisplayName("Динамический прогиб D, м")> Public Property ClaimedD As Double?
    <JsonProperty(Required:=Required.AllowNull), Category("Заявленные характеристики изделия"), DisplayName("Заявленная высота, м")> Public Property ClaimedHeight As Double?
    <JsonProperty(Required:=Required.AllowNull), Category("Заявленные характеристики изделия"), DisplayName("Заявленный шаг стоек, м")> Public Property ClaimedStep As Double?
    <JsonProperty(Required:=Required.Always), Category("Размещение и ГОСТ"), DisplayName("Полоса безопасности, м")> Public Property SafetyStripWidth As Double = 1
    <JsonProperty(Required:=Required.Always), Category("Размещение и ГОСТ"), DisplayName("От края плиты до тыла стойки, м")> Public Property PlateEdgeToPost As Double = 0.4
    <JsonProperty(Required:=Required.Always), Category("Переходный участок"), DisplayName("Длина переходного участка, м")> Public Property TransitionLength As Double = 12
    <JsonProperty(Required:=Required.Always), Category("Переходный участок"), DisplayName("Уклон верха")> Public Property TransitionTopSlope As Double = 0.1
    <JsonProperty(Required:=Required.Always), Category("Переходный участок"), DisplayName("Отгон в плане")> Public Property TransitionPlanSlope As Double = 0.05
    ''' <summary>
    ''' Replace makes Newtonsoft assign a new list built from the JSON instead of adding the stored
    ''' points to the default outline the initializer created. Without it, a loaded profile would
    ''' begin with the 82 default points.
    ''' </summary>
    <JsonProperty(Required:=Required.Always, ObjectCreationHandling:=ObjectCreationHandling.Replace), Browsable(False)> Public Property Profile As List(Of BridgeFenceProfilePoint) = DefaultBarrierProfile()
    ''' <summary>
    ''' Same Replace rule applies here; a new instance starts with an empty list of intervals.
    ''' </summary>
    <JsonProperty(Required:=Required.Always, ObjectCreationHandling:=ObjectCreationHandling.Replace), Browsable(False)> Public Property SkipIntervals As New List(Of BridgeFenceSkipInterval)

    ''' <summary>
    ''' The four arguments repeat the defaults of RailCenterHeight, RailHeight, RailDepth and
    ''' RailThickness, so a new instance's Profile matches those fields. They are separate literals,
    ''' so changing one default does not update the other.
    ''' </summary>
    Public Shared Function DefaultBarrierProfile() As List(Of BridgeFenceProfilePoint)
        Return CreateBarrierProfile(0.65, 0.312, 0.083, 0.004)
    End Function

    ''' <summary>
    ''' Returns a closed W-shaped outline in the Y-Z plane, listed without a repeated closing point,
    ''' that exactly fills Y from -depth/2 to depth/2 and Z from centerHeight - height/2 to
    ''' centerHeight + height/2. With the defaults (0.65, 0.312, 0.083, 0.004) the box is Y ±0.0415
    ''' and Z 0.494 to 0.806, and the outline has 82 points.
    ''' </summary>
    Public Shared Function CreateBarrierProfile(centerHeight As Double, height As Double, depth As Double, thickness As Double) As List(Of BridgeFenceProfilePoint)
        Dim bottom As Double = centerHeight - height / 2
        Dim lateral As Double = depth / 2
        ' Eleven control points have Z rising from the bottom edge to the top edge, while Y swings
        ' between positive and negative fractions of the half-depth. Each fraction is mirrored
        ' about centerHeight, so the shape is symmetric top to bottom. With a positive height the
        ' Z values strictly increase, which keeps neighbouring centerline points distinct.
        Dim axis As New List(Of BridgeFenceProfilePoint) From {
            New BridgeFenceProfilePoint(lateral * 0.74, bottom),
            New BridgeFenceProfilePoint(lateral * 0.92, centerHeight - height * 0.46),
            New BridgeFenceProfilePoint(-lateral * 0.78, centerHeight - height * 0.27),
            New BridgeFenceProfilePoint(-lateral * 0.96, centerHeight - height * 0.2),
            New BridgeFenceProfilePoint(lateral * 0.38, centerHeight - height * 0.035),
            New BridgeFenceProfilePoint(lateral * 0.52, centerHeight),
            New BridgeFenceProfilePoint(lateral * 0.38, centerHeight + height * 0.035),
            New BridgeFenceProfilePoint(-lateral * 0.96, centerHeight + height * 0.2),
            New BridgeFenceProfilePoint(-lateral * 0.78, centerHeight + height * 0.27),
            New BridgeFenceProfilePoint(lateral * 0.92, centerHeight + height * 0.46),
            New BridgeFenceProfilePoint(lateral * 0.74, centerHeight + height / 2)
        }

        ' Seeds the centerline with the first control point. AppendSmoothSegment adds only the
        ' points after each segment start, so shared control points are not duplicated, and ten
        ' segments of four steps give 41 points.
        Dim centerline As New List(Of BridgeFenceProfilePoint) From {
            New BridgeFenceProfilePoint(axis(0).Y, axis(0).Z)
        }
        For index As Integer = 0 To axis.Count - 2
            AppendSmoothSegment(centerline, axis(index), axis(index + 1), 4)
        Next
        ' Offsetting the centerline by half the thickness on each side gives the two faces.
        ' Reversing the lower face and appending it makes one loop that runs up one face and back
        ' down the other, 41 + 41 = 82 points.
        Dim upper As List(Of BridgeFenceProfilePoint) = OffsetOpenPolyline(centerline, thickness / 2)
        Dim lower As List(Of BridgeFenceProfilePoint) = OffsetOpenPolyline(centerline, -thickness / 2)
        lower.Reverse()
        upper.AddRange(lower)

        ' The offset faces reach beyond the centerline's extent, so the loop's bounding box is
        ' mapped back onto the requested depth and height. This keeps the outer size independent
        ' of the thickness.
        Dim minY As Double = upper.Min(Function(point As BridgeFenceProfilePoint) point.Y)
        Dim maxY As Double = upper.Max(Function(point As BridgeFenceProfilePoint) point.Y)
        Dim minZ As Double = upper.Min(Function(point As BridgeFenceProfilePoint) point.Z)
        Dim maxZ As Double = upper.Max(Function(point As BridgeFenceProfilePoint) point.Z)
        For Each point As BridgeFenceProfilePoint In upper
            ' Linear map: minY goes to -lateral and maxY to +lateral, so a point midway between
            ' them lands on Y = 0. Z is mapped the same way onto bottom..bottom+height.
            point.Y = -lateral + (point.Y - minY) * depth / (maxY - minY)
            point.Z = bottom + (point.Z - minZ) * height / (maxZ - minZ)
        Next
        Return upper
    End Function

    ''' <summary>
    ''' Adds the points for steps 1 through subdivisions, leaving out the segment's start point. Z
    ''' moves linearly with the step fraction, while Y follows the cosine ease (1 - cos(pi*t))/2,
    ''' whose slope is zero at both ends. The path therefore runs vertically through every control
    ''' point and the W bends come out rounded. For 4 subdivisions the Y weights are about 0.146,
    ''' 0.5, 0.854 and 1, so the last added point lands on the segment's end.
    ''' </summary>
    Private Shared Sub AppendSmoothSegment(result As IList(Of BridgeFenceProfilePoint), first As BridgeFenceProfilePoint, second As BridgeFenceProfilePoint, subdivisions As Integer)
        For [step] As Integer = 1 To subdivisions
            Dim local As Double = [step] / subdivisions
            Dim weight As Double = (1 - Math.Cos(Math.PI * local)) / 2
            result.Add(New BridgeFenceProfilePoint(first.Y + (second.Y - first.Y) * weight, first.Z + (second.Z - first.Z) * local))
        Next
    End Sub

    ''' <summary>
    ''' Shifts each point along the unit normal of its local direction, found from the neighbours on
    ''' either side and one-sided at the two ends. The normal (-dZ, dY) is the direction turned a
    ''' quarter-turn left, so a positive distance moves left of travel and a negative one right. For
    ''' example, a segment heading straight up (dY 0, dZ 1) gives normal (-1, 0), so distance 0.002
    ''' moves Y by -0.002.
    ''' </summary>
    Private Shared Function OffsetOpenPolyline(points As IList(Of BridgeFenceProfilePoint), distance As Double) As List(Of BridgeFenceProfilePoint)
        Dim result As New List(Of BridgeFenceProfilePoint)(points.Count)
        For index As Integer = 0 To points.Count - 1
            Dim previous As Integer = Math.Max(0, index - 1)
            Dim following As Integer = Math.Min(points.Count - 1, index + 1)
            Dim dY As Double = points(following).Y - points(previous).Y
            Dim dZ As Double = points(following).Z - points(previous).Z
            Dim length As Double = Math.Sqrt(dY * dY + dZ * dZ)
            ' Neighbours at the same spot leave no direction to offset along, so the call throws
            ' rather than producing NaN coordinates.
            If length <= 1.0E-09 Then Throw New ArgumentException("Точки осевой линии W-профиля должны различаться.")
            Dim normalY As Double = -dZ / length
            Dim normalZ As Double = dY / length
            result.Add(New BridgeFenceProfilePoint(points(index).Y + normalY * distance, points(index).Z + normalZ * distance))
        Next
        Return result
    End Function
    ''' <summary>
    ''' A four-point trapezoid 0.45 wide at the base and 0.75 high, with the top narrowed to Y
    ''' 0.08..0.38. The first point is not repeated at the end.
    ''' </summary>
    Public Shared Function DefaultParapetProfile() As List(Of BridgeFenceProfilePoint)
        Return New List(Of BridgeFenceProfilePoint) From {
            New BridgeFenceProfilePoint(0, 0),
            New BridgeFenceProfilePoint(0.45, 0),
            New BridgeFenceProfilePoint(0.38, 0.75),
            New BridgeFenceProfilePoint(0.08, 0.75)
        }
    End Function
    ''' <summary>
    ''' A 0.3 by 0.18 rectangle, listed corner by corner from the origin without repeating the first
    ''' point.
    ''' </summary>
    Public Shared Function DefaultCurbProfile() As List(Of BridgeFenceProfilePoint)
        Return New List(Of BridgeFenceProfilePoint) From {
            New BridgeFenceProfilePoint(0, 0),
            New BridgeFenceProfilePoint(0.3, 0),
            New BridgeFenceProfilePoint(0.3, 0.18),
            New BridgeFenceProfilePoint(0, 0.18)
        }
    End Function

End Class
