// Stand-in of the CAD host's API: textures, shading and view enumerations of the 3D visual model.
namespace Topomatic.Visualization
{
    public enum ShadeType
    {
        Flat = 0,
        Phong = 1
    }

    public enum TileType
    {
        Repeat = 0
    }

    public enum FilterType
    {
        Color = 0
    }

    /// <summary>The direction an element is projected in: Top looks down Z (plan), Front looks along +Y (X across, Z up).</summary>
    public enum Model3DView
    {
        Top = 0,
        Front = 1
    }

    /// <summary>A bitmap texture (encoded image bytes) with its tiling and scale.</summary>
    public class BitmapTexture
    {
        public string Name { get; set; }

        public byte[] Bitmap { get; set; }

        public float UScale { get; set; } = 1f;

        public float VScale { get; set; } = 1f;

        public bool IgnoreAlpha { get; set; }

        public TileType Tiling { get; set; }

        public FilterType Filter { get; set; }
    }
}
