Imports System.Windows.Forms

Partial Friend NotInheritable Class BridgeVoiceSetupDialog
    Inherits Form

    Private ReadOnly _path As TextBox
    Private ReadOnly _status As Label
    Private ReadOnly _install As Button
    Private ReadOnly _choose As Button

End Class
