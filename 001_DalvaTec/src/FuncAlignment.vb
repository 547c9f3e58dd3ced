Imports System.IO
Imports Topomatic.Alg
Imports Topomatic.Alg.Road.Core
Imports Topomatic.ApplicationPlatform.Core
Imports Topomatic.ApplicationPlatform.Plugins
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities

''' <summary>
''' Finds alignments by name among the project's road models (.roadx) and traces them. The name
''' of an alignment is its road model's file name, with or without the extension.
''' </summary>
Public NotInheritable Class FuncAlignment

    Private Const RoadExtension As String = ".roadx"
    Private Const TraceStep As Double = 1.0
    Private Const MaximumTracePoints As Integer = 100000

    Private Sub New()
    End Sub

    ''' <summary>Sets alignment to the named alignment; False (alignment untouched) when there is none.</summary>
    Public Shared Function getAlignmentByName(name As String, ByRef alignment As Alignment) As Boolean
        Dim road As RoadModel = FindRoadModel(name)
        If road Is Nothing OrElse road.Alignment Is Nothing Then Return False
        alignment = road.Alignment
        Return True
    End Function

    ''' <summary>The project (red) surface of the named alignment's road model, or Nothing.</summary>
    Public Shared Function getSurfaceToAlignment(name As String) As Topomatic.Sfc.Surface
        Dim road As RoadModel = FindRoadModel(name)
        If road Is Nothing Then Return Nothing
        Return TryCast(road.Surface, Topomatic.Sfc.Surface)
    End Function

    ''' <summary>
    ''' Plan polyline parallel to the alignment at the signed offset (positive to the left, as
    ''' StaOffsetToPos takes it), sampled every metre from the start to the end station, ends
    ''' included. Nothing when the alignment has no plan or the trace has fewer than two points.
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

    Private Shared Function FindRoadModel(name As String) As RoadModel
        Dim value As String = If(name, String.Empty).Trim()
        If value.Length = 0 Then Return Nothing
        Dim fileName As String = Path.GetFileName(value)
        Dim found As RoadModel = Nothing
        PluginCoreOps.FilterModels(
            Function(child As IProjectModel) As Boolean
                If found IsNot Nothing OrElse child Is Nothing OrElse child.Uri Is Nothing Then Return False
                Dim last As String = child.Uri.LastPathComponent
                If Not String.Equals(Path.GetExtension(last), RoadExtension, StringComparison.OrdinalIgnoreCase) Then Return False
                If Not String.Equals(last, fileName, StringComparison.OrdinalIgnoreCase) AndAlso
                   Not String.Equals(Path.GetFileNameWithoutExtension(last), fileName, StringComparison.OrdinalIgnoreCase) Then Return False
                Try
                    Dim road = TryCast(child.Model, RoadModel)
                    If road Is Nothing Then road = PluginCoreOps.LockReadContainer(Of RoadModel)(child)
                    found = road
                Catch ex As Exception
                    ' An unreadable model counts as absent.
                End Try
                Return False
            End Function)
        Return found
    End Function

End Class
