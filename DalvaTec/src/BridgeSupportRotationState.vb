' Holds one support's rotation data: alignment, minimum and current left and right gaps, initial
' and target left and right stations, a traversal sign and the last common station shift. It is a
' plain container with no logic of its own.
Option Strict On
Option Explicit On

'''<summary>Хранит геометрические состояния опоры и их перевод в индивидуальные станции створов.</summary>
Friend NotInheritable Class BridgeSupportRotationState
    Friend Property SupportNumber As Integer
    Friend Property Alignment As Topomatic.Alg.Alignment
    Friend Property MinimumGap As Double
    Friend Property CurrentLeftGap As Double
    Friend Property CurrentRightGap As Double
    Friend Property InitialLeftStation As Double
    Friend Property InitialRightStation As Double
    Friend Property TargetLeftStation As Double
    Friend Property TargetRightStation As Double
    Friend Property TraversalSign As Integer
    Friend Property LastCommonStationShift As Double
End Class
