// Stand-in of the CAD host's API: an ordered array of Stg nodes inside a node (host storage format).
using System.Collections.Generic;

namespace Topomatic.Stg
{
    public class StgArray
    {
        private readonly List<StgNode> _nodes = new List<StgNode>();

        internal StgArray(StgType type)
        {
            Type = type;
        }

        internal StgType Type { get; }

        public int Count
        {
            get { return _nodes.Count; }
        }

        public StgNode AddNode()
        {
            var node = new StgNode();
            _nodes.Add(node);
            return node;
        }

        public StgNode GetNode(int index)
        {
            return _nodes[index];
        }
    }
}
