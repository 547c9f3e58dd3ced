' Describes a pile layout as settings for JSON serialization. The top-level definition carries a
' version, a mode, an optional fixed top elevation and the plan reference choices, plus one axis
' definition each for the along and across directions. Both classes provide DeepClone so a copy
' can be edited without touching the source.
Imports Newtonsoft.Json

Public Class PileLayoutAxisDefinition
    Public Property Mode As PileLayoutAxisMode = PileLayoutAxisMode.Intervals
    Public Property DiagramMm As String
    Public Property SingleOffsetMm As Double

    Public Function DeepClone() As PileLayoutAxisDefinition
        Return New PileLayoutAxisDefinition With {
            .Mode = Mode,
            .DiagramMm = DiagramMm,
            .SingleOffsetMm = SingleOffsetMm
        }
    End Function
End Class

Public Class PileLayoutDefinition
    Public Property Version As Integer = 1
    Public Property Mode As PileLayoutMode = PileLayoutMode.Legacy
    Public Property AlongAxis As PileLayoutAxisDefinition = New PileLayoutAxisDefinition()
    Public Property AcrossAxis As PileLayoutAxisDefinition = New PileLayoutAxisDefinition()
    Public Property FixedTopElevationM As Double?
    Public Property PlanReference As PilePlanReference = PilePlanReference.SupportHead
    ''' <summary>
    ''' A null value is left out of the JSON. PilePlanReferenceResolver checks HasValue on this
    ''' property to decide whether it overrides Mode and PlanReference.
    ''' </summary>
    <JsonProperty(NullValueHandling:=NullValueHandling.Ignore)>
    Public Property ExplicitPlanReference As PilePlanReference?

    ''' <summary>
    ''' Each axis is copied through its own DeepClone. An axis that is Nothing stays Nothing in the
    ''' copy instead of causing a null dereference.
    ''' </summary>
    Public Function DeepClone() As PileLayoutDefinition
        Return New PileLayoutDefinition With {
            .Version = Version,
            .Mode = Mode,
            .AlongAxis = If(AlongAxis Is Nothing, Nothing, AlongAxis.DeepClone()),
            .AcrossAxis = If(AcrossAxis Is Nothing, Nothing, AcrossAxis.DeepClone()),
            .FixedTopElevationM = FixedTopElevationM,
            .PlanReference = PlanReference,
            .ExplicitPlanReference = ExplicitPlanReference
        }
    End Function
End Class
