Imports System

Namespace DrawingCore
''' <summary>
''' Immutable set of five visibility flags. Equals is not overridden here, so compare values with
''' SemanticallyEquals rather than by reference.
''' </summary>
Public NotInheritable Class ProjectionPlanAnnotationOptions
    ''' <summary>
    ''' Shared all-off instance; the None property returns this same object on every read instead of
    ''' building a new one.
    ''' </summary>
    Private Shared ReadOnly noneValue As ProjectionPlanAnnotationOptions =
        New ProjectionPlanAnnotationOptions(False, False, False, False, False)

    ''' <summary>
    ''' A new bridge plan shows every group except support-axis elevations.
    ''' </summary>
    Private Shared ReadOnly defaultValue As ProjectionPlanAnnotationOptions =
        New ProjectionPlanAnnotationOptions(True, True, True, True, False)

    ''' <summary>
    ''' Arguments map one-to-one, in order, to the five read-only properties, so changing any flag
    ''' means constructing a new instance with all five values.
    ''' </summary>
    Public Sub New(
                    ByVal showBridgeAxis As Boolean,
                    ByVal showSupportAxes As Boolean,
                    ByVal showSpanChain As Boolean,
                    ByVal showAxisLength As Boolean,
                    ByVal showSupportAxisElevations As Boolean)
        ' Read-only auto-properties can only be assigned through their backing fields here, during
        ' construction.
        _ShowBridgeAxis = showBridgeAxis
        _ShowSupportAxes = showSupportAxes
        _ShowSpanChain = showSpanChain
        _ShowAxisLength = showAxisLength
        _ShowSupportAxisElevations = showSupportAxisElevations
    End Sub

    Public Shared ReadOnly Property None As ProjectionPlanAnnotationOptions
        Get
            Return noneValue
        End Get
    End Property

    ''' <summary>
    ''' Every read returns the one shared instance with the first four flags on, so callers holding
    ''' it all share the same reference.
    ''' </summary>
    Public Shared ReadOnly Property DefaultNewBridgePlan As ProjectionPlanAnnotationOptions
        Get
            Return defaultValue
        End Get
    End Property

    Public ReadOnly Property ShowBridgeAxis As Boolean

    Public ReadOnly Property ShowSupportAxes As Boolean

    Public ReadOnly Property ShowSpanChain As Boolean

    Public ReadOnly Property ShowAxisLength As Boolean

    Public ReadOnly Property ShowSupportAxisElevations As Boolean

    Public Function SemanticallyEquals(
                                        ByVal other As ProjectionPlanAnnotationOptions) As Boolean
        ' Compares all five flags field by field; Nothing yields False rather than throwing, and a
        ' separately built New(True, True, True, True, False) compares True against
        ' DefaultNewBridgePlan.
        Return other IsNot Nothing AndAlso
            ShowBridgeAxis = other.ShowBridgeAxis AndAlso
            ShowSupportAxes = other.ShowSupportAxes AndAlso
            ShowSpanChain = other.ShowSpanChain AndAlso
            ShowAxisLength = other.ShowAxisLength AndAlso
            ShowSupportAxisElevations = other.ShowSupportAxisElevations
    End Function

    ''' <summary>
    ''' False only when all five flags are off, as in None.
    ''' </summary>
    Friend ReadOnly Property HasAny As Boolean
        Get
            ' OrElse stops at the first True flag, so for DefaultNewBridgePlan the result comes
            ' from ShowBridgeAxis alone, while None checks all five.
            Return ShowBridgeAxis OrElse
                ShowSupportAxes OrElse
                ShowSpanChain OrElse
                ShowAxisLength OrElse
                ShowSupportAxisElevations
        End Get
    End Property
End Class
End Namespace
