''' <summary>
''' Names the custom beam constructor's modes, draft outcomes, save choices, mesh triangle roles and
''' rack presets, and defines the contract for a disposable preview that shows a beam mesh.
''' </summary>
Friend Enum BridgeCustomBeamConstructorMode
    AlbumDocument = 0
    EmbeddedSnapshot = 1
End Enum

Public Enum BridgeCustomBeamDraftStatus
    Success = 0
    Cancelled = 1
    Failed = 2
End Enum

Public Enum BridgeCustomBeamSaveMode
    Save = 0
    SaveAs = 1
End Enum

Public Enum BridgeCustomBeamTriangleKind
    Outer = 0
    Hole = 1
    CapStart = 2
    CapEnd = 3
End Enum

Public Enum BridgeCustomRackPreset
    Rectangle = 0
    Circle = 1
    Octagon = 2
    Tapered = 3
    Flared = 4
    Inclined = 5
End Enum

''' <summary>
''' Inheriting IDisposable lets a Using block own the preview; View is the WinForms control that
''' displays it.
''' </summary>
Public Interface IBridgeCustomBeamPreview
    Inherits IDisposable

    ReadOnly Property View As System.Windows.Forms.Control
    Sub SetMesh(mesh As BridgeCustomBeamMesh)
    Sub Fit()
    Property Wireframe As Boolean
    Sub ResetView()
End Interface
