' Builds a cone with the requested parameters and, when terrain coverage is insufficient, rebuilds
' it once at a constant fallback elevation. Run hands the builder a JSON round-trip copy, so the
' requested parameters stay unchanged as the reported baseline. On
' BridgeConeTerrainCoverageException, if the cone uses the terrain surface, allows fallback and
' has no strict-terrain stair, a second copy is switched to ConstantElevation. That copy has its
' road-transition ends set to the fallback elevation and exact TIN toe fitting downgraded to a
' sampled grid, and is then built again. ApplyResolution stamps whichever result is returned with
' the parameters actually used and a resolution record carrying any warning.
Imports System.Globalization
Imports System.IO
Imports Newtonsoft.Json

Friend NotInheritable Class BridgeConeTerrainFallback

    Private Sub New()
    End Sub

    ''' <summary>
    ''' buildAttempt is called at most twice; exceptions other than the coverage exception from the
    ''' first call, and any exception from the second call, propagate unchanged.
    ''' </summary>
    Friend Shared Function Run(requestedCone As BridgeConeEndDesignParameters,
                               buildAttempt As Func(Of BridgeConeEndDesignParameters, BridgeConeDesignGeometryResult)) As BridgeConeDesignGeometryResult
        If requestedCone Is Nothing Then
            Throw New ArgumentNullException("requestedCone")
        End If
        If buildAttempt Is Nothing Then
            Throw New ArgumentNullException("buildAttempt")
        End If
        ' The fallback elevation is validated before any build, so a non-finite value fails even
        ' when terrain coverage would have sufficed.
        If requestedCone.GroundMode = BridgeConeDesignGroundMode.TerrainSurface AndAlso
           requestedCone.AllowTerrainFallback AndAlso
           Not IsFinite(requestedCone.GroundElevation) Then
            Throw New InvalidDataException("Резервная отметка основания должна быть конечным числом.")
        End If

        Dim result As BridgeConeDesignGeometryResult
        ' Each attempt gets its own copy, so changes the builder makes to the first copy cannot
        ' leak into the fallback copy.
        Dim attemptCone As BridgeConeEndDesignParameters = CloneCone(requestedCone)
        Try
            Dim attemptResult As BridgeConeDesignGeometryResult = buildAttempt(attemptCone)
            ApplyResolution(attemptResult, requestedCone, attemptCone, Nothing, Nothing)
            result = attemptResult
        Catch coverage As BridgeConeTerrainCoverageException
            If requestedCone.GroundMode <> BridgeConeDesignGroundMode.TerrainSurface OrElse
               Not requestedCone.AllowTerrainFallback Then
                ' A bare Throw rethrows the coverage exception with its original stack trace when
                ' fallback is not allowed.
                Throw
            End If

            Dim strictStair As BridgeConeStairDesignParameters = StrictTerrainStair(requestedCone)
            If strictStair IsNot Nothing Then
                ' A strict-terrain stair blocks the fallback entirely; the coverage exception
                ' becomes the inner exception for diagnosis.
                Throw New InvalidOperationException(ConeCaption(requestedCone) &
                                                    ": резервная отметка не может быть применена, пока включена лестница «" &
                                                    If(strictStair.Name, String.Empty) &
                                                    "» со строгой привязкой к ЦМР.", coverage)
            End If

            Dim fallbackCone As BridgeConeEndDesignParameters = CloneCone(requestedCone)
            fallbackCone.GroundMode = BridgeConeDesignGroundMode.ConstantElevation
            ' Sets the Z of the road transition's first and last target-section points to the
            ' fallback elevation; it returns False when there is no enabled transition.
            Dim rebased As Boolean = RebaseRoadTransitionDaylights(fallbackCone, requestedCone.GroundElevation)
            If fallbackCone.ToeTerrainConformanceMode = BridgeConeToeTerrainConformanceMode.ExactTinFacets Then
                fallbackCone.ToeTerrainConformanceMode = BridgeConeToeTerrainConformanceMode.SampledGrid
            End If

            Dim fallbackResult As BridgeConeDesignGeometryResult = buildAttempt(fallbackCone)
            Dim warning As String = ConeCaption(requestedCone) &
                                    ": ЦМР не покрывает требуемую область (" &
                                    CoverageWarningMessage(coverage) &
                                    "); весь конус построен по резервной отметке " &
                                    requestedCone.GroundElevation.ToString("0.###", CultureInfo.InvariantCulture) &
                                    " м."
            ' The fallback copy started with the requested mode, so this holds exactly when the
            ' requested mode was ExactTinFacets.
            If requestedCone.ToeTerrainConformanceMode = BridgeConeToeTerrainConformanceMode.ExactTinFacets AndAlso
               fallbackCone.ToeTerrainConformanceMode = BridgeConeToeTerrainConformanceMode.SampledGrid Then
                warning &= " Точное сопряжение подошвы с ЦМР заменено дискретной сеткой."
            End If
            If rebased Then
                warning &= " Крайние точки подошвы целевого сечения дорожного сопряжения согласованы с резервной отметкой."
            End If

            ' A non-null reason is what marks the record as a fallback and fills in
            ' FallbackElevation.
            ApplyResolution(fallbackResult, requestedCone, fallbackCone, coverage.Reason, warning)
            result = fallbackResult
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Replaces the enum name inside the exception message with a readable description, so
    ''' "missing: ProfileMissing" becomes "missing: профиль ЦМР отсутствует"; a blank message yields
    ''' the description alone, and unknown reasons get a generic description.
    ''' </summary>
    Private Shared Function CoverageWarningMessage(coverage As BridgeConeTerrainCoverageException) As String
        Dim reasonName As String = coverage.Reason.ToString()
        Dim description As String

        Select Case coverage.Reason
            Case BridgeConeTerrainCoverageReason.PointOutsideSurface
                description = "точка находится вне покрытия ЦМР"
            Case BridgeConeTerrainCoverageReason.ProfileMissing
                description = "профиль ЦМР отсутствует"
            Case BridgeConeTerrainCoverageReason.ProfileStartNotCovered
                description = "начало профиля не покрыто ЦМР"
            Case BridgeConeTerrainCoverageReason.ProfileEndsBeforeContact
                description = "профиль ЦМР заканчивается до контакта"
            Case BridgeConeTerrainCoverageReason.ExactFacetCoverageMissing
                description = "точная полоса подошвы не покрыта ЦМР"
            Case Else
                description = "недостаточное покрытие ЦМР"
        End Select

        Dim message As String = If(coverage.Message, String.Empty).Trim()
        If message.Length = 0 Then
            Return description
        End If
        Return message.Replace(reasonName, description)
    End Function

    Private Shared Sub ApplyResolution(result As BridgeConeDesignGeometryResult,
                                       requested As BridgeConeEndDesignParameters,
                                       effective As BridgeConeEndDesignParameters,
                                       reason As BridgeConeTerrainCoverageReason?,
                                       warning As String)
        If result Is Nothing Then
            Throw New InvalidOperationException("Построение конуса не вернуло геометрию.")
        End If

        ' Parameters becomes the effective copy, so consumers see the ground and toe modes that
        ' were actually built rather than those requested.
        result.Parameters = effective
        result.TerrainResolution = New BridgeConeTerrainResolution With {
            .RequestedGroundMode = requested.GroundMode,
            .EffectiveGroundMode = effective.GroundMode,
            .RequestedToeMode = requested.ToeTerrainConformanceMode,
            .EffectiveToeMode = effective.ToeTerrainConformanceMode,
            .UsedFallback = reason.HasValue,
            .Reason = reason,
            .FallbackElevation = If(reason.HasValue, New Double?(requested.GroundElevation), Nothing),
            .Warning = If(warning, String.Empty)
        }
    End Sub

    ''' <summary>
    ''' Returns the first enabled free-plan stair of the Stair construction type with strict terrain
    ''' vertical mode; null entries are skipped, and a null Stairs list yields Nothing.
    ''' </summary>
    Private Shared Function StrictTerrainStair(cone As BridgeConeEndDesignParameters) As BridgeConeStairDesignParameters
        If cone.Stairs Is Nothing Then
            Return Nothing
        End If

        Return cone.Stairs.FirstOrDefault(Function(stair) stair IsNot Nothing AndAlso
                                              stair.Enabled AndAlso
                                              stair.PlacementMode = BridgeConeStairPlacementMode.FreePlan AndAlso
                                              stair.ConstructionType = BridgeConeStairConstructionType.Stair AndAlso
                                              stair.VerticalMode = BridgeConeStairVerticalMode.StrictTerrainSurface)
    End Function

    Private Shared Function CloneCone(source As BridgeConeEndDesignParameters) As BridgeConeEndDesignParameters
        ' Replace makes the deserializer build new collections instead of appending to ones a
        ' constructor may pre-fill, so lists are not duplicated in the copy.
        Return JsonConvert.DeserializeObject(Of BridgeConeEndDesignParameters)(
            JsonConvert.SerializeObject(source, Formatting.None),
            New JsonSerializerSettings With {.ObjectCreationHandling = ObjectCreationHandling.Replace})
    End Function

    Private Shared Function RebaseRoadTransitionDaylights(cone As BridgeConeEndDesignParameters, elevation As Double) As Boolean
        Dim transition As BridgeConeStandardRoadTransitionParameters = cone.StandardRoadTransition
        If transition Is Nothing OrElse Not transition.Enabled Then
            Return False
        End If

        ' Needs at least two points with non-null ends; interior points are never inspected or
        ' changed.
        If transition.TargetSection Is Nothing OrElse
           transition.TargetSection.Count < 2 OrElse
           transition.TargetSection(0) Is Nothing OrElse
           transition.TargetSection(transition.TargetSection.Count - 1) Is Nothing Then
            Throw New InvalidDataException("Целевое сечение дорожного сопряжения не задано.")
        End If

        Dim firstPoint As BridgeConeRoadTransitionPoint = transition.TargetSection(0)
        Dim lastPoint As BridgeConeRoadTransitionPoint = transition.TargetSection(transition.TargetSection.Count - 1)
        If Not IsFinite(firstPoint.X) OrElse Not IsFinite(firstPoint.Y) OrElse Not IsFinite(firstPoint.Z) OrElse
           Not IsFinite(lastPoint.X) OrElse Not IsFinite(lastPoint.Y) OrElse Not IsFinite(lastPoint.Z) Then
            Throw New InvalidDataException("Крайние точки целевого сечения дорожного сопряжения недопустимы.")
        End If

        firstPoint.Z = elevation
        lastPoint.Z = elevation
        Return True
    End Function

    Private Shared Function ConeCaption(cone As BridgeConeEndDesignParameters) As String
        ' A blank name falls back to the generic caption; the support number is formatted with
        ' invariant culture.
        Return If(String.IsNullOrWhiteSpace(cone.Name), "Конус", cone.Name) &
               ", опора " &
               cone.SupportNumber.ToString(CultureInfo.InvariantCulture)
    End Function

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

End Class
