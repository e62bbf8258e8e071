using dramevel.nw.nwbc.model.api.windowexternal;

namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
    /// <summary>
    /// Exposes the session info of the main canvas to code holding the host.
    /// </summary>
    public interface IPanelCanvasContainerHost
    {
        ISessionInfo MainCanvasSessionInfo { get; }
    }
}
