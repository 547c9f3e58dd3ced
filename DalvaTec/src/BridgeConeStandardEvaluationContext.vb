' Binds one standard cone's parameters, reference and calculation result so that callers can
' evaluate by section role and chart parameter alone. Every evaluation first validates the chart
' through the shared geometry class, then delegates to a geometry kernel with the stored data. The
' finished B0 evaluation composes the other two. It takes the baseline of tier 1 at that tier's
' inner depth. For a positive finished height it also takes a miter direction between an incoming
' patch, chosen from the first two tiers' front slopes, and an outgoing slope patch on tier 1.
Imports System.IO

Friend NotInheritable Class BridgeConeStandardEvaluationContext

    Private ReadOnly specification As BridgeConeStandardParameters
    Private ReadOnly reference As BridgeConeStandardReference
    Private ReadOnly calculation As BridgeConeStandardCalculationResult

    Friend Sub New(ByVal specification As BridgeConeStandardParameters,
                   ByVal reference As BridgeConeStandardReference,
                   ByVal calculation As BridgeConeStandardCalculationResult)
        Me.specification = specification
        Me.reference = reference
        Me.calculation = calculation
    End Sub

    Friend ReadOnly Property AbutmentWidth As Double
        Get
            Return specification.AbutmentWidth
        End Get
    End Property

    ''' <summary>
    ''' Only the chart is checked here; tierIndex and depth reach the kernel unchanged.
    ''' </summary>
    Friend Function EvaluateBaselineJet(ByVal tierIndex As Integer,
                                        ByVal depth As Double,
                                        ByVal role As BridgeConeDesignSectionRole,
                                        ByVal chartParameter As Double) As BridgeConeStandardBaselineJet

        BridgeConeDesignGeometry.StandardValidateContextChart(role, chartParameter)
        Return BridgeConeDesignGeometry.StandardEvaluateBaselineKernel(specification, reference, calculation,
                                                                      tierIndex, depth, role, chartParameter)

    End Function

    Friend Function EvaluateMiterJet(ByVal role As BridgeConeDesignSectionRole,
                                     ByVal chartParameter As Double,
                                     ByVal incoming As BridgeConeStandardPatchDescriptor,
                                     ByVal outgoing As BridgeConeStandardPatchDescriptor) As BridgeConeStandardDirectionJet

        BridgeConeDesignGeometry.StandardValidateContextChart(role, chartParameter)
        Return BridgeConeDesignGeometry.StandardEvaluateMiterKernel(calculation, role, chartParameter, incoming, outgoing)

    End Function

    Friend Function EvaluateFinishedB0Jet(ByVal role As BridgeConeDesignSectionRole,
                                          ByVal chartParameter As Double,
                                          ByVal finishedHeight As Double) As BridgeConeStandardFinishedBaselineJet

        BridgeConeDesignGeometry.StandardValidateContextChart(role, chartParameter)
        StandardAttachedContextRequireFinite(finishedHeight, "Высота готовой поверхности")

        If finishedHeight < 0.0 Then

            Throw New InvalidDataException("Высота готовой поверхности не может быть отрицательной.")

        End If

        ' Both Tiers(0) and Tiers(1) are read below, so fewer than two tiers is an error.
        If calculation.Tiers.Count < 2 Then

            Throw New InvalidDataException("Для границы B0 необходим первый нижний ярус типового конуса.")

        End If

        Dim jet As BridgeConeStandardFinishedBaselineJet
        Dim upperTier As BridgeConeStandardTierResult = calculation.Tiers(0)
        Dim lowerTier As BridgeConeStandardTierResult = calculation.Tiers(1)

        ' A flatter lower tier is rejected; the two accepted cases, equal or steeper, select
        ' different incoming patches below.
        If lowerTier.FrontSlope < upperTier.FrontSlope Then

            Throw New InvalidDataException("Фронтальный откос первого нижнего яруса не может быть меньше откоса верхнего яруса.")

        End If

        Dim baseline As BridgeConeStandardBaselineJet = EvaluateBaselineJet(1, lowerTier.InnerDepth, role, chartParameter)

        ' At zero height no miter is evaluated, and the jet is built from the baseline alone with
        ' Nothing for the direction.
        If finishedHeight = 0.0 Then

            jet = BridgeConeDesignGeometry.CreateStandardFinishedBaselineJet(baseline, Nothing, finishedHeight)

        Else

            Dim incoming As BridgeConeStandardPatchDescriptor

            ' Equal front slopes give a slope descriptor on tier 0; a steeper lower tier gives a
            ' horizontal wedge descriptor with tier index -1.
            If lowerTier.FrontSlope = upperTier.FrontSlope Then

                incoming = New BridgeConeStandardPatchDescriptor(BridgeConeStandardPatchKind.Slope, 0)

            Else

                incoming = New BridgeConeStandardPatchDescriptor(BridgeConeStandardPatchKind.HorizontalWedge, -1)

            End If

            ' The outgoing side is a slope patch on tier 1 in both cases.
            Dim outgoing As New BridgeConeStandardPatchDescriptor(BridgeConeStandardPatchKind.Slope, 1)
            Dim miter As BridgeConeStandardDirectionJet = EvaluateMiterJet(role, chartParameter, incoming, outgoing)
            jet = BridgeConeDesignGeometry.CreateStandardFinishedBaselineJet(baseline, miter, finishedHeight)

        End If

        Return jet

    End Function

    Private Shared Sub StandardAttachedContextRequireFinite(ByVal value As Double, ByVal caption As String)

        ' Besides NaN and infinities this also rejects magnitudes above a fixed cap, which the arc
        ' class's own finite check does not.
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse Math.Abs(value) > 5.6177910464447366E+306 Then

            Throw New InvalidDataException(caption & " содержит недопустимое число.")

        End If

    End Sub

End Class
