' Builds a standard bridge cone slope that meets an actual nasadka attachment, and supplies the
' small checked vector and jet helpers it relies on. BuildStandardAttachedZeroProtection checks
' the inputs and resolves the cap reference. It then makes boundary rows, adds one exact row where
' each shelf taper ends, and builds every row as either a classic or a deformed section. Rows
' whose taper value is nonzero may get phase rows added, which forces a full rebuild. The finished
' rows fill a result of equal-width grids, breaklines, quantities, toe, protection and stairs, in
' that order. Every point these helpers create is checked coordinate by coordinate, and the
' caption names the quantity in any error message.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Numerics
Imports Topomatic.Dwg

Partial Public NotInheritable Class BridgeConeDesignGeometry

    ''' <summary>
    ''' Checks the point and both derivatives first, so even an inactive surface cannot carry bad
    ''' numbers. An inactive surface comes back with its flag False and a Nothing normal, so callers
    ''' must read the flag before using the normal. An active one gets its unit normal from
    ''' StandardAttachedUnitNormal, which uses the role sign.
    ''' </summary>
    Private Shared Function StandardAttachedSurface(ByVal point As BridgeConeDesignPoint,
                                                    ByVal dAlong As BridgeConeDesignPoint,
                                                    ByVal dTransverse As BridgeConeDesignPoint,
                                                    ByVal active As Boolean,
                                                    ByVal allowHorizontalNormal As Boolean,
                                                    ByVal roleSign As Double,
                                                    ByVal caption As String) _
        As BridgeConeStandardAttachedSurfaceJet
        StandardAttachedValidatePoint(point, caption)
        StandardAttachedValidatePoint(dAlong, caption & " — продольная производная")
        StandardAttachedValidatePoint(dTransverse, caption & " — поперечная производная")
        If Not active Then Return New BridgeConeStandardAttachedSurfaceJet(point, dAlong, dTransverse, False, Nothing)
        Dim normal As BridgeConeDesignPoint = StandardAttachedUnitNormal(dAlong, dTransverse, roleSign,
                                                                         allowHorizontalNormal, caption)
        Return New BridgeConeStandardAttachedSurfaceJet(point, dAlong, dTransverse, True, normal)
    End Function

    ''' <summary>
    ''' Takes the cross product dAlong × dTransverse, flipped by roleSign. Each input is first
    ''' divided by its largest absolute component, so every factor lies in [-1, 1] and the products
    ''' cannot overflow. Example: dAlong (2,0,0), dTransverse (0,4,0), roleSign 1 scale to (1,0,0)
    ''' and (0,1,0). That gives back 0, side 0, up 1, so the normal is (0,0,1). With roleSign -1, up
    ''' becomes -1 and the fold check throws.
    ''' </summary>
    Private Shared Function StandardAttachedUnitNormal(ByVal dAlong As BridgeConeDesignPoint,
                                                       ByVal dTransverse As BridgeConeDesignPoint,
                                                       ByVal roleSign As Double,
                                                       ByVal allowHorizontalNormal As Boolean,
                                                       ByVal caption As String) _
        As BridgeConeDesignPoint
        Dim alongScale As Double = StandardAttachedMaximumAbs(dAlong)
        Dim transverseScale As Double = StandardAttachedMaximumAbs(dTransverse)
        ' A zero scale means one derivative is the zero vector: there is no tangent plane, and the
        ' division below would yield NaN.
        If alongScale = 0.0R OrElse transverseScale = 0.0R Then _
            Throw New InvalidDataException(caption & " вырождена.")
        Dim ax As Double = dAlong.X / alongScale
        Dim ay As Double = dAlong.Y / alongScale
        Dim az As Double = dAlong.Z / alongScale
        Dim bx As Double = dTransverse.X / transverseScale
        Dim by As Double = dTransverse.Y / transverseScale
        Dim bz As Double = dTransverse.Z / transverseScale
        ' back, side and up are the X, Y and Z components of the cross product, in that order.
        Dim back As Double = roleSign * (ay * bz - az * by)
        Dim side As Double = roleSign * (az * bx - ax * bz)
        Dim up As Double = roleSign * (ax * by - ay * bx)
        ' A zero largest component means the two scaled derivatives are parallel, so no plane and
        ' no normal exist.
        Dim scale As Double = Math.Max(Math.Abs(back), Math.Max(Math.Abs(side), Math.Abs(up)))
        If Not StandardIsFinite(scale) OrElse scale = 0.0R Then _
            Throw New InvalidDataException(caption & " не имеет определимой нормали.")
        ' The normal must point upward. When horizontal normals are allowed, up = 0 passes, and so
        ' does an up within StandardTiny below 0, which is what rounding leaves of a vertical
        ' surface; otherwise it must be strictly positive. A downward normal means the surface
        ' folds inward.
        If (allowHorizontalNormal AndAlso up < -StandardTiny) OrElse
           (Not allowHorizontalNormal AndAlso up <= 0.0R) Then _
            Throw New InvalidDataException(caption & " складывается внутрь типового конуса.")
        ' Dividing by the largest component leaves one component at exactly ±1. The squared sum
        ' then lies between 1 and 3, so the square root cannot overflow or underflow.
        back /= scale
        side /= scale
        up /= scale
        Dim length As Double = Math.Sqrt(back * back + side * side + up * up)
        If Not StandardIsFinite(length) OrElse length = 0.0R Then _
            Throw New InvalidDataException(caption & " не имеет определимой нормали.")
        Return StandardAttachedPoint(back / length, side / length, up / length, caption & " — единичная нормаль")
    End Function

    ''' <summary>
    ''' Fractions of exactly 0 and 1 return the endpoint unchanged. Otherwise first + 1 × (second −
    ''' first) could differ from second by rounding, and shared points would no longer match bit for
    ''' bit. Other fractions are not clamped, so a value outside [0, 1] extrapolates along the line.
    ''' </summary>
    Private Shared Function StandardAttachedInterpolateExact(ByVal first As BridgeConeDesignPoint,
                                                             ByVal second As BridgeConeDesignPoint,
                                                             ByVal fraction As Double,
                                                             ByVal caption As String) _
        As BridgeConeDesignPoint
        If fraction = 0.0R Then Return first
        If fraction = 1.0R Then Return second
        Return StandardAttachedPoint(first.X + fraction * (second.X - first.X),
                                     first.Y + fraction * (second.Y - first.Y),
                                     first.Z + fraction * (second.Z - first.Z),
                                     caption)
    End Function

    ''' <summary>
    ''' Gives source + factor × direction, with each resulting coordinate checked under the caption.
    ''' </summary>
    Private Shared Function StandardAttachedAddScaled(ByVal source As BridgeConeDesignPoint,
                                                      ByVal direction As BridgeConeDesignPoint,
                                                      ByVal factor As Double,
                                                      ByVal caption As String) _
        As BridgeConeDesignPoint
        Return StandardAttachedPoint(source.X + factor * direction.X, source.Y + factor * direction.Y,
                                     source.Z + factor * direction.Z, caption)
    End Function

    ''' <summary>
    ''' Does the same subtraction as StandardAttachedPointFromDifference but skips the coordinate
    ''' check, and needs no caption.
    ''' </summary>
    Private Shared Function StandardAttachedSubtract(ByVal first As BridgeConeDesignPoint,
                                                     ByVal second As BridgeConeDesignPoint) _
        As BridgeConeDesignPoint
        Return New BridgeConeDesignPoint(first.X - second.X, first.Y - second.Y, first.Z - second.Z)
    End Function

    Private Shared Function StandardAttachedPointFromDifference(ByVal first As BridgeConeDesignPoint,
                                                                ByVal second As BridgeConeDesignPoint,
                                                                ByVal caption As String) _
        As BridgeConeDesignPoint
        Return StandardAttachedPoint(first.X - second.X, first.Y - second.Y, first.Z - second.Z, caption)
    End Function

    ''' <summary>
    ''' Components whose delta is exactly zero keep the source coordinate as it is. That also keeps
    ''' the sign of a -0.0, which adding +0.0 would turn into +0.0. An all-zero delta returns the
    ''' source without re-checking it.
    ''' </summary>
    Private Shared Function StandardAttachedAddDeltaExact(ByVal source As BridgeConeDesignPoint,
                                                          ByVal delta As BridgeConeDesignPoint,
                                                          ByVal caption As String) _
        As BridgeConeDesignPoint
        If StandardAttachedExactZero(delta) Then Return source
        Return StandardAttachedPoint(If(delta.X = 0.0R, source.X, source.X + delta.X),
                                     If(delta.Y = 0.0R, source.Y, source.Y + delta.Y),
                                     If(delta.Z = 0.0R, source.Z, source.Z + delta.Z), caption)
    End Function

    ''' <summary>
    ''' Every checked point created in this file passes through here. The X, Y or Z suffix on the
    ''' caption names the coordinate that failed.
    ''' </summary>
    Private Shared Function StandardAttachedPoint(ByVal x As Double, ByVal y As Double, ByVal z As Double,
                                                  ByVal caption As String) _
        As BridgeConeDesignPoint
        StandardRequireSafeCoordinate(x, caption & " X")
        StandardRequireSafeCoordinate(y, caption & " Y")
        StandardRequireSafeCoordinate(z, caption & " Z")
        Return New BridgeConeDesignPoint(x, y, z)
    End Function

    ''' <summary>
    ''' Math.Max returns NaN if any component is NaN, so a NaN or infinite component fails the
    ''' finiteness test and throws instead of reaching a later division.
    ''' </summary>
    Private Shared Function StandardAttachedMaximumAbs(ByVal value As BridgeConeDesignPoint) _
        As Double
        Dim scale As Double = Math.Max(Math.Abs(value.X), Math.Max(Math.Abs(value.Y), Math.Abs(value.Z)))
        If Not StandardIsFinite(scale) Then _
            Throw New InvalidDataException("Производная поверхности содержит недопустимое число.")
        Return scale
    End Function

    ''' <summary>
    ''' Compares exactly with no tolerance; -0.0 counts as zero because -0.0 = 0.0 is True.
    ''' </summary>
    Private Shared Function StandardAttachedExactZero(ByVal value As BridgeConeDesignPoint) As Boolean
        Return value.X = 0.0R AndAlso value.Y = 0.0R AndAlso value.Z = 0.0R
    End Function

    ''' <summary>
    ''' Left and Front sections keep the cross-product orientation (+1), and Right sections flip it
    ''' (-1) so that mirrored derivatives still give an upward normal. Any other role is rejected.
    ''' </summary>
    Private Shared Function StandardAttachedRoleSign(ByVal role As BridgeConeDesignSectionRole) _
        As Double
        Select Case role
            Case BridgeConeDesignSectionRole.Left, BridgeConeDesignSectionRole.Front
                Return 1.0R

            Case BridgeConeDesignSectionRole.Right
                Return -1.0R

            Case Else
                Throw New InvalidDataException("Роль сечения типового конуса недопустима.")
        End Select
    End Function

    ''' <summary>
    ''' Checks all five parts of the baseline jet under fixed captions, so an error names the
    ''' offending derivative.
    ''' </summary>
    Private Shared Sub StandardAttachedValidateBaseline(ByVal value As BridgeConeStandardBaselineJet)
        StandardAttachedValidatePoint(value.Point, "Исходная точка типового конуса")
        StandardAttachedValidatePoint(value.D1, "Первая производная исходной точки")
        StandardAttachedValidatePoint(value.D2, "Вторая производная исходной точки")
        StandardAttachedValidatePoint(value.DDepth, "Производная исходной точки по глубине")
        StandardAttachedValidatePoint(value.D1Depth, "Смешанная производная исходной точки")
    End Sub

    ''' <summary>
    ''' Checks the direction value and its first two derivatives.
    ''' </summary>
    Private Shared Sub StandardAttachedValidateDirection(ByVal value As BridgeConeStandardDirectionJet)
        StandardAttachedValidatePoint(value.Value, "Направление готовой поверхности")
        StandardAttachedValidatePoint(value.D1, "Первая производная направления готовой поверхности")
        StandardAttachedValidatePoint(value.D2, "Вторая производная направления готовой поверхности")
    End Sub

    ''' <summary>
    ''' Same checks as the baseline version, but the caller supplies the caption and each derivative
    ''' adds its own suffix.
    ''' </summary>
    Private Shared Sub StandardAttachedValidateFinished(ByVal value As BridgeConeStandardFinishedBaselineJet,
                                                        ByVal caption As String)
        StandardAttachedValidatePoint(value.Point, caption)
        StandardAttachedValidatePoint(value.D1, caption & " — первая производная")
        StandardAttachedValidatePoint(value.D2, caption & " — вторая производная")
        StandardAttachedValidatePoint(value.DDepth, caption & " — производная по глубине")
        StandardAttachedValidatePoint(value.D1Depth, caption & " — смешанная производная")
    End Sub

    ''' <summary>
    ''' Checks the continuation of the front boundary together with its first and second
    ''' derivatives.
    ''' </summary>
    Private Shared Sub StandardAttachedValidateCurve(ByVal value As BridgeConeStandardCurveJet2)
        StandardAttachedValidatePoint(value.Point, "Продолжение передней границы")
        StandardAttachedValidatePoint(value.D1, "Первая производная продолжения передней границы")
        StandardAttachedValidatePoint(value.D2, "Вторая производная продолжения передней границы")
    End Sub

    ''' <summary>
    ''' The taper coefficient must be finite and lie in [0, 1]; how its derivatives are checked
    ''' depends on Position. Example: a Start position with value 0.9, or with value 1 and D1 0.2,
    ''' throws. An Interior position with value 0.4 and any finite derivatives passes.
    ''' </summary>
    Private Shared Sub StandardAttachedValidateScalar(ByVal value As BridgeConeStandardScalarJet2)
        StandardRequireSafeCoordinate(value.Value, "Коэффициент схода полки")
        StandardRequireSafeCoordinate(value.D1, "Первая производная коэффициента схода полки")
        StandardRequireSafeCoordinate(value.D2, "Вторая производная коэффициента схода полки")
        If value.Value < 0.0R OrElse value.Value > 1.0R Then _
            Throw New InvalidDataException("Коэффициент схода полки должен быть от нуля до единицы.")
        Select Case value.Position
            Case BridgeConeStandardTaperPosition.Unspecified
                ' When no position is given, a value sitting exactly at 0 or 1 is treated as an
                ' end of the taper, so its derivatives must be zero. Values strictly between 0 and
                ' 1 pass with any derivatives.
                If (value.Value = 0.0R OrElse value.Value = 1.0R) AndAlso
                   (value.D1 <> 0.0R OrElse value.D2 <> 0.0R) Then _
                    Throw New InvalidDataException("Производные коэффициента схода на конце должны быть равны нулю.")

            Case BridgeConeStandardTaperPosition.Start
                If value.Value <> 1.0R OrElse value.D1 <> 0.0R OrElse value.D2 <> 0.0R Then _
                    Throw New InvalidDataException("Начало схода полки задано противоречиво.")

            Case BridgeConeStandardTaperPosition.End
                If value.Value <> 0.0R OrElse value.D1 <> 0.0R OrElse value.D2 <> 0.0R Then _
                    Throw New InvalidDataException("Конец схода полки задан противоречиво.")

            ' Interior positions need only the range and finiteness checks already done above.
            Case BridgeConeStandardTaperPosition.Interior
                Return

            Case Else
                Throw New InvalidDataException("Положение схода полки задано неверно.")
        End Select
    End Sub

    Private Shared Sub StandardAttachedValidatePoint(ByVal value As BridgeConeDesignPoint, ByVal caption As String)
        StandardRequireSafeCoordinate(value.X, caption & " X")
        StandardRequireSafeCoordinate(value.Y, caption & " Y")
        StandardRequireSafeCoordinate(value.Z, caption & " Z")
    End Sub

    ''' <summary>
    ''' Runs in a fixed order, and later steps depend on earlier ones. Rows must exist before they
    ''' are built. Built rows must be padded before the grids are filled. Quantities are computed
    ''' before the toe is added. Stairs come last because they read the finished result.
    ''' </summary>
    Friend Shared Function BuildStandardAttachedZeroProtection(ByVal parameters As BridgeConeEndDesignParameters,
                                                               ByVal reference As BridgeConeStandardReference,
                                                               ByVal attachment As BridgeConeNasadkaAttachment,
                                                               ByVal boundaryStep As Double,
                                                               ByVal radialSegmentCount As Integer,
                                                               ByVal maxRayLength As Double,
                                                               ByVal daylightTolerance As Double,
                                                               ByVal terrain As BridgeConeTerrainSampler,
                                                               Optional ByVal terrainProfile As _
                                                               BridgeConeTerrainProfileSampler = Nothing) _
        As BridgeConeDesignGeometryResult
        ' The shared standard-cone checks run first; the trailing True selects their attached-cone
        ' behaviour.
        StandardValidateInputs(parameters, reference, boundaryStep, radialSegmentCount, maxRayLength,
                               daylightTolerance, terrain, terrainProfile, True)
        StandardAttachedValidateBuilderInputs(parameters, attachment)
        Dim connection As BridgeConeNasadkaConnectionParameters = parameters.NasadkaConnection
        Dim calculation As BridgeConeStandardCalculationResult =
            BridgeConeStandardCalculator.Calculate(parameters.StandardDesign)
        Dim context As BridgeConeStandardEvaluationContext = CreateStandardEvaluationContext(parameters, reference)
        ' The cap is resolved with the finished drop and a tolerance no larger than 1e-9, whatever
        ' daylightTolerance is.
        Dim cap As BridgeConeStandardActualCapReference =
            ResolveStandardActualCapReference(context, attachment, connection.FinishedDrop, 0.0R,
                                              Math.Min(daylightTolerance, 0.000000001R), 4097)
        ' A taper exactly as long as the arc is allowed. StandardAttachedInsertTaperRow then adds
        ' no row for that arc.
        If connection.LeftTaperLength > cap.LeftArc.Length Then
            Throw New InvalidDataException(
                "Левая длина схода полки превышает доступную длину левой дуги B0.")
        End If
        If connection.RightTaperLength > cap.RightArc.Length Then
            Throw New InvalidDataException(
                "Правая длина схода полки превышает доступную длину правой дуги B0.")
        End If

        Dim rows As List(Of StandardBoundaryRow) = StandardBuildBoundaryRows(parameters.StandardDesign,
                                                                             calculation, boundaryStep,
                                                                             parameters.StandardSideExtension)
        ' Adds a row at the exact arc position where each taper ends, so the mesh has a section
        ' exactly where the taper reaches zero.
        StandardAttachedInsertTaperRow(rows, StandardBoundaryKind.LeftArc, cap.LeftArc, connection.LeftTaperLength)
        StandardAttachedInsertTaperRow(rows, StandardBoundaryKind.RightArc, cap.RightArc, connection.RightTaperLength)
        If rows.Count < 4 Then _
            Throw New InvalidOperationException("Недостаточно строк для построения типового конуса с насадкой.")
        ' Computed in Long so a large segment count cannot overflow Integer. Example: 8 radial
        ' segments and 2 tiers give 3 + 8 × 5 = 43.
        Dim trianglePatchCount As Long = 3L + CLng(radialSegmentCount) *
                                          CLng(calculation.Tiers.Count + 3)
        Dim columns As Integer = calculation.Tiers.Count + 1
        StandardRequireNodeBudget(rows.Count, trianglePatchCount, "Сетка типового откоса с насадкой")
        BridgeConeProtectionGeometry.ValidateStandardAllocationBudget(rows.Count, trianglePatchCount, 0,
                                                                      columns)
        ' Starts empty, so on the first build every deformed row gets phase index -1.
        ' StandardAttachedInsertPhaseRows may fill it for the rebuild.
        Dim columnsByRow As New Dictionary(Of StandardBoundaryRow, Integer)()
        Dim builtColumnCount As Integer = 0
        Dim builtRows As List(Of StandardAttachedBuiltRow) =
            StandardAttachedBuildRows(rows, columnsByRow, parameters, reference, calculation, context,
                                      cap, connection, radialSegmentCount, maxRayLength, daylightTolerance,
                                      terrain, terrainProfile, builtColumnCount)
        ' Returns True when phase rows were inserted. The row count has then grown, so both
        ' budgets are checked again and every row is rebuilt, not just the new ones.
        If StandardAttachedInsertPhaseRows(rows, columnsByRow, builtRows, parameters, calculation, context,
                                           cap, connection, daylightTolerance, terrain) Then
            StandardRequireNodeBudget(rows.Count, trianglePatchCount, "Сетка типового откоса с насадкой")
            BridgeConeProtectionGeometry.ValidateStandardAllocationBudget(rows.Count, trianglePatchCount, 0,
                                                                          columns)
            builtRows = StandardAttachedBuildRows(rows, columnsByRow, parameters, reference, calculation,
                                                  context, cap, connection, radialSegmentCount,
                                                  maxRayLength, daylightTolerance, terrain,
                                                  terrainProfile, builtColumnCount)
        End If
        ' The budgets are checked a final time against the widest built row, which is the column
        ' count the grid will actually have.
        StandardRequireNodeBudget(rows.Count, builtColumnCount, "Сетка типового откоса с насадкой")
        BridgeConeProtectionGeometry.ValidateStandardAllocationBudget(rows.Count, builtColumnCount, 0, columns)
        Dim result As New BridgeConeDesignGeometryResult() _
            With {.Parameters = parameters,
                  .StandardCalculation = calculation,
                  .DaylightTolerance = daylightTolerance,
                  .DiscretizationNote = "Типовой конус построен по фактической насадке; линия подошвы найдена на первом контакте с основанием."}
        StandardPopulateCrestMetadata(result, parameters.StandardDesign, reference, calculation, rows)

        ' Rows shorter than the widest one are padded by repeating their last point and ground
        ' value, so the grid is rectangular. Example: a 5-point row with builtColumnCount 7 gets
        ' its last point twice more. Daylight takes the last point and the finished crest the
        ' first.
        For Each row As StandardAttachedBuiltRow In builtRows
            Do While row.Points.Count < builtColumnCount
                row.Points.Add(row.Points(row.Points.Count - 1))
                row.Ground.Add(row.Ground(row.Ground.Count - 1))
            Loop
            result.DesignGrid.Add(row.Points)
            result.GroundGrid.Add(row.Ground)
            result.Daylight.Add(row.Points(row.Points.Count - 1))
            result.FinishedCrest.Add(row.Points(0))
        Next
        StandardAttachedValidateCells(result.DesignGrid, rows, builtRows)
        ' A row adds a point to the breakline only when its upper outer point was reached. The
        ' second function tells the helper whether that point lies inside the row's own points.
        StandardAttachedPopulateReachedBreakline(result.TierBreaklines, builtRows,
                                                 Function(row As StandardAttachedBuiltRow) _
                                                    If(row.UpperOuterReached,
                                                       New Nullable(Of BridgeConeDesignPoint)(row.UpperOuter),
                                                       New Nullable(Of BridgeConeDesignPoint)()),
                                                 Function(row As StandardAttachedBuiltRow) _
                                                    StandardAttachedContainsInternalPoint(row.Points,
                                                                                          row.UpperOuter))
        ' Covers tiers 0 through Tiers.Count − 3. Four tiers give breaklines for tiers 0 and 1;
        ' with fewer than three tiers the loop does not run.
        For tier As Integer = 0 To calculation.Tiers.Count - 3
            StandardAttachedPopulateReachedBreakline(result.TierBreaklines, builtRows,
                                                     Function(row As StandardAttachedBuiltRow) _
                                                        If(row.TierOuterReached(tier),
                                                           New Nullable(Of BridgeConeDesignPoint)(row.TierOuters(tier)),
                                                           New Nullable(Of BridgeConeDesignPoint)()),
                                                     Function(row As StandardAttachedBuiltRow) _
                                                        StandardAttachedContainsInternalPoint(row.Points,
                                                                                              row.TierOuters(tier)))
        Next
        ' The fin points go to the berm breaklines, not the tier breaklines, under the same
        ' reached and inside checks.
        StandardAttachedPopulateReachedBreakline(result.BermBreaklines, builtRows,
                                                 Function(row As StandardAttachedBuiltRow) _
                                                    If(row.FinReached,
                                                       New Nullable(Of BridgeConeDesignPoint)(row.Fin),
                                                       New Nullable(Of BridgeConeDesignPoint)()),
                                                 Function(row As StandardAttachedBuiltRow) _
                                                    StandardAttachedContainsInternalPoint(row.Points, row.Fin))
        ' A shelf of zero width has no outer edge, so no shelf-outer data is added.
        If connection.ShelfWidth > 0.0R Then _
            StandardAttachedPopulateShelfOuter(result, builtRows)
        StandardBuildCoreGrids(result, parameters, reference, radialSegmentCount, terrain, rows)
        StandardSetSectionIndices(result, rows)
        ComputeQuantities(result)
        ' The toe and riprap are built only if a toe mode is set or a side treatment exists. They
        ' use samples taken from the daylight and crest lines and the boundary rows.
        If parameters.ToeMode <> BridgeConeDesignToeMode.None OrElse
           parameters.ToeSideTreatments.Count > 0 Then
            Dim toeSamples As List(Of BoundarySample) =
                StandardBuildToeSamples(result.Daylight, result.Crest, rows)
            BuildToeAndRiprap(result, parameters, toeSamples, terrain)
        End If
        ' Protection layers are always empty here, because StandardAttachedValidateBuilderInputs
        ' rejects any. The finished surface grid and volume estimate come from this call.
        result.ProtectionGeometry = BridgeConeProtectionGeometry.BuildStandard(result.DesignGrid, Nothing,
                                                                               parameters.ProtectionLayers,
                                                                               Nothing)
        result.FinishedSurfaceGrid = result.ProtectionGeometry.FinishedSurfaceGrid
        result.ProtectionVolumeEstimate = result.ProtectionGeometry.EstimatedVolume
        StandardPopulateSideExtensionResult(result, parameters, rows)
        ' Only enabled stairs are built. Each one reads the result as it stands after every step
        ' above.
        For Each stair As BridgeConeStairDesignParameters In parameters.Stairs.Where(Function(item) item.Enabled)
            result.StairGeometries.Add(BridgeConeStairGeometry.Build(stair, result, terrain))
        Next
        ' No deductions are applied in this path, so each net volume equals its gross counterpart.
        result.EarthworkNetVolume = result.EarthworkGrossVolume
        result.ConcreteToeNetVolume = result.ConcreteToeVolume
        result.RiprapNetVolume = result.RiprapVolume
        Return result
    End Function

    ''' <summary>
    ''' Rejects any setup this builder cannot handle. That means a disabled or missing connection,
    ''' no attachment, any protection layers, an enabled road transition, or an individual crest
    ''' path. It then checks the connection numbers. Both taper lengths must be finite and positive.
    ''' The drop and shelf width must be safe coordinates and not negative. The crossfall need only
    ''' be a safe coordinate.
    ''' </summary>
    Private Shared Sub StandardAttachedValidateBuilderInputs(ByVal parameters As BridgeConeEndDesignParameters,
                                                             ByVal attachment As BridgeConeNasadkaAttachment)
        Dim connection As BridgeConeNasadkaConnectionParameters = parameters.NasadkaConnection
        If connection Is Nothing OrElse Not connection.Enabled _
            Then Throw New InvalidDataException("Сопряжение типового конуса с насадкой не включено.")
        If attachment Is Nothing _
            Then Throw New InvalidDataException("Для сопряжения типового конуса нужна фактическая насадка.")
        If parameters.ProtectionLayers.Count > 0 Then _
            Throw New InvalidOperationException(
                      "Сопряжение типового конуса с насадкой пока допускает только пустой набор слоёв укрепления.")
        If parameters.StandardRoadTransition IsNot Nothing AndAlso
           parameters.StandardRoadTransition.Enabled Then _
            Throw New InvalidOperationException(
                      "Дорожное сопряжение несовместимо с фактической насадкой типового конуса.")
        If BridgeConeCrestPathGeometry.IsEnabled(parameters) Then _
            Throw New InvalidOperationException(
                      "Индивидуальный путь бровки несовместим с типовым конусом у фактической насадки.")
        StandardRequireSafeCoordinate(connection.FinishedDrop, "Понижение готовой поверхности")
        StandardRequireSafeCoordinate(connection.ShelfWidth, "Ширина полки")
        StandardRequireSafeCoordinate(connection.ShelfCrossfallPermille, "Поперечный уклон полки")
        RequireFinitePositive(connection.LeftTaperLength, "Левая длина схода")
        RequireFinitePositive(connection.RightTaperLength, "Правая длина схода")
        If connection.FinishedDrop < 0.0R OrElse connection.ShelfWidth < 0.0R Then _
            Throw New InvalidDataException("Понижение и ширина полки не могут быть отрицательными.")
    End Sub

    ''' <summary>
    ''' Turns the taper length into an arc angle with arc.Invert, then puts a single row at that
    ''' angle among the rows of the given kind. Nothing is inserted when the taper covers the whole
    ''' arc, or when a row of that kind already lies within StandardTiny of the target. A row is
    ''' never added past StandardMaximumBoundaryRows.
    ''' </summary>
    Private Shared Sub StandardAttachedInsertTaperRow(ByVal rows As List(Of StandardBoundaryRow),
                                                      ByVal kind As StandardBoundaryKind,
                                                      ByVal arc As BridgeConeStandardFinishedB0Arc,
                                                      ByVal taperLength As Double)
        If taperLength >= arc.Length Then Return
        Dim targetTheta As Double = arc.Invert(taperLength)
        For index As Integer = 0 To rows.Count - 1
            Dim row As StandardBoundaryRow = rows(index)
            If row.Kind = kind AndAlso Math.Abs(row.Theta - targetTheta) <= StandardTiny Then Return
        Next
        If rows.Count >= StandardMaximumBoundaryRows Then _
            Throw New InvalidOperationException(
                      "Граница типового конуса с точкой схода превышает 4096 строк.")
        ' FindIndex returns -1 when no row has this kind, so Math.Max moves the search start to 0.
        Dim firstOfKind As Integer = Math.Max(0, rows.FindIndex(Function(row As StandardBoundaryRow) _
                                                                    row.Kind = kind))
        ' The left arc rows run up in Theta and the right arc rows run down, so the row goes before
        ' the first one that reaches the target in its own arc's direction.
        Dim insertIndex As Integer = rows.FindIndex(firstOfKind, Function(row As StandardBoundaryRow) _
                                                        row.Kind <> kind OrElse
                                                        If(kind = StandardBoundaryKind.RightArc,
                                                           row.Theta <= targetTheta,
                                                           row.Theta >= targetTheta))
        ' -1 means every row from the first of this kind onward is of this kind and short of the
        ' target, so no insertion point was found.
        If insertIndex < 0 Then _
            Throw New InvalidOperationException(
                      "Не удалось вставить точную строку схода полки.")
        ' The new row has only its kind and angle set; both remaining fields are zero.
        rows.Insert(insertIndex, New StandardBoundaryRow(kind, targetTheta, 0.0R, 0.0R))
    End Sub

    ''' <summary>
    ''' Builds every boundary row from scratch, in order. A row whose taper value is exactly zero
    ''' gets a classic section. Any other row gets a deformed section, using its phase index from
    ''' the dictionary or -1 if it has none. columnCount is reset and then raised to the widest row.
    ''' Example: rows of 5, 7 and 6 points give 7, even on a rebuild after a wider earlier pass.
    ''' </summary>
    Private Shared Function StandardAttachedBuildRows(ByVal rows As List(Of StandardBoundaryRow),
                                                      ByVal phaseRows As Dictionary(Of StandardBoundaryRow, Integer),
                                                      ByVal parameters As BridgeConeEndDesignParameters,
                                                      ByVal reference As BridgeConeStandardReference,
                                                      ByVal calculation As BridgeConeStandardCalculationResult,
                                                      ByVal context As BridgeConeStandardEvaluationContext,
                                                      ByVal cap As BridgeConeStandardActualCapReference,
                                                      ByVal connection As BridgeConeNasadkaConnectionParameters,
                                                      ByVal radialSegmentCount As Integer,
                                                      ByVal maxRayLength As Double,
                                                      ByVal tolerance As Double,
                                                      ByVal terrain As BridgeConeTerrainSampler,
                                                      ByVal terrainProfile As BridgeConeTerrainProfileSampler,
                                                      ByRef columnCount As Integer) _
        As List(Of StandardAttachedBuiltRow)
        Dim result As New List(Of StandardAttachedBuiltRow)(rows.Count)
        columnCount = 0
        For Each row As StandardBoundaryRow In rows
            Dim taper As BridgeConeStandardScalarJet2 =
                StandardAttachedTaper(row, cap, connection, tolerance)
            Dim built As StandardAttachedBuiltRow
            If taper.Value = 0.0R Then
                built = StandardAttachedBuildClassicRow(parameters, reference, calculation, connection, row,
                                                        radialSegmentCount, maxRayLength, tolerance,
                                                        terrain, terrainProfile)
            Else
                Dim phaseRow As Integer = -1
                Dim resolvedPhase As Integer
                If phaseRows.TryGetValue(row, resolvedPhase) Then phaseRow = resolvedPhase
                built = StandardAttachedBuildDeformedRow(parameters, reference, calculation, context, cap,
                                                         connection, row, taper, radialSegmentCount,
                                                         maxRayLength, tolerance, terrain, terrainProfile,
                                                         phaseRow)
            End If
            result.Add(built)
            columnCount = Math.Max(columnCount, built.Points.Count)
        Next
        Return result
    End Function
End Class
