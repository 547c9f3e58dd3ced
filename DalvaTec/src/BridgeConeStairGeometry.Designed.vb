' Builds the 3D geometry of a designed bridge-cone stair and fits the post height of one designed
' support. BuildDesigned first settles the walking profile, in one of three ways: a compiled user
' layout, an automatic profile fitted to the finished cone surface, or a straight chord between
' the end elevations. It then hands that profile to a monolithic or an assembly builder, each with
' a segment-wise ("custom") or single-flight variant. Designed supports are resolved against the
' profile, and their contacts are checked against an assembly built on a local-origin copy of the
' profile. FitDesignedSupportHeight reuses that flow: build, fit one post, rebuild and verify.
Option Strict On
Option Explicit On

Imports System.IO

Partial Public NotInheritable Class BridgeConeStairGeometry

    ''' <summary>
    ''' Scales (x, y) in place to unit length, so (3, 4) becomes (0.6, 0.8). Any vector of length
    ''' 1e-8 or less counts as having no direction and throws, instead of dividing by a near-zero
    ''' length.
    ''' </summary>
    Private Shared Sub Normalize2D(ByRef x As Double, ByRef y As Double)
        Dim length As Double = Math.Sqrt(x * x + y * y)
        If length <= 0.00000001 Then
            Throw New InvalidOperationException("Не удалось определить направление лестницы.")
        End If
        x /= length
        y /= length
    End Sub

    ''' <summary>
    ''' NaN and both infinities are rejected with an InvalidDataException whose message starts with
    ''' the caption. The two range checks below build on this one.
    ''' </summary>
    Private Shared Sub RequireFinite(value As Double, caption As String)
        If Not IsFinite(value) Then
            Throw New InvalidDataException(caption & " содержит недопустимое значение.")
        End If
    End Sub

    ''' <summary>
    ''' Zero counts as invalid here, so every dimension checked this way must be strictly positive.
    ''' </summary>
    Private Shared Sub RequireFinitePositive(value As Double, caption As String)
        RequireFinite(value, caption)
        If value <= 0.0R Then
            Throw New InvalidDataException(caption & " должен быть больше нуля.")
        End If
    End Sub

    ''' <summary>
    ''' Zero is accepted; only values below zero throw.
    ''' </summary>
    Private Shared Sub RequireFiniteNonNegative(value As Double, caption As String)
        RequireFinite(value, caption)
        If value < 0.0R Then
            Throw New InvalidDataException(caption & " не может быть отрицательным.")
        End If
    End Sub

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Checks run in a fixed order and the first failure throws, so the order decides which message
    ''' the user sees. The profile-level checks run before any numeric ones.
    ''' </summary>
    Private Shared Sub ValidateDesignedStair(stair As BridgeConeStairDesignParameters)
        BridgeConeStairResolver.ValidateDesignedProfile(stair)
        RequireFinitePositive(stair.SlabThickness, "Толщина тела лестницы")
        RequireFinitePositive(stair.MinimumRiserHeight, "Минимальная высота подступенка")
        RequireFinitePositive(stair.MaximumRiserHeight, "Максимальная высота подступенка")
        RequireFinitePositive(stair.MinimumTreadDepth, "Минимальная глубина проступи")
        RequireFinitePositive(stair.MaximumTreadDepth, "Максимальная глубина проступи")
        RequireFiniteNonNegative(stair.MinimumLandingLength, "Минимальная длина площадки")
        RequireFinitePositive(stair.HandrailHeight, "Высота перил")
        RequireFinitePositive(stair.PostSpacing, "Шаг стоек")
        RequireFinitePositive(stair.BarSize, "Размер сечения перил")
        ' A value equal to MaximumNativeRailDimension still passes; only larger values throw.
        If stair.HandrailHeight > MaximumNativeRailDimension OrElse
           stair.BarSize > MaximumNativeRailDimension Then
            Throw New InvalidDataException("Размеры перил превышают допустимый диапазон нативной геометрии.")
        End If
        ' Equal minimum and maximum are allowed, which pins the riser height or tread depth to a
        ' single value.
        If stair.MinimumRiserHeight > stair.MaximumRiserHeight OrElse
           stair.MinimumTreadDepth > stair.MaximumTreadDepth Then
            Throw New InvalidDataException("Минимальные размеры ступеней превышают максимальные.")
        End If
        ' A null list is rejected, but an empty list passes and means no flight is overridden.
        If stair.FlightOverrides Is Nothing Then
            Throw New InvalidDataException("Переопределения маршей отсутствуют.")
        End If
        ' HashSet.Add returns False for an index it already holds, so a repeated FlightIndex
        ' throws. With indices 0, 2, 0, the third entry fails. OrElse short-circuits, so Add is
        ' reached only for non-null entries with valid fields.
        Dim keys As New HashSet(Of Integer)()
        For Each flightOverride As BridgeConeStairFlightOverrideParameters In stair.FlightOverrides
            If flightOverride Is Nothing OrElse flightOverride.FlightIndex < 0 OrElse
               flightOverride.RiserCount <= 0 OrElse
               Not keys.Add(flightOverride.FlightIndex) Then
                Throw New InvalidDataException("Переопределения маршей повреждены или повторяются.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Picks the profile source (user layout, automatic surface fit, or chord), builds the body for
    ''' the construction type, and attaches designed supports. It then applies the terminal,
    ''' evaluates clearance and merges notes. Support resolution runs before the body build, but
    ''' support geometry is appended after it. Terminal and clearance are evaluated only after the
    ''' supports are in place.
    ''' </summary>
    Private Shared Function BuildDesigned(
            stair As BridgeConeStairDesignParameters,
            coneGeometry As BridgeConeDesignGeometryResult,
            terrain As BridgeConeTerrainSampler) As BridgeConeStairGeometryResult
        Dim resolvedProfile As BridgeConeStairResolvedProfile =
            BridgeConeStairResolver.Resolve(stair, coneGeometry, terrain)
        Dim compiledProfile As BridgeConeStairCompiledProfile = Nothing
        ' This flag is True only when the user supplied a layout. A successful automatic fit also
        ' sets it, and it then selects the custom builders and decides whether a compiled profile
        ' is stored.
        Dim hasCustomDesignedProfile As Boolean = stair.DesignedProfile.Layout IsNot Nothing
        Dim automaticProfileNote As String = String.Empty
        If hasCustomDesignedProfile Then
            compiledProfile = BridgeConeStairDesignedProfileCompiler.Compile(
                stair, resolvedProfile, coneGeometry, terrain)
        ElseIf stair.DesignedProfile.GenerationMode =
               BridgeConeStairDesignedGenerationMode.FollowFinishedSurface Then
            ' An InvalidDataException from the automatic attempt becomes a note, and the stair is
            ' still built along the chord. Other exception types are not caught here.
            Try
                Dim automaticProfile As BridgeConeStairResolvedProfile = Nothing
                Dim generatedLayout As BridgeConeStairDesignedLayoutParameters = Nothing
                Dim failure As String = String.Empty
                If BridgeConeStairAutomaticSurfaceProfile.TryCreate(
                    stair, resolvedProfile, coneGeometry, automaticProfile, generatedLayout,
                    failure) Then
                    Dim automaticCompiled As BridgeConeStairCompiledProfile =
                        BridgeConeStairDesignedProfileCompiler.CompileGeneratedLayout(
                            stair, automaticProfile, generatedLayout)
                    ' The trial build uses the same construction-type dispatch as the final build.
                    ' Its only purpose is to measure support clearance before the profile is
                    ' shifted.
                    Dim trialResult As BridgeConeStairGeometryResult =
                        If(stair.ConstructionType = BridgeConeStairConstructionType.Monolithic,
                           BuildCustomDesignedMonolithic(stair, automaticProfile, automaticCompiled),
                           BuildCustomDesignedAssembly(stair, automaticProfile, automaticCompiled))
                    trialResult.DesignedResolvedProfile = automaticProfile
                    trialResult.DesignedCompiledProfile = automaticCompiled
                    ' These two calls fill in SupportCheckStatus and
                    ' MinimumSignedSupportClearance, which the condition below reads.
                    ApplyDesignedTerminal(trialResult, automaticProfile, True)
                    EvaluateDesignedClearance(trialResult, coneGeometry)
                    If (trialResult.SupportCheckStatus =
                        BridgeConeStairSupportCheckStatus.Complete OrElse
                        trialResult.SupportCheckStatus =
                        BridgeConeStairSupportCheckStatus.Partial) AndAlso
                       trialResult.MinimumSignedSupportClearance.HasValue Then
                        ' The offset is the target offset minus the measured minimum clearance. A
                        ' target of 0.05 and a measured 0.12 give −0.07. The shifted profiles
                        ' replace resolvedProfile and compiledProfile, so everything after this
                        ' block uses them.
                        Dim offset As Double =
                            stair.DesignedProfile.AutomaticVerticalOffset -
                            trialResult.MinimumSignedSupportClearance.Value
                        resolvedProfile = BridgeConeStairAutomaticSurfaceProfile.ShiftResolved(
                            automaticProfile, offset)
                        compiledProfile = BridgeConeStairAutomaticSurfaceProfile.ShiftCompiled(
                            automaticCompiled, offset)
                        hasCustomDesignedProfile = True
                    Else
                        ' With no usable clearance measurement, the trial is discarded and the
                        ' chord profile is kept; only the note records the attempt.
                        automaticProfileNote =
                            "Точная подгонка по готовой поверхности конуса недоступна."
                    End If
                Else
                    ' The reason reported by TryCreate becomes the note shown after the chord
                    ' fallback.
                    automaticProfileNote = failure
                End If
            Catch exception As InvalidDataException
                automaticProfileNote =
                    "Профиль готовой поверхности конуса нельзя построить с заданными ограничениями лестницы."
            End Try
        End If
        ' Designed supports apply only to non-monolithic stairs. When no records are produced the
        ' list stays empty, and the support block below is skipped.
        Dim designedSupports As New List(Of BridgeConeStairDesignedSupportBuildRecord)()
        If stair.ConstructionType <> BridgeConeStairConstructionType.Monolithic AndAlso
           stair.DesignedProfile.Supports IsNot Nothing AndAlso
           stair.DesignedProfile.Supports.Count > 0 Then
            ' The compiled profile passed here is Nothing when neither a user layout nor a
            ' successful automatic fit produced one.
            designedSupports = BridgeConeStairDesignedSupportGeometry.Resolve(
                stair, resolvedProfile, compiledProfile, coneGeometry)
        End If
        Dim result As BridgeConeStairGeometryResult
        ' Four-way dispatch: construction type chooses monolithic or assembly, and the custom flag
        ' chooses the segment-wise or straight variant.
        If stair.ConstructionType = BridgeConeStairConstructionType.Monolithic Then
            result = If(
                hasCustomDesignedProfile,
                BuildCustomDesignedMonolithic(stair, resolvedProfile, compiledProfile),
                BuildDesignedMonolithic(stair, resolvedProfile))
        Else
            result = If(
                hasCustomDesignedProfile,
                BuildCustomDesignedAssembly(stair, resolvedProfile, compiledProfile),
                BuildDesignedAssembly(stair, resolvedProfile))
        End If
        ' The resolved profile is always stored, but the compiled one only on the custom path.
        ' FitDesignedSupportHeight rejects a result that lacks either.
        result.DesignedResolvedProfile = resolvedProfile
        If hasCustomDesignedProfile Then
            result.DesignedCompiledProfile = compiledProfile
        End If
        If designedSupports.Count > 0 Then
            ' Contacts are checked against a separate assembly built from LocalContactProfile,
            ' whose start sits at the plan origin rather than at the real anchor.
            ' FitDesignedSupportHeight uses the same pairing, so fitting and checking work in one
            ' frame.
            Dim supportProfile As BridgeConeStairResolvedProfile = LocalContactProfile(resolvedProfile)
            Dim supportTerminal As BridgeConeStairGeometryResult =
                BuildCustomDesignedAssembly(stair, supportProfile, compiledProfile)
            supportTerminal.DesignedCompiledProfile = compiledProfile
            result.SetDesignedSupports(
                BridgeConeStairDesignedSupportGeometry.EvaluateContacts(
                    designedSupports, supportTerminal))
            ' Support geometry is appended using a freshly created assembly configuration, not the
            ' one used inside the body builders.
            Dim supportAssembly As BridgeConeStairAssemblyParameters =
                BridgeConeStairConstructionConverter.CreateDesignedAssemblyConfiguration(stair)
            BridgeConeStairAssemblyGeometry.AppendDesignedSupports(
                result, stair, supportAssembly, designedSupports)
        End If
        ApplyDesignedTerminal(result, resolvedProfile, hasCustomDesignedProfile)
        ' Notes are joined with a single space, and any note already on the result is kept in
        ' front, trimmed.
        If resolvedProfile.UsedSourceSurfaceFallback Then
            Dim sourceNote As String =
                "готовая поверхность не задана; окончание лестницы определено по проектной поверхности конуса."
            result.Note = If(
                String.IsNullOrWhiteSpace(result.Note),
                sourceNote,
                result.Note.Trim() & " " & sourceNote)
        End If
        ' Clearance is evaluated on the final result, after the supports and the terminal have
        ' been applied.
        EvaluateDesignedClearance(result, coneGeometry)
        ' automaticProfileNote is non-blank only when the surface fit failed or could not be
        ' measured. It then tells the user that the chord between the end elevations was used.
        If Not String.IsNullOrWhiteSpace(automaticProfileNote) Then
            Dim fallbackNote As String =
                automaticProfileNote.Trim() & " Использована хорда между конечными отметками."
            result.Note = If(
                String.IsNullOrWhiteSpace(result.Note),
                fallbackNote,
                result.Note.Trim() & " " & fallbackNote)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Convenience overload whose candidate builder calls BuildDesigned with no terrain sampler.
    ''' </summary>
    Friend Shared Function FitDesignedSupportHeight(
            stair As BridgeConeStairDesignParameters,
            coneGeometry As BridgeConeDesignGeometryResult,
            supportId As String) As BridgeConeStairDesignParameters
        Return FitDesignedSupportHeight(
            stair, coneGeometry, supportId,
            Function(candidate As BridgeConeStairDesignParameters) As BridgeConeStairGeometryResult
                Return BuildDesigned(candidate, coneGeometry, Nothing)
            End Function)
    End Function

    ''' <summary>
    ''' Returns a clone of the parameters in which only the chosen support's PostHeight changes; the
    ''' caller's object is left untouched. The stair is built once to get the profiles, the post
    ''' height is fitted, and the stair is rebuilt. The result is returned only if that support then
    ''' has positive-area contact without penetration.
    ''' </summary>
    Friend Shared Function FitDesignedSupportHeight(
            stair As BridgeConeStairDesignParameters,
            coneGeometry As BridgeConeDesignGeometryResult,
            supportId As String,
            buildCandidate As Func(Of BridgeConeStairDesignParameters, BridgeConeStairGeometryResult)) _
        As BridgeConeStairDesignParameters
        If stair Is Nothing Then
            Throw New ArgumentNullException(NameOf(stair))
        End If
        If buildCandidate Is Nothing Then
            Throw New ArgumentNullException(NameOf(buildCandidate))
        End If
        If String.IsNullOrWhiteSpace(supportId) Then
            Throw New InvalidDataException(
                "Идентификатор проектной опоры не задан.")
        End If
        ' Cloning first ensures that the later write to support.PostHeight lands on the returned
        ' copy, not on the caller's parameters.
        Dim result As BridgeConeStairDesignParameters = CloneDesignedStair(stair)
        If result.DesignedProfile Is Nothing OrElse
           result.DesignedProfile.Layout Is Nothing Then
            Throw New InvalidDataException(
                "Для подгонки опоры сначала создайте редактируемый профиль лестницы.")
        End If
        ' Only PrecastConcrete and Steel pass; monolithic and any other type are refused.
        If result.ConstructionType <> BridgeConeStairConstructionType.PrecastConcrete AndAlso
           result.ConstructionType <> BridgeConeStairConstructionType.Steel Then
            Throw New InvalidDataException(
                "Подгонка высоты доступна только для сборной лестницы.")
        End If
        If result.DesignedProfile.Supports Is Nothing Then
            Throw New InvalidDataException("Проектные опоры не заданы.")
        End If
        ' Ids are matched ordinally and exactly. A null entry yields Nothing through ?. and never
        ' equals a non-blank id. Both zero matches and duplicate ids throw.
        Dim matches As List(Of BridgeConeStairDesignedSupportParameters) =
            result.DesignedProfile.Supports.
                Where(Function(item) String.Equals(
                    item?.Id, supportId, StringComparison.Ordinal)).ToList()
        If matches.Count <> 1 Then
            Throw New InvalidDataException(
                "Выбранная проектная опора не найдена или её идентификатор повторяется.")
        End If
        Dim support As BridgeConeStairDesignedSupportParameters = matches(0)
        If Not support.HasPost Then
            Throw New InvalidDataException(
                "Для подгонки высоты выберите проектную опору со стойкой.")
        End If
        ' Each build receives its own clone, so nothing the candidate builder does can alter
        ' result.
        Dim sourceResult As BridgeConeStairGeometryResult =
            buildCandidate.Invoke(CloneDesignedStair(result))
        If sourceResult Is Nothing Then
            Throw New InvalidDataException(
                "Не удалось построить исходную геометрию лестницы для подгонки опоры.")
        End If
        Dim resolvedProfile As BridgeConeStairResolvedProfile =
            sourceResult.DesignedResolvedProfile
        Dim compiledProfile As BridgeConeStairCompiledProfile =
            sourceResult.DesignedCompiledProfile
        ' Both profiles are required. With a Layout guaranteed above, BuildDesigned takes the
        ' custom path and stores the compiled profile.
        If resolvedProfile Is Nothing OrElse compiledProfile Is Nothing Then
            Throw New InvalidDataException(
                "Расчётный профиль лестницы для подгонки опоры недоступен.")
        End If
        ' Records are resolved against the parameter clone but with the profiles from the built
        ' result. They are then filtered by the source support's id.
        Dim records As List(Of BridgeConeStairDesignedSupportBuildRecord) =
            BridgeConeStairDesignedSupportGeometry.Resolve(
                result, resolvedProfile, compiledProfile, coneGeometry).Where(
                Function(item) String.Equals(
                    item.Source.Id, supportId, StringComparison.Ordinal)).ToList()
        If records.Count <> 1 Then
            Throw New InvalidDataException(
                "Расчётная проектная опора для подгонки неоднозначна.")
        End If
        ' This is the same local-origin frame used for contact evaluation in BuildDesigned, so the
        ' fitted height matches how the rebuild will judge contact.
        Dim supportProfile As BridgeConeStairResolvedProfile =
            LocalContactProfile(resolvedProfile)
        Dim supportResult As BridgeConeStairGeometryResult =
            BuildCustomDesignedAssembly(result, supportProfile, compiledProfile)
        supportResult.DesignedCompiledProfile = compiledProfile
        ' support is an element of result's own Supports list, so this assignment changes the
        ' parameters that are returned.
        support.PostHeight =
            BridgeConeStairDesignedSupportGeometry.FitPostHeight(
                records(0), supportResult, result.ConstructionType)
        ' The stair is rebuilt with the fitted height to verify it, not to produce the returned
        ' value.
        Dim fittedResult As BridgeConeStairGeometryResult =
            buildCandidate.Invoke(CloneDesignedStair(result))
        If fittedResult Is Nothing Then
            Throw New InvalidDataException(
                "Не удалось построить подогнанную геометрию лестницы.")
        End If
        ' A null DesignedSupports list becomes an empty one, which yields zero matches and
        ' therefore the error below.
        Dim fittedSupports As List(Of BridgeConeStairDesignedSupportResult) =
            If(fittedResult.DesignedSupports, New List(Of BridgeConeStairDesignedSupportResult)()).Where(
                Function(item) String.Equals(
                    item.Id, supportId, StringComparison.Ordinal)).ToList()
        ' Acceptance requires exactly one result, PositiveAreaContact status, an area above zero
        ' and a penetration of at most 1e-8. Failing any of these throws rather than returning an
        ' unverified height.
        If fittedSupports.Count <> 1 OrElse
           fittedSupports(0).ContactStatus <>
               BridgeConeStairDesignedSupportContactStatus.PositiveAreaContact OrElse
           fittedSupports(0).ContactArea <= 0.0R OrElse
           fittedSupports(0).MaximumPenetration > 0.00000001R Then
            Throw New InvalidDataException(
                "Подогнанная стойка не образует корректного площадного контакта с лестницей.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Copies the profile with its start moved to plan (0, 0) at the anchor elevation and its end
    ''' at direction × RunLength. Direction (0.6, 0.8) with a run of 10 puts the end at (6, 8).
    ''' Direction, elevations, terminal clearance and the fallback flag are kept; the point list is
    ''' emptied and the optional parts are cleared.
    ''' </summary>
    Private Shared Function LocalContactProfile(
            source As BridgeConeStairResolvedProfile) _
        As BridgeConeStairResolvedProfile
        Dim localStart As New BridgeConeDesignPoint(
            0.0R, 0.0R, source.Anchor.Z)
        Dim localEnd As New BridgeConeDesignPoint(
            source.DirectionX * source.RunLength,
            source.DirectionY * source.RunLength,
            source.EndWalkingElevation)
        Return New BridgeConeStairResolvedProfile(
            localStart, source.DirectionX, source.DirectionY,
            source.RunLength, localEnd, Nothing,
            source.UpperWalkingElevation, source.EndWalkingElevation,
            New List(Of BridgeConeDesignPoint)(), 0.0R,
            source.TerminalClearance, Nothing, Nothing,
            source.UsedSourceSurfaceFallback)
    End Function

    ''' <summary>
    ''' Turns compiled segments into assembly flights and platforms on a template clone. The
    ''' template drops DesignedProfile and switches to FreePlan with an explicit straight profile,
    ''' so the assembly builder places a plain straight stair at the profile anchor.
    ''' </summary>
    Private Shared Function BuildCustomDesignedAssembly(
            stair As BridgeConeStairDesignParameters,
            profile As BridgeConeStairResolvedProfile,
            compiled As BridgeConeStairCompiledProfile) As BridgeConeStairGeometryResult
        Dim assemblyParameters As BridgeConeStairAssemblyParameters =
            BridgeConeStairConstructionConverter.CreateDesignedAssemblyConfiguration(stair)
        Dim template As BridgeConeStairDesignParameters = CloneDesignedStair(stair)
        template.DesignedProfile = Nothing
        template.PlacementMode = BridgeConeStairPlacementMode.FreePlan
        template.VerticalMode = BridgeConeStairVerticalMode.ExplicitStraightProfile
        template.LocalAnchorX = profile.Anchor.X
        template.LocalAnchorY = profile.Anchor.Y
        ' The azimuth in degrees comes from Atan2 of the direction: (0, 1) gives 90 and (−1, 0)
        ' gives 180.
        template.PlanAzimuthDegrees =
            Math.Atan2(profile.DirectionY, profile.DirectionX) * 180.0R / Math.PI
        template.PlanRunLength = profile.RunLength
        template.ProfileUpperElevation = profile.UpperWalkingElevation
        template.ProfileLowerElevation = profile.EndWalkingElevation
        ' The start offset and terminal drop are zeroed so that stations from the compiled profile
        ' are used unchanged.
        assemblyParameters.TopElevation = profile.UpperWalkingElevation
        assemblyParameters.StartOffset = 0.0R
        assemblyParameters.TerminalDrop = 0.0R
        ' All four lists are replaced, so whatever the converter configuration held is dropped.
        ' Designed supports are added separately in BuildDesigned.
        assemblyParameters.Flights = New List(Of BridgeConeStairAssemblyFlightParameters)()
        assemblyParameters.Platforms = New List(Of BridgeConeStairAssemblyPlatformParameters)()
        assemblyParameters.Supports = New List(Of BridgeConeStairAssemblySupportParameters)()
        assemblyParameters.BearingBeams = New List(Of BridgeConeStairAssemblyBearingBeamParameters)()
        ' Each segment takes its station from its start node. A Flight segment becomes a flight;
        ' every other kind becomes a platform.
        For index As Integer = 0 To compiled.Segments.Count - 1
            Dim segment As BridgeConeStairCompiledProfileSegment = compiled.Segments(index)
            Dim start As BridgeConeStairCompiledProfileNode = compiled.Nodes(segment.StartNodeIndex)
            If segment.Kind = BridgeConeStairDesignedSegmentKind.Flight Then
                assemblyParameters.Flights.Add(New BridgeConeStairAssemblyFlightParameters With {
                    .StartStation = start.Station,
                    .StepCount = segment.StepCount,
                    .RiserHeight = segment.Rise,
                    .TreadSpacing = segment.TreadDepth,
                    .StringerMark = segment.Mark
                })
            Else
                assemblyParameters.Platforms.Add(New BridgeConeStairAssemblyPlatformParameters With {
                    .StartStation = start.Station,
                    .Length = segment.Length,
                    .TopElevation = start.WalkingElevation,
                    .Thickness = segment.Thickness,
                    .Mark = segment.Mark
                })
            End If
        Next
        template.Assembly = assemblyParameters
        Return BridgeConeStairAssemblyGeometry.BuildDesigned(
            template,
            New BridgeConeDesignPoint(
                profile.Anchor.X, profile.Anchor.Y,
                profile.UpperWalkingElevation),
            profile.DirectionX,
            profile.DirectionY,
            compiled)
    End Function

    ''' <summary>
    ''' Builds the concrete body directly, tread by tread and landing by landing, along the compiled
    ''' segments. Joints and budgets are checked before any geometry is made.
    ''' </summary>
    Private Shared Function BuildCustomDesignedMonolithic(
            stair As BridgeConeStairDesignParameters,
            profile As BridgeConeStairResolvedProfile,
            compiled As BridgeConeStairCompiledProfile) As BridgeConeStairGeometryResult
        ValidateCustomMonolithicJoints(compiled)
        ' Each flight counts two per step and every other segment counts two. The running total is
        ' a Long and is checked after each segment. For example, flights of 10 and 12 steps plus
        ' one landing give 20 + 24 + 2 = 46.
        Dim beamCount As Long = 0L
        For Each segment As BridgeConeStairCompiledProfileSegment In compiled.Segments
            beamCount += If(segment.Kind = BridgeConeStairDesignedSegmentKind.Flight,
                2L * segment.StepCount, 2L)
            If beamCount > MaximumFreeRailPosts Then
                Throw New InvalidDataException(
                    "Тело составной лестницы превышает лимит 20 000 граней.")
            End If
        Next
        ValidateCustomRailBudget(stair, compiled)
        Dim result As New BridgeConeStairGeometryResult With {
            .StairId = stair.Id,
            .Name = stair.Name,
            .Anchor = profile.Anchor,
            .DirectionX = profile.DirectionX,
            .DirectionY = profile.DirectionY,
            .Width = stair.Width,
            .StartSetback = 0.0R,
            .CenterAvailableLength = profile.RunLength,
            .BuiltLength = profile.RunLength,
            .ConstructionType = stair.ConstructionType
        }
        ' The overall walking profile starts at the anchor, and later points are added through
        ' AppendDistinct.
        result.WalkingProfile.Add(profile.Anchor)
        Dim flightIndex As Integer = 0
        Dim landingIndex As Integer = 0
        For Each segment As BridgeConeStairCompiledProfileSegment In compiled.Segments
            Dim start As BridgeConeStairCompiledProfileNode = compiled.Nodes(segment.StartNodeIndex)
            Dim finish As BridgeConeStairCompiledProfileNode = compiled.Nodes(segment.EndNodeIndex)
            If segment.Kind = BridgeConeStairDesignedSegmentKind.Flight Then
                ' InternalRiserCount is StepCount − 1, clamped so that a zero-step segment gives
                ' 0.
                Dim flight As New BridgeConeStairFlightGeometry With {
                    .FlightIndex = flightIndex,
                    .RiserCount = segment.StepCount,
                    .InternalRiserCount = Math.Max(0, segment.StepCount - 1),
                    .Rise = segment.Rise,
                    .TreadDepth = segment.TreadDepth,
                    .StartDistance = start.Station,
                    .EndDistance = finish.Station,
                    .SourceSegmentId = segment.Id,
                    .Mark = segment.Mark,
                    .Thickness = segment.Thickness
                }
                ' segment.Height is divided by segment.Length below, spreading the underside drop
                ' linearly along the segment.
                Dim slope As Double = segment.Height
                Dim terrain As BridgeConeTerrainSampler = Nothing
                ' Tread i spans start.Station + i·TreadDepth and sits (i+1) risers below the start
                ' node, so even the first tread is one rise down. With a start at 100.0, rise
                ' 0.15, depth 0.3 and station 2, step 0 covers 2.0–2.3 at 99.85 and step 1 covers
                ' 2.3–2.6 at 99.70.
                For stepIndex As Integer = 0 To segment.StepCount - 1
                    Dim treadStart As Double = start.Station + stepIndex * segment.TreadDepth
                    Dim treadEnd As Double = treadStart + segment.TreadDepth
                    Dim treadLevel As Double =
                        start.WalkingElevation - CDbl(stepIndex + 1) * segment.Rise
                    Dim footprint As List(Of BridgeConeDesignPoint) =
                        RectangleFootprint(
                            profile.Anchor, profile.DirectionX, profile.DirectionY,
                            treadStart, treadEnd, stair.Width, treadLevel)
                    ' terrain is Nothing here, so body wedges are built without a terrain sampler.
                    flight.BodyWedges.AddRange(
                        CreateDesignedBodyWedges(
                            footprint, treadLevel, terrain,
                            segment.Thickness))
                    Dim walkingStart As BridgeConeDesignPoint =
                        PointOnRay(
                            profile.Anchor, profile.DirectionX, profile.DirectionY,
                            treadStart, treadLevel)
                    Dim walkingEnd As BridgeConeDesignPoint =
                        PointOnRay(
                            profile.Anchor, profile.DirectionX, profile.DirectionY,
                            treadEnd, treadLevel)
                    flight.WalkingProfile.Add(walkingStart)
                    flight.WalkingProfile.Add(walkingEnd)
                    AppendDistinct(result.WalkingProfile, walkingStart)
                    AppendDistinct(result.WalkingProfile, walkingEnd)
                    ' The underside is the start elevation minus one rise, the thickness and
                    ' Height × (station offset)/Length. With Height 1.5, Length 3 and thickness
                    ' 0.2, an offset of 0.3 from 100.0 gives 100 − 0.15 − 0.2 − 0.15 = 99.5.
                    Dim startBearing As Double =
                        start.WalkingElevation - segment.Rise -
                        segment.Thickness - slope *
                        (treadStart - start.Station) / segment.Length
                    Dim endBearing As Double =
                        start.WalkingElevation - segment.Rise -
                        segment.Thickness - slope *
                        (treadEnd - start.Station) / segment.Length
                    flight.BearingProfile.Add(
                        PointOnRay(
                            profile.Anchor, profile.DirectionX, profile.DirectionY,
                            treadStart, startBearing))
                    flight.BearingProfile.Add(
                        PointOnRay(
                            profile.Anchor, profile.DirectionX, profile.DirectionY,
                            treadEnd, endBearing))
                Next
                ' Each flight's wedges and bearing points are copied into the stair-wide lists
                ' only after all of its steps are built.
                result.Flights.Add(flight)
                result.BodyWedges.AddRange(flight.BodyWedges)
                result.BearingProfile.AddRange(flight.BearingProfile)
                flightIndex += 1
            Else
                ' Landings use the segment's own Width for their footprint, not stair.Width.
                Dim landing As New BridgeConeStairLandingGeometry With {
                    .Length = segment.Length,
                    .Width = segment.Width,
                    .StartDistance = start.Station,
                    .EndDistance = finish.Station,
                    .TopElevation = start.WalkingElevation,
                    .SourceSegmentId = segment.Id,
                    .Mark = segment.Mark,
                    .Thickness = segment.Thickness
                }
                Dim terrain As BridgeConeTerrainSampler = Nothing
                Dim footprint As List(Of BridgeConeDesignPoint) =
                    RectangleFootprint(
                        profile.Anchor, profile.DirectionX, profile.DirectionY,
                        start.Station, finish.Station, segment.Width,
                        start.WalkingElevation)
                landing.BodyWedges.AddRange(
                    CreateDesignedBodyWedges(
                        footprint, start.WalkingElevation, terrain,
                        segment.Thickness))
                result.Landings.Add(landing)
                result.BodyWedges.AddRange(landing.BodyWedges)
                ' The walking points at the landing ends use each node's own elevation. Bearing
                ' points lie one segment thickness below them.
                AppendDistinct(
                    result.WalkingProfile,
                    PointOnRay(
                        profile.Anchor, profile.DirectionX, profile.DirectionY,
                        start.Station, start.WalkingElevation))
                AppendDistinct(
                    result.WalkingProfile,
                    PointOnRay(
                        profile.Anchor, profile.DirectionX, profile.DirectionY,
                        finish.Station, finish.WalkingElevation))
                result.BearingProfile.Add(
                    PointOnRay(
                        profile.Anchor, profile.DirectionX, profile.DirectionY,
                        start.Station, start.WalkingElevation - segment.Thickness))
                result.BearingProfile.Add(
                    PointOnRay(
                        profile.Anchor, profile.DirectionX, profile.DirectionY,
                        finish.Station, finish.WalkingElevation - segment.Thickness))
                landingIndex += 1
            End If
        Next
        ' Rails are added after the body. Concrete volume sums every wedge, landings included.
        AddCustomDesignedRails(result, stair, profile, compiled)
        result.ConcreteVolume = result.BodyWedges.Sum(Function(item) item.Volume)
        Return result
    End Function

    ''' <summary>
    ''' Builds an assembly stair along the straight resolved profile. The converter creates a single
    ''' flight spanning RunLength from the upper to the end walking elevation, and the generic Build
    ''' is called without any compiled profile.
    ''' </summary>
    Private Shared Function BuildDesignedAssembly(
            stair As BridgeConeStairDesignParameters,
            profile As BridgeConeStairResolvedProfile) As BridgeConeStairGeometryResult
        Dim assemblyParameters As BridgeConeStairAssemblyParameters =
            BridgeConeStairConstructionConverter.CreateDesignedAssemblyConfiguration(stair)
        Dim template As BridgeConeStairDesignParameters = CloneDesignedStair(stair)
        template.DesignedProfile = Nothing
        template.PlacementMode = BridgeConeStairPlacementMode.FreePlan
        template.VerticalMode = BridgeConeStairVerticalMode.ExplicitStraightProfile
        template.LocalAnchorX = profile.Anchor.X
        template.LocalAnchorY = profile.Anchor.Y
        template.PlanAzimuthDegrees =
            Math.Atan2(profile.DirectionY, profile.DirectionX) * 180.0R / Math.PI
        template.PlanRunLength = profile.RunLength
        template.ProfileUpperElevation = profile.UpperWalkingElevation
        template.ProfileLowerElevation = profile.EndWalkingElevation
        template.Assembly = BridgeConeStairConstructionConverter.CreateSingleFlightAssembly(
            template,
            profile.RunLength,
            profile.UpperWalkingElevation,
            profile.EndWalkingElevation,
            assemblyParameters)
        Return BridgeConeStairAssemblyGeometry.Build(
            template,
            New BridgeConeDesignPoint(
                profile.Anchor.X, profile.Anchor.Y,
                profile.UpperWalkingElevation),
            profile.DirectionX,
            profile.DirectionY)
    End Function

End Class
