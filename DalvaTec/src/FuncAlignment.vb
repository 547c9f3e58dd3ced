Imports System.IO
Imports Topomatic.Alg
Imports Topomatic.Alg.Road.Core
Imports Topomatic.ApplicationPlatform.Core
Imports Topomatic.ApplicationPlatform.Plugins
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities

''' <summary>
''' Finds alignments by name among the project's models (road models .roadx, or alignments) and
''' traces them.
''' </summary>
Public NotInheritable Class FuncAlignment

    Private Const RoadExtension As String = ".roadx"
    Private Const TraceStep As Double = 1.0
    Private Const MaximumTracePoints As Integer = 100000

    Private Sub New()
    End Sub

    ''' <summary>Sets alignment to the named alignment; False (alignment untouched) when there is none.</summary>
    Public Shared Function getAlignmentByName(name As String, ByRef alignment As Alignment) As Boolean
        Dim found As Alignment = Nothing
        Dim road As RoadModel = Nothing
        If Not FindAlignment(name, found, road) Then Return False
        alignment = found
        Return True
    End Function

    ''' <summary>The project (red) surface of the named alignment's road model, or Nothing.</summary>
    Public Shared Function getSurfaceToAlignment(name As String) As Topomatic.Sfc.Surface
        Dim found As Alignment = Nothing
        Dim road As RoadModel = Nothing
        If Not FindAlignment(name, found, road) OrElse road Is Nothing Then Return Nothing
        Return TryCast(road.Surface, Topomatic.Sfc.Surface)
    End Function

    ''' <summary>
    ''' Plan polyline parallel to the alignment at the signed offset (as StaOffsetToPos takes it),
    ''' sampled every metre from the start to the end station, ends included. Nothing when the
    ''' alignment has no plan or the trace has fewer than two points.
    ''' </summary>
    Public Shared Function getPolylineOffsetByAlignment(alignment As Alignment, offset As Double) As DwgPolyline
        If alignment Is Nothing OrElse alignment.Plan Is Nothing OrElse alignment.Plan.CompoundLine Is Nothing Then Return Nothing
        Dim line = alignment.Plan.CompoundLine
        Dim length As Double = line.Length
        If Double.IsNaN(length) OrElse Double.IsInfinity(length) OrElse length <= 0.0 Then Return Nothing
        Dim stepLength As Double = Math.Max(TraceStep, length / MaximumTracePoints)
        Dim count As Integer = CInt(Math.Ceiling(length / stepLength))

        Dim result As New DwgPolyline()
        Dim previous As Vector2D? = Nothing
        For index As Integer = 0 To count
            Dim station As Double = Math.Min(length, index * stepLength)
            Dim point As Vector2D
            If Not line.StaOffsetToPos(station, offset, point) Then Continue For
            If previous.HasValue AndAlso (point - previous.Value).Length <= 0.000001 Then Continue For
            result.Add(New BugleVector2D(point, 0.0))
            previous = point
        Next
        If result.Count < 2 Then
            result.Dispose()
            Return Nothing
        End If
        Return result
    End Function

    ''' <summary>
    ''' Looks through the project's models holding a road model or an alignment. A model matches
    ''' by its file name, with or without the extension, or by its alignment's name.
    ''' </summary>
    Private Shared Function FindAlignment(name As String, ByRef alignment As Alignment, ByRef road As RoadModel) As Boolean
        Dim value As String = If(name, String.Empty).Trim()
        If value.Length = 0 Then Return False
        Dim fileName As String = Path.GetFileName(value)
        Dim foundAlignment As Alignment = Nothing
        Dim foundRoad As RoadModel = Nothing
        PluginCoreOps.FilterModels(
            Function(child As IProjectModel) As Boolean
                If foundAlignment IsNot Nothing OrElse child Is Nothing OrElse child.Uri Is Nothing Then Return False
                Try
                    Dim last As String = child.Uri.LastPathComponent
                    Dim candidateRoad = TryCast(child.Model, RoadModel)
                    If candidateRoad Is Nothing AndAlso String.Equals(Path.GetExtension(last), RoadExtension, StringComparison.OrdinalIgnoreCase) Then
                        candidateRoad = PluginCoreOps.LockReadContainer(Of RoadModel)(child)
                    End If
                    Dim candidate As Alignment = If(candidateRoad IsNot Nothing, candidateRoad.Alignment, TryCast(child.Model, Alignment))
                    If candidate Is Nothing Then Return False
                    If String.Equals(last, fileName, StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(Path.GetFileNameWithoutExtension(last), fileName, StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(candidate.Name, value, StringComparison.OrdinalIgnoreCase) Then
                        foundAlignment = candidate
                        foundRoad = candidateRoad
                    End If
                Catch ex As Exception
                    ' An unreadable model counts as absent.
                End Try
                Return False
            End Function)
        If foundAlignment Is Nothing Then Return False
        alignment = foundAlignment
        road = foundRoad
        Return True
    End Function

End Class
