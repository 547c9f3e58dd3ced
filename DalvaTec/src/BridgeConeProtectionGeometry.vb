' Builds a layered protective lining over a bridge-cone slope and measures each layer's area and
' volume. The slope is given as a rectangular grid of 3D points. Each builder gets one offset
' vector per node: averaged face normals, caller-supplied vectors, or vertical vectors for an
' attached leading column. It then offsets (or, for the finished-surface variant, insets) the grid
' by cumulative layer thicknesses to get each layer's bottom and top grids and passes each pair to
' a quantity routine. That routine checks every cell for degenerate area, zero volume and
' consistent orientation. It then compares the summed cell volumes with a closed-boundary volume
' before reporting a geometric volume and an equivalent thickness. The standard variants check all
' inputs, a node budget and coordinate ranges up front, and throw on any layer without a positive
' volume; the other builders instead record why the total volume is unavailable.
Option Strict On

Imports System.IO

Public NotInheritable Class BridgeConeProtectionGeometry

    ''' <summary>
    ''' Absolute threshold for degenerate directions, normals and mean areas, and also the relative
    ''' factor used when comparing a layer's summed cell volume with its boundary volume.
    ''' </summary>
    Private Const Tolerance As Double = 1.0E-09
    ''' <summary>
    ''' Upper bound on grid nodes the standard builders may allocate, checked in
    ''' ValidateStandardAllocationBudget before any grid is built.
    ''' </summary>
    Private Const StandardMaximumAllocatedNodes As Long = 1000000L
    ''' <summary>
    ''' Divides the square root of Double.MaxValue to give the largest coordinate magnitude a
    ''' standard layer offset or inset may reach.
    ''' </summary>
    Private Const StandardCoordinateSafetyDivisor As Double = 32.0

    ''' <summary>
    ''' Private constructor: every member is Shared, so the class is used without instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Offsets the slope along averaged surface normals, stacking layers in list order from the
    ''' source surface outward. Layer Id is not checked here, unlike the standard builders.
    ''' </summary>
    Public Shared Function Build(
        sourceGrid As List(Of List(Of BridgeConeDesignPoint)),
        layers As List(Of BridgeConeProtectionLayerParameters)) As BridgeConeProtectionGeometryResult

        ' ValidateGrid guarantees at least two rows and two columns of finite points, which
        ' CreateOffsetDirections and every cell loop rely on when they index row + 1 and column +
        ' 1.
        ValidateGrid(sourceGrid)
        If layers Is Nothing Then
            Throw New InvalidDataException("Слои укрепления отсутствуют.")
        End If

        Dim result As New BridgeConeProtectionGeometryResult()
        ' With no layers the finished surface is just a copy of the source grid, and no quantities
        ' or volumes are added.
        If layers.Count = 0 Then
            result.FinishedSurfaceGrid = CloneGrid(sourceGrid)
            Return result
        End If

        ' Directions are computed once and reused for every layer. Each is scaled so a node moved
        ' by thickness t lies exactly t from the plane of its most tilted adjacent face and at
        ' least t from the others.
        Dim unitDirections = CreateOffsetDirections(sourceGrid)
        ' The source area feeds every layer's estimated volume, so each estimate is this area
        ' times the layer thickness, however much the layer's own surfaces grow outward.
        Dim sourceArea = SurfaceArea(sourceGrid)
        Dim traversedThickness As Double
        For layerIndex = 0 To layers.Count - 1
            Dim layer = layers(layerIndex)
            ' Layers are checked one at a time inside the loop, so a bad layer throws only after
            ' earlier layers were computed, and that partial result is discarded with the
            ' exception.
            If layer Is Nothing OrElse String.IsNullOrWhiteSpace(layer.Material) OrElse
                Not IsFinite(layer.Thickness) OrElse layer.Thickness <= 0.0 Then
                Throw New InvalidDataException("Слой укрепления содержит недопустимые параметры.")
            End If

            ' Bottom and top are both offset from the original source grid by cumulative
            ' thickness, so adjacent layers share an identical boundary. With thicknesses 0.2 and
            ' 0.3, layer 1 spans offsets 0 to 0.2 and layer 2 spans 0.2 to 0.5.
            Dim bottom = OffsetGrid(sourceGrid, unitDirections, traversedThickness)
            traversedThickness += layer.Thickness
            Dim top = OffsetGrid(sourceGrid, unitDirections, traversedThickness)
            Dim quantity = CalculateQuantity(bottom, top, layer, layerIndex + 1, sourceArea)
            result.LayerGeometries.Add(New BridgeConeProtectionLayerGeometry(bottom, top, quantity))
            result.EstimatedVolume += quantity.EstimatedVolume
            ' Once a layer lacks a geometric volume the total becomes Nothing. Neither branch can
            ' fire after that, so the total stays Nothing and the reason names the first failing
            ' layer by its ordinal.
            If quantity.HasGeometricVolume AndAlso result.GeometricVolume IsNot Nothing Then
                result.GeometricVolume += quantity.GeometricVolume.Value
            ElseIf Not quantity.HasGeometricVolume AndAlso result.GeometricVolume IsNot Nothing Then
                result.GeometricVolume = Nothing
                result.GeometricVolumeUnavailableReason =
                    "Слой " & quantity.Ordinal.ToString() & ": " & quantity.GeometricVolumeUnavailableReason
            End If
        Next

        ' The finished surface is a copy of the outermost layer's top grid, so callers changing
        ' its lists do not alter the stored layer geometry.
        result.FinishedSurfaceGrid =
            CloneGrid(result.LayerGeometries(result.LayerGeometries.Count - 1).TopGrid)
        Return result
    End Function

    ''' <summary>
    ''' Standard-cone variant: offset vectors come from the caller rather than from surface normals,
    ''' and cells flagged in inactiveCells are left out of areas and cell checks. Every layer is
    ''' validated before any geometry is produced. Unlike Build, a layer without a positive finite
    ''' volume and equivalent thickness raises an exception instead of nulling the total.
    ''' </summary>
    Friend Shared Function BuildStandard(
        sourceGrid As List(Of List(Of BridgeConeDesignPoint)),
        directions As List(Of List(Of BridgeConeDesignPoint)),
        layers As List(Of BridgeConeProtectionLayerParameters),
        Optional inactiveCells As List(Of List(Of Boolean)) = Nothing) _
        As BridgeConeProtectionGeometryResult

        ValidateGrid(sourceGrid)
        If layers Is Nothing Then
            Throw New InvalidDataException("Слои укрепления отсутствуют.")
        End If
        ' Zero plan lines are counted. The budget runs before the layer list is inspected, so an
        ' oversized grid is rejected even if the layers would fail validation later.
        ValidateStandardAllocationBudget(sourceGrid.Count, sourceGrid(0).Count, layers.Count, 0)
        If layers.Count > 0 Then
            ValidateStandardDirections(sourceGrid, directions)
        End If
        ' Directions are passed only when layers exist, because with zero layers they were never
        ' validated and may be absent or mismatched.
        ValidateStandardInactiveCells(
            sourceGrid, If(layers.Count = 0, Nothing, directions), inactiveCells)

        Dim totalThickness As Double
        Dim layerIds As New HashSet(Of String)(StringComparer.Ordinal)
        For Each layer In layers
            If layer Is Nothing OrElse String.IsNullOrWhiteSpace(layer.Id) OrElse
                String.IsNullOrWhiteSpace(layer.Material) OrElse
                Not IsFinite(layer.Thickness) OrElse layer.Thickness <= 0.0 Then
                Throw New InvalidDataException("Слой укрепления типового конуса содержит недопустимые параметры.")
            End If
            ' Ids are compared ordinally, so ids differing only in letter case count as distinct.
            If Not layerIds.Add(layer.Id) Then
                Throw New InvalidDataException(
                    "Идентификаторы слоёв укрепления типового конуса должны быть уникальными.")
            End If
            ' Checking after every addition catches a sum that overflows to infinity, for example
            ' two thicknesses each near Double.MaxValue.
            totalThickness += layer.Thickness
            If Not IsFinite(totalThickness) Then
                Throw New InvalidDataException(
                    "Суммарная толщина слоёв укрепления выходит за числовой диапазон.")
            End If
        Next

        Dim result As New BridgeConeProtectionGeometryResult()
        If layers.Count = 0 Then
            result.FinishedSurfaceGrid = CloneGrid(sourceGrid)
            Return result
        End If

        ' The range check uses the full total thickness before any offset grid is allocated, so
        ' the outermost offset cannot overflow or exceed the coordinate limit.
        ValidateStandardOffsetRange(sourceGrid, directions, totalThickness)
        ' A zero or non-finite earth-body area is rejected here, for example when every cell is
        ' masked inactive, because each layer's estimated volume is derived from it.
        Dim sourceArea = SurfaceArea(sourceGrid, inactiveCells)
        If Not IsFinite(sourceArea) OrElse sourceArea <= 0.0 Then
            Throw New InvalidOperationException(
                "Площадь земляного тела типового конуса недопустима.")
        End If

        Dim traversedThickness As Double
        For layerIndex = 0 To layers.Count - 1
            Dim layer = layers(layerIndex)
            Dim bottom = OffsetGrid(sourceGrid, directions, traversedThickness)
            traversedThickness += layer.Thickness
            Dim top = OffsetGrid(sourceGrid, directions, traversedThickness)
            Dim quantity = CalculateQuantity(
                bottom, top, layer, layerIndex + 1, sourceArea, inactiveCells)
            ' Standard cones demand a usable volume for every layer; the quantity's reason string
            ' says which check failed.
            If Not quantity.HasGeometricVolume OrElse
                Not IsFinite(quantity.GeometricVolume.Value) OrElse
                quantity.GeometricVolume.Value <= 0.0 OrElse
                Not quantity.EquivalentThickness.HasValue OrElse
                Not IsFinite(quantity.EquivalentThickness.Value) OrElse
                quantity.EquivalentThickness.Value <= 0.0 Then
                Throw New InvalidOperationException(
                    "Не удалось вычислить положительный геометрический объём слоя укрепления типового конуса: " &
                    quantity.GeometricVolumeUnavailableReason)
            End If
            result.LayerGeometries.Add(New BridgeConeProtectionLayerGeometry(bottom, top, quantity))
            result.EstimatedVolume += quantity.EstimatedVolume
            ' A running total that overflows aborts the build rather than returning infinity.
            result.GeometricVolume = result.GeometricVolume.Value + quantity.GeometricVolume.Value
            If Not IsFinite(result.EstimatedVolume) OrElse
                Not IsFinite(result.GeometricVolume.Value) Then
                Throw New InvalidDataException(
                    "Объём укрепления типового конуса выходит за числовой диапазон.")
            End If
        Next

        result.FinishedSurfaceGrid = CloneGrid(
            result.LayerGeometries(result.LayerGeometries.Count - 1).TopGrid)
        Return result
    End Function

    ''' <summary>
    ''' Inverse of BuildStandard: the given grid is the finished outer surface, and layers are
    ''' peeled inward along the caller's directions. The earth surface is the finished grid inset by
    ''' the total thickness. Each layer's top is the finished grid inset by the thickness of all
    ''' layers above it, and the outermost top is the finished grid itself.
    ''' </summary>
    Friend Shared Function BuildStandardFinished(
        finishedGrid As List(Of List(Of BridgeConeDesignPoint)),
        directions As List(Of List(Of BridgeConeDesignPoint)),
        layers As List(Of BridgeConeProtectionLayerParameters),
        Optional inactiveCells As List(Of List(Of Boolean)) = Nothing) _
        As BridgeConeProtectionGeometryResult

        ValidateGrid(finishedGrid)
        If layers Is Nothing Then
            Throw New InvalidDataException("Слои укрепления отсутствуют.")
        End If
        ValidateStandardAllocationBudget(finishedGrid.Count, finishedGrid(0).Count, layers.Count, 0)
        If layers.Count > 0 Then
            ValidateStandardDirections(finishedGrid, directions)
        End If
        ' The mask is checked against the finished grid. Inactive cells need coinciding corners
        ' and coinciding directions, so the inset grids keep those corners coinciding too, because
        ' the same arithmetic runs on the same inputs.
        ValidateStandardInactiveCells(
            finishedGrid, If(layers.Count = 0, Nothing, directions), inactiveCells)

        Dim totalThickness As Double
        Dim layerIds As New HashSet(Of String)(StringComparer.Ordinal)
        For Each layer In layers
            If layer Is Nothing OrElse String.IsNullOrWhiteSpace(layer.Id) OrElse
                String.IsNullOrWhiteSpace(layer.Material) OrElse
                Not IsFinite(layer.Thickness) OrElse layer.Thickness <= 0.0 Then
                Throw New InvalidDataException("Слой укрепления типового конуса содержит недопустимые параметры.")
            End If
            If Not layerIds.Add(layer.Id) Then
                Throw New InvalidDataException(
                    "Идентификаторы слоёв укрепления типового конуса должны быть уникальными.")
            End If
            totalThickness += layer.Thickness
            If Not IsFinite(totalThickness) Then
                Throw New InvalidDataException(
                    "Суммарная толщина слоёв укрепления выходит за числовой диапазон.")
            End If
        Next

        Dim result As New BridgeConeProtectionGeometryResult()
        If layers.Count = 0 Then
            result.FinishedSurfaceGrid = CloneGrid(finishedGrid)
            Return result
        End If
        ' Checks finished minus direction times total thickness, which is exactly the earth
        ' surface that the next line builds.
        ValidateStandardFinishedOffsetRange(finishedGrid, directions, totalThickness)
        Dim sourceGrid = InsetGrid(finishedGrid, directions, totalThickness)
        Dim sourceArea = SurfaceArea(sourceGrid, inactiveCells)
        If Not IsFinite(sourceArea) OrElse sourceArea <= 0.0 Then
            Throw New InvalidOperationException(
                "Площадь земляного тела типового конуса недопустима.")
        End If
        ' remainingAfterLayer(i) is the summed thickness of the layers after i, built from the
        ' end. Thicknesses 0.1, 0.2 and 0.3 give 0.5, 0.3 and 0.0, so layer 0's top sits 0.5
        ' inside the finished surface and the last layer's top is the surface itself.
        Dim remainingAfterLayer(layers.Count - 1) As Double
        Dim traversedAfterPreviousLayer As Double
        For layerIndex = layers.Count - 1 To 0 Step -1
            remainingAfterLayer(layerIndex) = traversedAfterPreviousLayer
            traversedAfterPreviousLayer += layers(layerIndex).Thickness
        Next

        For layerIndex = 0 To layers.Count - 1
            Dim layer = layers(layerIndex)
            ' The last layer's top is a plain copy of the finished grid, so the outermost boundary
            ' is the input surface itself.
            Dim top As List(Of List(Of BridgeConeDesignPoint)) =
                If(layerIndex = layers.Count - 1,
                   CloneGrid(finishedGrid),
                   InsetGrid(finishedGrid, directions, remainingAfterLayer(layerIndex)))
            ' sourceGrid is the current layer's bottom: the inset earth surface for layer 0, and a
            ' copy of the previous top afterwards.
            Dim quantity = CalculateQuantity(
                sourceGrid, top, layer, layerIndex + 1, sourceArea, inactiveCells)
            If Not quantity.HasGeometricVolume OrElse
                Not IsFinite(quantity.GeometricVolume.Value) OrElse
                quantity.GeometricVolume.Value <= 0.0 OrElse
                Not quantity.EquivalentThickness.HasValue OrElse
                Not IsFinite(quantity.EquivalentThickness.Value) OrElse
                quantity.EquivalentThickness.Value <= 0.0 Then
                Throw New InvalidOperationException(
                    "Не удалось вычислить положительный геометрический объём слоя укрепления типового конуса: " &
                    quantity.GeometricVolumeUnavailableReason)
            End If
            result.LayerGeometries.Add(New BridgeConeProtectionLayerGeometry(
                sourceGrid, top, quantity))
            result.EstimatedVolume += quantity.EstimatedVolume
            result.GeometricVolume = result.GeometricVolume.Value + quantity.GeometricVolume.Value
            If Not IsFinite(result.EstimatedVolume) OrElse
                Not IsFinite(result.GeometricVolume.Value) Then
                Throw New InvalidDataException(
                    "Объём укрепления типового конуса выходит за числовой диапазон.")
            End If
            ' Copying the top makes the next layer's bottom coincide exactly with this layer's top
            ' while giving it its own row lists. Reassigning the variable leaves the object
            ' already stored as this layer's bottom untouched.
            If layerIndex < layers.Count - 1 Then
                sourceGrid = CloneGrid(top)
            End If
        Next

        ' The returned finished surface is a copy of the input grid, so it matches the caller's
        ' surface exactly.
        result.FinishedSurfaceGrid = CloneGrid(finishedGrid)
        Return result
    End Function

    ''' <summary>
    ''' Rejects work that would need more than StandardMaximumAllocatedNodes nodes, counted as rows
    ''' × (columns × grids per column + planLineCount). Each limit is tested by dividing the maximum
    ''' rather than multiplying the counts, so the Long arithmetic cannot overflow. Example: 3
    ''' layers give 8 nodes per column and 100 columns give 800 per row; with no plan lines, at most
    ''' 1 000 000 \ 800 = 1250 rows pass.
    ''' </summary>
    Friend Shared Sub ValidateStandardAllocationBudget(
        rowCount As Long, columnCount As Long, layerCount As Integer, planLineCount As Integer)
        ' Empty grids and negative layer or plan-line counts are rejected; zero layers are allowed
        ' and count one grid per column.
        If rowCount <= 0L OrElse columnCount <= 0L OrElse layerCount < 0 OrElse
            planLineCount < 0 Then
            Throw New InvalidOperationException(
                "Размеры сеток укрепления типового конуса недопустимы.")
        End If
        Dim gridNodesPerColumn = If(layerCount = 0, 1L, 2L * layerCount + 2L)
        If columnCount > StandardMaximumAllocatedNodes \ gridNodesPerColumn Then
            Throw New InvalidOperationException(
                "Слои укрепления типового конуса требуют более 1 000 000 узлов.")
        End If
        Dim nodesPerRow = columnCount * gridNodesPerColumn
        ' Written as a subtraction so adding the plan lines cannot overflow. After the previous
        ' check nodesPerRow is already at most the maximum.
        If planLineCount > StandardMaximumAllocatedNodes - nodesPerRow Then
            Throw New InvalidOperationException(
                "Слои укрепления типового конуса требуют более 1 000 000 узлов.")
        End If
        nodesPerRow += planLineCount
        If rowCount > StandardMaximumAllocatedNodes \ nodesPerRow Then
            Throw New InvalidOperationException(
                "Слои укрепления типового конуса требуют более 1 000 000 узлов.")
        End If
    End Sub

    ''' <summary>
    ''' Builds layers over a grid with one more column than the slope grid: source column 0 is an
    ''' extra leading column, and source column k + 1 lines up with slope column k. Columns 0 and 1
    ''' move straight up, while the remaining columns use normals computed from slopeGrid alone.
    ''' Quantities skip leading cells whose two longitudinal edges have zero plan length.
    ''' </summary>
    Friend Shared Function BuildAttached(
        sourceGrid As List(Of List(Of BridgeConeDesignPoint)),
        slopeGrid As List(Of List(Of BridgeConeDesignPoint)),
        layers As List(Of BridgeConeProtectionLayerParameters),
        verticalScale As Double) As BridgeConeProtectionGeometryResult

        ValidateGrid(sourceGrid)
        ValidateGrid(slopeGrid)
        ' Only the row count and first-row width are compared, but ValidateGrid has already made
        ' both grids rectangular, so this covers every row.
        If sourceGrid.Count <> slopeGrid.Count OrElse
            sourceGrid(0).Count <> slopeGrid(0).Count + 1 Then
            Throw New InvalidOperationException(
                "Объединённая сетка укрепления не согласована с сеткой откоса.")
        End If
        If layers Is Nothing Then
            Throw New InvalidDataException("Слои укрепления отсутствуют.")
        End If
        ' verticalScale is the Z length of the direction for columns 0 and 1, so thickness t
        ' raises those nodes by t × verticalScale; for example, 0.2 at scale 1.5 lifts them 0.3.
        If Not IsFinite(verticalScale) OrElse verticalScale <= 0.0 Then
            Throw New InvalidDataException(
                "Вертикальный резерв слоёв укрепления содержит недопустимое значение.")
        End If

        Dim result As New BridgeConeProtectionGeometryResult()
        If layers.Count = 0 Then
            result.FinishedSurfaceGrid = CloneGrid(sourceGrid)
            Return result
        End If

        ' Example with a three-column slope grid: the four-column direction row is vertical,
        ' vertical, slope column 1, slope column 2. The computed normal for slope column 0 is
        ' replaced by the vertical vector.
        Dim slopeDirections = CreateOffsetDirections(slopeGrid)
        Dim unitDirections = New List(Of List(Of BridgeConeDesignPoint))()
        For rowIndex = 0 To sourceGrid.Count - 1
            Dim row = New List(Of BridgeConeDesignPoint) From {
                New BridgeConeDesignPoint(0.0, 0.0, verticalScale)
            }
            For columnIndex = 0 To slopeDirections(rowIndex).Count - 1
                If columnIndex = 0 Then
                    row.Add(New BridgeConeDesignPoint(0.0, 0.0, verticalScale))
                Else
                    row.Add(slopeDirections(rowIndex)(columnIndex))
                End If
            Next
            unitDirections.Add(row)
        Next
        ' Uses the attached area, so collapsed leading cells add no area to any estimated volume.
        Dim sourceArea = AttachedSurfaceArea(sourceGrid)
        Dim traversedThickness As Double
        For layerIndex = 0 To layers.Count - 1
            Dim layer = layers(layerIndex)
            If layer Is Nothing OrElse String.IsNullOrWhiteSpace(layer.Material) OrElse
                Not IsFinite(layer.Thickness) OrElse layer.Thickness <= 0.0 Then
                Throw New InvalidDataException("Слой укрепления содержит недопустимые параметры.")
            End If

            Dim bottom = OffsetGrid(sourceGrid, unitDirections, traversedThickness)
            traversedThickness += layer.Thickness
            Dim top = OffsetGrid(sourceGrid, unitDirections, traversedThickness)
            Dim quantity = CalculateAttachedQuantity(
                bottom, top, layer, layerIndex + 1, sourceArea)
            result.LayerGeometries.Add(New BridgeConeProtectionLayerGeometry(bottom, top, quantity))
            result.EstimatedVolume += quantity.EstimatedVolume
            ' As in Build, the total becomes Nothing at the first layer without a geometric volume
            ' and stays Nothing afterwards.
            If quantity.HasGeometricVolume AndAlso result.GeometricVolume IsNot Nothing Then
                result.GeometricVolume += quantity.GeometricVolume.Value
            ElseIf Not quantity.HasGeometricVolume AndAlso result.GeometricVolume IsNot Nothing Then
                result.GeometricVolume = Nothing
                result.GeometricVolumeUnavailableReason =
                    "Слой " & quantity.Ordinal.ToString() & ": " & quantity.GeometricVolumeUnavailableReason
            End If
        Next

        result.FinishedSurfaceGrid =
            CloneGrid(result.LayerGeometries(result.LayerGeometries.Count - 1).TopGrid)
        Return result
    End Function

    ''' <summary>
    ''' Same checks and outputs as CalculateQuantity, except that cells are skipped by
    ''' AttachedCellIsCollapsed instead of a mask. A skipped cell still enters SignedBoundaryVolume.
    ''' Columns 0 and 1 share one vertical direction, so its eight corners stay in one vertical
    ''' plane and add no volume, and the boundary-versus-cells comparison still holds.
    ''' </summary>
    Private Shared Function CalculateAttachedQuantity(
        bottom As List(Of List(Of BridgeConeDesignPoint)),
        top As List(Of List(Of BridgeConeDesignPoint)),
        layer As BridgeConeProtectionLayerParameters,
        ordinal As Integer,
        sourceArea As Double) As BridgeConeProtectionLayerQuantity

        Dim bottomArea = AttachedSurfaceArea(bottom)
        Dim topArea = AttachedSurfaceArea(top)
        Dim estimatedVolume = sourceArea * layer.Thickness
        Dim geometricVolume As Double?
        Dim equivalentThickness As Double?
        ' Bottom is checked before top; the first problem found wins, later checks are skipped,
        ' and geometricVolume and equivalentThickness stay Nothing.
        Dim problem = ValidateAttachedSurfacePatches(bottom, "основания")
        If String.IsNullOrEmpty(problem) Then
            problem = ValidateAttachedSurfacePatches(top, "верха")
        End If
        If String.IsNullOrEmpty(problem) AndAlso
            (Not IsFinite(bottomArea) OrElse Not IsFinite(topArea) OrElse
             Not IsFinite(estimatedVolume)) Then
            problem = "Метрики слоя содержат недопустимое число."
        End If
        If String.IsNullOrEmpty(problem) Then
            Dim cellVolume As Double
            Dim cellSign As Integer
            For row = 0 To bottom.Count - 2
                For column = 0 To bottom(row).Count - 2
                    If AttachedCellIsCollapsed(bottom, row, column) Then
                        Continue For
                    End If
                    Dim volume = SignedCellVolume(bottom, top, row, column)
                    Dim cellTolerance = CellVolumeTolerance(bottom, top, row, column)
                    If Not IsFinite(volume) Then
                        problem = "Объём ячейки слоя содержит недопустимое число."
                        Exit For
                    End If
                    If Math.Abs(volume) <= cellTolerance Then
                        problem = "Ячейка слоя имеет нулевой объём."
                        Exit For
                    End If
                    Dim volumeSign = Math.Sign(volume)
                    If cellSign = 0 Then
                        cellSign = volumeSign
                    ElseIf volumeSign <> cellSign Then
                        problem = "Ячейки слоя имеют разную ориентацию."
                        Exit For
                    End If
                    cellVolume += volume
                Next
                If Not String.IsNullOrEmpty(problem) Then
                    Exit For
                End If
            Next
            If String.IsNullOrEmpty(problem) Then
                Dim boundaryVolumeSum = SignedBoundaryVolume(bottom, top)
                Dim volumeTolerance = Tolerance *
                    Math.Max(1.0, Math.Max(Math.Abs(cellVolume), Math.Abs(boundaryVolumeSum)))
                If Not IsFinite(boundaryVolumeSum) Then
                    problem = "Объём границы слоя содержит недопустимое число."
                ElseIf Math.Abs(boundaryVolumeSum) <= volumeTolerance Then
                    problem = "Замкнутая граница слоя имеет нулевой объём."
                ElseIf Math.Abs(boundaryVolumeSum - cellVolume) > volumeTolerance Then
                    problem = "Объём слоя не согласуется по границе."
                Else
                    geometricVolume = Math.Abs(boundaryVolumeSum)
                    Dim middleArea = (bottomArea + topArea) / 2.0
                    If IsFinite(middleArea) AndAlso middleArea > Tolerance Then
                        equivalentThickness = geometricVolume.Value / middleArea
                    Else
                        geometricVolume = Nothing
                        problem = "Средняя площадь слоя вырождена."
                    End If
                End If
            End If
        End If
        Return New BridgeConeProtectionLayerQuantity(
            layer.Id, layer.Material, ordinal,
            layer.Thickness, bottomArea, topArea, estimatedVolume,
            geometricVolume, equivalentThickness, problem)
    End Function

    ''' <summary>
    ''' Sums the two triangles of each cell, split along the (row, column) to (row + 1, column + 1)
    ''' diagonal that the volume routines also use, skipping collapsed leading cells.
    ''' </summary>
    Private Shared Function AttachedSurfaceArea(
        grid As List(Of List(Of BridgeConeDesignPoint))) As Double

        Dim result As Double
        For row = 0 To grid.Count - 2
            For column = 0 To grid(row).Count - 2
                If AttachedCellIsCollapsed(grid, row, column) Then
                    Continue For
                End If
                result += TriangleArea(
                    grid(row)(column), grid(row + 1)(column), grid(row + 1)(column + 1))
                result += TriangleArea(
                    grid(row)(column), grid(row + 1)(column + 1), grid(row)(column + 1))
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns an empty string when every non-collapsed cell is sound. Otherwise it returns a
    ''' message for the first cell whose area is non-finite or within CellAreaTolerance; caption
    ''' names the surface in that message.
    ''' </summary>
    Private Shared Function ValidateAttachedSurfacePatches(
        grid As List(Of List(Of BridgeConeDesignPoint)),
        caption As String) As String

        For row = 0 To grid.Count - 2
            For column = 0 To grid(row).Count - 2
                If AttachedCellIsCollapsed(grid, row, column) Then
                    Continue For
                End If
                Dim firstTriangleArea = TriangleArea(
                    grid(row)(column), grid(row + 1)(column), grid(row + 1)(column + 1))
                Dim secondTriangleArea = TriangleArea(
                    grid(row)(column), grid(row + 1)(column + 1), grid(row)(column + 1))
                If Not IsFinite(firstTriangleArea) OrElse
                    Not IsFinite(secondTriangleArea) Then
                    Return "Площадь " & caption & " слоя содержит недопустимое число."
                End If
                If firstTriangleArea + secondTriangleArea <= CellAreaTolerance(grid, row, column) Then
                    Return "Участок " & caption & " слоя вырожден."
                End If
            Next
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Only column 0 can collapse. The test requires an exact zero plan length on both longitudinal
    ''' edges, so a leading edge that is merely very short stays an ordinary cell and must pass the
    ''' degenerate-area check.
    ''' </summary>
    Private Shared Function AttachedCellIsCollapsed(
        grid As List(Of List(Of BridgeConeDesignPoint)),
        row As Integer,
        column As Integer) As Boolean

        If column <> 0 Then
            Return False
        End If
        Return PlanDistance(grid(row)(0), grid(row)(1)) = 0.0 AndAlso
            PlanDistance(grid(row + 1)(0), grid(row + 1)(1)) = 0.0
    End Function

    ''' <summary>
    ''' Horizontal length in the XY plane; Z is ignored, so a purely vertical edge has plan distance
    ''' zero.
    ''' </summary>
    Private Shared Function PlanDistance(
        first As BridgeConeDesignPoint,
        second As BridgeConeDesignPoint) As Double

        Dim deltaX = second.X - first.X
        Dim deltaY = second.Y - first.Y
        Return Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
    End Function

    ''' <summary>
    ''' Measures one layer from its bottom and top grids. The estimated volume is always sourceArea
    ''' times the nominal thickness. The geometric volume is set only when every check passes,
    ''' leaving problem empty. Any failure leaves the volume and equivalent thickness as Nothing and
    ''' returns the first problem text, so each caller decides whether to throw or record it.
    ''' </summary>
    Private Shared Function CalculateQuantity(
        bottom As List(Of List(Of BridgeConeDesignPoint)),
        top As List(Of List(Of BridgeConeDesignPoint)),
        layer As BridgeConeProtectionLayerParameters,
        ordinal As Integer,
        sourceArea As Double,
        Optional inactiveCells As List(Of List(Of Boolean)) = Nothing) _
        As BridgeConeProtectionLayerQuantity

        Dim bottomArea = SurfaceArea(bottom, inactiveCells)
        Dim topArea = SurfaceArea(top, inactiveCells)
        Dim estimatedVolume = sourceArea * layer.Thickness
        Dim geometricVolume As Double?
        Dim equivalentThickness As Double?
        Dim problem = ValidateSurfacePatches(bottom, "основания", inactiveCells)
        If String.IsNullOrEmpty(problem) Then
            problem = ValidateSurfacePatches(top, "верха", inactiveCells)
        End If
        ' A non-finite area or estimate is reported only if the patch checks passed, so the reason
        ' always reflects the earliest failure.
        If String.IsNullOrEmpty(problem) AndAlso
            (Not IsFinite(bottomArea) OrElse Not IsFinite(topArea) OrElse
             Not IsFinite(estimatedVolume)) Then
            problem = "Метрики слоя содержат недопустимое число."
        End If
        If String.IsNullOrEmpty(problem) Then
            Dim cellVolume As Double
            Dim cellSign As Integer
            ' Each active cell is treated as a hexahedron between its bottom and top quads. Every
            ' cell must exceed its scale-dependent volume tolerance and share the sign of the
            ' first active cell, which rejects a layer where some cell is inverted relative to the
            ' rest.
            For row = 0 To bottom.Count - 2
                For column = 0 To bottom(row).Count - 2
                    If CellIsInactive(inactiveCells, row, column) Then
                        Continue For
                    End If
                    Dim volume = SignedCellVolume(bottom, top, row, column)
                    Dim cellTolerance = CellVolumeTolerance(bottom, top, row, column)
                    If Not IsFinite(volume) Then
                        problem = "Объём ячейки слоя содержит недопустимое число."
                        ' Exit For leaves only the column loop; the check after that loop leaves
                        ' the row loop too.
                        Exit For
                    End If
                    If Math.Abs(volume) <= cellTolerance Then
                        problem = "Ячейка слоя имеет нулевой объём."
                        Exit For
                    End If
                    Dim volumeSign = Math.Sign(volume)
                    If cellSign = 0 Then
                        cellSign = volumeSign
                    ElseIf volumeSign <> cellSign Then
                        problem = "Ячейки слоя имеют разную ориентацию."
                        Exit For
                    End If
                    cellVolume += volume
                Next
                If Not String.IsNullOrEmpty(problem) Then
                    Exit For
                End If
            Next
            ' The boundary volume covers the whole layer from one origin. Interior side faces of
            ' neighbouring cells are split identically with opposite winding and cancel, so it
            ' equals the sum of all cell volumes up to rounding. Inactive cells are included here
            ' but skipped above; the mask rules force them to zero volume.
            If String.IsNullOrEmpty(problem) Then
                Dim boundaryVolumeSum = SignedBoundaryVolume(bottom, top)
                Dim volumeTolerance = Tolerance *
                    Math.Max(1.0, Math.Max(Math.Abs(cellVolume), Math.Abs(boundaryVolumeSum)))
                If Not IsFinite(boundaryVolumeSum) Then
                    problem = "Объём границы слоя содержит недопустимое число."
                ElseIf Math.Abs(boundaryVolumeSum) <= volumeTolerance Then
                    problem = "Замкнутая граница слоя имеет нулевой объём."
                ElseIf Math.Abs(boundaryVolumeSum - cellVolume) > volumeTolerance Then
                    problem = "Объём слоя не согласуется по границе."
                Else
                    ' The absolute value is reported, so the grid's winding direction does not
                    ' change the sign of the result.
                    geometricVolume = Math.Abs(boundaryVolumeSum)
                    ' The equivalent thickness divides the volume by the mean of the bottom and
                    ' top areas: volume 20.4 over areas 100 and 104 gives 20.4 / 102 = 0.2.
                    Dim middleArea = (bottomArea + topArea) / 2.0
                    If IsFinite(middleArea) AndAlso middleArea > Tolerance Then
                        equivalentThickness = geometricVolume.Value / middleArea
                    Else
                        geometricVolume = Nothing
                        problem = "Средняя площадь слоя вырождена."
                    End If
                End If
            End If
        End If
        Return New BridgeConeProtectionLayerQuantity(
            layer.Id, layer.Material, ordinal,
            layer.Thickness, bottomArea, topArea, estimatedVolume,
            geometricVolume, equivalentThickness, problem)
    End Function

    ''' <summary>
    ''' Area of the polyhedral surface, two triangles per cell, excluding masked cells; without a
    ''' mask every cell counts.
    ''' </summary>
    Private Shared Function SurfaceArea(
        grid As List(Of List(Of BridgeConeDesignPoint)),
        Optional inactiveCells As List(Of List(Of Boolean)) = Nothing) As Double

        Dim result As Double
        For row = 0 To grid.Count - 2
            For column = 0 To grid(row).Count - 2
                If CellIsInactive(inactiveCells, row, column) Then
                    Continue For
                End If
                Dim firstTriangleArea = TriangleArea(grid(row)(column), grid(row + 1)(column), grid(row + 1)(column + 1))
                Dim secondTriangleArea = TriangleArea(grid(row)(column), grid(row + 1)(column + 1), grid(row)(column + 1))
                result += firstTriangleArea + secondTriangleArea
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Mask-aware counterpart of ValidateAttachedSurfacePatches. Inactive cells have zero area by
    ''' construction, so they are skipped rather than reported as degenerate.
    ''' </summary>
    Private Shared Function ValidateSurfacePatches(
        grid As List(Of List(Of BridgeConeDesignPoint)),
        caption As String,
        Optional inactiveCells As List(Of List(Of Boolean)) = Nothing) As String

        For row = 0 To grid.Count - 2
            For column = 0 To grid(row).Count - 2
                If CellIsInactive(inactiveCells, row, column) Then
                    Continue For
                End If
                Dim firstTriangleArea = TriangleArea(
                    grid(row)(column), grid(row + 1)(column), grid(row + 1)(column + 1))
                Dim secondTriangleArea = TriangleArea(
                    grid(row)(column), grid(row + 1)(column + 1), grid(row)(column + 1))
                If Not IsFinite(firstTriangleArea) OrElse
                    Not IsFinite(secondTriangleArea) Then
                    Return "Площадь " & caption & " слоя содержит недопустимое число."
                End If
                If firstTriangleArea + secondTriangleArea <= CellAreaTolerance(grid, row, column) Then
                    Return "Участок " & caption & " слоя вырожден."
                End If
            Next
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' A Nothing mask means every cell is active; otherwise the entry at (row, column) describes
    ''' the cell whose first corner is that node.
    ''' </summary>
    Private Shared Function CellIsInactive(
        inactiveCells As List(Of List(Of Boolean)),
        row As Integer, column As Integer) As Boolean

        Return inactiveCells IsNot Nothing AndAlso inactiveCells(row)(column)
    End Function

    ''' <summary>
    ''' Half the length of the cross product of the two edges from the first vertex; never negative,
    ''' and zero for collinear points.
    ''' </summary>
    Private Shared Function TriangleArea(
        first As BridgeConeDesignPoint,
        second As BridgeConeDesignPoint,
        third As BridgeConeDesignPoint) As Double

        Dim secondX = second.X - first.X
        Dim secondY = second.Y - first.Y
        Dim secondZ = second.Z - first.Z
        Dim thirdX = third.X - first.X
        Dim thirdY = third.Y - first.Y
        Dim thirdZ = third.Z - first.Z
        Dim crossX = secondY * thirdZ - secondZ * thirdY
        Dim crossY = secondZ * thirdX - secondX * thirdZ
        Dim crossZ = secondX * thirdY - secondY * thirdX
        Return Math.Sqrt(crossX * crossX + crossY * crossY + crossZ * crossZ) / 2.0
    End Function

    ''' <summary>
    ''' Signed hexahedron volume by the divergence theorem: each of the six faces is split into two
    ''' triangles, and the tetrahedra they form with bottom00 are summed. Triangles that include
    ''' bottom00 as a vertex contribute zero, so only the bottom face drops out entirely. Face
    ''' windings match SignedBoundaryVolume, so shared faces between neighbours cancel.
    ''' </summary>
    Private Shared Function SignedCellVolume(
        bottom As List(Of List(Of BridgeConeDesignPoint)),
        top As List(Of List(Of BridgeConeDesignPoint)),
        row As Integer,
        column As Integer) As Double

        Dim bottom00 = bottom(row)(column)
        Dim bottom10 = bottom(row + 1)(column)
        Dim bottom11 = bottom(row + 1)(column + 1)
        Dim bottom01 = bottom(row)(column + 1)
        Dim top00 = top(row)(column)
        Dim top10 = top(row + 1)(column)
        Dim top11 = top(row + 1)(column + 1)
        Dim top01 = top(row)(column + 1)
        Return SignedQuadVolume(bottom00, top00, top10, top11, top01) +
               SignedQuadVolume(bottom00, bottom00, bottom01, bottom11, bottom10) +
               SignedQuadVolume(bottom00, top00, bottom00, bottom10, top10) +
               SignedQuadVolume(bottom00, top01, top11, bottom11, bottom01) +
               SignedQuadVolume(bottom00, top00, top01, bottom01, bottom00) +
               SignedQuadVolume(bottom00, top10, bottom10, bottom11, top11)
    End Function

    ''' <summary>
    ''' Signed volume of the whole layer as one closed surface. It sums the top and bottom quads of
    ''' every cell plus side walls along the first and last columns and the first and last rows, all
    ''' measured from bottom(0)(0). For a closed surface the choice of origin changes the result
    ''' only by rounding.
    ''' </summary>
    Private Shared Function SignedBoundaryVolume(
        bottom As List(Of List(Of BridgeConeDesignPoint)),
        top As List(Of List(Of BridgeConeDesignPoint))) As Double

        Dim origin = bottom(0)(0)
        Dim result As Double
        For row = 0 To bottom.Count - 2
            For column = 0 To bottom(row).Count - 2
                result += SignedQuadVolume(
                    origin, top(row)(column), top(row + 1)(column),
                    top(row + 1)(column + 1), top(row)(column + 1))
                result += SignedQuadVolume(
                    origin, bottom(row)(column), bottom(row)(column + 1),
                    bottom(row + 1)(column + 1), bottom(row + 1)(column))
            Next
            ' Column walls use the first and last point of each row; the row walls along the first
            ' and last rows are added by the loop below.
            Dim columnIndex = bottom(row).Count - 1
            result += SignedQuadVolume(
                origin, top(row)(0), bottom(row)(0), bottom(row + 1)(0), top(row + 1)(0))
            result += SignedQuadVolume(
                origin, top(row)(columnIndex), top(row + 1)(columnIndex),
                bottom(row + 1)(columnIndex), bottom(row)(columnIndex))
        Next
        Dim rowIndex = bottom.Count - 1
        For column = 0 To bottom(0).Count - 2
            result += SignedQuadVolume(
                origin, top(0)(column), top(0)(column + 1), bottom(0)(column + 1), bottom(0)(column))
            result += SignedQuadVolume(
                origin, top(rowIndex)(column), bottom(rowIndex)(column),
                bottom(rowIndex)(column + 1), top(rowIndex)(column + 1))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Splits the quad along its first-to-third diagonal, matching the cell diagonal used by the
    ''' area routines, so non-planar quads are measured with one consistent triangulation.
    ''' </summary>
    Private Shared Function SignedQuadVolume(
        origin As BridgeConeDesignPoint,
        first As BridgeConeDesignPoint,
        second As BridgeConeDesignPoint,
        third As BridgeConeDesignPoint,
        fourth As BridgeConeDesignPoint) As Double

        Return SignedTriangleVolume(origin, first, second, third) +
               SignedTriangleVolume(origin, first, third, fourth)
    End Function

    ''' <summary>
    ''' One sixth of the scalar triple product of the three edges from origin, with the sign set by
    ''' the winding of first, second, third. For example, origin at zero with unit points on the
    ''' three axes gives 1/6.
    ''' </summary>
    Private Shared Function SignedTriangleVolume(
        origin As BridgeConeDesignPoint,
        first As BridgeConeDesignPoint,
        second As BridgeConeDesignPoint,
        third As BridgeConeDesignPoint) As Double

        Dim firstX = first.X - origin.X
        Dim firstY = first.Y - origin.Y
        Dim firstZ = first.Z - origin.Z
        Dim secondX = second.X - origin.X
        Dim secondY = second.Y - origin.Y
        Dim secondZ = second.Z - origin.Z
        Dim thirdX = third.X - origin.X
        Dim thirdY = third.Y - origin.Y
        Dim thirdZ = third.Z - origin.Z
        Return (firstX * (secondY * thirdZ - secondZ * thirdY) +
                firstY * (secondZ * thirdX - secondX * thirdZ) +
                firstZ * (secondX * thirdY - secondY * thirdX)) / 6.0
    End Function

    ''' <summary>
    ''' Scales 1e-12 by the square of the longest edge or diagonal from the cell's first corner,
    ''' never below 1. Corners 2, 3 and 2.5 away give 9e-12, while any cell smaller than one unit
    ''' keeps 1e-12.
    ''' </summary>
    Private Shared Function CellAreaTolerance(
        grid As List(Of List(Of BridgeConeDesignPoint)),
        row As Integer,
        column As Integer) As Double

        Dim scale = 1.0
        Dim origin = grid(row)(column)
        For Each vertex In {
            grid(row + 1)(column),
            grid(row + 1)(column + 1),
            grid(row)(column + 1)}
            scale = Math.Max(scale, Distance(origin, vertex))
        Next
        Return scale * scale * 1.0E-12
    End Function

    ''' <summary>
    ''' Cubic counterpart for volumes, using all seven other corners of the hexahedron: if the
    ''' farthest is 10 away, volumes up to 1e-9 count as zero.
    ''' </summary>
    Private Shared Function CellVolumeTolerance(
        bottom As List(Of List(Of BridgeConeDesignPoint)),
        top As List(Of List(Of BridgeConeDesignPoint)),
        row As Integer,
        column As Integer) As Double

        Dim origin = bottom(row)(column)
        Dim scale = 1.0
        For Each vertex In {
            bottom(row + 1)(column),
            bottom(row + 1)(column + 1),
            bottom(row)(column + 1),
            top(row)(column),
            top(row + 1)(column),
            top(row + 1)(column + 1),
            top(row)(column + 1)}
            scale = Math.Max(scale, Distance(origin, vertex))
        Next
        Return scale * scale * scale * 1.0E-12
    End Function

    Private Shared Function Distance(
        first As BridgeConeDesignPoint,
        second As BridgeConeDesignPoint) As Double

        Dim deltaX = second.X - first.X
        Dim deltaY = second.Y - first.Y
        Dim deltaZ = second.Z - first.Z
        Return Math.Sqrt(deltaX * deltaX + deltaY * deltaY + deltaZ * deltaZ)
    End Function

    ''' <summary>
    ''' Requires a rectangular grid of at least 2 × 2 finite points, so later routines can read
    ''' source(0).Count as the width of every row.
    ''' </summary>
    Private Shared Sub ValidateGrid(source As List(Of List(Of BridgeConeDesignPoint)))
        If source Is Nothing OrElse source.Count < 2 OrElse
            source(0) Is Nothing OrElse source(0).Count < 2 Then
            Throw New InvalidOperationException(
                "Сетка откоса недостаточна для построения укрепления.")
        End If

        Dim columnCount = source(0).Count
        For Each row In source
            If row Is Nothing OrElse row.Count <> columnCount Then
                Throw New InvalidOperationException("Сетка откоса должна быть прямоугольной.")
            End If
            For Each point In row
                If Not IsFinite(point.X) OrElse Not IsFinite(point.Y) OrElse
                    Not IsFinite(point.Z) Then
                    Throw New InvalidOperationException(
                        "Сетка откоса содержит недопустимые координаты.")
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Directions must match the grid's shape, be finite, and have some component above Tolerance
    ''' in magnitude. They need not be unit vectors, so a direction of length 2 moves its node twice
    ''' the layer thickness.
    ''' </summary>
    Private Shared Sub ValidateStandardDirections(
        source As List(Of List(Of BridgeConeDesignPoint)),
        directions As List(Of List(Of BridgeConeDesignPoint)))

        If directions Is Nothing OrElse directions.Count <> source.Count Then
            Throw New InvalidOperationException(
                "Направления слоёв не согласованы с сеткой типового конуса.")
        End If
        For index = 0 To source.Count - 1
            If directions(index) Is Nothing OrElse directions(index).Count <> source(index).Count Then
                Throw New InvalidOperationException(
                    "Направления слоёв должны образовывать прямоугольную сетку.")
            End If
            For Each direction In directions(index)
                If Not IsFinite(direction.X) OrElse Not IsFinite(direction.Y) OrElse
                    Not IsFinite(direction.Z) Then
                    Throw New InvalidOperationException(
                        "Направление слоя типового конуса содержит недопустимое число.")
                End If
                Dim scale = Math.Max(Math.Abs(direction.X),
                                     Math.Max(Math.Abs(direction.Y), Math.Abs(direction.Z)))
                If scale <= Tolerance Then
                    Throw New InvalidOperationException(
                        "Направление слоя типового конуса вырождено.")
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' An inactive cell must have both longitudinal edges pinched to single points in the given
    ''' grid and, when directions are passed, identical directions at those pinched corners. The
    ''' cell then stays pinched in every offset or inset grid, with zero area and zero volume there.
    ''' A Nothing mask passes without checks.
    ''' </summary>
    Private Shared Sub ValidateStandardInactiveCells(
        source As List(Of List(Of BridgeConeDesignPoint)),
        directions As List(Of List(Of BridgeConeDesignPoint)),
        inactiveCells As List(Of List(Of Boolean)))

        If inactiveCells Is Nothing Then
            Return
        End If
        ' The mask has one row fewer than the grid, and each mask row one column fewer than its
        ' grid row, because entries describe cells between four nodes.
        If inactiveCells.Count <> source.Count - 1 Then
            Throw New InvalidOperationException(
                "Маска неактивных ячеек типового конуса не согласована с сеткой.")
        End If
        For row = 0 To inactiveCells.Count - 1
            If inactiveCells(row) Is Nothing OrElse
                inactiveCells(row).Count <> source(row).Count - 1 Then
                Throw New InvalidOperationException(
                    "Маска неактивных ячеек типового конуса должна быть прямоугольной.")
            End If
            For column = 0 To inactiveCells(row).Count - 1
                If inactiveCells(row)(column) Then
                    If Not SamePoint(source(row)(column), source(row)(column + 1)) OrElse
                        Not SamePoint(source(row + 1)(column), source(row + 1)(column + 1)) Then
                        Throw New InvalidOperationException(
                            "Неактивной можно отмечать только ячейку с двумя зажатыми продольными рёбрами.")
                    End If
                    If directions IsNot Nothing AndAlso
                        (Not SamePoint(directions(row)(column), directions(row)(column + 1)) OrElse
                         Not SamePoint(directions(row + 1)(column), directions(row + 1)(column + 1))) Then
                        Throw New InvalidOperationException(
                            "Зажатые рёбра типового конуса имеют разные направления слоя.")
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Exact comparison with no tolerance, so nearly coincident corners do not qualify a cell as
    ''' inactive.
    ''' </summary>
    Private Shared Function SamePoint(
        first As BridgeConeDesignPoint,
        second As BridgeConeDesignPoint) As Boolean

        Return first.X = second.X AndAlso first.Y = second.Y AndAlso first.Z = second.Z
    End Function

    ''' <summary>
    ''' Checks every coordinate of the outermost offset, source plus direction times total
    ''' thickness, before any offset grid is built.
    ''' </summary>
    Private Shared Sub ValidateStandardOffsetRange(
        source As List(Of List(Of BridgeConeDesignPoint)),
        directions As List(Of List(Of BridgeConeDesignPoint)),
        totalThickness As Double)

        For row = 0 To source.Count - 1
            For column = 0 To source(row).Count - 1
                Dim point = source(row)(column)
                Dim direction = directions(row)(column)
                ValidateStandardOffsetCoordinate(point.X, direction.X, totalThickness)
                ValidateStandardOffsetCoordinate(point.Y, direction.Y, totalThickness)
                ValidateStandardOffsetCoordinate(point.Z, direction.Z, totalThickness)
            Next
        Next
    End Sub

    ''' <summary>
    ''' The first test compares the thickness with MaxValue divided by the direction, so the product
    ''' is never formed when it would overflow. The second keeps the moved coordinate within
    ''' sqrt(Double.MaxValue) / 32, so differences between such coordinates and the sum of their
    ''' three squares in Distance stay finite.
    ''' </summary>
    Private Shared Sub ValidateStandardOffsetCoordinate(
        value As Double, direction As Double, totalThickness As Double)

        If direction <> 0.0 AndAlso totalThickness > Double.MaxValue / Math.Abs(direction) Then
            Throw New InvalidDataException(
                "Координата слоя типового конуса выходит за числовой диапазон.")
        End If
        Dim offset = direction * totalThickness
        Dim moved = value + offset
        Dim safetyLimit = Math.Sqrt(Double.MaxValue) / StandardCoordinateSafetyDivisor
        If Not IsFinite(offset) OrElse Not IsFinite(moved) OrElse
            Math.Abs(moved) > safetyLimit Then
            Throw New InvalidDataException(
                "Координата слоя типового конуса выходит за безопасный числовой диапазон.")
        End If
    End Sub

    ''' <summary>
    ''' Mirror of ValidateStandardOffsetRange for the finished-surface builder, applied to the inset
    ''' by the full thickness.
    ''' </summary>
    Private Shared Sub ValidateStandardFinishedOffsetRange(
        finished As List(Of List(Of BridgeConeDesignPoint)),
        directions As List(Of List(Of BridgeConeDesignPoint)),
        totalThickness As Double)

        For row = 0 To finished.Count - 1
            For column = 0 To finished(row).Count - 1
                Dim point = finished(row)(column)
                Dim direction = directions(row)(column)
                ValidateStandardFinishedOffsetCoordinate(point.X, direction.X, totalThickness)
                ValidateStandardFinishedOffsetCoordinate(point.Y, direction.Y, totalThickness)
                ValidateStandardFinishedOffsetCoordinate(point.Z, direction.Z, totalThickness)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Same two tests as ValidateStandardOffsetCoordinate, but on value minus the offset, matching
    ''' how InsetGrid moves nodes.
    ''' </summary>
    Private Shared Sub ValidateStandardFinishedOffsetCoordinate(
        value As Double, direction As Double, totalThickness As Double)

        If direction <> 0.0 AndAlso totalThickness > Double.MaxValue / Math.Abs(direction) Then
            Throw New InvalidDataException(
                "Координата слоя типового конуса выходит за числовой диапазон.")
        End If
        Dim offset = direction * totalThickness
        Dim moved = value - offset
        Dim safetyLimit = Math.Sqrt(Double.MaxValue) / StandardCoordinateSafetyDivisor
        If Not IsFinite(offset) OrElse Not IsFinite(moved) OrElse
            Math.Abs(moved) > safetyLimit Then
            Throw New InvalidDataException(
                "Координата слоя типового конуса выходит за безопасный числовой диапазон.")
        End If
    End Sub

    ''' <summary>
    ''' Computes one offset vector per node from the upward unit normals of its adjacent triangles.
    ''' Normals with dot above 0.999999 are merged, so a flat area split into many triangles counts
    ''' as one face. The rest are averaged, normalised and divided by their smallest dot product
    ''' with the average. Example: normals 90° apart give dot 0.7071, so the vector's length is
    ''' 1.414 and offset t moves the node t from both face planes.
    ''' </summary>
    Private Shared Function CreateOffsetDirections(
        source As List(Of List(Of BridgeConeDesignPoint))) As List(Of List(Of BridgeConeDesignPoint))

        Dim faceNormals As New List(Of List(Of List(Of BridgeConeDesignPoint)))()
        For row = 0 To source.Count - 1
            Dim list = New List(Of List(Of BridgeConeDesignPoint))()
            For column = 0 To source(row).Count - 1
                list.Add(New List(Of BridgeConeDesignPoint)())
            Next
            faceNormals.Add(list)
        Next

        ' Each cell uses the same diagonal split as the area and volume routines, so the normals
        ' describe the triangles that are measured.
        For row = 0 To source.Count - 2
            For column = 0 To source(row).Count - 2
                AddFaceNormal(faceNormals, source,
                              row, column,
                              row + 1, column,
                              row + 1, column + 1)
                AddFaceNormal(faceNormals, source,
                              row, column,
                              row + 1, column + 1,
                              row, column + 1)
            Next
        Next

        Dim result As New List(Of List(Of BridgeConeDesignPoint))()
        For row = 0 To faceNormals.Count - 1
            Dim rowList As New List(Of BridgeConeDesignPoint)()
            For column = 0 To faceNormals(row).Count - 1
                Dim normals As New List(Of BridgeConeDesignPoint)()
                For Each normal In faceNormals(row)(column)
                    If Not normals.Any(Function(existing) Dot(existing, normal) > 0.999999) Then
                        normals.Add(normal)
                    End If
                Next
                ' No normals means every triangle touching this node was too small to give a
                ' normal.
                If normals.Count = 0 Then
                    Throw New InvalidOperationException("Не удалось определить нормаль укрепления откоса.")
                End If
                Dim x As Double = 0.0, y As Double = 0.0, z As Double = 0.0
                For Each normal In normals
                    x += normal.X
                    y += normal.Y
                    z += normal.Z
                Next
                Normalize(x, y, z, "Не удалось согласовать нормали укрепления откоса.")
                ' Dividing by this minimum makes the offset along the most tilted face exactly the
                ' thickness and at least the thickness along the others. The 0.01 floor keeps the
                ' divisor positive and caps the vector length below 100.
                Dim minimumDot = normals.Min(Function(item) x * item.X + y * item.Y + z * item.Z)
                If minimumDot <= 0.01 Then
                    Throw New InvalidOperationException(
                        "Сетка откоса содержит слишком резкий перелом для слоя укрепления.")
                End If
                rowList.Add(New BridgeConeDesignPoint(
                            x / minimumDot, y / minimumDot, z / minimumDot))
            Next
            result.Add(rowList)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Adds the unit normal of triangle A, B, C to all three of its nodes. The normal is flipped to
    ''' non-negative Z, so triangles of either winding agree. Triangles whose cross product is
    ''' within Tolerance add nothing.
    ''' </summary>
    Private Shared Sub AddFaceNormal(
        target As List(Of List(Of List(Of BridgeConeDesignPoint))),
        source As List(Of List(Of BridgeConeDesignPoint)),
        rowA As Integer, columnA As Integer,
        rowB As Integer, columnB As Integer,
        rowC As Integer, columnC As Integer)

        Dim pointA = source(rowA)(columnA)
        Dim pointB = source(rowB)(columnB)
        Dim pointC = source(rowC)(columnC)
        Dim firstX = pointB.X - pointA.X
        Dim firstY = pointB.Y - pointA.Y
        Dim firstZ = pointB.Z - pointA.Z
        Dim secondX = pointC.X - pointA.X
        Dim secondY = pointC.Y - pointA.Y
        Dim secondZ = pointC.Z - pointA.Z
        Dim x = firstY * secondZ - firstZ * secondY
        Dim y = firstZ * secondX - firstX * secondZ
        Dim z = firstX * secondY - firstY * secondX
        If z < 0.0 Then
            x = -x
            y = -y
            z = -z
        End If
        Dim length = Math.Sqrt(x * x + y * y + z * z)
        If length <= Tolerance Then
            Return
        End If
        Dim normal As New BridgeConeDesignPoint(x / length, y / length, z / length)
        target(rowA)(columnA).Add(normal)
        target(rowB)(columnB).Add(normal)
        target(rowC)(columnC).Add(normal)
    End Sub

    ''' <summary>
    ''' Builds a new grid with each node moved by its direction times offset; with offset 0 the
    ''' coordinates equal the source.
    ''' </summary>
    Private Shared Function OffsetGrid(
        source As List(Of List(Of BridgeConeDesignPoint)),
        directions As List(Of List(Of BridgeConeDesignPoint)),
        offset As Double) As List(Of List(Of BridgeConeDesignPoint))

        Dim result As New List(Of List(Of BridgeConeDesignPoint))()
        For row = 0 To source.Count - 1
            Dim list As New List(Of BridgeConeDesignPoint)()
            For column = 0 To source(row).Count - 1
                Dim point = source(row)(column)
                Dim direction = directions(row)(column)
                list.Add(New BridgeConeDesignPoint(
                         point.X + direction.X * offset,
                         point.Y + direction.Y * offset,
                         point.Z + direction.Z * offset))
            Next
            result.Add(list)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Moves each node against its direction by remaining; for the same directions this undoes
    ''' OffsetGrid apart from rounding.
    ''' </summary>
    Private Shared Function InsetGrid(
        finished As List(Of List(Of BridgeConeDesignPoint)),
        directions As List(Of List(Of BridgeConeDesignPoint)),
        remaining As Double) As List(Of List(Of BridgeConeDesignPoint))

        Dim result As New List(Of List(Of BridgeConeDesignPoint))()
        For row = 0 To finished.Count - 1
            Dim list As New List(Of BridgeConeDesignPoint)()
            For column = 0 To finished(row).Count - 1
                Dim point = finished(row)(column)
                Dim direction = directions(row)(column)
                list.Add(New BridgeConeDesignPoint(
                         point.X - direction.X * remaining,
                         point.Y - direction.Y * remaining,
                         point.Z - direction.Z * remaining))
            Next
            result.Add(list)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Creates new outer and row lists holding the same point values, so adding, removing or
    ''' replacing entries in the result leaves the source lists unchanged.
    ''' </summary>
    Private Shared Function CloneGrid(
        source As List(Of List(Of BridgeConeDesignPoint))) _
        As List(Of List(Of BridgeConeDesignPoint))
        Return source.Select(Function(row) row.ToList()).ToList()
    End Function

    ''' <summary>
    ''' On unit normals this is the cosine of the angle between them, which the near-duplicate test
    ''' in CreateOffsetDirections compares.
    ''' </summary>
    Private Shared Function Dot(
        first As BridgeConeDesignPoint, second As BridgeConeDesignPoint) As Double
        Return first.X * second.X + first.Y * second.Y + first.Z * second.Z
    End Function

    ''' <summary>
    ''' Scales x, y and z in place to unit length. A vector no longer than Tolerance, such as
    ''' normals that cancel out, raises an exception with the caller's message.
    ''' </summary>
    Private Shared Sub Normalize(
        ByRef x As Double, ByRef y As Double, ByRef z As Double, message As String)

        Dim length = Math.Sqrt(x * x + y * y + z * z)
        If length <= Tolerance Then
            Throw New InvalidOperationException(message)
        End If
        x /= length
        y /= length
        z /= length
    End Sub

    ''' <summary>
    ''' False for NaN and for either infinity; it guards inputs and every sum or product that could
    ''' overflow.
    ''' </summary>
    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

End Class
