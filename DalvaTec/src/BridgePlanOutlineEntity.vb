Imports System.ComponentModel
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Stg

''' <summary>
''' A plan entity made of a closed outline filled with a hatch (beam and monolith plans). The
''' outline is kept closed: its last point repeats the first.
''' </summary>
Public MustInherit Class BridgePlanOutlineEntity
    Inherits DwgEntity

    ''' <summary>
    ''' Holds either an empty array or a closed ring of at least four points, because SetOutline and
    ''' OnLoadFromStg store nothing else. Layout, IntersectWith and ContainsPoint treat fewer than
    ''' four points as nothing to draw or hit.
    ''' </summary>
    Private _outline As Vector2D() = Array.Empty(Of Vector2D)()
    Private _fillColor As CadColor
    Private _hatchPatternName As String = "SOLID"
    Private _hatchScale As Double = 1.0R
    Private _hatchAngle As Double

    ''' <summary>
    ''' Fixed by the derived type's constructor and returned by EntityName. OnAssign does not copy
    ''' it, since it only accepts a source of the same runtime type.
    ''' </summary>
    Private ReadOnly _entityName As String

    ''' <summary>An outline entity of the given DWG alias, fill colour and perimeter colour.</summary>
    Protected Sub New(entityName As String, fillColorIndex As Integer, perimeterColorIndex As Integer)
        MyBase.New()
        _entityName = entityName
        ' The fill index goes only to the hatch. The perimeter index goes into the inherited
        ' Color, which CreatePolyline copies onto the outline polyline.
        _fillColor = New CadColor(fillColorIndex)
        Color = New CadColor(perimeterColorIndex)
    End Sub

    ''' <summary>Lets drawings create an entity by its alias when they are read.</summary>
    Protected Shared Sub RegisterActivator(entityName As String, create As Func(Of DwgEntity))
        Global.Topomatic.Dwg.Drawing.RegisterActivator(entityName, create)
    End Sub

    Public Overrides ReadOnly Property EntityName As String
        Get
            Return _entityName
        End Get
    End Property

    ''' <summary>A copy of the closed outline.</summary>
    <Browsable(False)>
    Public ReadOnly Property Outline As Vector2D()
        Get
            ' A clone is returned because OnTransform rewrites the stored array in place. Handing
            ' out the field itself would let a caller's copy change under it, or change the entity
            ' without a regeneration.
            Return CType(_outline.Clone(), Vector2D())
        End Get
    End Property

    <Category("Оформление")>
    <DisplayName("Цвет заливки")>
    Public Property FillColor As CadColor
        Get
            Return _fillColor
        End Get
        Set(value As CadColor)
            ' Assigning an equal colour does nothing, so no needless regeneration is triggered.
            If _fillColor <> value Then ApplyChange(Sub() _fillColor = value)
        End Set
    End Property

    ''' <summary>SOLID or ANSI31, stored trimmed and upper-cased.</summary>
    <Category("Оформление")>
    <DisplayName("Штриховка")>
    Public Property HatchPatternName As String
        Get
            Return _hatchPatternName
        End Get
        Set(value As String)
            ' An invalid name throws inside NormalizePatternName before ApplyChange, so the entity
            ' keeps its old pattern. The comparison runs after normalisation, so setting "ansi31"
            ' while "ANSI31" is stored changes nothing.
            Dim normalValue = BridgePlanHatch.NormalizePatternName(value)
            If Not String.Equals(_hatchPatternName, normalValue, StringComparison.Ordinal) Then ApplyChange(Sub() _hatchPatternName = normalValue)
        End Set
    End Property

    <Category("Оформление")>
    <DisplayName("Масштаб штриховки")>
    Public Property HatchScale As Double
        Get
            Return _hatchScale
        End Get
        Set(value As Double)
            ' Zero, negative, NaN and infinite scales are refused before any update starts, so a
            ' failed set leaves the entity untouched.
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse value <= 0.0R Then
                Throw New ArgumentOutOfRangeException(NameOf(value), "Масштаб штриховки должен быть положительным конечным числом.")
            End If
            If _hatchScale <> value Then ApplyChange(Sub() _hatchScale = value)
        End Set
    End Property

    <Category("Оформление")>
    <DisplayName("Угол штриховки")>
    Public Property HatchAngle As Double
        Get
            Return _hatchAngle
        End Get
        Set(value As Double)
            ' Any finite angle is accepted as given; it is not wrapped into a range.
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Throw New ArgumentOutOfRangeException(NameOf(value))
            If _hatchAngle <> value Then ApplyChange(Sub() _hatchAngle = value)
        End Set
    End Property

    ''' <summary>One change in one update, then the entity is regenerated.</summary>
    Private Sub ApplyChange(change As Action)
        ' Every setter funnels through here, so each value change and its regeneration fall inside
        ' one BeginUpdate/EndUpdate pair. Finally closes the update even when the change or Regen
        ' throws.
        BeginUpdate()
        Try
            change()
            Regen(EventArgs.Empty)
        Finally
            EndUpdate()
        End Try
    End Sub

    Public Overrides ReadOnly Property IsBackgroud As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>Sets the outline; it must be closed (last point = first) with at least three vertices.</summary>
    Public Sub SetOutline(outline As IEnumerable(Of Vector2D))
        If outline Is Nothing Then Throw New ArgumentNullException(NameOf(outline))
        ' ToArray takes a snapshot, so later edits to the caller's collection never reach the
        ' stored outline.
        Dim points = outline.ToArray()
        ' Four points is the smallest closed triangle, such as (0,0),(1,0),(0,1),(0,0). A closed
        ' square needs five.
        If points.Length < 4 OrElse points(0) <> points(points.Length - 1) Then
            Throw New ArgumentException("Контур плана должен быть замкнут и содержать не менее трёх вершин.", NameOf(outline))
        End If
        ' Non-finite coordinates are refused because they would poison the bounds and the crossing
        ' arithmetic in ContainsPoint.
        If points.Any(Function(p) Double.IsNaN(p.X) OrElse Double.IsNaN(p.Y) OrElse Double.IsInfinity(p.X) OrElse Double.IsInfinity(p.Y)) Then
            Throw New ArgumentException("Координаты контура должны быть конечными.", NameOf(outline))
        End If
        ApplyChange(Sub() _outline = points)
    End Sub

    ''' <summary>The hatch and the closed outline polyline.</summary>
    Public Overrides Sub Layout(entities As IList(Of DwgEntity), e As LayoutEntityEventArgs)
        If entities Is Nothing Then Throw New ArgumentNullException(NameOf(entities))
        If _outline.Length < 4 Then Return
        ' The hatch is added before the perimeter polyline. Both helpers copy the points into new
        ' objects, so the stored array is not shared with them.
        entities.Add(BridgePlanHatch.CreateHatch(Me, _outline, _hatchPatternName, _hatchAngle, _hatchScale, _fillColor))
        entities.Add(BridgePlanHatch.CreatePolyline(Me, _outline, True))
    End Sub

    ''' <summary>Fresh entities for painting; highlighted ones are drawn bold in the selection colours.</summary>
    Public Function CreateLayoutEntities(highlight As Boolean) As List(Of DwgEntity)
        Dim result As New List(Of DwgEntity)()
        ' Layout builds new entities on each call, so highlighting alters only these preview
        ' copies.
        Layout(result, New LayoutEntityEventArgs(1.0R, 0.0R))
        If highlight Then BridgePlanHatch.Highlight(result)
        Return result
    End Function

    Public Overrides Function IntersectWith(boundsValue As BoundingBox2D, annotationScale As Double) As Boolean
        If _outline.Length < 4 Then Return False
        ' A cheap bounds rejection runs first. The edge test follows only for boxes that overlap
        ' the outline's bounding box.
        If boundsValue.Right < Bounds.Left OrElse boundsValue.Left > Bounds.Right OrElse
           boundsValue.Top < Bounds.Bottom OrElse boundsValue.Bottom > Bounds.Top Then Return False
        ' An edge crossing or lying inside the box is a hit. This also covers a box that encloses
        ' the whole outline.
        For index = 0 To _outline.Length - 2
            If SegmentTouches(_outline(index), _outline(index + 1), boundsValue) Then Return True
        Next
        ' A box with no edge in it may still lie wholly inside the outline. For example, a tiny
        ' box at the middle of a large square touches no edge, but its centre is inside, so it
        ' counts as a hit.
        Return ContainsPoint(boundsValue.Center)
    End Function

    Friend Function ContainsPoint(pointValue As Vector2D) As Boolean
        If _outline.Length < 4 Then Return False
        ' Even-odd ray casting: a ray from the point towards +X toggles the state at each edge it
        ' crosses.
        Dim inside = False
        For index = 0 To _outline.Length - 2
            Dim first = _outline(index)
            Dim second = _outline(index + 1)
            ' Horizontal edges fail this test, so the division below never has a zero denominator.
            ' For the square (0,0),(2,0),(2,2),(0,2),(0,0) and the point (1,1), only the edges at
            ' x=2 and x=0 qualify. Only x=2 ≥ 1 toggles, so the result is inside.
            If (first.Y > pointValue.Y) <> (second.Y > pointValue.Y) Then
                Dim x = first.X + (pointValue.Y - first.Y) * (second.X - first.X) / (second.Y - first.Y)
                If x >= pointValue.X Then inside = Not inside
            End If
        Next
        Return inside
    End Function

    Protected Overrides Sub OnRegen(e As EventArgs)
        ' An entity without an outline gets empty bounds instead of bounds built from no points.
        If _outline.Length = 0 Then
            Bounds = BoundingBox2D.Empty
            Return
        End If
        Bounds = BoundingBox2D.CreateFromPoints(_outline)
    End Sub

    Protected Overrides Sub OnAssign(entity As DwgEntity)
        Dim source = TryCast(entity, BridgePlanOutlineEntity)
        ' Only an entity of exactly the same runtime type is accepted, so a beam plan cannot take
        ' a monolith plan's data.
        If source Is Nothing OrElse source.GetType() IsNot [GetType]() Then
            Throw New ArgumentException("Нельзя назначить данные объекта другого типа.", NameOf(entity))
        End If
        ' The outline is cloned so the two entities never share an array that OnTransform would
        ' edit in place.
        _outline = CType(source._outline.Clone(), Vector2D())
        _fillColor = source._fillColor
        _hatchPatternName = source._hatchPatternName
        _hatchScale = source._hatchScale
        _hatchAngle = source._hatchAngle
        OnRegen(EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnTransform(matrixValue As Matrix)
        ' The repeated closing point goes through the same transform as the first point, so the
        ' outline stays closed.
        For index = 0 To _outline.Length - 1
            _outline(index) = Vector2D.Transform(_outline(index), matrixValue)
        Next
        OnRegen(EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnSaveToStg(node As StgNode)
        ' Every point is written, including the repeated last one, because OnLoadFromStg discards
        ' an outline whose ends differ.
        Dim outlineArray = node.AddArray("Outline", StgType.Stg)
        For Each pointValue In _outline
            pointValue.SaveToStg(outlineArray.AddNode())
        Next
        node.AddInt32("FillColor", _fillColor.ToCompressValue())
        node.AddString("HatchPatternName", _hatchPatternName)
        node.AddDouble("HatchScale", _hatchScale)
        node.AddDouble("HatchAngle", _hatchAngle)
    End Sub

    Protected Overrides Sub OnLoadFromStg(node As StgNode)
        Dim points As New List(Of Vector2D)()
        If node.IsExists("Outline") Then
            Dim outlineArray = node.GetArray("Outline", StgType.Stg)
            For index = 0 To outlineArray.Count - 1
                points.Add(Vector2D.LoadFromStg(outlineArray.GetNode(index)))
            Next
        End If
        ' Unlike SetOutline, loading never throws. A missing, short or unclosed outline becomes
        ' empty, and the entity then draws nothing.
        _outline = If(points.Count >= 4 AndAlso points(0) = points(points.Count - 1), points.ToArray(), Array.Empty(Of Vector2D)())
        If node.IsExists("FillColor") Then _fillColor = CadColor.FromCompressValue(node.GetInt32("FillColor", _fillColor.ToCompressValue()))
        Dim pattern = If(node.IsExists("HatchPatternName"), node.GetString("HatchPatternName", "SOLID"), "SOLID")
        ' The name is compared without trimming. "ANSI31" in any case loads as ANSI31, while every
        ' other stored name, " ANSI31" included, falls back to SOLID.
        _hatchPatternName = If(String.Equals(pattern, "ANSI31", StringComparison.OrdinalIgnoreCase), "ANSI31", "SOLID")
        _hatchScale = If(node.IsExists("HatchScale"), node.GetDouble("HatchScale", 1.0R), 1.0R)
        ' Invalid stored values fall back to the defaults (scale 1, angle 0) instead of throwing
        ' as the setters would.
        If Double.IsNaN(_hatchScale) OrElse Double.IsInfinity(_hatchScale) OrElse _hatchScale <= 0.0R Then _hatchScale = 1.0R
        _hatchAngle = If(node.IsExists("HatchAngle"), node.GetDouble("HatchAngle", 0.0R), 0.0R)
        If Double.IsNaN(_hatchAngle) OrElse Double.IsInfinity(_hatchAngle) Then _hatchAngle = 0.0R
        OnRegen(EventArgs.Empty)
    End Sub

    Private Shared Function SegmentTouches(first As Vector2D, second As Vector2D, box As BoundingBox2D) As Boolean
        ' Liang–Barsky clipping of the segment against the box.
        Dim t0 = 0.0R
        Dim t1 = 1.0R
        Dim dx = second.X - first.X
        Dim dy = second.Y - first.Y
        ' For each box side, p is the direction component and q the distance to that side. A zero
        ' p means the segment runs parallel to that side and misses whenever q is negative.
        ' Entering sides raise t0, leaving sides lower t1, and an empty interval means no contact.
        ' For example, (0,0)-(4,0) against Left 1, Right 2, Bottom -1, Top 1 gives t0=0.25 and
        ' t1=0.5, which is a hit.
        Dim p = {-dx, dx, -dy, dy}
        Dim q = {first.X - box.Left, box.Right - first.X, first.Y - box.Bottom, box.Top - first.Y}
        For index = 0 To 3
            If p(index) = 0 Then
                If q(index) < 0 Then Return False
            Else
                Dim r = q(index) / p(index)
                If p(index) < 0 Then
                    t0 = Math.Max(t0, r)
                Else
                    t1 = Math.Min(t1, r)
                End If
                If t0 > t1 Then Return False
            End If
        Next
        Return True
    End Function

End Class

''' <summary>The hatch and outline pieces the hatched plan entities (cone, beam and monolith plans) share.</summary>
Friend Module BridgePlanHatch

    ''' <summary>SOLID or ANSI31, trimmed and upper-cased, so " solid " becomes SOLID; other names are refused.</summary>
    Friend Function NormalizePatternName(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Throw New ArgumentException("Имя штриховки не задано.", NameOf(value))
        Dim normalValue = value.Trim().ToUpperInvariant()
        ' Any name other than these two throws, so only SOLID or ANSI31 ever reach a stored
        ' pattern.
        If normalValue <> "SOLID" AndAlso normalValue <> "ANSI31" Then Throw New ArgumentException("Поддерживаются штриховки SOLID и ANSI31.", NameOf(value))
        Return normalValue
    End Function

    ''' <summary>
    ''' The owner's hatch over a closed outline. The boundary takes all points but the last, because
    ''' IsClosed supplies the closing edge; this relies on the outline ending on its first point.
    ''' </summary>
    Friend Function CreateHatch(owner As DwgEntity, outline As Vector2D(), patternName As String, angle As Double, scale As Double, fillColor As CadColor) As DwgHatch
        Dim hatchObject As New DwgHatch() With {
            .PatternType = AcPatternType.Predefined,
            .PatternName = patternName,
            .PatternAngle = angle,
            .PatternScale = scale,
            .PatternDouble = False,
            .HatchStyle = AcHatchStyle.Normal,
            .Color = fillColor,
            .Layer = owner.Layer,
            .Elevation = 0.0R
        }
        ' For a five-point square, the capacity and the loop give four boundary vertices.
        Dim boundary As New PolylineBoundaryPath(outline.Length - 1)
        For index = 0 To outline.Length - 2
            boundary.Add(New BugleVector2D(outline(index)))
        Next
        boundary.IsClosed = True
        hatchObject.BoundaryPath.Add(boundary)
        Return hatchObject
    End Function

    ''' <summary>
    ''' A polyline through the points in the owner's line style. A closed polyline drops its
    ''' duplicate final point, since Closed already joins the ends; open lines keep every point.
    ''' </summary>
    Friend Function CreatePolyline(owner As DwgEntity, points As Vector2D(), closed As Boolean) As DwgPolyline
        Dim result As New DwgPolyline() With {
            .Closed = closed,
            .Color = owner.Color,
            .Layer = owner.Layer,
            .Linetype = owner.Linetype,
            .LinetypeScale = owner.LinetypeScale,
            .Lineweight = owner.Lineweight,
            .Elevation = 0.0R
        }
        ' Only an exact X and Y match counts as the duplicate. The closed five-point square
        ' becomes four vertices, while an open polyline of five points keeps all five.
        Dim count = If(closed AndAlso points.Length > 1 AndAlso points(0).X = points(points.Length - 1).X AndAlso points(0).Y = points(points.Length - 1).Y,
            points.Length - 1,
            points.Length)
        For index = 0 To count - 1
            result.Add(New BugleVector2D(points(index)))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Marks fresh preview entities as highlighted: hatches yellow and half transparent, lines red
    ''' and bold. Only these copies change, never the entity.
    ''' </summary>
    Friend Sub Highlight(entities As IEnumerable(Of DwgEntity))
        For Each item In entities
            ' Hatches change colour and transparency; any other entity, such as the outline
            ' polyline, changes colour and lineweight.
            If TypeOf item Is DwgHatch Then
                item.Color = New CadColor(2)
                item.Transparency = New Transparency(100)
            Else
                item.Color = New CadColor(1)
                item.Lineweight = CType(100, Lineweight)
            End If
        Next
    End Sub

End Module
