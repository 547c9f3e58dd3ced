// Stand-in of the CAD host's API: 3D render context of a view (projection, matrix stack, simple wireframe output through IGraphics).
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Topomatic.Cad.Foundation
{
    /// <summary>
    /// Render context: View maps world coordinates to screen pixels (x right, y down, z depth);
    /// the matrix stack is applied before it. Drawing goes to Graphics as lines.
    /// </summary>
    public class DeviceContext
    {
        private readonly Stack<Matrix> _stack = new Stack<Matrix>();

        public DeviceContext() : this(0f, 0f, Matrix.Identity, new GdiGraphics(null)) { }

        public DeviceContext(float viewPortWidth, float viewPortHeight, Matrix view, IGraphics graphics)
        {
            ViewPortWidth = viewPortWidth;
            ViewPortHeight = viewPortHeight;
            View = view ?? Matrix.Identity;
            Graphics = graphics;
            World = Matrix.Identity;
            Reset();
        }

        public Matrix View { get; set; }
        /// <summary>The current model matrix (product of the pushed and multiplied matrices).</summary>
        public Matrix World { get; private set; }
        public IGraphics Graphics { get; set; }
        public float ViewPortWidth { get; set; }
        public float ViewPortHeight { get; set; }
        /// <summary>Offset added to every vertex drawn.</summary>
        public Vector3D Pivot { get; set; }
        public bool DepthTest { get; set; }
        public bool DepthMask { get; set; }
        public Color Color { get; set; }
        public bool WireFrame { get; set; }
        public BrushStyle BrushStyle { get; set; }
        public float Thickness { get; set; }
        /// <summary>Set by the view when the current frame is abandoned.</summary>
        public bool Terminated { get; set; }

        /// <summary>Restores the default state (colour, thickness, depth flags, pivot); the matrix stack stays.</summary>
        public void Reset()
        {
            Color = Color.White;
            Thickness = 1f;
            DepthTest = true;
            DepthMask = true;
            WireFrame = false;
            BrushStyle = BrushStyle.Solid;
            Pivot = Vector3D.Empty;
        }

        public void PushMatrix() => _stack.Push(World);

        public void PopMatrix()
        {
            if (_stack.Count > 0) World = _stack.Pop();
        }

        /// <summary>The given matrix is applied before the current one.</summary>
        public void MultMatrix(Matrix m) => World = m * World;

        /// <summary>World point to screen point (z = depth).</summary>
        public Vector3D gProject(Vector3D point) => Vector3D.Transform(Vector3D.Transform(point, World), View);

        /// <summary>True when the point projects into the viewport.</summary>
        public bool gContains(Vector3D point)
        {
            var p = gProject(point);
            return p.X >= 0 && p.Y >= 0 && p.X <= ViewPortWidth && p.Y <= ViewPortHeight;
        }

        /// <summary>
        /// Draws indexed lines or triangles (as their edges): vertices[vertexOffset + index] + Pivot, indices read from indexOffset,
        /// primitiveCount lines (2 indices each) or triangles (3 indices each).
        /// </summary>
        public void DrawUserIndexedPrimitives(Topomatic.Cad.View.PrimitiveType type, Vector3F[] vertices, int vertexOffset, int vertexCount,
            int[] indices, int indexOffset, int primitiveCount)
        {
            if (vertices == null || indices == null) return;
            int per = type == Topomatic.Cad.View.PrimitiveType.LineList ? 2 : 3;
            Vector3D V(int k)
            {
                int i = indices[indexOffset + k];
                if (i < 0 || i >= vertexCount || vertexOffset + i >= vertices.Length) throw new ArgumentOutOfRangeException(nameof(indices));
                return vertices[vertexOffset + i].Vector;
            }
            for (int p = 0; p < primitiveCount && !Terminated; p++)
            {
                int k = p * per;
                if (indexOffset + k + per > indices.Length) break;
                if (per == 2)
                {
                    DrawProjectedLine(V(k), V(k + 1));
                }
                else
                {
                    var a = V(k); var b = V(k + 1); var c = V(k + 2);
                    DrawProjectedLine(a, b);
                    DrawProjectedLine(b, c);
                    DrawProjectedLine(c, a);
                }
            }
        }

        internal void DrawProjectedLine(Vector3D a, Vector3D b)
        {
            if (Graphics == null || Terminated) return;
            var p = gProject(a + Pivot);
            var q = gProject(b + Pivot);
            var c = Graphics.Color;
            var t = Graphics.Thickness;
            Graphics.Color = Color;
            Graphics.Thickness = Thickness;
            Graphics.DrawLine((float)p.X, (float)p.Y, (float)q.X, (float)q.Y);
            Graphics.Color = c;
            Graphics.Thickness = t;
        }
    }
}
