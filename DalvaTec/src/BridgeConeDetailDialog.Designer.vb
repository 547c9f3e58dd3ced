Imports System.Windows.Forms
Imports DalvaTec.DrawingCore

Partial Class BridgeConeDetailDialog
    Inherits Form

    Private ReadOnly pageSelector As New ComboBox() With {.Name = "BridgeConeDetailPageSelector", .Width = 260}
    Private ReadOnly canvas As New CubeDrawingLabCanvas() With {.Name = "BridgeConeDetailCanvas"}
    Private ReadOnly statusLabel As New Label() With {.Dock = DockStyle.Fill, .AutoEllipsis = True, .ForeColor = BridgeModernDialogStyle.MutedTextColor, .TextAlign = ContentAlignment.MiddleLeft}

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            For Each page In pages
                page.Dispose()
            Next
            renderer.Dispose()
            modernStyle.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
