// Stand-in of the CAD host's API: the leader entity (arrow vertices, a text at its position and the leader's style).
using System;
using System.Collections.Generic;
using System.Linq;
using Topomatic.Cad.Foundation;
using Topomatic.Stg;

namespace Topomatic.Dwg.Entities
{
    /// <summary>A leader: its line runs from vertex 0 (the arrow) through the other vertices to the text position.</summary>
    public class DwgLeader : DwgEntity
    {
        private readonly List<Vector2D> _vertices = new List<Vector2D>();
        private Vector2D _position;
        private string _content = string.Empty;
        private VerticalAlignment _verticalAlignment = VerticalAlignment.TopText;

        public override string EntityName
        {
            get { return "LEADER"; }
        }

        public int Count
        {
            get { return _vertices.Count; }
        }

        public Vector2D this[int index]
        {
            get { return _vertices[index]; }
            set { _vertices[index] = value; Changed(); }
        }

        /// <summary>Where the text (and the end of the leader line) is.</summary>
        public Vector2D Position
        {
            get { return _position; }
            set { _position = value; Changed(); }
        }

        public string Content
        {
            get { return _content; }
            set { _content = value ?? string.Empty; Changed(); }
        }

        public VerticalAlignment VerticalAlignment
        {
            get { return _verticalAlignment; }
            set { _verticalAlignment = value; Changed(); }
        }

        public double Height { get; set; } = 2.5;

        public AcDimArrowheadType ArrowheadType { get; set; }

        public double ArrowheadSize { get; set; } = 2.5;

        public bool Annotative { get; set; }

        public double AnnotationScale { get; set; } = 1.0;

        /// <summary>Slant of the text, degrees.</summary>
        public int Oblique { get; set; }

        public bool Mirror { get; set; }

        public bool AutoMirror { get; set; }

        public void Add(Vector2D point)
        {
            _vertices.Add(point);
            Changed();
        }

        /// <summary>Length of the shelf under the text, taking each character as 0.7 of the height wide.</summary>
        internal double ShelfLength
        {
            get { return Height * 0.7 * Math.Max(1, _content.Length); }
        }

        /// <summary>The shelf runs away from the last vertex.</summary>
        internal Vector2D ShelfEnd
        {
            get
            {
                var last = _vertices.Count > 0 ? _vertices[_vertices.Count - 1] : _position;
                double side = _position.X >= last.X ? 1.0 : -1.0;
                return new Vector2D(_position.X + side * ShelfLength, _position.Y);
            }
        }

        protected override void OnAssign(DwgEntity entity)
        {
            var source = (DwgLeader)entity;
            _vertices.Clear();
            _vertices.AddRange(source._vertices);
            _position = source._position;
            _content = source._content;
            _verticalAlignment = source._verticalAlignment;
            Height = source.Height;
            ArrowheadType = source.ArrowheadType;
            ArrowheadSize = source.ArrowheadSize;
            Annotative = source.Annotative;
            AnnotationScale = source.AnnotationScale;
            Oblique = source.Oblique;
            Mirror = source.Mirror;
            AutoMirror = source.AutoMirror;
        }

        protected override void OnTransform(Matrix matrix)
        {
            for (int i = 0; i < _vertices.Count; i++) _vertices[i] = Vector2D.Transform(_vertices[i], matrix);
            _position = Vector2D.Transform(_position, matrix);
        }

        protected override void OnSaveToStg(StgNode node)
        {
            StgPoints.Save(node, "Vertices", _vertices.Select(v => new Vector3D(v, 0)));
            StgPoints.SavePoint(node, "Position", new Vector3D(_position, 0));
            node.AddString("Content", _content);
            node.AddInt32("VerticalAlignment", (int)_verticalAlignment);
            node.AddDouble("Height", Height);
            node.AddInt32("ArrowheadType", (int)ArrowheadType);
            node.AddDouble("ArrowheadSize", ArrowheadSize);
        }

        protected override void OnLoadFromStg(StgNode node)
        {
            _vertices.Clear();
            _vertices.AddRange(StgPoints.Load(node, "Vertices").Select(p => p.Pos));
            _position = StgPoints.LoadPoint(node, "Position").Pos;
            _content = node.GetString("Content", string.Empty);
            _verticalAlignment = (VerticalAlignment)node.GetInt32("VerticalAlignment", 0);
            Height = node.GetDouble("Height", 2.5);
            ArrowheadType = (AcDimArrowheadType)node.GetInt32("ArrowheadType", 0);
            ArrowheadSize = node.GetDouble("ArrowheadSize", 2.5);
        }

        /// <summary>The leader line and the shelf under the text.</summary>
        internal override IEnumerable<IList<Vector3D>> GetOutline()
        {
            var line = _vertices.Select(v => new Vector3D(v, 0)).ToList();
            line.Add(new Vector3D(_position, 0));
            return new IList<Vector3D>[] { line, new[] { new Vector3D(_position, 0), new Vector3D(ShelfEnd, 0) } };
        }
    }
}
