Partial Public NotInheritable Class BridgeConeDesignBuilder

End Class
