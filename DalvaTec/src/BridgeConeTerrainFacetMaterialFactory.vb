' Builds a displayable compound model from terrain-conforming cells, with one closed solid per
' cell. CreateEntity takes the first top-triangle point of the first cell as a base. It converts
' every cell through CreateValidatedShell into coordinates relative to that base, and places the
' compound at the base's world position. CreateValidatedShell rejects a cell unless its eight
' triangles form a closed solid whose volume, after orientation, matches the cell's stored volume.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.Foundation.Brep
Imports Topomatic.Visualization
Imports Topomatic.Visualization.Runtime
''' <summary>
''' Вспомогательный класс BridgeConeTerrainFacetMaterialFactory для модуля DalvaTec.
''' </summary>
Friend NotInheritable Class BridgeConeTerrainFacetMaterialFactory

	Private Sub New()
	End Sub

	Friend Shared Function CreateEntity(
		ByVal name As String,
		ByVal geometry As BridgeConeWorldGeometry,
		ByVal cells As IList(Of BridgeConeTerrainConformingCell),
		ByVal color As Drawing.Color) As Topomatic.Visualization.Runtime.DwgModel3DElement

		If geometry Is Nothing Then
			Throw New ArgumentNullException("geometry")
		End If

		If cells Is Nothing OrElse cells.Count = 0 Then
			Throw New InvalidOperationException("Точные фасеты модели «" & name & "» отсутствуют.")
		End If

		' All facets share this base, so each shell holds offsets from it and the world position
		' is carried once by the entity.
		Dim basePoint As BridgeConeDesignPoint = cells(0).TopTriangle(0)
		Dim baseWorld As Vector3D = geometry.Frame.ToWorld(basePoint.X, basePoint.Y, basePoint.Z)
		Dim solid As New Compound3DElement(
			name,
			"SmdxElement",
			New ImProperties(),
			New ImDocuments())

		For index As Integer = 0 To cells.Count - 1

			Dim shell As Shell = CreateValidatedShell(geometry, cells(index), basePoint, name)
			Dim element As New StaticSolidElement(
				name & " · " & (index + 1).ToString(),
				"SmdxElement",
				New ImProperties(),
				shell,
				New ImDocuments()) With {.Origin = Vector3D.Empty}

			element.Color = color
			' Keys facet:0, facet:1 and so on use the zero-based index, while display names count
			' from 1.
			solid.Add("facet:" & index.ToString(), element, Vector3D.Empty)
		Next

		Return New Topomatic.Visualization.Runtime.DwgModel3DElement() With {
		.Position = baseWorld,
		.Element = solid
	}
	End Function

	Private Shared Function CreateValidatedShell(
		ByVal geometry As BridgeConeWorldGeometry,
		ByVal cell As BridgeConeTerrainConformingCell,
		ByVal baseLocal As BridgeConeDesignPoint,
		ByVal name As String) As Shell

		' A cell must supply exactly eight triangles; anything else is rejected before any face is
		' added.
		If cell Is Nothing OrElse cell.FaceTriangles Is Nothing OrElse cell.FaceTriangles.Count <> 8 Then

			Throw New InvalidOperationException("Точная фасета модели «" & name & "» повреждена.")
		End If

		Dim shell As New Shell()

		For Each faceTriangle As List(Of BridgeConeDesignPoint) In cell.FaceTriangles

			If faceTriangle Is Nothing OrElse faceTriangle.Count <> 3 Then

				Throw New InvalidOperationException("Грань точной фасеты модели «" & name & "» повреждена.")
			End If

			Dim facePoints As List(Of Vector3D) = faceTriangle.Select(
				Function(point As BridgeConeDesignPoint) As Vector3D

					' Design X and Y offsets are rotated into world axes through the frame's
					' outward and right directions; Z is only shifted. With outward (1,0), right
					' (0,1), base (3,1,9) and point (5,2,10), the vertex becomes (2,1,1).
					Dim deltaOutward As Double = point.X - baseLocal.X
					Dim deltaRight As Double = point.Y - baseLocal.Y

					Return New Vector3D(
						geometry.Frame.OutwardX * deltaOutward + geometry.Frame.RightX * deltaRight,
						geometry.Frame.OutwardY * deltaOutward + geometry.Frame.RightY * deltaRight,
						point.Z - baseLocal.Z
					)
				End Function).ToList()

			Tools.AddFace(shell, facePoints)
		Next

		' Every edge must be shared by exactly two faces, and the shell must pass Tools.IsSolid.
		If shell.Edges.Count() = 0 _
			OrElse shell.Edges.Any(Function(edge As Edge) edge.FacesCount <> 2) _
			OrElse Not Tools.IsSolid(shell) Then

			Throw New InvalidOperationException("Не удалось создать замкнутую точную фасету модели «" & name & "».")
		End If

		Dim volume As Double
		Dim centerX As Vector3D
		Dim centerY As Vector3D
		Dim centerZ As Vector3D

		Tools.MassProperties(shell, volume, centerX, centerY, centerZ)

		If Not IsFinite(volume) OrElse volume = 0.0 Then

			Throw New InvalidOperationException("Точная фасета модели «" & name & "» имеет нулевой объём.")
		End If

		' Inward-facing triangles give a negative volume; flipping and recomputing gives a
		' positive one.
		If volume < 0.0 Then

			Tools.Flip(shell)
			Tools.MassProperties(shell, volume, centerX, centerY, centerZ)
		End If

		If Not IsFinite(volume) OrElse volume <= 0.0 Then

			Throw New InvalidOperationException("Не удалось ориентировать точную фасету модели «" & name & "».")
		End If

		' Relative match within 1e-7 of the larger volume: 2.0 against 2.0000001 differs by 1e-7,
		' which is under about 2e-7, so it passes.
		If Not IsFinite(cell.Volume) OrElse cell.Volume <= 0.0 OrElse Math.Abs(volume - cell.Volume) > Math.Max(volume, cell.Volume) * 0.0000001 Then

			Throw New InvalidOperationException("Объём точной фасеты модели «" & name & "» не совпадает с расчётным.")
		End If

		Return shell
	End Function

	Private Shared Function IsFinite(ByVal value As Double) As Boolean

		Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
	End Function
End Class
