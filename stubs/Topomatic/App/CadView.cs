// Stand-in of the CAD host's plan view control: plain GDI+ drawing of its layers, zoom/pan, picking, grips, context menus and typed coordinates; the host's renderer cannot be had.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using Topomatic.Cad.Foundation;
using Topomatic.Cad.View.Hints;

namespace Topomatic.Cad.View
{
    /// <summary>
    /// A 2D CAD viewport. World y points up; the view keeps a centre and a scale (pixels per
    /// unit). The wheel zooms at the cursor, the middle or right button drags the view, the left
    /// button picks objects and grips, a left drag selects by frame, the right button opens the
    /// context menu. Coordinates typed into the box at the bottom ("x, y" + Enter) act as a left
    /// click at that point.
    /// </summary>
    public class CadView : UserControl
    {
        private const int PickAperture = 6;
        private readonly List<CadViewLayer> _layers = new List<CadViewLayer>();
        private readonly TextBox _coordinateBox;
        private readonly Label _statusLabel;
        private Vector2D _center = new Vector2D(0.0, 0.0);
        private double _scale = 1.0;
        private Point _lastMouse;
        private Point? _panFrom;
        private Point? _frameFrom;
        private bool _frameDragging;
        private IGrip _dragGrip;
        private IGrip _hotGrip;
        private Vector3D _cursor;
        private bool _cursorInside;
        private Vector3D? _clickPoint;
        private Point _clickScreen;

        public CadView()
        {
            DoubleBuffered = true;
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.Selectable, true);
            BackColor = Color.FromArgb(33, 40, 48);
            ForeColor = Color.White;
            MultiSelect = true;
            AnnotationScale = 1.0;

            var bar = new Panel { Dock = DockStyle.Bottom, Height = 22, BackColor = SystemColors.Control };
            _coordinateBox = new TextBox { Dock = DockStyle.Left, Width = 180 };
            _coordinateBox.KeyDown += OnCoordinateKeyDown;
            _statusLabel = new Label { Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleLeft, ForeColor = SystemColors.ControlText };
            bar.Controls.Add(_statusLabel);
            bar.Controls.Add(_coordinateBox);
            Controls.Add(bar);
        }

        public event DrawCursorEvent DynamicDraw;
        public event CreateMenuEventHandler CreateMenu;
        public event EventHandler SelectedChanged;

        public CursorView CursorType { get; set; }
        public bool MultiSelect { get; set; }
        public int ZoomBoundsAnimationTime { get; set; }
        public double AnnotationScale { get; set; }
        public double ScreenRotation { get; set; }
        public bool ShowScreenRotationSetting { get; set; }
        public bool ShowScreenScaleRatio { get; set; }
        public DraftingSettings DraftingSettings { get; } = new DraftingSettings();

        /// <summary>True while the view waits for the user to give a value (a point).</summary>
        public bool IsGettingValue => _dragGrip != null || _frameDragging;

        public IEnumerable<CadViewLayer> Layers => _layers.ToArray();

        public CadViewLayer this[Guid layerGuid] => _layers.FirstOrDefault(l => l.LayerGuid == layerGuid);

        /// <summary>The selection of the whole view: the selections of its layers.</summary>
        public SelectionSet SelectionSet => new ViewSelectionSet(this);

        public double ViewScale => _scale;
        public Vector2D Center => _center;

        /// <summary>World to screen pixels (row vectors): translate, scale with y flipped, centre.</summary>
        public Matrix WorldToScreen
        {
            get
            {
                var size = DrawingSize;
                return Matrix.CreateTranslation(-_center.X, -_center.Y, 0.0)
                    * Matrix.CreateScale(_scale, -_scale, 1.0)
                    * Matrix.CreateTranslation(size.Width / 2.0, size.Height / 2.0, 0.0);
            }
        }

        private Size DrawingSize => new Size(Math.Max(1, ClientSize.Width), Math.Max(1, ClientSize.Height - 22));

        public void AddLayer(CadViewLayer layer)
        {
            if (layer == null) throw new ArgumentNullException(nameof(layer));
            if (_layers.Contains(layer)) return;
            layer.CadView = this;
            _layers.Add(layer);
            Invalidate();
        }

        public void RemoveLayer(CadViewLayer layer)
        {
            if (layer == null || !_layers.Remove(layer)) return;
            layer.CadView = null;
            Invalidate();
        }

        /// <summary>The host locks a view while its data change; Unlock lets it repaint again.</summary>
        public void Lock() => IsLocked = true;

        public void Unlock() => IsLocked = false;

        public bool IsLocked { get; private set; }

        /// <summary>Stops the current interactive operation (grip drag or frame selection).</summary>
        public void Cancel()
        {
            _dragGrip = null;
            _frameFrom = null;
            _frameDragging = false;
            Invalidate();
        }

        public Vector3D ProjectPoint(Vector3D world)
        {
            var p = Vector3D.Transform(new Vector3D(world.X, world.Y, 0.0), WorldToScreen);
            return new Vector3D(p.X, p.Y, 0.0);
        }

        /// <summary>The world point under a pixel; while ClickAt delivers a point, its pixel gives that point exactly.</summary>
        public Vector3D UnProjectPoint(Point screen)
            => _clickPoint.HasValue && screen == _clickScreen ? _clickPoint.Value : UnProjectPoint(new Vector3D(screen.X, screen.Y, 0.0));

        public Vector3D UnProjectPoint(Vector3D screen)
        {
            var size = DrawingSize;
            return new Vector3D(_center.X + (screen.X - size.Width / 2.0) / _scale, _center.Y - (screen.Y - size.Height / 2.0) / _scale, 0.0);
        }

        /// <summary>Limits of all layers; with zoom the view is fitted to them.</summary>
        public bool SolveLimits(bool zoom)
        {
            var found = false;
            var limits = BoundingBox2D.Empty;
            foreach (var layer in _layers.ToArray())
            {
                if (!layer.Visible) continue;
                BoundingBox2D box;
                bool ok;
                try { ok = layer.GetLimits(out box); }
                catch { continue; }
                if (!ok || box.IsNan || box.IsInfinity || box.Width < 0 || box.Height < 0) continue;
                if (!found) { limits = box; found = true; }
                else limits.Merge(box);
            }
            if (found && zoom) ZoomBounds(limits);
            return found;
        }

        public void ZoomBounds(BoundingBox2D box)
        {
            var size = DrawingSize;
            var w = Math.Max(box.Width, 1e-6);
            var h = Math.Max(box.Height, 1e-6);
            _center = box.Center;
            _scale = Math.Max(1e-9, Math.Min((size.Width - 20) / w, (size.Height - 20) / h));
            Invalidate();
        }

        /// <summary>Shows the menu at a point of the view; items run their handlers when clicked.</summary>
        public void DisplayContextMenu(MenuAction root, Point location, bool focus)
        {
            if (root == null || root.Items.Count == 0) return;
            var menu = new ContextMenuStrip();
            FillMenu(menu.Items, root);
            menu.Closed += (s, e) => BeginInvoke((Action)menu.Dispose);
            if (focus) Focus();
            menu.Show(this, location);
        }

        private static void FillMenu(ToolStripItemCollection items, MenuAction parent)
        {
            foreach (var action in parent.Items)
            {
                if (action.BeginGroup && items.Count > 0) items.Add(new ToolStripSeparator());
                var item = new ToolStripMenuItem(action.Text, action.Image) { Enabled = action.Enabled };
                var current = action;
                if (action.Items.Count > 0) FillMenu(item.DropDownItems, action);
                else item.Click += (s, e) => current.Execute();
                items.Add(item);
            }
        }

        internal void OnSelectionChanged(SelectionSet set)
        {
            SelectedChanged?.Invoke(this, EventArgs.Empty);
            Invalidate();
        }

        private IEnumerable<SelectionSet> LayerSelections()
        {
            foreach (var layer in _layers.ToArray())
            {
                SelectionSet set = null;
                try { set = layer.Visible ? layer.SelectionSet : null; } catch { }
                if (set != null) yield return set;
            }
        }

        private IEnumerable<IGrip> CurrentGrips()
        {
            foreach (var set in LayerSelections())
            {
                List<object> selected;
                try { selected = set.Cast<object>().ToList(); } catch { continue; }
                foreach (var obj in selected)
                {
                    List<IGrip> grips;
                    try { grips = set.GetObjectGrips(obj)?.ToList() ?? new List<IGrip>(); } catch { continue; }
                    foreach (var grip in grips) yield return grip;
                }
            }
        }

        private IGrip GripAt(Point screen)
        {
            IGrip best = null;
            var bestDistance = double.MaxValue;
            foreach (var grip in CurrentGrips())
            {
                Vector3D location;
                try { location = grip.GetLocation(this); } catch { continue; }
                var p = ProjectPoint(location);
                var d = Math.Max(Math.Abs(p.X - screen.X), Math.Abs(p.Y - screen.Y));
                if (d <= PickAperture && d < bestDistance) { best = grip; bestDistance = d; }
            }
            return best;
        }

        private DeviceContext CreateDeviceContext(Graphics graphics)
        {
            var size = DrawingSize;
            return new DeviceContext(size.Width, size.Height, WorldToScreen, new GdiGraphics(graphics));
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            var g = e.Graphics;
            g.Clear(BackColor);
            g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
            if (DraftingSettings.DrawGrid) PaintGrid(g);
            var pen = new CadPen(g, WorldToScreen);
            foreach (var layer in _layers.ToArray())
            {
                if (!layer.Visible) continue;
                pen.Reset();
                pen.Color = ForeColor;
                try { layer.Paint(pen); } catch (Exception ex) { PaintError(g, layer.Name, ex); }
            }
            foreach (var set in LayerSelections())
            {
                foreach (var obj in set.Cast<object>().ToList())
                {
                    pen.Reset();
                    pen.Color = Color.Gold;
                    pen.HighlightMode = HighlightMode.Bold;
                    try { set.Layer?.HilightObject(pen, obj); } catch { }
                }
            }
            var dc = CreateDeviceContext(g);
            foreach (var grip in CurrentGrips())
            {
                dc.Reset();
                try { grip.OnPaint(new PaintGripEventArgs(dc, ReferenceEquals(grip, _hotGrip) ? GripState.Highlighted : GripState.Normal, ScreenRotation)); } catch { }
            }
            // Paint handlers added by the plug-ins draw over the layers.
            base.OnPaint(e);
            if (_cursorInside)
            {
                pen.Reset();
                pen.Color = Color.LightGreen;
                foreach (var layer in _layers.ToArray())
                {
                    if (!layer.Visible) continue;
                    try { layer.DynamicDraw(pen, _cursor); } catch { }
                }
                pen.Reset();
                pen.Color = Color.LightGreen;
                try { DynamicDraw?.Invoke(pen, _cursor.Pos); } catch { }
                if (_dragGrip is Grip grip)
                {
                    dc.Reset();
                    try { grip.OnDynamicRender(dc, DragTarget(grip)); } catch { }
                }
                PaintCursor(g);
            }
            if (_frameDragging && _frameFrom.HasValue)
            {
                var r = FrameRectangle(_frameFrom.Value, _lastMouse);
                using (var framePen = new Pen(Color.White) { DashStyle = System.Drawing.Drawing2D.DashStyle.Dash })
                    g.DrawRectangle(framePen, r);
            }
            _statusLabel.Text = string.Format(CultureInfo.InvariantCulture, "X {0:0.###}  Y {1:0.###}   1 px = {2:0.####}", _cursor.X, _cursor.Y, 1.0 / _scale);
        }

        private void PaintGrid(Graphics g)
        {
            var size = DrawingSize;
            var step = Math.Pow(10.0, Math.Ceiling(Math.Log10(40.0 / _scale)));
            var a = UnProjectPoint(new Point(0, size.Height));
            var b = UnProjectPoint(new Point(size.Width, 0));
            using (var pen = new Pen(Color.FromArgb(40, ForeColor)))
            {
                for (var x = Math.Floor(a.X / step) * step; x <= b.X; x += step)
                {
                    var s = ProjectPoint(new Vector3D(x, 0, 0));
                    g.DrawLine(pen, (float)s.X, 0, (float)s.X, size.Height);
                }
                for (var y = Math.Floor(a.Y / step) * step; y <= b.Y; y += step)
                {
                    var s = ProjectPoint(new Vector3D(0, y, 0));
                    g.DrawLine(pen, 0, (float)s.Y, size.Width, (float)s.Y);
                }
            }
        }

        private void PaintCursor(Graphics g)
        {
            var p = ProjectPoint(_cursor);
            using (var pen = new Pen(Color.FromArgb(200, ForeColor)))
            {
                if (CursorType == CursorView.Cross)
                {
                    g.DrawLine(pen, (float)p.X - 20, (float)p.Y, (float)p.X + 20, (float)p.Y);
                    g.DrawLine(pen, (float)p.X, (float)p.Y - 20, (float)p.X, (float)p.Y + 20);
                }
                else if (CursorType == CursorView.Select)
                {
                    g.DrawRectangle(pen, (float)p.X - PickAperture, (float)p.Y - PickAperture, 2 * PickAperture, 2 * PickAperture);
                }
            }
        }

        private static void PaintError(Graphics g, string layer, Exception ex)
        {
            using (var font = new Font(FontFamily.GenericSansSerif, 8f))
                g.DrawString(layer + ": " + ex.Message, font, Brushes.OrangeRed, 4, 4);
        }

        private static Rectangle FrameRectangle(Point a, Point b)
        {
            return new Rectangle(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Abs(a.X - b.X), Math.Abs(a.Y - b.Y));
        }

        private Vector3D DragTarget(Grip grip)
        {
            return _cursor;
        }

        protected override void OnMouseEnter(EventArgs e)
        {
            base.OnMouseEnter(e);
            _cursorInside = true;
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            _cursorInside = false;
            Invalidate();
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            var before = UnProjectPoint(e.Location);
            _scale *= e.Delta > 0 ? 1.25 : 0.8;
            var after = UnProjectPoint(e.Location);
            _center = new Vector2D(_center.X + before.X - after.X, _center.Y + before.Y - after.Y);
            Invalidate();
            base.OnMouseWheel(e);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            Focus();
            _lastMouse = e.Location;
            _cursor = UnProjectPoint(e.Location);
            if (e.Button == MouseButtons.Middle || (e.Button == MouseButtons.Right && ModifierKeys == Keys.Shift))
            {
                _panFrom = e.Location;
            }
            else if (e.Button == MouseButtons.Left)
            {
                if (_dragGrip != null)
                {
                    FinishGripDrag();
                }
                else
                {
                    var grip = GripAt(e.Location);
                    if (grip != null)
                    {
                        var handled = false;
                        try { handled = grip.OnClick(EventArgs.Empty); } catch (Exception ex) { ShowError(ex); handled = true; }
                        if (!handled && grip is Grip) _dragGrip = grip;
                    }
                    else
                    {
                        _frameFrom = e.Location;
                    }
                }
            }
            base.OnMouseDown(e);
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            _cursor = UnProjectPoint(e.Location);
            _cursorInside = true;
            if (_panFrom.HasValue)
            {
                _center = new Vector2D(_center.X - (e.X - _panFrom.Value.X) / _scale, _center.Y + (e.Y - _panFrom.Value.Y) / _scale);
                _panFrom = e.Location;
            }
            else if (_frameFrom.HasValue && !_frameDragging)
            {
                _frameDragging = Math.Abs(e.X - _frameFrom.Value.X) + Math.Abs(e.Y - _frameFrom.Value.Y) > 4;
            }
            _hotGrip = _dragGrip ?? GripAt(e.Location);
            _lastMouse = e.Location;
            base.OnMouseMove(e);
            Invalidate();
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            _cursor = UnProjectPoint(e.Location);
            if (_panFrom.HasValue)
            {
                _panFrom = null;
            }
            else if (e.Button == MouseButtons.Left && _frameFrom.HasValue)
            {
                var from = _frameFrom.Value;
                _frameFrom = null;
                if (_frameDragging) { _frameDragging = false; SelectByFrame(from, e.Location); }
                else PickAt(e.Location);
            }
            else if (e.Button == MouseButtons.Right)
            {
                ShowContextMenu(e.Location);
            }
            base.OnMouseUp(e);
            Invalidate();
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.Handled) return;
            if (e.KeyCode == Keys.Escape)
            {
                if (IsGettingValue) Cancel();
                else foreach (var set in LayerSelections()) set.Clear();
            }
            else if (e.KeyCode == Keys.Delete)
            {
                foreach (var set in LayerSelections()) if (set.Count > 0) set.Erase();
            }
            Invalidate();
        }

        private void FinishGripDrag()
        {
            var grip = _dragGrip as Grip;
            _dragGrip = null;
            if (grip == null) return;
            var target = DragTarget(grip);
            if (grip.GripAction == GripAction.Relative)
                target = grip.Location + (_cursor - grip.Location);
            try { grip.OnMove(target); } catch (Exception ex) { ShowError(ex); }
            Invalidate();
        }

        /// <summary>A click selects the nearest object under the cursor (Shift adds to the selection).</summary>
        private void PickAt(Point screen)
        {
            var world = UnProjectPoint(screen);
            object best = null;
            SelectionSet bestSet = null;
            var bestDistance = double.MaxValue;
            foreach (var set in LayerSelections())
            {
                if (set.Layer != null && !set.Layer.Enable) continue;
                try
                {
                    foreach (var hit in set.GetObjectsAtPoint(world, null, 0))
                    {
                        if (hit.Key < bestDistance) { best = hit.Value; bestSet = set; bestDistance = hit.Key; }
                    }
                }
                catch { }
            }
            var add = MultiSelect && (ModifierKeys & Keys.Shift) != 0;
            if (!add) foreach (var set in LayerSelections()) if (!ReferenceEquals(set, bestSet) || best == null) set.Clear();
            if (best == null || bestSet == null) return;
            if (!add)
            {
                foreach (var other in bestSet.Cast<object>().ToList())
                    if (!Equals(other, best)) bestSet.Select(other, false);
            }
            bestSet.Select(best, !(add && bestSet.IsSelected(best)));
        }

        private void SelectByFrame(Point a, Point b)
        {
            var p = UnProjectPoint(new Point(Math.Min(a.X, b.X), Math.Max(a.Y, b.Y)));
            var q = UnProjectPoint(new Point(Math.Max(a.X, b.X), Math.Min(a.Y, b.Y)));
            var rect = new RectangleD(p.X, p.Y, q.X - p.X, q.Y - p.Y);
            var mode = b.X >= a.X ? FrameSelectType.Window : FrameSelectType.Crossing;
            var add = MultiSelect && (ModifierKeys & Keys.Shift) != 0;
            foreach (var set in LayerSelections())
            {
                if (set.Layer != null && !set.Layer.Enable) continue;
                var target = set;
                try
                {
                    target.BeginSelect();
                    if (!add) target.Clear();
                    target.GetObjectsByFrame(mode, rect, null, obj => target.Select(obj, true));
                }
                catch { }
                finally { target.EndSelect(); }
            }
        }

        private void ShowContextMenu(Point location)
        {
            var args = new CreateMenuEventArgs(new MenuAction());
            var grip = GripAt(location);
            try
            {
                if (grip != null) grip.OnCreateMenu(args);
                CreateMenu?.Invoke(this, args);
            }
            catch (Exception ex) { ShowError(ex); }
            DisplayContextMenu(args.Root, location, true);
        }

        /// <summary>"x, y" or "x y" + Enter: a left click at that world point.</summary>
        private void OnCoordinateKeyDown(object sender, KeyEventArgs e)
        {
            // The box holds the view's focus after a click: Esc is the view's key.
            if (e.KeyCode == Keys.Escape) { OnKeyDown(e); return; }
            if (e.KeyCode != Keys.Enter) return;
            e.Handled = true;
            e.SuppressKeyPress = true;
            var parts = _coordinateBox.Text.Split(new[] { ',', ';', ' ' }, StringSplitOptions.RemoveEmptyEntries);
            if (parts.Length < 2 ||
                !double.TryParse(parts[0], NumberStyles.Float, CultureInfo.InvariantCulture, out var x) ||
                !double.TryParse(parts[1], NumberStyles.Float, CultureInfo.InvariantCulture, out var y))
            {
                _statusLabel.Text = "Введите координаты: X, Y";
                return;
            }
            _coordinateBox.Clear();
            ClickAt(new Vector3D(x, y, 0.0));
        }

        /// <summary>Acts as a left click at a world point: the view is centred there if it lies outside.</summary>
        public void ClickAt(Vector3D world)
        {
            var p = ProjectPoint(world);
            var size = DrawingSize;
            if (p.X < 0 || p.Y < 0 || p.X > size.Width || p.Y > size.Height)
            {
                _center = world.Pos;
                p = ProjectPoint(world);
            }
            var screen = new Point((int)Math.Round(p.X), (int)Math.Round(p.Y));
            var args = new MouseEventArgs(MouseButtons.Left, 1, screen.X, screen.Y, 0);
            _clickPoint = new Vector3D(world.X, world.Y, 0.0);
            _clickScreen = screen;
            try
            {
                OnMouseMove(new MouseEventArgs(MouseButtons.None, 0, screen.X, screen.Y, 0));
                OnMouseDown(args);
                OnMouseUp(args);
            }
            finally { _clickPoint = null; }
        }

        private void ShowError(Exception ex)
        {
            MessageBox.Show(FindForm(), ex.Message, "Ошибка", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        protected override bool IsInputKey(Keys keyData)
        {
            return keyData == Keys.Escape || keyData == Keys.Delete || base.IsInputKey(keyData);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                foreach (var layer in _layers.ToArray()) layer.CadView = null;
                _layers.Clear();
            }
            base.Dispose(disposing);
        }

        /// <summary>All layer selections seen as one.</summary>
        private sealed class ViewSelectionSet : SelectionSet
        {
            private readonly CadView _view;

            public ViewSelectionSet(CadView view) : base(null) { _view = view; }

            public override int Count => _view.LayerSelections().Sum(s => s.Count);

            public override System.Collections.IEnumerator GetEnumerator()
                => _view.LayerSelections().SelectMany(s => s.Cast<object>()).ToList().GetEnumerator();

            public override void Clear()
            {
                foreach (var set in _view.LayerSelections()) set.Clear();
            }

            public override void Erase()
            {
                foreach (var set in _view.LayerSelections()) set.Erase();
            }

            public override bool IsSelected(object obj) => _view.LayerSelections().Any(s => s.IsSelected(obj));

            public override void Select(object item, bool bFlag)
            {
                foreach (var set in _view.LayerSelections())
                    if (set.IsOwned(item)) { set.Select(item, bFlag); return; }
            }

            public override System.Collections.IEnumerable GetSelectable()
                => _view.LayerSelections().SelectMany(s => s.GetSelectable().Cast<object>()).ToList();

            public override IEnumerable<KeyValuePair<double, object>> GetObjectsAtPoint(Vector3D point, Predicate<object> match, int waitTimeOut)
                => _view.LayerSelections().SelectMany(s => s.GetObjectsAtPoint(point, match, waitTimeOut)).OrderBy(p => p.Key).ToList();

            public override IEnumerable<IGrip> GetObjectGrips(object obj)
                => _view.LayerSelections().Where(s => s.IsSelected(obj)).SelectMany(s => s.GetObjectGrips(obj)).ToList();
        }
    }
}

namespace Topomatic.Cad.View.Design
{
    /// <summary>Finds the views of the running host.</summary>
    public static class CadViewDesignUtils
    {
        /// <summary>
        /// The CadView of the active project's document window with this UID (the plan window's
        /// UID is its Guid), or null.
        /// </summary>
        public static CadView OnCadViewSelect(string uid)
        {
            var project = Topomatic.ApplicationPlatform.ApplicationHost.Current?.ActiveProject;
            if (project == null) return null;
            if (!project.TryGetWindow(uid, out var window)) return null;
            var view = (window as Topomatic.ApplicationPlatform.IFramableDocumentWindow)?.CadView;
            return view != null && !view.IsDisposed ? view : null;
        }
    }
}
