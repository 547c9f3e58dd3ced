using System;
using System.Collections.Generic;
using System.Linq;
using BridgeSectionMenu.Layers;
using BridgeSectionMenuVer;
using Topomatic.ApplicationPlatform;
using Topomatic.Cad.Foundation;
using Topomatic.Dtm;
using Topomatic.Sfc;
using Xunit;

namespace BridgeSectionMenu.Tests
{
    /// <summary>
    /// The cut of a placed model by the section line and the section of a surface.
    /// </summary>
    public class SectionCutTests
    {
        private static Polyline3D Polyline(params double[] xy)
        {
            var polyline = new Polyline3D();
            for (int i = 0; i + 1 < xy.Length; i += 2)
                polyline.Add(new BugleVector3D(new Vector2D(xy[i], xy[i + 1]), 0.0f));
            return polyline;
        }

        /// <summary>
        /// The box stands at x = 30 on a line whose first leg (5 long) lies before it; turned a
        /// quarter, its 4 by 2 plan shows 2 wide instead of 4.
        /// </summary>
        [Theory]
        [InlineData(0.0, 4.0)]
        [InlineData(Math.PI / 2, 2.0)]
        public void ModelIsCutWhereItsEntityPlacesIt(double rotation, double width)
        {
            var model = TestHost.Box(new Vector3D(30, 7, 50), 2, 1, 3, rotation);
            var contours = SectionGeometryHelper.CreateSection(model, Polyline(-5, 7, 0, 7, 60, 7), out _);
            var e = TestHost.Extents(Assert.Single(contours));
            Assert.Equal(35 - width / 2, e[0], 3);
            Assert.Equal(50, e[1], 3);
            Assert.Equal(35 + width / 2, e[2], 3);
            Assert.Equal(53, e[3], 3);
        }

        /// <summary>
        /// Without a B-rep the model is cut from its triangles: the pieces over each cutter are
        /// joined and measured by their station on the line; the pivot is the first piece's start.
        /// </summary>
        [Fact]
        public void MeshModelIsCutFromItsTriangles()
        {
            var model = TestHost.MeshBox(new Vector3D(130, 57, 20), 2, 1, 3);
            var contours = SectionGeometryHelper.CreateSection(model, Polyline(95, 57, 100, 57, 160, 57), out var pivot);
            var contour = Assert.Single(contours);
            var e = TestHost.Extents(contour);
            Assert.Equal(new double[] { 33, 20, 37, 23 }, e.Select(v => Math.Round(v, 3)));
            // The pieces cover the 4 by 3 outline once: none missing, none twice.
            double length = 0;
            for (int i = 0; i + 1 < contour.Count; i += 2)
                length += Math.Sqrt(Math.Pow(contour[i + 1].X - contour[i].X, 2) + Math.Pow(contour[i + 1].Y - contour[i].Y, 2));
            Assert.Equal(14, length, 3);
            Assert.Equal(contour[0].X, pivot.X, 3);
            Assert.Equal(contour[0].Y, pivot.Y, 3);
        }

        /// <summary>
        /// A solid given in drawing coordinates with its origin at the insertion point (as the
        /// pier builder places its bodies) is cut where it stands, not shifted by its position.
        /// </summary>
        [Fact]
        public void SolidWithAnOriginIsCutWhereItStands()
        {
            var corner = new Vector3D(30, 6, 50);
            var shell = new Topomatic.Cad.Foundation.Brep.Shell();
            var c = new[] { 0, 1, 2, 3, 4, 5, 6, 7 }.Select(i => corner + new Vector3D((i + 1) % 4 / 2 * 4, i % 4 / 2 * 2, i / 4 * 3)).ToList();
            foreach (var f in new[] { new[] { 3, 2, 1, 0 }, new[] { 4, 5, 6, 7 }, new[] { 0, 1, 5, 4 }, new[] { 1, 2, 6, 5 }, new[] { 2, 3, 7, 6 }, new[] { 3, 0, 4, 7 } })
                Topomatic.Cad.Foundation.Brep.Tools.AddFace(shell, f.Select(i => c[i]).ToList());
            var element = new Topomatic.Visualization.StaticSolidElement("rigel", "SmdxElement", new Topomatic.Visualization.ImProperties(), shell, new Topomatic.Visualization.ImDocuments()) { Origin = corner };
            var model = new Topomatic.Visualization.Runtime.DwgModel3DElement { Element = element, Position = corner };
            var e = TestHost.Extents(Assert.Single(SectionGeometryHelper.CreateSection(model, Polyline(-5, 7, 0, 7, 60, 7), out _)));
            Assert.Equal(new double[] { 35, 50, 39, 53 }, e.Select(v => Math.Round(v, 3)));
        }

        [Fact]
        public void LinePastTheModelGivesNoContourAndAOnePointLineNoSection()
        {
            var model = TestHost.Box(new Vector3D(30, 7, 50), 2, 1, 3);
            Assert.Empty(SectionGeometryHelper.CreateSection(model, Polyline(0, 20, 60, 20), out _));
            Assert.Null(SectionGeometryHelper.CreateSection(model, Polyline(0, 7), out _));
        }

        /// <summary>
        /// A plane rising 0.1 per unit of x from z = 100 at x = 0; the line enters it 10 units
        /// after its start, so the profile is shifted to begin at 0 and the pivot keeps the entry.
        /// </summary>
        [Fact]
        public void SurfaceProfileStartsAtZeroWhereTheLineEntersTheSurface()
        {
            var surface = Surface.FromPoints(new[] { new Vector3D(0, -10, 100), new Vector3D(50, -10, 105), new Vector3D(50, 10, 105), new Vector3D(0, 10, 100) });
            var contours = SurfaceSectionHelper.CreateSection(surface, new List<Vector2D> { new Vector2D(-10, 0), new Vector2D(30, 0) }, out var pivot);
            var profile = Assert.Single(contours);
            Assert.Equal(0, profile.First().X, 4);
            Assert.Equal(100, profile.First().Y, 4);
            Assert.Equal(30, profile.Last().X, 4);
            Assert.Equal(103, profile.Last().Y, 4);
            Assert.Equal(10, pivot.X, 6);
            Assert.Equal(100, pivot.Y, 6);
        }

        [Fact]
        public void SurfaceIsFoundByTheFileNameOfItsTerrainModel()
        {
            var project = TestHost.NewProject();
            var ground = TestHost.Flat(95);
            project.Root.Add(new ProjectModel(project, "Ground.dtm", "dtm", new TerrainModel(ground)));
            project.Root.Add(new ProjectModel(project, "Notes.dtm", "dtm", "not a terrain"));
            Assert.Same(ground, SurfaceSectionHelper.FindSurfaceByFileName("ground.DTM"));
            Assert.Null(SurfaceSectionHelper.FindSurfaceByFileName("Notes.dtm"));
            Assert.Null(SurfaceSectionHelper.FindSurfaceByFileName("Road.dtm"));
            Assert.Null(SurfaceSectionHelper.FindSurfaceByFileName(" "));
        }

        [Fact]
        public void SurfaceProfileWithoutSurfaceOrWithAOnePointLineIsEmpty()
        {
            var surface = TestHost.Flat(100);
            Assert.Empty(SurfaceSectionHelper.CreateSection(null, new List<Vector2D> { new Vector2D(0, 0), new Vector2D(10, 0) }, out var pivot));
            Assert.Equal(Vector2D.Empty, pivot);
            Assert.Empty(SurfaceSectionHelper.CreateSection(surface, new List<Vector2D> { new Vector2D(0, 0) }, out _));
        }
    }
}
