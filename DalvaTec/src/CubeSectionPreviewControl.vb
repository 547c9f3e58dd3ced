' Paints a section sheet document through a SectionSheetRenderer, at a zoom factor that the mouse
' wheel changes. Nothing is drawn until SetDocument supplies both; from then on the control owns
' the document.
Imports DalvaTec.DrawingCore

''' <summary>
''' Панель предпросмотра поперечника с простым масштабированием колесом мыши.
''' </summary>
Partial Public NotInheritable Class CubeSectionPreviewControl

    Private _renderer As SectionSheetRenderer
    Private _document As SectionSheetDocument
    Private _zoom As Single = 1.0F

    Public Sub New()
        DoubleBuffered = True
        Dock = DockStyle.Fill
        SetStyle(ControlStyles.ResizeRedraw, True)
    End Sub

    Public Sub SetDocument(renderer As SectionSheetRenderer, document As SectionSheetDocument)
        If renderer Is Nothing Then Throw New ArgumentNullException(NameOf(renderer))
        If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
        ' Disposes the previous document unless the same instance is passed again.
        If _document IsNot Nothing AndAlso _document IsNot document Then _document.Dispose()
        _renderer = renderer
        _document = document
        Invalidate()
    End Sub

    Public Sub ZoomToFit()
        _zoom = 1.0F
        Invalidate()
    End Sub

    ''' <summary>
    ''' Each wheel step multiplies or divides the zoom by 1.15, clamped to the range 0.35 to 4.
    ''' Starting from 1.0, ten steps up would give about 4.05, which is stored as 4.0.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        If e.Delta > 0 Then
            _zoom = Math.Min(4.0F, _zoom * 1.15F)
        ElseIf e.Delta < 0 Then
            _zoom = Math.Max(0.35F, _zoom / 1.15F)
        End If
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.Clear(BackColor)
        If _renderer IsNot Nothing AndAlso _document IsNot Nothing Then
            _renderer.Draw(e.Graphics, _document, ClientRectangle, True, _zoom)
        End If
    End Sub
End Class
