''' <summary>
''' No member is 0, so an unset end matches neither Start nor Finish.
''' </summary>
Public Enum BridgeConeDesignEndPosition
    Start = 1
    Finish = 2
End Enum
