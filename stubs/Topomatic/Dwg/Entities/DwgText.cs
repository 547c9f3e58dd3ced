// Stand-in of the CAD host's API: single-line text, 2D solid (filled quadrilateral) and wipeout entities.
using System;
using System.Collections.Generic;
using System.Linq;
using Topomatic.Cad.Foundation;
using Topomatic.Stg;

namespace Topomatic.Dwg.Entities
{
    public class DwgText : DwgEntity
    {
        private Vector3D _position;
        private string _content = string.Empty;
        private double _height = 1.0;
        private double _rotation;

        public override string EntityName
        {
            get { return "TEXT"; }
        }

        /// <summary>Insertion point (left end of the base line).</summary>
        public Vector3D Position
        {
            get { return _position; }
            set { _position = value; Changed(); }
        }

        public string Content
        {
            get { return _content; }
            set { _content = value ?? string.Empty; Changed(); }
        }

        public double Height
        {
            get { return _height; }
            set { _height = value; Changed(); }
        }

        /// <summary>Angle of the base line, radians.</summary>
        public double Rotation
        {
            get { return _rotation; }
            set { _rotation = value; Changed(); }
        }

        protected override void OnAssign(DwgEntity entity)
        {
            var source = (DwgText)entity;
            _position = source._position;
            _content = source._content;
            _height = source._height;
            _rotation = source._rotation;
        }

        protected override void OnTransform(Matrix matrix)
        {
            var position = Vector3D.Transform(_position, matrix);
            var direction = Vector3D.Transform(_position + new Vector3D(Math.Cos(_rotation), Math.Sin(_rotation), 0), matrix) - position;
            var up = Vector3D.Transform(_position + new Vector3D(-Math.Sin(_rotation), Math.Cos(_rotation), 0), matrix) - position;
            _rotation = Math.Atan2(direction.Y, direction.X);
            _height *= up.Length;
            _position = position;
        }

        protected override void OnSaveToStg(StgNode node)
        {
            StgPoints.SavePoint(node, "Position", _position);
            node.AddString("Content", _content);
            node.AddDouble("Height", _height);
            node.AddDouble("Rotation", _rotation);
        }

        protected override void OnLoadFromStg(StgNode node)
        {
            _position = StgPoints.LoadPoint(node, "Position");
            _content = node.GetString("Content", string.Empty);
            _height = node.GetDouble("Height", 1);
            _rotation = node.GetDouble("Rotation", 0);
        }

        /// <summary>The text's box, taking each character as 0.7 of the height wide.</summary>
        internal override IEnumerable<IList<Vector3D>> GetOutline()
        {
            double width = _height * 0.7 * Math.Max(1, _content.Length);
            var u = new Vector3D(Math.Cos(_rotation), Math.Sin(_rotation), 0);
            var v = new Vector3D(-Math.Sin(_rotation), Math.Cos(_rotation), 0);
            var p = _position;
            return new[] { new[] { p, p + u * width, p + u * width + v * _height, p + v * _height, p } };
        }
    }

    /// <summary>A filled triangle or quadrilateral (DXF SOLID corner order: first, second, third, fourth).</summary>
    public class DwgSolid : DwgEntity
    {
        private readonly Vector3D[] _corners = new Vector3D[4];

        public override string EntityName
        {
            get { return "SOLID"; }
        }

        public Vector3D First
        {
            get { return _corners[0]; }
            set { _corners[0] = value; Changed(); }
        }

        public Vector3D Second
        {
            get { return _corners[1]; }
            set { _corners[1] = value; Changed(); }
        }

        public Vector3D Third
        {
            get { return _corners[2]; }
            set { _corners[2] = value; Changed(); }
        }

        public Vector3D Fourth
        {
            get { return _corners[3]; }
            set { _corners[3] = value; Changed(); }
        }

        protected override void OnAssign(DwgEntity entity)
        {
            Array.Copy(((DwgSolid)entity)._corners, _corners, 4);
        }

        protected override void OnTransform(Matrix matrix)
        {
            for (int i = 0; i < 4; i++) _corners[i] = Vector3D.Transform(_corners[i], matrix);
        }

        protected override void OnSaveToStg(StgNode node)
        {
            StgPoints.Save(node, "Corners", _corners);
        }

        protected override void OnLoadFromStg(StgNode node)
        {
            var corners = StgPoints.Load(node, "Corners");
            for (int i = 0; i < 4 && i < corners.Count; i++) _corners[i] = corners[i];
        }

        /// <summary>Outline in drawing order (the fourth corner before the third, as SOLIDs are stored).</summary>
        internal override IEnumerable<IList<Vector3D>> GetOutline()
        {
            return new[] { new[] { _corners[0], _corners[1], _corners[3], _corners[2], _corners[0] } };
        }
    }

    /// <summary>A polygon that hides what lies beneath it.</summary>
    public class DwgWipeout : DwgEntity
    {
        private readonly List<Vector2D> _points = new List<Vector2D>();
        private double _elevation;

        public override string EntityName
        {
            get { return "WIPEOUT"; }
        }

        public double Elevation
        {
            get { return _elevation; }
            set { _elevation = value; Changed(); }
        }

        public int Count
        {
            get { return _points.Count; }
        }

        public Vector2D this[int index]
        {
            get { return _points[index]; }
        }

        public void Add(Vector2D point)
        {
            _points.Add(point);
            Changed();
        }

        protected override void OnAssign(DwgEntity entity)
        {
            var source = (DwgWipeout)entity;
            _points.Clear();
            _points.AddRange(source._points);
            _elevation = source._elevation;
        }

        protected override void OnTransform(Matrix matrix)
        {
            for (int i = 0; i < _points.Count; i++) _points[i] = Vector3D.Transform(new Vector3D(_points[i], _elevation), matrix).Pos;
            _elevation = Vector3D.Transform(new Vector3D(0, 0, _elevation), matrix).Z;
        }

        protected override void OnSaveToStg(StgNode node)
        {
            node.AddDouble("Elevation", _elevation);
            StgPoints.Save(node, "Points", _points.Select(p => new Vector3D(p, 0)));
        }

        protected override void OnLoadFromStg(StgNode node)
        {
            _elevation = node.GetDouble("Elevation", 0);
            _points.Clear();
            _points.AddRange(StgPoints.Load(node, "Points").Select(p => p.Pos));
        }

        internal override IEnumerable<IList<Vector3D>> GetOutline()
        {
            var points = _points.Select(p => new Vector3D(p, _elevation)).ToList();
            if (points.Count > 2) points.Add(points[0]);
            return new[] { points };
        }
    }
}
