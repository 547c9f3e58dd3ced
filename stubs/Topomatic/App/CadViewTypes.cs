// Stand-in of the CAD host's view plumbing: layers, selection sets, grips, context menus and their event types; the host program cannot be had.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using Topomatic.Cad.Foundation;
using Topomatic.Cad.View.Hints;
using Topomatic.Stg;

namespace Topomatic.Cad.View.Hints
{
    /// <summary>Window: only objects wholly inside; Crossing: objects touching the frame too.</summary>
    public enum FrameSelectType
    {
        Window = 0,
        Crossing = 1,
    }
}

namespace Topomatic.Cad.View
{
    public enum CursorView
    {
        Select = 0,
        Cross = 1,
        None = 2,
    }

    public enum GripType
    {
        Move = 0,
        Triangle = 1,
        Extent = 2,
        Rotate = 3,
        Sizing = 4,
    }

    public enum GripAction
    {
        /// <summary>Dragging the grip moves it to the cursor.</summary>
        Move = 0,
        /// <summary>Dragging the grip moves it by the cursor's displacement.</summary>
        Relative = 1,
    }

    public enum GripState
    {
        Normal = 0,
        Highlighted = 1,
        Selected = 2,
    }

    public enum PrimitiveType
    {
        LineList = 0,
        TriangleList = 1,
    }

    public delegate void DrawCursorEvent(CadPen pen, Vector2D vertex);

    public delegate void CreateMenuEventHandler(object sender, CreateMenuEventArgs e);

    public delegate void MenuActionEventHandler(object sender, MenuActionEventArgs e);

    public class MenuActionEventArgs : EventArgs
    {
        public MenuActionEventArgs(MenuAction action) { Action = action; }
        public MenuAction Action { get; }
    }

    /// <summary>A context-menu item; the root holds the items added to it.</summary>
    public class MenuAction
    {
        private readonly List<MenuAction> _items = new List<MenuAction>();

        public MenuAction() { Enabled = true; }

        public string Text { get; private set; }
        public MenuActionEventHandler Handler { get; private set; }
        public Image Image { get; private set; }
        public bool BeginGroup { get; private set; }
        public bool Enabled { get; private set; }
        public IReadOnlyList<MenuAction> Items => _items;

        public MenuAction Add(string text, MenuActionEventHandler handler)
        {
            return Add(text, handler, null, false, true);
        }

        public MenuAction Add(string text, MenuActionEventHandler handler, Image image, bool beginGroup, bool enabled)
        {
            var item = new MenuAction { Text = text, Handler = handler, Image = image, BeginGroup = beginGroup, Enabled = enabled };
            _items.Add(item);
            return item;
        }

        public void Execute()
        {
            Handler?.Invoke(this, new MenuActionEventArgs(this));
        }
    }

    public class CreateMenuEventArgs : EventArgs
    {
        public CreateMenuEventArgs(MenuAction root) { Root = root; }
        public MenuAction Root { get; }
    }

    /// <summary>Snap points a layer offers to the cursor.</summary>
    public class ObjectSnapEventArgs : EventArgs
    {
        public ObjectSnapEventArgs(Vector3D cursor, double aperture)
        {
            Cursor = cursor;
            Aperture = aperture;
        }

        public Vector3D Cursor { get; }
        public double Aperture { get; }
        public List<Vector3D> Points { get; } = new List<Vector3D>();
    }

    public class PaintGripEventArgs : EventArgs
    {
        public PaintGripEventArgs(DeviceContext deviceContext, GripState state, double screenRotation)
        {
            DeviceContext = deviceContext;
            State = state;
            ScreenRotation = screenRotation;
        }

        public DeviceContext DeviceContext { get; }
        public GripState State { get; }
        public double ScreenRotation { get; }
    }

    /// <summary>A handle the view shows on a selected object.</summary>
    public interface IGrip
    {
        Vector3D GetLocation(CadView view);
        void OnPaint(PaintGripEventArgs e);
        bool OnClick(EventArgs e);
        void OnHighlight(PaintGripEventArgs e);
        void OnCreateMenu(CreateMenuEventArgs e);
    }

    /// <summary>A sub-grip action of a grip's menu.</summary>
    public class ClickGrip
    {
        public event EventHandler Click;

        public void PerformClick() => Click?.Invoke(this, EventArgs.Empty);
    }

    /// <summary>
    /// A grip: a square at Location that the user drags (OnDynamicRender while dragging, OnMove
    /// at release) or clicks; its AddGrip actions appear in its context menu.
    /// </summary>
    public class Grip : IGrip
    {
        private readonly List<KeyValuePair<string, ClickGrip>> _actions = new List<KeyValuePair<string, ClickGrip>>();
        private Vector3D _location;

        public Grip(CadView cadView)
        {
            CadView = cadView;
        }

        public CadView CadView { get; }
        public virtual Vector3D Location { get => _location; set => _location = value; }
        public GripType GripType { get; set; }
        public GripAction GripAction { get; set; }
        /// <summary>Caption pair a grip shows beside its glyph; Rotation turns the glyph (radians).</summary>
        public KeyValuePair<string, string> Caption { get; set; }
        public double Rotation { get; set; }

        public void AddGrip(string caption, string name, ClickGrip clickGrip)
        {
            _actions.Add(new KeyValuePair<string, ClickGrip>(string.IsNullOrWhiteSpace(caption) ? name : caption.Trim(), clickGrip));
        }

        public virtual void OnMove(Vector3D vertex)
        {
            Location = vertex;
        }

        /// <summary>Draws the rubber line from the grip to the cursor while dragging.</summary>
        public virtual void OnDynamicRender(DeviceContext dc, Vector3D position)
        {
            if (dc?.Graphics == null) return;
            var a = dc.gProject(Location);
            var b = dc.gProject(position);
            var g = dc.Graphics;
            var color = g.Color;
            g.Color = Color.Gray;
            g.DrawLine((float)a.X, (float)a.Y, (float)b.X, (float)b.Y);
            g.Color = color;
        }

        public virtual void OnPaint(PaintGripEventArgs e)
        {
            if (e?.DeviceContext?.Graphics == null) return;
            var p = e.DeviceContext.gProject(Location);
            var g = e.DeviceContext.Graphics;
            var color = g.Color;
            g.Color = e.State == GripState.Normal ? Color.RoyalBlue : e.State == GripState.Highlighted ? Color.OrangeRed : Color.Red;
            const float h = 4f;
            switch (GripType)
            {
                case GripType.Triangle:
                    g.FillTriangle((float)p.X - h, (float)p.Y + h, (float)p.X + h, (float)p.Y + h, (float)p.X, (float)p.Y - h);
                    break;
                case GripType.Rotate:
                    g.FillEllipse((float)p.X - h, (float)p.Y - h, 2 * h, 2 * h);
                    break;
                default:
                    g.FillTriangle((float)p.X - h, (float)p.Y - h, (float)p.X + h, (float)p.Y - h, (float)p.X + h, (float)p.Y + h);
                    g.FillTriangle((float)p.X - h, (float)p.Y - h, (float)p.X + h, (float)p.Y + h, (float)p.X - h, (float)p.Y + h);
                    break;
            }
            g.Color = color;
        }

        public virtual void OnCreateMenu(CreateMenuEventArgs e)
        {
            if (e == null) return;
            foreach (var action in _actions)
            {
                var click = action.Value;
                e.Root.Add(action.Key, (s, a) => click.PerformClick());
            }
        }

        /// <summary>False lets the view start dragging the grip.</summary>
        public virtual bool OnClick(EventArgs e) => false;

        Vector3D IGrip.GetLocation(CadView view) => Location;
        void IGrip.OnPaint(PaintGripEventArgs e) => OnPaint(e);
        bool IGrip.OnClick(EventArgs e) => OnClick(e);
        void IGrip.OnHighlight(PaintGripEventArgs e) => OnPaint(new PaintGripEventArgs(e.DeviceContext, GripState.Highlighted, e.ScreenRotation));
        void IGrip.OnCreateMenu(CreateMenuEventArgs e) => OnCreateMenu(e);
    }

    /// <summary>Settings of the drafting aids of a view.</summary>
    public class DraftingSettings
    {
        public bool DrawGrid { get; set; } = true;
    }

    /// <summary>A frame or form that shows a CadView.</summary>
    public interface ICadViewForm
    {
        CadView CadView { get; }
    }

    /// <summary>
    /// A layer of a CadView: paints itself with the view's pen, gives its limits and snap points,
    /// and owns the selection set of its objects.
    /// </summary>
    public class CadViewLayer : IDisposable
    {
        private readonly Guid _guid = Guid.NewGuid();

        public CadView CadView { get; internal set; }
        public virtual Guid LayerGuid => _guid;
        public virtual string Name => GetType().Name;
        public virtual SelectionSet SelectionSet => null;
        public bool Enable { get; set; } = true;
        public bool Visible { get; set; } = true;

        protected virtual bool OnGetLimits(out BoundingBox2D limits)
        {
            limits = BoundingBox2D.Empty;
            return false;
        }

        protected virtual void OnGetSnapObjects(ObjectSnapEventArgs e) { }
        protected virtual void OnPaint(CadPen pen) { }
        protected virtual void OnHilightObject(CadPen pen, object obj) { }
        protected virtual void OnDynamicDraw(CadPen pen, Vector3D location) { }

        public virtual void Dispose() { }

        internal bool GetLimits(out BoundingBox2D limits) => OnGetLimits(out limits);
        internal void GetSnapObjects(ObjectSnapEventArgs e) => OnGetSnapObjects(e);
        internal void Paint(CadPen pen) => OnPaint(pen);
        internal void HilightObject(CadPen pen, object obj) => OnHilightObject(pen, obj);
        internal void DynamicDraw(CadPen pen, Vector3D location) => OnDynamicDraw(pen, location);
    }

    /// <summary>
    /// Selection of a layer's objects. The base keeps the selected objects in a list; a layer's
    /// subclass tells which objects exist (GetSelectable) and which lie under a point or frame.
    /// </summary>
    public class SelectionSet : IEnumerable
    {
        private readonly List<object> _selected = new List<object>();
        private int _selectDepth;
        private bool _changed;

        public SelectionSet(CadViewLayer layer)
        {
            Layer = layer;
        }

        public CadViewLayer Layer { get; }

        public event EventHandler Changed;

        protected void OnChanged()
        {
            if (_selectDepth > 0) { _changed = true; return; }
            Changed?.Invoke(this, EventArgs.Empty);
            Layer?.CadView?.OnSelectionChanged(this);
        }

        public void BeginSelect() => _selectDepth++;

        public void EndSelect()
        {
            if (_selectDepth > 0) _selectDepth--;
            if (_selectDepth == 0 && _changed) { _changed = false; OnChanged(); }
        }

        public virtual int Count => _selected.Count;
        public virtual bool SupportClipboard => false;
        public virtual bool SupportCopyTransform => false;
        public virtual bool SupportDragAndDrop => false;
        public virtual bool SupportTransform => false;

        public virtual IEnumerator GetEnumerator() => _selected.ToList().GetEnumerator();

        public virtual void Select(object item, bool bFlag)
        {
            if (item == null) return;
            if (bFlag ? AddSelected(item) : _selected.Remove(item)) OnChanged();
        }

        public virtual void Select(IEnumerable items, bool bFlag)
        {
            if (items == null) return;
            BeginSelect();
            try { foreach (var item in items) Select(item, bFlag); }
            finally { EndSelect(); }
        }

        private bool AddSelected(object item)
        {
            if (_selected.Contains(item)) return false;
            _selected.Add(item);
            return true;
        }

        public virtual void Clear()
        {
            if (_selected.Count == 0) return;
            _selected.Clear();
            OnChanged();
        }

        /// <summary>Deletes the selected objects; the base only forgets them.</summary>
        public virtual void Erase() => Clear();

        public virtual bool IsSelected(object obj) => _selected.Contains(obj);
        public virtual bool IsEnable(object obj) => Layer == null || Layer.Enable;
        public virtual bool IsOwned(object obj) => GetSelectable().Cast<object>().Contains(obj);
        public virtual IEnumerable GetSelectable() => Enumerable.Empty<object>();

        /// <summary>Objects under the point with their distance, nearest first.</summary>
        public virtual IEnumerable<KeyValuePair<double, object>> GetObjectsAtPoint(Vector3D point, Predicate<object> match, int waitTimeOut)
            => Enumerable.Empty<KeyValuePair<double, object>>();

        public virtual IEnumerable<KeyValuePair<double, object>> GetObjectsAtRay(Ray3D ray, Predicate<object> match, int waitTimeOut)
            => GetObjectsAtPoint(ray.Position, match, waitTimeOut);

        public virtual IEnumerable<KeyValuePair<Vector3D, object>> GetObjectsAtFrustum(BoundingFrustum frustum, Predicate<object> match, int waitTimeOut)
            => Enumerable.Empty<KeyValuePair<Vector3D, object>>();

        public virtual void GetObjectsByFrame(FrameSelectType mode, RectangleD rect, Predicate<object> match, Action<object> action) { }

        public virtual void GetObjectsByPolygon(FrameSelectType mode, List<Vector2D> pointsList, Predicate<object> match, Action<object> action) { }

        public virtual IEnumerable<IGrip> GetObjectGrips(object obj) => Enumerable.Empty<IGrip>();

        public virtual bool SupportCopyProperties(object obj) => false;
        public virtual bool SupportPasteProperties(object obj, StgNode data) => false;
        public virtual void CopyProperties(object obj, StgNode data) => throw new NotSupportedException();
        public virtual void PasteProperties(object obj, StgNode data) => throw new NotSupportedException();
        public virtual object GetTransformData() => null;
        public virtual void PaintTransformData(object data, CadPen pen) { }
        public virtual void Transform(object data, Matrix transformMatrix, bool copy) => throw new NotSupportedException();

        protected virtual IStgSerializable GetClipboardData() => throw new NotSupportedException();
        protected virtual void PaintClipboardData(IStgSerializable data, CadPen pen) { }
        protected virtual void AddClipboardData(IStgSerializable data, Matrix transformMatrix, Vector3D basePoint, bool select) => throw new NotSupportedException();
    }

    /// <summary>Small helpers that draw on a device context.</summary>
    public static class AuxiliaryDrawer
    {
        /// <summary>A linear dimension between two points: the line, end ticks and its length.</summary>
        public static void DrawDimmentionLinear3d(DeviceContext dc, Vector3D first, Vector3D second)
        {
            if (dc?.Graphics == null) return;
            var a = dc.gProject(first);
            var b = dc.gProject(second);
            var g = dc.Graphics;
            var color = g.Color;
            g.Color = Color.DarkOrange;
            g.DrawLine((float)a.X, (float)a.Y, (float)b.X, (float)b.Y);
            g.DrawEllipse(new RectangleF((float)a.X - 2, (float)a.Y - 2, 4, 4));
            g.DrawEllipse(new RectangleF((float)b.X - 2, (float)b.Y - 2, 4, 4));
            var length = Vector3D.Distance(first, second);
            using (var font = new Font(FontFamily.GenericSansSerif, 9f))
                g.DrawString(length.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture), font, (float)(a.X + b.X) / 2f + 4f, (float)(a.Y + b.Y) / 2f - 14f);
            g.Color = color;
        }
    }
}
