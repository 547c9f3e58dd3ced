Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities

''' <summary>
''' Beam geometry from a beam axis and its catalogue parameters. The axis runs between the
''' bearings at the beam bottom; the beam overhangs it by a at the start and b at the end. In
''' the beam frame (as BridgeSectionBuilder uses it) width runs along Z × axis and height along
''' axis × width: the body spans heights 0..height, with -widthTopPlateLeft..widthTopPlateRight
''' at the top and widthBottom centred at the bottom, and the monolith top plate spans heights
''' height..height + heightTopPlate over the top width.
''' </summary>
Public NotInheritable Class CalculationBeams

    Private Const Tolerance As Double = 0.000000001

    ''' <summary>Which section restoreElementsBeam returns.</summary>
    Public Enum rectoreBeam
        ''' <summary>The monolith top plate above the beam.</summary>
        siteMonolit = 0
        ''' <summary>The beam body.</summary>
        fullBeam = 1
    End Enum

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Fills startCorners and endCorners with the four section corners at the start and the end
    ''' of the full beam (the axis extended by a and b). The same index is the same corner at
    ''' both ends: 0 top on the -width side, 1 top on the +width side, 2 bottom on the +width
    ''' side, 3 bottom on the -width side. Returns False for a missing or zero-length axis, a
    ''' missing beam or non-finite sizes.
    ''' </summary>
    Public Shared Function restoreElementsBeam(axis As DwgLine, beam As BeamI,
                                               ByRef startCorners As List(Of Vector3D),
                                               ByRef endCorners As List(Of Vector3D),
                                               mode As rectoreBeam) As Boolean
        If axis Is Nothing OrElse beam Is Nothing Then Return False
        Dim sizes() As Double = {beam.a, beam.b, beam.height, beam.widthTopPlateLeft, beam.widthTopPlateRight,
                                 beam.widthBottom, beam.heightTopPlate}
        If sizes.Any(Function(value) Double.IsNaN(value) OrElse Double.IsInfinity(value)) Then Return False

        Dim startPoint As Vector3D = axis.StartPoint
        Dim endPoint As Vector3D = axis.EndPoint
        Dim direction As Vector3D = endPoint - startPoint
        Dim length As Double = direction.Length
        If length <= Tolerance Then Return False
        direction = direction / length
        startPoint = startPoint - direction * beam.a
        endPoint = endPoint + direction * beam.b

        Dim vertical As Vector3D = Vector3D.UnitZ
        If Math.Abs(Vector3D.Dot(vertical, direction)) > 0.999 Then vertical = Vector3D.UnitY
        ' width points to the right of the axis, so the left plate lies to the left (corner 0 and the
        ' 0-1 edge of a top contour face the previous, left row).
        Dim width As Vector3D = Vector3D.Normalize(Vector3D.Cross(direction, vertical))
        Dim up As Vector3D = Vector3D.Normalize(Vector3D.Cross(width, direction))

        ' (width offset, height) of each corner in the section.
        Dim section As Double(,)
        If mode = rectoreBeam.siteMonolit Then
            Dim top As Double = beam.height + beam.heightTopPlate
            section = {{-beam.widthTopPlateLeft, top}, {beam.widthTopPlateRight, top},
                       {beam.widthTopPlateRight, beam.height}, {-beam.widthTopPlateLeft, beam.height}}
        Else
            section = {{-beam.widthTopPlateLeft, beam.height}, {beam.widthTopPlateRight, beam.height},
                       {beam.widthBottom / 2.0, 0.0}, {-beam.widthBottom / 2.0, 0.0}}
        End If

        startCorners = New List(Of Vector3D)(4)
        endCorners = New List(Of Vector3D)(4)
        For index As Integer = 0 To 3
            Dim offset As Vector3D = width * section(index, 0) + up * section(index, 1)
            startCorners.Add(startPoint + offset)
            endCorners.Add(endPoint + offset)
        Next
        Return True
    End Function

    ''' <summary>
    ''' The beam axis record of the given span and row, or Nothing. Records whose parameters
    ''' cannot be read are skipped.
    ''' </summary>
    Public Shared Function getAxisBeam(objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
                                       numberProlet As Integer, numberRow As Integer) As StructureElement
        Dim axes As List(Of StructureElement) = Nothing
        If objects Is Nothing OrElse Not objects.TryGetValue(StructureElement.typeObject.axisBeam, axes) OrElse axes Is Nothing Then Return Nothing
        For Each element In axes
            If element Is Nothing Then Continue For
            Dim beam As BeamI
            Try
                beam = element.getBeamI()
            Catch ex As Exception
                Continue For
            End Try
            If beam IsNot Nothing AndAlso beam.numberProlet = numberProlet AndAlso beam.numberRow = numberRow Then Return element
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Puts both ends of the beam axis at the elevation the project surface gives them: the beam
    ''' top (height plus top plate above the axis) lies offset below the surface. Example: surface
    ''' 100, offset 0.1, height 1.2 and plate 0.2 give 98.5. Returns False, leaving the line as it
    ''' is, when the surface has no elevation at either end.
    ''' </summary>
    Public Shared Function correctElevation(line As DwgLine, beam As BeamI, surface As Topomatic.Sfc.Surface, offset As Double) As Boolean
        If line Is Nothing OrElse beam Is Nothing OrElse surface Is Nothing Then Return False
        Dim startElevation As Double
        Dim endElevation As Double
        If Not FuncSurface.getElevationToSurface(surface, line.StartPoint.Pos, startElevation) OrElse
           Not FuncSurface.getElevationToSurface(surface, line.EndPoint.Pos, endElevation) Then Return False
        Dim depth As Double = offset + beam.height + beam.heightTopPlate
        line.StartPoint = New Vector3D(line.StartPoint.Pos, startElevation - depth)
        line.EndPoint = New Vector3D(line.EndPoint.Pos, endElevation - depth)
        Return True
    End Function

    ''' <summary>
    ''' Gap between the end of the first beam and the start of the second beam of one row at a
    ''' support, the smallest over the four section corners. Each beam's axis is read from its
    ''' _elementBridgePoint. With a support axis the gap is the sum of both ends' distances to
    ''' the support's vertical plane; without one it is the distance from each end corner of the
    ''' first beam to the matching start corner of the second, taken along the first beam. Returns
    ''' NaN when either beam cannot be restored.
    ''' </summary>
    Public Shared Function getClearenceBeams(first As BeamI, second As BeamI, Optional supportAxis As DwgLine = Nothing) As Double
        Dim firstStart As List(Of Vector3D) = Nothing, firstEnd As List(Of Vector3D) = Nothing
        Dim secondStart As List(Of Vector3D) = Nothing, secondEnd As List(Of Vector3D) = Nothing
        If Not RestoreFromPoints(first, firstStart, firstEnd) OrElse Not RestoreFromPoints(second, secondStart, secondEnd) Then Return Double.NaN

        Dim clearance As Double = Double.MaxValue
        Dim useSupport As Boolean = supportAxis IsNot Nothing AndAlso (supportAxis.EndPoint.Pos - supportAxis.StartPoint.Pos).Length > Tolerance
        Dim along As Vector3D = firstEnd(0) - firstStart(0)
        along = New Vector3D(along.X, along.Y, 0.0)
        If Not useSupport AndAlso along.Length <= Tolerance Then Return Double.NaN
        If Not useSupport Then along.Normalize()
        For index As Integer = 0 To 3
            Dim value As Double
            If useSupport Then
                ' Each segment starts at the facing end and runs into its own beam.
                value = MathFunction.SignedDistanceFromSegmentStartToVerticalPlane(
                            supportAxis.StartPoint.Pos, supportAxis.EndPoint.Pos, firstEnd(index), firstStart(index)) +
                        MathFunction.SignedDistanceFromSegmentStartToVerticalPlane(
                            supportAxis.StartPoint.Pos, supportAxis.EndPoint.Pos, secondStart(index), secondEnd(index))
            Else
                value = Vector3D.Dot(secondStart(index) - firstEnd(index), along)
            End If
            If Double.IsNaN(value) Then Return Double.NaN
            If value < clearance Then clearance = value
        Next
        Return clearance
    End Function

    Private Shared Function RestoreFromPoints(beam As BeamI, ByRef startCorners As List(Of Vector3D), ByRef endCorners As List(Of Vector3D)) As Boolean
        If beam Is Nothing OrElse beam._elementBridgePoint Is Nothing Then Return False
        Using axis As New DwgLine() With {.StartPoint = beam._elementBridgePoint.StartAxisPoint, .EndPoint = beam._elementBridgePoint.EndAxisPoint}
            Return restoreElementsBeam(axis, beam, startCorners, endCorners, rectoreBeam.fullBeam) AndAlso
                   startCorners.Count = 4 AndAlso endCorners.Count = 4
        End Using
    End Function

End Class
