using dramevel.nw.nwbc.core.implementation.canvas.smartclient;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using win32 = dramevel.nw.nwbc.util.win32;

namespace dramevel.nw.nwbc.core.implementation.canvas
{
    /// <summary>
    /// Implements required Interfaces to host OLE controls inside .NET Controls
    /// </summary>
    public class ClientControlSite : IOleControlSite, IOleClientSite
    {
        /// <summary>
        /// WindowsFormsHost which will host the OLE control
        /// </summary>
        WindowsFormsHostExtended _winHost;

        /// <summary>
        /// Inner OLE Control Host
        /// </summary>
        AxHost _axHost;

        /// <summary>
        /// For the inner OLE Control host
        /// </summary>
        CONTROLINFO _controlInfo;

        /// <summary>
        /// Win32 virtual-key and message codes compared against MSG.message and MSG.wParam below;
        /// VK_TAB, VK_LEFT and VK_RIGHT are key codes, WM_KEYDOWN is a message code.
        /// </summary>
        const int VK_TAB = 0x09;
        const int WM_KEYDOWN = 0x100;
        const int KEY_PRESSED = 0x1000;
        const int VK_LEFT = 0x25;
        const int VK_RIGHT = 0x27;

        /// <summary>
        /// Clears ownership and referrer information. Used to decouple the ClientControlSite from the
        /// WebBrowser object which might be recreated otherwise
        /// </summary>
        public void Clear()
        {
            // After this every member that checks _axHost falls back to its "nothing hosted"
            // answer, such as E_NOTIMPL or false.
            _axHost = null;
            // TranslateAccelerator uses _winHost without a null check, so a Tab keydown after
            // Clear throws.
            _winHost = null;
        }

        /// <summary>
        /// External constructor. Creates a new Control Site for a given Windows Host
        /// </summary>
        /// <param name="winHost"></param>
        public ClientControlSite(WindowsFormsHostExtended winHost)
        {
            _winHost = winHost;
            // This constructor never assigns _axHost, so it is still null here and SetClientSite
            // is not reached from this path.
            if (_axHost != null)
            {
                IOleObject iOleObject = _axHost.GetOcx() as IOleObject;
                if (iOleObject != null)
                {
                    // This is to make sure that the AXHost doesn't already have a clientsite
                    IOleClientSite clientSite = null;
                    try
                    {
                        // GetClientSite may fail when no site exists; clientSite then stays null
                        // and the site is set below.
                        iOleObject.GetClientSite(ref clientSite);
                    }
                    catch (Exception e)
                    {
                        // This happens if there is no COM site, so ignore
                        DebugUtil.IgnoreException(e, "Failed to GetClientSite");
                    }

                    // Only if we don't have a client site it will be set
                    if (clientSite == null)
                    {
                        // Only set when no site exists, so an existing client site is never
                        // replaced.
                        iOleObject.SetClientSite(this);
                    }
                }
            }
        }

        #region -------------- IOleControlSite ----------------
        public int OnControlInfoChanged()
        {
            if (_axHost != null)
            {
                IOleControl iOleControl = _axHost.GetOcx() as IOleControl;
                if (iOleControl != null)
                {
                    // Fills _controlInfo, and its haccel handle is read next.
                    iOleControl.GetControlInfo(_controlInfo);

                    System.Array accelerators = (Marshal.PtrToStructure(_controlInfo.haccel, typeof(System.Array)) as Array);
                }
            }
            // Always reports success, even when no control is hosted.
            return 0;
        }


        public bool OnMnemonic(ref System.Windows.Interop.MSG pMsg)
        {
            if (_axHost != null)
            {
                // Held false, so the branch below never runs and this method always returns false.
                bool ProcessMnemonic = false;

                // Perhaps our form doesn't do anything with mnemonic processing, lets still
                // let the ax control call processmnemonics on itself
                //
                if (ProcessMnemonic)
                {
                    IOleControl iOleControl = _axHost.GetOcx() as IOleControl;
                    if (iOleControl != null)
                    {
                        iOleControl.OnMnemonic(ref pMsg);
                        return true;
                    }
                }
            }
            return false;
        }

        public int LockInPlaceActive(int fLock)
        {
            return NativeMethods.E_NOTIMPL;
        }

        public int GetExtendedControl(out object ppDisp)
        {
            // Hands back the Windows Forms control that contains the AxHost; with no host there is
            // no extended control to give.
            ppDisp = _axHost != null ? _axHost.ContainingControl : null;
            if (ppDisp == null)
            {
                return NativeMethods.E_NOTIMPL;
            }
            return NativeMethods.S_OK;
        }

        public int TransformCoords(win32.Native.POINT pPtlHimetric, win32.Native.POINT pPtfContainer, int dwFlags)
        {
           return NativeMethods.S_OK;
        }

        /// <summary>
        /// Called by the WebBrowser when keyboard events happen. These are either accelerators or normal key events.
        /// We give the NWBC Framework the chance to process accelerators. The host gets the chance to move focus to
        /// the previous or next outside control.
        /// </summary>
        /// <param name="pMsg"></param>
        /// <param name="grfModifiers"></param>
        /// <returns></returns>
        public int TranslateAccelerator(ref System.Windows.Interop.MSG pMsg, int grfModifiers)
        {
            // Only keydowns are turned into gestures; WM_SYSKEYDOWN and other messages skip
            // command lookup.
            if (pMsg.message == WM_KEYDOWN)
            {
                // For WM_KEYDOWN, wParam holds the virtual-key code.
                int virtualKey = (int)pMsg.wParam;

                //Build a key gesture for SYS_KEY messages, these are the ones that need WPF support the most
                bool isCntrlDown = win32.Native.IsKeyPressed(win32.Native.VirtualKeyStates.VK_LCONTROL) || win32.Native.IsKeyPressed(win32.Native.VirtualKeyStates.VK_RCONTROL);
                // Alt is never read, so a gesture only carries Control and Shift.
                bool isShiftDown = win32.Native.IsKeyPressed(win32.Native.VirtualKeyStates.VK_SHIFT);

                System.Windows.Input.ModifierKeys mods = System.Windows.Input.ModifierKeys.None;

                if (isCntrlDown)
                {
                    mods |= System.Windows.Input.ModifierKeys.Control;
                }

                if (isShiftDown)
                {
                    mods |= System.Windows.Input.ModifierKeys.Shift;
                }

                System.Windows.Input.KeyGesture k = null;
                try
                {
                    k = new System.Windows.Input.KeyGesture(System.Windows.Input.KeyInterop.KeyFromVirtualKey(virtualKey), mods);
                }
                catch (NotSupportedException)
                {
                    // A letter or digit without Control is typing, not a gesture; the key stays
                    // with the control.
                }

                // A matching client command takes the key; S_OK tells the control it was handled,
                // so Tab and the arrows below are never reached for it.
                if (k != null && NWBCCommands.FindAndExecuteCommand(k))
                {
                    return NativeMethods.S_OK;
                }

            }

            // This is the the TAB key... for the FF, and IE it is different.
            if (pMsg.message == WM_KEYDOWN)
            {
                int virtual_key = (int)pMsg.wParam;
                if (virtual_key == VK_TAB)
                {
                    // grfModifiers is a KEYMOD bit set: 1 is Shift, so Shift+Tab leaves toward the
                    // previous outside control. 2 is Control; Ctrl+Tab and plain Tab move forward.
                    if (grfModifiers == 1) //Tabbing backwards
                    {
                        Log.Debug("Smart Client: TabOut at the Beginning ");
                        _winHost.TabOut(false);
                    }
                    else if (grfModifiers == 0 || grfModifiers == 2) //Tabbing Forward
                    {
                        Log.Debug("SmartClient: TabOut at the End");
                        _winHost.TabOut(true);
                    }
                    // Tab is reported handled for every modifier combination, including ones that
                    // do not move focus.
                    return NativeMethods.S_OK;
                }
            }

            if (pMsg.message == WM_KEYDOWN)
            {
                int virtual_key = (int)pMsg.wParam;
                if (virtual_key == VK_LEFT)
                {

                    Log.Debug("Translate Accelerator: LeftShift - " + grfModifiers);
                    // S_FALSE leaves the arrow keys for the control to process itself; the branch
                    // only logs them.
                    return NativeMethods.S_FALSE;
                }

            }

            if (pMsg.message == WM_KEYDOWN)
            {
                int virtual_key = (int)pMsg.wParam;
                if (virtual_key == VK_RIGHT)
                {
                    Log.Debug("Translate Accelerator: RightShift - " + grfModifiers);
                    return NativeMethods.S_FALSE;
                }

            }

            // Keys not handled above go back to the control as not translated.
            return NativeMethods.S_FALSE;
        }

        public int OnFocus(int fGotFocus)
        {
            // Loss of focus (0) is not reported; another element takes the mode when it gains
            // focus.
            if (fGotFocus == 1)
            {
                // The host's own state is set before the global manager is told, so both agree
                // when the manager reacts.
                _winHost._currentFocusState = FocusHandling.FocusHandlingMode.WinHost;
                FocusHandling.NWBCFocusManager.ChangeFocushandlingMode(FocusHandling.FocusHandlingMode.WinHost, "OleControlGotFocus", this);
            }
            return NativeMethods.S_OK;
        }

        public int ShowPropertyFrame()
        {
            System.IntPtr hwndParent = System.IntPtr.Zero;
            if (_axHost != null && _axHost.Parent != null)
            {
                hwndParent = _axHost.Parent.Handle;
            }
            // Property pages open only when the host sits inside a parent window with a handle.
            if (hwndParent != System.IntPtr.Zero)
            {
                _axHost.ShowPropertyPages();
                return NativeMethods.S_OK;
            }
            return NativeMethods.E_NOTIMPL;
        }
        #endregion -------------- IOleControlSite ----------------

        #region -------------- IOleClientSite ----------------
        /// <summary>
        /// Need to implement these for our Control Site. 
        /// The implementation can simply be an empty method
        /// </summary>
        public void SaveObject() { using (new Footprint()) { } }
        public void GetMoniker(uint dwAssign, uint dwWhichMoniker, ref object ppmk) { using (new Footprint(null, "dwAssign=", dwAssign, " dwWhichMoniker=", dwWhichMoniker, " ppmk=", ppmk)) { } }
        /// <summary>
        /// The site acts as its own container.
        /// </summary>
        public void GetContainer(ref object ppContainer) { using (new Footprint(null, "ppContainer=", null)) { ppContainer = this; } }
        public void ShowObject() { using (new Footprint()) { } }
        public void OnShowWindow(bool fShow) { using (new Footprint(null, "fShow=", fShow)) { DebugUtil.Todo_NotYetImplemented(); } }

        public void RequestNewObjectLayout() { using (new Footprint()) { DebugUtil.Todo_NotYetImplemented(); } }
        #endregion
    }
}
