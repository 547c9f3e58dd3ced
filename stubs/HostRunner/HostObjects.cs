// Stand-in of the CAD host's model construction: builds the host's road (alignment), terrain and bridges-model objects from the project file.
using System.Collections.Generic;
using System.Linq;
using Topomatic.Alg;
using Topomatic.Alg.Road.Core;
using Topomatic.Arrangements;
using Topomatic.Cad.Foundation;
using Topomatic.Dtm;
using Topomatic.Dwg;
using Topomatic.Sfc;

namespace HostRunner
{
    internal static class HostObjects
    {
        /// <summary>
        /// The host alignment: plan polyline (vertices with optional bulge), the red profile as its
        /// transition and, when the file gives a cross-section template, its corridor.
        /// </summary>
        public static Alignment CreateAlignment(AlignmentData data)
        {
            var vertices = data.Plan.Select(p => new BugleVector2D(new Vector2D(p[0], p[1]), p.Length > 2 ? p[2] : 0.0));
            var alignment = new Alignment(new CompoundLine(vertices, 0.0)) { Name = data.Name };
            if (data.Profile.Count > 0)
                alignment.Transitions.Add(new Transition(new ProjectProfile(data.Profile.Select(p => new KeyValuePair<double, double>(p[0], p[1])))));
            if (data.Template.Count > 0)
                alignment.Corridor = new Corridor(alignment, data.Template.Select(n => new TemplateNode(n[0], n[1], n.Length > 2 ? (int)n[2] : 0)));
            return alignment;
        }

        /// <summary>The road model (.roadx): the alignment and its project surface.</summary>
        public static RoadModel CreateRoad(AlignmentData data, Surface projectSurface)
        {
            return new RoadModel(CreateAlignment(data), projectSurface) { Name = data.Name };
        }

        /// <summary>The host surface triangulated from the points, with its own situation drawing.</summary>
        public static Surface CreateSurface(SurfaceData data)
        {
            var surface = Surface.FromPoints(data.Points.Select(p => new Vector3D(p[0], p[1], p[2])));
            surface.Name = data.Name;
            surface.Situation = new Drawing();
            return surface;
        }

        /// <summary>The terrain model (.dtm) holding the surface.</summary>
        public static TerrainModel CreateTerrain(Surface surface)
        {
            return new TerrainModel(surface) { Name = surface.Name };
        }

        /// <summary>
        /// The bridges model: an arrangement whose working drawing receives the bridge entities and
        /// whose finder reaches the project's models by paths relative to the folder.
        /// </summary>
        public static Arrangement CreateArrangement(string folder)
        {
            var drawing = new DwgModelSpace();
            var arrangement = new Arrangement(drawing, new ModelFinder(folder));
            drawing.Arrangement = arrangement;
            return arrangement;
        }
    }
}
