''' <summary>
''' Values are the crest combo index plus one (По размерам, По контуру крыльев в плане).
''' </summary>
Public Enum BridgeConeDesignCrestMode
    ManualDimensions = 1
    SupportContour = 2
End Enum
