''' <summary>Creates exact supplemental section solids.</summary>
Friend NotInheritable Class BridgeSectionSupplementalGeometry
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds flat slabs over the start and end stretches of the length, as a list of triangles of
    ''' nine doubles each, twelve triangles per slab. X runs along the length, Y across, Z up.
    ''' </summary>
    Friend Shared Function BuildMissingTopPlateTriangles(length As Double,
                                                              startLength As Double,
                                                              endLength As Double,
                                                              leftWidth As Double,
                                                              rightWidth As Double,
                                                              height As Double,
                                                              plateThickness As Double) As IEnumerable(Of Double())
        ' Height is only checked for finiteness, so zero or negative heights pass. Zero start and
        ' end lengths are allowed and simply produce no slab there.
        If {length, startLength, endLength, leftWidth, rightWidth, height, plateThickness}.Any(
            Function(value) Double.IsNaN(value) OrElse Double.IsInfinity(value)) OrElse
           length <= 0.0# OrElse
           startLength < 0.0# OrElse endLength < 0.0# OrElse
           leftWidth <= 0.0# OrElse rightWidth <= 0.0# OrElse
           plateThickness <= 0.0# Then
            Throw New ArgumentException("Размеры дополнительной верхней плиты должны быть конечными и допустимыми.")
        End If

        ' Clamping keeps each band inside [0, length] when a requested stretch is longer than the
        ' whole length.
        startLength = System.Math.Min(startLength, length)
        endLength = System.Math.Min(endLength, length)

        Dim bands As New List(Of Double())()
        If startLength > 0.0# Then bands.Add(New Double() {0.0#, startLength})
        If endLength > 0.0# Then
            Dim startX As Double = length - endLength
            ' Bands that touch or overlap merge into one slab over the whole length. For example,
            ' length 10, start 4 and end 7 give startX 3 ≤ 4, so one band [0,10]. Start 3 and end
            ' 2 give bands [0,3] and [8,10]. Both zero give an empty result.
            If bands.Count > 0 AndAlso startX <= bands(0)(1) Then
                bands(0)(1) = length
            Else
                bands.Add(New Double() {startX, length})
            End If
        End If

        Dim result As New List(Of Double())()
        For Each band As Double() In bands
            ' Y spans from -leftWidth to rightWidth, and Z spans the plate thickness down from
            ' height.
            AddPrism(result, band(0), band(1), -leftWidth, rightWidth,
                     height - plateThickness, height)
        Next
        Return result
    End Function

    Private Shared Sub AddPrism(result As IList(Of Double()),
                                minX As Double, maxX As Double,
                                minY As Double, maxY As Double,
                                minZ As Double, maxZ As Double)
        ' Indices 0-3 are the bottom corners and 4-7 the top corners, each going counterclockwise
        ' from the (minX, minY) corner when seen from above.
        Dim vertices As Double()() = {
            New Double() {minX, minY, minZ}, New Double() {maxX, minY, minZ},
            New Double() {maxX, maxY, minZ}, New Double() {minX, maxY, minZ},
            New Double() {minX, minY, maxZ}, New Double() {maxX, minY, maxZ},
            New Double() {maxX, maxY, maxZ}, New Double() {minX, maxY, maxZ}
        }
        ' Each face winds counterclockwise seen from outside, so right-hand normals point outward.
        ' For example, bottom (0,2,1) gives -Z, top (4,5,6) gives +Z, and (0,1,5) gives -Y.
        Dim faces As Integer()() = {
            New Integer() {0, 2, 1}, New Integer() {0, 3, 2},
            New Integer() {4, 5, 6}, New Integer() {4, 6, 7},
            New Integer() {0, 1, 5}, New Integer() {0, 5, 4},
            New Integer() {1, 2, 6}, New Integer() {1, 6, 5},
            New Integer() {2, 3, 7}, New Integer() {2, 7, 6},
            New Integer() {3, 0, 4}, New Integer() {3, 4, 7}
        }
        For Each face As Integer() In faces
            ' Each triangle is flattened to x1, y1, z1, x2, y2, z2, x3, y3, z3, copying values so
            ' triangles share no arrays.
            result.Add(New Double() {
                vertices(face(0))(0), vertices(face(0))(1), vertices(face(0))(2),
                vertices(face(1))(0), vertices(face(1))(1), vertices(face(1))(2),
                vertices(face(2))(0), vertices(face(2))(1), vertices(face(2))(2)
            })
        Next
    End Sub
End Class
