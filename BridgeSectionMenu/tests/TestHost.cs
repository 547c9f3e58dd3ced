using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using BridgeSectionMenu;
using Topomatic.ApplicationPlatform;
using Topomatic.ApplicationPlatform.Plugins;
using Topomatic.Cad.Foundation;
using Topomatic.Cad.Foundation.Brep;
using Topomatic.Cad.View;
using Topomatic.Dwg.Entities;
using Topomatic.Sfc;
using Topomatic.Visualization;
using Topomatic.Visualization.Runtime;
using Xunit;

// The pier windows are WinForms windows of one host; the tests use them one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace BridgeSectionMenu.Tests
{
    /// <summary>
    /// Plays the host's start for the tests: the host stand-in is started once, the plug-in's
    /// module types are created and initialized as the host does, and each test gets a fresh
    /// active project.
    /// </summary>
    internal static class TestHost
    {
        private static readonly object Gate = new object();

        public static Project NewProject()
        {
            lock (Gate)
            {
                if (ApplicationHost.Current == null)
                {
                    var host = ApplicationHost.Start(null);
                    foreach (var type in new ModulePluginHost().GetPluginTypes())
                        ((PluginInitializator)Activator.CreateInstance(type)).Initialize(new PluginFactory(host));
                }
            }
            var project = new Project("test", "test.json");
            ApplicationHost.Current.ActiveProject = project;
            return project;
        }

        public static DwgLine Line(double x1, double y1, double x2, double y2)
        {
            return new DwgLine { StartPoint = new Vector3D(x1, y1, 0), EndPoint = new Vector3D(x2, y2, 0) };
        }

        /// <summary>Corner indices of the six faces of a box: bottom four corners, then top four.</summary>
        private static readonly int[][] BoxFaces = { new[] { 3, 2, 1, 0 }, new[] { 4, 5, 6, 7 }, new[] { 0, 1, 5, 4 }, new[] { 1, 2, 6, 5 }, new[] { 2, 3, 7, 6 }, new[] { 3, 0, 4, 7 } };

        /// <summary>
        /// A box model: its solid spans ±dx, ±dy about the element origin and 0..dz upwards, and
        /// the entity places it at the position, turned by the rotation (radians).
        /// </summary>
        public static DwgModel3DElement Box(Vector3D position, double dx, double dy, double dz, double rotation = 0)
        {
            var shell = new Shell();
            var c = new[]
            {
                new Vector3D(-dx, -dy, 0), new Vector3D(dx, -dy, 0), new Vector3D(dx, dy, 0), new Vector3D(-dx, dy, 0),
                new Vector3D(-dx, -dy, dz), new Vector3D(dx, -dy, dz), new Vector3D(dx, dy, dz), new Vector3D(-dx, dy, dz),
            };
            foreach (var f in BoxFaces)
                Tools.AddFace(shell, f.Select(i => c[i]).ToList());
            var element = new StaticSolidElement("box", "SmdxElement", new ImProperties(), shell, new ImDocuments());
            return new DwgModel3DElement { Element = element, Position = position, Rotation = rotation };
        }

        /// <summary>The same box given as a triangle mesh, without a B-rep.</summary>
        public static DwgModel3DElement MeshBox(Vector3D position, double dx, double dy, double dz)
        {
            var mesh = new Topomatic.Visualization.Geometry.MeshGeometry3D();
            foreach (var z in new[] { 0.0, dz })
                foreach (var p in new[] { new[] { -dx, -dy }, new[] { dx, -dy }, new[] { dx, dy }, new[] { -dx, dy } })
                    mesh.Positions.Add(new Vector3F((float)p[0], (float)p[1], (float)z));
            foreach (var q in BoxFaces)
            {
                mesh.TriangleIndices.Add(new Topomatic.Visualization.Geometry.Face(q[0], q[1], q[2]));
                mesh.TriangleIndices.Add(new Topomatic.Visualization.Geometry.Face(q[0], q[2], q[3]));
            }
            var model = new Topomatic.Visualization.Geometry.GeometryModel3D();
            model.Meshes.Add("box", mesh);
            var element = new Static3DElement("box", "SmdxElement", new ImProperties(), model, new ImDocuments());
            return new DwgModel3DElement { Element = element, Position = position };
        }

        /// <summary>A flat surface at the given elevation over x -50..250, y -50..50.</summary>
        public static Surface Flat(double z)
        {
            return Surface.FromPoints(new[]
            {
                new Vector3D(-50, -50, z), new Vector3D(250, -50, z), new Vector3D(250, 50, z), new Vector3D(-50, 50, z), new Vector3D(100, 0, z),
            });
        }

        /// <summary>Paints the view as the screen would and returns the picture.</summary>
        public static Bitmap Paint(CadView view)
        {
            var bitmap = new Bitmap(Math.Max(1, view.Width), Math.Max(1, view.Height));
            view.DrawToBitmap(bitmap, new Rectangle(0, 0, bitmap.Width, bitmap.Height));
            return bitmap;
        }

        public static bool Shows(Bitmap bitmap, Func<Color, bool> match)
        {
            for (int y = 0; y < bitmap.Height; y++)
                for (int x = 0; x < bitmap.Width; x++)
                    if (match(bitmap.GetPixel(x, y))) return true;
            return false;
        }

        public static bool Reddish(Color c) => c.R > c.G + 80 && c.R > c.B + 80;
        public static bool Greenish(Color c) => c.G > c.R + 40 && c.G > c.B + 40;
        public static bool Yellowish(Color c) => c.R > 150 && c.G > 150 && c.B < 100;
        public static bool Violet(Color c) => c.B > c.G + 80 && c.R > c.G + 40;

        /// <summary>Extents of a set of section points: (min X, min Y, max X, max Y).</summary>
        public static double[] Extents(IEnumerable<Vector2F> points)
        {
            var list = points.ToList();
            return new double[] { list.Min(p => p.X), list.Min(p => p.Y), list.Max(p => p.X), list.Max(p => p.Y) };
        }
    }
}
