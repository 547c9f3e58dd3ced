Imports Topomatic.Cad.View

Partial Class BridgeDrawingDialog
    Inherits Form

    Private ReadOnly _formatBox As ComboBox
    Private ReadOnly _orientationBox As ComboBox
    Private ReadOnly _automaticScale As CheckBox
    Private ReadOnly _scaleBox As ComboBox
    Private ReadOnly _stationBox As NumericUpDown
    Private ReadOnly _previewView As CadView
    Private ReadOnly _previewTimer As Timer
    Private ReadOnly _createButton As Button
    Private ReadOnly _fitButton As Button
    Private ReadOnly _detailsButton As Button
    Private ReadOnly _statusLabel As Label

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso Not _disposing Then
            _disposing = True
            If _previewTimer IsNot Nothing Then
                _previewTimer.Stop()
                RemoveHandler _previewTimer.Tick, AddressOf PreviewTimerTick
                _previewTimer.Dispose()
            End If
            Try
                ReleasePreviewDraft()
            Finally
                If _acceptedDrawing IsNot Nothing Then
                    _acceptedDrawing.Dispose()
                    _acceptedDrawing = Nothing
                End If
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
