// Stand-in of the CAD host's API: 3D double vector (Topomatic.Cad.Foundation.Vector3D), exact double math.
using System;
using System.Globalization;

namespace Topomatic.Cad.Foundation
{
    public struct Vector3D : IEquatable<Vector3D>
    {
        public double X { get; set; }
        public double Y { get; set; }
        public double Z { get; set; }

        public Vector3D(double x, double y, double z) { X = x; Y = y; Z = z; }
        public Vector3D(Vector2D pos, double z) { X = pos.X; Y = pos.Y; Z = z; }

        public static Vector3D Empty => new Vector3D(0.0, 0.0, 0.0);
        public static Vector3D One => new Vector3D(1.0, 1.0, 1.0);
        public static Vector3D UnitX => new Vector3D(1.0, 0.0, 0.0);
        public static Vector3D UnitY => new Vector3D(0.0, 1.0, 0.0);
        public static Vector3D UnitZ => new Vector3D(0.0, 0.0, 1.0);

        /// <summary>Plan position (X, Y).</summary>
        public Vector2D Pos
        {
            get => new Vector2D(X, Y);
            set { X = value.X; Y = value.Y; }
        }

        /// <summary>Same as Z.</summary>
        public double Elevation
        {
            get => Z;
            set => Z = value;
        }

        public double Length => Math.Sqrt(X * X + Y * Y + Z * Z);
        public double LengthSquared => X * X + Y * Y + Z * Z;

        public void Normalize()
        {
            var l = Length;
            if (l > 0.0) { X /= l; Y /= l; Z /= l; }
        }

        public static Vector3D Normalize(Vector3D v) { v.Normalize(); return v; }
        public static double Dot(Vector3D a, Vector3D b) => a.X * b.X + a.Y * b.Y + a.Z * b.Z;
        public static Vector3D Cross(Vector3D a, Vector3D b) =>
            new Vector3D(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X);
        public static double Distance(Vector3D a, Vector3D b) => (a - b).Length;

        /// <summary>Row-vector transform of a point: (x, y, z, 1) * m.</summary>
        public static Vector3D Transform(Vector3D v, Matrix m)
        {
            var x = v.X * m.M11 + v.Y * m.M21 + v.Z * m.M31 + m.M41;
            var y = v.X * m.M12 + v.Y * m.M22 + v.Z * m.M32 + m.M42;
            var z = v.X * m.M13 + v.Y * m.M23 + v.Z * m.M33 + m.M43;
            var w = v.X * m.M14 + v.Y * m.M24 + v.Z * m.M34 + m.M44;
            if (w != 1.0 && w != 0.0) { x /= w; y /= w; z /= w; }
            return new Vector3D(x, y, z);
        }

        /// <summary>Row-vector transform of a direction: (x, y, z, 0) * m.</summary>
        public static Vector3D TransformNormal(Vector3D v, Matrix m)
        {
            return new Vector3D(
                v.X * m.M11 + v.Y * m.M21 + v.Z * m.M31,
                v.X * m.M12 + v.Y * m.M22 + v.Z * m.M32,
                v.X * m.M13 + v.Y * m.M23 + v.Z * m.M33);
        }

        public static Vector3D operator +(Vector3D a, Vector3D b) => new Vector3D(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        public static Vector3D operator -(Vector3D a, Vector3D b) => new Vector3D(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        public static Vector3D operator -(Vector3D a) => new Vector3D(-a.X, -a.Y, -a.Z);
        public static Vector3D operator *(Vector3D a, double k) => new Vector3D(a.X * k, a.Y * k, a.Z * k);
        public static Vector3D operator *(double k, Vector3D a) => new Vector3D(a.X * k, a.Y * k, a.Z * k);
        public static Vector3D operator *(Vector3D a, Matrix m) => Transform(a, m);
        public static Vector3D operator /(Vector3D a, double k) => new Vector3D(a.X / k, a.Y / k, a.Z / k);
        public static bool operator ==(Vector3D a, Vector3D b) => a.X == b.X && a.Y == b.Y && a.Z == b.Z;
        public static bool operator !=(Vector3D a, Vector3D b) => !(a == b);
        /// <summary>Drops Z.</summary>
        public static explicit operator Vector2D(Vector3D v) => new Vector2D(v.X, v.Y);

        public bool Equals(Vector3D other) => this == other;
        public override bool Equals(object obj) => obj is Vector3D v && this == v;
        public override int GetHashCode() => (X.GetHashCode() * 397 ^ Y.GetHashCode()) * 397 ^ Z.GetHashCode();
        public override string ToString() => string.Format(CultureInfo.InvariantCulture, "{0}; {1}; {2}", X, Y, Z);
    }
}
