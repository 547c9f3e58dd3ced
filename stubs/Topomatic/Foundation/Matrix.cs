// Stand-in of the CAD host's API: 4x4 affine transform (row-vector convention: p' = p * M, so A * B applies A first).
using System;

namespace Topomatic.Cad.Foundation
{
    public class Matrix
    {
        public double M11, M12, M13, M14;
        public double M21, M22, M23, M24;
        public double M31, M32, M33, M34;
        public double M41, M42, M43, M44;

        public Matrix()
        {
            M11 = M22 = M33 = M44 = 1.0;
        }

        public Matrix(Matrix other)
        {
            var a = other.ToArray();
            FromArray(a);
        }

        public static Matrix Identity => new Matrix();

        public static Matrix CreateTranslation(double x, double y, double z)
        {
            return new Matrix { M41 = x, M42 = y, M43 = z };
        }

        public static Matrix CreateTranslation(Vector3D v) => CreateTranslation(v.X, v.Y, v.Z);

        public static Matrix CreateScale(double x, double y, double z)
        {
            return new Matrix { M11 = x, M22 = y, M33 = z };
        }

        public static Matrix CreateScale(double k) => CreateScale(k, k, k);

        /// <summary>Counter-clockwise rotation about +Z by the angle in radians.</summary>
        public static Matrix CreateRotationZ(double angle)
        {
            double c = Math.Cos(angle), s = Math.Sin(angle);
            return new Matrix { M11 = c, M12 = s, M21 = -s, M22 = c };
        }

        public static Matrix CreateRotationX(double angle)
        {
            double c = Math.Cos(angle), s = Math.Sin(angle);
            return new Matrix { M22 = c, M23 = s, M32 = -s, M33 = c };
        }

        public static Matrix CreateRotationY(double angle)
        {
            double c = Math.Cos(angle), s = Math.Sin(angle);
            return new Matrix { M11 = c, M13 = -s, M31 = s, M33 = c };
        }

        /// <summary>Placement of a user coordinate system: local (1,0,0) goes to origin + xAxis, and so on.</summary>
        public static Matrix CreateUCS(Vector3D origin, Vector3D xAxis, Vector3D yAxis, Vector3D zAxis)
        {
            return new Matrix
            {
                M11 = xAxis.X, M12 = xAxis.Y, M13 = xAxis.Z,
                M21 = yAxis.X, M22 = yAxis.Y, M23 = yAxis.Z,
                M31 = zAxis.X, M32 = zAxis.Y, M33 = zAxis.Z,
                M41 = origin.X, M42 = origin.Y, M43 = origin.Z,
            };
        }

        public double[] ToArray()
        {
            return new[] { M11, M12, M13, M14, M21, M22, M23, M24, M31, M32, M33, M34, M41, M42, M43, M44 };
        }

        private void FromArray(double[] a)
        {
            M11 = a[0]; M12 = a[1]; M13 = a[2]; M14 = a[3];
            M21 = a[4]; M22 = a[5]; M23 = a[6]; M24 = a[7];
            M31 = a[8]; M32 = a[9]; M33 = a[10]; M34 = a[11];
            M41 = a[12]; M42 = a[13]; M43 = a[14]; M44 = a[15];
        }

        public static Matrix operator *(Matrix a, Matrix b)
        {
            var x = a.ToArray();
            var y = b.ToArray();
            var r = new double[16];
            for (int i = 0; i < 4; i++)
                for (int j = 0; j < 4; j++)
                {
                    double s = 0.0;
                    for (int k = 0; k < 4; k++) s += x[i * 4 + k] * y[k * 4 + j];
                    r[i * 4 + j] = s;
                }
            var m = new Matrix();
            m.FromArray(r);
            return m;
        }

        public double Determinant()
        {
            var a = ToArray();
            return Det4(a);
        }

        private static double Det4(double[] a)
        {
            double d = 0.0;
            for (int c = 0; c < 4; c++) d += (c % 2 == 0 ? 1 : -1) * a[c] * Minor(a, 0, c);
            return d;
        }

        private static double Minor(double[] a, int row, int col)
        {
            var m = new double[9];
            int n = 0;
            for (int i = 0; i < 4; i++)
            {
                if (i == row) continue;
                for (int j = 0; j < 4; j++)
                {
                    if (j == col) continue;
                    m[n++] = a[i * 4 + j];
                }
            }
            return m[0] * (m[4] * m[8] - m[5] * m[7]) - m[1] * (m[3] * m[8] - m[5] * m[6]) + m[2] * (m[3] * m[7] - m[4] * m[6]);
        }

        /// <summary>Inverse by the adjugate; a singular matrix throws.</summary>
        public static Matrix Invert(Matrix m)
        {
            var a = m.ToArray();
            double det = Det4(a);
            if (det == 0.0 || double.IsNaN(det)) throw new InvalidOperationException("The matrix is singular.");
            var r = new double[16];
            for (int i = 0; i < 4; i++)
                for (int j = 0; j < 4; j++)
                    r[j * 4 + i] = ((i + j) % 2 == 0 ? 1 : -1) * Minor(a, i, j) / det;
            var result = new Matrix();
            result.FromArray(r);
            return result;
        }

        public override string ToString() => string.Join(" ", ToArray());
    }
}
