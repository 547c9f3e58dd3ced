' Validates a road cross-section given as offset, absolute Z and code nodes, and turns it into
' target-section parameters for a road transition. CreateSnapshot runs first: it bounds the node
' count, copies the nodes, and resolves each crest to a single node index by its crest code or by
' a link point. Import then maps each snapshot node through the caller's mapper to local X and Y
' and keeps the absolute Z. It requires Y to run one way along the profile, reversing the list and
' remapping the crest indices when Y decreases. The initial parameters are deep-copied, and only
' the target section and crest indices are replaced.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq

''' <summary>
''' Immutable cross-section node holding a lateral Offset, an AbsoluteZ elevation and an integer
''' Code used to find crests.
''' </summary>
Friend NotInheritable Class BridgeConeRoadSectionNode

    Public Sub New(ByVal offset As Double, ByVal absoluteZ As Double, ByVal code As Integer)
        Me._Offset = offset
        Me._AbsoluteZ = absoluteZ
        Me._Code = code
    End Sub

    Public ReadOnly Property Offset As Double
    Public ReadOnly Property AbsoluteZ As Double
    Public ReadOnly Property Code As Integer

End Class

''' <summary>
''' Result of CreateSnapshot, which passes in its own copies of the nodes, both crest indices, and
''' the tolerance that Import reuses for the ordering test.
''' </summary>
Friend NotInheritable Class BridgeConeRoadSectionSnapshot

    Friend Sub New(ByVal nodesValue As List(Of BridgeConeRoadSectionNode),
                   ByVal leftCrestIndexValue As Integer,
                   ByVal rightCrestIndexValue As Integer,
                   ByVal toleranceValue As Double)
        _Nodes = nodesValue
        _LeftCrestIndex = leftCrestIndexValue
        _RightCrestIndex = rightCrestIndexValue
        _Tolerance = toleranceValue
    End Sub

    Public ReadOnly Property Nodes As List(Of BridgeConeRoadSectionNode)
    Public ReadOnly Property LeftCrestIndex As Integer
    Public ReadOnly Property RightCrestIndex As Integer
    Friend ReadOnly Property Tolerance As Double

End Class

Friend NotInheritable Class BridgeConeRoadSectionGeometry

    ''' <summary>
    ''' Upper bound on the nodes CreateSnapshot accepts. The lower bound of four leaves room for a
    ''' node before the first crest, the two crests, and a node after the last crest, as Import
    ''' requires.
    ''' </summary>
    Friend Const MaximumNodeCount As Integer = 4096
    ''' <summary>
    ''' Codes that mark the left and right crest nodes. A crest is taken from its code only when
    ''' exactly one node carries that code.
    ''' </summary>
    Private Const LeftCrestCode As Integer = 258
    Private Const RightCrestCode As Integer = 259

    Private Sub New()
    End Sub

    Friend Shared Function CreateSnapshot(ByVal nodes As IList(Of BridgeConeRoadSectionNode),
                                          ByVal leftLink As Nullable(Of BridgeConeDesignPoint),
                                          ByVal rightLink As Nullable(Of BridgeConeDesignPoint),
                                          ByVal tolerance As Double) As BridgeConeRoadSectionSnapshot
        If nodes Is Nothing OrElse nodes.Count < 4 OrElse nodes.Count > MaximumNodeCount Then
            Throw New InvalidDataException("Поперечник дороги не содержит допустимое число точек.")
        End If
        If Not IsFinite(tolerance) OrElse tolerance <= 0R Then
            Throw New InvalidDataException("Допуск поиска кромок дороги задан неверно.")
        End If

        ' The nodes are copied so that later changes to the caller's objects cannot alter the
        ' snapshot.
        Dim copies As New List(Of BridgeConeRoadSectionNode)(nodes.Count)
        For Each node As BridgeConeRoadSectionNode In nodes
            If node Is Nothing OrElse Not IsFinite(node.Offset) OrElse Not IsFinite(node.AbsoluteZ) Then
                Throw New InvalidDataException("Поперечник дороги содержит некорректную точку.")
            End If
            copies.Add(New BridgeConeRoadSectionNode(node.Offset, node.AbsoluteZ, node.Code))
        Next

        Dim leftIndex As Integer = ResolveCrestIndex(copies, LeftCrestCode, leftLink, tolerance, "левой")
        Dim rightIndex As Integer = ResolveCrestIndex(copies, RightCrestCode, rightLink, tolerance, "правой")
        ' Both crests resolving to one node, for example through overlapping link points, would
        ' give a zero-width road, so it is refused.
        If leftIndex = rightIndex Then
            Throw New InvalidDataException("Кромки дороги не могут совпадать.")
        End If

        Return New BridgeConeRoadSectionSnapshot(copies, leftIndex, rightIndex, tolerance)
    End Function

    Friend Shared Function Import(ByVal snapshot As BridgeConeRoadSectionSnapshot,
                                  ByVal mapper As Func(Of Double, Double, BridgeConeDesignPoint),
                                  ByVal initial As BridgeConeStandardRoadTransitionParameters) _
                                  As BridgeConeStandardRoadTransitionParameters
        If snapshot Is Nothing OrElse snapshot.Nodes Is Nothing OrElse
           mapper Is Nothing OrElse initial Is Nothing Then
            Throw New InvalidDataException("Не заданы данные для импорта поперечника дороги.")
        End If

        Dim points As New List(Of BridgeConeRoadTransitionPoint)(snapshot.Nodes.Count)
        For Each node As BridgeConeRoadSectionNode In snapshot.Nodes
            ' The mapper receives offset and elevation. Only the X and Y of its result are kept; Z
            ' stays the node's absolute elevation.
            Dim local As BridgeConeDesignPoint = mapper(node.Offset, node.AbsoluteZ)
            If Not IsFinite(local.X) OrElse Not IsFinite(local.Y) OrElse Not IsFinite(node.AbsoluteZ) Then
                Throw New InvalidDataException("Поперечник дороги не может быть переведён в локальные координаты.")
            End If
            points.Add(New BridgeConeRoadTransitionPoint With {
                .X = local.X,
                .Y = local.Y,
                .Z = node.AbsoluteZ
            })
        Next

        Dim direction As Integer = ResolveWholeProfileDirection(points, snapshot.Tolerance)
        Dim leftIndex As Integer = snapshot.LeftCrestIndex
        Dim rightIndex As Integer = snapshot.RightCrestIndex
        ' After reversal, index i becomes Count - 1 - i: with six points and crests at 1 and 4,
        ' the crests move to 4 and 1.
        If direction < 0 Then
            points.Reverse()
            leftIndex = points.Count - 1 - leftIndex
            rightIndex = points.Count - 1 - rightIndex
        End If
        ' The crest indices are stored lowest first, so TargetLeftCrestIndex is the crest with the
        ' smaller Y after ordering, whichever code it came from. Both indices must lie strictly
        ' inside the list, which keeps at least one point outside each crest.
        Dim startIndex As Integer = Math.Min(leftIndex, rightIndex)
        Dim endIndex As Integer = Math.Max(leftIndex, rightIndex)
        If startIndex <= 0 OrElse endIndex >= points.Count - 1 OrElse startIndex >= endIndex Then
            Throw New InvalidDataException("Кромки дороги должны лежать внутри поперечника.")
        End If

        ' Working on a clone leaves the caller's initial parameters and their lists unchanged.
        Dim result As BridgeConeStandardRoadTransitionParameters = CloneTransition(initial)
        result.TargetSection = points
        result.TargetLeftCrestIndex = startIndex
        result.TargetRightCrestIndex = endIndex
        Return result
    End Function

    Private Shared Function ResolveCrestIndex(ByVal nodes As List(Of BridgeConeRoadSectionNode),
                                              ByVal code As Integer,
                                              ByVal link As Nullable(Of BridgeConeDesignPoint),
                                              ByVal tolerance As Double,
                                              ByVal edgeName As String) As Integer
        ' Exactly one node with the code wins outright; zero or several matches fall back to the
        ' link point.
        Dim candidates() As Integer = Enumerable.Range(0, nodes.Count) _
            .Where(Function(index As Integer) nodes(index).Code = code) _
            .ToArray()
        If candidates.Length = 1 Then Return candidates(0)
        ' The link's X is compared with node Offset and its Z with AbsoluteZ, each within
        ' tolerance; its Y is not used. With tolerance 0.01, a link at X 2.0, Z 10.5 matches a
        ' node at offset 2.005, elevation 10.49. This match must also be unique, otherwise the
        ' edge is reported as ambiguous.
        If link.HasValue AndAlso IsFinite(link.Value.X) AndAlso IsFinite(link.Value.Z) Then
            Dim linkCandidates() As Integer = Enumerable.Range(0, nodes.Count) _
                .Where(Function(index As Integer) _
                       Math.Abs(nodes(index).Offset - link.Value.X) <= tolerance AndAlso
                       Math.Abs(nodes(index).AbsoluteZ - link.Value.Z) <= tolerance) _
                .ToArray()
            If linkCandidates.Length = 1 Then Return linkCandidates(0)
        End If
        Throw New InvalidDataException("Не удалось однозначно найти " & edgeName & " кромку дороги.")
    End Function

    Private Shared Function ResolveWholeProfileDirection(ByVal points As List(Of BridgeConeRoadTransitionPoint),
                                                         ByVal tolerance As Double) As Integer
        ' Steps in Y no larger than tolerance are skipped, and every other step must have the same
        ' sign. For Y values 0, 0.001, 1, 2 with tolerance 0.01, the first step is ignored and the
        ' direction is +1. The sequence 0, 1, 0.5 throws.
        Dim direction As Integer = 0
        For index As Integer = 1 To points.Count - 1
            Dim delta As Double = points(index).Y - points(index - 1).Y
            If Math.Abs(delta) <= tolerance Then Continue For
            Dim current As Integer = If(delta > 0R, 1, -1)
            If direction <> 0 AndAlso direction <> current Then
                Throw New InvalidDataException("Поперечник дороги не упорядочен по поперечной координате.")
            End If
            direction = current
        Next
        ' If every step was within tolerance, the profile has no width and no direction can be
        ' chosen.
        If direction = 0 Then
            Throw New InvalidDataException("Поперечник дороги имеет нулевую ширину.")
        End If
        Return direction
    End Function

    Private Shared Function CloneTransition(ByVal source As BridgeConeStandardRoadTransitionParameters) _
                                            As BridgeConeStandardRoadTransitionParameters
        ' Scalars are copied and each list is rebuilt with new point objects, so the clone shares
        ' no mutable items with the source. Lists that are Nothing stay Nothing.
        Dim result As New BridgeConeStandardRoadTransitionParameters With {
            .Enabled = source.Enabled,
            .TargetLeftCrestIndex = source.TargetLeftCrestIndex,
            .TargetRightCrestIndex = source.TargetRightCrestIndex,
            .LeftExtent = source.LeftExtent,
            .RightExtent = source.RightExtent
        }
        result.TargetSection = If(source.TargetSection Is Nothing, Nothing,
            source.TargetSection.Select(Function(item As BridgeConeRoadTransitionPoint) _
                New BridgeConeRoadTransitionPoint With {.X = item.X, .Y = item.Y, .Z = item.Z}).ToList())
        result.LeftGuideNodes = If(source.LeftGuideNodes Is Nothing, Nothing,
            source.LeftGuideNodes.Select(Function(item As BridgeConeCrestPathPoint) _
                New BridgeConeCrestPathPoint With {.X = item.X, .Y = item.Y}).ToList())
        result.RightGuideNodes = If(source.RightGuideNodes Is Nothing, Nothing,
            source.RightGuideNodes.Select(Function(item As BridgeConeCrestPathPoint) _
                New BridgeConeCrestPathPoint With {.X = item.X, .Y = item.Y}).ToList())
        Return result
    End Function

    Private Shared Function IsFinite(ByVal value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

End Class
