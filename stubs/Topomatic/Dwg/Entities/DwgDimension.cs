// Stand-in of the CAD host's API: linear (rotated) and aligned dimension entities with their style values.
using System;
using System.Collections.Generic;
using System.Globalization;
using Topomatic.Cad.Foundation;
using Topomatic.Stg;

namespace Topomatic.Dwg.Entities
{
    /// <summary>
    /// A linear dimension: the distance between BasePoint1 and BasePoint2 measured along <see cref="Rotation"/>, drawn
    /// on the line through DefinitionPoint. UpperPoint1/2 are the ends of the dimension line; the text sits at its
    /// middle unless a text position was set.
    /// </summary>
    public class DwgDimensionRotated : DwgEntity
    {
        private Vector2D _basePoint1;
        private Vector2D _basePoint2;
        private Vector2D _definitionPoint;
        private Vector2D _textDefinitionPoint;
        private bool _userDefinedTextPosition;
        private double _rotation;

        public override string EntityName
        {
            get { return "DIMENSIONROTATED"; }
        }

        public Vector2D BasePoint1
        {
            get { return _basePoint1; }
            set { _basePoint1 = value; Changed(); }
        }

        public Vector2D BasePoint2
        {
            get { return _basePoint2; }
            set { _basePoint2 = value; Changed(); }
        }

        /// <summary>A point of the dimension line.</summary>
        public Vector2D DefinitionPoint
        {
            get { return _definitionPoint; }
            set { _definitionPoint = value; Changed(); }
        }

        /// <summary>Angle of the measured direction, radians.</summary>
        public double Rotation
        {
            get { return _rotation; }
            set { _rotation = value; Changed(); }
        }

        /// <summary>The text position: as set (which makes it user-defined), else the middle of the dimension line.</summary>
        public Vector2D TextDefinitionPoint
        {
            get
            {
                if (_userDefinedTextPosition) return _textDefinitionPoint;
                var a = UpperPoint1;
                var b = UpperPoint2;
                return new Vector2D((a.X + b.X) / 2, (a.Y + b.Y) / 2);
            }
            set
            {
                _textDefinitionPoint = value;
                _userDefinedTextPosition = true;
                Changed();
            }
        }

        public bool UserDefindTextPosition
        {
            get { return _userDefinedTextPosition; }
            set { _userDefinedTextPosition = value; Changed(); }
        }

        /// <summary>Unit vector of the measured direction.</summary>
        protected virtual Vector2D Direction
        {
            get { return new Vector2D(Math.Cos(_rotation), Math.Sin(_rotation)); }
        }

        public Vector2D UpperPoint1
        {
            get { return ProjectToLine(_basePoint1); }
        }

        public Vector2D UpperPoint2
        {
            get { return ProjectToLine(_basePoint2); }
        }

        /// <summary>The measured distance.</summary>
        public double Measurement
        {
            get { return (UpperPoint2 - UpperPoint1).Length; }
        }

        /// <summary>The text shown: the override (with "&lt;&gt;" standing for the value) or the value scaled, rounded and suffixed.</summary>
        public string DisplayText
        {
            get
            {
                string value = (Measurement * LinearScaleFactor).ToString("F" + (int)PrimaryUnitsPrecision, CultureInfo.CurrentCulture) + (DimSuffix ?? string.Empty);
                if (string.IsNullOrEmpty(TextOverride)) return value;
                return TextOverride.Replace("<>", value);
            }
        }

        public double TextHeight { get; set; } = 2.5;

        public double ArrowheadSize { get; set; } = 2.5;

        public double TextGap { get; set; } = 0.625;

        public double ExtensionLineOffset { get; set; } = 0.625;

        public double ExtensionLineExtend { get; set; } = 1.25;

        public bool Annotative { get; set; }

        public double AnnotationScale { get; set; } = 1.0;

        public double ScaleFactor { get; set; } = 1.0;

        public double LinearScaleFactor { get; set; } = 1.0;

        public AcDimArrowheadType ArrowheadType { get; set; }

        public AcDimArrowheadType Arrowhead1Type { get; set; }

        public AcDimArrowheadType Arrowhead2Type { get; set; }

        public AcDimVerticalJustification VerticalTextPosition { get; set; }

        public AcDimHorizontalJustification HorizontalTextPosition { get; set; }

        public AcDimFit Fit { get; set; }

        public bool ForceLineInside { get; set; }

        public AcDimPrecision PrimaryUnitsPrecision { get; set; }

        public string TextOverride { get; set; } = string.Empty;

        public bool SuppressStartZeroFeet { get; set; }

        public bool SuppressEndZeroFeet { get; set; }

        public CadColor TextColor { get; set; } = CadColor.ByBlock;

        public CadColor DimensionLineColor { get; set; } = CadColor.ByBlock;

        public CadColor ExtensionLineColor { get; set; } = CadColor.ByBlock;

        public string DimSuffix { get; set; } = string.Empty;

        private Vector2D ProjectToLine(Vector2D point)
        {
            var d = Direction;
            var normal = new Vector2D(-d.Y, d.X);
            double shift = (_definitionPoint.X - point.X) * normal.X + (_definitionPoint.Y - point.Y) * normal.Y;
            return point + normal * shift;
        }

        protected override void OnAssign(DwgEntity entity)
        {
            var source = (DwgDimensionRotated)entity;
            _basePoint1 = source._basePoint1;
            _basePoint2 = source._basePoint2;
            _definitionPoint = source._definitionPoint;
            _textDefinitionPoint = source._textDefinitionPoint;
            _userDefinedTextPosition = source._userDefinedTextPosition;
            _rotation = source._rotation;
            TextHeight = source.TextHeight;
            ArrowheadSize = source.ArrowheadSize;
            TextGap = source.TextGap;
            ExtensionLineOffset = source.ExtensionLineOffset;
            ExtensionLineExtend = source.ExtensionLineExtend;
            Annotative = source.Annotative;
            AnnotationScale = source.AnnotationScale;
            ScaleFactor = source.ScaleFactor;
            LinearScaleFactor = source.LinearScaleFactor;
            ArrowheadType = source.ArrowheadType;
            Arrowhead1Type = source.Arrowhead1Type;
            Arrowhead2Type = source.Arrowhead2Type;
            VerticalTextPosition = source.VerticalTextPosition;
            HorizontalTextPosition = source.HorizontalTextPosition;
            Fit = source.Fit;
            ForceLineInside = source.ForceLineInside;
            PrimaryUnitsPrecision = source.PrimaryUnitsPrecision;
            TextOverride = source.TextOverride;
            SuppressStartZeroFeet = source.SuppressStartZeroFeet;
            SuppressEndZeroFeet = source.SuppressEndZeroFeet;
            TextColor = source.TextColor;
            DimensionLineColor = source.DimensionLineColor;
            ExtensionLineColor = source.ExtensionLineColor;
            DimSuffix = source.DimSuffix;
        }

        protected override void OnTransform(Matrix matrix)
        {
            var d = Direction;
            var origin = Vector2D.Transform(_basePoint1, matrix);
            var turned = Vector2D.Transform(_basePoint1 + d, matrix) - origin;
            _basePoint1 = origin;
            _basePoint2 = Vector2D.Transform(_basePoint2, matrix);
            _definitionPoint = Vector2D.Transform(_definitionPoint, matrix);
            _textDefinitionPoint = Vector2D.Transform(_textDefinitionPoint, matrix);
            _rotation = Math.Atan2(turned.Y, turned.X);
        }

        protected override void OnSaveToStg(StgNode node)
        {
            StgPoints.Save(node, "Points", new[] { new Vector3D(_basePoint1, 0), new Vector3D(_basePoint2, 0), new Vector3D(_definitionPoint, 0), new Vector3D(_textDefinitionPoint, 0) });
            node.AddInt32("UserText", _userDefinedTextPosition ? 1 : 0);
            node.AddDouble("Rotation", _rotation);
            node.AddDouble("TextHeight", TextHeight);
            node.AddDouble("ArrowheadSize", ArrowheadSize);
            node.AddDouble("LinearScaleFactor", LinearScaleFactor);
            node.AddInt32("Precision", (int)PrimaryUnitsPrecision);
            node.AddString("TextOverride", TextOverride ?? string.Empty);
            node.AddString("DimSuffix", DimSuffix ?? string.Empty);
        }

        protected override void OnLoadFromStg(StgNode node)
        {
            var points = StgPoints.Load(node, "Points");
            if (points.Count == 4)
            {
                _basePoint1 = points[0].Pos;
                _basePoint2 = points[1].Pos;
                _definitionPoint = points[2].Pos;
                _textDefinitionPoint = points[3].Pos;
            }
            _userDefinedTextPosition = node.GetInt32("UserText", 0) != 0;
            _rotation = node.GetDouble("Rotation", 0);
            TextHeight = node.GetDouble("TextHeight", 2.5);
            ArrowheadSize = node.GetDouble("ArrowheadSize", 2.5);
            LinearScaleFactor = node.GetDouble("LinearScaleFactor", 1);
            PrimaryUnitsPrecision = (AcDimPrecision)node.GetInt32("Precision", 0);
            TextOverride = node.GetString("TextOverride", string.Empty);
            DimSuffix = node.GetString("DimSuffix", string.Empty);
        }

        /// <summary>The lines it is drawn with: two extension lines and the dimension line.</summary>
        internal override IEnumerable<IList<Vector3D>> GetOutline()
        {
            var u1 = UpperPoint1;
            var u2 = UpperPoint2;
            return new[]
            {
                new[] { new Vector3D(_basePoint1, 0), new Vector3D(u1, 0) },
                new[] { new Vector3D(_basePoint2, 0), new Vector3D(u2, 0) },
                new[] { new Vector3D(u1, 0), new Vector3D(u2, 0) }
            };
        }
    }

    /// <summary>A dimension measured along the line between its two base points.</summary>
    public class DwgDimensionAligned : DwgDimensionRotated
    {
        public override string EntityName
        {
            get { return "DIMENSIONALIGNED"; }
        }

        protected override Vector2D Direction
        {
            get
            {
                var d = BasePoint2 - BasePoint1;
                double length = d.Length;
                return length > 0 ? d / length : new Vector2D(1.0, 0.0);
            }
        }
    }
}
