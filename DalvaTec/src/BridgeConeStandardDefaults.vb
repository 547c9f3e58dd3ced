' Derives a standard two-tier cone design for one bridge end from four abutment points: both ends
' of the backwall line and both ends of the cap's outer face. Create works on a JSON deep copy, so
' the caller's parameters stay untouched, and returns that copy as is when a standard design or
' reference is already present. Otherwise it checks the points and builds the tiers from the fixed
' constants. It asks BridgeConeStandardCalculator for the axis offset and writes the design,
' placement, approach extents and ground settings into the copy. Invalid input or a NaN or
' infinite derived value raises InvalidDataException.
Imports System.IO
Imports Newtonsoft.Json

Friend NotInheritable Class BridgeConeStandardDefaults
  ''' <summary>
  ''' Fixed heights in metres and slope ratios; the two tier heights add up to the 6.0 m drop from
  ''' the upper crest to the ground elevation set below.
  ''' </summary>
  Private Const UpperTierHeight As Double = 1.5R
  Private Const SideSlope As Double = 1.5R
  Private Const UpperFrontSlope As Double = 1.25R
  Private Const LowerTierHeight As Double = 4.5R
  Private Const LowerFrontSlope As Double = 1.75R
  Private Const ApproachLength As Double = 2.5R
  Private Const SideMargin As Double = 1.0R
  Private Const ExternalClearance As Double = 0.5R
  Private Const EarthDrop As Double = 0.3R
  ''' <summary>
  ''' Smallest width or projection still treated as positive.
  ''' </summary>
  Private Const CoordinateTolerance As Double = 0.000001R
  ''' <summary>
  ''' Largest X difference allowed between the two ends of one line for it to count as transverse.
  ''' </summary>
  Private Const SourceQuantizationTolerance As Double = 0.0015R

  Private Sub New()
  End Sub

  Friend Shared Function Create(cone As BridgeConeEndDesignParameters,
                                baseLeft As BridgeConeDesignPoint,
                                baseRight As BridgeConeDesignPoint,
                                spanLeft As BridgeConeDesignPoint,
                                spanRight As BridgeConeDesignPoint,
                                terrainSurfaceReference As String) As BridgeConeEndDesignParameters
    If cone Is Nothing Then Throw New ArgumentNullException(NameOf(cone))

    Dim result = CloneCone(cone)
    ' Either field being set is enough to skip everything below, including point validation, so
    ' repeated calls return the stored design unchanged.
    If result.StandardDesign IsNot Nothing _
       OrElse result.StandardReference IsNot Nothing Then Return result

    ValidatePoint(baseLeft, "левая точка шкафной стенки")
    ValidatePoint(baseRight, "правая точка шкафной стенки")
    ValidatePoint(spanLeft, "левая точка внешней грани насадки")
    ValidatePoint(spanRight, "правая точка внешней грани насадки")

    Dim baseMin = Math.Min(baseLeft.Y, baseRight.Y)
    Dim baseMax = Math.Max(baseLeft.Y, baseRight.Y)
    Dim spanMin = Math.Min(spanLeft.Y, spanRight.Y)
    Dim spanMax = Math.Max(spanLeft.Y, spanRight.Y)
    If Math.Abs(baseLeft.X - baseRight.X) > SourceQuantizationTolerance _
       OrElse Math.Abs(spanLeft.X - spanRight.X) > SourceQuantizationTolerance Then
      Throw New InvalidDataException("Линии насадки для типового конуса должны быть поперечными и параллельными.")
    End If

    Dim baseWidth = baseMax - baseMin
    Dim abutmentWidth = spanMax - spanMin
    If Not IsFinite(baseWidth) OrElse baseWidth <= CoordinateTolerance _
       OrElse Not IsFinite(abutmentWidth) OrElse abutmentWidth <= CoordinateTolerance Then
      Throw New InvalidDataException("Поперечные ширины шкафной стенки и насадки должны быть положительными.")
    End If

    Dim baseAxisX = (baseLeft.X + baseRight.X) * 0.5R
    Dim baseFarX = Math.Min(baseLeft.X, baseRight.X)
    Dim spanNearX = Math.Min(spanLeft.X, spanRight.X)
    Dim spanFarX = Math.Max(spanLeft.X, spanRight.X)
    ' The backwall must lie at larger X than the whole cap face: backwall at X 10.0 and face at X
    ' 8.5 give 1.5 and pass, while a face at X 10.2 gives -0.2 and fails.
    Dim minProjection = baseFarX - spanFarX
    If Not IsFinite(baseAxisX) OrElse Not IsFinite(minProjection) _
       OrElse minProjection <= CoordinateTolerance Then
      Throw New InvalidDataException("Шкафная стенка должна иметь положительную проекцию относительно внешней грани насадки.")
    End If

    ' Two metre margin per side: an abutment width of 12.6 gives 14.6.
    Dim minEmbankmentWidth = abutmentWidth + SideMargin * 2.0R
    Dim minimumProjection = ExternalClearance
    ' Crest is 0.3 below the lower cap point plus one upper tier; cap Z 100.0 and 100.2 give a
    ' crest of 101.2 and a base plane of 95.2.
    Dim upperEarthCrestElevation = Math.Min(spanLeft.Z, spanRight.Z) - EarthDrop + UpperTierHeight
    Dim calculatedUpperPlaneY = upperEarthCrestElevation - UpperTierHeight - LowerTierHeight
    RequireFinite(minEmbankmentWidth, "минимальная ширина насыпи")
    RequireFinite(minimumProjection, "минимальная проекция")
    RequireFinite(upperEarthCrestElevation, "отметка верхней земляной бровки")
    RequireFinite(calculatedUpperPlaneY, "расчётная отметка основания")

    Dim standardDesign As New BridgeConeStandardParameters With {
      .UpperTierHeight = UpperTierHeight,
      .MinimumEmbankmentWidth = minEmbankmentWidth,
      .AbutmentWidth = abutmentWidth,
      .SideSlope = SideSlope,
      .UpperFrontSlope = UpperFrontSlope,
      .MinimumProjection = minimumProjection
    }
    standardDesign.LowerTiers.Add(New BridgeConeStandardTierParameters With {
      .Height = LowerTierHeight,
      .FrontSlope = LowerFrontSlope
    })

    Dim calculation = BridgeConeStandardCalculator.Calculate(standardDesign)
    ' The calculated offset is measured toward larger X from the cap face end with the smaller X.
    Dim axisX = spanNearX + calculation.AxisOffsetD
    Dim centerY = (spanMin + spanMax) * 0.5R
    RequireFinite(axisX, "продольная привязка оси")
    RequireFinite(centerY, "поперечная привязка центра")

    result.StandardDesign = standardDesign
    result.StandardReference = New BridgeConeStandardReferenceParameters With {
      .AxisX = axisX,
      .CenterY = centerY,
      .UpperEarthCrestElevation = upperEarthCrestElevation
    }
    result.ApproachLength = ApproachLength
    result.StandardSideExtension = New BridgeConeStandardSideExtensionParameters With {
      .LeftExtent = ApproachLength,
      .RightExtent = ApproachLength,
      .LeftReserveLength = 5.0R,
      .RightReserveLength = 5.0R
    }
    ' A null, empty or whitespace terrain reference selects Project mode; the computed base plane
    ' becomes the ground elevation in both modes.
    result.GroundMode = If(String.IsNullOrWhiteSpace(terrainSurfaceReference),
                           BridgeConeDesignGroundMode.Project,
                           BridgeConeDesignGroundMode.Existing)
    result.GroundElevation = calculatedUpperPlaneY

    Return result
  End Function

  Private Shared Function CloneCone(value As BridgeConeEndDesignParameters) As BridgeConeEndDesignParameters
    ' Replace makes Json.NET create fresh collections instead of adding to lists already filled by
    ' constructors, so such lists are not doubled in the copy.
    Return JsonConvert.DeserializeObject(Of BridgeConeEndDesignParameters)(
      JsonConvert.SerializeObject(value),
      New JsonSerializerSettings() With {.ObjectCreationHandling = ObjectCreationHandling.Replace}
    )
  End Function

  Private Shared Sub ValidatePoint(point As BridgeConeDesignPoint, caption As String)
    If Not IsFinite(point.X) OrElse Not IsFinite(point.Y) OrElse Not IsFinite(point.Z) Then
      Throw New InvalidDataException("Недопустимая координата: " & caption & ".")
    End If
  End Sub

  Private Shared Sub RequireFinite(value As Double, caption As String)
    If Not IsFinite(value) Then
      Throw New InvalidDataException("Не удалось вычислить: " & caption & ".")
    End If
  End Sub

  Private Shared Function IsFinite(value As Double) As Boolean
    Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
  End Function
End Class
