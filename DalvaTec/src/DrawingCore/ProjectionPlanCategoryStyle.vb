' Describes one explicit style override for a single plan category, keyed by a category name, with
' three optional parts: stroke colour, line width and line pattern. The constructor rejects a
' style that overrides nothing and limits line widths to a fixed table, which
' GetSupportedLineWidthsMm exposes only as a copy. SemanticallyEquals compares two such styles
' field by field.
Namespace DrawingCore
''' <summary>
''' Явное переопределение свойств одной категории инженерного плана.
''' </summary>
Public NotInheritable Class ProjectionPlanCategoryStyle

    ''' <summary>
    ''' Fixed table of permitted line widths in millimetres, in ascending order. The constructor
    ''' matches against it, and GetSupportedLineWidthsMm hands out copies of it.
    ''' </summary>
    Private Shared ReadOnly SupportedLineWidthsMm As Double() = {
        0.05,
        0.09,
        0.13,
        0.15,
        0.18,
        0.2,
        0.25,
        0.3,
        0.35,
        0.4,
        0.5,
        0.53,
        0.6,
        0.7,
        0.8,
        0.9,
        1.0,
        1.06,
        1.2,
        1.4,
        1.58,
        2.0,
        2.11}

    Friend Shared Function GetSupportedLineWidthsMm() _
        As IReadOnlyList(Of Double)

        ' Cloning before wrapping means the returned list does not share storage with the shared
        ' array, so no caller can alter the table that later validation reads.
        Return Array.AsReadOnly(DirectCast(SupportedLineWidthsMm.Clone(), Double()))

    End Function

    Public Sub New(
        categoryKey As String,
        strokeRgb As Integer?,
        lineWidthMm As Double?,
        linePattern As ProjectionPlanLinePattern?)

        If String.IsNullOrWhiteSpace(categoryKey) Then _
            Throw New ArgumentException(
                "Ключ категории плана не задан.", NameOf(categoryKey))
        ' The colour must fit in 24 bits, from 0 to 16777215, which is three 8-bit channels; a
        ' negative value or 16777216 throws.
        If strokeRgb.HasValue AndAlso (
            strokeRgb.Value < 0 OrElse
            strokeRgb.Value > 16777215) Then _
            Throw New ArgumentOutOfRangeException(NameOf(strokeRgb))
        ' A width is accepted when it lies within 1e-12 of a table entry, so 0.25 passes and 0.26
        ' throws.
        If lineWidthMm.HasValue AndAlso
            Not SupportedLineWidthsMm.Any(
                Function(value) Math.Abs(lineWidthMm.Value - value) <= 0.000000000001) Then _
            Throw New ArgumentException(
                "Толщина линии не поддерживается форматом DWG/DXF.",
                NameOf(lineWidthMm))
        If linePattern.HasValue Then _
            ContractValidation.ValidateEnum(linePattern.Value, NameOf(linePattern))
        ' At least one of the three overrides must be present; a style with all three left as
        ' Nothing throws.
        If Not strokeRgb.HasValue AndAlso
            Not lineWidthMm.HasValue AndAlso
            Not linePattern.HasValue Then _
            Throw New ArgumentException(
                "Стиль категории плана не содержит переопределений.")

        _CategoryKey = categoryKey
        _StrokeRgb = strokeRgb
        _LineWidthMm = lineWidthMm
        _LinePattern = linePattern
    End Sub

    Public ReadOnly Property CategoryKey As String
    Public ReadOnly Property StrokeRgb As Integer?
    Public ReadOnly Property LineWidthMm As Double?
    Public ReadOnly Property LinePattern As ProjectionPlanLinePattern?

    ''' <summary>
    ''' Category keys compare ordinally, so letter case matters, and widths compare as exact Double
    ''' values.
    ''' </summary>
    Friend Function SemanticallyEquals(
        other As ProjectionPlanCategoryStyle) As Boolean

        Return other IsNot Nothing AndAlso
            String.Equals(CategoryKey, other.CategoryKey, StringComparison.Ordinal) AndAlso
            Nullable.Equals(StrokeRgb, other.StrokeRgb) AndAlso
            Nullable.Equals(LineWidthMm, other.LineWidthMm) AndAlso
            Nullable.Equals(LinePattern, other.LinePattern)

    End Function

End Class

End Namespace
