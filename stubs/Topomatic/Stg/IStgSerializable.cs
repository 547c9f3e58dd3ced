// Stand-in of the CAD host's API: an object that writes itself to and reads itself from an Stg node.
namespace Topomatic.Stg
{
    public interface IStgSerializable
    {
        void SaveToStg(StgNode node);

        void LoadFromStg(StgNode node);
    }
}
