// Stand-in of the CAD host's API: 2D drawing pen (CadPen), overlay graphics (IGraphics, GdiGraphics) and their enums.
using System;
using System.Drawing;

namespace Topomatic.Cad.Foundation
{
    public enum DrawingMode
    {
        CopyPen = 0,
        Filled = 1,
        FrequentlyPaintMode = 2,
    }

    public enum HighlightMode
    {
        None = 0,
        Bold = 1,
        HighlightLocator = 2,
    }

    public enum BrushStyle
    {
        Solid = 0,
        Clear = 1,
    }

    /// <summary>
    /// Pen of a CAD view: draws world-coordinate lines. Without a target it draws nothing;
    /// with a GDI+ target and a world-to-screen transform it draws onto it.
    /// </summary>
    public class CadPen
    {
        private Graphics _target;
        private Pen _gdiPen;

        public CadPen() { Reset(); }

        public CadPen(Graphics target, Matrix worldToScreen) : this()
        {
            _target = target;
            WorldToScreen = worldToScreen;
        }

        /// <summary>World-to-screen transform used when a GDI+ target is set.</summary>
        public Matrix WorldToScreen { get; set; }
        public Graphics Target { get => _target; set => _target = value; }

        public Color Color { get; set; }
        public float Width { get; set; }
        public DrawingMode DrawingMode { get; set; }
        public HighlightMode HighlightMode { get; set; }
        public bool IsDrawing { get; private set; }

        public void Reset()
        {
            Color = Color.White;
            Width = 1.0f;
            DrawingMode = DrawingMode.CopyPen;
            HighlightMode = HighlightMode.None;
        }

        public virtual void BeginDraw()
        {
            IsDrawing = true;
            if (_target != null)
            {
                _gdiPen?.Dispose();
                _gdiPen = new Pen(Color, HighlightMode == HighlightMode.Bold ? Math.Max(2f, Width * 2f) : Width);
            }
        }

        public virtual void EndDraw()
        {
            IsDrawing = false;
            _gdiPen?.Dispose();
            _gdiPen = null;
        }

        public virtual void DrawLine(Vector2D a, Vector2D b)
        {
            if (_target == null) return;
            var m = WorldToScreen ?? Matrix.Identity;
            var p = Vector2D.Transform(a, m);
            var q = Vector2D.Transform(b, m);
            if (_gdiPen != null)
                _target.DrawLine(_gdiPen, p.PointF, q.PointF);
            else
                using (var pen = new Pen(Color, Width)) _target.DrawLine(pen, p.PointF, q.PointF);
        }
    }

    /// <summary>Screen-space overlay drawing of a view.</summary>
    public interface IGraphics
    {
        Color Color { get; set; }
        float Thickness { get; set; }
        void BeginGraphics();
        void EndGraphics();
        void DrawLine(PointF a, PointF b);
        void DrawLine(float x1, float y1, float x2, float y2);
        void DrawString(string text, Font font, float x, float y);
        void DrawEllipse(RectangleF rect);
        void FillEllipse(RectangleF rect);
        void FillEllipse(float x, float y, float width, float height);
        void DrawImage(Bitmap image, RectangleF destination, RectangleF source);
        void FillTriangle(float x1, float y1, float x2, float y2, float x3, float y3);
    }

    /// <summary>IGraphics on a GDI+ surface; without one every call is a no-op.</summary>
    public class GdiGraphics : IGraphics
    {
        public GdiGraphics(Graphics target) { Target = target; Color = Color.White; Thickness = 1f; }

        public Graphics Target { get; set; }
        public Color Color { get; set; }
        public float Thickness { get; set; }

        public void BeginGraphics() { }
        public void EndGraphics() { }

        public void DrawLine(PointF a, PointF b) => DrawLine(a.X, a.Y, b.X, b.Y);

        public void DrawLine(float x1, float y1, float x2, float y2)
        {
            if (Target == null) return;
            using (var pen = new Pen(Color, Thickness)) Target.DrawLine(pen, x1, y1, x2, y2);
        }

        public void DrawString(string text, Font font, float x, float y)
        {
            if (Target == null) return;
            using (var brush = new SolidBrush(Color)) Target.DrawString(text, font, brush, x, y);
        }

        public void DrawEllipse(RectangleF rect)
        {
            if (Target == null) return;
            using (var pen = new Pen(Color, Thickness)) Target.DrawEllipse(pen, rect);
        }

        public void FillEllipse(RectangleF rect)
        {
            if (Target == null) return;
            using (var brush = new SolidBrush(Color)) Target.FillEllipse(brush, rect);
        }

        public void FillEllipse(float x, float y, float width, float height) => FillEllipse(new RectangleF(x, y, width, height));

        public void DrawImage(Bitmap image, RectangleF destination, RectangleF source)
        {
            if (Target == null || image == null) return;
            Target.DrawImage(image, destination, source, GraphicsUnit.Pixel);
        }

        public void FillTriangle(float x1, float y1, float x2, float y2, float x3, float y3)
        {
            if (Target == null) return;
            using (var brush = new SolidBrush(Color))
                Target.FillPolygon(brush, new[] { new PointF(x1, y1), new PointF(x2, y2), new PointF(x3, y3) });
        }
    }
}
