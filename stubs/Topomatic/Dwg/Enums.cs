// Stand-in of the CAD host's API: the drawing's enumerations (line weights, dimension, hatch, loop and leader options).
namespace Topomatic.Dwg
{
    /// <summary>Line weight in hundredths of a millimetre (the DXF set); negative values are ByLayer, ByBlock and Default.</summary>
    public enum Lineweight
    {
        WEIGHT_BY_LAYER = -1,
        WEIGHT_BY_BLOCK = -2,
        WEIGHT_DEFAULT = -3,
        Weight000 = 0,
        Weight005 = 5,
        Weight009 = 9,
        Weight013 = 13,
        Weight015 = 15,
        Weight018 = 18,
        Weight020 = 20,
        Weight025 = 25,
        Weight030 = 30,
        Weight035 = 35,
        Weight040 = 40,
        Weight050 = 50,
        Weight053 = 53,
        Weight060 = 60,
        Weight070 = 70,
        Weight080 = 80,
        Weight090 = 90,
        Weight100 = 100,
        Weight106 = 106,
        Weight120 = 120,
        Weight140 = 140,
        Weight158 = 158,
        Weight200 = 200,
        Weight211 = 211
    }

    public enum AcDimArrowheadType
    {
        Closed = 0,
        Tick = 1,
        ArchTick = 2
    }

    public enum AcDimFit
    {
        BestFit = 0
    }

    public enum AcDimHorizontalJustification
    {
        Centered = 0,
        AtCenter = 1
    }

    public enum AcDimPrecision
    {
        Precision0 = 0
    }

    public enum AcDimVerticalJustification
    {
        Above = 0
    }

    public enum AcHatchStyle
    {
        Normal = 0
    }

    public enum AcPatternType
    {
        Predefined = 1
    }

    /// <summary>Boundary loop flags (combined with Or), as DXF group 92.</summary>
    [System.Flags]
    public enum AcLoopType
    {
        Outer = 1,
        Polyline = 2
    }

    /// <summary>Where a leader's text sits relative to its shelf.</summary>
    public enum VerticalAlignment
    {
        TopText = 0,
        BottomText = 1
    }
}
