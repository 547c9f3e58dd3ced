Imports Topomatic.ApplicationPlatform

Namespace RopExample1
    ''' <summary>
    ''' The bridge palette in the host's common windows and the ribbon build-status indicator that
    ''' reads its selection. Kept apart: both need PanelProjectBridge.
    ''' </summary>
    Partial Public Class RopExample1Module

        Friend Const PaletteWindowId As String = "PanelProjectBridge_uid"

        Private _palette As PanelProjectBridge

        Private Sub StartPalette()
            Dim host = ApplicationHost.Current
            If host Is Nothing OrElse host.MainForm Is Nothing Then Return
            _palette = New PanelProjectBridge()
            host.MainForm.CommonWindows(PaletteWindowId) = New CommonWindow("Искусственные сооружения", _palette)
            BridgeRibbonStatusRuntime.Start(Function() PlanView, Function() _palette)
        End Sub

    End Class
End Namespace
