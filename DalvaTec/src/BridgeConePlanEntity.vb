' Defines a background DWG entity that holds a closed cone outline, optional detail polylines, a
' hatch fill style, and three sets of handle locators that share one cone identifier and source
' fingerprint. Geometry comes in through SetGeometry or OnLoadFromStg and is validated and copied
' first. OnRegen then derives Bounds from every outline and detail point, and Layout emits a
' hatch, the outline and each detail line through BridgePlanHatch helpers. The three locator
' setters share _coneId and _sourceFingerprint, so any non-empty set must agree with the others on
' both values. OnSaveToStg and OnLoadFromStg use the same node keys, and loading clears all
' locator state and then replays the setters so stored data passes the same checks.
Imports System.ComponentModel
Imports System.IO
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Design
Imports Topomatic.Dwg.Entities
Imports Topomatic.Stg

''' <summary>
''' Постоянный объект DWG с планом бортового камня конуса подходной насыпи.
''' </summary>
<Global.Topomatic.ComponentModel.DesignAlias(BridgeConePlanEntity.EntityAlias)>
<Global.Topomatic.Dwg.Design.EntityController(GetType(BridgeConePlanEntityController))>
Public NotInheritable Class BridgeConePlanEntity
    Inherits DwgEntity

    ''' <summary>Алиас объекта в DWG.</summary>
    Public Const EntityAlias As String = "INFRA_BRIDGE_CONE_PLAN"

    ''' <summary>Слой DWG по умолчанию.</summary>
    Public Const DefaultPlanLayerName As String = "ИССО-П_Конусы (план)"

    ''' <summary>Имя штриховки заливки конуса по умолчанию.</summary>
    Public Const DefaultHatchPatternName As String = "SOLID"

    ''' <summary>Цвет заливки конуса по умолчанию.</summary>
    Public Const DefaultFillColorIndex As Integer = 9

    ''' <summary>Цвет контура конуса по умолчанию.</summary>
    Public Const DefaultPerimeterColorIndex As Integer = 8

    ''' <summary>
    ''' Closed outline in world coordinates. When set through SetGeometry it has at least four
    ''' points and its last point equals its first. Every geometric method treats fewer than four
    ''' points as no geometry.
    ''' </summary>
    Private _outline As Vector2D() = Array.Empty(Of Vector2D)()
    ''' <summary>
    ''' Detail polylines, each stored as its own array. Each line set through SetGeometry has at
    ''' least two finite points, and a line counts as closed only when its ends are exactly equal.
    ''' </summary>
    Private _detailLines As Vector2D()() = Array.Empty(Of Vector2D())()
    Private _fillColor As New CadColor(DefaultFillColorIndex)
    Private _hatchPatternName As String = DefaultHatchPatternName
    ''' <summary>
    ''' Hatch scale, kept positive and finite by the property setter and by the repair step at the
    ''' end of OnLoadFromStg.
    ''' </summary>
    Private _hatchScale As Double = 1.0R
    ''' <summary>
    ''' Hatch angle in degrees. It defaults to zero and is kept finite by the setter and on load.
    ''' </summary>
    Private _hatchAngle As Double
    ''' <summary>
    ''' Cone identifier shared by all three locator sets. A setter overwrites it only when its own
    ''' set is non-empty or the other two sets are empty, so clearing one set keeps the snapshot
    ''' that another non-empty set still relies on.
    ''' </summary>
    Private _coneId As String = String.Empty
    ''' <summary>
    ''' Fingerprint that pairs with _coneId and follows the same overwrite rule. Both are stored
    ''' trimmed.
    ''' </summary>
    Private _sourceFingerprint As String = String.Empty
    Private _stairLocators As BridgeConePlanStairLocator() = Array.Empty(Of BridgeConePlanStairLocator)()
    ''' <summary>
    ''' Full finished crest polyline, kept only while stair locators exist. Consecutive exact
    ''' duplicate points are removed when it is set.
    ''' </summary>
    Private _worldFinishedCrest As Vector2D() = Array.Empty(Of Vector2D)()
    Private _roadTransitionLocators As BridgeConePlanRoadTransitionLocator() = Array.Empty(Of BridgeConePlanRoadTransitionLocator)()
    Private _standardSideExtensionLocators As BridgeConePlanStandardSideExtensionLocator() = Array.Empty(Of BridgeConePlanStandardSideExtensionLocator)()

    ''' <summary>Регистрирует фабрику объекта в библиотеке DWG.</summary>
    Public Shared Sub RegisterActivator()
        ' Maps the alias to a parameterless factory so the drawing can construct this type from
        ' the alias alone.
        Global.Topomatic.Dwg.Drawing.RegisterActivator(EntityAlias, Function() New BridgeConePlanEntity())
    End Sub

    ''' <summary>Создает объект плана конуса.</summary>
    Public Sub New()
        MyBase.New()
        ' Color starts at the perimeter default, while the fill uses the separate _fillColor
        ' field.
        Color = New CadColor(DefaultPerimeterColorIndex)
    End Sub

    ''' <summary>Возвращает копию замкнутого контура конуса.</summary>
    <Browsable(False)>
    Public ReadOnly Property Outline As Vector2D()
        Get
            ' Returns a copy of the array, so a caller cannot replace points inside the stored
            ' outline.
            Return CType(_outline.Clone(), Vector2D())
        End Get
    End Property

    ''' <summary>Возвращает копии линий детализации.</summary>
    <Browsable(False)>
    Public ReadOnly Property DetailLines As Vector2D()()
        Get
            ' CloneLines copies every inner array as well as the outer one, so changes to the
            ' result never reach the stored detail lines.
            Return CloneLines(_detailLines)
        End Get
    End Property

    ''' <summary>Возвращает идентификатор конуса из последнего чтения DWG.</summary>
    <Browsable(False)>
    Friend ReadOnly Property ConeId As String
        Get
            Return _coneId
        End Get
    End Property

    ''' <summary>Возвращает контрольный отпечаток исходной геометрии конуса.</summary>
    <Browsable(False)>
    Friend ReadOnly Property SourceFingerprint As String
        Get
            Return _sourceFingerprint
        End Get
    End Property

    ''' <summary>Возвращает копии ручек лестниц из атрибутов DWG блока плана.</summary>
    <Browsable(False)>
    Friend ReadOnly Property StairLocators As BridgeConePlanStairLocator()
        Get
            ' Each locator is copied through its Copy method, so callers get independent objects.
            Return CloneStairLocators(_stairLocators)
        End Get
    End Property

    ''' <summary>Возвращает копию полной мировой бровки готовой поверхности из атрибутов DWG.</summary>
    <Browsable(False)>
    Friend ReadOnly Property WorldFinishedCrest As Vector2D()
        Get
            Return CType(_worldFinishedCrest.Clone(), Vector2D())
        End Get
    End Property

    ''' <summary>Возвращает копии ручек дорожного сопряжения из атрибутов DWG блока плана.</summary>
    <Browsable(False)>
    Friend ReadOnly Property RoadTransitionLocators As BridgeConePlanRoadTransitionLocator()
        Get
            Return CloneRoadTransitionLocators(_roadTransitionLocators)
        End Get
    End Property

    ''' <summary>Возвращает копии ручек продления односторонних откосов из атрибутов DWG блока плана.</summary>
    <Browsable(False)>
    Friend ReadOnly Property StandardSideExtensionLocators As BridgeConePlanStandardSideExtensionLocator()
        Get
            Return CloneStandardSideExtensionLocators(_standardSideExtensionLocators)
        End Get
    End Property

    ''' <summary>Возвращает или задает цвет заливки.</summary>
    <Category("Оформление")>
    <DisplayName("Цвет заливки")>
    Public Property FillColor As CadColor
        Get
            Return _fillColor
        End Get
        Set(value As CadColor)
            ' An unchanged value returns early, which avoids a BeginUpdate, Regen and EndUpdate
            ' cycle.
            If _fillColor = value Then
                Return
            End If
            ' The update bracket wraps both the assignment and the Regen. The Finally makes sure
            ' EndUpdate runs even if Regen throws.
            BeginUpdate()
            Try
                _fillColor = value
                Regen(EventArgs.Empty)
            Finally
                EndUpdate()
            End Try
        End Set
    End Property

    ''' <summary>Возвращает или задает штриховку заливки.</summary>
    <Category("Оформление")>
    <DisplayName("Штриховка")>
    Public Property HatchPatternName As String
        Get
            Return _hatchPatternName
        End Get
        Set(value As String)
            ' The stored name always comes from NormalizePatternName. The ordinal comparison is
            ' made against that normalized result, so only a change that survives normalization
            ' triggers a regen.
            Dim normalValue = BridgePlanHatch.NormalizePatternName(value)
            If Not String.Equals(_hatchPatternName, normalValue, StringComparison.Ordinal) Then
                BeginUpdate()
                Try
                    _hatchPatternName = normalValue
                    Regen(EventArgs.Empty)
                Finally
                    EndUpdate()
                End Try
            End If
        End Set
    End Property

    ''' <summary>Возвращает или задает масштаб штриховки.</summary>
    <Category("Оформление")>
    <DisplayName("Масштаб штриховки")>
    Public Property HatchScale As Double
        Get
            Return _hatchScale
        End Get
        Set(value As Double)
            ' Rejects NaN, infinities, zero and negatives. For example, 0 and -2 throw, and 0.5 is
            ' accepted.
            If Not IsFinite(value) OrElse value <= 0.0R Then
                Throw New ArgumentOutOfRangeException(NameOf(value), "Масштаб штриховки должен быть положительным конечным числом.")
            End If
            If _hatchScale <> value Then
                BeginUpdate()
                Try
                    _hatchScale = value
                    Regen(EventArgs.Empty)
                Finally
                    EndUpdate()
                End Try
            End If
        End Set
    End Property

    ''' <summary>Возвращает или задает угол штриховки в градусах.</summary>
    <Category("Оформление")>
    <DisplayName("Угол штриховки")>
    Public Property HatchAngle As Double
        Get
            Return _hatchAngle
        End Get
        Set(value As Double)
            ' Any finite angle is accepted, including negative values and values beyond 360. Only
            ' NaN and infinities throw.
            If Not IsFinite(value) Then
                Throw New ArgumentOutOfRangeException(NameOf(value), "Угол штриховки должен быть конечным числом.")
            End If
            If _hatchAngle <> value Then
                BeginUpdate()
                Try
                    _hatchAngle = value
                    Regen(EventArgs.Empty)
                Finally
                    EndUpdate()
                End Try
            End If
        End Set
    End Property

    ''' <summary>Возвращает алиас объекта.</summary>
    Public Overrides ReadOnly Property EntityName As String
        Get
            Return EntityAlias
        End Get
    End Property

    ''' <summary>Возвращает признак фонового порядка прорисовки.</summary>
    Public Overrides ReadOnly Property IsBackgroud As Boolean
        Get
            ' Always True, which places the entity in background drawing order.
            Return True
        End Get
    End Property

    ''' <summary>Устанавливает мировую геометрию конуса.</summary>
    Public Sub SetGeometry(outline As IEnumerable(Of Vector2D), details As IEnumerable(Of IEnumerable(Of Vector2D)))
        ' Both inputs are validated and copied before any field changes, so a rejected outline or
        ' detail line leaves the previous geometry in place.
        Dim normalOutline = ValidateOutline(outline)
        Dim normalDetails = ValidateDetails(details)
        BeginUpdate()
        Try
            _outline = normalOutline
            _detailLines = normalDetails
            ' Regen runs only after both fields are assigned, so the refresh sees a matching
            ' outline and detail set.
            Regen(EventArgs.Empty)
        Finally
            EndUpdate()
        End Try
    End Sub

    ''' <summary>Устанавливает локаторы ручек лестниц вместе с локальным снимком исходной геометрии.</summary>
    Friend Sub SetStairLocators(
        coneId As String,
        sourceFingerprint As String,
        values As IEnumerable(Of BridgeConePlanStairLocator))
        ' Passes no crest. NormalizeWorldFinishedCrest turns that into an empty array, and the
        ' four-argument overload then applies its crest rule to it.
        SetStairLocators(coneId, sourceFingerprint, values, Nothing)
    End Sub

    ''' <summary>Устанавливает локаторы ручек лестниц вместе с локальным снимком исходной геометрии.</summary>
    Friend Sub SetStairLocators(
        coneId As String,
        sourceFingerprint As String,
        values As IEnumerable(Of BridgeConePlanStairLocator),
        worldFinishedCrest As IEnumerable(Of Vector2D))
        ' A null sequence means no locators. Each non-null locator is copied so later changes by
        ' the caller do not reach the stored ones. Null entries are kept so the loop below rejects
        ' them.
        Dim newLocators = If(values Is Nothing,
            Array.Empty(Of BridgeConePlanStairLocator)(),
            values.Select(Function(value) If(value Is Nothing, Nothing, value.Copy())).ToArray())
        ' The crest is normalized before any locator checks, so a non-finite crest point throws
        ' even when the locator list is empty.
        Dim newWorldFinishedCrest = NormalizeWorldFinishedCrest(worldFinishedCrest)
        ' Null becomes empty and surrounding spaces are trimmed, so " A " and "A" compare as equal
        ' in the snapshot checks below.
        Dim normalConeId = If(coneId, String.Empty).Trim()
        Dim normalSourceFingerprint = If(sourceFingerprint, String.Empty).Trim()
        ' Identifier, fingerprint and per-locator checks apply only when there is at least one
        ' locator. An empty list is always accepted.
        If newLocators.Length > 0 Then
            If normalConeId.Length = 0 Then
                Throw New InvalidDataException("Идентификатор конуса для ручек лестниц не задан.")
            End If
            If normalSourceFingerprint.Length = 0 Then
                Throw New InvalidDataException("Контрольный отпечаток конуса для ручек лестниц не задан.")
            End If
            ' An ordinal set catches duplicate stair ids. For example, ids S1, S2, S1 fail on the
            ' third Add. Null or blank ids also fail.
            Dim stairIds As New HashSet(Of String)(StringComparer.Ordinal)
            For Each locator As BridgeConePlanStairLocator In newLocators
                If locator Is Nothing OrElse String.IsNullOrWhiteSpace(locator.StairId) OrElse
                   Not stairIds.Add(locator.StairId) Then
                    Throw New InvalidDataException("Идентификаторы лестниц для ручек отсутствуют или повторяются.")
                End If
                ' Both handle points must have finite coordinates. A point loaded from a missing
                ' key is NaN and fails here.
                If Not IsFinite(locator.WorldUpper) OrElse Not IsFinite(locator.WorldLower) Then
                    Throw New InvalidDataException("Координаты ручек лестницы недопустимы.")
                End If
                ' A locator without an anchor mode skips the mode and direction checks. An integer
                ' read from storage that matches neither known mode throws here.
                If locator.AnchorMode.HasValue Then
                    Select Case locator.AnchorMode.Value
                        Case BridgeConeStairAnchorMode.FinishedCrest
                            Exit Select
                        Case BridgeConeStairAnchorMode.FreePoint
                            Exit Select
                        Case Else
                            Throw New InvalidDataException("Режим привязки лестницы задан неверно.")
                    End Select
                End If
                ' With a mode set, the upper and lower handles are lifted to design points at zero
                ' elevation. HasUsableDirection must then accept them as giving a direction.
                If locator.AnchorMode.HasValue AndAlso
                   Not BridgeConeStairHandleGeometry.HasUsableDirection(
                       New BridgeConeDesignPoint(locator.WorldUpper.X, locator.WorldUpper.Y, 0.0R),
                       New BridgeConeDesignPoint(locator.WorldLower.X, locator.WorldLower.Y, 0.0R)) Then
                    Throw New InvalidDataException("Координаты ручек лестницы не задают направление.")
                End If
            Next
            ' A crest is required only when at least one locator anchors to the finished crest.
            ' Free-point or mode-less locators need none.
            If newLocators.Any(Function(value) value.AnchorMode.HasValue AndAlso
                  value.AnchorMode.Value = BridgeConeStairAnchorMode.FinishedCrest) AndAlso
               Not HasUsableWorldFinishedCrest(newWorldFinishedCrest) Then
                Throw New InvalidDataException("Для лестницы на бровке не задана полная бровка готовой поверхности.")
            End If
        Else
            ' Without stair locators the crest is discarded, so a crest is never stored without
            ' stairs.
            newWorldFinishedCrest = Array.Empty(Of Vector2D)()
        End If
        ' If road transition or side extension locators are already stored, a new non-empty stair
        ' set must carry the same trimmed id and fingerprint. Otherwise the handles would come
        ' from different geometry snapshots.
        If newLocators.Length > 0 Then
            If _roadTransitionLocators.Length > 0 OrElse
               _standardSideExtensionLocators.Length > 0 Then
                If Not String.Equals(_coneId, normalConeId, StringComparison.Ordinal) OrElse
                   Not String.Equals(_sourceFingerprint, normalSourceFingerprint, StringComparison.Ordinal) Then
                    Throw New InvalidDataException("Ручки конуса относятся к разным снимкам геометрии.")
                End If
            End If
        End If
        ' Example: non-empty stairs always set the snapshot. Clearing the stairs while road
        ' locators exist keeps the road snapshot. Clearing them when every set is empty resets the
        ' snapshot to the trimmed arguments.
        If newLocators.Length > 0 OrElse (_roadTransitionLocators.Length = 0 AndAlso
                                          _standardSideExtensionLocators.Length = 0) Then
            _coneId = normalConeId
            _sourceFingerprint = normalSourceFingerprint
        End If
        ' Fields are assigned only after every check has passed, so a call that throws leaves the
        ' previous locators, crest and snapshot unchanged.
        _stairLocators = newLocators
        _worldFinishedCrest = newWorldFinishedCrest
    End Sub

    ''' <summary>Устанавливает локаторы ручек дорожного сопряжения вместе с локальным снимком исходной геометрии.</summary>
    Friend Sub SetRoadTransitionLocators(
        coneId As String,
        sourceFingerprint As String,
        values As IEnumerable(Of BridgeConePlanRoadTransitionLocator))
        ' Same copy rule as the stair setter: a null sequence becomes empty, and null entries
        ' survive only so the side check below can reject them.
        Dim newLocators = If(values Is Nothing,
            Array.Empty(Of BridgeConePlanRoadTransitionLocator)(),
            values.Select(Function(value) If(value Is Nothing, Nothing, value.Copy())).ToArray())
        Dim normalConeId = If(coneId, String.Empty).Trim()
        Dim normalSourceFingerprint = If(sourceFingerprint, String.Empty).Trim()
        If newLocators.Length > 0 Then
            If normalConeId.Length = 0 Then
                Throw New InvalidDataException("Идентификатор конуса для ручек дорожного сопряжения не задан.")
            End If
            If normalSourceFingerprint.Length = 0 Then
                Throw New InvalidDataException("Контрольный отпечаток конуса для ручек дорожного сопряжения не задан.")
            End If
            ' The snapshot agreement check runs before the per-locator checks. Both kinds of
            ' failure throw InvalidDataException, and neither changes any field.
            If _stairLocators.Length > 0 OrElse
               _standardSideExtensionLocators.Length > 0 Then
                If Not String.Equals(_coneId, normalConeId, StringComparison.Ordinal) OrElse
                   Not String.Equals(_sourceFingerprint, normalSourceFingerprint, StringComparison.Ordinal) Then
                    Throw New InvalidDataException("Ручки конуса относятся к разным снимкам геометрии.")
                End If
            End If
            ' Only Left and Right are valid, and each side may appear once, so a valid set holds
            ' zero, one or two locators.
            Dim sides As New HashSet(Of BridgeConeRoadTransitionGuideSide)()
            For Each locator As BridgeConePlanRoadTransitionLocator In newLocators
                If locator Is Nothing OrElse
                   (locator.Side <> BridgeConeRoadTransitionGuideSide.Left AndAlso
                    locator.Side <> BridgeConeRoadTransitionGuideSide.Right) OrElse
                   Not sides.Add(locator.Side) Then
                    Throw New InvalidDataException("Стороны ручек дорожного сопряжения отсутствуют или повторяются.")
                End If
                ' Checks finite coordinates, a guide with positive length, and that the endpoint
                ' lies on that guide.
                ValidateRoadTransitionLocator(locator)
            Next
        End If
        ' Same snapshot overwrite rule as the other setters, here with the stair and side
        ' extension sets playing the role of the other sets.
        If newLocators.Length > 0 OrElse (_stairLocators.Length = 0 AndAlso
                                          _standardSideExtensionLocators.Length = 0) Then
            _coneId = normalConeId
            _sourceFingerprint = normalSourceFingerprint
        End If
        ' Assigned last, after all validation, so a failed call keeps the previous road locators.
        _roadTransitionLocators = newLocators
    End Sub

    ''' <summary>Устанавливает локаторы ручек продления односторонних откосов вместе с локальным снимком исходной геометрии.</summary>
    Friend Sub SetStandardSideExtensionLocators(
        coneId As String,
        sourceFingerprint As String,
        values As IEnumerable(Of BridgeConePlanStandardSideExtensionLocator))
        ' Same copy rule as the other setters: a null sequence becomes empty, and null entries are
        ' kept so the side check can reject them.
        Dim newLocators = If(values Is Nothing,
            Array.Empty(Of BridgeConePlanStandardSideExtensionLocator)(),
            values.Select(Function(value) If(value Is Nothing, Nothing, value.Copy())).ToArray())
        Dim normalConeId = If(coneId, String.Empty).Trim()
        Dim normalSourceFingerprint = If(sourceFingerprint, String.Empty).Trim()
        If newLocators.Length > 0 Then
            If normalConeId.Length = 0 Then
                Throw New InvalidDataException("Идентификатор конуса для ручек продления откосов не задан.")
            End If
            If normalSourceFingerprint.Length = 0 Then
                Throw New InvalidDataException("Контрольный отпечаток конуса для ручек продления откосов не задан.")
            End If
            ' A non-empty set must match the snapshot already used by any stored stair or road
            ' transition locators.
            If _stairLocators.Length > 0 OrElse
               _roadTransitionLocators.Length > 0 Then
                If Not String.Equals(_coneId, normalConeId, StringComparison.Ordinal) OrElse
                   Not String.Equals(_sourceFingerprint, normalSourceFingerprint, StringComparison.Ordinal) Then
                    Throw New InvalidDataException("Ручки конуса относятся к разным снимкам геометрии.")
                End If
            End If
            ' Left and Right are the only valid sides, each allowed once, so at most two side
            ' extension locators are stored.
            Dim sides As New HashSet(Of BridgeConeStandardSideExtensionSide)()
            For Each locator As BridgeConePlanStandardSideExtensionLocator In newLocators
                If locator Is Nothing OrElse
                   (locator.Side <> BridgeConeStandardSideExtensionSide.Left AndAlso
                    locator.Side <> BridgeConeStandardSideExtensionSide.Right) OrElse
                   Not sides.Add(locator.Side) Then
                    Throw New InvalidDataException("Стороны ручек продления откосов отсутствуют или повторяются.")
                End If
                ' Unlike the road guide, this guide must have exactly two points, and the endpoint
                ' must lie on that single segment.
                ValidateStandardSideExtensionLocator(locator)
            Next
        End If
        ' Snapshot overwrite rule shared with the other two setters. The snapshot fields change
        ' only if this set is non-empty or the other two sets are empty.
        If newLocators.Length > 0 OrElse (_stairLocators.Length = 0 AndAlso
                                          _roadTransitionLocators.Length = 0) Then
            _coneId = normalConeId
            _sourceFingerprint = normalSourceFingerprint
        End If
        _standardSideExtensionLocators = newLocators
    End Sub

    ''' <summary>Добавляет линии плана конуса в список объектов DWG.</summary>
    Public Overrides Sub Layout(entities As IList(Of DwgEntity), e As LayoutEntityEventArgs)
        ' A null target list throws at once instead of silently drawing nothing.
        If entities Is Nothing Then
            Throw New ArgumentNullException(NameOf(entities))
        End If
        ' Four points is the smallest closed ring (a triangle plus its repeated start). A shorter
        ' outline, such as one loaded empty, produces no entities.
        If _outline.Length < 4 Then
            Return
        End If
        ' The hatch is added first, followed by the closed outline and then the detail lines, in
        ' that list order.
        entities.Add(CreateHatch())
        entities.Add(CreatePolyline(_outline, True))
        For Each detailPoints In _detailLines
            ' A detail line is closed only when its first and last points are exactly equal. For
            ' example, (0,0),(1,0),(0,0) is drawn closed and (0,0),(1,0) stays open.
            entities.Add(CreatePolyline(detailPoints, SamePoint(detailPoints(0), detailPoints(detailPoints.Length - 1))))
        Next
    End Sub

    ''' <summary>Проверяет пересечение объекта с областью.</summary>
    Public Overrides Function IntersectWith(boundsValue As BoundingBox2D, annotationScale As Double) As Boolean
        ' A quick box test against Bounds rejects distant regions before any per-segment work.
        If _outline.Length < 4 OrElse Not BoundsOverlap(Bounds, boundsValue) Then
            Return False
        End If

        ' Reports a hit when any outline vertex lies in the region or any outline edge crosses a
        ' region edge.
        If LineIntersectsBounds(_outline, boundsValue) Then
            Return True
        End If
        For Each detailPoints In _detailLines
            If LineIntersectsBounds(detailPoints, boundsValue) Then
                Return True
            End If
        Next

        ' When no line touches the region, the region may still lie wholly inside the cone, such
        ' as a small box in the middle of the fill. A corner that falls inside the outline catches
        ' that case.
        For Each cornerPoint In boundsValue.GetCorners()
            If ContainsPoint(cornerPoint) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>Создает временные объекты DWG для прямой отрисовки предпросмотра.</summary>
    Friend Function CreateLayoutEntities(highlight As Boolean) As List(Of DwgEntity)
        Dim result As New List(Of DwgEntity)()
        ' Reuses Layout with fixed event arguments and a fresh list, so preview entities match
        ' what Layout produces for the drawing.
        Layout(result, New LayoutEntityEventArgs(1.0R, 0.0R))
        ' Highlighting is applied to the finished list, so the layout itself does not depend on
        ' the highlight flag.
        If highlight Then BridgePlanHatch.Highlight(result)
        Return result
    End Function

    ''' <summary>Проверяет, попадает ли точка внутрь контура.</summary>
    Friend Function ContainsPoint(pointValue As Vector2D) As Boolean
        ' An outline shorter than a closed triangle contains nothing, which matches the guard in
        ' Layout.
        If _outline.Length < 4 Then
            Return False
        End If

        Dim inside = False
        ' Even-odd ray casting toward +X over consecutive vertex pairs. The last vertex repeats
        ' the first, so no extra wrap-around edge is needed.
        For index = 0 To _outline.Length - 2
            Dim first = _outline(index)
            Dim second = _outline(index + 1)
            ' A point on an edge, within PointOnSegment tolerance, counts as inside without
            ' needing a parity result.
            If PointOnSegment(pointValue, first, second) Then
                Return True
            End If
            ' This half-open test counts a vertex shared by two edges only once. It also skips
            ' horizontal edges, which keeps the division below from dividing by zero.
            If (first.Y > pointValue.Y) <> (second.Y > pointValue.Y) Then
                ' Example: for edge (0,0)-(2,4) and point (0.5,2), intersectX = 0 + 2*2/4 = 1.
                ' Since 1 >= 0.5, the crossing lies to the right and the parity flips.
                Dim intersectX = first.X + (pointValue.Y - first.Y) * (second.X - first.X) / (second.Y - first.Y)
                If intersectX >= pointValue.X Then
                    inside = Not inside
                End If
            End If
        Next
        Return inside
    End Function

    ''' <summary>Обновляет габариты объекта.</summary>
    Protected Overrides Sub OnRegen(e As EventArgs)
        ' Bounds cover the detail lines as well as the outline, so a detail line that extends past
        ' the outline still counts for hit tests.
        Dim points As New List(Of Vector2D)(_outline)
        For Each detailPoints In _detailLines
            points.AddRange(detailPoints)
        Next
        ' Empty geometry gives empty Bounds instead of letting Min and Max throw on an empty
        ' sequence.
        If points.Count = 0 Then
            Bounds = BoundingBox2D.Empty
            Return
        End If

        ' Axis-aligned box built from separate X and Y extremes. For example, points (1,5) and
        ' (4,2) give minimum (1,2) and maximum (4,5).
        Dim minimum = New Vector2D(points.Min(Function(pointValue) pointValue.X), points.Min(Function(pointValue) pointValue.Y))
        Dim maximum = New Vector2D(points.Max(Function(pointValue) pointValue.X), points.Max(Function(pointValue) pointValue.Y))
        Bounds = New BoundingBox2D(minimum, maximum)
    End Sub

    ''' <summary>Копирует данные плана конуса в другой объект.</summary>
    Protected Overrides Sub OnAssign(entity As DwgEntity)
        ' Only another cone plan entity can be assigned. Any other type throws before any field
        ' changes.
        Dim source = TryCast(entity, BridgeConePlanEntity)
        If source Is Nothing Then
            Throw New ArgumentException("Нельзя назначить данные объекта другого типа.", NameOf(entity))
        End If
        ' Every array and locator is copied, so the two entities share no mutable state, and later
        ' in-place transforms of one do not affect the other.
        _outline = CType(source._outline.Clone(), Vector2D())
        _detailLines = CloneLines(source._detailLines)
        _fillColor = source._fillColor
        _hatchPatternName = source._hatchPatternName
        _hatchScale = source._hatchScale
        _hatchAngle = source._hatchAngle
        _coneId = source._coneId
        _sourceFingerprint = source._sourceFingerprint
        _stairLocators = CloneStairLocators(source._stairLocators)
        _worldFinishedCrest = CType(source._worldFinishedCrest.Clone(), Vector2D())
        _roadTransitionLocators = CloneRoadTransitionLocators(source._roadTransitionLocators)
        _standardSideExtensionLocators = CloneStandardSideExtensionLocators(source._standardSideExtensionLocators)
        ' Bounds are recomputed directly through OnRegen because the geometry fields were
        ' replaced.
        OnRegen(EventArgs.Empty)
    End Sub

    ''' <summary>Применяет аффинное преобразование.</summary>
    Protected Overrides Sub OnTransform(matrixValue As Matrix)
        ' Points are transformed in place. This is possible because the setters, the loader and
        ' OnAssign always store arrays that belong only to this entity.
        For index = 0 To _outline.Length - 1
            _outline(index) = Vector2D.Transform(_outline(index), matrixValue)
        Next
        For lineIndex = 0 To _detailLines.Length - 1
            For pointIndex = 0 To _detailLines(lineIndex).Length - 1
                _detailLines(lineIndex)(pointIndex) = Vector2D.Transform(_detailLines(lineIndex)(pointIndex), matrixValue)
            Next
        Next
        ' Stair locators are rebuilt rather than mutated. Id, name and anchor mode carry over
        ' unchanged, and only the two handle points are transformed.
        For index = 0 To _stairLocators.Length - 1
            Dim locator = _stairLocators(index)
            _stairLocators(index) = New BridgeConePlanStairLocator(
                locator.StairId,
                locator.Name,
                Vector2D.Transform(locator.WorldUpper, matrixValue),
                Vector2D.Transform(locator.WorldLower, matrixValue),
                locator.AnchorMode)
        Next
        ' The crest moves with the same matrix as the stair handles, so crest-anchored handles
        ' stay aligned with it.
        For index = 0 To _worldFinishedCrest.Length - 1
            _worldFinishedCrest(index) = Vector2D.Transform(_worldFinishedCrest(index), matrixValue)
        Next
        ' Road transition locators are rebuilt with a transformed endpoint and a transformed
        ' guide. The endpoint therefore stays on its guide under an affine map.
        For index = 0 To _roadTransitionLocators.Length - 1
            Dim locator = _roadTransitionLocators(index)
            _roadTransitionLocators(index) = New BridgeConePlanRoadTransitionLocator(
                locator.Side,
                Vector2D.Transform(locator.WorldEndpoint, matrixValue),
                locator.WorldFullGuide.Select(Function(pointValue) Vector2D.Transform(pointValue, matrixValue)))
        Next
        ' Side extension locators get the same treatment: endpoint and both guide points go
        ' through the same matrix.
        For index = 0 To _standardSideExtensionLocators.Length - 1
            Dim locator = _standardSideExtensionLocators(index)
            _standardSideExtensionLocators(index) = New BridgeConePlanStandardSideExtensionLocator(
                locator.Side,
                Vector2D.Transform(locator.WorldEndpoint, matrixValue),
                locator.WorldFullGuide.Select(Function(pointValue) Vector2D.Transform(pointValue, matrixValue)))
        Next
        ' Bounds are refreshed after all points have moved.
        OnRegen(EventArgs.Empty)
    End Sub

    ''' <summary>Сохраняет мировую геометрию в суммарной записи DWG.</summary>
    Protected Overrides Sub OnSaveToStg(node As StgNode)
        ' The outline and each detail line are saved as arrays of point nodes. Each detail line
        ' gets its own node holding a Points array, which matches what OnLoadFromStg reads.
        Dim outlineArray = node.AddArray("Outline", StgType.Stg)
        For Each pointValue In _outline
            pointValue.SaveToStg(outlineArray.AddNode())
        Next
        Dim detailArray = node.AddArray("DetailLines", StgType.Stg)
        For Each detailLine In _detailLines
            Dim lineArray = detailArray.AddNode().AddArray("Points", StgType.Stg)
            For Each detailPoint In detailLine
                detailPoint.SaveToStg(lineArray.AddNode())
            Next
        Next
        ' The color is stored as its compressed integer form and restored with FromCompressValue.
        node.AddInt32("FillColor", _fillColor.ToCompressValue())
        node.AddString("HatchPatternName", _hatchPatternName)
        node.AddDouble("HatchScale", _hatchScale)
        node.AddDouble("HatchAngle", _hatchAngle)
        ' The snapshot is saved once at entity level, not per locator, because all three sets
        ' share it.
        node.AddString("ConeId", _coneId)
        node.AddString("SourceFingerprint", _sourceFingerprint)
        Dim stairArray = node.AddArray("StairLocators", StgType.Stg)
        For Each locator In _stairLocators
            Dim stairNode = stairArray.AddNode()
            stairNode.AddString("StairId", locator.StairId)
            stairNode.AddString("Name", locator.Name)
            stairNode.AddDouble("UpperX", locator.WorldUpper.X)
            stairNode.AddDouble("UpperY", locator.WorldUpper.Y)
            stairNode.AddDouble("LowerX", locator.WorldLower.X)
            stairNode.AddDouble("LowerY", locator.WorldLower.Y)
            ' AnchorMode is written only when it has a value, so on load a missing key restores
            ' Nothing.
            If locator.AnchorMode.HasValue Then
                stairNode.AddInt32("AnchorMode", CInt(locator.AnchorMode.Value))
            End If
        Next
        ' The crest key is omitted when the crest is empty. On load a missing key yields an empty
        ' crest, so the round trip is the same.
        If _worldFinishedCrest.Length > 0 Then
            Dim crestArray = node.AddArray("WorldFinishedCrest", StgType.Stg)
            For Each pointValue In _worldFinishedCrest
                pointValue.SaveToStg(crestArray.AddNode())
            Next
        End If
        ' The array is written even when empty. Each locator stores its side as an integer, its
        ' endpoint as separate X and Y values, and its full guide.
        Dim transitionArray = node.AddArray("RoadTransitionLocators", StgType.Stg)
        For Each locator In _roadTransitionLocators
            Dim locatorNode = transitionArray.AddNode()
            locatorNode.AddInt32("Side", CInt(locator.Side))
            locatorNode.AddDouble("EndpointX", locator.WorldEndpoint.X)
            locatorNode.AddDouble("EndpointY", locator.WorldEndpoint.Y)
            Dim guideArray = locatorNode.AddArray("FullGuide", StgType.Stg)
            For Each pointValue In locator.WorldFullGuide
                pointValue.SaveToStg(guideArray.AddNode())
            Next
        Next
        ' Same layout as the road transition array, under its own key, so the two sets stay
        ' separate on load.
        Dim extensionArray = node.AddArray("StandardSideExtensionLocators", StgType.Stg)
        For Each locator In _standardSideExtensionLocators
            Dim locatorNode = extensionArray.AddNode()
            locatorNode.AddInt32("Side", CInt(locator.Side))
            locatorNode.AddDouble("EndpointX", locator.WorldEndpoint.X)
            locatorNode.AddDouble("EndpointY", locator.WorldEndpoint.Y)
            Dim guideArray = locatorNode.AddArray("FullGuide", StgType.Stg)
            For Each pointValue In locator.WorldFullGuide
                pointValue.SaveToStg(guideArray.AddNode())
            Next
        Next
    End Sub

    ''' <summary>Восстанавливает мировую геометрию из суммарной записи DWG.</summary>
    Protected Overrides Sub OnLoadFromStg(node As StgNode)
        ' Missing keys give empty geometry instead of an error. Outline points are read as stored,
        ' without ValidateOutline, so Layout, IntersectWith and ContainsPoint each check the
        ' length themselves.
        Dim outlinePoints As New List(Of Vector2D)()
        If node.IsExists("Outline") Then
            Dim outlineArray = node.GetArray("Outline", StgType.Stg)
            For index = 0 To outlineArray.Count - 1
                outlinePoints.Add(Vector2D.LoadFromStg(outlineArray.GetNode(index)))
            Next
        End If
        Dim detailItems As New List(Of Vector2D())()
        If node.IsExists("DetailLines") Then
            Dim detailArray = node.GetArray("DetailLines", StgType.Stg)
            For lineIndex = 0 To detailArray.Count - 1
                Dim lineNode = detailArray.GetNode(lineIndex)
                Dim pointItems As New List(Of Vector2D)()
                If lineNode.IsExists("Points") Then
                    Dim pointArray = lineNode.GetArray("Points", StgType.Stg)
                    For pointIndex = 0 To pointArray.Count - 1
                        pointItems.Add(Vector2D.LoadFromStg(pointArray.GetNode(pointIndex)))
                    Next
                End If
                detailItems.Add(pointItems.ToArray())
            Next
        End If

        _outline = outlinePoints.ToArray()
        _detailLines = detailItems.ToArray()
        ' The defaults here match the field initializers, so an older record without style keys
        ' loads like a new entity.
        _fillColor = CadColor.FromCompressValue(node.GetInt32("FillColor", New CadColor(DefaultFillColorIndex).ToCompressValue()))
        _hatchPatternName = node.GetString("HatchPatternName", DefaultHatchPatternName)
        _hatchScale = node.GetDouble("HatchScale", 1.0R)
        _hatchAngle = node.GetDouble("HatchAngle", 0.0R)
        ' Identifier and fingerprint stay in locals until the setters run, because the setters
        ' decide whether they are stored.
        Dim loadedConeId = node.GetString("ConeId", String.Empty)
        Dim loadedSourceFingerprint = node.GetString("SourceFingerprint", String.Empty)

        Dim loadedLocators As New List(Of BridgeConePlanStairLocator)()
        If node.IsExists("StairLocators") Then
            Dim stairArray = node.GetArray("StairLocators", StgType.Stg)
            For index = 0 To stairArray.Count - 1
                Dim stairNode = stairArray.GetNode(index)
                Dim loadedAnchorMode As BridgeConeStairAnchorMode? = Nothing
                If stairNode.IsExists("AnchorMode") Then
                    ' The integer is cast without a range check here. A value that matches neither
                    ' known mode is rejected by SetStairLocators below.
                    loadedAnchorMode = CType(stairNode.GetInt32("AnchorMode", -1), BridgeConeStairAnchorMode)
                End If
                ' Missing coordinate keys default to NaN, so an incomplete stair record fails the
                ' finite check in the setter instead of loading at the origin.
                loadedLocators.Add(New BridgeConePlanStairLocator(
                    stairNode.GetString("StairId", String.Empty),
                    stairNode.GetString("Name", String.Empty),
                    New Vector2D(stairNode.GetDouble("UpperX", Double.NaN), stairNode.GetDouble("UpperY", Double.NaN)),
                    New Vector2D(stairNode.GetDouble("LowerX", Double.NaN), stairNode.GetDouble("LowerY", Double.NaN)),
                    loadedAnchorMode))
            Next
        End If

        Dim loadedWorldFinishedCrest As New List(Of Vector2D)()
        If node.IsExists("WorldFinishedCrest") Then
            Dim crestArray = node.GetArray("WorldFinishedCrest", StgType.Stg)
            For index = 0 To crestArray.Count - 1
                loadedWorldFinishedCrest.Add(Vector2D.LoadFromStg(crestArray.GetNode(index)))
            Next
        End If

        Dim loadedTransitionLocators As New List(Of BridgeConePlanRoadTransitionLocator)()
        If node.IsExists("RoadTransitionLocators") Then
            Dim transitionArray = node.GetArray("RoadTransitionLocators", StgType.Stg)
            For index = 0 To transitionArray.Count - 1
                Dim locatorNode = transitionArray.GetNode(index)
                Dim loadedGuide As New List(Of Vector2D)()
                If locatorNode.IsExists("FullGuide") Then
                    Dim guideArray = locatorNode.GetArray("FullGuide", StgType.Stg)
                    For guideIndex = 0 To guideArray.Count - 1
                        loadedGuide.Add(Vector2D.LoadFromStg(guideArray.GetNode(guideIndex)))
                    Next
                End If
                ' A missing Side reads as -1, and the setter rejects it unless it equals Left or
                ' Right. Missing endpoint coordinates become NaN and fail the finite check.
                loadedTransitionLocators.Add(New BridgeConePlanRoadTransitionLocator(
                    CType(locatorNode.GetInt32("Side", -1), BridgeConeRoadTransitionGuideSide),
                    New Vector2D(locatorNode.GetDouble("EndpointX", Double.NaN), locatorNode.GetDouble("EndpointY", Double.NaN)),
                    loadedGuide))
            Next
        End If

        Dim loadedStandardExtensionLocators As New List(Of BridgeConePlanStandardSideExtensionLocator)()
        If node.IsExists("StandardSideExtensionLocators") Then
            Dim extensionArray = node.GetArray("StandardSideExtensionLocators", StgType.Stg)
            For index = 0 To extensionArray.Count - 1
                Dim locatorNode = extensionArray.GetNode(index)
                Dim loadedGuide As New List(Of Vector2D)()
                If locatorNode.IsExists("FullGuide") Then
                    Dim guideArray = locatorNode.GetArray("FullGuide", StgType.Stg)
                    For guideIndex = 0 To guideArray.Count - 1
                        loadedGuide.Add(Vector2D.LoadFromStg(guideArray.GetNode(guideIndex)))
                    Next
                End If
                ' Same defaults as for road transitions. The setter enforces the side, the finite
                ' checks and the exact two-point guide.
                loadedStandardExtensionLocators.Add(New BridgeConePlanStandardSideExtensionLocator(
                    CType(locatorNode.GetInt32("Side", -1), BridgeConeStandardSideExtensionSide),
                    New Vector2D(locatorNode.GetDouble("EndpointX", Double.NaN), locatorNode.GetDouble("EndpointY", Double.NaN)),
                    loadedGuide))
            Next
        End If

        ' All snapshot and locator fields are cleared first. Otherwise the setters' agreement
        ' checks would compare the loaded data with state from before the load.
        _coneId = String.Empty
        _sourceFingerprint = String.Empty
        _stairLocators = Array.Empty(Of BridgeConePlanStairLocator)()
        _worldFinishedCrest = Array.Empty(Of Vector2D)()
        _roadTransitionLocators = Array.Empty(Of BridgeConePlanRoadTransitionLocator)()
        _standardSideExtensionLocators = Array.Empty(Of BridgeConePlanStandardSideExtensionLocator)()
        ' Order matters: stairs, then road transition, then side extensions. Each later setter
        ' checks its id and fingerprint against those stored by an earlier non-empty set, and any
        ' mismatch or invalid data throws out of the load.
        SetStairLocators(
            loadedConeId,
            loadedSourceFingerprint,
            loadedLocators,
            loadedWorldFinishedCrest)
        SetRoadTransitionLocators(
            loadedConeId,
            loadedSourceFingerprint,
            loadedTransitionLocators)
        SetStandardSideExtensionLocators(
            loadedConeId,
            loadedSourceFingerprint,
            loadedStandardExtensionLocators)
        ' On load the name is limited to SOLID or ANSI31 in any letter case and stored uppercase.
        ' For example, ansi31 becomes ANSI31, while a blank name or any other pattern falls back
        ' to SOLID.
        If String.IsNullOrWhiteSpace(_hatchPatternName) OrElse
           (_hatchPatternName.ToUpperInvariant() <> DefaultHatchPatternName AndAlso
            _hatchPatternName.ToUpperInvariant() <> "ANSI31") Then
            _hatchPatternName = DefaultHatchPatternName
        Else
            _hatchPatternName = _hatchPatternName.ToUpperInvariant()
        End If
        ' A stored scale that is zero, negative or non-finite is replaced with 1 instead of
        ' throwing as the property setter would.
        If Not IsFinite(_hatchScale) OrElse _hatchScale <= 0.0R Then
            _hatchScale = 1.0R
        End If
        ' A non-finite stored angle is reset to zero, so the loaded entity always has a drawable
        ' hatch angle.
        If Not IsFinite(_hatchAngle) Then
            _hatchAngle = 0.0R
        End If
        ' Bounds are rebuilt from the freshly loaded outline and detail lines.
        OnRegen(EventArgs.Empty)
    End Sub

    Private Function CreateHatch() As DwgHatch
        ' The hatch boundary is the outline only. Detail lines are drawn as polylines but never
        ' filled.
        Return BridgePlanHatch.CreateHatch(Me, _outline, _hatchPatternName, _hatchAngle, _hatchScale, _fillColor)
    End Function

    Private Function CreatePolyline(points As Vector2D(), closed As Boolean) As DwgPolyline
        Return BridgePlanHatch.CreatePolyline(Me, points, closed)
    End Function


    ''' <summary>
    ''' Produces the stored outline array. The checks run in this order: null, closure and length,
    ''' finite coordinates, then distinct vertices and area.
    ''' </summary>
    Private Shared Function ValidateOutline(source As IEnumerable(Of Vector2D)) As Vector2D()
        If source Is Nothing Then
            Throw New ArgumentNullException(NameOf(source))
        End If
        Dim points = source.ToArray()
        ' Four points is the minimum because the last point must repeat the first exactly. For
        ' example, (0,0),(1,0),(0,1),(0,0) passes this step.
        If points.Length < 4 OrElse Not SamePoint(points(0), points(points.Length - 1)) Then
            Throw New ArgumentException("Контур конуса должен быть замкнут и содержать не менее трёх вершин.", NameOf(source))
        End If
        ' Non-finite coordinates are rejected before the text formatting and area steps use them.
        ValidateFinite(points, NameOf(source))
        ' Distinct vertices are counted by formatting each point with the round-trip R format in
        ' invariant culture. Only exactly equal doubles merge, and the closing duplicate point is
        ' left out.
        Dim uniquePoints = points.Take(points.Length - 1).
            Select(Function(pointValue) pointValue.X.ToString("R", Globalization.CultureInfo.InvariantCulture) & "," &
                                         pointValue.Y.ToString("R", Globalization.CultureInfo.InvariantCulture)).
            Distinct(StringComparer.Ordinal).Count()
        ' Rejects collinear or collapsed rings. The triangle above has a signed area of 0.5, while
        ' (0,0),(1,0),(2,0),(0,0) has three distinct vertices but area 0 and throws.
        If uniquePoints < 3 OrElse Math.Abs(SignedArea(points)) <= 0.000000000001R Then
            Throw New ArgumentException("Контур конуса должен содержать не менее трёх разных вершин и иметь ненулевую площадь.", NameOf(source))
        End If
        ' Returns a private copy. Orientation is not normalized, because the area check uses the
        ' absolute value.
        Return CType(points.Clone(), Vector2D())
    End Function

    ''' <summary>
    ''' An empty sequence is valid and gives no detail lines. A null sequence throws.
    ''' </summary>
    Private Shared Function ValidateDetails(source As IEnumerable(Of IEnumerable(Of Vector2D))) As Vector2D()()
        If source Is Nothing Then
            Throw New ArgumentNullException(NameOf(source))
        End If
        Dim result As New List(Of Vector2D())()
        For Each detailLine In source
            ' A null line inside the sequence is rejected, not skipped.
            If detailLine Is Nothing Then
                Throw New ArgumentException("Линия детализации конуса отсутствует.", NameOf(source))
            End If
            Dim points = detailLine.ToArray()
            ' A single point cannot form a segment, so each line needs at least two points.
            If points.Length < 2 Then
                Throw New ArgumentException("Линия детализации конуса должна содержать не менее двух точек.", NameOf(source))
            End If
            ValidateFinite(points, NameOf(source))
            ' Each line is copied, so the caller's enumerable and the stored arrays stay
            ' independent.
            result.Add(CType(points.Clone(), Vector2D()))
        Next
        Return result.ToArray()
    End Function

    Private Shared Sub ValidateFinite(points As IEnumerable(Of Vector2D), parameterName As String)
        For Each pointValue In points
            If Not IsFinite(pointValue.X) OrElse Not IsFinite(pointValue.Y) Then
                Throw New ArgumentException("Координаты геометрии конуса должны быть конечными.", parameterName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Null or empty input returns an empty array, so callers never receive Nothing.
    ''' </summary>
    Private Shared Function CloneLines(source As Vector2D()()) As Vector2D()()
        If source Is Nothing OrElse source.Length = 0 Then
            Return Array.Empty(Of Vector2D())()
        End If
        Dim result(source.Length - 1)() As Vector2D
        For index = 0 To source.Length - 1
            result(index) = CType(source(index).Clone(), Vector2D())
        Next
        Return result
    End Function

    ''' <summary>
    ''' Vertex containment is checked first, which catches lines lying wholly inside the box. Then
    ''' each segment is tested against the four box edges. A one-point line is checked only by
    ''' containment.
    ''' </summary>
    Private Shared Function LineIntersectsBounds(points As Vector2D(), boundsValue As BoundingBox2D) As Boolean
        For Each pointValue In points
            If PointInBounds(pointValue, boundsValue) Then
                Return True
            End If
        Next
        For index = 1 To points.Length - 1
            If SegmentIntersectsBounds(points(index - 1), points(index), boundsValue) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Uses closed intervals, so boxes that only touch along an edge or corner count as
    ''' overlapping.
    ''' </summary>
    Private Shared Function BoundsOverlap(first As BoundingBox2D, second As BoundingBox2D) As Boolean
        Return first.Left <= second.Right AndAlso
               first.Right >= second.Left AndAlso
               first.Bottom <= second.Top AndAlso
               first.Top >= second.Bottom
    End Function

    ''' <summary>
    ''' Boundary points count as inside, which is consistent with BoundsOverlap.
    ''' </summary>
    Private Shared Function PointInBounds(pointValue As Vector2D, boundsValue As BoundingBox2D) As Boolean
        Return pointValue.X >= boundsValue.Left AndAlso
               pointValue.X <= boundsValue.Right AndAlso
               pointValue.Y >= boundsValue.Bottom AndAlso
               pointValue.Y <= boundsValue.Top
    End Function

    ''' <summary>
    ''' Pairs corner i with corner i+1, wrapping the last corner to the first. This assumes
    ''' GetCorners lists the four corners in perimeter order.
    ''' </summary>
    Private Shared Function SegmentIntersectsBounds(first As Vector2D, second As Vector2D, boundsValue As BoundingBox2D) As Boolean
        Dim corners = boundsValue.GetCorners()
        For index = 0 To corners.Length - 1
            If SegmentsIntersect(first, second, corners(index), corners((index + 1) Mod corners.Length)) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Standard orientation test built on Cross, with collinear contact handled before the sign
    ''' comparison.
    ''' </summary>
    Private Shared Function SegmentsIntersect(firstStart As Vector2D, firstEnd As Vector2D, secondStart As Vector2D, secondEnd As Vector2D) As Boolean
        Dim firstOrientation = Cross(firstStart, firstEnd, secondStart)
        Dim secondOrientation = Cross(firstStart, firstEnd, secondEnd)
        Dim thirdOrientation = Cross(secondStart, secondEnd, firstStart)
        Dim fourthOrientation = Cross(secondStart, secondEnd, firstEnd)
        ' When an endpoint is exactly collinear with the other segment, PointOnSegment decides
        ' contact, so touching at an endpoint counts as an intersection.
        If firstOrientation = 0.0R AndAlso PointOnSegment(secondStart, firstStart, firstEnd) Then Return True
        If secondOrientation = 0.0R AndAlso PointOnSegment(secondEnd, firstStart, firstEnd) Then Return True
        If thirdOrientation = 0.0R AndAlso PointOnSegment(firstStart, secondStart, secondEnd) Then Return True
        If fourthOrientation = 0.0R AndAlso PointOnSegment(firstEnd, secondStart, secondEnd) Then Return True
        ' A proper crossing needs each segment's endpoints on opposite sides of the other's line.
        ' For example, (0,0)-(2,2) against (0,2)-(2,0) gives orientations 4 and -4, then -4 and 4.
        Return ((firstOrientation < 0.0R) <> (secondOrientation < 0.0R)) AndAlso
               ((thirdOrientation < 0.0R) <> (fourthOrientation < 0.0R))
    End Function

    ''' <summary>
    ''' Cross equals segment length times perpendicular distance. With a tolerance of max(1,
    ''' length)*1e-9, a segment at least 1 unit long allows an offset of about 1e-9, and a 1000-unit
    ''' segment gets a raw tolerance of 1e-6.
    ''' </summary>
    Private Shared Function PointOnSegment(pointValue As Vector2D, first As Vector2D, second As Vector2D) As Boolean
        Dim orientation = Cross(first, second, pointValue)
        Dim tolerance = Math.Max(1.0R, Vector2D.Distance(first, second)) * 0.000000001R
        If Math.Abs(orientation) > tolerance Then
            Return False
        End If
        ' The same tolerance widens the segment's bounding range, so a point slightly past an
        ' endpoint along the line still counts as on the segment.
        Return pointValue.X >= Math.Min(first.X, second.X) - tolerance AndAlso
               pointValue.X <= Math.Max(first.X, second.X) + tolerance AndAlso
               pointValue.Y >= Math.Min(first.Y, second.Y) - tolerance AndAlso
               pointValue.Y <= Math.Max(first.Y, second.Y) + tolerance
    End Function

    ''' <summary>
    ''' Twice the signed area of the triangle. It is positive when pointValue is left of
    ''' first-to-second, negative when right, and zero when the three points are collinear.
    ''' </summary>
    Private Shared Function Cross(first As Vector2D, second As Vector2D, pointValue As Vector2D) As Double
        Return (second.X - first.X) * (pointValue.Y - first.Y) -
               (second.Y - first.Y) * (pointValue.X - first.X)
    End Function

    ''' <summary>
    ''' Shoelace sum over consecutive pairs only. It relies on a closed ring whose last point
    ''' repeats the first, and its sign depends on orientation, which is why callers take the
    ''' absolute value.
    ''' </summary>
    Private Shared Function SignedArea(points As IList(Of Vector2D)) As Double
        Dim sum = 0.0R
        For index = 1 To points.Count - 1
            sum += points(index - 1).X * points(index).Y - points(index).X * points(index - 1).Y
        Next
        Return sum * 0.5R
    End Function

    Private Shared Function SamePoint(first As Vector2D, second As Vector2D) As Boolean
        ' Exact comparison without tolerance. It decides outline closure, whether detail lines are
        ' closed, and crest de-duplication.
        Return first.X = second.X AndAlso first.Y = second.Y
    End Function

    Private Shared Function IsFinite(value As Double) As Boolean
        ' Rejects NaN and both infinities.
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    Private Shared Function IsFinite(value As Vector2D) As Boolean
        Return IsFinite(value.X) AndAlso IsFinite(value.Y)
    End Function

    ''' <summary>
    ''' Copies each locator with Copy. A null sequence gives an empty array.
    ''' </summary>
    Private Shared Function CloneStairLocators(
        values As IEnumerable(Of BridgeConePlanStairLocator)) As BridgeConePlanStairLocator()
        If values Is Nothing Then
            Return Array.Empty(Of BridgeConePlanStairLocator)()
        End If
        Return values.Select(Function(value) value.Copy()).ToArray()
    End Function

    ''' <summary>
    ''' Drops only consecutive exact duplicates. For example, (0,0),(0,0),(1,0) becomes (0,0),(1,0),
    ''' while a repeat that is not adjacent stays.
    ''' </summary>
    Private Shared Function NormalizeWorldFinishedCrest(
        values As IEnumerable(Of Vector2D)) As Vector2D()
        If values Is Nothing Then
            Return Array.Empty(Of Vector2D)()
        End If
        Dim result As New List(Of Vector2D)()
        For Each pointValue In values
            ' Any non-finite crest point throws immediately, even when the crest would later be
            ' discarded.
            If Not IsFinite(pointValue) Then
                Throw New InvalidDataException(
                    "Полная бровка готовой поверхности содержит недопустимые координаты.")
            End If
            If result.Count = 0 OrElse Not SamePoint(result(result.Count - 1), pointValue) Then
                result.Add(pointValue)
            End If
        Next
        Return result.ToArray()
    End Function

    Private Shared Function HasUsableWorldFinishedCrest(values As Vector2D()) As Boolean
        If values Is Nothing Then
            Return False
        End If
        ' Points are lifted to zero elevation, and HasUsablePolyline alone decides whether the
        ' crest is usable.
        Return BridgeConeStairHandleGeometry.HasUsablePolyline(
            values.Select(Function(value) New BridgeConeDesignPoint(value.X, value.Y, 0.0R)))
    End Function

    ''' <summary>
    ''' Copies each road transition locator. A null sequence gives an empty array.
    ''' </summary>
    Private Shared Function CloneRoadTransitionLocators(
        values As IEnumerable(Of BridgeConePlanRoadTransitionLocator)) As BridgeConePlanRoadTransitionLocator()
        If values Is Nothing Then
            Return Array.Empty(Of BridgeConePlanRoadTransitionLocator)()
        End If
        Return values.Select(Function(value) value.Copy()).ToArray()
    End Function

    ''' <summary>
    ''' Copies each side extension locator. A null sequence gives an empty array.
    ''' </summary>
    Private Shared Function CloneStandardSideExtensionLocators(
        values As IEnumerable(Of BridgeConePlanStandardSideExtensionLocator)) As BridgeConePlanStandardSideExtensionLocator()
        If values Is Nothing Then
            Return Array.Empty(Of BridgeConePlanStandardSideExtensionLocator)()
        End If
        Return values.Select(Function(value) value.Copy()).ToArray()
    End Function

    ''' <summary>
    ''' The guide needs at least two finite points and a positive total length, and the endpoint
    ''' must lie on at least one of its segments within PointOnSegment tolerance.
    ''' </summary>
    Private Shared Sub ValidateRoadTransitionLocator(value As BridgeConePlanRoadTransitionLocator)
        If Not IsFinite(value.WorldEndpoint) Then
            Throw New InvalidDataException("Координаты ручки дорожного сопряжения недопустимы.")
        End If
        Dim guide = value.WorldFullGuide
        If guide.Length < 2 OrElse guide.Any(Function(pointValue) Not IsFinite(pointValue)) Then
            Throw New InvalidDataException("Полная направляющая дорожного сопряжения недопустима.")
        End If
        Dim length = 0.0R
        Dim containsEndpoint = False
        ' Length and endpoint contact are gathered in one pass. For example, guide
        ' (0,0),(3,0),(3,4) has length 7, and endpoint (3,2) lies on the second segment.
        For index = 1 To guide.Length - 1
            length += Vector2D.Distance(guide(index - 1), guide(index))
            containsEndpoint = containsEndpoint OrElse
                PointOnSegment(value.WorldEndpoint, guide(index - 1), guide(index))
        Next
        ' The 1e-12 threshold rejects guides whose points all coincide. A non-finite sum is
        ' rejected as well.
        If Not IsFinite(length) OrElse length <= 0.000000000001R Then
            Throw New InvalidDataException(
                "Полная направляющая дорожного сопряжения должна иметь положительную длину.")
        End If
        If Not containsEndpoint Then
            Throw New InvalidDataException(
                "Ручка дорожного сопряжения должна находиться на полной направляющей.")
        End If
    End Sub

    ''' <summary>
    ''' Stricter than the road check: the guide must be exactly one segment, and the endpoint must
    ''' lie on it.
    ''' </summary>
    Private Shared Sub ValidateStandardSideExtensionLocator(
        value As BridgeConePlanStandardSideExtensionLocator)
        If Not IsFinite(value.WorldEndpoint) Then
            Throw New InvalidDataException("Координаты ручки продления откоса недопустимы.")
        End If
        Dim guide = value.WorldFullGuide
        If guide.Length <> 2 OrElse guide.Any(Function(pointValue) Not IsFinite(pointValue)) Then
            Throw New InvalidDataException("Полная направляющая продления откоса недопустима.")
        End If
        Dim dx = guide(1).X - guide(0).X
        Dim dy = guide(1).Y - guide(0).Y
        Dim squaredLength = (dx * dx) + (dy * dy)
        ' A squared-length limit of 1e-24 equals a length of 1e-12, the same threshold as the road
        ' transition guide, without taking a square root.
        If Not IsFinite(squaredLength) OrElse squaredLength <= 1.0E-24 Then
            Throw New InvalidDataException(
                "Полная направляющая продления откоса должна иметь положительную длину.")
        End If
        ' Uses the same tolerance as the rest of the file, so an endpoint saved after a transform
        ' still lies on its transformed guide.
        If Not PointOnSegment(value.WorldEndpoint, guide(0), guide(1)) Then
            Throw New InvalidDataException(
                "Ручка продления откоса должна находиться на полной направляющей.")
        End If
    End Sub
End Class
