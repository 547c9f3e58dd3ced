Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace DrawingCore
Public NotInheritable Class SectionSheetRegion
    Public Sub New(elementId As String, role As SectionElementRole, bounds As RectangleF)
        Me.ElementId = elementId
        Me.Role = role
        Me.Bounds = bounds
    End Sub

    Public ReadOnly Property ElementId As String
    Public ReadOnly Property Role As SectionElementRole
    ''' <summary>
    ''' World rectangle in section coordinates. Image-space flipping is a separate renderer concern.
    ''' </summary>
    Public ReadOnly Property Bounds As RectangleF

End Class

''' <summary>
''' Presentation-only static path product derived entirely from <see cref="OrthogonalSectionResult"/>.
''' It owns GDI resources and must be disposed by the UI layer.
''' </summary>
Public NotInheritable Class SectionSheetDocument
    Implements IDisposable

    Friend Sub New(source As SectionStudyDocument, result As OrthogonalSectionResult, regions As List(Of SectionSheetRegion), textPaths As List(Of GraphicsPath), warnings As List(Of String))
        Me.Source = source
        Me.Result = result
        ' AsReadOnly wraps the caller's lists without copying them, so the builder must not change
        ' those lists after handing them over.
        Me._Regions = regions.AsReadOnly()
        Me._TextPaths = textPaths.AsReadOnly()
        Me._Warnings = warnings.AsReadOnly()
    End Sub

    Public ReadOnly Property Source As SectionStudyDocument
    Public ReadOnly Property Result As OrthogonalSectionResult
    Public ReadOnly Property Regions As IReadOnlyList(Of SectionSheetRegion)
    Public ReadOnly Property TextPaths As IReadOnlyList(Of GraphicsPath)
    Public ReadOnly Property Warnings As IReadOnlyList(Of String)
    Public ReadOnly Property IsValid As Boolean
        Get
            ' An empty warning list counts as valid, and any single warning marks the sheet
            ' invalid.
            Return Warnings.Count = 0
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the text paths hold GDI handles; regions are plain rectangles and need no cleanup.
        For Each path In TextPaths
            path.Dispose()
        Next
    End Sub

End Class

End Namespace
