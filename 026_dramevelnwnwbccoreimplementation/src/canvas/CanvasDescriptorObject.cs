using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.api.windowexternal;

namespace dramevel.nw.nwbc.core.implementation.canvas
{
    /// <summary>The canvas a container shows, with its session info and app type.</summary>
    public class CanvasDescriptorObject
    {
        internal CanvasDescriptorObject(Canvas canvas, ISessionInfo sessionInfo, CanvasAppType currentType)
        {
            Canvas = canvas;
            SessionInfo = sessionInfo;
            CurrentType = currentType;
        }

        public Canvas Canvas { get; }

        public ISessionInfo SessionInfo { get; }

        public CanvasAppType CurrentType { get; }
    }

    public abstract partial class CanvasContainerBase
    {
        protected const string JouleEvtNamespace = "dramevel.lsapi.joule";

        /// <summary>The container's current canvas, session info and app type.</summary>
        protected CanvasDescriptorObject CurrentCanvasDescriptor => new CanvasDescriptorObject(_canvas, _sessionInfo, _currentType);

        /// <summary>Takes down the session of the described canvas (the container's current one).</summary>
        public virtual void DisposeSessionContext(bool suspend, CanvasDescriptorObject cbo)
        {
            DisposeSessionContext(suspend);
        }
    }
}
