using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.translation;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.api.windowexternal;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.canvas
{
    /// <summary>
    /// Canvas validity with Fetching as a middle state, plus callbacks for when an async session
    /// destruction finishes or is canceled.
    /// </summary>
    public enum CanvasState
    {
        Valid,
		Fetching,
        Invalid
    }

	public interface ICanvasCallback
	{
		void OnAsyncSessionDestroyed ();
		void OnAsyncSessionDestructionCanceled ();
	}
}
