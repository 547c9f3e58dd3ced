' Holds the display settings for one binding: section and cut flags, a base hatch and an optional
' section hatch override. EffectiveSectionHatch returns the override when one is set and the base
' hatch otherwise.
Namespace DrawingCore
Public NotInheritable Class SupportElementDisplay
    Public Sub New(bindingId As String, includeInSection As Boolean, allowCut As Boolean)
        ' The short form supplies an enabled hatch at 45 degrees with 3 mm spacing and no
        ' override, so EffectiveSectionHatch returns that base hatch.
        Me.New(bindingId, includeInSection, allowCut, New SupportHatchSettings(True, 45, 3), Nothing)
    End Sub

    Public Sub New(bindingId As String, includeInSection As Boolean, allowCut As Boolean, baseHatch As SupportHatchSettings, sectionHatchOverride As SupportHatchSettings)
        ' Only the base hatch is required. A Nothing override is accepted and means the base hatch
        ' is used for sections.
        If baseHatch Is Nothing Then Throw New ArgumentNullException(NameOf(baseHatch))
        _BindingId = ContractValidation.RequiredText(bindingId, NameOf(bindingId))
        _IncludeInSection = includeInSection
        _AllowCut = allowCut
        _BaseHatch = baseHatch
        _SectionHatchOverride = sectionHatchOverride
    End Sub

    Public ReadOnly Property BindingId As String
    Public ReadOnly Property IncludeInSection As Boolean
    Public ReadOnly Property AllowCut As Boolean
    Public ReadOnly Property BaseHatch As SupportHatchSettings
    Public ReadOnly Property SectionHatchOverride As SupportHatchSettings

    Public ReadOnly Property EffectiveSectionHatch As SupportHatchSettings
        Get
            Return If(SectionHatchOverride, BaseHatch)
        End Get
    End Property
End Class
End Namespace
