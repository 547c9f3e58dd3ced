' Offers DXF export of a drawing-book publish snapshot. It checks that an export provider is
' registered under "DXF" and then hands the write to the DWG exporter's shared native routine with
' the DXF format and extension.
Option Strict On
Option Explicit On

Imports Topomatic.Acax.Export

Namespace DrawingCore

    Public NotInheritable Class WorkingDrawingDxfExporter

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property IsAvailable() As Boolean
            Get
                Dim provider As DrawingExportProvider = DrawingExportProvider.GetProvider("DXF")
                ' The provider's extension is normalised to a single leading dot before the
                ' case-insensitive comparison, so "dxf" and ".DXF" both count.
                Return (provider IsNot Nothing AndAlso String.Equals(
                                                                    "." & provider.Extention.TrimStart("."c), ".dxf", StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Shared Sub Export(path As String, snapshot As WorkingDrawingBookPublishSnapshot)
            WorkingDrawingDwgExporter.ExportNative(path, snapshot, "DXF", ".dxf", Nothing)
        End Sub

    End Class

End Namespace
