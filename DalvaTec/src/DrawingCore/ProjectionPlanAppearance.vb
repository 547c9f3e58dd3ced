' Holds the effective drawing style of a plan element (colour, lineweight, linetype name and
' scale) together with a fingerprint of the source state, and rejects non-finite or out-of-range
' numbers and missing text at construction.
Imports System

Namespace DrawingCore
Public NotInheritable Class ProjectionPlanAppearance
    Public Sub New(
                    ByVal effectiveColorArgb As Integer,
                    ByVal effectiveLineweightMillimetres As Double,
                    ByVal effectiveLinetypeName As String,
                    ByVal effectiveLinetypeScale As Double,
                    ByVal sourceStateFingerprint As String)
        ' Finiteness is checked before the range tests, so NaN or infinity fail with their own
        ' error; a zero lineweight passes, while the linetype scale must be above zero.
        ProjectionPlanGeometryValidation.Finite(effectiveLineweightMillimetres, NameOf(effectiveLineweightMillimetres))
        ProjectionPlanGeometryValidation.Finite(effectiveLinetypeScale, NameOf(effectiveLinetypeScale))
        If effectiveLineweightMillimetres < 0.0R Then Throw New ArgumentOutOfRangeException(NameOf(effectiveLineweightMillimetres))
        If effectiveLinetypeScale <= 0.0R Then Throw New ArgumentOutOfRangeException(NameOf(effectiveLinetypeScale))
        ' The colour is stored without any check, so any Integer value is accepted.
        _EffectiveColorArgb = effectiveColorArgb
        _EffectiveLineweightMillimetres = effectiveLineweightMillimetres
        _EffectiveLinetypeName = ProjectionPlanGeometryValidation.RequiredText(
            effectiveLinetypeName,
            NameOf(effectiveLinetypeName))
        _EffectiveLinetypeScale = effectiveLinetypeScale
        _SourceStateFingerprint = ProjectionPlanGeometryValidation.RequiredText(
            sourceStateFingerprint,
            NameOf(sourceStateFingerprint))
    End Sub

    Public ReadOnly Property EffectiveColorArgb As Integer

    Public ReadOnly Property EffectiveLineweightMillimetres As Double

    Public ReadOnly Property EffectiveLinetypeName As String

    Public ReadOnly Property EffectiveLinetypeScale As Double

    Public ReadOnly Property SourceStateFingerprint As String
End Class
End Namespace
