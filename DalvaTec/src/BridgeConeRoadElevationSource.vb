' Resolves road models (.roadx files) by their path relative to an arrangement model and uses them
' in bridge cone design: it lists the road models available for a combo box, keeps the chosen
' path, and builds elevation samplers and cross-section imports from the resolved model.
' GetChoices scans the project, and ConfigureCombo and SelectChoice bind the results to a
' ComboBox. GetSelectedReference reads the stored path back. CreateSampler and ImportRoadSection
' both resolve the model through RequireRoadModel, which throws rather than return Nothing. The
' closures they build convert between the cone's local frame and world coordinates. All members
' are Shared and no state is kept between calls.
Imports System.IO
Imports System.Windows.Forms
Imports Topomatic.Alg.Model
Imports Topomatic.Alg.Road.Core
Imports Topomatic.ApplicationPlatform.Core
Imports Topomatic.ApplicationPlatform.Plugins
Imports Topomatic.Arrangements
Imports Topomatic.Cad.Foundation
Imports Topomatic.Crs
Imports Topomatic.Crs.Templates
Imports Topomatic.FoundationClasses
Imports Topomatic.Sfc

Friend NotInheritable Class BridgeConeRoadElevationSource
    ''' <summary>
    ''' Private so the class cannot be instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns an empty list when the owner or its model finder is missing. Otherwise FilterModels
    ''' serves only as a visitor: matches are added to the captured list, and that list, not the
    ''' filter output, is the result. The list is sorted by display name with culture-aware,
    ''' case-insensitive comparison.
    ''' </summary>
    Public Shared Function GetChoices(ownerModel As ArrangementModel) As List(Of BridgeConeRoadModelChoice)
        Dim result As New List(Of BridgeConeRoadModelChoice)

        If ownerModel Is Nothing OrElse ownerModel.ModelFinder Is Nothing Then Return result

        PluginCoreOps.FilterModels(
            Function(child As IProjectModel) As Boolean
                ' Any exception while inspecting one child skips that child only, so the rest of
                ' the scan continues.
                Try
                    If child Is Nothing OrElse child.Uri Is Nothing OrElse
                       Not String.Equals(Path.GetExtension(child.Uri.LastPathComponent), ".roadx", StringComparison.OrdinalIgnoreCase) Then
                        Return False
                    End If

                    ' An already loaded road model is used directly; otherwise the container is
                    ' read under a read lock.
                    Dim optionalRoadModel = TryCast(child.Model, RoadModel)
                    If optionalRoadModel Is Nothing Then
                        optionalRoadModel = PluginCoreOps.LockReadContainer(Of RoadModel)(child)
                    End If

                    If optionalRoadModel Is Nothing Then Return False

                    ' The finder's relative path is what gets stored. It must also end in .roadx,
                    ' because RequireRoadModel rejects any other extension. A path already in the
                    ' list (compared case-insensitively) is skipped, so the first model found for
                    ' it is kept.
                    Dim relativePath = ownerModel.ModelFinder.FindRelativePath(optionalRoadModel)
                    If String.IsNullOrWhiteSpace(relativePath) OrElse
                       Not String.Equals(Path.GetExtension(relativePath), ".roadx", StringComparison.OrdinalIgnoreCase) OrElse
                       result.Any(Function(item) String.Equals(item.RelativePath, relativePath, StringComparison.OrdinalIgnoreCase)) Then
                        Return False
                    End If

                    result.Add(New BridgeConeRoadModelChoice(
                               Path.GetFileNameWithoutExtension(child.Uri.LastPathComponent),
                               relativePath))
                Catch
                End Try

                ' Always False, so FilterModels selects nothing; the side effect on the result
                ' list is the whole purpose.
                Return False
            End Function)

        Return result.OrderBy(Function(item) item.DisplayName, StringComparer.CurrentCultureIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' The list always starts with a "not assigned" entry whose path is empty. A blank or Nothing
    ''' stored value therefore matches it through FindChoice. A non-blank stored path that no
    ''' scanned model matches is appended as an "unavailable" entry that still carries that path.
    ''' GetSelectedReference then returns it unchanged instead of dropping the saved reference.
    ''' </summary>
    Public Shared Sub ConfigureCombo(combo As ComboBox,
                                     ownerModel As ArrangementModel,
                                     storedValue As String)
        If combo Is Nothing Then Return

        Dim choices = GetChoices(ownerModel)
        choices.Insert(0, New BridgeConeRoadModelChoice("(не назначена)", String.Empty))

        Dim selectedChoice = FindChoice(choices, storedValue)
        If selectedChoice Is Nothing AndAlso Not String.IsNullOrWhiteSpace(storedValue) Then
            selectedChoice = New BridgeConeRoadModelChoice("(недоступна)", storedValue)
            choices.Add(selectedChoice)
        End If

        ' The data source is cleared before DisplayMember and ValueMember are changed and is
        ' reassigned last, so the binding is rebuilt with the new member names.
        combo.DataSource = Nothing
        combo.DisplayMember = NameOf(BridgeConeRoadModelChoice.DisplayName)
        combo.ValueMember = NameOf(BridgeConeRoadModelChoice.RelativePath)
        combo.DataSource = choices
        ' Falls back to the "not assigned" entry when no choice was found.
        combo.SelectedItem = If(selectedChoice, choices(0))
    End Sub

    ''' <summary>
    ''' Reselects a stored path without rescanning the project. It works on a copy of the bound
    ''' list, or on an empty list if the data source is not a sequence of choices. The combo is
    ''' rebound only when an "unavailable" entry has to be appended. If nothing matches and the
    ''' value is blank, SelectedItem is set to Nothing.
    ''' </summary>
    Public Shared Sub SelectChoice(combo As ComboBox,
                                   storedValue As String)
        If combo Is Nothing Then Return

        Dim currentChoices = TryCast(combo.DataSource, IEnumerable(Of BridgeConeRoadModelChoice))
        Dim choices = If(currentChoices Is Nothing,
                         New List(Of BridgeConeRoadModelChoice)(),
                         New List(Of BridgeConeRoadModelChoice)(currentChoices))
        Dim selectedChoice = FindChoice(choices, storedValue)

        If selectedChoice Is Nothing AndAlso Not String.IsNullOrWhiteSpace(storedValue) Then
            selectedChoice = New BridgeConeRoadModelChoice("(недоступна)", storedValue)
            choices.Add(selectedChoice)
            combo.DataSource = Nothing
            combo.DisplayMember = NameOf(BridgeConeRoadModelChoice.DisplayName)
            combo.ValueMember = NameOf(BridgeConeRoadModelChoice.RelativePath)
            combo.DataSource = choices
        End If

        combo.SelectedItem = selectedChoice
    End Sub

    ''' <summary>
    ''' Returns the relative path of the selected entry, which is empty for "not assigned". With no
    ''' entry selected it falls back to the combo's text.
    ''' </summary>
    Public Shared Function GetSelectedReference(combo As ComboBox) As String
        If combo Is Nothing Then Return String.Empty

        Dim choice = TryCast(combo.SelectedItem, BridgeConeRoadModelChoice)
        Return If(choice IsNot Nothing, choice.RelativePath, combo.Text)
    End Function

    ''' <summary>
    ''' The road model is resolved once here and captured by the sampler, so a missing model or
    ''' missing axis or surface fails at creation. A point that cannot be evaluated fails later,
    ''' during sampling. Each sampler either returns True with an elevation or throws; it never
    ''' returns False.
    ''' </summary>
    Public Shared Function CreateSampler(ownerModel As ArrangementModel,
                                          frame As BridgeConeWorldFrame,
                                          cone As BridgeConeEndDesignParameters) As BridgeConeTerrainSampler
        If frame Is Nothing Then Throw New ArgumentNullException(NameOf(frame))
        If cone Is Nothing Then Throw New ArgumentNullException(NameOf(cone))

        Dim roadModel = RequireRoadModel(ownerModel, cone.RoadElevationModelReference)

        Select Case cone.CrestElevationMode
            Case BridgeConeDesignCrestElevationMode.RoadRedProfileWithExplicitCrossSlope
                If roadModel.Alignment Is Nothing Then
                    Throw New InvalidOperationException(
                        "В выбранной дорожной модели недоступна ось с красным профилем: " &
                        cone.RoadElevationModelReference)
                End If

                Return New BridgeConeTerrainSampler(
                    Function(localX As Double, localY As Double, ByRef elevation As Double) As Boolean
                        Dim worldPoint = frame.ToWorld(localX, localY, 0.0R)
                        Dim pk As Double = 0.0R
                        Dim offset As Double = 0.0R
                        If Not BridgeRotationGeometry.TryProjectPlanPoint(
                            roadModel.Alignment, worldPoint.Pos, pk, offset) Then
                            Throw New InvalidOperationException(
                                "Точка бровки не проецируется на выбранную ось дороги.")
                        End If

                        Dim profilePk As Double = 0.0R
                        If Not BridgeDeckBuilder.TryGetAxisElevation(
                            roadModel.Alignment,
                            BridgeDeckElevationSource.LongitudinalProfile,
                            Nothing,
                            pk,
                            profilePk,
                            0.0R) Then
                            Throw New InvalidOperationException(
                                "Красный профиль дороги не содержит отметку на расчётном пикете.")
                        End If

                        elevation = BridgeConeRoadElevation.CalculateRedProfileElevation(
                            profilePk, offset,
                            cone.NegativeOffsetGradientPermille,
                            cone.PositiveOffsetGradientPermille,
                            cone.RoadProfileVerticalOffset)
                        Return True
                    End Function)

            Case BridgeConeDesignCrestElevationMode.RoadDesignSurface
                Dim surface = roadModel.Surface
                If surface Is Nothing Then
                    Throw New InvalidOperationException(
                        "В выбранной дорожной модели недоступна проектная поверхность: " &
                        cone.RoadElevationModelReference)
                End If

                Return New BridgeConeTerrainSampler(
                    Function(localX As Double, localY As Double, ByRef elevation As Double) As Boolean
                        Dim worldPoint = frame.ToWorld(localX, localY, 0.0R)
                        Dim surfaceElevation As Double = 0.0R
                        If Not FuncSurface.getElevationToSurfaceStrict(
                            surface, worldPoint.Pos, surfaceElevation) Then
                            Throw New InvalidOperationException(
                                "Проектная поверхность дороги не покрывает расчётную точку бровки.")
                        End If

                        elevation = surfaceElevation + cone.RoadProfileVerticalOffset
                        Return True
                    End Function)

            ' The remaining crest modes take no elevations from a road model.
            Case Else
                Throw New InvalidOperationException(
                    "Для выбранного режима отметок дорожный источник не требуется.")
        End Select
    End Function

    ''' <summary>
    ''' Projects the picked point onto the road axis to get a station and builds the corridor's
    ''' design context there. It copies the red-line contour into section nodes and snapshots them
    ''' with a tolerance of 0.000001. The import into the transition parameters starts from initial
    ''' and uses a callback that places each section point in the cone's local frame.
    ''' </summary>
    Friend Shared Function ImportRoadSection(ownerModel As ArrangementModel,
                                             frame As BridgeConeWorldFrame,
                                             storedReference As String,
                                             pickedPoint As Vector3D,
                                             initial As BridgeConeStandardRoadTransitionParameters) _
        As BridgeConeStandardRoadTransitionParameters
        If frame Is Nothing Then Throw New ArgumentNullException(NameOf(frame))
        If initial Is Nothing Then Throw New ArgumentNullException(NameOf(initial))

        Dim roadModel = RequireRoadModel(ownerModel, storedReference)
        If roadModel.Alignment Is Nothing OrElse roadModel.Alignment.Corridor Is Nothing Then
            Throw New InvalidOperationException(
                "В выбранной модели дороги недоступна ось или коридор: " & storedReference)
        End If

        Dim pk As Double = 0.0R
        Dim planOffset As Double = 0.0R
        If Not BridgeRotationGeometry.TryProjectPlanPoint(
            roadModel.Alignment, pickedPoint.Pos, pk, planOffset) Then
            Throw New InvalidOperationException(
                "Указанная точка не проецируется на ось выбранной дороги.")
        End If

        Dim context = roadModel.Alignment.Corridor.CreateDesignContext(pk, CType(3, BuildMode))
        If context Is Nothing Then
            Throw New InvalidOperationException(
                "Для выбранного пикета не удалось построить проектный поперечник дороги.")
        End If

        Dim contour = context.GetRedLineContour()
        ' Contours with fewer than 4 or more than 4096 points are rejected as invalid data, not as
        ' an unavailable model.
        If contour Is Nothing OrElse contour.Count < 4 OrElse contour.Count > 4096 Then
            Throw New InvalidDataException(
                "Проектный поперечник дороги пуст, неполон или содержит слишком много точек.")
        End If

        Dim nodes As New List(Of BridgeConeRoadSectionNode)(contour.Count)
        For i = 0 To contour.Count - 1
            Dim node = contour(i)
            nodes.Add(New BridgeConeRoadSectionNode(node.X, node.Y, node.Code))
        Next

        Dim leftEogp As BridgeConeDesignPoint? = Nothing
        Dim rightEogp As BridgeConeDesignPoint? = Nothing
        ' The nodes linked by codes 258 and 259 become the optional left and right points. Either
        ' one stays Nothing when the context has no such link.
        Dim leftNode = context.LinkByCode(258)
        Dim rightNode = context.LinkByCode(259)
        If leftNode IsNot Nothing Then
            ' The node's X and Y go into the first and third components of the design point, with
            ' zero in the middle component.
            leftEogp = New BridgeConeDesignPoint(leftNode.X, 0.0R, leftNode.Y)
        End If
        If rightNode IsNot Nothing Then
            rightEogp = New BridgeConeDesignPoint(rightNode.X, 0.0R, rightNode.Y)
        End If

        Dim snapshot = BridgeConeRoadSectionGeometry.CreateSnapshot(
            nodes, leftEogp, rightEogp, 0.000001R)

        Return BridgeConeRoadSectionGeometry.Import(
            snapshot,
            Function(offset As Double, absoluteZ As Double) As BridgeConeDesignPoint
                Dim plan As Vector2D = Nothing
                If Not roadModel.Alignment.Plan.CompoundLine.StaOffsetToPos(pk, offset, plan) Then
                    Throw New InvalidOperationException(
                        "Точка поперечника не переводится в план модели дороги.")
                End If

                Return frame.ToLocal(New Vector3D(plan.X, plan.Y, absoluteZ))
            End Function,
            initial)
    End Function

    ''' <summary>
    ''' The reference is trimmed and must have a .roadx extension, checked case-insensitively. It
    ''' throws InvalidOperationException when the reference is blank or has the wrong extension, and
    ''' when the finder is missing. It also throws when reading fails, wrapping the original
    ''' exception, and when the read returns Nothing. It therefore never returns Nothing.
    ''' </summary>
    Private Shared Function RequireRoadModel(ownerModel As ArrangementModel,
                                             storedReference As String) As RoadModel
        Dim reference = If(storedReference, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(reference) OrElse
           Not String.Equals(Path.GetExtension(reference), ".roadx", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException(
                "Не задан точный относительный путь к модели дороги .roadx.")
        End If

        If ownerModel Is Nothing OrElse ownerModel.ModelFinder Is Nothing Then
            Throw New InvalidOperationException(
                "Модель дороги недоступна: " & reference)
        End If

        Try
            Dim roadModel = ownerModel.ModelFinder.ReadModelFromPath(Of RoadModel)(reference)
            If roadModel IsNot Nothing Then
                Return roadModel
            End If
        Catch ex As Exception
            Throw New InvalidOperationException(
                "Модель дороги не открыта по сохранённому пути: " & reference, ex)
        End Try

        Throw New InvalidOperationException(
            "По сохранённому пути недоступна модель дороги: " & reference)
    End Function

    ''' <summary>
    ''' Trims the stored value, treating Nothing as empty, and returns the first choice whose path
    ''' matches it exactly, ignoring case. For example, Nothing or "  " both become "", which
    ''' matches the "not assigned" entry added by ConfigureCombo.
    ''' </summary>
    Private Shared Function FindChoice(choices As IEnumerable(Of BridgeConeRoadModelChoice),
                                       storedValue As String) As BridgeConeRoadModelChoice
        If choices Is Nothing Then Return Nothing

        Dim reference = If(storedValue, String.Empty).Trim()
        Return choices.FirstOrDefault(
            Function(item) String.Equals(item.RelativePath, reference, StringComparison.OrdinalIgnoreCase))
    End Function
End Class
