// Stand-in of the CAD host's API: the kind of item an Stg array holds (host storage format).
namespace Topomatic.Stg
{
    /// <summary>Kind of the items of an <see cref="StgArray"/>; only arrays of nodes are used.</summary>
    public enum StgType
    {
        Stg = 0
    }
}
