' Paints a bridge beam plan entity by asking it for temporary layout entities, drawing them
' through PaintEntityEventArgs with the pen adjusted in frequent repaint mode, then restoring the
' pen and disposing the temporaries.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

Public NotInheritable Class BridgeBeamPlanEntityController
  Inherits DwgEntityController

  Public Sub New()
  End Sub

  Public Overrides ReadOnly Property SupportPaint3d As Boolean
    Get
      ' 3D painting is reported as unsupported, so only OnPaintEntity draws this entity.
      Return False
    End Get
  End Property

  Protected Overrides Sub OnPaintEntity(ByVal entity As DwgEntity, ByVal e As PaintEntityEventArgs)
    Dim beam As BridgeBeamPlanEntity = TryCast(entity, BridgeBeamPlanEntity)
    If beam IsNot Nothing AndAlso e IsNot Nothing Then
      Dim frequentlyPaintMode As Boolean = e.Pen.DrawingMode = DrawingMode.FrequentlyPaintMode
      Dim paintEntities As List(Of DwgEntity) = beam.CreateLayoutEntities(frequentlyPaintMode)
      Dim savedDrawingMode As DrawingMode = e.Pen.DrawingMode
      Dim savedHighlightMode As HighlightMode = e.Pen.HighlightMode
      Try
        ' In frequent repaint mode the pen switches to CopyPen with bold highlight; the Finally
        ' block restores both saved settings and disposes every created entity even if painting
        ' throws.
        If frequentlyPaintMode Then
          e.Pen.DrawingMode = DrawingMode.CopyPen
          e.Pen.HighlightMode = HighlightMode.Bold
        End If
        PaintEntityEventArgs.PaintEntities(beam, paintEntities, Vector3D.Empty, Vector3D.One, 0.0, e)
      Finally
        e.Pen.DrawingMode = savedDrawingMode
        e.Pen.HighlightMode = savedHighlightMode
        For Each entity2 As DwgEntity In paintEntities
          entity2.Dispose()
        Next
      End Try
    End If
  End Sub

End Class
