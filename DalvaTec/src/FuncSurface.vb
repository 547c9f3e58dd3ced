Imports System.IO
Imports System.Windows.Forms
Imports Topomatic.ApplicationPlatform.Core
Imports Topomatic.ApplicationPlatform.Plugins
Imports Topomatic.Arrangements
Imports Topomatic.Cad.Foundation
Imports Topomatic.Sfc

''' <summary>
''' Finds the TIN surfaces a bridge refers to and samples them. A surface reference is either
''' the bridge deck's own surface (BridgeDeckBuilder.GetSurfaceReference) or the path of a
''' terrain model (.dtm) relative to the owner arrangement; a bare model name is accepted too.
''' </summary>
Public NotInheritable Class FuncSurface

    Private Const TerrainExtension As String = ".dtm"
    Private Const TerrainModelType As String = "dtm"
    Private Const QueryTolerance As Double = 0.000001

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Resolves the reference or throws InvalidOperationException naming the purpose. Never
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function requireSurface(ownerModel As ArrangementModel, reference As String, purpose As String) As Surface
        Dim value As String = If(reference, String.Empty).Trim()
        If value.Length = 0 Then Throw New InvalidOperationException(purpose & ": поверхность не задана.")

        If BridgeDeckBuilder.IsSurfaceReference(value) Then
            Dim deckSurface As Surface = BridgeDeckBuilder.ResolveSurface(ownerModel, BridgeDeckBuilder.GetBridgeId(value))
            If deckSurface Is Nothing Then Throw New InvalidOperationException(purpose & ": поверхность мостового полотна не построена.")
            Return deckSurface
        End If

        Dim surface As Surface = Nothing
        If ownerModel IsNot Nothing AndAlso ownerModel.ModelFinder IsNot Nothing Then
            Try
                Dim terrain = ownerModel.ModelFinder.ReadModelFromPath(Of Topomatic.Dtm.TerrainModel)(value)
                If terrain IsNot Nothing Then surface = terrain.Surface
            Catch ex As Exception
                surface = Nothing
            End Try
        End If
        If surface Is Nothing Then surface = FindByName(value)
        If surface Is Nothing Then Throw New InvalidOperationException(purpose & ": поверхность «" & value & "» не найдена.")
        Return surface
    End Function

    ''' <summary>
    ''' Elevation of the surface at the plan point. False when there is no surface or the point
    ''' lies outside its triangles.
    ''' </summary>
    Public Shared Function getElevationToSurface(surface As Surface, position As Vector2D, ByRef elevation As Double) As Boolean
        If surface Is Nothing Then Return False
        Dim value As Double? = surface.GetElevation(position)
        If Not value.HasValue OrElse Double.IsNaN(value.Value) OrElse Double.IsInfinity(value.Value) Then Return False
        elevation = value.Value
        Return True
    End Function

    ''' <summary>
    ''' Elevation taken only from live triangles that contain the point. When the point lies on
    ''' an edge shared by triangles of different elevation, or on no live triangle, it returns
    ''' False.
    ''' </summary>
    Public Shared Function getElevationToSurfaceStrict(surface As Surface, position As Vector2D, ByRef elevation As Double) As Boolean
        If surface Is Nothing Then Return False
        Dim bounds As New BoundingBox2D(New Vector2D(position.X - QueryTolerance, position.Y - QueryTolerance),
                                        New Vector2D(position.X + QueryTolerance, position.Y + QueryTolerance))
        Dim indexes As New List(Of Integer)()
        surface.FindTriangles(bounds, indexes)
        Dim found As Boolean = False
        Dim result As Double = 0.0
        For Each index In indexes.Distinct()
            If index < 0 OrElse index >= surface.Triangles.Count Then Continue For
            Dim triangle As SurfaceTriangle = surface.Triangles(index)
            If triangle Is Nothing OrElse triangle.IsRemoved Then Continue For
            Dim candidate As Double
            Dim distance As Double
            If Not SurfaceElevationGeometry.TryGetElevationOnTriangle(position,
                    surface.Points(triangle.A).Vertex, surface.Points(triangle.B).Vertex, surface.Points(triangle.C).Vertex,
                    False, candidate, distance) Then Continue For
            If found AndAlso Math.Abs(candidate - result) > QueryTolerance Then Return False
            result = candidate
            found = True
        Next
        If Not found Then Return False
        elevation = result
        Return True
    End Function

    ''' <summary>
    ''' The surface the bridge's beams sit on: the deck's own surface when the bridge uses the
    ''' structure parameters' surface, otherwise empty, which means the alignment's project
    ''' surface.
    ''' </summary>
    Public Shared Function getBeamSurfaceReference(bridgeId As String, bridge As Bridges) As String
        If bridge Is Nothing OrElse String.IsNullOrWhiteSpace(bridgeId) Then Return String.Empty
        Dim useDeck As Boolean? = bridge.UseStructureParametersSurface
        If useDeck.HasValue AndAlso useDeck.Value Then Return BridgeDeckBuilder.GetSurfaceReference(bridgeId)
        Return String.Empty
    End Function

    ''' <summary>
    ''' Fills the combo with the terrain models the owner can reach, after a "(не назначена)"
    ''' entry with an empty reference, and selects the stored reference (kept as "(недоступна)"
    ''' when no listed model matches it).
    ''' </summary>
    Public Shared Sub ConfigureSurfaceCombo(combo As ComboBox, ownerModel As ArrangementModel, selectedReference As String)
        If combo Is Nothing Then Return
        Dim choices = GetChoices(ownerModel)
        choices.Insert(0, New BridgeConeRoadModelChoice("(не назначена)", String.Empty))
        combo.DataSource = Nothing
        combo.DisplayMember = NameOf(BridgeConeRoadModelChoice.DisplayName)
        combo.ValueMember = NameOf(BridgeConeRoadModelChoice.RelativePath)
        combo.DataSource = choices
        SelectSurfaceChoice(combo, selectedReference)
    End Sub

    ''' <summary>
    ''' Selects the choice with the reference (trimmed, case ignored). An unknown non-blank
    ''' reference is added as "(недоступна)" so that it is not lost on save.
    ''' </summary>
    Public Shared Sub SelectSurfaceChoice(combo As ComboBox, reference As String)
        BridgeConeRoadElevationSource.SelectChoice(combo, reference)
    End Sub

    ''' <summary>The selected choice's reference, or the combo's text when no choice is selected.</summary>
    Public Shared Function getSelectedSurfaceReference(combo As ComboBox) As String
        If combo Is Nothing Then Return String.Empty
        Dim choice = TryCast(combo.SelectedItem, BridgeConeRoadModelChoice)
        Return If(choice IsNot Nothing, choice.RelativePath, If(combo.Text, String.Empty))
    End Function

    ''' <summary>Terrain models of the project that the owner reaches by a relative path, sorted by name.</summary>
    Private Shared Function GetChoices(ownerModel As ArrangementModel) As List(Of BridgeConeRoadModelChoice)
        Dim result As New List(Of BridgeConeRoadModelChoice)()
        For Each child In TerrainModels()
            Try
                If ReadSurface(child) Is Nothing Then Continue For
                Dim reference As String = Nothing
                If ownerModel IsNot Nothing AndAlso ownerModel.ModelFinder IsNot Nothing AndAlso child.Model IsNot Nothing Then
                    reference = ownerModel.ModelFinder.FindRelativePath(child.Model)
                End If
                If String.IsNullOrWhiteSpace(reference) Then reference = child.Uri.LastPathComponent
                If result.Any(Function(item) String.Equals(item.RelativePath, reference, StringComparison.OrdinalIgnoreCase)) Then Continue For
                result.Add(New BridgeConeRoadModelChoice(Path.GetFileNameWithoutExtension(child.Uri.LastPathComponent), reference))
            Catch ex As Exception
                ' One unreadable model does not stop the others from being listed.
            End Try
        Next
        Return result.OrderBy(Function(item) item.DisplayName, StringComparer.CurrentCultureIgnoreCase).ToList()
    End Function

    ''' <summary>Surface of the terrain model whose file name (with or without extension) is the name.</summary>
    Private Shared Function FindByName(name As String) As Surface
        Dim fileName As String = Path.GetFileName(name)
        For Each child In TerrainModels()
            Dim last As String = child.Uri.LastPathComponent
            If String.Equals(last, fileName, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(Path.GetFileNameWithoutExtension(last), fileName, StringComparison.OrdinalIgnoreCase) Then
                Dim surface As Surface = ReadSurface(child)
                If surface IsNot Nothing Then Return surface
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>Project models of terrain type or with the .dtm extension.</summary>
    Private Shared Function TerrainModels() As List(Of IProjectModel)
        Dim result As New List(Of IProjectModel)()
        PluginCoreOps.FilterModels(
            Function(child As IProjectModel) As Boolean
                If child IsNot Nothing AndAlso child.Uri IsNot Nothing AndAlso
                   (String.Equals(Path.GetExtension(child.Uri.LastPathComponent), TerrainExtension, StringComparison.OrdinalIgnoreCase) OrElse
                    String.Equals(child.ModelType, TerrainModelType, StringComparison.OrdinalIgnoreCase)) Then
                    result.Add(child)
                End If
                Return False
            End Function)
        Return result
    End Function

    ''' <summary>The surface of the terrain model (or the bare surface) the project model holds.</summary>
    Private Shared Function ReadSurface(child As IProjectModel) As Surface
        Dim model As Object = child.Model
        Dim surface = TryCast(model, Surface)
        If surface IsNot Nothing Then Return surface
        Dim terrain = TryCast(model, Topomatic.Dtm.TerrainModel)
        If terrain Is Nothing Then terrain = PluginCoreOps.LockReadContainer(Of Topomatic.Dtm.TerrainModel)(child)
        Return If(terrain Is Nothing, Nothing, terrain.Surface)
    End Function

End Class
