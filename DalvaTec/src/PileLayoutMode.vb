''' <summary>
''' Names pile layout choices: axis and overall layout mode, the source of the plan boundary, plan
''' dimension direction, and the plan reference.
''' </summary>
Public Enum PileLayoutAxisMode
    Intervals = 0
    ''' <summary>
    ''' [Single] is bracketed because Single is a Visual Basic keyword.
    ''' </summary>
    [Single] = 1
End Enum

Public Enum PileLayoutMode
    Legacy = 0
    ByIntervals = 1
    UnderRacks = 2
End Enum

Friend Enum PilePlanBoundarySourceKind
    Grillage = 0
    Nozzle = 1
End Enum

Friend Enum PilePlanDimensionDirection
    Columns = 0
    Rows = 1
End Enum

Public Enum PilePlanReference
    SupportHead = 0
    Grillage = 1
End Enum
