' Holds immutable values for annotating a support cross-section: vertical intervals, cap and
' grillage segment sets, rack axes, linear measures, and a bundle of axes, measures and
' diagnostics. Each constructor copies the sequences it receives into read-only arrays, so later
' changes to the caller's collections do not show through. Measures compute their millimetre value
' once when they are built.
Imports System.Collections.Generic

''' <summary>Вертикальный интервал поперечного сечения.</summary>
Friend NotInheritable Class SupportSectionInterval
    Friend Sub New(minimum As Double, maximum As Double)
        Me._MinimumM = minimum
        Me._MaximumM = maximum
    End Sub
    Friend ReadOnly Property MinimumM As Double
    Friend ReadOnly Property MaximumM As Double
End Class

''' <summary>Комплект элементов поперечного сечения, используемых для измерения и аннотирования плана.</summary>
Friend NotInheritable Class SupportSectionEndReference
    Friend Sub New(capSegments As IEnumerable(Of SupportSectionSegment), grillageSegments As IEnumerable(Of SupportSectionSegment))
        ' A Nothing segment sequence becomes an empty list, so consumers can enumerate both sets
        ' without null checks.
        Me._CapSegments = Array.AsReadOnly(If(capSegments, Enumerable.Empty(Of SupportSectionSegment)()).ToArray())
        Me._GrillageSegments = Array.AsReadOnly(If(grillageSegments, Enumerable.Empty(Of SupportSectionSegment)()).ToArray())
    End Sub
    Friend ReadOnly Property CapSegments As IReadOnlyList(Of SupportSectionSegment)
    Friend ReadOnly Property GrillageSegments As IReadOnlyList(Of SupportSectionSegment)
End Class

''' <summary>Ось стойки в поперечном сечении.</summary>
Friend NotInheritable Class SupportSectionAxis
    ''' <summary>
    ''' The number and station are read from rack when the axis is built, so rack must not be
    ''' Nothing. Later changes to rack are not reflected in the axis.
    ''' </summary>
    Friend Sub New(rack As SupportSectionRackStation, minimum As Double, maximum As Double, ownerValue As Integer)
        Me._RackNumber = rack.Number
        Me._StationM = rack.StationM
        Me._MinimumZ = minimum
        Me._MaximumZ = maximum
        Me._Owner = ownerValue
    End Sub
    Friend ReadOnly Property RackNumber As Integer
    ''' <summary>Расстояние от текущей левой грани.</summary>
    Friend ReadOnly Property StationM As Double
    Friend ReadOnly Property MinimumZ As Double
    Friend ReadOnly Property MaximumZ As Double
    Friend ReadOnly Property Owner As Integer
End Class

''' <summary>Линейный размер поперечного сечения с координатами выноски.</summary>
Friend NotInheritable Class SupportSectionMeasure
    ''' <summary>
    ''' Both witness points sit at elevation z. ValueMm is (x2 − x1) × 1000; for example, x1 = 1.2
    ''' and x2 = 3.0 give 1800. It is negative when x2 is less than x1. SecondRackNumber may be
    ''' Nothing.
    ''' </summary>
    Friend Sub New(kindValue As SupportSectionMeasureKind, ownerValue As Integer, first As Integer, second As System.Nullable(Of Integer), z As Double, x1 As Double, x2 As Double)
        Me._Kind = kindValue
        Me._Owner = ownerValue
        Me._FirstRackNumber = first
        Me._SecondRackNumber = second
        Me._MeasurementElevationM = z
        Me._WitnessStart = New SupportPreviewPoint(x1, z)
        Me._WitnessEnd = New SupportPreviewPoint(x2, z)
        Me._ValueMm = (x2 - x1) * 1000
    End Sub
    Friend ReadOnly Property Kind As SupportSectionMeasureKind
    Friend ReadOnly Property Owner As Integer
    Friend ReadOnly Property FirstRackNumber As Integer
    Friend ReadOnly Property SecondRackNumber As Integer?
    Friend ReadOnly Property MeasurementElevationM As Double
    Friend ReadOnly Property WitnessStart As SupportPreviewPoint
    Friend ReadOnly Property WitnessEnd As SupportPreviewPoint
    Friend ReadOnly Property ValueMm As Double
End Class

''' <summary>Оформляемая чертежная часть сечения.</summary>
Friend NotInheritable Class SupportSectionAnnotations
    ''' <summary>
    ''' Unlike the segment sets, axes and measures must not be Nothing. Duplicate diagnostic strings
    ''' are removed, so repeating the same message adds it only once.
    ''' </summary>
    Friend Sub New(axesValue As IEnumerable(Of SupportSectionAxis), measuresValue As IEnumerable(Of SupportSectionMeasure), diagnosticsValue As IEnumerable(Of String))
        Me._Axes = Array.AsReadOnly(axesValue.ToArray())
        Me._Measures = Array.AsReadOnly(measuresValue.ToArray())
        Me._Diagnostics = Array.AsReadOnly(diagnosticsValue.Distinct().ToArray())
    End Sub
    Friend ReadOnly Property Axes As IReadOnlyList(Of SupportSectionAxis)
    Friend ReadOnly Property Measures As IReadOnlyList(Of SupportSectionMeasure)
    Friend ReadOnly Property Diagnostics As IReadOnlyList(Of String)
End Class
