''' <summary>
''' Values are the indexes of the toe combo items (Нет, Бетонный упор, Рисберма, Упор и рисберма).
''' </summary>
Public Enum BridgeConeDesignToeMode
    None = 0
    ConcreteStop = 1
    Riprap = 2
    ConcreteStopAndRiprap = 3
End Enum
