// Stand-in of the CAD host's API: axis-aligned 2D/3D boxes and related small value types (ContainmentType, RectangleD, Ray3D, BoundingFrustum).
using System;
using System.Collections.Generic;

namespace Topomatic.Cad.Foundation
{
    public enum ContainmentType
    {
        Disjoint = 0,
        Contains = 1,
        Intersects = 2,
    }

    public struct BoundingBox2D
    {
        public Vector2D Min;
        public Vector2D Max;

        public BoundingBox2D(Vector2D min, Vector2D max)
        {
            Min = new Vector2D(Math.Min(min.X, max.X), Math.Min(min.Y, max.Y));
            Max = new Vector2D(Math.Max(min.X, max.X), Math.Max(min.Y, max.Y));
        }

        /// <summary>The empty box: Min at +infinity, Max at -infinity, so that merging with it gives the other box.</summary>
        public static BoundingBox2D Empty
        {
            get
            {
                var b = new BoundingBox2D();
                b.Min = new Vector2D(double.PositiveInfinity, double.PositiveInfinity);
                b.Max = new Vector2D(double.NegativeInfinity, double.NegativeInfinity);
                return b;
            }
        }

        public double Left => Min.X;
        public double Right => Max.X;
        public double Bottom => Min.Y;
        public double Top => Max.Y;
        public double Width => Max.X - Min.X;
        public double Height => Max.Y - Min.Y;
        public Vector2D Center => new Vector2D((Min.X + Max.X) / 2.0, (Min.Y + Max.Y) / 2.0);

        public bool IsNan => double.IsNaN(Min.X) || double.IsNaN(Min.Y) || double.IsNaN(Max.X) || double.IsNaN(Max.Y);
        public bool IsInfinity => double.IsInfinity(Min.X) || double.IsInfinity(Min.Y) || double.IsInfinity(Max.X) || double.IsInfinity(Max.Y);

        public static BoundingBox2D CreateFromPoints(IEnumerable<Vector2D> points)
        {
            var b = Empty;
            foreach (var p in points) b.Merge(p);
            return b;
        }

        public static BoundingBox2D CreateMerged(BoundingBox2D a, BoundingBox2D b)
        {
            var r = a;
            r.Merge(b);
            return r;
        }

        public void Merge(Vector2D p)
        {
            Min = new Vector2D(Math.Min(Min.X, p.X), Math.Min(Min.Y, p.Y));
            Max = new Vector2D(Math.Max(Max.X, p.X), Math.Max(Max.Y, p.Y));
        }

        public void Merge(BoundingBox2D b)
        {
            if (b.IsInfinity && b.Min.X > b.Max.X) return;
            Merge(b.Min);
            Merge(b.Max);
        }

        /// <summary>Grows the box by dx on the left and right and by dy at the bottom and top.</summary>
        public void Inflate(double dx, double dy)
        {
            Min = new Vector2D(Min.X - dx, Min.Y - dy);
            Max = new Vector2D(Max.X + dx, Max.Y + dy);
        }

        /// <summary>Corners counter-clockwise from (Left, Bottom).</summary>
        public Vector2D[] GetCorners()
        {
            return new[] { new Vector2D(Min.X, Min.Y), new Vector2D(Max.X, Min.Y), new Vector2D(Max.X, Max.Y), new Vector2D(Min.X, Max.Y) };
        }

        public bool Contains(Vector2D p) => p.X >= Min.X && p.X <= Max.X && p.Y >= Min.Y && p.Y <= Max.Y;

        public ContainmentType Contains(BoundingBox2D b)
        {
            if (b.Max.X < Min.X || b.Min.X > Max.X || b.Max.Y < Min.Y || b.Min.Y > Max.Y) return ContainmentType.Disjoint;
            if (b.Min.X >= Min.X && b.Max.X <= Max.X && b.Min.Y >= Min.Y && b.Max.Y <= Max.Y) return ContainmentType.Contains;
            return ContainmentType.Intersects;
        }

        public bool Intersects(BoundingBox2D b) => Contains(b) != ContainmentType.Disjoint;

        /// <summary>The box around the four transformed corners.</summary>
        public static BoundingBox2D Transform(BoundingBox2D box, Matrix m)
        {
            var r = Empty;
            foreach (var c in box.GetCorners()) r.Merge(Vector2D.Transform(c, m));
            return r;
        }

        public override string ToString() => "[" + Min + "] - [" + Max + "]";
    }

    public struct BoundingBox3D
    {
        public Vector3D Min { get; set; }
        public Vector3D Max { get; set; }

        public BoundingBox3D(Vector3D min, Vector3D max)
        {
            Min = new Vector3D(Math.Min(min.X, max.X), Math.Min(min.Y, max.Y), Math.Min(min.Z, max.Z));
            Max = new Vector3D(Math.Max(min.X, max.X), Math.Max(min.Y, max.Y), Math.Max(min.Z, max.Z));
        }

        public static BoundingBox3D Empty
        {
            get
            {
                var b = new BoundingBox3D();
                b.Min = new Vector3D(double.PositiveInfinity, double.PositiveInfinity, double.PositiveInfinity);
                b.Max = new Vector3D(double.NegativeInfinity, double.NegativeInfinity, double.NegativeInfinity);
                return b;
            }
        }

        public static BoundingBox3D CreateFromPoints(IEnumerable<Vector3D> points)
        {
            var b = Empty;
            foreach (var p in points) b.Merge(p);
            return b;
        }

        public void Merge(Vector3D p)
        {
            Min = new Vector3D(Math.Min(Min.X, p.X), Math.Min(Min.Y, p.Y), Math.Min(Min.Z, p.Z));
            Max = new Vector3D(Math.Max(Max.X, p.X), Math.Max(Max.Y, p.Y), Math.Max(Max.Z, p.Z));
        }

        public Vector3D Center => (Min + Max) / 2.0;
        public double Left => Min.X;
        public double Right => Max.X;
        public double Bottom => Min.Y;
        public double Top => Max.Y;
        public double Near => Min.Z;
        public double Far => Max.Z;

        public bool IsNan => double.IsNaN(Min.X) || double.IsNaN(Min.Y) || double.IsNaN(Min.Z) || double.IsNaN(Max.X) || double.IsNaN(Max.Y) || double.IsNaN(Max.Z);
        public bool IsInfinity => double.IsInfinity(Min.X) || double.IsInfinity(Min.Y) || double.IsInfinity(Min.Z) || double.IsInfinity(Max.X) || double.IsInfinity(Max.Y) || double.IsInfinity(Max.Z);

        /// <summary>The eight corners: the bottom (Near) four counter-clockwise, then the top (Far) four.</summary>
        public Vector3D[] GetCorners()
        {
            return new[]
            {
                new Vector3D(Min.X, Min.Y, Min.Z), new Vector3D(Max.X, Min.Y, Min.Z), new Vector3D(Max.X, Max.Y, Min.Z), new Vector3D(Min.X, Max.Y, Min.Z),
                new Vector3D(Min.X, Min.Y, Max.Z), new Vector3D(Max.X, Min.Y, Max.Z), new Vector3D(Max.X, Max.Y, Max.Z), new Vector3D(Min.X, Max.Y, Max.Z),
            };
        }

        public override string ToString() => "[" + Min + "] - [" + Max + "]";
    }

    /// <summary>A rectangle given by its corner and size (frame selection).</summary>
    public struct RectangleD
    {
        public double X { get; set; }
        public double Y { get; set; }
        public double Width { get; set; }
        public double Height { get; set; }

        public RectangleD(double x, double y, double width, double height) { X = x; Y = y; Width = width; Height = height; }

        public BoundingBox2D ToBoundingBox() => new BoundingBox2D(new Vector2D(X, Y), new Vector2D(X + Width, Y + Height));
    }

    /// <summary>A ray from Position along Direction.</summary>
    public struct Ray3D
    {
        public Vector3D Position { get; set; }
        public Vector3D Direction { get; set; }

        public Ray3D(Vector3D position, Vector3D direction) { Position = position; Direction = direction; }
    }

    /// <summary>A view frustum, given by its combined view-projection matrix.</summary>
    public class BoundingFrustum
    {
        public Matrix Matrix { get; set; }

        public BoundingFrustum(Matrix matrix) { Matrix = matrix; }
    }
}
