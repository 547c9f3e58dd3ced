// Stand-in of the CAD host's API: 2D double vector (Topomatic.Cad.Foundation.Vector2D), exact double math.
using System;
using System.Drawing;
using System.Globalization;

namespace Topomatic.Cad.Foundation
{
    public struct Vector2D : IEquatable<Vector2D>
    {
        public double X { get; set; }
        public double Y { get; set; }

        public Vector2D(double x, double y) { X = x; Y = y; }
        public Vector2D(float x, float y) { X = x; Y = y; }
        public Vector2D(int x, int y) { X = x; Y = y; }

        public static Vector2D Empty => new Vector2D(0.0, 0.0);

        public double Length => Math.Sqrt(X * X + Y * Y);
        public double LengthSquared => X * X + Y * Y;
        /// <summary>Direction angle from +X, counter-clockwise, in radians (-pi..pi).</summary>
        public double Angle => Math.Atan2(Y, X);
        public PointF PointF => new PointF((float)X, (float)Y);
        public Point Point => new Point((int)Math.Round(X), (int)Math.Round(Y));

        public void Normalize()
        {
            var l = Length;
            if (l > 0.0) { X /= l; Y /= l; }
        }

        public static Vector2D Normalize(Vector2D v) { v.Normalize(); return v; }
        public static double Distance(Vector2D a, Vector2D b) => (a - b).Length;
        public static double Dot(Vector2D a, Vector2D b) => a.X * b.X + a.Y * b.Y;
        public static double Cross(Vector2D a, Vector2D b) => a.X * b.Y - a.Y * b.X;

        /// <summary>Row-vector transform: (x, y, 0, 1) * m.</summary>
        public static Vector2D Transform(Vector2D v, Matrix m)
        {
            return new Vector2D(v.X * m.M11 + v.Y * m.M21 + m.M41, v.X * m.M12 + v.Y * m.M22 + m.M42);
        }

        public void SaveToStg(Topomatic.Stg.StgNode node)
        {
            node.AddDouble("X", X);
            node.AddDouble("Y", Y);
        }

        public static Vector2D LoadFromStg(Topomatic.Stg.StgNode node)
        {
            return new Vector2D(node.GetDouble("X", 0.0), node.GetDouble("Y", 0.0));
        }

        public static Vector2D operator +(Vector2D a, Vector2D b) => new Vector2D(a.X + b.X, a.Y + b.Y);
        public static Vector2D operator -(Vector2D a, Vector2D b) => new Vector2D(a.X - b.X, a.Y - b.Y);
        public static Vector2D operator -(Vector2D a) => new Vector2D(-a.X, -a.Y);
        public static Vector2D operator *(Vector2D a, double k) => new Vector2D(a.X * k, a.Y * k);
        public static Vector2D operator *(double k, Vector2D a) => new Vector2D(a.X * k, a.Y * k);
        public static Vector2D operator /(Vector2D a, double k) => new Vector2D(a.X / k, a.Y / k);
        public static bool operator ==(Vector2D a, Vector2D b) => a.X == b.X && a.Y == b.Y;
        public static bool operator !=(Vector2D a, Vector2D b) => !(a == b);
        public static explicit operator Vector3D(Vector2D v) => new Vector3D(v.X, v.Y, 0.0);

        public bool Equals(Vector2D other) => this == other;
        public override bool Equals(object obj) => obj is Vector2D v && this == v;
        public override int GetHashCode() => X.GetHashCode() * 397 ^ Y.GetHashCode();
        public override string ToString() => string.Format(CultureInfo.InvariantCulture, "{0}; {1}", X, Y);
    }
}
