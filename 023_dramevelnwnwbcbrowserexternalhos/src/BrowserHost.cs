/*
 * Runs as a separate process that hosts a Windows Forms browser control inside a WPF child window
 * and publishes it to the parent process. Main reads a pipe handle, the parent process id, a
 * browser class description and an optional user agent from its arguments. It builds a borderless
 * child HwndSource whose root visual is a BrowserHost, creates the browser through
 * ExternalBrowserFactory and wraps it in a RemoteBrowser. It writes either that wrapper's moniker
 * name or an error line to the anonymous pipe; on success it then runs the dispatcher loop with a
 * focus timer and a watchdog thread. TranslateAcceleratorCore forwards keyboard shortcuts to the
 * RemoteBrowser stored on the host.
 */
using System;
using System.IO;
using System.IO.Pipes;
using System.Diagnostics;
using System.Threading;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Forms;
using System.Windows.Threading;
using WindowsFormsHost = System.Windows.Forms.Integration.WindowsFormsHost;
using dramevel.nw.nwbc.util.win32;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;
using dramevel.nw.nwbc.browser.external;

namespace dramevel.nw.nwbc.browser.externalhost
{
    /// <summary>
    /// Root visual of the child window; its Child is the browser control, and shortcut keys are
    /// routed from here to RemoteBrowser.
    /// </summary>
    class BrowserHost : WindowsFormsHost
    {
        const int URLMON_OPTION_USERAGENT = 0x10000001;

        [DllImport("urlmon.dll", CharSet = CharSet.Ansi)]
        static extern int UrlMkSetSessionOption
        (
            int dwOption,
            string pBuffer,
            int dwBufferLength,
            int dwReserved );

        /// <summary>
        /// WPF and the hosted Windows Forms control need a single-threaded apartment. With fewer
        /// than three arguments the process returns at once without writing to the pipe.
        /// </summary>
        [STAThread]
        public static void Main(string[] args)
        {
            if (args.Length < 3)
                return;

            string pipeHandle = args[0];
            
            // The watchdog thread below uses this id to end this process once the parent exits.
            int parentProcessId = Int32.Parse(args[1]);

            string classDesc = args[2];

            // Applied before the browser control is created below.
            if (args.Length > 3)
                SetUserAgent( args[3] );
            
            HwndSourceParameters hwndSourceParams = new HwndSourceParameters("NwbcBrowserHost");
            
            // Style 0 at creation; the real style is applied right after with SetWindowLong.
            hwndSourceParams.WindowStyle = 0;

            HwndSource hwndSource = new HwndSource(hwndSourceParams);

            // Makes the window a child that clips its children so it can be embedded under another
            // window. SetWindowPos with FRAMECHANGED applies the new style without moving, sizing
            // or reordering it.
            Native.SetWindowLong( hwndSource.Handle, Native.GWL.STYLE, (int)(Native.WS.CHILD | Native.WS.CLIPCHILDREN) );
            Native.SetWindowPos(hwndSource.Handle, IntPtr.Zero, 0, 0, 0, 0,
                    Native.SWP.NOSIZE | Native.SWP.NOMOVE | Native.SWP.NOZORDER | Native.SWP.FRAMECHANGED);
            hwndSource.CompositionTarget.BackgroundColor = System.Windows.Media.Colors.White;
            // Manual sizing leaves the window size to whoever positions it rather than to the
            // content.
            hwndSource.SizeToContent = SizeToContent.Manual;

            BrowserHost wpfHost = new BrowserHost();
            hwndSource.RootVisual = wpfHost;
            // Disposing the window shuts down the dispatcher, which ends Dispatcher.Run below and
            // lets Main return.
            hwndSource.Disposed += delegate { hwndSource.Dispatcher.InvokeShutdown(); };

            IWebBrowserCtrl browserCtrl = ExternalBrowserFactory.Instance.CreateBrowser(classDesc);
            
            Control webBrowser = (browserCtrl != null ? ((IControlWrapper)browserCtrl).Control  : null) as Control;
            if (webBrowser != null)
            {
                webBrowser.Dock = DockStyle.Fill;
                wpfHost.Child = webBrowser;

                // Continue lets Tab and Ctrl+Tab move focus out of the host instead of cycling
                // inside it.
                KeyboardNavigation.SetTabNavigation(wpfHost, KeyboardNavigationMode.Continue);
                KeyboardNavigation.SetControlTabNavigation(wpfHost, KeyboardNavigationMode.Continue);
            }

            // Built only when both the browser and its Control exist; the error chain below checks
            // the three cases in this same order.
            RemoteBrowser remoteBrowser = ( browserCtrl != null && webBrowser != null ? new RemoteBrowser(browserCtrl, hwndSource) : null );
            wpfHost.RemoteBrowser = remoteBrowser;

            if (browserCtrl is IRemotableWebBrowserCtrl)
            {
                ((IRemotableWebBrowserCtrl)browserCtrl).IsRunningInRemoteContext = true;
            }
            
            // Exactly one line goes to the parent: the moniker display name of the RemoteBrowser
            // or a message starting with 'Exception:'. The pipe is closed before the message loop
            // starts.
            using (StreamWriter writer = new StreamWriter(new AnonymousPipeClientStream(PipeDirection.Out, pipeHandle)))
            {
                string result;

                if (browserCtrl == null)
                {
                    result = "Exception: Could not create IWebBrowserCtrl";
                }
                else if (webBrowser == null)
                {
                    result = "Exception: IWebBrowserCtrl.Control not created.";
                }
                else if (remoteBrowser == null)
                {
                    result = "Exception: Could not create RemoteBrowser";
                }
                else
                {
                    // A null name is replaced by an error message so the parent always receives a
                    // line.
                    result = Native.GetMonikerNameForRemotableObject(remoteBrowser);
                    if (result == null)
                    {
                        result = "Exception: Could not get Moniker DisplayName for RemoteBrowser.";
                    }
                }

                writer.WriteLine(result);
                writer.Flush();
            }

            // Without a RemoteBrowser, Main returns here and the process ends without a message
            // loop.
            if (remoteBrowser != null)
            {
                // Written by each timer tick on the UI thread and read by the watchdog thread; a
                // stale value means the dispatcher has stopped processing.
                DateTime lastDispatcherResponse = DateTime.Now;
                
                bool containsFocus = false;
                // Ticks about 30 times a second on the UI thread. While a focus request is pending
                // it calls SetFocus on the browser each tick until the browser holds focus, then
                // clears the request.
                DispatcherTimer timer = new DispatcherTimer( TimeSpan.FromMilliseconds(33), DispatcherPriority.Normal, 
                        delegate ( object sender, EventArgs evArgs )
                        {
                            lastDispatcherResponse = DateTime.Now;

                            if ( remoteBrowser.FocusRequested )
                            {
                                if ( webBrowser.HasFocus() )
                                {
                                    remoteBrowser.FocusRequested = false;
                                }
                                else
                                {
                                    Native.SetFocus(webBrowser.Handle);
                                }
                            }

                            // Events fire only when HasFocus differs from the last seen state.
                            // Losing focus also cancels a pending request and passes the window
                            // that now has focus.
                            if ( containsFocus != webBrowser.HasFocus() )
                            {
                                containsFocus = !containsFocus;
                                if ( containsFocus )
                                {
                                    remoteBrowser.FireFocusReceived();
                                }
                                else
                                {
                                    remoteBrowser.FocusRequested = false;
                                    remoteBrowser.FireFocusLost( Native.GetFocus() );
                                }
                            }
                        }, Dispatcher.CurrentDispatcher );
                timer.Start();

                bool normalExit    = false;
                bool uiBlockedNotified = false;
                
                // Polls every 500 ms until the parent exits. If no tick has happened for over 10 s
                // it fires UiBlocked once, and UiUnblocked once ticks resume; a 12 s stall gives
                // one of each.
                new Thread(delegate()
                {
                    Process parentProcess = Process.GetProcessById(parentProcessId);
                    while (!parentProcess.HasExited)
                    {
                        DateTime now = DateTime.Now;
                        if (now - lastDispatcherResponse > TimeSpan.FromSeconds(10))
                        {
                            if (!uiBlockedNotified)
                            {
                                Log<Ambits.Browser>.Warn( "Hanging UI thread detected!" );
                                remoteBrowser.FireUiBlocked();
                                uiBlockedNotified = true;
                            }
                        }
                        else
                        {
                            if (uiBlockedNotified)
                            {
                                Log<Ambits.Browser>.Verbose( "UI thread is responsive again." );
                                remoteBrowser.FireUiUnblocked();
                            }
                            uiBlockedNotified = false;
                        }

                        Thread.Sleep(500);
                    }

                    // Parent exited while the dispatcher was still running: end the process with
                    // exit code 2.
                    if (!normalExit)
                        Environment.Exit(2);
                }
                ) { IsBackground = true }.Start();
                
                // UI-thread exceptions are logged and marked handled so the message loop keeps
                // running.
                Dispatcher.CurrentDispatcher.UnhandledException += Dispatcher_UnhandledException;
                Dispatcher.Run();

                timer.Stop();
                
                // Set once the loop has ended, so the watchdog does not call Environment.Exit
                // afterwards.
                normalExit = true;
            }
        }
        
        static void Dispatcher_UnhandledException( object sender, DispatcherUnhandledExceptionEventArgs e )
        {
            Log.LogException(e.Exception, "NWbcBrowserHost Dispatcher Unhandled Exception");
            e.Handled = true;
        }

        /// <summary>
        /// Unset values are ignored; longer strings are cut to 1024 characters, and the cut length
        /// is passed with them.
        /// </summary>
        static void SetUserAgent(string userAgent)
        {
            if ( userAgent.IsSet() )
            {
                userAgent = userAgent.Substring(0, Math.Min( userAgent.Length, 1024 ));
                UrlMkSetSessionOption(URLMON_OPTION_USERAGENT, userAgent, userAgent.Length, 0);
            }
        }

        /// <summary>
        /// Keys that never count as a shortcut when pressed on their own.
        /// </summary>
        Key[] _modifierKeys = new Key[]
        {
            Key.LeftCtrl,
            Key.RightCtrl,
            Key.LeftAlt,
            Key.RightAlt,
            Key.LeftShift,
            Key.RightShift,
            Key.LWin,
            Key.RWin
        };
        
        /// <summary>
        /// Only WM_KEYDOWN is examined. A non-modifier key held with a modifier, or any of F1–F24,
        /// is sent to RemoteBrowser as a KeyGesture whose result decides whether the key is
        /// consumed; Ctrl+S is forwarded, plain S or a lone Ctrl is not. Other keys, and those
        /// raising NotSupportedException, go to the base handler.
        /// </summary>
        protected override bool TranslateAcceleratorCore(ref MSG pMsg, ModifierKeys modifiers)
        {
            if (pMsg.message == (int)Native.WM.KEYDOWN)
            {
                try
                {
                    Key key = KeyInterop.KeyFromVirtualKey( pMsg.wParam.ToInt32() );

                    bool isModifierKey = false;

                    foreach (var modifierKey in _modifierKeys)
                    {
                        if (modifierKey == key)
                        {
                            isModifierKey = true;
                            break;
                        }
                    }

                    bool isFunctionKey = key >= Key.F1 && key <= Key.F24;
                    if (!isModifierKey && (modifiers != ModifierKeys.None || isFunctionKey))
                    {
                        return RemoteBrowser.FireInputGesture(new KeyGesture(key, modifiers));
                    }
                }
                catch (NotSupportedException)
                {
                }
            }
            return base.TranslateAcceleratorCore(ref pMsg, modifiers);
        }

        /// <summary>
        /// Set once in Main; null when browser creation failed.
        /// </summary>
        protected RemoteBrowser RemoteBrowser { get; set; }
    }
}
