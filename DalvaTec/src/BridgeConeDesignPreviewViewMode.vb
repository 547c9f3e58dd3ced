''' <summary>
''' The view modes of BridgeConeDesignPreviewControl.ViewMode (0 plan, 1 section, 2 3D).
''' </summary>
Public Enum BridgeConeDesignPreviewViewMode
    Plan = 0
    Full3D = 2
End Enum
