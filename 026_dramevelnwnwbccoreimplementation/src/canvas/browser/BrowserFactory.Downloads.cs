using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.uiutil.api;

namespace dramevel.nw.nwbc.core.implementation.canvas.browser
{
    public partial class BrowserFactory
    {
        /// <summary>
        /// A download a browser runs goes to the download list of the shell window used last. The list is updated
        /// before the browser goes on, so a download cancelled in the list is cancelled with the next update.
        /// </summary>
        private static void OnDownload(object sender, IDownloadItemEventArgs e)
        {
            UI.Thread.Run(new Task((state, args) => ShellWindow.LastUsedShellWindow?.TabbedContainer.ViewModel.Downloads.OnDownload(e.DownloadItem)));
        }
    }
}
