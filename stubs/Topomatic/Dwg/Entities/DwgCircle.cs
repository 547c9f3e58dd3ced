// Stand-in of the CAD host's API: circle, arc and ellipse entities.
using System;
using System.Collections.Generic;
using Topomatic.Cad.Foundation;
using Topomatic.Stg;

namespace Topomatic.Dwg.Entities
{
    public class DwgCircle : DwgEntity
    {
        private Vector3D _center;
        private double _radius;

        public override string EntityName
        {
            get { return "CIRCLE"; }
        }

        public Vector3D Center
        {
            get { return _center; }
            set { _center = value; Changed(); }
        }

        public double Radius
        {
            get { return _radius; }
            set { _radius = value; Changed(); }
        }

        protected override void OnAssign(DwgEntity entity)
        {
            var source = (DwgCircle)entity;
            _center = source._center;
            _radius = source._radius;
        }

        /// <summary>Moves the centre and scales the radius by the plan scale of the matrix.</summary>
        protected override void OnTransform(Matrix matrix)
        {
            var center = Vector3D.Transform(_center, matrix);
            _radius *= (Vector3D.Transform(_center + Vector3D.UnitX, matrix) - center).Length;
            _center = center;
        }

        protected override void OnSaveToStg(StgNode node)
        {
            StgPoints.SavePoint(node, "Center", _center);
            node.AddDouble("Radius", _radius);
        }

        protected override void OnLoadFromStg(StgNode node)
        {
            _center = StgPoints.LoadPoint(node, "Center");
            _radius = node.GetDouble("Radius", 0);
        }

        internal override IEnumerable<IList<Vector3D>> GetOutline()
        {
            return new[] { ArcPoints(0.0, 2 * Math.PI) };
        }

        internal IList<Vector3D> ArcPoints(double start, double sweep)
        {
            int segments = Math.Max(2, (int)Math.Ceiling(Math.Abs(sweep) / (Math.PI / 36)));
            var points = new List<Vector3D>(segments + 1);
            for (int i = 0; i <= segments; i++)
            {
                double angle = start + sweep * i / segments;
                points.Add(new Vector3D(_center.X + _radius * Math.Cos(angle), _center.Y + _radius * Math.Sin(angle), _center.Z));
            }
            return points;
        }
    }

    /// <summary>An arc of a circle, counter-clockwise from StartAngle to EndAngle (radians).</summary>
    public class DwgArc : DwgCircle
    {
        private double _startAngle;
        private double _endAngle;

        public override string EntityName
        {
            get { return "ARC"; }
        }

        public double StartAngle
        {
            get { return _startAngle; }
            set { _startAngle = value; Changed(); }
        }

        public double EndAngle
        {
            get { return _endAngle; }
            set { _endAngle = value; Changed(); }
        }

        /// <summary>The counter-clockwise sweep from start to end, in (0, 2π].</summary>
        public double FullAngle
        {
            get
            {
                double sweep = (_endAngle - _startAngle) % (2 * Math.PI);
                if (sweep <= 0) sweep += 2 * Math.PI;
                return sweep;
            }
        }

        protected override void OnAssign(DwgEntity entity)
        {
            base.OnAssign(entity);
            var source = (DwgArc)entity;
            _startAngle = source._startAngle;
            _endAngle = source._endAngle;
        }

        protected override void OnTransform(Matrix matrix)
        {
            var start = Vector3D.Transform(ArcPoints(_startAngle, 0.0)[0], matrix);
            var end = Vector3D.Transform(ArcPoints(_endAngle, 0.0)[0], matrix);
            var origin = Vector3D.Transform(Center, matrix);
            var ex = Vector3D.Transform(Center + Vector3D.UnitX, matrix) - origin;
            var ey = Vector3D.Transform(Center + Vector3D.UnitY, matrix) - origin;
            bool mirrored = ex.X * ey.Y - ex.Y * ey.X < 0;
            base.OnTransform(matrix);
            double a1 = Math.Atan2(start.Y - Center.Y, start.X - Center.X);
            double a2 = Math.Atan2(end.Y - Center.Y, end.X - Center.X);
            _startAngle = mirrored ? a2 : a1;
            _endAngle = mirrored ? a1 : a2;
        }

        protected override void OnSaveToStg(StgNode node)
        {
            base.OnSaveToStg(node);
            node.AddDouble("StartAngle", _startAngle);
            node.AddDouble("EndAngle", _endAngle);
        }

        protected override void OnLoadFromStg(StgNode node)
        {
            base.OnLoadFromStg(node);
            _startAngle = node.GetDouble("StartAngle", 0);
            _endAngle = node.GetDouble("EndAngle", 0);
        }

        internal override IEnumerable<IList<Vector3D>> GetOutline()
        {
            return new[] { ArcPoints(_startAngle, FullAngle) };
        }
    }

    /// <summary>An ellipse or elliptical arc: centre, major axis vector, minor/major ratio, parameters in radians.</summary>
    public class DwgEllipse : DwgEntity
    {
        private Vector3D _center;
        private Vector3D _majorAxe = Vector3D.UnitX;
        private double _minorRatio = 1.0;
        private double _startParam;
        private double _endParam = 2 * Math.PI;

        public override string EntityName
        {
            get { return "ELLIPSE"; }
        }

        public Vector3D Center
        {
            get { return _center; }
            set { _center = value; Changed(); }
        }

        public Vector3D MajorAxe
        {
            get { return _majorAxe; }
            set { _majorAxe = value; Changed(); }
        }

        /// <summary>The minor axis: the major axis turned a quarter turn in plan, times the ratio.</summary>
        public Vector3D MinorAxe
        {
            get { return new Vector3D(-_majorAxe.Y * _minorRatio, _majorAxe.X * _minorRatio, 0.0); }
        }

        public double MinorRatio
        {
            get { return _minorRatio; }
            set { _minorRatio = value; Changed(); }
        }

        public double StartParam
        {
            get { return _startParam; }
            set { _startParam = value; Changed(); }
        }

        public double EndParam
        {
            get { return _endParam; }
            set { _endParam = value; Changed(); }
        }

        /// <summary>True for a whole ellipse (parameters spanning a full turn).</summary>
        public bool IsEllipse
        {
            get { return Math.Abs(Math.Abs(_endParam - _startParam) - 2 * Math.PI) < 1e-9 || _endParam == _startParam; }
        }

        protected override void OnAssign(DwgEntity entity)
        {
            var source = (DwgEllipse)entity;
            _center = source._center;
            _majorAxe = source._majorAxe;
            _minorRatio = source._minorRatio;
            _startParam = source._startParam;
            _endParam = source._endParam;
        }

        protected override void OnTransform(Matrix matrix)
        {
            var center = Vector3D.Transform(_center, matrix);
            _majorAxe = Vector3D.Transform(_center + _majorAxe, matrix) - center;
            _center = center;
        }

        protected override void OnSaveToStg(StgNode node)
        {
            StgPoints.SavePoint(node, "Center", _center);
            StgPoints.SavePoint(node, "MajorAxe", _majorAxe);
            node.AddDouble("MinorRatio", _minorRatio);
            node.AddDouble("StartParam", _startParam);
            node.AddDouble("EndParam", _endParam);
        }

        protected override void OnLoadFromStg(StgNode node)
        {
            _center = StgPoints.LoadPoint(node, "Center");
            _majorAxe = StgPoints.LoadPoint(node, "MajorAxe");
            _minorRatio = node.GetDouble("MinorRatio", 1);
            _startParam = node.GetDouble("StartParam", 0);
            _endParam = node.GetDouble("EndParam", 2 * Math.PI);
        }

        internal override IEnumerable<IList<Vector3D>> GetOutline()
        {
            double sweep = IsEllipse ? 2 * Math.PI : _endParam - _startParam;
            if (sweep < 0) sweep += 2 * Math.PI;
            int segments = Math.Max(2, (int)Math.Ceiling(sweep / (Math.PI / 36)));
            var minor = MinorAxe;
            var points = new List<Vector3D>(segments + 1);
            for (int i = 0; i <= segments; i++)
            {
                double t = _startParam + sweep * i / segments;
                points.Add(_center + _majorAxe * Math.Cos(t) + minor * Math.Sin(t));
            }
            return new[] { points };
        }
    }
}
