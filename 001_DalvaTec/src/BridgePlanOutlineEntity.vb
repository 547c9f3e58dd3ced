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

    Private _outline As Vector2D() = Array.Empty(Of Vector2D)()
    Private _fillColor As CadColor
    Private _hatchPatternName As String = "SOLID"
    Private _hatchScale As Double = 1.0R
    Private _hatchAngle As Double

    Protected Sub New(fillColorIndex As Integer, perimeterColorIndex As Integer)
        MyBase.New()
        _fillColor = New CadColor(fillColorIndex)
        Color = New CadColor(perimeterColorIndex)
    End Sub

    ''' <summary>A copy of the closed outline.</summary>
    <Browsable(False)>
    Public ReadOnly Property Outline As Vector2D()
        Get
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
            If _fillColor = value Then Return
            BeginUpdate()
            Try
                _fillColor = value
                Regen(EventArgs.Empty)
            Finally
                EndUpdate()
            End Try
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
            If String.IsNullOrWhiteSpace(value) Then Throw New ArgumentException("Имя штриховки не задано.", NameOf(value))
            Dim normalValue = value.Trim().ToUpperInvariant()
            If normalValue <> "SOLID" AndAlso normalValue <> "ANSI31" Then Throw New ArgumentException("Поддерживаются штриховки SOLID и ANSI31.", NameOf(value))
            If String.Equals(_hatchPatternName, normalValue, StringComparison.Ordinal) Then Return
            BeginUpdate()
            Try
                _hatchPatternName = normalValue
                Regen(EventArgs.Empty)
            Finally
                EndUpdate()
            End Try
        End Set
    End Property

    <Category("Оформление")>
    <DisplayName("Масштаб штриховки")>
    Public Property HatchScale As Double
        Get
            Return _hatchScale
        End Get
        Set(value As Double)
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse value <= 0.0R Then
                Throw New ArgumentOutOfRangeException(NameOf(value), "Масштаб штриховки должен быть положительным конечным числом.")
            End If
            If _hatchScale = value Then Return
            BeginUpdate()
            Try
                _hatchScale = value
                Regen(EventArgs.Empty)
            Finally
                EndUpdate()
            End Try
        End Set
    End Property

    <Category("Оформление")>
    <DisplayName("Угол штриховки")>
    Public Property HatchAngle As Double
        Get
            Return _hatchAngle
        End Get
        Set(value As Double)
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Throw New ArgumentOutOfRangeException(NameOf(value))
            If _hatchAngle = value Then Return
            BeginUpdate()
            Try
                _hatchAngle = value
                Regen(EventArgs.Empty)
            Finally
                EndUpdate()
            End Try
        End Set
    End Property

    Public Overrides ReadOnly Property IsBackgroud As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>Sets the outline; it must be closed (last point = first) with at least three vertices.</summary>
    Public Sub SetOutline(outline As IEnumerable(Of Vector2D))
        If outline Is Nothing Then Throw New ArgumentNullException(NameOf(outline))
        Dim points = outline.ToArray()
        If points.Length < 4 OrElse points(0) <> points(points.Length - 1) Then
            Throw New ArgumentException("Контур плана должен быть замкнут и содержать не менее трёх вершин.", NameOf(outline))
        End If
        If points.Any(Function(p) Double.IsNaN(p.X) OrElse Double.IsNaN(p.Y) OrElse Double.IsInfinity(p.X) OrElse Double.IsInfinity(p.Y)) Then
            Throw New ArgumentException("Координаты контура должны быть конечными.", NameOf(outline))
        End If
        BeginUpdate()
        Try
            _outline = points
            Regen(EventArgs.Empty)
        Finally
            EndUpdate()
        End Try
    End Sub

    ''' <summary>The hatch and the closed outline polyline.</summary>
    Public Overrides Sub Layout(entities As IList(Of DwgEntity), e As LayoutEntityEventArgs)
        If entities Is Nothing Then Throw New ArgumentNullException(NameOf(entities))
        If _outline.Length < 4 Then Return
        entities.Add(CreateHatch())
        entities.Add(CreatePolyline())
    End Sub

    ''' <summary>Fresh entities for painting; highlighted ones are drawn bold in the selection colours.</summary>
    Public Function CreateLayoutEntities(highlight As Boolean) As List(Of DwgEntity)
        Dim result As New List(Of DwgEntity)()
        Layout(result, New LayoutEntityEventArgs(1.0R, 0.0R))
        If highlight Then
            For Each item In result
                If TypeOf item Is DwgHatch Then
                    item.Color = New CadColor(2)
                    item.Transparency = New Transparency(100)
                Else
                    item.Color = New CadColor(1)
                    item.Lineweight = CType(100, Lineweight)
                End If
            Next
        End If
        Return result
    End Function

    Public Overrides Function IntersectWith(boundsValue As BoundingBox2D, annotationScale As Double) As Boolean
        If _outline.Length < 4 Then Return False
        If boundsValue.Right < Bounds.Left OrElse boundsValue.Left > Bounds.Right OrElse
           boundsValue.Top < Bounds.Bottom OrElse boundsValue.Bottom > Bounds.Top Then Return False
        For index = 0 To _outline.Length - 2
            If SegmentTouches(_outline(index), _outline(index + 1), boundsValue) Then Return True
        Next
        Return ContainsPoint(boundsValue.Center)
    End Function

    Friend Function ContainsPoint(pointValue As Vector2D) As Boolean
        If _outline.Length < 4 Then Return False
        Dim inside = False
        For index = 0 To _outline.Length - 2
            Dim first = _outline(index)
            Dim second = _outline(index + 1)
            If (first.Y > pointValue.Y) <> (second.Y > pointValue.Y) Then
                Dim x = first.X + (pointValue.Y - first.Y) * (second.X - first.X) / (second.Y - first.Y)
                If x >= pointValue.X Then inside = Not inside
            End If
        Next
        Return inside
    End Function

    Protected Overrides Sub OnRegen(e As EventArgs)
        If _outline.Length = 0 Then
            Bounds = BoundingBox2D.Empty
            Return
        End If
        Bounds = BoundingBox2D.CreateFromPoints(_outline)
    End Sub

    Protected Overrides Sub OnAssign(entity As DwgEntity)
        Dim source = TryCast(entity, BridgePlanOutlineEntity)
        If source Is Nothing OrElse source.GetType() IsNot [GetType]() Then
            Throw New ArgumentException("Нельзя назначить данные объекта другого типа.", NameOf(entity))
        End If
        _outline = CType(source._outline.Clone(), Vector2D())
        _fillColor = source._fillColor
        _hatchPatternName = source._hatchPatternName
        _hatchScale = source._hatchScale
        _hatchAngle = source._hatchAngle
        OnRegen(EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnTransform(matrixValue As Matrix)
        For index = 0 To _outline.Length - 1
            _outline(index) = Vector2D.Transform(_outline(index), matrixValue)
        Next
        OnRegen(EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnSaveToStg(node As StgNode)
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
        _outline = If(points.Count >= 4 AndAlso points(0) = points(points.Count - 1), points.ToArray(), Array.Empty(Of Vector2D)())
        If node.IsExists("FillColor") Then _fillColor = CadColor.FromCompressValue(node.GetInt32("FillColor", _fillColor.ToCompressValue()))
        Dim pattern = If(node.IsExists("HatchPatternName"), node.GetString("HatchPatternName", "SOLID"), "SOLID")
        _hatchPatternName = If(String.Equals(pattern, "ANSI31", StringComparison.OrdinalIgnoreCase), "ANSI31", "SOLID")
        _hatchScale = If(node.IsExists("HatchScale"), node.GetDouble("HatchScale", 1.0R), 1.0R)
        If Double.IsNaN(_hatchScale) OrElse Double.IsInfinity(_hatchScale) OrElse _hatchScale <= 0.0R Then _hatchScale = 1.0R
        _hatchAngle = If(node.IsExists("HatchAngle"), node.GetDouble("HatchAngle", 0.0R), 0.0R)
        If Double.IsNaN(_hatchAngle) OrElse Double.IsInfinity(_hatchAngle) Then _hatchAngle = 0.0R
        OnRegen(EventArgs.Empty)
    End Sub

    Private Function CreateHatch() As DwgHatch
        Dim hatchObject As New DwgHatch() With {
            .PatternType = AcPatternType.Predefined,
            .PatternName = _hatchPatternName,
            .PatternAngle = _hatchAngle,
            .PatternScale = _hatchScale,
            .PatternDouble = False,
            .HatchStyle = AcHatchStyle.Normal,
            .Color = _fillColor,
            .Layer = Layer,
            .Elevation = 0.0R
        }
        Dim boundary As New PolylineBoundaryPath(_outline.Length - 1)
        For index = 0 To _outline.Length - 2
            boundary.Add(New BugleVector2D(_outline(index)))
        Next
        boundary.IsClosed = True
        hatchObject.BoundaryPath.Add(boundary)
        Return hatchObject
    End Function

    Private Function CreatePolyline() As DwgPolyline
        Dim result As New DwgPolyline() With {
            .Closed = True,
            .Color = Color,
            .Layer = Layer,
            .Linetype = Linetype,
            .LinetypeScale = LinetypeScale,
            .Lineweight = Lineweight,
            .Elevation = 0.0R
        }
        For index = 0 To _outline.Length - 2
            result.Add(New BugleVector2D(_outline(index)))
        Next
        Return result
    End Function

    Private Shared Function SegmentTouches(first As Vector2D, second As Vector2D, box As BoundingBox2D) As Boolean
        ' Liang–Barsky clipping of the segment against the box.
        Dim t0 = 0.0R
        Dim t1 = 1.0R
        Dim dx = second.X - first.X
        Dim dy = second.Y - first.Y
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
