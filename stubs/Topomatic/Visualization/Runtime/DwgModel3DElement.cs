// Stand-in of the CAD host's API: the drawing entity that places a 3D element (position, scale, normal, rotation) and its triangle cache.
using System;
using System.Collections.Generic;
using System.Linq;
using Topomatic.Cad.Foundation;
using Topomatic.Cad.Foundation.Brep;
using Topomatic.Dwg.Entities;
using Topomatic.Stg;

namespace Topomatic.Visualization.Runtime
{
    /// <summary>
    /// Places <see cref="Element"/> in the drawing: the element's coordinates are scaled, turned by Rotation about
    /// its Z axis, tilted so that Z follows Normal, and moved to Position (<see cref="Matrix"/>).
    /// </summary>
    public class DwgModel3DElement : DwgEntity
    {
        private ImElement _element;
        private Vector3D _position;
        private Vector3D _scale = Vector3D.One;
        private Vector3D _normal = Vector3D.UnitZ;
        private double _rotation;
        private GeometryModelsCache _cache;

        public override string EntityName
        {
            get { return "MODEL3D"; }
        }

        public ImElement Element
        {
            get { return _element; }
            set { _element = value; Invalidate(); }
        }

        public Vector3D Position
        {
            get { return _position; }
            set { _position = value; Invalidate(); }
        }

        public Vector3D Scale
        {
            get { return _scale; }
            set { _scale = value; Invalidate(); }
        }

        public Vector3D Normal
        {
            get { return _normal; }
            set { _normal = value; Invalidate(); }
        }

        /// <summary>Turn about the element's Z axis, radians.</summary>
        public double Rotation
        {
            get { return _rotation; }
            set { _rotation = value; Invalidate(); }
        }

        /// <summary>Element coordinates to drawing coordinates (row vectors: scale, rotation, normal tilt, translation).</summary>
        public Matrix Matrix
        {
            get
            {
                var n = _normal.Length > 0 ? _normal / _normal.Length : Vector3D.UnitZ;
                // Arbitrary axis rule: X axis from world Y (near-vertical normals) or world Z, crossed with the normal.
                var ax = Math.Abs(n.X) < 1.0 / 64 && Math.Abs(n.Y) < 1.0 / 64 ? Vector3D.Cross(Vector3D.UnitY, n) : Vector3D.Cross(Vector3D.UnitZ, n);
                ax = ax / ax.Length;
                var ay = Vector3D.Cross(n, ax);
                var tilt = Matrix.CreateUCS(Vector3D.Empty, ax, ay, n);
                return Matrix.CreateScale(_scale.X, _scale.Y, _scale.Z) * Matrix.CreateRotationZ(_rotation) * tilt
                    * Matrix.CreateTranslation(_position.X, _position.Y, _position.Z);
            }
        }

        /// <summary>The placed element's triangles relative to Position (Nothing without an element).</summary>
        public GeometryModelsCache Cache
        {
            get
            {
                if (_element == null) return null;
                return _cache ?? (_cache = new GeometryModelsCache(_element.Triangles(Matrix * Matrix.CreateTranslation(-_position.X, -_position.Y, -_position.Z))));
            }
        }

        /// <summary>3D extents of the placed element (an empty box without one).</summary>
        public BoundingBox3D Bounds3d
        {
            get
            {
                var cache = Cache;
                if (cache == null || cache.Triangles.Count == 0) return BoundingBox3D.Empty;
                return BoundingBox3D.CreateFromPoints(cache.Triangles.SelectMany(t => t).Select(p => p + _position));
            }
        }

        public new BoundingBox3D Bounds
        {
            get { return Bounds3d; }
        }

        /// <summary>The placed triangles in drawing coordinates.</summary>
        internal IEnumerable<Vector3D[]> WorldTriangles()
        {
            var cache = Cache;
            if (cache == null) return Enumerable.Empty<Vector3D[]>();
            return cache.Triangles.Select(t => new[] { t[0] + _position, t[1] + _position, t[2] + _position });
        }

        private void Invalidate()
        {
            _cache = null;
            Changed();
        }

        protected override BoundingBox2D ComputeBounds()
        {
            var box = Bounds3d;
            if (box.IsInfinity || box.IsNan) return BoundingBox2D.Empty;
            return new BoundingBox2D(box.Min.Pos, box.Max.Pos);
        }

        internal override IEnumerable<IList<Vector3D>> GetOutline()
        {
            return WorldTriangles().Select(t => (IList<Vector3D>)new[] { t[0], t[1], t[2], t[0] }).ToList();
        }

        protected override void OnAssign(DwgEntity entity)
        {
            var source = (DwgModel3DElement)entity;
            _element = source._element;
            _position = source._position;
            _scale = source._scale;
            _normal = source._normal;
            _rotation = source._rotation;
            _cache = null;
        }

        /// <summary>Moves the position and turns the model about Z by the matrix's plan rotation.</summary>
        protected override void OnTransform(Matrix matrix)
        {
            var position = Vector3D.Transform(_position, matrix);
            var ex = Vector3D.Transform(_position + Vector3D.UnitX, matrix) - position;
            _rotation += Math.Atan2(ex.Y, ex.X);
            _position = position;
            _cache = null;
        }

        protected override void OnSaveToStg(StgNode node)
        {
            StgPoints.Save(node, "Placement", new[] { _position, _scale, _normal });
            node.AddDouble("Rotation", _rotation);
            if (_element != null) ElementStg.Save(node.AddArray("Element", StgType.Stg).AddNode(), _element);
        }

        protected override void OnLoadFromStg(StgNode node)
        {
            var placement = StgPoints.Load(node, "Placement");
            if (placement.Count == 3)
            {
                _position = placement[0];
                _scale = placement[1];
                _normal = placement[2];
            }
            _rotation = node.GetDouble("Rotation", 0);
            var element = node.GetArray("Element", StgType.Stg);
            _element = element != null && element.Count > 0 ? ElementStg.Load(element.GetNode(0)) : null;
            _cache = null;
        }
    }

    /// <summary>The triangles of a placed model, relative to its position; answers plane cuts and paints a wireframe.</summary>
    public class GeometryModelsCache
    {
        internal GeometryModelsCache(List<Vector3D[]> triangles)
        {
            Triangles = triangles;
        }

        internal List<Vector3D[]> Triangles { get; }

        public int Count
        {
            get { return Triangles.Count; }
        }

        /// <summary>Calls back with each triangle that the plane crosses or touches.</summary>
        public void IntersectTriangles(Plane plane, Action<Vector3D, Vector3D, Vector3D> action)
        {
            if (plane == null) throw new ArgumentNullException(nameof(plane));
            if (action == null) throw new ArgumentNullException(nameof(action));
            foreach (var t in Triangles)
            {
                double d0 = plane.Distance(t[0]), d1 = plane.Distance(t[1]), d2 = plane.Distance(t[2]);
                double min = Math.Min(d0, Math.Min(d1, d2)), max = Math.Max(d0, Math.Max(d1, d2));
                if (min <= 0 && max >= 0) action(t[0], t[1], t[2]);
            }
        }

        /// <summary>Draws the triangle edges through the context's projection.</summary>
        public void Paint(DeviceContext context)
        {
            if (context?.Graphics == null) return;
            context.Graphics.BeginGraphics();
            try
            {
                foreach (var t in Triangles)
                    for (int i = 0; i < 3; i++)
                    {
                        var a = context.gProject(t[i]);
                        var b = context.gProject(t[(i + 1) % 3]);
                        context.Graphics.DrawLine((float)a.X, (float)a.Y, (float)b.X, (float)b.Y);
                    }
            }
            finally
            {
                context.Graphics.EndGraphics();
            }
        }
    }
}
