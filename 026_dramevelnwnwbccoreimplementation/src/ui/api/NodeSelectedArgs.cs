/*
 * Carries a selected node and an optional lower node; LowestNode falls back to the selected node
 * when none was given.
 */
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.core.implementation.ui.api
{
    public class NodeSelectedArgs
    {
        private readonly Node _node;
        private readonly Node _lowestNode;

        public NodeSelectedArgs(Node node)
        {
            _node = node;
        }

        public NodeSelectedArgs(Node node, Node lowestNode)
        {
            _node = node;
            _lowestNode = lowestNode;
        }

        public Node Node
        {
            get { return _node; }
        }

        public Node LowestNode
        {
            get { return _lowestNode ?? _node; }
        }
    }
}
