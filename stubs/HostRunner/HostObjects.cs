// Stand-in of the CAD host's model construction: builds the host's alignment, terrain and bridges-model objects from the project file.
using System.Linq;
using Topomatic.Cad.Foundation;

namespace HostRunner
{
    internal static class HostObjects
    {
        public sealed class BridgesModel
        {
            public object Model { get; set; }
            public Topomatic.Dwg.Drawing Drawing { get; set; }
        }

        /// <summary>The host alignment: plan polyline and profile.</summary>
        public static object CreateAlignment(AlignmentData data)
        {
            return null;
        }

        /// <summary>The host surface triangulated from the points.</summary>
        public static object CreateTerrain(SurfaceData data)
        {
            var surface = Topomatic.Sfc.Surface.FromPoints(data.Points.Select(p => new Vector3D(p[0], p[1], p[2])));
            surface.Name = data.Name;
            return surface;
        }

        /// <summary>The bridges model: the arrangement whose drawing receives the bridge entities.</summary>
        public static BridgesModel CreateBridgesModel(BridgesData data, LoadedProject project)
        {
            var drawing = new Topomatic.Dwg.Drawing();
            return new BridgesModel { Model = drawing, Drawing = drawing };
        }
    }
}
