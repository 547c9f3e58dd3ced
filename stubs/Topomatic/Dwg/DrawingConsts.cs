// Stand-in of the CAD host's API: resolution of an entity's effective colour, linetype and default line weight.
using System;
using System.Drawing;
using Topomatic.Cad.Foundation;
using Topomatic.Dwg.Entities;

namespace Topomatic.Dwg
{
    public static class DrawingConsts
    {
        /// <summary>The weight of Default line weights, hundredths of a millimetre (0.25 mm).</summary>
        public static int DefaultLineWeight
        {
            get { return (int)Lineweight.Weight025; }
        }

        /// <summary>
        /// The colour an entity is shown in: ByLayer takes the layer colour given, ByBlock the block colour given,
        /// any other colour its visual colour; the entity's transparency (255 = opaque) becomes the alpha.
        /// </summary>
        public static Color EntityColor(CadColor color, Transparency transparency, DwgLayer layer, Color blockColor, Color layerColor,
            bool darkBackground, bool resolveByLayer, bool resolveByBlock)
        {
            Color result;
            if (color == CadColor.ByLayer)
                result = layer == null ? CadColor.VisualColor(color, darkBackground, resolveByLayer, resolveByBlock) : layerColor;
            else if (color == CadColor.ByBlock)
                result = blockColor;
            else
                result = CadColor.VisualColor(color, darkBackground, resolveByLayer, resolveByBlock);
            int alpha = Math.Max(0, Math.Min(255, transparency.Value));
            return Color.FromArgb(Math.Min(alpha, (int)result.A), result);
        }

        /// <summary>The linetype an entity is drawn with: ByLayer (or none) takes the layer's, ByBlock the block's given.</summary>
        public static DwgLinetype EntityLinetype(DwgEntity entity, DwgLinetype blockLinetype)
        {
            if (entity == null) throw new ArgumentNullException(nameof(entity));
            var linetype = entity.Linetype;
            if (linetype == null || string.Equals(linetype.Name, "ByLayer", StringComparison.OrdinalIgnoreCase))
                return entity.Layer?.Linetype;
            if (string.Equals(linetype.Name, "ByBlock", StringComparison.OrdinalIgnoreCase))
                return blockLinetype ?? linetype;
            return linetype;
        }
    }
}
