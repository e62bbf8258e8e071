// Stand-in for the IE web browser object library (SHDocVw): the browser object interface, the IE application object
// and the command enums, with the members their callers use. No browser runs behind them here.
using System.Runtime.InteropServices;

namespace SHDocVw
{
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IWebBrowser2
    {
        string LocationURL { get; }
        bool Busy { get; }
        tagREADYSTATE ReadyState { get; }
        object Document { get; }
        void Navigate2(ref object URL, ref object Flags, ref object TargetFrameName, ref object PostData, ref object Headers);
        void Stop();
        void ExecWB(OLECMDID cmdID, OLECMDEXECOPT cmdexecopt, ref object pvaIn, ref object pvaOut);
        OLECMDF QueryStatusWB(OLECMDID cmdID);
    }

    /// <summary>The IE application object (a browser window of its own).</summary>
    public interface InternetExplorer : IWebBrowser2
    {
    }

    public enum OLECMDID
    {
        OLECMDID_OPTICAL_ZOOM = 63,
        OLECMDID_ZOOM = 19
    }

    public enum OLECMDEXECOPT
    {
        OLECMDEXECOPT_DODEFAULT = 0,
        OLECMDEXECOPT_PROMPTUSER = 1,
        OLECMDEXECOPT_DONTPROMPTUSER = 2
    }

    [System.Flags]
    public enum OLECMDF
    {
        OLECMDF_SUPPORTED = 1,
        OLECMDF_ENABLED = 2
    }

    /// <summary>The encryption the page's connection has, as the lock icon shows it.</summary>
    public enum SecureLockIconConstants
    {
        secureLockIconUnsecure = 0,
        secureLockIconMixed = 1,
        secureLockIconSecureUnknownBits = 2,
        secureLockIconSecure40Bit = 3,
        secureLockIconSecure56Bit = 4,
        secureLockIconSecureFortezza = 5,
        secureLockIconSecure128Bit = 6
    }

    public enum tagREADYSTATE
    {
        READYSTATE_UNINITIALIZED = 0,
        READYSTATE_LOADING = 1,
        READYSTATE_LOADED = 2,
        READYSTATE_INTERACTIVE = 3,
        READYSTATE_COMPLETE = 4
    }
}
