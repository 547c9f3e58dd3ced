' Builds and queries the meshes of a standard cone. It finds profile columns, cuts internal
' breaklines, masks inactive cells, derives per-node offset directions from analytic patch
' normals, builds the flat core top and ground grids, picks section rows and evaluates baseline
' points with their derivatives. The boundary rows, columnsByRow and the design grid are indexed
' in parallel by row, and results are appended to the shared BridgeConeDesignGeometryResult lists.
' Every numeric step passes through the finite-range guards at the end of the file, which throw
' instead of returning sentinels. Ground comes from a constant or a terrain sampler, and any core
' point below the ground throws.
Imports System.IO

Partial Public NotInheritable Class BridgeConeDesignGeometry

    ''' <summary>
    ''' Scans column by column, and within each column row by row, returning the first column index
    ''' where any row holds the given tier and exactly equal depth. It returns -1 for no rows or no
    ''' match. Every row is assumed to have at least as many columns as row 0, or row(columnIndex)
    ''' throws.
    ''' </summary>
    Private Shared Function StandardFindProfileColumn(ByVal columnsByRow As List(Of List(Of StandardProfileColumn)), ByVal tierIndex As Integer, ByVal depth As Double) As Integer
        If columnsByRow.Count = 0 Then Return -1
        For columnIndex = 0 To columnsByRow(0).Count - 1
            For Each row In columnsByRow
                Dim column = row(columnIndex)
                If column.TierIndex = tierIndex AndAlso column.Depth = depth Then Return columnIndex
            Next
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Collects grid(row)(columnIndex) for consecutive rows that reach the column and emits each
    ''' run as one breakline. For example, a reach pattern True, True, False, True gives one
    ''' two-point line, and the lone last point is dropped. The bound uses Count - 1 because
    ''' reaching tests column columnIndex + 1.
    ''' </summary>
    Private Shared Sub StandardAddInternalBreakline(ByVal target As List(Of List(Of BridgeConeDesignPoint)), ByVal grid As List(Of List(Of BridgeConeDesignPoint)), ByVal columnsByRow As List(Of List(Of StandardProfileColumn)), ByVal columnIndex As Integer)
        If columnIndex < 0 OrElse columnIndex >= grid(0).Count - 1 Then Return
        Dim points As New List(Of BridgeConeDesignPoint)
        For rowIndex = 0 To grid.Count - 1
            If StandardRowReachesInternalColumn(columnsByRow(rowIndex), columnIndex) Then
                points.Add(grid(rowIndex)(columnIndex))
            Else
                StandardAddRenderableBreakline(target, points)
                ' A fresh list is needed instead of Clear, because the previous list may already
                ' be stored in target by reference.
                points = New List(Of BridgeConeDesignPoint)
            End If
        Next
        ' Flushes the final run, which no failing row closes.
        StandardAddRenderableBreakline(target, points)
    End Sub

    ''' <summary>
    ''' Lines of fewer than two points are dropped, so empty and single-point runs vanish silently.
    ''' </summary>
    Private Shared Sub StandardAddRenderableBreakline(ByVal target As List(Of List(Of BridgeConeDesignPoint)), ByVal line As List(Of BridgeConeDesignPoint))
        If line.Count >= 2 Then target.Add(line)
    End Sub

    ''' <summary>
    ''' A column counts as internal exactly when the same run rule used for emitting breaklines
    ''' would produce at least one line.
    ''' </summary>
    Private Shared Function StandardIsInternalProfileColumn(ByVal columnsByRow As List(Of List(Of StandardProfileColumn)), ByVal columnIndex As Integer) As Boolean
        Return StandardInternalBreaklineFragmentCount(columnsByRow, columnIndex) > 0
    End Function

    ''' <summary>
    ''' Counts runs of two or more consecutive reaching rows using the same rule as
    ''' StandardAddInternalBreakline. For example, the pattern True, True, False, True, True, True
    ''' gives 2, and a trailing run is counted after the loop.
    ''' </summary>
    Private Shared Function StandardInternalBreaklineFragmentCount(ByVal columnsByRow As List(Of List(Of StandardProfileColumn)), ByVal columnIndex As Integer) As Integer
        If columnsByRow.Count = 0 OrElse columnIndex < 0 OrElse columnIndex >= columnsByRow(0).Count - 1 Then Return 0
        Dim fragments As Integer = 0
        Dim currentLength As Integer = 0
        For Each row In columnsByRow
            If StandardRowReachesInternalColumn(row, columnIndex) Then
                currentLength += 1
            Else
                If currentLength >= 2 Then fragments += 1
                currentLength = 0
            End If
        Next
        If currentLength >= 2 Then fragments += 1
        Return fragments
    End Function

    ''' <summary>
    ''' A row reaches column i when the segment from i to i+1 exists and its end column is not
    ''' clamped. The last column can therefore never be internal.
    ''' </summary>
    Private Shared Function StandardRowReachesInternalColumn(ByVal columns As List(Of StandardProfileColumn), ByVal columnIndex As Integer) As Boolean
        Return columnIndex >= 0 AndAlso columnIndex < columns.Count - 1 AndAlso Not columns(columnIndex + 1).IsClamped
    End Function

    ''' <summary>
    ''' Produces one flag per cell between rows r and r+1 and columns c and c+1, giving (rows - 1)
    ''' lists of (columns in row r - 1) flags. Row r+1 must have at least as many columns as row r.
    ''' A cell is inactive when its far column is clamped on both rows, or when it is a degenerate
    ''' horizontal wedge on zero-angle extension rows whose two edges have collapsed to single
    ''' points.
    ''' </summary>
    Private Shared Function StandardBuildInactiveCellMask(ByVal columnsByRow As List(Of List(Of StandardProfileColumn)), ByVal rows As List(Of StandardBoundaryRow), ByVal designGrid As List(Of List(Of BridgeConeDesignPoint))) As List(Of List(Of Boolean))
        Dim result As New List(Of List(Of Boolean))(columnsByRow.Count - 1)
        For rowIndex = 0 To columnsByRow.Count - 2
            Dim rowMask As New List(Of Boolean)(columnsByRow(rowIndex).Count - 1)
            For columnIndex = 0 To columnsByRow(rowIndex).Count - 2
                Dim bothClamped = columnsByRow(rowIndex)(columnIndex + 1).IsClamped AndAlso columnsByRow(rowIndex + 1)(columnIndex + 1).IsClamped
                ' The wedge case needs both edges collapsed. If either row still has distinct
                ' points at c and c+1, the cell has area and stays active.
                Dim collapsedWedge = (StandardIsExtensionRow(rows(rowIndex)) OrElse StandardIsExtensionRow(rows(rowIndex + 1))) AndAlso
                                     rows(rowIndex).Theta = 0.0R AndAlso rows(rowIndex + 1).Theta = 0.0R AndAlso
                                     columnsByRow(rowIndex)(columnIndex + 1).IncomingPatch = StandardIncomingPatchKind.HorizontalWedge AndAlso
                                     columnsByRow(rowIndex + 1)(columnIndex + 1).IncomingPatch = StandardIncomingPatchKind.HorizontalWedge AndAlso
                                     StandardSamePoint(designGrid(rowIndex)(columnIndex), designGrid(rowIndex)(columnIndex + 1)) AndAlso
                                     StandardSamePoint(designGrid(rowIndex + 1)(columnIndex), designGrid(rowIndex + 1)(columnIndex + 1))
                rowMask.Add(bothClamped OrElse collapsedWedge)
            Next
            result.Add(rowMask)
        Next
        Return result
    End Function

    ''' <summary>
    ''' The comparison is exact with no tolerance, so collapsed points must carry equal doubles.
    ''' </summary>
    Private Shared Function StandardSamePoint(ByVal first As BridgeConeDesignPoint, ByVal second As BridgeConeDesignPoint) As Boolean
        Return first.X = second.X AndAlso first.Y = second.Y AndAlso first.Z = second.Z
    End Function

    ''' <summary>
    ''' Builds one direction per node, parallel to columnsByRow. The patch before a node is
    ''' described by that node's own column and the patch after it by the next column. The first
    ''' node has only an outgoing patch and the last only an incoming one, and
    ''' StandardMiterDirection merges the pair.
    ''' </summary>
    Private Shared Function StandardBuildProtectionDirections(ByVal rows As List(Of StandardBoundaryRow), ByVal columnsByRow As List(Of List(Of StandardProfileColumn)), ByVal calculation As BridgeConeStandardCalculationResult) As List(Of List(Of BridgeConeDesignPoint))
        Dim result As New List(Of List(Of BridgeConeDesignPoint))(rows.Count)
        For rowIndex = 0 To rows.Count - 1
            Dim columns = columnsByRow(rowIndex)
            Dim row As New List(Of BridgeConeDesignPoint)(columns.Count)
            For columnIndex = 0 To columns.Count - 1
                Dim incoming As BridgeConeDesignPoint? = Nothing
                Dim outgoing As BridgeConeDesignPoint? = Nothing
                If columnIndex > 0 Then incoming = StandardPatchNormal(rows(rowIndex), columns(columnIndex), calculation)
                If columnIndex < columns.Count - 1 Then outgoing = StandardPatchNormal(rows(rowIndex), columns(columnIndex + 1), calculation)
                row.Add(StandardMiterDirection(incoming, outgoing))
            Next
            result.Add(row)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns a unit normal of the patch ending at incomingColumn. A horizontal wedge gives
    ''' straight up. A slope patch needs a valid tier, or the call throws. For arc rows the vector
    ''' (-S·sinθ, ±F·cosθ, F·S) is the cross product of the depth and θ tangents of StandardPoint's
    ''' surface divided by depth, so it does not depend on depth and always has positive Z.
    ''' </summary>
    Private Shared Function StandardPatchNormal(ByVal row As StandardBoundaryRow, ByVal incomingColumn As StandardProfileColumn, ByVal calculation As BridgeConeStandardCalculationResult) As BridgeConeDesignPoint
        If incomingColumn.IncomingPatch = StandardIncomingPatchKind.HorizontalWedge Then Return New BridgeConeDesignPoint(0.0R, 0.0R, 1.0R)
        If incomingColumn.IncomingPatch <> StandardIncomingPatchKind.Slope OrElse
           incomingColumn.IncomingTierIndex < 0 OrElse incomingColumn.IncomingTierIndex >= calculation.Tiers.Count Then
            Throw New InvalidOperationException("Не задан аналитический тип участка слоя типового конуса.")
        End If
        Dim tier = calculation.Tiers(incomingColumn.IncomingTierIndex)
        ' On a front row with FrontSlope 1, (-1, 0, 1) normalizes to about (-0.7071, 0, 0.7071).
        If row.Kind = StandardBoundaryKind.Front Then Return StandardNormalizeDirection(-1.0R, 0.0R, tier.FrontSlope)
        Dim sinTheta = Math.Sin(row.Theta)
        Dim cosTheta = Math.Cos(row.Theta)
        ' The sign matches StandardPoint, where left rows lie toward negative Y.
        Dim sideDirection = If(row.Kind = StandardBoundaryKind.LeftArc OrElse row.Kind = StandardBoundaryKind.LeftExtension, -1.0R, 1.0R)
        ' When sinθ is zero, the general vector reduces to (0, ±F, F·S). That is the same
        ' direction divided by FrontSlope, returned directly.
        If Math.Abs(sinTheta) <= StandardTiny Then Return StandardNormalizeDirection(0.0R, sideDirection, tier.SideSlope)
        Return StandardNormalizeDirection(
            -StandardProduct(tier.SideSlope, sinTheta, "Компонента нормали типового конуса"),
            sideDirection * StandardProduct(tier.FrontSlope, cosTheta, "Компонента нормали типового конуса"),
            StandardProduct(tier.FrontSlope, tier.SideSlope, "Компонента нормали типового конуса"))
    End Function

    ''' <summary>
    ''' For unit normals a and b, (a+b)/(1+a·b) has a projection of exactly 1 onto each normal.
    ''' Moving a node by t along it therefore keeps both adjacent faces offset by t. For example,
    ''' a=(0,0,1) and b=(-0.7071,0,0.7071) give about (-0.4142, 0, 1.0), whose dot product with each
    ''' is 1. A missing side returns the other normal, and both missing throws.
    ''' </summary>
    Private Shared Function StandardMiterDirection(ByVal incoming As BridgeConeDesignPoint?, ByVal outgoing As BridgeConeDesignPoint?) As BridgeConeDesignPoint
        If Not incoming.HasValue Then
            If Not outgoing.HasValue Then Throw New InvalidOperationException("Узел слоя типового конуса не имеет смежного участка.")
            Return outgoing.Value
        ElseIf Not outgoing.HasValue Then
            Return incoming.Value
        End If

        Dim first = incoming.Value
        Dim second = outgoing.Value
        Dim cosine = first.X * second.X + first.Y * second.Y + first.Z * second.Z
        If Not StandardIsFinite(cosine) Then Throw New InvalidOperationException("Скалярное произведение нормалей типового конуса недопустимо.")
        ' For nearly parallel normals the first is already a valid answer and skips a division by
        ' a value near 2.
        If cosine >= 0.999999999999R Then Return first
        Dim denominator = 1.0R + cosine
        ' Opposite normals make 1 + cosine near zero and the miter unbounded, so the call throws.
        If Not StandardIsFinite(denominator) OrElse denominator <= StandardTiny Then Throw New InvalidOperationException("Смежные нормали слоя типового конуса направлены противоположно.")
        Dim x = (first.X + second.X) / denominator
        Dim y = (first.Y + second.Y) / denominator
        Dim z = (first.Z + second.Z) / denominator
        If Not StandardIsFinite(x) OrElse Not StandardIsFinite(y) OrElse Not StandardIsFinite(z) Then
            Throw New InvalidOperationException("Митра слоя типового конуса выходит за числовой диапазон.")
        End If
        Return New BridgeConeDesignPoint(x, y, z)
    End Function

    ''' <summary>
    ''' Dividing by the largest magnitude before squaring keeps the squares from overflowing or
    ''' underflowing. For example, (3, 0, 4) has scale 4 and length 4·√(0.5625+1) = 5, giving (0.6,
    ''' 0, 0.8). An all-zero vector throws.
    ''' </summary>
    Private Shared Function StandardNormalizeDirection(ByVal x As Double, ByVal y As Double, ByVal z As Double) As BridgeConeDesignPoint
        Dim scale = Math.Max(Math.Abs(x), Math.Max(Math.Abs(y), Math.Abs(z)))
        If Not StandardIsFinite(scale) OrElse scale <= 0.0R Then Throw New InvalidOperationException("Аналитическая нормаль типового конуса вырождена.")
        Dim length = scale * Math.Sqrt((x / scale) ^ 2 + (y / scale) ^ 2 + (z / scale) ^ 2)
        If Not StandardIsFinite(length) OrElse length <= 0.0R Then Throw New InvalidOperationException("Длина аналитической нормали типового конуса недопустима.")
        Return New BridgeConeDesignPoint(x / length, y / length, z / length)
    End Function

    ''' <summary>
    ''' Without a side extension, each crest point starts a row of radialSegmentCount+1 points at
    ''' constant Y and top elevation, running in equal steps from the crest X to approachX. A zero
    ''' segment count makes the fraction 0/0, which fails the coordinate check. Rows are appended to
    ''' both core grids in lockstep.
    ''' </summary>
    Private Shared Sub StandardBuildCoreGrids(ByVal result As BridgeConeDesignGeometryResult, ByVal parameters As BridgeConeEndDesignParameters, ByVal reference As BridgeConeStandardReference, ByVal radialSegmentCount As Integer, ByVal terrain As BridgeConeTerrainSampler, ByVal rows As List(Of StandardBoundaryRow))
        If parameters.StandardSideExtension IsNot Nothing Then
            StandardBuildSideExtensionCoreGrids(result, parameters, reference, radialSegmentCount, terrain, rows)
            Return
        End If
        Dim temporaryTransition = parameters.StandardRoadTransition IsNot Nothing AndAlso parameters.StandardRoadTransition.Enabled
        ' With the temporary road transition the core stops at the axis. Otherwise it runs
        ' ApproachLength past it.
        Dim approachX = If(temporaryTransition, reference.AxisX, reference.AxisX + parameters.ApproachLength)
        StandardRequireSafeCoordinate(approachX, "Край ядра со стороны подхода")
        For Each cornerDesign In result.Crest
            Dim designRow As New List(Of BridgeConeDesignPoint)(radialSegmentCount + 1)
            Dim groundRow As New List(Of BridgeConeDesignPoint)(radialSegmentCount + 1)
            For segmentIndex = 0 To radialSegmentCount
                Dim fraction = CDbl(segmentIndex) / CDbl(radialSegmentCount)
                Dim cornerX = cornerDesign.X + (approachX - cornerDesign.X) * fraction
                ' Snaps the last node exactly onto AxisX, which the interpolation might miss by
                ' rounding.
                If temporaryTransition AndAlso segmentIndex = radialSegmentCount Then cornerX = reference.AxisX
                StandardRequireSafeCoordinate(cornerX, "Координа X ядра типового конуса")
                Dim designCorner As New BridgeConeDesignPoint(cornerX, cornerDesign.Y, reference.TopElevation)
                Dim groundElevation = StandardGround(parameters, terrain, designCorner.X, designCorner.Y)
                ' Ground equal to the top is allowed, and only ground strictly above it is
                ' rejected.
                If groundElevation > designCorner.Z Then Throw New InvalidOperationException("Основание пересекает ядро типового конуса.")
                designRow.Add(designCorner)
                groundRow.Add(New BridgeConeDesignPoint(designCorner.X, designCorner.Y, groundElevation))
            Next
            result.CoreDesignGrid.Add(designRow)
            result.CoreGroundGrid.Add(groundRow)
        Next
    End Sub

    ''' <summary>
    ''' Core rows run from the first LeftArc row to the last RightArc row and skip extension rows,
    ''' so this grid can have fewer rows than rows. Each row first runs from its crest point, with
    ''' its own Z, to the axis at top elevation. When active, it continues from the axis to AxisX +
    ''' extent. Segment 0 of the second part is skipped, so the axis point is not duplicated and
    ''' each row has 2n+1 points.
    ''' </summary>
    Private Shared Sub StandardBuildSideExtensionCoreGrids(ByVal result As BridgeConeDesignGeometryResult, ByVal parameters As BridgeConeEndDesignParameters, ByVal reference As BridgeConeStandardReference, ByVal radialSegmentCount As Integer, ByVal terrain As BridgeConeTerrainSampler, ByVal rows As List(Of StandardBoundaryRow))
        Dim sideParameters = parameters.StandardSideExtension
        Dim leftRow = rows.FindIndex(Function(row) row.Kind = StandardBoundaryKind.LeftArc)
        Dim rightRow = rows.FindLastIndex(Function(row) row.Kind = StandardBoundaryKind.RightArc)
        If leftRow < 0 OrElse rightRow <= leftRow Then Throw New InvalidOperationException("Недостаточно угловых строк для построения ядра типового конуса.")
        Dim leftY = result.Crest(leftRow).Y
        Dim width = result.Crest(rightRow).Y - leftY
        If Not StandardIsFinite(width) OrElse width <= StandardTiny Then Throw New InvalidOperationException("Поперечная ширина ядра типового конуса вырождена.")
        ' The second part is built only when at least one extent is positive, which sets every row
        ' to the same column count.
        Dim active = sideParameters.LeftExtent > 0.0R OrElse sideParameters.RightExtent > 0.0R
        Dim colCount = radialSegmentCount + 1
        If active Then colCount = 2 * radialSegmentCount + 1
        For rowIndex = leftRow To rightRow
            If StandardIsExtensionRow(rows(rowIndex)) Then Continue For
            Dim cornerDesign = result.Crest(rowIndex)
            ' t is the row's crosswise position between the two corner rows. For example,
            ' LeftExtent 2, RightExtent 6 and t 0.25 give an extent of 3.
            Dim t = (cornerDesign.Y - leftY) / width
            If Not StandardIsFinite(t) Then Throw New InvalidOperationException("Положение строки ядра типового конуса недопустимо.")
            Dim extent = sideParameters.LeftExtent + (sideParameters.RightExtent - sideParameters.LeftExtent) * t
            Dim approachX = reference.AxisX + extent
            StandardRequireSafeCoordinate(approachX, "Край ядра со стороны подхода")
            Dim designRow As New List(Of BridgeConeDesignPoint)(colCount)
            Dim groundRow As New List(Of BridgeConeDesignPoint)(colCount)
            For segmentIndex = 0 To radialSegmentCount
                Dim fraction = CDbl(segmentIndex) / CDbl(radialSegmentCount)
                Dim point As BridgeConeDesignPoint
                If segmentIndex = 0 Then
                    point = cornerDesign
                ElseIf segmentIndex = radialSegmentCount Then
                    ' Snaps the last first-part node exactly onto the axis at top elevation, which
                    ' the next part starts from.
                    point = New BridgeConeDesignPoint(reference.AxisX, cornerDesign.Y, reference.TopElevation)
                Else
                    point = New BridgeConeDesignPoint(cornerDesign.X + (reference.AxisX - cornerDesign.X) * fraction,
                        cornerDesign.Y, cornerDesign.Z + (reference.TopElevation - cornerDesign.Z) * fraction)
                End If
                StandardAddCorePoint(designRow, groundRow, point, parameters, terrain)
            Next
            If active Then
                For segmentIndex = 1 To radialSegmentCount
                    Dim fraction = CDbl(segmentIndex) / CDbl(radialSegmentCount)
                    ' The last node is set to approachX directly, so rounding in extent·fraction
                    ' cannot shift the core edge.
                    Dim x = If(segmentIndex = radialSegmentCount, approachX, reference.AxisX + extent * fraction)
                    Dim point As New BridgeConeDesignPoint(x, cornerDesign.Y, reference.TopElevation)
                    StandardAddCorePoint(designRow, groundRow, point, parameters, terrain)
                Next
            End If
            result.CoreDesignGrid.Add(designRow)
            result.CoreGroundGrid.Add(groundRow)
        Next
    End Sub

    ''' <summary>
    ''' Validates the point, samples ground, rejects ground above the point, and appends to both
    ''' rows together so that top and ground indices stay matched.
    ''' </summary>
    Private Shared Sub StandardAddCorePoint(ByVal topRow As List(Of BridgeConeDesignPoint), ByVal groundRow As List(Of BridgeConeDesignPoint), ByVal point As BridgeConeDesignPoint, ByVal parameters As BridgeConeEndDesignParameters, ByVal terrain As BridgeConeTerrainSampler)
        StandardRequireSafeCoordinate(point.X, "Координа X ядра типового конуса")
        StandardRequireSafeCoordinate(point.Y, "Координа Y ядра типового конуса")
        StandardRequireSafeCoordinate(point.Z, "Координа Z ядра типового конуса")
        Dim groundElevation = StandardGround(parameters, terrain, point.X, point.Y)
        If groundElevation > point.Z Then Throw New InvalidOperationException("Основание пересекает ядро типового конуса.")
        topRow.Add(point)
        groundRow.Add(New BridgeConeDesignPoint(point.X, point.Y, groundElevation))
    End Sub

    ''' <summary>
    ''' Picks the arc rows nearest θ = π/4 on each side and the front row nearest offset 0 as the
    ''' three section rows.
    ''' </summary>
    Private Shared Sub StandardSetSectionIndices(ByVal result As BridgeConeDesignGeometryResult, ByVal rows As List(Of StandardBoundaryRow))
        result.SectionRowIndices(BridgeConeDesignSectionRole.Left) = StandardClosestRow(rows, StandardBoundaryKind.LeftArc, Math.PI / 4.0R, 0.0R)
        result.SectionRowIndices(BridgeConeDesignSectionRole.Front) = StandardClosestRow(rows, StandardBoundaryKind.Front, Math.PI / 2.0R, 0.0R)
        result.SectionRowIndices(BridgeConeDesignSectionRole.Right) = StandardClosestRow(rows, StandardBoundaryKind.RightArc, Math.PI / 4.0R, 0.0R)
    End Sub

    ''' <summary>
    ''' Measures front rows by their offset and arc rows by their angle. The strict less-than keeps
    ''' the earlier row on ties. With no front rows, the front section falls back to the left arc
    ''' row at θ = π/2, and if that also fails the call throws.
    ''' </summary>
    Private Shared Function StandardClosestRow(ByVal rows As List(Of StandardBoundaryRow), ByVal kind As StandardBoundaryKind, ByVal theta As Double, ByVal frontOffset As Double) As Integer
        Dim bestRow = -1
        Dim bestDistance = Double.PositiveInfinity
        For rowIndex = 0 To rows.Count - 1
            If rows(rowIndex).Kind <> kind Then Continue For
            Dim distance = If(kind = StandardBoundaryKind.Front,
                Math.Abs(rows(rowIndex).FrontOffset - frontOffset),
                Math.Abs(rows(rowIndex).Theta - theta))
            If distance < bestDistance Then
                bestRow = rowIndex
                bestDistance = distance
            End If
        Next
        If bestRow < 0 AndAlso kind = StandardBoundaryKind.Front Then
            bestRow = rows.FindIndex(Function(row) row.Kind = StandardBoundaryKind.LeftArc AndAlso Math.Abs(row.Theta - Math.PI / 2.0R) <= StandardTiny)
        End If
        If bestRow < 0 Then Throw New InvalidOperationException("Не удалось выбрать сечение типового конуса.")
        Return bestRow
    End Function


    ''' <summary>
    ''' Places a cone point on a tier surface. Front rows move back from the axis by F·depth, with Y
    ''' taken from the row offset. Arc rows use x = AxisX − F·d·sinθ and y = CenterY ±
    ''' (AbutmentWidth/2 + S·d·cosθ). For example, θ = π/2 gives x = AxisX − F·d and y = CenterY ±
    ''' width/2, which meets the front line. Extension rows are shifted in X by their station.
    ''' </summary>
    Private Shared Function StandardPoint(ByVal reference As BridgeConeStandardReference, ByVal spec As BridgeConeStandardParameters, ByVal calculation As BridgeConeStandardCalculationResult, ByVal row As StandardBoundaryRow, ByVal tierIndex As Integer, ByVal depth As Double) As BridgeConeDesignPoint
        Dim tier = calculation.Tiers(tierIndex)
        Dim x As Double
        Dim y As Double
        If row.Kind = StandardBoundaryKind.Front Then
            x = reference.AxisX - StandardProduct(tier.FrontSlope, depth, "Фронтальный вынос типового конуса")
            y = reference.CenterY + row.FrontOffset
        Else
            Dim sine = Math.Sin(row.Theta)
            Dim cosine = Math.Cos(row.Theta)
            x = reference.AxisX - StandardProduct(StandardProduct(tier.FrontSlope, depth, "Фронтальный радиус типовго конуса"), sine, "Координа X типового конуса")
            Dim sideOffset = StandardProduct(StandardProduct(tier.SideSlope, depth, "Боковой радиус типового конуса"), cosine, "Боковой вынос типового конуса")
            Dim direction = If(row.Kind = StandardBoundaryKind.LeftArc OrElse row.Kind = StandardBoundaryKind.LeftExtension, -1.0R, 1.0R)
            y = reference.CenterY + direction * (spec.AbutmentWidth / 2.0R + sideOffset)
        End If
        If StandardIsExtensionRow(row) Then x += row.Station
        ' Depth is measured down from the top plus the tier's virtual apex elevation, so depth 0
        ' lies at that apex level.
        Dim z = reference.TopElevation + tier.VirtualApexElevation - depth
        StandardRequireSafeCoordinate(x, "Координа X типового конуса")
        StandardRequireSafeCoordinate(y, "Координа Y типового конуса")
        StandardRequireSafeCoordinate(z, "Координа Z типового конуса")
        Return New BridgeConeDesignPoint(x, y, z)
    End Function

    ''' <summary>
    ''' Gives the horizontal distance travelled per unit depth, which is the plan length of
    ''' StandardPoint's depth derivative. For example, F = 1, S = 2 and θ = 0 give 2.
    ''' </summary>
    Private Shared Function StandardPlanRate(ByVal row As StandardBoundaryRow, ByVal tier As BridgeConeStandardTierResult) As Double
        If row.Kind = StandardBoundaryKind.Front Then Return tier.FrontSlope
        Return StandardStableNorm(tier.FrontSlope * Math.Sin(row.Theta), tier.SideSlope * Math.Cos(row.Theta))
    End Function

    ''' <summary>
    ''' Constant mode ignores the terrain entirely, so a missing sampler only fails in terrain mode.
    ''' </summary>
    Private Shared Function StandardGround(ByVal parameters As BridgeConeEndDesignParameters, ByVal terrain As BridgeConeTerrainSampler, ByVal x As Double, ByVal y As Double) As Double
        If parameters.GroundMode = BridgeConeDesignGroundMode.ConstantElevation Then
            Return parameters.GroundElevation
        End If
        Return StandardTerrainElevation(terrain, x, y)
    End Function

    ''' <summary>
    ''' The sampler is called with X, Y and an output elevation. False means the point lies outside
    ''' the surface and throws a coverage exception instead of extrapolating. A returned elevation
    ''' must also be finite and within the coordinate bound.
    ''' </summary>
    Private Shared Function StandardTerrainElevation(ByVal terrain As BridgeConeTerrainSampler, ByVal x As Double, ByVal y As Double) As Double
        If terrain Is Nothing Then Throw New InvalidOperationException("Для режима ЦМР не передан источник отметок поверхности.")
        Dim elevation As Double
        If Not terrain(x, y, elevation) Then Throw New BridgeConeTerrainCoverageException(BridgeConeTerrainCoverageReason.PointOutsideSurface, "ЦМР не содержит отметку в требуемой точке; экстраполяция запрещена.")
        If Not StandardIsFinite(elevation) Then Throw New InvalidDataException("ЦМР вернула недопустимую отметку.")
        StandardRequireSafeCoordinate(elevation, "Отметка ЦМР")
        Return elevation
    End Function

    ''' <summary>
    ''' The fraction is not clamped, so values outside 0 to 1 extrapolate along the segment.
    ''' </summary>
    Private Shared Function StandardInterpolatePoint(ByVal first As BridgeConeDesignPoint, ByVal last As BridgeConeDesignPoint, ByVal fraction As Double) As BridgeConeDesignPoint
        Return New BridgeConeDesignPoint(
            first.X + (last.X - first.X) * fraction,
            first.Y + (last.Y - first.Y) * fraction,
            first.Z + (last.Z - first.Z) * fraction)
    End Function

    ''' <summary>
    ''' Ignores Z and measures plan length only.
    ''' </summary>
    Private Shared Function StandardPlanDistance(ByVal first As BridgeConeDesignPoint, ByVal last As BridgeConeDesignPoint) As Double
        Return StandardStableNorm(last.X - first.X, last.Y - first.Y)
    End Function

    ''' <summary>
    ''' Uses the same largest-magnitude scaling as StandardNormalizeDirection. For example, (3, 4)
    ''' gives 4·√(0.5625+1) = 5. Unlike that method, a zero input returns 0 instead of throwing.
    ''' </summary>
    Private Shared Function StandardStableNorm(ByVal first As Double, ByVal second As Double) As Double
        Dim scale = Math.Max(Math.Abs(first), Math.Abs(second))
        If scale = 0.0R Then Return 0.0R
        If Not StandardIsFinite(scale) Then Throw New InvalidDataException("Длина содержит недопустимые координаты.")
        Dim result = scale * Math.Sqrt((first / scale) ^ 2 + (second / scale) ^ 2)
        If Not StandardIsFinite(result) Then Throw New InvalidDataException("Длина выходит за числовой диапазон.")
        Return result
    End Function

    ''' <summary>
    ''' Checks for overflow before multiplying, since |left| &gt; MaxValue/|right| means the product
    ''' would exceed MaxValue. A nonzero product that underflows to zero also throws. A zero operand
    ''' simply gives 0, and caption only labels the error.
    ''' </summary>
    Private Shared Function StandardProduct(ByVal left As Double, ByVal right As Double, ByVal caption As String) As Double
        If Not StandardIsFinite(left) OrElse Not StandardIsFinite(right) OrElse
           (left <> 0.0R AndAlso right <> 0.0R AndAlso Math.Abs(left) > Double.MaxValue / Math.Abs(right)) Then
            Throw New InvalidDataException(caption & " выходит за числовой диапазон.")
        End If
        Dim result = left * right
        If left <> 0.0R AndAlso right <> 0.0R AndAlso result = 0.0R Then Throw New InvalidDataException(caption & " меньше минимального представимого числа.")
        Return result
    End Function

    ''' <summary>
    ''' Rows times columns must not exceed StandardMaximumGridNodes. Integer division compares
    ''' without forming the Long product, which could itself overflow. Zero or negative sizes also
    ''' throw.
    ''' </summary>
    Private Shared Sub StandardRequireNodeBudget(ByVal rowCount As Long, ByVal columnCount As Long, ByVal caption As String)
        If rowCount <= 0 OrElse columnCount <= 0 OrElse rowCount > StandardMaximumGridNodes OrElse
           columnCount > StandardMaximumGridNodes OrElse rowCount > StandardMaximumGridNodes \ columnCount Then
            Throw New InvalidOperationException(caption & " превышает 1 000 000 точек.")
        End If
    End Sub

    ''' <summary>
    ''' The bound is derived from √Double.MaxValue, so for a divisor of at least one the product of
    ''' two accepted coordinates stays finite.
    ''' </summary>
    Private Shared Sub StandardRequireSafeCoordinate(ByVal value As Double, ByVal caption As String)
        Dim limit = Math.Sqrt(Double.MaxValue) / StandardCoordinateSafetyDivisor
        If Not StandardIsFinite(value) OrElse Math.Abs(value) > limit Then Throw New InvalidDataException(caption & " выходит за безопасный числовой диапазон.")
    End Sub

    ''' <summary>
    ''' Rejects NaN and both infinities.
    ''' </summary>
    Private Shared Function StandardIsFinite(ByVal value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Builds the tier calculation for this section role and chart parameter, then evaluates the
    ''' kernel on the design's standard specification.
    ''' </summary>
    Friend Shared Function EvaluateStandardBaselineJet(ByVal parameters As BridgeConeEndDesignParameters,
                                                       ByVal reference As BridgeConeStandardReference,
                                                       ByVal tierIndex As Integer, ByVal depth As Double,
                                                       ByVal role As BridgeConeDesignSectionRole,
                                                       ByVal chartParameter As Double) As BridgeConeStandardBaselineJet
        Dim calculation = StandardBaselineCalculation(parameters, reference, role, chartParameter)
        Return StandardEvaluateBaselineKernel(parameters.StandardDesign, reference, calculation, tierIndex, depth, role, chartParameter)
    End Function

    ''' <summary>
    ''' Returns a point and its derivatives in this order: first, second and third chart
    ''' derivatives, the depth derivative, the mixed chart–depth derivative, and the second chart
    ''' derivative of the depth derivative. For arc roles these are exact derivatives of
    ''' StandardPoint's formula in θ = chartParameter and depth. The constant station shift of
    ''' extension rows contributes none.
    ''' </summary>
    Friend Shared Function StandardEvaluateBaselineKernel(ByVal specification As BridgeConeStandardParameters,
                                                          ByVal reference As BridgeConeStandardReference,
                                                          ByVal calculation As BridgeConeStandardCalculationResult,
                                                          ByVal tierIndex As Integer, ByVal depth As Double,
                                                          ByVal role As BridgeConeDesignSectionRole,
                                                          ByVal chartParameter As Double) As BridgeConeStandardBaselineJet
        If tierIndex < 0 OrElse tierIndex >= calculation.Tiers.Count Then Throw New InvalidDataException("Номер яруса типового конуса недопустим.")
        StandardRequireSafeCoordinate(depth, "Глубина яруса типового конуса")
        Dim row = StandardBaselineRow(role, chartParameter)
        Dim point = StandardPoint(reference, specification, calculation, row, tierIndex, depth)
        Dim tier = calculation.Tiers(tierIndex)
        Dim zero = New BridgeConeDesignPoint(0.0R, 0.0R, 0.0R)
        ' On the front line a point moves only in Y with its offset, so the chart tangent is (0,
        ' 1, 0) and all higher chart and mixed terms vanish. Deeper points move back by FrontSlope
        ' per unit depth and down by 1.
        If role = BridgeConeDesignSectionRole.Front Then
            Return New BridgeConeStandardBaselineJet(point, New BridgeConeDesignPoint(0.0R, 1.0R, 0.0R),
                    zero, zero, StandardBaselineVector(-tier.FrontSlope, 0.0R, -1.0R, "Производная по глубине"),
                    zero, zero)
        Else
            Dim sine = Math.Sin(chartParameter)
            Dim cosine = Math.Cos(chartParameter)
            ' Matches StandardPoint's side sign, with Left toward negative Y.
            Dim direction = If(role = BridgeConeDesignSectionRole.Left, -1.0R, 1.0R)
            Dim front = StandardProduct(tier.FrontSlope, depth, "Фронтальная производная типового конуса")
            Dim side = StandardProduct(tier.SideSlope, depth, "Боковая производная типового конуса")
            Return New BridgeConeStandardBaselineJet(point,
                    StandardBaselineVector(-front * cosine, -direction * side * sine, 0.0R, "Первая производная типового конуса"),
                    StandardBaselineVector(front * sine, -direction * side * cosine, 0.0R, "Вторая производная типового конуса"),
                    StandardBaselineVector(front * cosine, direction * side * sine, 0.0R, "Третья производная типового конуса"),
                    StandardBaselineVector(-tier.FrontSlope * sine, direction * tier.SideSlope * cosine, -1.0R, "Производная типового конуса по глубине"),
                    StandardBaselineVector(-tier.FrontSlope * cosine, -direction * tier.SideSlope * sine, 0.0R, "Смешанная производная типового конуса"),
                    StandardBaselineVector(tier.FrontSlope * sine, -direction * tier.SideSlope * cosine, 0.0R, "Вторая смешанная производная типового конуса"))
        End If
    End Function

    ''' <summary>
    ''' Rebuilds the tier calculation for the section and passes it, with the two patch descriptors,
    ''' to StandardEvaluateMiterKernel.
    ''' </summary>
    Friend Shared Function EvaluateStandardMiterJet(ByVal parameters As BridgeConeEndDesignParameters,
                                                    ByVal reference As BridgeConeStandardReference,
                                                    ByVal role As BridgeConeDesignSectionRole,
                                                    ByVal chartParameter As Double,
                                                    ByVal incoming As BridgeConeStandardPatchDescriptor,
                                                    ByVal outgoing As BridgeConeStandardPatchDescriptor) As BridgeConeStandardDirectionJet
        Return StandardEvaluateMiterKernel(StandardBaselineCalculation(parameters, reference, role, chartParameter), role,
                chartParameter, incoming, outgoing)
    End Function

End Class
