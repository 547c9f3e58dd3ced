' Registers only RopExample1Module with the plugin platform, returning its type from the GetTypes
' override.
Imports Topomatic.ApplicationPlatform.Plugins

Namespace RopExample1
    Public Class RopExample1PluginHost
        Inherits PluginHostInitializator

        Protected Overrides Function GetTypes() As Type()
            Return New Type() {GetType(RopExample1Module)}
        End Function
    End Class

End Namespace
