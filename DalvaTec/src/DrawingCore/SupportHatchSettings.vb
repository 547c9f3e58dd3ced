' Holds immutable hatch parameters. The constructor rejects NaN, infinity and out-of-range values,
' so every instance has an angle within -180..180 degrees and a spacing within 0.5..20 mm.
Namespace DrawingCore
Public NotInheritable Class SupportHatchSettings
    Public Sub New(Optional enabled As Boolean = True, Optional angleDegrees As Double = 45.0, Optional spacingMm As Double = 3.0)
        If Double.IsNaN(angleDegrees) OrElse Double.IsInfinity(angleDegrees) OrElse angleDegrees < -180.0 OrElse angleDegrees > 180.0 Then
            Throw New ArgumentOutOfRangeException(NameOf(angleDegrees))
        End If
        ' The bounds are inclusive: 0.5 and 20.0 pass, while 0.49 or 0 throws
        ' ArgumentOutOfRangeException naming spacingMm.
        If Double.IsNaN(spacingMm) OrElse Double.IsInfinity(spacingMm) OrElse spacingMm < 0.5 OrElse spacingMm > 20.0 Then
            Throw New ArgumentOutOfRangeException(NameOf(spacingMm))
        End If

        _Enabled = enabled
        _AngleDegrees = angleDegrees
        _SpacingMm = spacingMm
    End Sub

    Public ReadOnly Property Enabled As Boolean
    Public ReadOnly Property AngleDegrees As Double
    Public ReadOnly Property SpacingMm As Double
End Class
End Namespace
