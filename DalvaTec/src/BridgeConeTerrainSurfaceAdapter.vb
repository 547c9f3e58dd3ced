' Reads the terrain surface for the structure at the foot. It has two jobs. FindTriangles takes
' the terrain triangles under the footprint of the top grid and converts their vertices into the
' local frame. CreateProfile samples the surface along a straight world segment and passes the
' section fragments to NormalizeProfileFragments. That method checks that the fragments form one
' ordered, continuous run starting at station zero and rescales the stations to the requested
' local length. Problems with the profile are reported as a diagnostic kind on a possibly partial
' profile rather than thrown. ProfileValuesCompatible supplies the shared floating-point
' tolerance.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports Topomatic.Cad.Foundation
Imports Topomatic.Sfc
Imports Topomatic.Sfc.Sections

''' <summary>
''' Адаптер поверхности ЦМР для конструкции у подошвы.
''' </summary>
Friend NotInheritable Class BridgeConeTerrainSurfaceAdapter
    ''' <summary>
    ''' Upper limit on terrain triangles taken from the search box; larger results are rejected
    ''' instead of converted.
    ''' </summary>
    Private Const MaximumCandidateTriangles As Integer = 200000

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Находит действующие треугольники ЦМР под полосой и переводит вершины в локальные координаты конуса.
    ''' </summary>
    Friend Shared Function FindTriangles(surface As Surface, frame As BridgeConeWorldFrame, topGrid As List(Of List(Of BridgeConeDesignPoint)),
                                         tolerance As Double) As List(Of BridgeConeTerrainTriangle)
        If surface Is Nothing Then Throw New ArgumentNullException(NameOf(surface))
        If frame Is Nothing Then Throw New ArgumentNullException(NameOf(frame))
        If topGrid Is Nothing OrElse topGrid.Count = 0 OrElse topGrid.Any(Function(row) row Is Nothing OrElse row.Count = 0) Then
            Throw New InvalidDataException("Не задана верхняя граница точной полосы.")
        End If
        ' The search box covers only the top grid nodes, moved into world coordinates and widened
        ' by the tolerance. The widening is at least 1e-6, so a zero or negative tolerance still
        ' gives a non-empty box.
        Dim bounds = BoundingBox2D.CreateFromPoints(topGrid.SelectMany(Function(row) row).Select(Function(point) frame.ToWorld(point.X, point.Y, point.Z).Pos).ToList)
        bounds.Inflate(Math.Max(tolerance, 0.000001), Math.Max(tolerance, 0.000001))
        Dim indices = New List(Of Integer)()
        surface.FindTriangles(bounds, indices)
        ' Duplicate indices are removed and the rest sorted, so each triangle appears once and the
        ' result order does not depend on the order in which the search returns them.
        Dim selectedIndices = indices.Distinct().OrderBy(Function(value) value).ToList()
        If selectedIndices.Count = 0 Then
            Throw New BridgeConeTerrainCoverageException(BridgeConeTerrainCoverageReason.ExactFacetCoverageMissing, "ЦМР не содержит треугольников под конструкцией у подошвы.")
        End If
        If selectedIndices.Count > MaximumCandidateTriangles Then
            Throw New InvalidDataException("Под конструкцией у подошвы найдено слишком много треугольников ЦМР.")
        End If
        Dim triangles = surface.Triangles
        Dim points = surface.Points
        If triangles Is Nothing OrElse points Is Nothing Then Throw New InvalidDataException("Триангуляция ЦМР недоступна.")
        Dim result = New List(Of BridgeConeTerrainTriangle)()
        For Each index As Integer In selectedIndices
            If index < 0 OrElse index >= triangles.Count Then Throw New InvalidDataException("Индекс треугольника ЦМР выходит за допустимый диапазон.")
            Dim triangle = triangles(index)
            ' Removed triangles are skipped silently, but a live triangle pointing to a removed or
            ' missing vertex is treated as broken data.
            If triangle.IsRemoved Then Continue For
            Dim ids = New Integer() {triangle.A, triangle.B, triangle.C}
            Dim local = New List(Of BridgeConeDesignPoint)()
            For Each pointIndex As Integer In ids
                If pointIndex < 0 OrElse pointIndex >= points.Count Then Throw New InvalidDataException("Треугольник ЦМР ссылается на отсутствующую вершину.")
                Dim point = points(pointIndex)
                If point.IsRemoved Then Throw New InvalidDataException("Треугольник ЦМР ссылается на удалённую вершину.")
                local.Add(frame.ToLocal(point.Vertex))
            Next
            result.Add(New BridgeConeTerrainTriangle(local(0), local(1), local(2)))
        Next
        ' Covers the case where the search found triangles but all of them were removed.
        If result.Count = 0 Then Throw New BridgeConeTerrainCoverageException(BridgeConeTerrainCoverageReason.ExactFacetCoverageMissing, "ЦМР не содержит действующих треугольников под конструкцией у подошвы.")
        Return result
    End Function

    ''' <summary>
    ''' Строит продольный профиль ЦМР вдоль отрезка с пересчётом станций на запрошенную длину пути.
    ''' </summary>
    Friend Shared Function CreateProfile(surface As Surface, startWorld As Vector2D, endWorld As Vector2D, requestedLocalLength As Double) As List(Of BridgeConeTerrainProfilePoint)
        If surface Is Nothing Then Throw New ArgumentNullException(NameOf(surface))
        Dim worldDx = endWorld.X - startWorld.X
        Dim worldDy = endWorld.Y - startWorld.Y
        Dim worldLength = Math.Sqrt(worldDx * worldDx + worldDy * worldDy)
        Dim startToEndPolyline = New List(Of Vector2D) From {startWorld, endWorld}
        ' Each returned section becomes one fragment. A point's Vertex.X is read as the station
        ' along the segment and Vertex.Y as the elevation.
        Dim startToEndSections = surface.CreateSections(startToEndPolyline, CType(9, SectionFlags))
        Dim fragments = New List(Of IEnumerable(Of BridgeConeTerrainProfilePoint))()
        If startToEndSections IsNot Nothing Then
            For Each section In startToEndSections
                Dim fragment = New List(Of BridgeConeTerrainProfilePoint)()
                ' A null section still adds an empty fragment, which NormalizeProfileFragments
                ' reports as an empty fragment.
                If section IsNot Nothing Then
                    For Each point In section
                        fragment.Add(New BridgeConeTerrainProfilePoint(point.Vertex.X, point.Vertex.Y))
                    Next
                End If
                fragments.Add(fragment)
            Next
        End If
        ' The world length of the segment is the scale for the stations. A start equal to the end
        ' gives zero length and makes the call below throw.
        Return NormalizeProfileFragments(fragments, worldLength, requestedLocalLength)
    End Function

    ''' <summary>
    ''' Проверяет непрерывность фрагментов профиля ЦМР и пересчитывает станции на запрошенную длину.
    ''' </summary>
    Friend Shared Function NormalizeProfileFragments(fragments As IEnumerable(Of IEnumerable(Of BridgeConeTerrainProfilePoint)), worldPathLength As Double, requestedLocalLength As Double) As List(Of BridgeConeTerrainProfilePoint)
        If Not ProfileIsFinite(worldPathLength) OrElse worldPathLength <= 0 OrElse Not ProfileIsFinite(requestedLocalLength) OrElse requestedLocalLength <= 0 Then
            Throw New InvalidDataException("Длина профиля ЦМР должна быть конечным положительным числом.")
        End If

        ' The profile starts with the NoCoverage diagnostic. Every early return leaves the points
        ' gathered so far plus the diagnostic that stopped the scan.
        Dim profile = New BridgeConeTerrainProfile(BridgeConeTerrainProfileDiagnosticKind.NoCoverage, "ЦМР не вернула ни одного фрагмента профиля.")
        If fragments Is Nothing Then Return profile

        Dim previousWorldDistance As Double
        Dim previousElevation As Double
        For Each fragment In fragments
            If fragment Is Nothing Then
                SetProfileDiagnostic(profile, BridgeConeTerrainProfileDiagnosticKind.InvalidNativeData, "ЦМР вернула отсутствующий фрагмент профиля.")
                Return profile
            End If

            Dim firstInFragment = True
            Dim hasPoint = False
            For Each point In fragment
                hasPoint = True
                Dim worldDistance = point.Distance
                Dim elevation = point.Elevation
                If Not ProfileIsFinite(worldDistance) OrElse Not ProfileIsFinite(elevation) Then
                    SetProfileDiagnostic(profile, BridgeConeTerrainProfileDiagnosticKind.InvalidNativeData, "Профиль ЦМР содержит недопустимые значения.")
                    Return profile
                End If

                ' A station just outside the path, within ProfileValuesCompatible tolerance, is
                ' snapped to the path end. Anything further out is rejected.
                If worldDistance < 0 Then
                    If Not ProfileValuesCompatible(worldDistance, 0) Then
                        SetProfileDiagnostic(profile, BridgeConeTerrainProfileDiagnosticKind.InvalidNativeData, "Станция профиля ЦМР выходит за начало запрошенного пути.")
                        Return profile
                    End If
                    worldDistance = 0
                ElseIf worldDistance > worldPathLength Then
                    If Not ProfileValuesCompatible(worldDistance, worldPathLength) Then
                        SetProfileDiagnostic(profile, BridgeConeTerrainProfileDiagnosticKind.InvalidNativeData, "Станция профиля ЦМР выходит за конец запрошенного пути.")
                        Return profile
                    End If
                    worldDistance = worldPathLength
                End If

                ' The first accepted point must lie at station zero and is stored at exactly zero,
                ' so the profile always starts at the path start.
                If profile.Count = 0 Then
                    If Not ProfileValuesCompatible(worldDistance, 0) Then
                        SetProfileDiagnostic(profile, BridgeConeTerrainProfileDiagnosticKind.StartNotCovered, "ЦМР не покрывает начало профиля.")
                        Return profile
                    End If
                    worldDistance = 0
                    profile.Add(New BridgeConeTerrainProfilePoint(0, elevation))
                Else
                    ' The first point of each later fragment must repeat the last station and
                    ' elevation of the previous fragment. It is treated as the shared joint and
                    ' not added again. A forward jump is reported as a gap, and a backward one as
                    ' bad data.
                    If firstInFragment Then
                        If Not ProfileValuesCompatible(worldDistance, previousWorldDistance) Then
                            SetProfileDiagnostic(profile, If(worldDistance > previousWorldDistance, BridgeConeTerrainProfileDiagnosticKind.DisconnectedGap, BridgeConeTerrainProfileDiagnosticKind.InvalidNativeData), "Фрагменты профиля ЦМР не образуют непрерывный префикс.")
                            Return profile
                        End If
                        If Not ProfileValuesCompatible(elevation, previousElevation) Then
                            SetProfileDiagnostic(profile, BridgeConeTerrainProfileDiagnosticKind.InvalidNativeData, "Общая точка фрагментов ЦМР имеет разные отметки.")
                            Return profile
                        End If
                    ElseIf ProfileValuesCompatible(worldDistance, previousWorldDistance) Then
                        If Not ProfileValuesCompatible(elevation, previousElevation) Then
                            SetProfileDiagnostic(profile, BridgeConeTerrainProfileDiagnosticKind.InvalidNativeData, "Повторная станция профиля ЦМР имеет разные отметки.")
                            Return profile
                        End If
                    ElseIf worldDistance < previousWorldDistance Then
                        SetProfileDiagnostic(profile, BridgeConeTerrainProfileDiagnosticKind.InvalidNativeData, "Станции профиля ЦМР расположены не по порядку.")
                        Return profile
                    Else
                        ' Stations are scaled linearly: a world station of 5 on a 10-unit segment
                        ' with a requested length of 12 becomes 6. A station within tolerance of
                        ' the end is set to exactly the requested length.
                        Dim localDistance = worldDistance / worldPathLength * requestedLocalLength
                        If ProfileValuesCompatible(worldDistance, worldPathLength) Then
                            worldDistance = worldPathLength
                            localDistance = requestedLocalLength
                        End If
                        profile.Add(New BridgeConeTerrainProfilePoint(localDistance, elevation))
                    End If
                End If

                previousWorldDistance = worldDistance
                previousElevation = elevation
                firstInFragment = False
            Next

            ' An empty fragment ends the scan. If nothing was collected yet, the kind stays
            ' NoCoverage; otherwise it becomes CoverageEnded.
            If Not hasPoint Then
                SetProfileDiagnostic(profile, If(profile.Count = 0,
                                                  BridgeConeTerrainProfileDiagnosticKind.NoCoverage,
                                                  BridgeConeTerrainProfileDiagnosticKind.CoverageEnded),
                                      "ЦМР вернула пустой фрагмент профиля.")
                Return profile
            End If
        Next

        ' The profile is Complete only when the last station reached the path end. An empty
        ' sequence of fragments leaves the profile empty with the initial NoCoverage diagnostic.
        If profile.Count > 0 AndAlso ProfileValuesCompatible(previousWorldDistance, worldPathLength) Then
            SetProfileDiagnostic(profile, BridgeConeTerrainProfileDiagnosticKind.Complete, String.Empty)
        ElseIf profile.Count > 0 Then
            SetProfileDiagnostic(profile, BridgeConeTerrainProfileDiagnosticKind.CoverageEnded, "Покрытие ЦМР закончилось до конца запрошенного профиля.")
        End If

        Return profile
    End Function

    Private Shared Sub SetProfileDiagnostic(profile As BridgeConeTerrainProfile, kind As BridgeConeTerrainProfileDiagnosticKind, message As String)
        profile.DiagnosticKind = kind
        profile.DiagnosticMessage = If(message, String.Empty)
    End Sub

    ''' <summary>
    ''' The tolerance is eight units in the last place of the larger magnitude, but never below
    ''' 1e-12. At 100 the step is about 1.4e-14, so 1e-12 applies. At 1e6 the step is about
    ''' 1.16e-10, giving about 9.3e-10.
    ''' </summary>
    Private Shared Function ProfileValuesCompatible(first As Double, second As Double) As Boolean
        Dim magnitude = Math.Max(Math.Abs(first), Math.Abs(second))
        Dim relativeStep = BitConverter.Int64BitsToDouble(BitConverter.DoubleToInt64Bits(magnitude) + 1L) - magnitude
        ' Adding one to the bit pattern of the largest finite double, or of infinity or NaN, gives
        ' no finite positive step. In those cases only the absolute floor is used.
        If Not ProfileIsFinite(relativeStep) OrElse relativeStep <= 0 Then relativeStep = 0.0
        Dim tolerance = Math.Max(0.000000000001, relativeStep * 8.0)
        Return Math.Abs(first - second) <= tolerance
    End Function

    Private Shared Function ProfileIsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function
End Class
