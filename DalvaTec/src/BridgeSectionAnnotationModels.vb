''' <summary>
''' Holds annotation style settings measured in paper millimetres, a contour record, and a session
''' that gathers clicked points for a measure or an elevation annotation. The style checks its own
''' values, and PaperToModel turns paper lengths into model lengths through the scale denominator. A
''' session does nothing until StartMeasure or StartElevation is called. After that, each
''' AcceptPoint call moves it one stage forward and returns True on the final point. Completion sets
''' the mode back to None but keeps the collected points, so they can still be read.
''' </summary>
Friend NotInheritable Class BridgeSectionAnnotationStyle
    Property ScaleDenominator As Double = 50.0
    Property TextHeightMm As Double = 2.5
    Property TickSizeMm As Double = 2.5
    Property GapMm As Double = 1.0
    Property ExtensionOffsetMm As Double = 1.0
    Property ExtensionBeyondMm As Double = 1.5
    Property Precision As Integer = 2
    Property LayerName As String = "Размеры"

    Sub Validate()
        ValidatePositive(ScaleDenominator, NameOf(ScaleDenominator))
        ValidatePositive(TextHeightMm, NameOf(TextHeightMm))
        ValidatePositive(TickSizeMm, NameOf(TickSizeMm))
        ValidateNonNegative(GapMm, NameOf(GapMm))
        ValidateNonNegative(ExtensionOffsetMm, NameOf(ExtensionOffsetMm))
        ValidateNonNegative(ExtensionBeyondMm, NameOf(ExtensionBeyondMm))

        ' Precision counts decimal places, so only values 0 through 8 are accepted.
        If Precision < 0 OrElse Precision > 8 Then
            Throw New System.ArgumentException("Точность должна быть от 0 до 8.", NameOf(Precision))
        End If
        ' The pattern rejects any name containing one of < > / \ " : ; ? * | , = and also rejects
        ' blank names.
        If String.IsNullOrWhiteSpace(LayerName) OrElse System.Text.RegularExpressions.Regex.IsMatch(LayerName, "[<>/\\"":;?*|,=]") Then
            Throw New System.ArgumentException("Задано недопустимое имя слоя.", NameOf(LayerName))
        End If
    End Sub

    Shared Function PaperToModel(paperLengthMm As Double, scaleDenominator As Double) As Double
        ValidateNonNegative(paperLengthMm, NameOf(paperLengthMm))
        ValidatePositive(scaleDenominator, NameOf(scaleDenominator))
        ' For example, a 2.5 mm text height at 1:50 gives 2.5 * 50 / 1000 = 0.125.
        Return paperLengthMm * scaleDenominator / 1000.0
    End Function

    ''' <summary>
    ''' Builds a separate instance with all eight settings copied, so changing the copy leaves this
    ''' style untouched.
    ''' </summary>
    Friend Function Copy() As BridgeSectionAnnotationStyle
        Return New BridgeSectionAnnotationStyle() With {
            .ScaleDenominator = ScaleDenominator,
            .TextHeightMm = TextHeightMm,
            .TickSizeMm = TickSizeMm,
            .GapMm = GapMm,
            .ExtensionOffsetMm = ExtensionOffsetMm,
            .ExtensionBeyondMm = ExtensionBeyondMm,
            .Precision = Precision,
            .LayerName = LayerName}
    End Function

    Private Shared Sub ValidatePositive(value As Double, parameterName As String)
        ' The explicit NaN test is needed because NaN <= 0 is False, so a NaN would otherwise pass
        ' the check.
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse value <= 0.0 Then
            Throw New System.ArgumentException("Значение должно быть конечным положительным числом.", parameterName)
        End If
    End Sub

    Private Shared Sub ValidateNonNegative(value As Double, parameterName As String)
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse value < 0.0 Then
            Throw New System.ArgumentException("Значение должно быть конечным неотрицательным числом.", parameterName)
        End If
    End Sub
End Class

Friend NotInheritable Class BridgeSectionContour
    ReadOnly Property Points As System.Collections.Generic.List(Of Double())
    ReadOnly Property Closed As Boolean
    ReadOnly Property SourceKey As String

    ''' <summary>
    ''' Keeps the given list by reference without copying it, so later changes to that list show
    ''' through Points.
    ''' </summary>
    Sub New(points As System.Collections.Generic.List(Of Double()), closed As Boolean, sourceKey As String)
        _Points = points
        _Closed = closed
        _SourceKey = sourceKey
    End Sub
End Class

Friend NotInheritable Class BridgeSectionAnnotationSession
    Private _mode As BridgeSectionAnnotationMode
    ''' <summary>
    ''' Stage is 0 while idle, runs 1 to 3 in measure mode and 1 to 2 in elevation mode.
    ''' </summary>
    Private _stage As Integer
    Private _firstPoint As Double()
    Private _secondPoint As Double()
    Private _placementPoint As Double()

    Sub New()
    End Sub

    ReadOnly Property Mode As BridgeSectionAnnotationMode
        Get
            Return _mode
        End Get
    End Property

    ReadOnly Property Stage As Integer
        Get
            Return _stage
        End Get
    End Property

    ReadOnly Property FirstPoint As Double()
        Get
            ' Returns a clone, or Nothing if the point is not set yet, so callers cannot change
            ' the stored point.
            Return CopyPoint(_firstPoint)
        End Get
    End Property

    ReadOnly Property SecondPoint As Double()
        Get
            Return CopyPoint(_secondPoint)
        End Get
    End Property

    ReadOnly Property PlacementPoint As Double()
        Get
            Return CopyPoint(_placementPoint)
        End Get
    End Property

    Sub StartMeasure()
        Reset(BridgeSectionAnnotationMode.Measure)
    End Sub

    Sub StartElevation()
        Reset(BridgeSectionAnnotationMode.Elevation)
    End Sub

    Sub Cancel()
        Reset(BridgeSectionAnnotationMode.None)
    End Sub

    Function AcceptPoint(x As Double, y As Double) As Boolean
        ' Non-finite coordinates and calls made while no mode is active are ignored, and the state
        ' stays as it was.
        If Not IsFinite(x) OrElse Not IsFinite(y) OrElse _mode = BridgeSectionAnnotationMode.None Then Return False
        Dim point = New Double() {x, y}
        ' Elevation takes exactly two points with no distance check, so two identical clicks still
        ' complete it.
        If _mode = BridgeSectionAnnotationMode.Elevation Then
            If _stage = 1 Then
                _firstPoint = point : _stage = 2 : Return False
            Else
                _secondPoint = point : CompleteSession() : Return True
            End If
        End If

        Select Case _stage
            Case 1
                _firstPoint = point : _stage = 2
            Case 2
                ' A second measure point at zero distance from the first is rejected, and the
                ' stage stays at 2 so the user can click again.
                If _firstPoint Is Nothing OrElse BridgeSectionGeometry.Distance2D(_firstPoint(0), _firstPoint(1), x, y) <= 0.0 Then Return False
                _secondPoint = point : _stage = 3
            Case 3
                ' The third click only places the annotation and ends the session.
                _placementPoint = point : CompleteSession() : Return True
        End Select
        Return False
    End Function

    Private Sub Reset(mode As BridgeSectionAnnotationMode)
        _mode = mode
        ' Mode None gets stage 0, which makes AcceptPoint refuse input until a new start call.
        _stage = If(mode = BridgeSectionAnnotationMode.None, 0, 1)
        _firstPoint = Nothing
        _secondPoint = Nothing
        _placementPoint = Nothing
    End Sub

    ''' <summary>
    ''' The points are left in place so the caller can read them once AcceptPoint returns True, and
    ''' the next Reset clears them.
    ''' </summary>
    Private Sub CompleteSession()
        _mode = BridgeSectionAnnotationMode.None
        _stage = 0
    End Sub

    Private Shared Function CopyPoint(point As Double()) As Double()
        Return If(point IsNot Nothing, CType(point.Clone(), Double()), Nothing)
    End Function

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function
End Class
