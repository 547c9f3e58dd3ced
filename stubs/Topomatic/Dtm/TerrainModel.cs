// Stand-in of the CAD host's API: the terrain (DTM) project model holding a surface.
namespace Topomatic.Dtm
{
    public class TerrainModel
    {
        public TerrainModel() : this(new Topomatic.Sfc.Surface()) { }

        public TerrainModel(Topomatic.Sfc.Surface surface) { Surface = surface; }

        public string Name { get; set; }
        public Topomatic.Sfc.Surface Surface { get; set; }
    }
}
