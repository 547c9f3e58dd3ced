' Immutable description of one support drawing view on paper: id, kind, paper origin, scale
' denominator and section coordinate. All of it is validated at construction, so instances built
' in code or read by the file store hold the same rules.
Namespace DrawingCore
Public NotInheritable Class SupportViewDefinition
    Public ReadOnly Property ViewId As String
    Public ReadOnly Property Kind As SupportViewKind
    Public ReadOnly Property PaperOrigin As PaperPoint2
    Public ReadOnly Property ScaleDenominator As Double
    Public ReadOnly Property SectionYMetres As Double

    Public Sub New(viewId As String,
                   kind As SupportViewKind,
                   paperOrigin As PaperPoint2,
                   scaleDenominator As Double,
                   sectionYMetres As Double)
        If paperOrigin Is Nothing Then
            Throw New ArgumentNullException(NameOf(paperOrigin))
        End If
        ContractValidation.ValidateEnum(kind, NameOf(kind))
        ContractValidation.Finite(scaleDenominator, NameOf(scaleDenominator))
        ContractValidation.Finite(sectionYMetres, NameOf(sectionYMetres))
        ' Zero or negative denominators are rejected, e.g. 0 or -50; sectionYMetres may be any
        ' value that passes its finiteness check, including zero and negatives.
        If scaleDenominator <= 0.0R Then
            Throw New ArgumentOutOfRangeException(NameOf(scaleDenominator))
        End If
        ' The id is checked last, so a bad id is reported only after the other arguments have
        ' passed.
        Me.ViewId = ContractValidation.RequiredText(viewId, NameOf(viewId))
        Me.Kind = kind
        Me.PaperOrigin = paperOrigin
        Me.ScaleDenominator = scaleDenominator
        Me.SectionYMetres = sectionYMetres
    End Sub
End Class
End Namespace
