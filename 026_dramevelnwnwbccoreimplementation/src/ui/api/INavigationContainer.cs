/*
 * Declares the navigation container contract, plus an internal interface for suspending and
 * allowing navigation.
 */
using System.Windows;

using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.core.implementation.ui.api
{
    public interface INavigationContainer
    {
        event NodeSelectedHandler NodeSelectedByUser;

        /// <summary>
        /// Returns a NodeSelectedArgs; because the nodes are a params array, callers may pass any
        /// number of nodes, including none.
        /// </summary>
        NodeSelectedArgs HighlightNodes(bool noChildrenSelect, params Node[] nodesFromParent);

        void Clear();
    }

    internal interface ISuspendableNavigation
    {
        void SuspendNavigation();

        void AllowNavigation();
    }

}
