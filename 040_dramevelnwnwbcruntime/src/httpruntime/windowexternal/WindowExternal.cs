using dramevel.nw.nwbc.model.api.windowexternal;
using dramevel.nw.nwbc.model.api.windowexternal.implementation;
using dramevel.nw.nwbc.runtime.implementation;

namespace dramevel.nw.nwbc.httpruntime.windowexternal
{
    /// <summary>The navigation API (lsapi) of a page of an HTTP session.</summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class LShapeApi : ILShapeApi
    {
        public object tmpval { get; set; }
    }
}

namespace dramevel.nw.nwbc.httpruntime.windowexternal.implementation
{
    /// <summary>
    /// window.external of a page of an HTTP session: the browsers' window.external (script ready, window.open ...)
    /// with the shell's EPCM and navigation API on it.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class WindowExternal : WindowExternalAbstract, IWindowExternal
    {
        private readonly IEpcmApi _epcm;
        private readonly ILShapeApi _lsapi;

        public WindowExternal(IEpcmApi epcm, ILShapeApi lsapi)
        {
            _epcm = epcm;
            _lsapi = lsapi;
        }

        /// <summary>The page's EPCM; null once the API was switched off (<see cref="WindowExternalAbstract.MakeUnusable"/>).</summary>
        public IEpcmApi epcm => IsEnabled() ? _epcm : null;

        public ILShapeApi lsapi => IsEnabled() ? _lsapi : null;

        /// <summary>The EPCM object as the page's private API sees it.</summary>
        public virtual object getPrivateEpcm() => epcm;

        /// <summary>The page tells whether it holds unsaved changes.</summary>
        public void setDirty(bool dirty)
        {
            if (Session != null)
            {
                Session.Dirty = dirty;
            }
        }
    }

    /// <summary>The navigation API of a side panel page.</summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class SidepanelLShapeApi : windowexternal.LShapeApi
    {
    }

    /// <summary>
    /// The EPCM of a side panel page: the events it raises go to its own subscribers and on to the main canvas's
    /// EPCM; the shell raises events in the side panel alone with <see cref="RaiseEventInSidepanel"/>.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class SidepanelEpcmApi : EpcmApi
    {
        private EpcmApi _mainEpcm;

        public SidepanelEpcmApi(Features features, ScriptExecutor scriptExecutor) : base(features, scriptExecutor)
        {
        }

        /// <summary>The EPCM of the main canvas the side panel belongs to (null: none).</summary>
        public void SetMainEpcm(EpcmApi mainEpcm)
        {
            _mainEpcm = mainEpcm;
        }

        public override bool raiseEvent(string nameSpace, string eventName, object dataObject, object sourceId, object defaultProcessed, ref object returnResult)
        {
            bool delivered = base.raiseEvent(nameSpace, eventName, dataObject, sourceId, defaultProcessed, ref returnResult);
            EpcmApi main = _mainEpcm;
            return (main != null && main.raiseEvent(nameSpace, eventName, dataObject, sourceId, defaultProcessed, ref returnResult)) || delivered;
        }

        public bool RaiseEventInSidepanel(string nameSpace, string eventName, object dataObject, ref object returnResult)
        {
            return DeliverToSubscribers(nameSpace, eventName, dataObject, null, ref returnResult);
        }
    }
}
