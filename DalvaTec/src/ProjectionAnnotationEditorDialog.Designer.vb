Imports System.Windows.Forms

Partial Class ProjectionAnnotationEditorDialog
    Inherits Form

    Private ReadOnly propertiesControl As ProjectionAnnotationPropertiesControl
    Private ReadOnly statusLabel As New Label()
    Friend ReadOnly preview As ProjectionAnnotationEditorCanvas
    Friend ReadOnly AnnotationToolPalette As ProjectionAnnotationToolPalette

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            preview.CancelInteraction()
            propertiesControl.CancelProjectionPick()
            RemoveHandler propertiesControl.CanvasInvalidated, AddressOf PropertiesCanvasInvalidated
            RemoveHandler propertiesControl.PendingAnnotationInputChanged, AddressOf PropertiesCanvasInvalidated
            RemoveHandler propertiesControl.ProjectionPickCancelled, AddressOf PropertiesProjectionPickCancelled
            RemoveHandler propertiesControl.StatusChanged, AddressOf PropertiesStatusChanged
            propertiesControl.Dispose()
            workspace.Dispose()
            modernStyle.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
