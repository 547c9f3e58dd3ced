' Describes the drawing's line widths, dash pattern, text heights, arrow size, dimension distances
' and font key as immutable values with built-in defaults. Each constructor argument is
' range-checked and two pairs are cross-checked. Nothing is assigned until every check passes, so
' an instance never holds a value outside these rules. SemanticallyEquals compares every property,
' which CubeDrawingSession uses to ignore appearance edits that change nothing. ValidateText is
' also used by CubeDrawingTitleFields.
Namespace DrawingCore
Public NotInheritable Class CubeDrawingStyle
    Public Sub New(
        Optional name As String = "Базовый",
        Optional fontKey As String = "gost-common-italic",
        Optional visibleLineWidthMm As Double = 0.5,
        Optional thinLineWidthMm As Double = 0.25,
        Optional hiddenDashLengthMm As Double = 3.0,
        Optional hiddenGapLengthMm As Double = 1.0,
        Optional dimensionTextHeightMm As Double = 3.5,
        Optional noteTextHeightMm As Double = 3.5,
        Optional smallTextHeightMm As Double = 2.5,
        Optional titleTextHeightMm As Double = 5.0,
        Optional arrowLengthMm As Double = 3.0,
        Optional arrowHalfWidthMm As Double = 0.5,
        Optional horizontalDimensionOffsetMm As Double = 12.0,
        Optional verticalDimensionOffsetMm As Double = 15.0,
        Optional textGapMm As Double = 1.5)

        ' Name must be non-blank and at most 120 characters long.
        ValidateText(name, 120, NameOf(name), allowEmpty:=False)
        ' Only these two keys are accepted; any other string, including Nothing, throws.
        If fontKey <> "gost-common-italic" AndAlso
           fontKey <> "gost-common" Then
            Throw New ArgumentException("Неизвестный ключ шрифта.", NameOf(fontKey))
        End If
        ' Each value must lie in (0, maximum]. For example, a visible line width of 5.0 passes,
        ' while 5.01, 0 or NaN throws.
        ValidateNumber(visibleLineWidthMm, 5.0, NameOf(visibleLineWidthMm))
        ValidateNumber(thinLineWidthMm, 5.0, NameOf(thinLineWidthMm))
        ValidateNumber(hiddenDashLengthMm, 50.0, NameOf(hiddenDashLengthMm))
        ValidateNumber(hiddenGapLengthMm, 50.0, NameOf(hiddenGapLengthMm))
        ValidateNumber(dimensionTextHeightMm, 20.0, NameOf(dimensionTextHeightMm))
        ValidateNumber(noteTextHeightMm, 20.0, NameOf(noteTextHeightMm))
        ValidateNumber(smallTextHeightMm, 20.0, NameOf(smallTextHeightMm))
        ValidateNumber(titleTextHeightMm, 20.0, NameOf(titleTextHeightMm))
        ValidateNumber(arrowLengthMm, 20.0, NameOf(arrowLengthMm))
        ValidateNumber(arrowHalfWidthMm, 5.0, NameOf(arrowHalfWidthMm))
        ValidateNumber(horizontalDimensionOffsetMm, 200.0, NameOf(horizontalDimensionOffsetMm))
        ValidateNumber(verticalDimensionOffsetMm, 200.0, NameOf(verticalDimensionOffsetMm))
        ValidateNumber(textGapMm, 20.0, NameOf(textGapMm))
        ' The thin line may equal the visible line but not exceed it. The defaults 0.25 and 0.5
        ' pass, while 0.6 against 0.5 fails.
        If thinLineWidthMm > visibleLineWidthMm Then
            Throw New ArgumentException("Толщина тонкой линии не должна превышать толщину основной линии.", NameOf(thinLineWidthMm))
        End If
        ' Half width may not exceed length; the defaults are 0.5 against 3.0.
        If arrowHalfWidthMm > arrowLengthMm Then
            Throw New ArgumentException("Полуширина стрелки не должна превышать ее длину.", NameOf(arrowHalfWidthMm))
        End If

        ' Assignment happens only after every check, so a rejected argument leaves no half-built
        ' instance.
        Me.Name = name
        Me.FontKey = fontKey
        Me.VisibleLineWidthMm = visibleLineWidthMm
        Me.ThinLineWidthMm = thinLineWidthMm
        Me.HiddenDashLengthMm = hiddenDashLengthMm
        Me.HiddenGapLengthMm = hiddenGapLengthMm
        Me.DimensionTextHeightMm = dimensionTextHeightMm
        Me.NoteTextHeightMm = noteTextHeightMm
        Me.SmallTextHeightMm = smallTextHeightMm
        Me.TitleTextHeightMm = titleTextHeightMm
        Me.ArrowLengthMm = arrowLengthMm
        Me.ArrowHalfWidthMm = arrowHalfWidthMm
        Me.HorizontalDimensionOffsetMm = horizontalDimensionOffsetMm
        Me.VerticalDimensionOffsetMm = verticalDimensionOffsetMm
        Me.TextGapMm = textGapMm
    End Sub

    Public ReadOnly Property Name As String
    Public ReadOnly Property FontKey As String
    Public ReadOnly Property VisibleLineWidthMm As Double
    Public ReadOnly Property ThinLineWidthMm As Double
    Public ReadOnly Property HiddenDashLengthMm As Double
    Public ReadOnly Property HiddenGapLengthMm As Double
    Public ReadOnly Property DimensionTextHeightMm As Double
    Public ReadOnly Property NoteTextHeightMm As Double
    Public ReadOnly Property SmallTextHeightMm As Double
    Public ReadOnly Property TitleTextHeightMm As Double
    Public ReadOnly Property ArrowLengthMm As Double
    Public ReadOnly Property ArrowHalfWidthMm As Double
    Public ReadOnly Property HorizontalDimensionOffsetMm As Double
    Public ReadOnly Property VerticalDimensionOffsetMm As Double
    Public ReadOnly Property TextGapMm As Double

    ''' <summary>
    ''' Equivalent to calling the constructor with every default.
    ''' </summary>
    Public Shared Function CreateDefault() As CubeDrawingStyle
        Return New CubeDrawingStyle()
    End Function

    ''' <summary>
    ''' Compares all fifteen properties, Name included, so two styles that differ only in name count
    ''' as different.
    ''' </summary>
    Public Function SemanticallyEquals(other As CubeDrawingStyle) As Boolean
        Return other IsNot Nothing AndAlso
            Name = other.Name AndAlso
            FontKey = other.FontKey AndAlso
            VisibleLineWidthMm = other.VisibleLineWidthMm AndAlso
            ThinLineWidthMm = other.ThinLineWidthMm AndAlso
            HiddenDashLengthMm = other.HiddenDashLengthMm AndAlso
            HiddenGapLengthMm = other.HiddenGapLengthMm AndAlso
            DimensionTextHeightMm = other.DimensionTextHeightMm AndAlso
            NoteTextHeightMm = other.NoteTextHeightMm AndAlso
            SmallTextHeightMm = other.SmallTextHeightMm AndAlso
            TitleTextHeightMm = other.TitleTextHeightMm AndAlso
            ArrowLengthMm = other.ArrowLengthMm AndAlso
            ArrowHalfWidthMm = other.ArrowHalfWidthMm AndAlso
            HorizontalDimensionOffsetMm = other.HorizontalDimensionOffsetMm AndAlso
            VerticalDimensionOffsetMm = other.VerticalDimensionOffsetMm AndAlso
            TextGapMm = other.TextGapMm
    End Function

    ''' <summary>
    ''' The explicit IsNaN test is needed because comparisons with NaN are False, so NaN would pass
    ''' both range tests. The maximum itself is allowed.
    ''' </summary>
    Private Shared Sub ValidateNumber(value As Double, maximum As Double, parameterName As String)
        If value <= 0.0 OrElse value > maximum OrElse
           Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
            Throw New ArgumentException("Значение должно быть конечным положительным числом в допустимом диапазоне.", parameterName)
        End If
    End Sub

    ''' <summary>
    ''' Nothing and text over maximumLength always fail. Blank or whitespace-only text fails only
    ''' when allowEmpty is False, so "  " passes for a title field but not for a style name.
    ''' </summary>
    Friend Shared Sub ValidateText(value As String, maximumLength As Integer, parameterName As String, allowEmpty As Boolean)
        If value Is Nothing OrElse
           (Not allowEmpty AndAlso String.IsNullOrWhiteSpace(value)) OrElse
           value.Length > maximumLength Then
            Throw New ArgumentException("Текстовое значение отсутствует или превышает допустимую длину.", parameterName)
        End If
    End Sub
End Class
End Namespace
