// Stand-in of the CAD host's API: single-precision vectors (Vector2F, Vector3F) for meshes and texture coordinates.
using System;

namespace Topomatic.Cad.Foundation
{
    public struct Vector2F
    {
        public float X { get; set; }
        public float Y { get; set; }

        public Vector2F(float x, float y) { X = x; Y = y; }
        public Vector2F(double x, double y) { X = (float)x; Y = (float)y; }

        public override string ToString() => X + "; " + Y;
    }

    public struct Vector3F
    {
        public float X { get; set; }
        public float Y { get; set; }
        public float Z { get; set; }

        public Vector3F(float x, float y, float z) { X = x; Y = y; Z = z; }
        public Vector3F(Vector3D v) { X = (float)v.X; Y = (float)v.Y; Z = (float)v.Z; }

        /// <summary>The value as a double vector.</summary>
        public Vector3D Vector => new Vector3D(X, Y, Z);

        public override string ToString() => X + "; " + Y + "; " + Z;
    }
}
