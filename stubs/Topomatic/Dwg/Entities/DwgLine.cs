// Stand-in of the CAD host's API: the line segment entity.
using System;
using System.Collections.Generic;
using Topomatic.Cad.Foundation;
using Topomatic.Stg;

namespace Topomatic.Dwg.Entities
{
    public class DwgLine : DwgEntity
    {
        private Vector3D _startPoint;
        private Vector3D _endPoint;

        public override string EntityName
        {
            get { return "LINE"; }
        }

        public Vector3D StartPoint
        {
            get { return _startPoint; }
            set { _startPoint = value; Changed(); }
        }

        public Vector3D EndPoint
        {
            get { return _endPoint; }
            set { _endPoint = value; Changed(); }
        }

        /// <summary>3D length; setting it moves the end point along the line (a zero-length line grows along X).</summary>
        public double Length
        {
            get { return (_endPoint - _startPoint).Length; }
            set
            {
                var direction = _endPoint - _startPoint;
                direction = direction.Length > 0 ? direction / direction.Length : Vector3D.UnitX;
                EndPoint = _startPoint + direction * value;
            }
        }

        /// <summary>Plan angle of the line from start to end, radians.</summary>
        public double Rotation
        {
            get { return Math.Atan2(_endPoint.Y - _startPoint.Y, _endPoint.X - _startPoint.X); }
        }

        /// <summary>Adds a copy shifted in plan by the distance: positive to the left of the direction, negative to the right.</summary>
        public void Offset(List<DwgEntity> entities, double distance)
        {
            if (entities == null) throw new ArgumentNullException(nameof(entities));
            var direction = _endPoint.Pos - _startPoint.Pos;
            double length = direction.Length;
            if (length <= 0) return;
            var shift = new Vector2D(-direction.Y / length * distance, direction.X / length * distance);
            var copy = (DwgLine)Clone();
            copy.StartPoint = new Vector3D(_startPoint.Pos + shift, _startPoint.Z);
            copy.EndPoint = new Vector3D(_endPoint.Pos + shift, _endPoint.Z);
            entities.Add(copy);
        }

        protected override void OnAssign(DwgEntity entity)
        {
            var source = (DwgLine)entity;
            _startPoint = source._startPoint;
            _endPoint = source._endPoint;
        }

        protected override void OnTransform(Matrix matrix)
        {
            _startPoint = Vector3D.Transform(_startPoint, matrix);
            _endPoint = Vector3D.Transform(_endPoint, matrix);
        }

        protected override void OnSaveToStg(StgNode node)
        {
            StgPoints.Save(node, "Points", new[] { _startPoint, _endPoint });
        }

        protected override void OnLoadFromStg(StgNode node)
        {
            var points = StgPoints.Load(node, "Points");
            if (points.Count == 2)
            {
                _startPoint = points[0];
                _endPoint = points[1];
            }
        }

        internal override IEnumerable<IList<Vector3D>> GetOutline()
        {
            return new[] { new[] { _startPoint, _endPoint } };
        }
    }

    /// <summary>Writes and reads point lists in Stg nodes (the entities' own storage).</summary>
    internal static class StgPoints
    {
        public static void Save(StgNode node, string name, IEnumerable<Vector3D> points)
        {
            var array = node.AddArray(name, StgType.Stg);
            foreach (var point in points)
            {
                var item = array.AddNode();
                item.AddDouble("X", point.X);
                item.AddDouble("Y", point.Y);
                item.AddDouble("Z", point.Z);
            }
        }

        public static List<Vector3D> Load(StgNode node, string name)
        {
            var result = new List<Vector3D>();
            var array = node.GetArray(name, StgType.Stg);
            if (array == null) return result;
            for (int i = 0; i < array.Count; i++)
            {
                var item = array.GetNode(i);
                result.Add(new Vector3D(item.GetDouble("X", 0), item.GetDouble("Y", 0), item.GetDouble("Z", 0)));
            }
            return result;
        }

        /// <summary>Writes plan vertices with their bulges.</summary>
        public static void SaveBugles(StgNode node, string name, IEnumerable<BugleVector2D> vertices)
        {
            var array = node.AddArray(name, StgType.Stg);
            foreach (var vertex in vertices)
            {
                var item = array.AddNode();
                item.AddDouble("X", vertex.Vertex.X);
                item.AddDouble("Y", vertex.Vertex.Y);
                item.AddDouble("Bugle", vertex.Bugle);
            }
        }

        public static List<BugleVector2D> LoadBugles(StgNode node, string name)
        {
            var result = new List<BugleVector2D>();
            var array = node.GetArray(name, StgType.Stg);
            for (int i = 0; array != null && i < array.Count; i++)
            {
                var item = array.GetNode(i);
                result.Add(new BugleVector2D(new Vector2D(item.GetDouble("X", 0), item.GetDouble("Y", 0)), item.GetDouble("Bugle", 0)));
            }
            return result;
        }

        public static void SavePoint(StgNode node, string name, Vector3D point)
        {
            Save(node, name, new[] { point });
        }

        public static Vector3D LoadPoint(StgNode node, string name)
        {
            var points = Load(node, name);
            return points.Count > 0 ? points[0] : Vector3D.Empty;
        }
    }
}
