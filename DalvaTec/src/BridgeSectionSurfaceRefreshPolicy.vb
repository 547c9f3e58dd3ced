''' <summary>
''' Maps three flags to a surface status with a fixed priority: resolutionFailed wins with Failed,
''' then a resolved surface gives Available, then a configured but unresolved reference counts as
''' Failed, and only having no reference yields Missing.
''' </summary>
Friend NotInheritable Class BridgeSectionSurfaceRefreshPolicy
    Private Sub New()
    End Sub

    Friend Shared Function Decide(hasConfiguredReference As Boolean,
                                  surfaceResolved As Boolean,
                                  resolutionFailed As Boolean) As BridgeSectionSurfaceResolutionStatus

        If resolutionFailed Then
            Return BridgeSectionSurfaceResolutionStatus.Failed
        ElseIf surfaceResolved Then
            Return BridgeSectionSurfaceResolutionStatus.Available
        ElseIf hasConfiguredReference Then
            Return BridgeSectionSurfaceResolutionStatus.Failed
        Else
            Return BridgeSectionSurfaceResolutionStatus.Missing
        End If

    End Function

End Class
