// Stand-in of the CAD host's API: the base of drawing entities (style, owner, bounds, clone/assign, transform, Stg hooks, layout of custom entities).
using System;
using System.Collections.Generic;
using System.Linq;
using Topomatic.Cad.Foundation;
using Topomatic.Stg;

namespace Topomatic.Dwg.Entities
{
    /// <summary>
    /// An entity of a drawing. Built-in entities compute their bounds from their geometry; a custom entity (a
    /// subclass) lays itself out as built-in entities (<see cref="Layout"/>), may set <see cref="Bounds"/> in
    /// <see cref="OnRegen"/>, and writes itself through <see cref="OnSaveToStg"/>/<see cref="OnLoadFromStg"/>.
    /// </summary>
    public class DwgEntity : DwgObject
    {
        private CadColor _color = CadColor.ByLayer;
        private DwgLayer _layer;
        private DwgLinetype _linetype;
        private double _linetypeScale = 1.0;
        private Lineweight _lineweight = Lineweight.WEIGHT_BY_LAYER;
        private Transparency _transparency = Transparency.Opaque;
        private BoundingBox2D? _bounds;
        private int _updateCount;

        public DwgEntity()
        {
        }

        /// <summary>The entity's kind as named in a drawing file (DXF name for built-ins, the alias for custom entities).</summary>
        public virtual string EntityName
        {
            get { return GetType().Name.StartsWith("Dwg", StringComparison.Ordinal) ? GetType().Name.Substring(3).ToUpperInvariant() : GetType().Name; }
        }

        /// <summary>True when the entity is drawn beneath the others.</summary>
        public virtual bool IsBackgroud
        {
            get { return false; }
        }

        public CadColor Color
        {
            get { return _color; }
            set { _color = value; Changed(); }
        }

        public DwgLayer Layer
        {
            get { return _layer; }
            set { _layer = value; Changed(); }
        }

        /// <summary>The linetype; Nothing means ByLayer.</summary>
        public DwgLinetype Linetype
        {
            get { return _linetype; }
            set { _linetype = value; Changed(); }
        }

        public double LinetypeScale
        {
            get { return _linetypeScale; }
            set { _linetypeScale = value; Changed(); }
        }

        public Lineweight Lineweight
        {
            get { return _lineweight; }
            set { _lineweight = value; Changed(); }
        }

        public Transparency Transparency
        {
            get { return _transparency; }
            set { _transparency = value; Changed(); }
        }

        private bool _hidden;

        /// <summary>Visible unless hidden itself or its layer is hidden.</summary>
        public bool IsVisible
        {
            get { return !_hidden && (_layer == null || _layer.Visible); }
            set { _hidden = !value; }
        }

        /// <summary>Editable unless its layer is locked.</summary>
        public bool IsEnable
        {
            get { return _layer == null || _layer.Enable; }
        }

        /// <summary>The drawing the entity belongs to (Nothing until added to one of its spaces or blocks).</summary>
        public Drawing Drawing { get; internal set; }

        /// <summary>The drawing that owns the entity (Nothing while it is detached).</summary>
        public Drawing Database
        {
            get { return Drawing; }
        }

        internal DwgEntities Owner { get; set; }

        /// <summary>The drawing given to <see cref="Prepare"/> for an entity painted without being added.</summary>
        protected Drawing Context { get; private set; }

        /// <summary>The group the entity belongs to, if any.</summary>
        public object Group { get; set; }

        /// <summary>2D extents: the value a custom entity set, else computed from the geometry.</summary>
        public BoundingBox2D Bounds
        {
            get { return _bounds ?? ComputeBounds(); }
            protected set { _bounds = value; }
        }

        /// <summary>Gives the entity the drawing it will be painted with (styles, layers) without adding it.</summary>
        public void Prepare(Drawing drawing)
        {
            Context = drawing;
            if (Layer == null && drawing != null) _layer = drawing.Layers.Current;
            OnRegen(EventArgs.Empty);
        }

        public void BeginUpdate()
        {
            _updateCount++;
        }

        public void EndUpdate()
        {
            if (_updateCount == 0) return;
            if (--_updateCount == 0) Changed();
        }

        /// <summary>Recomputes derived data and reports the entity changed.</summary>
        public void Regen(EventArgs e)
        {
            OnRegen(e ?? EventArgs.Empty);
            Changed();
        }

        /// <summary>A copy of the entity (geometry and style; not its owner, id or extension dictionary).</summary>
        public DwgEntity Clone()
        {
            var copy = (DwgEntity)Activator.CreateInstance(GetType(), true);
            copy.Assign(this);
            return copy;
        }

        /// <summary>Copies the style and the type's own data of another entity of the same type.</summary>
        public void Assign(DwgEntity entity)
        {
            if (entity == null) throw new ArgumentNullException(nameof(entity));
            _color = entity._color;
            _layer = entity._layer;
            _linetype = entity._linetype;
            _linetypeScale = entity._linetypeScale;
            _lineweight = entity._lineweight;
            _transparency = entity._transparency;
            _bounds = entity._bounds;
            Group = entity.Group;
            OnAssign(entity);
            Changed();
        }

        public void Transform(Matrix matrix)
        {
            if (matrix == null) throw new ArgumentNullException(nameof(matrix));
            OnTransform(matrix);
            Changed();
        }

        /// <summary>Writes the style and the type's own data to a node.</summary>
        public void SaveToStg(StgNode node)
        {
            node.AddInt32("Color", _color.ToCompressValue());
            if (_layer != null) node.AddString("Layer", _layer.Name);
            if (_linetype != null) node.AddString("Linetype", _linetype.Name);
            node.AddDouble("LinetypeScale", _linetypeScale);
            node.AddInt32("Lineweight", (int)_lineweight);
            node.AddInt32("Transparency", _transparency.Value);
            if (_hidden) node.AddInt32("Hidden", 1);
            OnSaveToStg(node);
        }

        /// <summary>Reads what <see cref="SaveToStg"/> wrote; layer and linetype are looked up in the given drawing.</summary>
        public void LoadFromStg(StgNode node, Drawing drawing)
        {
            _color = CadColor.FromCompressValue(node.GetInt32("Color", CadColor.ByLayer.ToCompressValue()));
            _layer = drawing?.Layers[node.GetString("Layer", null)];
            _linetype = drawing?.Linetypes[node.GetString("Linetype", null)];
            _linetypeScale = node.GetDouble("LinetypeScale", 1.0);
            _lineweight = (Lineweight)node.GetInt32("Lineweight", (int)Lineweight.WEIGHT_BY_LAYER);
            _transparency = new Transparency(node.GetInt32("Transparency", 255));
            _hidden = node.GetInt32("Hidden", 0) != 0;
            OnLoadFromStg(node);
            OnRegen(EventArgs.Empty);
        }

        /// <summary>Adds the built-in entities this entity is drawn and exported as (custom entities override it).</summary>
        public virtual void Layout(IList<DwgEntity> entities, LayoutEntityEventArgs e)
        {
        }

        /// <summary>True when the entity touches the box.</summary>
        public virtual bool IntersectWith(BoundingBox2D bounds, double annotationScale)
        {
            foreach (var line in GetOutline())
            {
                for (int i = 0; i < line.Count; i++)
                {
                    var a = line[i].Pos;
                    if (bounds.Contains(a)) return true;
                    if (i > 0 && SegmentHitsBox(line[i - 1].Pos, a, bounds)) return true;
                }
            }
            return false;
        }

        protected virtual void OnRegen(EventArgs e)
        {
        }

        protected virtual void OnAssign(DwgEntity entity)
        {
        }

        protected virtual void OnTransform(Matrix matrix)
        {
        }

        protected virtual void OnSaveToStg(StgNode node)
        {
        }

        protected virtual void OnLoadFromStg(StgNode node)
        {
        }

        /// <summary>The entity as point chains (what is painted, exported and measured); by default its layout's chains.</summary>
        internal virtual IEnumerable<IList<Vector3D>> GetOutline()
        {
            var parts = new List<DwgEntity>();
            Layout(parts, new LayoutEntityEventArgs(1.0, 0.0));
            return parts.SelectMany(part => part.GetOutline()).ToList();
        }

        protected virtual BoundingBox2D ComputeBounds()
        {
            var points = GetOutline().SelectMany(line => line).Select(p => p.Pos).ToList();
            return points.Count == 0 ? BoundingBox2D.Empty : BoundingBox2D.CreateFromPoints(points);
        }

        /// <summary>Reports a change to the owning drawing (ModifyEntity), unless an update is open.</summary>
        protected void Changed()
        {
            if (_updateCount == 0) Drawing?.RaiseModifyEntity(this);
        }

        internal static BoundingBox2D MergeBounds(IEnumerable<DwgEntity> entities)
        {
            BoundingBox2D? result = null;
            foreach (var entity in entities)
            {
                var box = entity.Bounds;
                if (box.IsNan || box.IsInfinity || box.Min.X > box.Max.X) continue;
                result = result.HasValue ? BoundingBox2D.CreateMerged(result.Value, box) : box;
            }
            return result ?? BoundingBox2D.Empty;
        }

        internal static DwgEntity CreateBuiltIn(string name)
        {
            switch ((name ?? string.Empty).ToUpperInvariant())
            {
                case "LINE": return new DwgLine();
                case "POLYLINE": return new DwgPolyline();
                case "POLYLINE3D": return new DwgPolyline3D();
                case "CIRCLE": return new DwgCircle();
                case "ARC": return new DwgArc();
                case "ELLIPSE": return new DwgEllipse();
                case "TEXT": return new DwgText();
                case "SOLID": return new DwgSolid();
                case "HATCH": return new DwgHatch();
                case "WIPEOUT": return new DwgWipeout();
                case "LEADER": return new DwgLeader();
                case "DIMENSIONROTATED": return new DwgDimensionRotated();
                case "DIMENSIONALIGNED": return new DwgDimensionAligned();
                case "MODEL3D": return new Topomatic.Visualization.Runtime.DwgModel3DElement();
                default: return null;
            }
        }

        private static bool SegmentHitsBox(Vector2D a, Vector2D b, BoundingBox2D box)
        {
            // Liang-Barsky clipping of the segment against the box.
            double t0 = 0, t1 = 1, dx = b.X - a.X, dy = b.Y - a.Y;
            double[] p = { -dx, dx, -dy, dy };
            double[] q = { a.X - box.Min.X, box.Max.X - a.X, a.Y - box.Min.Y, box.Max.Y - a.Y };
            for (int i = 0; i < 4; i++)
            {
                if (p[i] == 0) { if (q[i] < 0) return false; continue; }
                double t = q[i] / p[i];
                if (p[i] < 0) { if (t > t1) return false; if (t > t0) t0 = t; }
                else { if (t < t0) return false; if (t < t1) t1 = t; }
            }
            return true;
        }
    }

    /// <summary>Arguments of <see cref="DwgEntity.Layout"/>: the annotation scale and rotation to lay out for.</summary>
    public class LayoutEntityEventArgs : EventArgs
    {
        public LayoutEntityEventArgs(double annotationScale, double annotationRotation)
        {
            AnnotationScale = annotationScale;
            AnnotationRotation = annotationRotation;
        }

        public double AnnotationScale { get; }

        public double AnnotationRotation { get; }
    }

    /// <summary>Arguments of entity painting: the pen and the view's annotation scale and rotation.</summary>
    public class PaintEntityEventArgs : EventArgs
    {
        public PaintEntityEventArgs(bool highlight, CadPen pen)
        {
            Highlight = highlight;
            Pen = pen;
            AnnotationScale = 1.0;
        }

        public bool Highlight { get; }

        public CadPen Pen { get; }

        public double AnnotationScale { get; set; }

        public double AnnotationRotation { get; set; }

        /// <summary>Draws the entity's outline with the pen.</summary>
        public static void PaintEntity(DwgEntity entity, PaintEntityEventArgs e)
        {
            if (entity == null || e?.Pen == null || !entity.IsVisible) return;
            Paint(entity.GetOutline(), null, e.Pen);
        }

        /// <summary>Draws entities placed at the position with the scale and rotation (radians about Z).</summary>
        public static void PaintEntities(DwgEntity owner, IEnumerable<DwgEntity> entities, Vector3D position, Vector3D scale, double rotation, PaintEntityEventArgs e)
        {
            if (entities == null || e?.Pen == null) return;
            var matrix = Matrix.CreateScale(scale.X, scale.Y, scale.Z) * Matrix.CreateRotationZ(rotation) * Matrix.CreateTranslation(position.X, position.Y, position.Z);
            foreach (var entity in entities)
                if (entity != null && entity.IsVisible) Paint(entity.GetOutline(), matrix, e.Pen);
        }

        private static void Paint(IEnumerable<IList<Vector3D>> outline, Matrix matrix, CadPen pen)
        {
            pen.BeginDraw();
            try
            {
                foreach (var line in outline)
                    for (int i = 1; i < line.Count; i++)
                    {
                        var a = matrix == null ? line[i - 1] : Vector3D.Transform(line[i - 1], matrix);
                        var b = matrix == null ? line[i] : Vector3D.Transform(line[i], matrix);
                        pen.DrawLine(a.Pos, b.Pos);
                    }
            }
            finally
            {
                pen.EndDraw();
            }
        }
    }

    /// <summary>Paints entities of a custom type; named on the type by <see cref="Topomatic.Dwg.Design.EntityControllerAttribute"/>.</summary>
    public class DwgEntityController
    {
        /// <summary>True when the controller also paints the entity in 3D views.</summary>
        public virtual bool SupportPaint3d
        {
            get { return true; }
        }

        public void PaintEntity(DwgEntity entity, PaintEntityEventArgs e)
        {
            OnPaintEntity(entity, e);
        }

        protected virtual void OnPaintEntity(DwgEntity entity, PaintEntityEventArgs e)
        {
            PaintEntityEventArgs.PaintEntity(entity, e);
        }

        /// <summary>The controller named on the entity's type, or a plain one.</summary>
        public static DwgEntityController For(DwgEntity entity)
        {
            var attribute = entity == null ? null : (Topomatic.Dwg.Design.EntityControllerAttribute)Attribute.GetCustomAttribute(entity.GetType(), typeof(Topomatic.Dwg.Design.EntityControllerAttribute));
            if (attribute?.ControllerType != null && typeof(DwgEntityController).IsAssignableFrom(attribute.ControllerType))
                return (DwgEntityController)Activator.CreateInstance(attribute.ControllerType, true);
            return new DwgEntityController();
        }
    }
}
