using CefSharp;
using System;
using System.IO;
using System.Net;
using System.Windows;
using Clipboard = System.Windows.Forms.Clipboard;
using Drawing = System.Drawing;
using DataFormats = System.Windows.Forms.DataFormats;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;
using dramevel.nw.nwbc.translation.api;
using System.Windows.Forms;

namespace dramevel.nw.nwbc.browser.chromium.Handler
{
    /// <summary>
    /// Implementation  of a handler that creates a custom context menu.
    /// </summary>
    public class MenuHandler : IContextMenuHandler
    {
        /// <summary>
        /// Custom command ids; each one must match a case in OnContextMenuCommand.
        /// </summary>
        private const int ShowDevTools = 26501;
        private const int OpenInNewTab = 26503;
        private const int OpenInNewWindow = 26505;
        private const int CopyShortcut = 26506;
        private const int SavePictureAs = 26507;
        private const int CopyPicture = 26508;
        private const int OpenPictureInNewTab = 26509;
        private const int CopyPictureAddress = 26510;

        /// <summary>
        /// OpenLink is used to set the default method to open a new link in new tab or browser window
        /// </summary>
        public Action<string, BrowserNavigationMode> OpenLink;

        #region IContextMenuHandler Members

        /// <summary>
        /// Called before a context menu is displayed. This is where we set the menu items and commands
        /// </summary>
        public void OnBeforeContextMenu(IWebBrowser browserControl, IBrowser browser, IFrame frame, IContextMenuParams parameters, IMenuModel model)
        {
            // get context menu flags

            if ((parameters.TypeFlags & ContextMenuType.Link) == ContextMenuType.Link && parameters.LinkUrl.IsSet())
            {
                // The default items are removed, so link menus show only the custom entries.
                model.Clear();
                AddLinkMenuItems(model);
                // for media images
                if ((parameters.TypeFlags & ContextMenuType.Media) == ContextMenuType.Media &&
                    parameters.MediaType == ContextMenuMediaType.Image && parameters.SourceUrl.IsSet())
                {
                    model.AddSeparator();
                    AddImageMenuItems(model);
                }
                // add always dev tool option to the menu
                model.AddSeparator();
                // The developer tools item is added in every branch that builds a menu.
                model.AddItem((CefMenuCommand)ShowDevTools, Translation.Get(NwbcTextID.TXT_CHROME_CONTEXTMENU_DEVTOOLS));
            }
            else if ((parameters.TypeFlags & ContextMenuType.Media) == ContextMenuType.Media
                         && parameters.MediaType == ContextMenuMediaType.Image && parameters.SourceUrl.IsSet())
            {
                model.Clear(); // image has no standard flags
                AddImageMenuItems(model);
                // add always dev tool option to the menu
                model.AddSeparator();
                model.AddItem((CefMenuCommand)ShowDevTools, Translation.Get(NwbcTextID.TXT_CHROME_CONTEXTMENU_DEVTOOLS));
            }
            else
            {
                // for reload and devtool as default frame context menu
                if (string.IsNullOrEmpty(parameters.LinkUrl) && (parameters.TypeFlags & ContextMenuType.Page) == ContextMenuType.Page)
                {
                    // add reload option after navigation
                    int index = model.GetIndexOf(CefMenuCommand.Forward);
                    // GetIndexOf returns -1 when Forward is missing, and the reload item is then
                    // skipped.
                    if (index >= 0)
                    {
                        model.InsertItemAt(index + 1, CefMenuCommand.Reload, Translation.Get(NwbcTextID.TXT_CHROME_CONTEXTMENU_RELOAD));
                    }
                    // add dev tool option to the menu
                    index = model.GetIndexOf(CefMenuCommand.ViewSource);
                    if (index >= 0)
                    {
                        // The separator goes before View Source; the tools item itself is appended
                        // at the end of the menu.
                        model.InsertSeparatorAt(index);
                    }
                    model.AddItem((CefMenuCommand)ShowDevTools, Translation.Get(NwbcTextID.TXT_CHROME_CONTEXTMENU_DEVTOOLS));
                }
            }
        }

        /// <summary>
        /// This is called when user makes a choice from the context menu
        /// </summary>
        public bool OnContextMenuCommand(IWebBrowser browserControl, IBrowser browser, IFrame frame, IContextMenuParams parameters,
            CefMenuCommand commandId, CefEventFlags eventFlags)
        {
            bool executed = false;
            switch ((int)commandId)
            {
                case ShowDevTools:
                    browser.ShowDevTools();
                    executed = true;
                    break;
                case CopyShortcut:
                    // Clipboard access requires an STA thread; this assumes the command is
                    // dispatched on the UI thread.
                    Clipboard.SetText(parameters.LinkUrl);
                    executed = true;
                    break;
                case CopyPicture:
                    CopyPictureToClipboard(parameters.SourceUrl);
                    executed = true;
                    break;
                case CopyPictureAddress:
                    Clipboard.SetText(parameters.SourceUrl);
                    executed = true;
                    break;
                case SavePictureAs:
                    DownloadAndSavePicture(parameters.SourceUrl);
                    executed = true;
                    break;
                case OpenInNewTab:
                    OpenLink?.Invoke(parameters.LinkUrl, BrowserNavigationMode.Tab);
                    executed = true;
                    break;
                case OpenInNewWindow:
                    OpenLink?.Invoke(parameters.LinkUrl, BrowserNavigationMode.Window);
                    executed = true;
                    break;
                case OpenPictureInNewTab:
                    OpenLink?.Invoke(parameters.SourceUrl, BrowserNavigationMode.Tab);
                    executed = true;
                    break;
            }

            // False for commands not listed here leaves them to the browser's default handling.
            return executed;
        }

        /// <summary>
        /// Called when the context menu is dismissed irregardless of whether the menu was NULL or a command was selected.
        /// </summary>
        public void OnContextMenuDismissed(IWebBrowser browserControl, IBrowser browser, IFrame frame)
        {

        }

        /// <summary>
        /// Returns false so that the default context menu is shown.
        /// </summary>
        /// <returns>Always returns false</returns>
        public bool RunContextMenu(IWebBrowser browserControl, IBrowser browser, IFrame frame, IContextMenuParams parameters, IMenuModel model, IRunContextMenuCallback callback)
        {
            // False lets CefSharp show the menu built in OnBeforeContextMenu.
            return false;
        }

        private void AddLinkMenuItems(IMenuModel model)
        {
            // open in new tab
            model.AddItem((CefMenuCommand)OpenInNewTab, Translation.Get(NwbcTextID.TXT_CHROME_CONTEXTMENU_OPEN_IN_NEW_TAB));
            // open in new window
            model.AddItem((CefMenuCommand)OpenInNewWindow, Translation.Get(NwbcTextID.TXT_CHROME_CONTEXTMENU_OPEN_IN_NEW_WINDOW));
            // --------
            model.AddSeparator();
            // copy link location
            model.AddItem((CefMenuCommand)CopyShortcut, Translation.Get(NwbcTextID.TXT_CHROME_CONTEXTMENU_COPY_LINK_LOCATION));
        }

        private void AddImageMenuItems(IMenuModel model)
        {
            // open in new tab
            model.AddItem((CefMenuCommand)OpenPictureInNewTab, Translation.Get(NwbcTextID.TXT_CHROME_CONTEXTMENU_OPEN_PICTURE_IN_NEW_TAB));
            // save as
            model.AddItem((CefMenuCommand)SavePictureAs, Translation.Get(NwbcTextID.TXT_CHROME_CONTEXTMENU_SAVE_PICTURE_AS));
            // copy
            model.AddItem((CefMenuCommand)CopyPicture, Translation.Get(NwbcTextID.TXT_CHROME_CONTEXTMENU_COPY_PICTURE));
            // copy link location
            model.AddItem((CefMenuCommand)CopyPictureAddress, Translation.Get(NwbcTextID.TXT_CHROME_CONTEXTMENU_COPY_PICTURE_LOCATION));
        }

        private void CopyPictureToClipboard(string sourceUrl)
        {
            try
            {
                // The image is downloaded a second time, outside the browser session, so its
                // cookies and authentication are not sent.
                using (WebClient wc = new WebClient())
                {
                    using (Stream stream = wc.OpenRead(sourceUrl))
                    {
                        if (stream == null)
                        {
                            // Nothing is copied, and no log entry is written.
                            return;
                        }
                        using (Drawing.Bitmap oBitmap = new Drawing.Bitmap(stream))
                        {
                            Clipboard.SetData(DataFormats.Bitmap, oBitmap);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures are only logged at verbose level; the user gets no message.
                Log<Ambits.Chrome>.Verbose(ex.Message, "Failed to copy picture");
            }
        }

        private void DownloadAndSavePicture(string sourceUrl)
        {
            // Query strings in the URL stay part of the proposed file name.
            string file = Path.GetFileName(sourceUrl);
            SaveFileDialog saveFileDialog1 = new SaveFileDialog();
            saveFileDialog1.FileName = file;
            saveFileDialog1.FileOk += (o, eventArgs) =>
            {
                try
                {
                    using (WebClient wc = new WebClient())
                    {
                        // Download runs in FileOk, synchronously, before the dialog closes.
                        wc.DownloadFile(sourceUrl, saveFileDialog1.FileName);
                    }
                }
                catch (Exception ex)
                {
                    Log<Ambits.Chrome>.LogException(ex, "Failed to save picture" + saveFileDialog1.FileName);
                }
            };
            saveFileDialog1.ShowDialog();
        }
        #endregion
    }
}
