' Contributes to the MenuExtender module one private Boolean flag, shared module-wide and False
' until something sets it.
Imports System
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Smt
Imports Topomatic.Dwg.UI
Imports Topomatic.Cad.View.Commands
Imports Topomatic.Acax.Export
Imports Topomatic.Acax.Import.Dxf
Imports Topomatic.ApplicationPlatform
Imports Topomatic.FoundationClasses
Imports Topomatic.Controls
Imports System.Net.Http
Imports Microsoft.Win32
Imports System.Windows.Forms

Partial Public Module MenuExtender

    Private _bmcLastClickNotificationCoolingDown As Boolean
End Module
