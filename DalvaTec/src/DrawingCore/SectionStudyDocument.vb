' Models an assembly of axis-aligned boxes and turns it into a flat orthogonal section drawing.
' SectionStudyDocument bundles the assembly, one cutting plane, a view mode, one display setting
' per element and a drawing style. OrthogonalSectionBuilder.Build reads a document and sorts each
' included element by its position against the plane. It projects each kept element into a
' plane-local U/V rectangle and then lists every pair of rectangles whose interiors overlap.
' SectionStudySession holds the current document and an undo stack. Each of its edit methods
' builds a whole new document from the current one and hands it to Apply, which records history
' only when something actually changed.
Namespace DrawingCore

    ''' <summary>
    ''' A box given by two opposite corners. Every model class in this file checks its input in the
    ''' constructor and exposes only getters, so a built instance keeps its validated values.
    ''' </summary>
    Public NotInheritable Class AxisAlignedBoxElement
        Private _Id As String
        Private _Name As String
        Private _MinPoint As ModelPoint3
        Private _MaxPoint As ModelPoint3

        Public Sub New(ByVal id As String, ByVal name As String, ByVal minPoint As ModelPoint3, ByVal maxPoint As ModelPoint3)
            ' Ids are capped at 120 characters here and wherever an element id is accepted below;
            ' names are capped at 200.
            CubeDrawingStyle.ValidateText(id, 120, "id", False)
            CubeDrawingStyle.ValidateText(name, 200, "name", False)
            If minPoint Is Nothing Then Throw New ArgumentNullException("minPoint")
            If maxPoint Is Nothing Then Throw New ArgumentNullException("maxPoint")
            ' The inequalities are strict, so flat or inverted boxes are rejected. For example, a
            ' minimum Z of 0.5 with a maximum Z of 0.5 throws. This positive volume is what later
            ' guarantees that every projected region has positive area.
            If minPoint.X >= maxPoint.X OrElse minPoint.Y >= maxPoint.Y OrElse minPoint.Z >= maxPoint.Z Then
                Throw New ArgumentException("Границы элемента должны задавать положительный объем.", "maxPoint")
            End If
            _Id = id
            _Name = name
            _MinPoint = minPoint
            _MaxPoint = maxPoint
        End Sub

        Public ReadOnly Property Id As String
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public ReadOnly Property MinPoint As ModelPoint3
            Get
                Return _MinPoint
            End Get
        End Property

        Public ReadOnly Property MaxPoint As ModelPoint3
            Get
                Return _MaxPoint
            End Get
        End Property

        ''' <summary>
        ''' Compares values, not references, using exact Double equality. Two boxes built from
        ''' separate but equal points match, while 0.1+0.2 and 0.3 do not. The session relies on
        ''' this, through the document comparison, to detect edits that change nothing.
        ''' </summary>
        Friend Function SemanticallyEquals(ByVal other As AxisAlignedBoxElement) As Boolean
            Return other IsNot Nothing AndAlso Id = other.Id AndAlso Name = other.Name AndAlso
                MinPoint.X = other.MinPoint.X AndAlso MinPoint.Y = other.MinPoint.Y AndAlso
                MinPoint.Z = other.MinPoint.Z AndAlso MaxPoint.X = other.MaxPoint.X AndAlso
                MaxPoint.Y = other.MaxPoint.Y AndAlso MaxPoint.Z = other.MaxPoint.Z
        End Function
    End Class

    ''' <summary>
    ''' A non-empty, ordered list of boxes whose ids are unique under ordinal comparison, so "Cap"
    ''' and "cap" count as different ids. The order is kept, and Build emits its regions in this
    ''' order.
    ''' </summary>
    Public NotInheritable Class CuboidAssemblyModel
        Private ReadOnly elementsValue As System.Collections.ObjectModel.ReadOnlyCollection(Of AxisAlignedBoxElement)

        Public Sub New(ByVal elements As System.Collections.Generic.IEnumerable(Of AxisAlignedBoxElement))
            If elements Is Nothing Then Throw New ArgumentNullException("elements")
            ' The input is enumerated once and copied into a private list, so later changes to the
            ' caller's collection do not reach the model.
            Dim result As New System.Collections.Generic.List(Of AxisAlignedBoxElement)
            Dim identifiers As New System.Collections.Generic.HashSet(Of String)(StringComparer.Ordinal)
            For Each element As AxisAlignedBoxElement In elements
                If element Is Nothing Then Throw New ArgumentException("Список содержит пустой элемент.", "elements")
                ' HashSet.Add returns False for an id already seen, which turns a duplicate into
                ' an exception.
                If Not identifiers.Add(element.Id) Then
                    Throw New ArgumentException("Идентификаторы элементов должны быть уникальны.", "elements")
                End If
                result.Add(element)
            Next
            ' The emptiness check comes after the loop because an arbitrary IEnumerable has no
            ' count until it has been walked.
            If result.Count = 0 Then
                Throw New ArgumentException("Сборка должна содержать хотя бы один элемент.", "elements")
            End If
            elementsValue = New System.Collections.ObjectModel.ReadOnlyCollection(Of AxisAlignedBoxElement)(result)
        End Sub

        Public ReadOnly Property Elements As System.Collections.Generic.IReadOnlyList(Of AxisAlignedBoxElement)
            Get
                Return elementsValue
            End Get
        End Property

        ''' <summary>
        ''' The comparison is order-sensitive: the same boxes listed in a different order are not
        ''' equal.
        ''' </summary>
        Friend Function SemanticallyEquals(ByVal other As CuboidAssemblyModel) As Boolean
            If other Is Nothing OrElse Elements.Count <> other.Elements.Count Then Return False
            For i As Integer = 0 To Elements.Count - 1
                If Not Elements(i).SemanticallyEquals(other.Elements(i)) Then Return False
            Next
            Return True
        End Function
    End Class

    ''' <summary>
    ''' A plane perpendicular to one axis, placed at Coordinate on that axis. Direction decides
    ''' which uncut elements count as visible beyond the plane, and it mirrors the U axis in
    ''' Project.
    ''' </summary>
    Public NotInheritable Class OrthogonalSectionPlane
        Private _Axis As SectionAxis
        Private _Coordinate As Double
        Private _Direction As SectionDirection

        Public Sub New(ByVal axis As SectionAxis, ByVal coordinate As Double, ByVal direction As SectionDirection)
            ' VB enums accept any value of their underlying integer type, so a value outside the
            ' named members is rejected explicitly. Build and AxisBounds rely on the axis being
            ' exactly X, Y or Z.
            If axis <> SectionAxis.X AndAlso axis <> SectionAxis.Y AndAlso axis <> SectionAxis.Z Then
                Throw New ArgumentException("Неизвестная ось сечения.", "axis")
            End If
            If direction <> SectionDirection.Positive AndAlso direction <> SectionDirection.Negative Then
                Throw New ArgumentException("Неизвестное направление взгляда.", "direction")
            End If
            ' A NaN coordinate would make every comparison in Build false, and an infinite one
            ' would make every test one-sided, so only finite values are accepted.
            If Double.IsNaN(coordinate) OrElse Double.IsInfinity(coordinate) Then
                Throw New ArgumentException("Координата плоскости должна быть конечной.", "coordinate")
            End If
            _Axis = axis
            _Coordinate = coordinate
            _Direction = direction
        End Sub

        Public ReadOnly Property Axis As SectionAxis
            Get
                Return _Axis
            End Get
        End Property

        Public ReadOnly Property Coordinate As Double
            Get
                Return _Coordinate
            End Get
        End Property

        Public ReadOnly Property Direction As SectionDirection
            Get
                Return _Direction
            End Get
        End Property

        Friend Function SemanticallyEquals(ByVal other As OrthogonalSectionPlane) As Boolean
            Return other IsNot Nothing AndAlso Axis = other.Axis AndAlso
                Coordinate = other.Coordinate AndAlso Direction = other.Direction
        End Function
    End Class

    ''' <summary>
    ''' Per-element switches. When IncludeInSectionView is False, Build skips the element entirely.
    ''' When AllowSectionCut is False, an element that crosses the plane is drawn as ShownUncut in
    ''' background mode and dropped in SectionOnly mode.
    ''' </summary>
    Public NotInheritable Class SectionElementDisplay
        Private _ElementId As String
        Private _IncludeInSectionView As Boolean
        Private _AllowSectionCut As Boolean

        Public Sub New(ByVal elementId As String, ByVal includeInSectionView As Boolean, ByVal allowSectionCut As Boolean)
            CubeDrawingStyle.ValidateText(elementId, 120, "elementId", False)
            _ElementId = elementId
            _IncludeInSectionView = includeInSectionView
            _AllowSectionCut = allowSectionCut
        End Sub

        Public ReadOnly Property ElementId As String
            Get
                Return _ElementId
            End Get
        End Property

        Public ReadOnly Property IncludeInSectionView As Boolean
            Get
                Return _IncludeInSectionView
            End Get
        End Property

        Public ReadOnly Property AllowSectionCut As Boolean
            Get
                Return _AllowSectionCut
            End Get
        End Property

        Friend Function SemanticallyEquals(ByVal other As SectionElementDisplay) As Boolean
            Return other IsNot Nothing AndAlso ElementId = other.ElementId AndAlso
                IncludeInSectionView = other.IncludeInSectionView AndAlso
                AllowSectionCut = other.AllowSectionCut
        End Function
    End Class

    ' Область отображает один элемент в локальных координатах выбранного сечения.
    Public NotInheritable Class SectionRegion
        ''' <summary>
        ''' A rectangle in the plane's own U/V coordinates, produced by
        ''' OrthogonalSectionBuilder.Project, tagged with the element it came from and how that
        ''' element relates to the plane.
        ''' </summary>
        Private _ElementId As String
        Private _Role As SectionElementRole
        Private _MinU As Double
        Private _MinV As Double
        Private _MaxU As Double
        Private _MaxV As Double

        Public Sub New(ByVal elementId As String, ByVal role As SectionElementRole,
                       ByVal minU As Double, ByVal minV As Double, ByVal maxU As Double, ByVal maxV As Double)
            CubeDrawingStyle.ValidateText(elementId, 120, "elementId", False)
            If role <> SectionElementRole.CutSurface AndAlso
               role <> SectionElementRole.VisibleBeyondPlane AndAlso
               role <> SectionElementRole.ShownUncut Then
                Throw New ArgumentException("Неизвестная роль элемента.", "role")
            End If
            ValidateFinite(minU, "minU") : ValidateFinite(minV, "minV")
            ValidateFinite(maxU, "maxU") : ValidateFinite(maxV, "maxV")
            ' The check is strict, so a zero-width or zero-height rectangle throws. Regions coming
            ' from Build always pass, because Project keeps the positive extents of the source
            ' box.
            If minU >= maxU OrElse minV >= maxV Then
                Throw New ArgumentException("Область должна иметь положительную площадь.")
            End If
            _ElementId = elementId
            _Role = role
            _MinU = minU : _MinV = minV
            _MaxU = maxU : _MaxV = maxV
        End Sub

        Public ReadOnly Property ElementId As String
            Get
                Return _ElementId
            End Get
        End Property

        Public ReadOnly Property Role As SectionElementRole
            Get
                Return _Role
            End Get
        End Property

        Public ReadOnly Property MinU As Double
            Get
                Return _MinU
            End Get
        End Property

        Public ReadOnly Property MinV As Double
            Get
                Return _MinV
            End Get
        End Property

        Public ReadOnly Property MaxU As Double
            Get
                Return _MaxU
            End Get
        End Property

        Public ReadOnly Property MaxV As Double
            Get
                Return _MaxV
            End Get
        End Property

        Private Shared Sub ValidateFinite(ByVal value As Double, ByVal parameterName As String)
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
                Throw New ArgumentException("Координата должна быть конечной.", parameterName)
            End If
        End Sub
    End Class

    ' Факт пересечения двух областей элементов в одном кадре сечения.
    Public NotInheritable Class SectionProjectionOverlap
        ''' <summary>
        ''' The two ids follow the order of the builder's region list, so FirstElementId belongs to
        ''' the region that appears earlier.
        ''' </summary>
        Private _FirstElementId As String
        Private _SecondElementId As String

        Public Sub New(ByVal firstElementId As String, ByVal secondElementId As String)
            CubeDrawingStyle.ValidateText(firstElementId, 120, "firstElementId", False)
            CubeDrawingStyle.ValidateText(secondElementId, 120, "secondElementId", False)
            _FirstElementId = firstElementId
            _SecondElementId = secondElementId
        End Sub

        Public ReadOnly Property FirstElementId As String
            Get
                Return _FirstElementId
            End Get
        End Property

        Public ReadOnly Property SecondElementId As String
            Get
                Return _SecondElementId
            End Get
        End Property
    End Class

    ' Результат студии сечения хранит области и сведения об их пересечении.
    Public NotInheritable Class OrthogonalSectionResult
        Private ReadOnly regionsValue As System.Collections.ObjectModel.ReadOnlyCollection(Of SectionRegion)
        Private ReadOnly overlapsValue As System.Collections.ObjectModel.ReadOnlyCollection(Of SectionProjectionOverlap)

        Public Sub New(ByVal regions As System.Collections.Generic.IEnumerable(Of SectionRegion),
                       ByVal overlaps As System.Collections.Generic.IEnumerable(Of SectionProjectionOverlap))
            If regions Is Nothing Then Throw New ArgumentNullException("regions")
            If overlaps Is Nothing Then Throw New ArgumentNullException("overlaps")
            ' Both sequences are copied before the null check, so each is enumerated exactly once
            ' and the result cannot change through the caller's collections.
            regionsValue = New System.Collections.ObjectModel.ReadOnlyCollection(Of SectionRegion)(New System.Collections.Generic.List(Of SectionRegion)(regions))
            overlapsValue = New System.Collections.ObjectModel.ReadOnlyCollection(Of SectionProjectionOverlap)(New System.Collections.Generic.List(Of SectionProjectionOverlap)(overlaps))
            If regionsValue.Contains(Nothing) OrElse overlapsValue.Contains(Nothing) Then
                Throw New ArgumentException("Результат содержит пустой элемент.")
            End If
        End Sub

        Public ReadOnly Property Regions As System.Collections.Generic.IReadOnlyList(Of SectionRegion)
            Get
                Return regionsValue
            End Get
        End Property

        Public ReadOnly Property Overlaps As System.Collections.Generic.IReadOnlyList(Of SectionProjectionOverlap)
            Get
                Return overlapsValue
            End Get
        End Property
    End Class

    ' Модуль строит сечение из прямоугольных элементов, осей и плоскости.
    Public NotInheritable Class OrthogonalSectionBuilder
        ''' <summary>
        ''' The private constructor leaves only the shared members usable.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Worked case, the default document (plane Y=0, Positive, background mode). Each of the
        ''' three boxes spans Y=0 strictly, so all three become CutSurface regions. The foundation
        ''' maps to U -1.5..1.5, V 0..0.5, the column to U -0.5..0.5, V 0.5..3.5, and the cap to U
        ''' -2..2, V 3.5..4.1. The regions only share edges, so the result has no overlaps.
        ''' </summary>
        Public Shared Function Build(ByVal document As SectionStudyDocument) As OrthogonalSectionResult
            If document Is Nothing Then Throw New ArgumentNullException("document")
            Dim regions As New System.Collections.Generic.List(Of SectionRegion)
            For Each element As AxisAlignedBoxElement In document.Assembly.Elements
                ' This cannot throw, because the document constructor guarantees a display for
                ' every assembly element.
                Dim display As SectionElementDisplay = document.GetDisplay(element.Id)
                If Not display.IncludeInSectionView Then Continue For
                Dim minimum As Double, maximum As Double
                AxisBounds(element, document.Plane.Axis, minimum, maximum)
                ' A cut needs the plane strictly inside the box. A plane at Z=0.5 touches both the
                ' foundation's top face and the column's bottom face but cuts neither.
                Dim isCut As Boolean = minimum < document.Plane.Coordinate AndAlso document.Plane.Coordinate < maximum
                Dim role As SectionElementRole
                Dim include As Boolean = False
                ' The branches are tested in order. A cut element that may be cut always becomes
                ' CutSurface, in either mode. SectionOnly mode then drops everything else. A cut
                ' element that may not be cut becomes ShownUncut. An uncut element is kept only if
                ' it lies on the viewed side, and is otherwise left out with no role assigned.
                If isCut AndAlso display.AllowSectionCut Then
                    role = SectionElementRole.CutSurface
                    include = True
                ElseIf document.ViewMode = SectionViewMode.SectionOnly Then
                    include = False
                ElseIf isCut Then
                    role = SectionElementRole.ShownUncut
                    include = True
                ElseIf If(document.Plane.Direction = SectionDirection.Positive,
                         minimum < document.Plane.Coordinate, maximum > document.Plane.Coordinate) Then
                    role = SectionElementRole.VisibleBeyondPlane
                    include = True
                End If
                ' Project runs only when include is True, and every branch that sets include to
                ' True also assigns a role.
                If include Then regions.Add(Project(element, role, document.Plane.Axis,
                                                    document.Plane.Direction))
            Next
            Dim overlaps As New System.Collections.Generic.List(Of SectionProjectionOverlap)
            ' Every pair is tested once, in O(n²) time. With zero or one region the outer loop has
            ' no iterations. The test ignores roles, so a cut region overlapping a background
            ' region is also reported.
            For firstIndex As Integer = 0 To regions.Count - 2
                For secondIndex As Integer = firstIndex + 1 To regions.Count - 1
                    Dim firstRegion As SectionRegion = regions(firstIndex)
                    Dim secondRegion As SectionRegion = regions(secondIndex)
                    ' The overlap test uses strict greater-than on both axes, so rectangles that
                    ' only share an edge or a corner, like the default column and cap, are not
                    ' reported.
                    If Math.Min(firstRegion.MaxU, secondRegion.MaxU) >
                            Math.Max(firstRegion.MinU, secondRegion.MinU) AndAlso
                       Math.Min(firstRegion.MaxV, secondRegion.MaxV) >
                            Math.Max(firstRegion.MinV, secondRegion.MinV) Then
                        overlaps.Add(New SectionProjectionOverlap(firstRegion.ElementId,
                                                                  secondRegion.ElementId))
                    End If
                Next
            Next
            Return New OrthogonalSectionResult(regions, overlaps)
        End Function

        ''' <summary>
        ''' Returns the box's extent along the plane's normal axis. Case Else stands for Z, since
        ''' the plane constructor accepts only X, Y or Z.
        ''' </summary>
        Private Shared Sub AxisBounds(ByVal elementValue As AxisAlignedBoxElement, ByVal axis As SectionAxis, ByRef minimum As Double, ByRef maximum As Double)
            Select Case axis
                Case SectionAxis.X : minimum = elementValue.MinPoint.X : maximum = elementValue.MaxPoint.X
                Case SectionAxis.Y : minimum = elementValue.MinPoint.Y : maximum = elementValue.MaxPoint.Y
                Case Else : minimum = elementValue.MinPoint.Z : maximum = elementValue.MaxPoint.Z
            End Select
        End Sub

        ''' <summary>
        ''' Maps the box onto the plane. For X the result is (Y, Z), for Y it is (-X, Z), and for Z
        ''' it is (X, Y). Negating and swapping the X bounds for the Y axis keeps the minimum below
        ''' the maximum: X -2..1 becomes U -1..2.
        ''' </summary>
        Private Shared Function Project(ByVal elementValue As AxisAlignedBoxElement, ByVal role As SectionElementRole,
                                        ByVal axis As SectionAxis, ByVal direction As SectionDirection) As SectionRegion
            Dim minimumU As Double, maximumU As Double, minimumV As Double, maximumV As Double
            Select Case axis
                Case SectionAxis.X
                    minimumU = elementValue.MinPoint.Y : maximumU = elementValue.MaxPoint.Y
                    minimumV = elementValue.MinPoint.Z : maximumV = elementValue.MaxPoint.Z
                Case SectionAxis.Y
                    minimumU = -elementValue.MaxPoint.X : maximumU = -elementValue.MinPoint.X
                    minimumV = elementValue.MinPoint.Z : maximumV = elementValue.MaxPoint.Z
                Case Else
                    minimumU = elementValue.MinPoint.X : maximumU = elementValue.MaxPoint.X
                    minimumV = elementValue.MinPoint.Y : maximumV = elementValue.MaxPoint.Y
            End Select
            ' For Negative the U range is mirrored a second time, while V is never mirrored. On
            ' the Y axis this cancels the first mirror: X -2..1 gives U -1..2 and then -2..1
            ' again.
            If direction = SectionDirection.Negative Then
                ' Отрицательный взгляд вдоль оси дает зеркальную развертку границ по оси U.
                Dim nextValue As Double = -maximumU : maximumU = -minimumU : minimumU = nextValue
            End If
            Return New SectionRegion(elementValue.Id, role, minimumU, minimumV,
                                     maximumU, maximumV)
        End Function
    End Class

    ''' <summary>
    ''' A complete snapshot of one section study. The constructor requires exactly one display per
    ''' assembly element, matched by ordinal id, and stores the displays in assembly order. Because
    ''' of that, the same displays supplied in any order produce documents that compare equal.
    ''' </summary>
    Public NotInheritable Class SectionStudyDocument
        Private ReadOnly displaysValue As System.Collections.ObjectModel.ReadOnlyCollection(Of SectionElementDisplay)
        Private ReadOnly displaysById As System.Collections.Generic.Dictionary(Of String, SectionElementDisplay)
        Private _Assembly As CuboidAssemblyModel
        Private _Plane As OrthogonalSectionPlane
        Private _ViewMode As SectionViewMode
        Private _Style As CubeDrawingStyle

        Public Sub New(ByVal assembly As CuboidAssemblyModel, ByVal plane As OrthogonalSectionPlane,
                       ByVal viewMode As SectionViewMode,
                       ByVal displays As System.Collections.Generic.IEnumerable(Of SectionElementDisplay),
                       ByVal style As CubeDrawingStyle)
            If assembly Is Nothing Then Throw New ArgumentNullException("assembly")
            If plane Is Nothing Then Throw New ArgumentNullException("plane")
            If displays Is Nothing Then Throw New ArgumentNullException("displays")
            If style Is Nothing Then Throw New ArgumentNullException("style")
            If viewMode <> SectionViewMode.SectionOnly AndAlso viewMode <> SectionViewMode.CutWithBackground Then
                Throw New ArgumentException("Неизвестный режим вида.", "viewMode")
            End If

            ' First pass: index the supplied displays, rejecting null entries and repeated ids.
            Dim bySuppliedId As New System.Collections.Generic.Dictionary(Of String, SectionElementDisplay)(StringComparer.Ordinal)
            For Each display As SectionElementDisplay In displays
                If display Is Nothing Then Throw New ArgumentException("Список параметров отображения содержит пустой элемент.", "displays")
                If bySuppliedId.ContainsKey(display.ElementId) Then
                    Throw New ArgumentException("Параметры отображения элемента повторяются.", "displays")
                End If
                bySuppliedId.Add(display.ElementId, display)
            Next
            Dim orderedDisplays As New System.Collections.Generic.List(Of SectionElementDisplay)
            ' Second pass: walk the assembly in order, taking and removing each element's display.
            ' Any entry left over names an element that does not exist. Example: elements a and b
            ' with displays b, a, c are ordered as a, b, and the leftover c throws.
            For Each element As AxisAlignedBoxElement In assembly.Elements
                Dim display As SectionElementDisplay = Nothing
                If Not bySuppliedId.TryGetValue(element.Id, display) Then
                    Throw New ArgumentException("Для каждого элемента нужны параметры отображения.", "displays")
                End If
                orderedDisplays.Add(display)
                bySuppliedId.Remove(element.Id)
            Next
            If bySuppliedId.Count <> 0 Then
                Throw New ArgumentException("Параметры отображения ссылаются на неизвестный элемент.", "displays")
            End If

            _Assembly = assembly
            _Plane = plane
            _ViewMode = viewMode
            _Style = style
            displaysValue = New System.Collections.ObjectModel.ReadOnlyCollection(Of SectionElementDisplay)(orderedDisplays)
            ' The lookup table is built from the ordered list and serves GetDisplay in constant
            ' time.
            displaysById = New System.Collections.Generic.Dictionary(Of String, SectionElementDisplay)(StringComparer.Ordinal)
            For Each display As SectionElementDisplay In orderedDisplays
                displaysById.Add(display.ElementId, display)
            Next
        End Sub

        Public ReadOnly Property Assembly As CuboidAssemblyModel
            Get
                Return _Assembly
            End Get
        End Property

        Public ReadOnly Property Plane As OrthogonalSectionPlane
            Get
                Return _Plane
            End Get
        End Property

        Public ReadOnly Property ViewMode As SectionViewMode
            Get
                Return _ViewMode
            End Get
        End Property

        Public ReadOnly Property Style As CubeDrawingStyle
            Get
                Return _Style
            End Get
        End Property

        Public ReadOnly Property Displays As System.Collections.Generic.IReadOnlyList(Of SectionElementDisplay)
            Get
                Return displaysValue
            End Get
        End Property

        ''' <summary>
        ''' An unknown id throws ArgumentException instead of returning Nothing. ReplaceAssembly
        ''' uses that exception as its not-found signal.
        ''' </summary>
        Public Function GetDisplay(ByVal elementId As String) As SectionElementDisplay
            If elementId Is Nothing Then Throw New ArgumentNullException("elementId")
            Dim result As SectionElementDisplay = Nothing
            If Not displaysById.TryGetValue(elementId, result) Then
                Throw New ArgumentException("Элемент не найден.", "elementId")
            End If
            Return result
        End Function

        ''' <summary>
        ''' The displays can be compared by position because both documents store them in assembly
        ''' order. The assembly comparison already guarantees that both orders agree. Style equality
        ''' is delegated to CubeDrawingStyle.
        ''' </summary>
        Public Function SemanticallyEquals(ByVal other As SectionStudyDocument) As Boolean
            If other Is Nothing OrElse Not Assembly.SemanticallyEquals(other.Assembly) OrElse
               Not Plane.SemanticallyEquals(other.Plane) OrElse ViewMode <> other.ViewMode OrElse
               Not Style.SemanticallyEquals(other.Style) OrElse Displays.Count <> other.Displays.Count Then
                Return False
            End If
            For i As Integer = 0 To Displays.Count - 1
                If Not Displays(i).SemanticallyEquals(other.Displays(i)) Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Builds a foundation, a column and a cap stacked along Z, each fully included and
        ''' cuttable. The section is taken at Y=0, looking in the Positive direction, with the
        ''' background shown.
        ''' </summary>
        Public Shared Function CreateDefault(ByVal style As CubeDrawingStyle) As SectionStudyDocument
            If style Is Nothing Then Throw New ArgumentNullException("style")
            Dim elements() As AxisAlignedBoxElement = New AxisAlignedBoxElement() {
                New AxisAlignedBoxElement("foundation", "Фундамент",
                    New ModelPoint3(-1.5, -1, 0), New ModelPoint3(1.5, 1, 0.5)),
                New AxisAlignedBoxElement("column", "Стойка",
                    New ModelPoint3(-0.5, -0.5, 0.5), New ModelPoint3(0.5, 0.5, 3.5)),
                New AxisAlignedBoxElement("cap", "Ригель",
                    New ModelPoint3(-2, -0.75, 3.5), New ModelPoint3(2, 0.75, 4.1))}
            Dim displays As New System.Collections.Generic.List(Of SectionElementDisplay)
            For Each element As AxisAlignedBoxElement In elements
                displays.Add(New SectionElementDisplay(element.Id, True, True))
            Next
            Return New SectionStudyDocument(
                New CuboidAssemblyModel(elements),
                New OrthogonalSectionPlane(SectionAxis.Y, 0.0, SectionDirection.Positive),
                SectionViewMode.CutWithBackground, displays, style)
        End Function
    End Class

    ' Сеанс студии сечения хранит стопку отменяемых документов и выполняет замену состояния.
    Public NotInheritable Class SectionStudySession
        ''' <summary>
        ''' Holds the documents that were replaced, newest on top. There is no redo stack, so a
        ''' document undone away from cannot be restored.
        ''' </summary>
        Private ReadOnly history As New System.Collections.Generic.Stack(Of SectionStudyDocument)
        Private documentValue As SectionStudyDocument

        Public Sub New(ByVal document As SectionStudyDocument)
            If document Is Nothing Then Throw New ArgumentNullException("document")
            documentValue = document
        End Sub

        Public ReadOnly Property Document As SectionStudyDocument
            Get
                Return documentValue
            End Get
        End Property

        ''' <summary>
        ''' An edit that changes nothing by value is ignored and pushes no history entry, so
        ''' repeated identical edits do not fill the undo stack. The old document is pushed before
        ''' the swap so that Undo can return to it.
        ''' </summary>
        Public Sub Apply(ByVal document As SectionStudyDocument)
            If document Is Nothing Then Throw New ArgumentNullException("document")
            If documentValue.SemanticallyEquals(document) Then Return
            history.Push(documentValue)
            documentValue = document
        End Sub

        Public Sub SetPlane(ByVal plane As OrthogonalSectionPlane)
            If plane Is Nothing Then Throw New ArgumentNullException("plane")
            ' Each edit method builds its new document before calling Apply. If the document
            ' constructor throws, the session and its history stay untouched.
            Apply(New SectionStudyDocument(documentValue.Assembly, plane, documentValue.ViewMode, documentValue.Displays, documentValue.Style))
        End Sub

        Public Sub SetDisplay(ByVal elementId As String, ByVal includeInSectionView As Boolean,
                              ByVal allowSectionCut As Boolean)
            ' Called only for its check: it throws for a null or unknown id before any list is
            ' built.
            documentValue.GetDisplay(elementId)
            Dim displays As New System.Collections.Generic.List(Of SectionElementDisplay)
            For Each display As SectionElementDisplay In documentValue.Displays
                ' Only the matching entry is replaced; every other display object is reused as it
                ' is.
                If display.ElementId = elementId Then
                    displays.Add(New SectionElementDisplay(elementId, includeInSectionView, allowSectionCut))
                Else
                    displays.Add(display)
                End If
            Next
            Apply(New SectionStudyDocument(documentValue.Assembly, documentValue.Plane,
                  documentValue.ViewMode, displays, documentValue.Style))
        End Sub

        Public Sub SetViewMode(ByVal viewMode As SectionViewMode)
            ' An invalid view mode is rejected by the document constructor, so nothing is
            ' recorded.
            Apply(New SectionStudyDocument(documentValue.Assembly, documentValue.Plane,
                  viewMode, documentValue.Displays, documentValue.Style))
        End Sub

        Public Sub SetStyle(ByVal style As CubeDrawingStyle)
            If style Is Nothing Then Throw New ArgumentNullException("style")
            Apply(New SectionStudyDocument(documentValue.Assembly, documentValue.Plane,
                  documentValue.ViewMode, documentValue.Displays, style))
        End Sub

        ''' <summary>
        ''' Carries settings over by id. Elements that keep their id keep their display, new ids get
        ''' a default display that is included and cuttable, and displays of removed ids are
        ''' dropped. Example: replacing {a, b} with {b, c} keeps b's settings and gives c the
        ''' default.
        ''' </summary>
        Public Sub ReplaceAssembly(ByVal assembly As CuboidAssemblyModel)
            If assembly Is Nothing Then Throw New ArgumentNullException("assembly")
            Dim displays As New System.Collections.Generic.List(Of SectionElementDisplay)
            For Each element As AxisAlignedBoxElement In assembly.Elements
                Dim display As SectionElementDisplay = Nothing
                ' Catching ArgumentException turns GetDisplay's not-found failure into the default
                ' case.
                Try
                    display = documentValue.GetDisplay(element.Id)
                Catch ex As ArgumentException
                    display = Nothing
                End Try
                If display Is Nothing Then display = New SectionElementDisplay(element.Id, True, True)
                displays.Add(display)
            Next
            Apply(New SectionStudyDocument(assembly, documentValue.Plane,
                  documentValue.ViewMode, displays, documentValue.Style))
        End Sub

        ''' <summary>
        ''' Returns False when there is nothing to undo. Otherwise the current document is discarded
        ''' and the previous one becomes current.
        ''' </summary>
        Public Function Undo() As Boolean
            If history.Count = 0 Then Return False
            documentValue = history.Pop()
            Return True
        End Function
    End Class
End Namespace
