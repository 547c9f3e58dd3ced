Partial Public Class PanelProjectBridge
    Inherits UserControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            RemoveHandler BridgeSectionMenu.Messaging.SectionMessageBus.SectionSelected, AddressOf PierWindowSelected
            RemoveHandler BridgeHelpSelection.SelectedTargetChanged, AddressOf HelpTargetChanged
            _menu.Dispose()
            _reportsMenu.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly _models As New ComboBox()
    Private ReadOnly _toolbar As New ToolStrip()
    Private ReadOnly _tree As New TreeView()
    Private ReadOnly _properties As New PropertyGrid()
    Private ReadOnly _split As New SplitContainer()
    Private ReadOnly _status As New Label()
    Private ReadOnly _menu As New ContextMenuStrip()
    Private ReadOnly _reportsMenu As New ContextMenuStrip()
End Class
