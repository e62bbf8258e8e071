using dramevel.nw.nwbc.core.implementation.Joule;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing
{
    public partial class TabModel
    {
        /// <summary>The assistant (Joule) of this tab; set when its Joule window is created.</summary>
        internal JouleModel JouleModel { get; set; }

        /// <summary>The app type of the canvas the tab shows (CanvasNone without one).</summary>
        internal CanvasAppType CurrentCanvasAppType => this.FetchCanvasContainer()?.CanvasAppType ?? CanvasAppType.CanvasNone;
    }
}
