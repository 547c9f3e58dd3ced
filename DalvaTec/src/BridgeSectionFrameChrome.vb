''' <summary>
''' Assembles the fixed surround of a bridge section view in its constructor. It creates a top
''' toolbar strip, a top header label and a bottom status label, and exposes them as read-only
''' properties for a host to place and wire. The eight toolbar controls come from
''' BridgeSectionUiFactory and are added in a fixed left-to-right order. WrapContents is off and
''' AutoScroll is on, so when the strip is too narrow it scrolls sideways instead of growing taller.
''' The class adds nothing to a form and attaches no handlers, so the order in which the host adds
''' the two top-docked controls decides which one sits above.
''' </summary>
Friend NotInheritable Class BridgeSectionFrameChrome
    Friend ReadOnly Property Toolbar As FlowLayoutPanel
    Friend ReadOnly Property HeaderLabel As Label
    Friend ReadOnly Property StatusLabel As Label
    Friend ReadOnly Property LinearButton As Button
    Friend ReadOnly Property ParallelButton As Button
    Friend ReadOnly Property ElevationButton As Button
    Friend ReadOnly Property EndpointSnapToggle As CheckBox
    Friend ReadOnly Property NearestSnapToggle As CheckBox
    Friend ReadOnly Property IntersectionSnapToggle As CheckBox
    Friend ReadOnly Property StyleButton As Button
    Friend ReadOnly Property ExportButton As Button

    Friend Sub New()
        _Toolbar = New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 42,
            .WrapContents = False,
            .AutoScroll = True,
            .Padding = New Padding(8, 5, 8, 4),
            .BackColor = Color.White
        }

        _LinearButton = BridgeSectionUiFactory.CreateToolbarButton("Линейный")
        _ParallelButton = BridgeSectionUiFactory.CreateToolbarButton("Параллельный")
        _ElevationButton = BridgeSectionUiFactory.CreateToolbarButton("Отметка")
        _EndpointSnapToggle = BridgeSectionUiFactory.CreateSnapToggle("Узлы")
        _NearestSnapToggle = BridgeSectionUiFactory.CreateSnapToggle("Рёбра")
        _IntersectionSnapToggle = BridgeSectionUiFactory.CreateSnapToggle("Пересечения")
        _StyleButton = BridgeSectionUiFactory.CreateToolbarButton("Стиль")
        _ExportButton = BridgeSectionUiFactory.CreateToolbarButton("DWG")

        Toolbar.Controls.AddRange({LinearButton, ParallelButton, ElevationButton,
                                   EndpointSnapToggle, NearestSnapToggle, IntersectionSnapToggle,
                                   StyleButton, ExportButton})

        _HeaderLabel = New Label() With {
            .Dock = DockStyle.Top,
            .Height = 28,
            .Padding = New Padding(9, 6, 6, 3),
            .BackColor = Color.FromArgb(243, 246, 250),
            .ForeColor = Color.FromArgb(32, 50, 77),
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Regular)
        }

        _StatusLabel = New Label() With {
            .Dock = DockStyle.Bottom,
            .Height = 48,
            .AutoEllipsis = True,
            .Padding = New Padding(9, 6, 6, 4),
            .BackColor = Color.White,
            .ForeColor = Color.FromArgb(32, 50, 77),
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Regular)
        }
    End Sub
End Class
