' Builds closed solid models of bridge deck layers from two matching point grids: a top surface
' and a bottom surface, each a list of rows of the same length. CreateSolidEntity triangulates the
' two caps and the four side walls straight into a Shell. It orients each triangle away from the
' centre of its cell, and flips the whole shell once if the library rejects it.
' CreateValidatedSolidFromGrids collects the same triangles as arrays and fixes their winding by
' signed volume. It then builds the model through CreateIndexedSolidModel and rejects shells that
' are not closed or whose volume is not positive. Both paths move every point so that
' topGrid(0)(0) becomes the local origin and store that point as the element position.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.Foundation.Brep
Imports Topomatic.Dwg.Entities
Imports Topomatic.Visualization
Imports Topomatic.Visualization.Runtime

Partial Public NotInheritable Class BridgeDeckBuilder

  ''' <summary>
  ''' The grids must have at least two rows, top and bottom must have the same number of rows, and
  ''' every row in both grids must have as many points as topGrid(0), with at least two. Any other
  ''' shape throws before geometry is touched.
  ''' </summary>
  Private Shared Function CreateSolidEntity(name As String, topGrid As List(Of List(Of Vector3D)),
                                            bottomGrid As List(Of List(Of Vector3D))) As DwgModel3DElement

    If topGrid Is Nothing OrElse bottomGrid Is Nothing OrElse
       topGrid.Count < 2 OrElse topGrid.Count <> bottomGrid.Count OrElse
       topGrid(0).Count < 2 OrElse topGrid.Any(Function(list) list Is Nothing OrElse list.Count <> topGrid(0).Count) OrElse
       bottomGrid.Any(Function(list) list Is Nothing OrElse list.Count <> topGrid(0).Count) Then
      Throw New InvalidOperationException($"Недостаточно сечений для построения слоя «{name}».")
    End If

    ' All vertices are shifted by the first top point, so the shell is built near zero. The
    ' returned element carries that offset in Position, while the inner element keeps an empty
    ' Origin.
    Dim position As Vector3D = topGrid(0)(0)
    Dim adjustedTopGrid As List(Of List(Of Vector3D)) =
      topGrid.Select(Function(list) list.Select(Function(point) point - position).ToList()).ToList()
    Dim adjustedBottomGrid As List(Of List(Of Vector3D)) =
      bottomGrid.Select(Function(list) list.Select(Function(point) point - position).ToList()).ToList()

    Dim shell As New Shell()

    For rowIndex As Integer = 0 To adjustedTopGrid.Count - 2
      For columnIndex As Integer = 0 To adjustedTopGrid(0).Count - 2
        ' Each cap triangle is oriented against the centre of the 2×2×2 block of corner points
        ' that encloses it, so its face normal points outward from the layer.
        Dim center As Vector3D = CellCenter(adjustedTopGrid, adjustedBottomGrid, rowIndex, columnIndex)

        AddQuad(shell,
                adjustedTopGrid(rowIndex)(columnIndex),
                adjustedTopGrid(rowIndex)(columnIndex + 1),
                adjustedTopGrid(rowIndex + 1)(columnIndex + 1),
                adjustedTopGrid(rowIndex + 1)(columnIndex),
                center)

        ' The bottom quad lists its corners in the opposite order to the top quad. Orientation is
        ' still decided in AddOrientedTriangle, so this order only affects which diagonal each
        ' triangle uses.
        AddQuad(shell,
                adjustedBottomGrid(rowIndex)(columnIndex),
                adjustedBottomGrid(rowIndex + 1)(columnIndex),
                adjustedBottomGrid(rowIndex + 1)(columnIndex + 1),
                adjustedBottomGrid(rowIndex)(columnIndex + 1),
                center)
      Next columnIndex
    Next rowIndex

    Dim lastRow As Integer = adjustedTopGrid.Count - 1
    Dim lastColumn As Integer = adjustedTopGrid(0).Count - 1

    For rowIndex As Integer = 0 To lastRow - 1
      ' Side walls along the first and last columns. The last column reuses the cell at lastColumn
      ' - 1, because CellCenter reads column + 1 and would run past the row otherwise.
      AddQuad(shell,
              adjustedTopGrid(rowIndex)(0),
              adjustedTopGrid(rowIndex + 1)(0),
              adjustedBottomGrid(rowIndex + 1)(0),
              adjustedBottomGrid(rowIndex)(0),
              CellCenter(adjustedTopGrid, adjustedBottomGrid, rowIndex, 0))

      AddQuad(shell,
              adjustedTopGrid(rowIndex)(lastColumn),
              adjustedBottomGrid(rowIndex)(lastColumn),
              adjustedBottomGrid(rowIndex + 1)(lastColumn),
              adjustedTopGrid(rowIndex + 1)(lastColumn),
              CellCenter(adjustedTopGrid, adjustedBottomGrid, rowIndex, lastColumn - 1))
    Next rowIndex

    ' Front and back walls along the first and last rows. The last row likewise uses the cell at
    ' lastRow - 1.
    For columnIndex As Integer = 0 To lastColumn - 1
      AddQuad(shell,
              adjustedTopGrid(0)(columnIndex),
              adjustedBottomGrid(0)(columnIndex),
              adjustedBottomGrid(0)(columnIndex + 1),
              adjustedTopGrid(0)(columnIndex + 1),
              CellCenter(adjustedTopGrid, adjustedBottomGrid, 0, columnIndex))

      AddQuad(shell,
              adjustedTopGrid(lastRow)(columnIndex),
              adjustedTopGrid(lastRow)(columnIndex + 1),
              adjustedBottomGrid(lastRow)(columnIndex + 1),
              adjustedBottomGrid(lastRow)(columnIndex),
              CellCenter(adjustedTopGrid, adjustedBottomGrid, lastRow - 1, columnIndex))
    Next columnIndex

    ' Triangles dropped as degenerate or wrongly oriented can make Tools.IsSolid reject the shell.
    ' One Flip is tried before giving up, and a second rejection throws with the layer name.
    If Not Tools.IsSolid(shell) Then
      Tools.Flip(shell)
      If Not Tools.IsSolid(shell) Then _
        Throw New InvalidOperationException($"Не удалось создать замкнутое тело слоя «{name}».")
    End If

    Dim element As New StaticSolidElement(name, "SmdxElement", New ImProperties(), shell, New ImDocuments()) With {
      .Origin = Vector3D.Empty
    }
    Return New DwgModel3DElement() With {
      .Position = position,
      .Element = element
    }
  End Function

  ''' <summary>
  ''' Has the same shape rules as CreateSolidEntity. For 2×2 grids it produces 1 top quad, 1 bottom
  ''' quad and 4 side quads, so 6 quads and 12 triangles.
  ''' </summary>
  Friend Shared Function CreateValidatedSolidFromGrids(name As String,
                                                       topGrid As List(Of List(Of Vector3D)),
                                                       bottomGrid As List(Of List(Of Vector3D))) As DwgModel3DElement

    If topGrid Is Nothing OrElse bottomGrid Is Nothing OrElse
       topGrid.Count < 2 OrElse topGrid.Count <> bottomGrid.Count OrElse
       topGrid(0).Count < 2 OrElse
       topGrid.Any(Function(row) row Is Nothing OrElse row.Count <> topGrid(0).Count) OrElse
       bottomGrid.Any(Function(row) row Is Nothing OrElse row.Count <> topGrid(0).Count) Then
      Throw New InvalidOperationException($"Недостаточно сечений для построения тела «{name}».")
    End If

    ' The centroid is the plain mean of all 2·rows·columns grid points. For 2×2 grids that is the
    ' sum of 8 points divided by 8.
    Dim position As Vector3D = topGrid(0)(0)
    Dim centroid As Vector3D = Vector3D.Empty
    Dim pointCount As Integer

    For rowIndex As Integer = 0 To topGrid.Count - 1
      For columnIndex As Integer = 0 To topGrid(0).Count - 1
        centroid += topGrid(rowIndex)(columnIndex)
        centroid += bottomGrid(rowIndex)(columnIndex)
        pointCount += 2
      Next columnIndex
    Next rowIndex

    centroid /= CDbl(pointCount)
    Dim triangles As New List(Of Vector3D())()

    For rowIndex As Integer = 0 To topGrid.Count - 2
      For columnIndex As Integer = 0 To topGrid(0).Count - 2
        ' Triangles are collected as arrays, shifted by position, and handed to
        ' CreateIndexedSolidModel later, rather than being added to a Shell one at a time.
        AddValidatedGridQuad(triangles,
                             topGrid(rowIndex)(columnIndex),
                             topGrid(rowIndex)(columnIndex + 1),
                             topGrid(rowIndex + 1)(columnIndex + 1),
                             topGrid(rowIndex + 1)(columnIndex),
                             centroid,
                             position)

        AddValidatedGridQuad(triangles,
                             bottomGrid(rowIndex)(columnIndex),
                             bottomGrid(rowIndex + 1)(columnIndex),
                             bottomGrid(rowIndex + 1)(columnIndex + 1),
                             bottomGrid(rowIndex)(columnIndex + 1),
                             centroid,
                             position)
      Next columnIndex
    Next rowIndex

    Dim lastRow As Integer = topGrid.Count - 1
    Dim lastColumn As Integer = topGrid(0).Count - 1

    For rowIndex As Integer = 0 To lastRow - 1
      AddValidatedGridQuad(triangles,
                           topGrid(rowIndex)(0),
                           topGrid(rowIndex + 1)(0),
                           bottomGrid(rowIndex + 1)(0),
                           bottomGrid(rowIndex)(0),
                           centroid,
                           position)

      AddValidatedGridQuad(triangles,
                           topGrid(rowIndex)(lastColumn),
                           bottomGrid(rowIndex)(lastColumn),
                           bottomGrid(rowIndex + 1)(lastColumn),
                           topGrid(rowIndex + 1)(lastColumn),
                           centroid,
                           position)
    Next rowIndex

    For columnIndex As Integer = 0 To lastColumn - 1
      AddValidatedGridQuad(triangles,
                           topGrid(0)(columnIndex),
                           bottomGrid(0)(columnIndex),
                           bottomGrid(0)(columnIndex + 1),
                           topGrid(0)(columnIndex + 1),
                           centroid,
                           position)

      AddValidatedGridQuad(triangles,
                           topGrid(lastRow)(columnIndex),
                           topGrid(lastRow)(columnIndex + 1),
                           bottomGrid(lastRow)(columnIndex + 1),
                           bottomGrid(lastRow)(columnIndex),
                           centroid,
                           position)
    Next columnIndex

    ' Winding is decided once for the whole mesh, before the model is built, so every face flips
    ' together.
    NormalizeValidatedGridWinding(triangles)
    Dim model As DwgModel3DElement = CreateIndexedSolidModel(name, position, triangles)
    Dim solidElement As StaticSolidElement = TryCast(model.Element, StaticSolidElement)
    Dim shell As Shell = If(solidElement Is Nothing, Nothing, solidElement.GetBrep())

    ' The shell must come back as a StaticSolidElement brep. Every edge must border exactly two
    ' faces, and Tools.IsSolid must accept it. Otherwise the method throws.
    If shell Is Nothing OrElse shell.Edges.Cast(Of Edge)().Any(Function(edge As Edge) edge.FacesCount <> 2) OrElse
       Not Tools.IsSolid(shell) Then
      Throw New InvalidOperationException($"Не удалось создать замкнутое тело «{name}».")
    End If

    Dim volume As Double
    Dim centerOfGravity As Vector3D
    Dim inertiaTensor As Vector3D
    Dim principalAxes As Vector3D
    ' Only the volume from Tools.MassProperties is used. It must pass IsFinite and be greater than
    ' zero, so a mesh that collapses to zero thickness is rejected even when it is closed.
    Tools.MassProperties(shell, volume, centerOfGravity, inertiaTensor, principalAxes)

    If Not IsFinite(volume) OrElse volume <= 0.0R Then _
      Throw New InvalidOperationException($"Не удалось создать тело «{name}» с положительным объёмом.")

    Return model
  End Function

  ''' <summary>
  ''' Splits the quad along the diagonal from first to third, keeping the corner order first,
  ''' second, third, fourth for both halves.
  ''' </summary>
  Private Shared Sub AddValidatedGridQuad(triangles As List(Of Vector3D()), first As Vector3D,
                                          second As Vector3D, third As Vector3D, fourth As Vector3D,
                                          center As Vector3D, origin As Vector3D)
    AddValidatedGridTriangle(triangles, first, second, third, center, origin)
    AddValidatedGridTriangle(triangles, third, fourth, first, center, origin)
  End Sub

  Private Shared Sub AddValidatedGridTriangle(triangles As List(Of Vector3D()), first As Vector3D,
                                              second As Vector3D, third As Vector3D, center As Vector3D,
                                              origin As Vector3D)
    ' Each vertex is stored relative to origin, in the same local frame as the position passed to
    ' CreateIndexedSolidModel.
    triangles.Add({first - origin, second - origin, third - origin})
  End Sub

  ''' <summary>
  ''' Sums dot(a, cross(b, c)) over all triangles. For a closed, consistently wound mesh this is six
  ''' times the signed volume. A negative sum means the faces point inward, so b and c are swapped
  ''' in every triangle. The arrays are changed in place, so the list itself needs no rewrite.
  ''' </summary>
  Private Shared Sub NormalizeValidatedGridWinding(triangles As List(Of Vector3D()))
    Dim areaSum As Double

    For Each triangle As Vector3D() In triangles
      areaSum += Vector3D.Dot(triangle(0), Vector3D.Cross(triangle(1), triangle(2)))
    Next triangle

    ' A sum of exactly zero counts as positive and leaves the winding unchanged.
    If areaSum >= 0.0R Then Return

    For Each triangle As Vector3D() In triangles
      Dim temporary As Vector3D = triangle(1)
      triangle(1) = triangle(2)
      triangle(2) = temporary
    Next triangle
  End Sub

  ''' <summary>
  ''' Uses the same diagonal split as AddValidatedGridQuad. Each half gets its own orientation test
  ''' against center.
  ''' </summary>
  Private Shared Sub AddQuad(shell As Shell, first As Vector3D, second As Vector3D,
                             third As Vector3D, fourth As Vector3D, center As Vector3D)
    AddOrientedTriangle(shell, first, second, third, center)
    AddOrientedTriangle(shell, third, fourth, first, center)
  End Sub

  Private Shared Sub AddOrientedTriangle(shell As Shell, first As Vector3D, second As Vector3D,
                                         third As Vector3D, center As Vector3D)
    ' The normal is the cross product of the two edges from first, and its length is twice the
    ' triangle's area.
    Dim firstEdge As Vector3D = second - first
    Dim secondEdge As Vector3D = third - first
    Dim normalX As Double = (firstEdge.Y * secondEdge.Z) - (firstEdge.Z * secondEdge.Y)
    Dim normalY As Double = (firstEdge.Z * secondEdge.X) - (firstEdge.X * secondEdge.Z)
    Dim normalZ As Double = (firstEdge.X * secondEdge.Y) - (firstEdge.Y * secondEdge.X)
    Dim normalLengthSquared As Double = (normalX * normalX) + (normalY * normalY) + (normalZ * normalZ)
    Dim absoluteTolerance As Double = GeometryTolerance * GeometryTolerance

    ' Compares the squared normal length with GeometryTolerance to the fourth power. A triangle is
    ' therefore skipped when twice its area is at most GeometryTolerance squared, such as when two
    ' corners coincide.
    If normalLengthSquared <= absoluteTolerance * absoluteTolerance Then Return

    ' Gives the vector from the cell centre to the triangle's own centroid. If a top face sits at
    ' z = 1 over a centre at z = 0.5, that vector has z = 0.5, and a downward normal (0,0,-1)
    ' gives −0.5. The face is then reversed to point up.
    Dim triangleCenter As Vector3D = New Vector3D((first.X + second.X + third.X) / 3.0R,
                                                  (first.Y + second.Y + third.Y) / 3.0R,
                                                  (first.Z + second.Z + third.Z) / 3.0R) - center
    Dim triangle As New List(Of Vector3D) From {first, second, third}

    If ((normalX * triangleCenter.X) + (normalY * triangleCenter.Y) + (normalZ * triangleCenter.Z)) < 0.0R Then _
      triangle.Reverse()

    Tools.AddFace(shell, triangle)
  End Sub

  ''' <summary>
  ''' Returns the mean of the eight corners of the cell's top and bottom quads. Row and column must
  ''' leave room for row + 1 and column + 1.
  ''' </summary>
  Private Shared Function CellCenter(topGrid As List(Of List(Of Vector3D)),
                                     bottomGrid As List(Of List(Of Vector3D)),
                                     row As Integer,
                                     column As Integer) As Vector3D
    Dim points As Vector3D() = {
      topGrid(row)(column),
      topGrid(row)(column + 1),
      topGrid(row + 1)(column),
      topGrid(row + 1)(column + 1),
      bottomGrid(row)(column),
      bottomGrid(row)(column + 1),
      bottomGrid(row + 1)(column),
      bottomGrid(row + 1)(column + 1)
    }
    Dim x As Double = 0.0R
    Dim y As Double = 0.0R
    Dim z As Double = 0.0R

    For Each point As Vector3D In points
      x += point.X
      y += point.Y
      z += point.Z
    Next point

    Return New Vector3D(x / points.Length, y / points.Length, z / points.Length)
  End Function

  ''' <summary>
  ''' Returns True as soon as any node has its top Z more than GeometryTolerance above the bottom Z
  ''' at the same index. Empty grids return False. Bottom rows must be at least as long as the
  ''' matching top rows.
  ''' </summary>
  Private Shared Function HasPositiveThickness(topGrid As List(Of List(Of Vector3D)),
                                               bottomGrid As List(Of List(Of Vector3D))) As Boolean
    For rowIndex As Integer = 0 To topGrid.Count - 1
      For columnIndex As Integer = 0 To topGrid(rowIndex).Count - 1
        If topGrid(rowIndex)(columnIndex).Z - bottomGrid(rowIndex)(columnIndex).Z > GeometryTolerance Then Return True
      Next columnIndex
    Next rowIndex

    Return False
  End Function

  ''' <summary>
  ''' Collects start and end points of the axisPillar structures. A missing key or a null list gives
  ''' an empty result. Entries that are null, that are not DwgLine, or whose length is at most
  ''' GeometryTolerance are skipped.
  ''' </summary>
  Private Shared Function GetSupportAxes(bridgeObjects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))) _
      As List(Of Vector3D())
    Dim axes As New List(Of Vector3D())()
    If bridgeObjects Is Nothing OrElse
       Not bridgeObjects.ContainsKey(StructureElement.typeObject.axisPillar) OrElse
       bridgeObjects(StructureElement.typeObject.axisPillar) Is Nothing Then Return axes

    For Each axisStructure As StructureElement In bridgeObjects(StructureElement.typeObject.axisPillar)
      Dim axisLine As DwgLine = If(axisStructure Is Nothing, Nothing, TryCast(axisStructure.DWGEntity, DwgLine))
      If axisLine Is Nothing OrElse axisLine.Length <= GeometryTolerance Then Continue For

      axes.Add({axisLine.StartPoint, axisLine.EndPoint})
    Next axisStructure

    Return axes
  End Function

End Class
