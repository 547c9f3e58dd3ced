' Defines immutable plan-geometry primitives: a line, a polyline with optional bulge arcs, a
' circle, an arc and an elliptical arc. Each constructor validates its inputs and refuses
' degenerate shapes, such as zero-length segments, non-positive radii or a reference direction
' outside its plane. The abstract base declares one hook, WriteRevision, through which a primitive
' appends a kind tag and then its stored values to a BinaryWriter. As a result, different kinds or
' shapes produce different byte sequences for whoever builds a revision from them. Because the
' values are written as stored, any normalization done in a constructor is what the revision
' records.
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.IO

Namespace DrawingCore
Public MustInherit Class ProjectionPlanPrimitive
    ''' <summary>
    ''' Each implementation writes a distinct kind tag first and then its fields in a fixed order;
    ''' changing a tag, the field order or the encoding changes every revision built from these
    ''' bytes.
    ''' </summary>
    Friend MustOverride Sub WriteRevision(ByVal writer As BinaryWriter)
End Class

Public NotInheritable Class ProjectionPlanLinePrimitive
    Inherits ProjectionPlanPrimitive

    Public Sub New(ByVal a As ModelPoint3, ByVal b As ModelPoint3)
        ProjectionPlanGeometryValidation.RequiredPoint(a, NameOf(a))
        ProjectionPlanGeometryValidation.RequiredPoint(b, NameOf(b))
        ' Both points are checked before the comparison, so a missing point is reported under its
        ' own parameter name rather than as a zero-length segment.
        If ProjectionPlanGeometryValidation.SamePoint(a, b) Then
            Throw New ArgumentException(
                "Отрезок плана должен иметь ненулевую длину.",
                NameOf(b))
        End If

        _A = a
        _B = b
    End Sub

    Public ReadOnly Property A As ModelPoint3

    Public ReadOnly Property B As ModelPoint3

    Friend Overrides Sub WriteRevision(ByVal writer As BinaryWriter)
        ' Only the two endpoints follow the tag, so swapping A and B yields different bytes even
        ' though the segment covers the same ground.
        writer.Write("line-v1")
        ProjectionPlanGeometryRevision.WritePoint(writer, A)
        ProjectionPlanGeometryRevision.WritePoint(writer, B)
    End Sub
End Class

''' <summary>
''' Bulge belongs to the segment leaving this vertex toward the next one; the polyline constructor
''' checks it against that segment's chord.
''' </summary>
Public NotInheritable Class ProjectionPlanPolylineVertex
    Public Sub New(ByVal position As ModelPoint3, ByVal bulge As Double)
        ProjectionPlanGeometryValidation.RequiredPoint(position, NameOf(position))
        ProjectionPlanGeometryValidation.Finite(bulge, NameOf(bulge))
        _Position = position
        _Bulge = bulge
    End Sub

    Public ReadOnly Property Position As ModelPoint3

    Public ReadOnly Property Bulge As Double
End Class

Public NotInheritable Class ProjectionPlanPolylinePrimitive
    Inherits ProjectionPlanPrimitive

    Private ReadOnly verticesValue As ReadOnlyCollection(Of ProjectionPlanPolylineVertex)

    Public Sub New(
                    ByVal vertices As IEnumerable(Of ProjectionPlanPolylineVertex),
                    ByVal closed As Boolean,
                    ByVal planeNormal As ModelPoint3)
        If vertices Is Nothing Then Throw New ArgumentNullException(NameOf(vertices))
        ' The input is copied in one pass, so a lazy sequence is enumerated once and later changes
        ' to the caller's collection don't reach the stored vertices.
        Dim items = New List(Of ProjectionPlanPolylineVertex)()
        Using elements = vertices.GetEnumerator()
            While elements.MoveNext()
                Dim vertex = elements.Current
                If vertex Is Nothing Then
                    Throw New ArgumentException("Полилиния содержит пустую вершину.", NameOf(vertices))
                End If

                items.Add(vertex)
            End While
        End Using

        If items.Count < 2 Then
            Throw New ArgumentException(
                "Полилиния должна содержать не менее двух вершин.",
                NameOf(vertices))
        End If

        ' A Nothing normal is allowed and stays Nothing; when a normal is given, PlaneNormal
        ' stores the vector returned by NormalizeVector rather than the caller's.
        Dim normal = CType(Nothing, ModelPoint3)
        If planeNormal IsNot Nothing Then
            normal = ProjectionPlanGeometryValidation.NormalizeVector(planeNormal, NameOf(planeNormal))
        End If

        ' A nonzero bulge without a plane is rejected, while a polyline made only of straight
        ' segments may omit the normal.
        If normal Is Nothing AndAlso items.Any(Function(vertex) vertex.Bulge <> 0.0R) Then
            Throw New ArgumentException(
                "Для дугового сегмента должна быть задана плоскость.",
                NameOf(planeNormal))
        End If

        Dim chordCount = 0
        ' A closed polyline has as many segments as vertices and an open one has one fewer. The
        ' Mod wraps the closing segment back to vertex 0; for example, three closed vertices give
        ' segments 0-1, 1-2 and 2-0.
        Dim segmentCount = If(closed, items.Count, items.Count - 1)
        For index = 0 To segmentCount - 1
            Dim start = items(index)
            Dim [end] = items(
                (index + 1) Mod items.Count)
            ' Coincident consecutive vertices are tolerated as a zero-length straight step, but a
            ' bulge on such a step throws because there is no chord to span, and these steps skip
            ' the plane test.
            If ProjectionPlanGeometryValidation.SamePoint(start.Position, [end].Position) Then
                If start.Bulge <> 0.0R Then
                    Throw New ArgumentException(
                        "Дуга полилинии не может иметь нулевую хорду.",
                        NameOf(vertices))
                End If
            Else
                ' Counting the chords lets the check below reject a polyline whose vertices all
                ' coincide, such as two vertices at the same position.
                chordCount += 1
                If normal IsNot Nothing AndAlso
                    Not ProjectionPlanGeometryValidation.ChordIsInPlane(
                        start.Position,
                        [end].Position,
                        normal) Then
                    Throw New ArgumentException(
                        "Вершины полилинии не лежат в заданной плоскости.",
                        NameOf(vertices))
                End If
            End If
        Next

        If chordCount = 0 Then
            Throw New ArgumentException(
                "Полилиния должна содержать хотя бы одну ненулевую хорду.",
                NameOf(vertices))
        End If

        verticesValue = New ReadOnlyCollection(Of ProjectionPlanPolylineVertex)(items)
        _Closed = closed
        _PlaneNormal = normal
    End Sub

    Public ReadOnly Property Vertices As IReadOnlyList(Of ProjectionPlanPolylineVertex)
        Get
            Return verticesValue
        End Get
    End Property

    Public ReadOnly Property Closed As Boolean

    Public ReadOnly Property PlaneNormal As ModelPoint3

    ''' <summary>
    ''' The presence flag comes before the optional normal, so a polyline without a plane and one
    ''' with a plane write different layouts.
    ''' </summary>
    Friend Overrides Sub WriteRevision(ByVal writer As BinaryWriter)
        writer.Write("polyline-v1")
        writer.Write(Closed)
        writer.Write(PlaneNormal IsNot Nothing)
        If PlaneNormal IsNot Nothing Then
            ProjectionPlanGeometryRevision.WritePoint(writer, PlaneNormal)
        End If

        ' The vertex count precedes the vertices, so the end of the list is fixed within the
        ' stream.
        writer.Write(Vertices.Count)
        For Each vertex In Vertices
            ProjectionPlanGeometryRevision.WritePoint(writer, vertex.Position)
            ProjectionPlanGeometryRevision.WriteNumber(writer, vertex.Bulge)
        Next
    End Sub
End Class

Public NotInheritable Class ProjectionPlanCirclePrimitive
    Inherits ProjectionPlanPrimitive

    Public Sub New(
                    ByVal center As ModelPoint3,
                    ByVal normal As ModelPoint3,
                    ByVal radius As Double)
        ProjectionPlanGeometryValidation.RequiredPoint(center, NameOf(center))
        ' The normal is normalized before the radius is checked, so a bad normal is reported
        ' first; the radius must be finite and strictly positive.
        _Normal = ProjectionPlanGeometryValidation.NormalizeVector(normal, NameOf(normal))
        ProjectionPlanGeometryValidation.Finite(radius, NameOf(radius))
        If radius <= 0.0R Then Throw New ArgumentOutOfRangeException(NameOf(radius))
        _Center = center
        _Radius = radius
    End Sub

    Public ReadOnly Property Center As ModelPoint3

    Public ReadOnly Property Normal As ModelPoint3

    Public ReadOnly Property Radius As Double

    Friend Overrides Sub WriteRevision(ByVal writer As BinaryWriter)
        writer.Write("circle-v1")
        ProjectionPlanGeometryRevision.WritePoint(writer, Center)
        ProjectionPlanGeometryRevision.WritePoint(writer, Normal)
        ProjectionPlanGeometryRevision.WriteNumber(writer, Radius)
    End Sub
End Class

Public NotInheritable Class ProjectionPlanArcPrimitive
    Inherits ProjectionPlanPrimitive

    Public Sub New(
                    ByVal center As ModelPoint3,
                    ByVal normal As ModelPoint3,
                    ByVal referenceDirection As ModelPoint3,
                    ByVal radius As Double,
                    ByVal startAngleRadians As Double,
                    ByVal sweepAngleRadians As Double)
        ProjectionPlanGeometryValidation.RequiredPoint(center, NameOf(center))
        Dim axis = ProjectionPlanGeometryValidation.NormalizeVector(normal, NameOf(normal))
        Dim reference = ProjectionPlanGeometryValidation.NormalizeVector(
            referenceDirection,
            NameOf(referenceDirection))
        ' The reference must already be perpendicular to the normal: an absolute dot product above
        ' 1e-10 throws.
        Dim alignment = ProjectionPlanGeometryValidation.Dot(axis, reference)
        If Math.Abs(alignment) > 1.0E-10 Then
            Throw New ArgumentException(
                "Опорное направление дуги должно лежать в её плоскости.",
                NameOf(referenceDirection))
        End If

        ' Subtracting the normal's share removes the small leftover component the tolerance still
        ' allows, and renormalizing restores its length, so the stored ReferenceDirection lies in
        ' the arc plane up to rounding.
        Dim inPlaneReference = New ModelPoint3(
            reference.X - axis.X * alignment,
            reference.Y - axis.Y * alignment,
            reference.Z - axis.Z * alignment)
        inPlaneReference = ProjectionPlanGeometryValidation.NormalizeVector(
            inPlaneReference,
            NameOf(referenceDirection))
        ProjectionPlanGeometryValidation.Finite(radius, NameOf(radius))
        If radius <= 0.0R Then Throw New ArgumentOutOfRangeException(NameOf(radius))
        ProjectionPlanGeometryValidation.ValidateAngles(
            startAngleRadians,
            sweepAngleRadians,
            NameOf(startAngleRadians),
            NameOf(sweepAngleRadians))
        _Center = center
        _Normal = axis
        _ReferenceDirection = inPlaneReference
        _Radius = radius
        ' Only the start angle is normalized; the sweep keeps its sign and size as passed, so the
        ' arc's direction and extent are preserved.
        _StartAngleRadians = ProjectionPlanGeometryValidation.NormalizeAngle(startAngleRadians)
        _SweepAngleRadians = sweepAngleRadians
    End Sub

    Public ReadOnly Property Center As ModelPoint3

    Public ReadOnly Property Normal As ModelPoint3

    Public ReadOnly Property ReferenceDirection As ModelPoint3

    Public ReadOnly Property Radius As Double

    Public ReadOnly Property StartAngleRadians As Double

    Public ReadOnly Property SweepAngleRadians As Double

    Friend Overrides Sub WriteRevision(ByVal writer As BinaryWriter)
        writer.Write("arc-v1")
        ProjectionPlanGeometryRevision.WritePoint(writer, Center)
        ProjectionPlanGeometryRevision.WritePoint(writer, Normal)
        ProjectionPlanGeometryRevision.WritePoint(writer, ReferenceDirection)
        ProjectionPlanGeometryRevision.WriteNumber(writer, Radius)
        ProjectionPlanGeometryRevision.WriteNumber(writer, StartAngleRadians)
        ProjectionPlanGeometryRevision.WriteNumber(writer, SweepAngleRadians)
    End Sub
End Class

Public NotInheritable Class ProjectionPlanEllipsePrimitive
    Inherits ProjectionPlanPrimitive

    Public Sub New(
                    ByVal center As ModelPoint3,
                    ByVal u As ModelPoint3,
                    ByVal v As ModelPoint3,
                    ByVal startAngleRadians As Double,
                    ByVal sweepAngleRadians As Double)
        ProjectionPlanGeometryValidation.RequiredPoint(center, NameOf(center))
        Dim ux = ProjectionPlanGeometryValidation.NormalizeVector(u, NameOf(u))
        Dim vy = ProjectionPlanGeometryValidation.NormalizeVector(v, NameOf(v))
        ' The normalized copies serve only this independence test, so the stored U and V keep the
        ' caller's vectors together with their lengths.
        If ProjectionPlanGeometryValidation.AreLinearlyIndependent(ux, vy) = False Then
            Throw New ArgumentException("Полуоси эллипса должны задавать плоскость.", NameOf(v))
        End If

        ProjectionPlanGeometryValidation.ValidateAngles(
            startAngleRadians,
            sweepAngleRadians,
            NameOf(startAngleRadians),
            NameOf(sweepAngleRadians))
        _Center = center
        _U = u
        _V = v
        ' As with the arc, only the start angle is normalized, and the sweep is stored as passed
        ' after ValidateAngles.
        _StartAngleRadians = ProjectionPlanGeometryValidation.NormalizeAngle(startAngleRadians)
        _SweepAngleRadians = sweepAngleRadians
    End Sub

    Public ReadOnly Property Center As ModelPoint3

    Public ReadOnly Property U As ModelPoint3

    Public ReadOnly Property V As ModelPoint3

    Public ReadOnly Property StartAngleRadians As Double

    Public ReadOnly Property SweepAngleRadians As Double

    Friend Overrides Sub WriteRevision(ByVal writer As BinaryWriter)
        ' U and V are written as stored, so two ellipses whose axes point the same way but differ
        ' in length produce different bytes.
        writer.Write("ellipse-v1")
        ProjectionPlanGeometryRevision.WritePoint(writer, Center)
        ProjectionPlanGeometryRevision.WritePoint(writer, U)
        ProjectionPlanGeometryRevision.WritePoint(writer, V)
        ProjectionPlanGeometryRevision.WriteNumber(writer, StartAngleRadians)
        ProjectionPlanGeometryRevision.WriteNumber(writer, SweepAngleRadians)
    End Sub
End Class
End Namespace
