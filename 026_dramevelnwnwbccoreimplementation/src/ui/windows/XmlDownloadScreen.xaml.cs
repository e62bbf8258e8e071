using System;
using System.Threading.Tasks;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using System.Threading;
using System.Windows.Controls;
using dramevel.nw.nwbc.core.implementation.ui.windows.CustomChrome;
using dramevel.nw.nwbc.core.implementation.ui.controls;
using dramevel.nw.nwbc.util.logging;
using dramevel.nw.nwbc.translation.api;
using System.Net.Http;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.ui.windows
{
    /// <summary>
    /// Screen for the download of XML content based on SAPGUI technology
    /// </summary>
    public partial class XmlDownloadScreen : CustomChromeWindow
    {
        /// <summary>
        /// Closes the XmlDownloadScreen.
        /// </summary>
        public static string SH_WINDOW_CLOSE = Translation.Get(NwbcTextID.SH_WINDOW_CLOSE);

        /// <summary>
        /// Overrides the value for the current window property 'HasDropShadow'
        /// </summary>
        public static readonly DependencyProperty HasDropShadowProperty = DependencyProperty.Register("HasDropShadow", 
                                                                                                       typeof(bool), 
                                                                                                       typeof(XmlDownloadScreen),
                                                                                                       new FrameworkPropertyMetadata(true, FrameworkPropertyMetadataOptions.None, OnHasDropShadowChanged));

        /// <summary>
        /// Gets/Sets the value of the property 'HasDropShadow' which indicates has window drop shadow or not.
        /// </summary>
        [Category("Appearance")]
        [Description("Indicates has window drop shadow or not.")]
        public bool HasDropShadow
        {
            get { return (bool)GetValue(HasDropShadowProperty); }
            set { SetValue(HasDropShadowProperty, value); }
        }

        /// <summary>
        /// This function is called when the value of property 'HasDropShadow' has changed.
        /// </summary>
        private static void OnHasDropShadowChanged(DependencyObject obj, DependencyPropertyChangedEventArgs e)
        {
            // Handle changes in derived classes
            XmlDownloadScreen msgwnd = (XmlDownloadScreen)obj;
            msgwnd.OnHasDropShadowChanged((bool)e.OldValue, (bool)e.NewValue);
        }

        /// <summary>
        /// Notifies about a new value of dependency property 'HasDropShadow'.
        /// </summary>
        protected virtual void OnHasDropShadowChanged(bool oldHasDropShadow, bool newHasDropShadow)
        {
            // Redraw prevented by final squared corners
        }

        /// <summary>
        /// Chain of download screens. It starts completed, so the first call does not wait.
        /// </summary>
        private static Task _lastDownloadTask = Task.CompletedTask;

        /// <summary>
        /// Statically accessible document downloader. Does not need an instance.
        /// </summary>
        public static XmlDownloader Downloader = new XmlDownloader();

        /// <summary>
        /// Downloader object that is not specific to the Nwbc class. Important for API in the long run.
        /// </summary>
        public class XmlDownloader : dramevel.nw.nwbc.model.api.runtime.WebUtil.IXmlDownloader
        {
            /// <summary>
            /// Download Wrapper
            /// </summary>
            /// <returns>the downloaded xml result, if any</returns>
            public Task<string> DownloadXml(string url)
            {
                // Instance wrapper over the static method, so the downloader can be passed as an
                // interface.
                return XmlDownloadScreen.DownloadXml(url);
            }
        }
        /// <summary>
        /// Public access to the Xml Download screen, with all needed parameters
        /// </summary>
        /// <param name="url">one param for now, the URL</param>
        /// <returns>the downloaded xml result, if any</returns>
        public static Task<string> DownloadXml(string url)
        {

            // Invoke returns as soon as the async lambda reaches its first await. This outer trace
            // scope therefore ends before the download finishes.
            using (new dramevel.nw.nwbc.util.trace.Footprint(null, ", Url=" + url))
            {
                // All reads and writes of _lastDownloadTask happen on the UI thread, so they are
                // serialized.
                return App.CurrentApp.Dispatcher.Invoke<Task<string>>(async () =>
                {
                    // This placeholder is stored before awaiting, so each queued call waits on the
                    // one before it. It is created unstarted, so the next caller waits until Start runs.
                    var previousDownloadTask = _lastDownloadTask;
                    var currentDownloadTask = new Task(() => { });
                    _lastDownloadTask = currentDownloadTask;
                    // Make sure previous downloadscreen work is finished
                    await previousDownloadTask;

                    using (new dramevel.nw.nwbc.util.trace.Footprint("XmlDownloadScreen.DownloadXml (on UI Thread)", ", Url=" + url))
                    {

                        // create the window
                        var screen = new XmlDownloadScreen();

                        // show the download screen
                        screen.Show();

                        // wait until the download complete/cancel is done
                        // and get the download result
                        string result = await screen._xmlDownloadControl.DownloadXml(url);

                        // The browser is destroyed before the window closes.
                        screen._xmlDownloadControl.DestroyBrowser();

                        // close the window
                        screen.Close();

                        // Releases the next waiting download only after this window has closed.
                        // This ensures no two download screens are open at once.
                        currentDownloadTask.Start();

                        // return the result
                        return result;
                    }
                });

            }
        }

        /// <summary>
        /// Adapts things after the DPI changed.
        /// </summary>
        /// <param name="oldDpi">old Dpi</param>
        /// <param name="newDpi">new Dpi</param>
        protected override void OnDpiChanged(DpiScale oldDpi, DpiScale newDpi)
        {
            base.OnDpiChanged(oldDpi, newDpi);

            var child = this._windowsFormsHost.Child;
            // Ratio of the new to the old scale. For example, moving from 96 to 144 DPI means 1.0
            // to 1.5 pixels per DIP, which gives a factor of 1.5.
            float factor = (float)(newDpi.PixelsPerDip / oldDpi.PixelsPerDip);
            if (child != null)
            {
                // The hosted Windows Forms control does not follow WPF scaling on its own, so it
                // is scaled by the same ratio here.
                child.Scale(new System.Drawing.SizeF(factor, factor));
            }

            this._xmlDownloadControl.DpiScaleFactor = this.DpiScaleFactor;

        }

        /// <summary>
        /// constructor
        /// </summary>
        public XmlDownloadScreen()
        {
            InitializeComponent();

            // The title also goes to the download control, so it must be set after
            // InitializeComponent has created that control.
            SetTitle(dramevel.nw.nwbc.translation.api.Translation.Get(NwbcTextID.SH_CONNECTING_TITLE));

            // If height/width values were provided via configuration parameters
            // overwrite the default ones.
            object cfgvalue = nwbc.config.NwbcConfig.INSTANCE.GetSinglePropertyValue(config.CfgEnums.XMLDL_WIN_WIDTH, false);
            // Width stays at its default when the configured value cannot be converted. The same
            // applies to Height below.
            try
            {
                this.Width = Convert.ToDouble(cfgvalue);
            }
            catch (Exception)
            {
                // do not care in case of error, use default value
            }

            cfgvalue = nwbc.config.NwbcConfig.INSTANCE.GetSinglePropertyValue(config.CfgEnums.XMLDL_WIN_HEIGHT, false);
            try
            {
                this.Height = Convert.ToDouble(cfgvalue);
            }
            catch (Exception)
            {
                // do not care in case of error, use default value
            }

            // Owner is set so that WindowStartupLocation CenterOwner in the XAML has a window to
            // center on.
            var mostMasterWindow = CanvasWindow.ActiveWindow;
            if (mostMasterWindow != null)
                Owner = mostMasterWindow;

            // The browser is created here, so every screen has one before DownloadXml starts.
            _xmlDownloadControl.CreateBrowser();
        }

        /// <summary>
        /// callback for the cancel button click
        /// </summary>
        private void OnCloseClicked(object sender, RoutedEventArgs e)
        {
            // Closing only cancels the download. The window itself is closed by DownloadXml once
            // the awaited result returns.
            _xmlDownloadControl.CancelDownload();
        }

        /// <summary>
        /// set the window title
        /// </summary>
        /// <param name="title">the new window title</param>
        public void SetTitle(string title)
        {
            // Null becomes empty so that Trim cannot throw.
            if (null == title)
            {
                title = "";
            }
            // Title value is trimmed
            title = title.Trim();

            // Update property of controls
            _title.Content = title;
            Title = title;

            // Update for XmlDownloadControl, so message in case of downloadfail can be adapted
            _xmlDownloadControl.WindowTitle = this.Title;
        }

        /// <summary>
        /// Implements OnDragMove event handler on WindowMoveHelperControl.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        internal void OnDragMove(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // Vista support with new func DwmExtendFrameIntoClientArea
            // is not working properly with WPF title bar. So we need old code
            // for XP here.
            if (UiUtil.IsOSVistaOrNewer)
            {
                return;
            }

            DragMove();
        }
    }
}
