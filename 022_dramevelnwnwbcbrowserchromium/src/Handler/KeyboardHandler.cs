using dramevel.nw.nwbc.browser.chromium.util;
using CefSharp;
using System;
using System.Windows.Input;

namespace dramevel.nw.nwbc.browser.chromium.Handler
{
    /// <summary>
    /// Class to control the keys.
    /// Methods are called on the browser Cef.ResultTaskFactory.
    /// </summary>
    public class KeyboardHandler : IKeyboardHandler
    {
        #region Handler Member

        /// <summary>
        /// InternalShowDevTools is used to set the default method to show F12 tools
        /// </summary>
        public Action InternalShowDevTools;
        /// <summary>
        /// UserZoomLevelChange is used to set the default method to handle ZoomLevelChanged event
        /// </summary>
        public Action<ZoomDirection> UserZoomLevelChange;
        /// <summary>
        /// UserRefresh is used to set the default method to refresh the browser control
        /// </summary>
        public Action UserRefresh;
        /// <summary>
        /// UserNewWindow is used to set the default method to handle new browser control
        /// </summary>
        public Action UserNewWindow;
        /// <summary>
        /// UserSysKeyUp is used to set the default method to show the menu activated by the Alt or F10 key
        /// </summary>
        public Action UserSysKeyUp;
        /// <summary>
        /// KeyEvent is used to set the default method to notify pressed key
        /// </summary>
        public Action KeyEvent;
        /// <summary>
        /// OnKeyGesture is used with to notify the owning window of a key press.
        /// This handler is called once per key stroke for each Browser tab
        /// </summary>
        public Func<KeyGesture, bool> OnKeyGesture;
        /// <summary>
        /// Toggles on each Alt/F10 key up, so a first release opens the menu and the second release
        /// is passed through.
        /// </summary>
        private bool isMenuActive;

        /// <summary>
        /// Called before a key event is passed to the browser. Shows the menu on the first
        /// Alt or F10 key up and returns true if the event was handled. </summary>
        public bool OnPreKeyEvent(IWebBrowser browserControl, IBrowser browser, KeyType type,
            int windowsKeyCode, int nativeKeyCode, CefEventFlags modifiers, bool isSystemKey, ref bool isKeyboardShortcut)
        {
            // map virtual key to WPF key.  
            Key key = KeyInterop.KeyFromVirtualKey(windowsKeyCode);

            // show the menu on Alt or F10 key up
            if (isSystemKey && type == KeyType.KeyUp)
            {
                // Only the left Alt is checked here; a right Alt key up never toggles the menu.
                if (key == Key.LeftAlt || key == Key.F10)
                {
                    if (!isMenuActive)
                    {
                        // The flag is set after the callback, so a callback that throws leaves the
                        // menu state unchanged.
                        UserSysKeyUp?.Invoke();
                        isMenuActive = true;
                        return true;
                    }
                    // The second release resets the flag and falls through to return false,
                    // letting the key reach the page.
                    isMenuActive = false;
                }
            }
            return false;
        }

        /// <summary>
        /// Called after the browser had a chance to handle the key event.
        /// Handles F12 (developer tools), F5 and Ctrl-r (refresh), Ctrl-minus, Ctrl-plus and Ctrl-0 (zoom)
        /// and Ctrl-n (new window) and forwards other key gestures to the owning window.
        /// </summary>
        public bool OnKeyEvent(IWebBrowser browserControl, IBrowser browser, KeyType type,
            int windowsKeyCode, int nativeKeyCode, CefEventFlags modifiers, bool isSystemKey)
        {
            // Raised for every key event, including the ones handled below.
            KeyEvent?.Invoke();
            // map virtual key  to WPF key.  
            Key key = KeyInterop.KeyFromVirtualKey(windowsKeyCode);

            // f12: inspector
            if (type == KeyType.RawKeyDown && windowsKeyCode == 0x7b)
            {
                InternalShowDevTools?.Invoke();
                return true;
            }
            // f5: refresh
            if (type == KeyType.RawKeyDown && windowsKeyCode == 0x74)
            {
                UserRefresh?.Invoke();
                return true;
            }
            // ctrl-x: raise or lower zoom level by a step, based on whether x is minus, plus, or 0/reset
            // ctrl-n: new browser window
            // ctrl-r: refresh
            if (type == KeyType.RawKeyDown && modifiers == CefEventFlags.ControlDown)
            {
                // zoom level down (Ctrl-minus)
                if (windowsKeyCode == 0xbd)
                {
                    UserZoomLevelChange?.Invoke(ZoomDirection.Down);
                    return true;
                }
                // zoom level up (Ctrl-plus)
                if (windowsKeyCode == 0xbb)
                {
                    UserZoomLevelChange?.Invoke(ZoomDirection.Up);
                    return true;
                }
                // zoom level reset (Ctrl-0) 
                if (windowsKeyCode == 0x30)
                {
                    UserZoomLevelChange?.Invoke(ZoomDirection.Reset);
                    return true;
                }
                // open new browser control (Ctrl-n)
                if (windowsKeyCode == 0x4e)
                {
                    UserNewWindow?.Invoke();
                    return true;
                }
                // refresh (Ctrl-r)
                if (windowsKeyCode == 0x52)
                {
                    UserRefresh?.Invoke();
                    return true;
                }
            }

            // The KeyGesture constructor throws NotSupportedException for combinations WPF
            // rejects; the catch below treats them as unhandled.
            try
            {
                // For keyboard shortcuts, we want to forward all the notifications to parent window
                if (type == KeyType.RawKeyDown)
                {
                    // convert to WPF-.NET Key and ModifierKeys structures
                    Key wpfKey = KeyInterop.KeyFromVirtualKey(windowsKeyCode);
                    ModifierKeys wpfModifiers = ConvertModifier(modifiers);
                    // F1 through F24 are forwarded even without modifiers; other unmodified keys
                    // stay with the page.
                    bool keyInRange = wpfKey >= Key.F1 && wpfKey <= Key.F24;

                    // Ignore some of KeyGestures to have better user experience~
                    // For example, when a user press and hold F10, we should not send that multiple F10 notification to application for better user experience.
                    if (wpfModifiers == ModifierKeys.None
                        && wpfKey == Key.F10)
                    {
                        // Unmodified F10 is swallowed so that holding it does not flood the window
                        // with repeated gestures; the menu is handled in OnPreKeyEvent.
                        return true;
                    }

                    if (wpfModifiers == ModifierKeys.Alt)
                    {
                        if (wpfKey == Key.LeftAlt || wpfKey == Key.RightAlt)
                        {
                            // A bare Alt press reports itself as an Alt modifier, so it is
                            // swallowed here rather than forwarded as a gesture.
                            return true;
                        }
                    }

                    // Notify Keyboard gesture only when Ctrl, Alt or/and Shift key(s) is pressed or a F1-F24 key are pressed
                    if (wpfModifiers != ModifierKeys.None || keyInRange)
                    {
                        // create WPF KeyGesture from CEF KeyEvent
                        KeyGesture keyGesture = new KeyGesture(wpfKey, wpfModifiers);
                        // Notify to the owning window
                        bool keyHandled = OnKeyGesture(keyGesture);
                        // The delegate is called without a null check, so it must be assigned
                        // before keyboard input arrives.
                        return keyHandled;
                    }
                }
            }
            catch (NotSupportedException)
            {
                // ignore, user pressed Ctrl+Win
            }

            // Unhandled keys return false so the browser processes them normally.
            return false;
        }

        /// <summary>
        /// maps the modifiers to the WPF type
        /// </summary>
        /// <param name="modifiers">CefEventFlags</param>
        /// <returns>the converted WPF ModifierKeys</returns>
        private ModifierKeys ConvertModifier(CefEventFlags modifiers)
        {
            ModifierKeys wpfModifiers = ModifierKeys.None;
            if ((modifiers & CefEventFlags.ControlDown) == CefEventFlags.ControlDown)
            {
                // Plain assignment is fine because this is the first flag set; the later flags are
                // OR-ed in.
                wpfModifiers = ModifierKeys.Control;
            }
            if ((modifiers & CefEventFlags.AltDown) == CefEventFlags.AltDown)
            {
                wpfModifiers |= ModifierKeys.Alt;
            }
            if ((modifiers & CefEventFlags.ShiftDown) == CefEventFlags.ShiftDown)
            {
                wpfModifiers |= ModifierKeys.Shift;
            }
            return wpfModifiers;
        }

        #endregion
    }
}
