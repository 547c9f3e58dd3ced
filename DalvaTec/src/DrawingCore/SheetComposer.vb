' Immutable sheet primitives in paper coordinates: lines with thickness, a hidden flag and an
' optional 24-bit stroke colour, polygons given as point arrays, and text glyphs carried as
' GraphicsPath outlines. Each primitive may carry a dimension id. Glyphs also carry annotation
' limits and an optional paper background rectangle, which must enclose the glyph's ink. A glyph
' owns its path, so disposing the glyph disposes the path.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace DrawingCore
Public NotInheritable Class SheetLine
    Public ReadOnly A As PaperPoint2
    Public ReadOnly B As PaperPoint2
    Public ReadOnly Thickness As Double
    Public ReadOnly IsHidden As Boolean
    Public ReadOnly DimensionId As String
    ''' <summary>
    ''' Nothing means no explicit colour; otherwise this is a packed RGB value in the range 0 to
    ''' &amp;HFFFFFF.
    ''' </summary>
    Private _StrokeRgb As Integer?

    Public Sub New(a As PaperPoint2, b As PaperPoint2, thickness As Double, isHidden As Boolean)
        Me.New(a, b, thickness, isHidden, Nothing, Nothing)
    End Sub

    Public Sub New(a As PaperPoint2, b As PaperPoint2, thickness As Double, isHidden As Boolean, dimensionId As String)
        Me.New(a, b, thickness, isHidden, dimensionId, Nothing)
    End Sub

    Public Sub New(
        a As PaperPoint2,
        b As PaperPoint2,
        thickness As Double,
        isHidden As Boolean,
        dimensionId As String,
        strokeRgb As Integer?)
        ' Only the low 24 bits may be set: &HFF0000 passes, while &H1000000 or any negative value
        ' throws before any field is assigned.
        If strokeRgb IsNot Nothing AndAlso (strokeRgb.Value < 0 OrElse strokeRgb.Value > &HFFFFFF) Then
            Throw New ArgumentOutOfRangeException(NameOf(strokeRgb))
        End If
        Me.A = a : Me.B = b : Me.Thickness = thickness : Me.IsHidden = isHidden : Me.DimensionId = dimensionId
        _StrokeRgb = strokeRgb
    End Sub

    Public ReadOnly Property StrokeRgb As Integer?
        Get
            Return _StrokeRgb
        End Get
    End Property
End Class

Public NotInheritable Class SheetPolygon
    Public ReadOnly Points As PaperPoint2()
    Public ReadOnly DimensionId As String
    Public Sub New(points As PaperPoint2())
        Me.New(points, Nothing)
    End Sub
    Public Sub New(points As PaperPoint2(), dimensionId As String)
        Me.Points = points : Me.DimensionId = dimensionId
    End Sub
End Class

Public NotInheritable Class SheetGlyphPath
    Implements IDisposable

    Public ReadOnly Text As String
    Public ReadOnly Path As GraphicsPath
    Public ReadOnly Bounds As RectangleF
    Public ReadOnly DimensionId As String
    Public ReadOnly IsAnnotation As Boolean
    Public ReadOnly AllowedBounds As RectangleF
    Public ReadOnly HasPaperBackground As Boolean
    Public ReadOnly PaperBackgroundBounds As RectangleF
    Public Sub New(text As String, path As GraphicsPath, dimensionId As String)
        Me.New(text, path, dimensionId, False, RectangleF.Empty)
    End Sub

    Public Sub New(text As String, path As GraphicsPath, dimensionId As String, isAnnotation As Boolean, allowedBounds As RectangleF)
        Me.New(text, path, dimensionId, isAnnotation, allowedBounds, False, RectangleF.Empty)
    End Sub

    Public Sub New(text As String,
                   path As GraphicsPath,
                   dimensionId As String,
                   isAnnotation As Boolean,
                   allowedBounds As RectangleF,
                   hasPaperBackground As Boolean,
                   paperBackgroundBounds As RectangleF)
        ' Bounds is measured only here, so later edits to the path do not update it;
        ' PaperBackgroundIsValidForCurrentPath measures the path again for that reason.
        Dim inkBounds = path.GetBounds()
        If hasPaperBackground AndAlso Not PaperBackgroundContainsInk(paperBackgroundBounds, inkBounds) Then
            Throw New ArgumentException("Paper background bounds must be finite, positive, and contain the glyph path.",
                                        NameOf(paperBackgroundBounds))
        End If

        Me.Text = text
        Me.Path = path
        Me.DimensionId = dimensionId
        Me.IsAnnotation = isAnnotation
        Me.AllowedBounds = allowedBounds
        Me.Bounds = inkBounds
        Me.HasPaperBackground = hasPaperBackground
        ' Without a background the rectangle argument is discarded and the field stays empty,
        ' which is what PaperBackgroundIsValidForCurrentPath expects in that case.
        Me.PaperBackgroundBounds = If(hasPaperBackground, paperBackgroundBounds, RectangleF.Empty)
    End Sub

    ''' <summary>
    ''' Rechecks the stored background against the path's current bounds; for a glyph without a
    ''' background it only confirms that the stored rectangle is still empty.
    ''' </summary>
    Friend Function PaperBackgroundIsValidForCurrentPath() As Boolean
        If Not HasPaperBackground Then Return PaperBackgroundBounds.IsEmpty
        Return PaperBackgroundContainsInk(PaperBackgroundBounds, Path.GetBounds())
    End Function

    ''' <summary>
    ''' Edges may touch: paper X=10, Width=20 contains ink that spans exactly 10 to 30. Right and
    ''' Bottom are tested separately because X+Width can overflow to infinity even when X and Width
    ''' are both finite.
    ''' </summary>
    Private Shared Function PaperBackgroundContainsInk(paperBounds As RectangleF, inkBounds As RectangleF) As Boolean
        Return Finite(paperBounds.X) AndAlso
            Finite(paperBounds.Y) AndAlso
            Finite(paperBounds.Width) AndAlso
            Finite(paperBounds.Height) AndAlso
            Finite(paperBounds.Right) AndAlso
            Finite(paperBounds.Bottom) AndAlso
            paperBounds.Width > 0.0F AndAlso
            paperBounds.Height > 0.0F AndAlso
            paperBounds.Left <= inkBounds.Left AndAlso
            paperBounds.Top <= inkBounds.Top AndAlso
            paperBounds.Right >= inkBounds.Right AndAlso
            paperBounds.Bottom >= inkBounds.Bottom
    End Function

    Private Shared Function Finite(value As Single) As Boolean
        Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Disposes the GraphicsPath given to the constructor, so callers must not keep using that path
    ''' after disposing the glyph.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Path.Dispose()
    End Sub
End Class
End Namespace
