/*
 * Decides where each Chromium download is saved and reacts to its progress. When the
 * ask-before-download setting is on, OnBeforeDownload shows a save dialog that starts in the last
 * folder the user chose, or else in the configured download folder. Otherwise it builds the target
 * path through DownloadManager. It then notifies BeforeDownload and continues the download, or, on
 * cancel, closes an empty popup tab. OnDownloadUpdated forwards every update, cancels items
 * flagged as cancelled, and opens completed files when DownloadManager allows execution for them.
 */
using CefSharp;
using dramevel.nw.nwbc.browser.chromium.util;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.settings;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;
using System;
using System.IO;
using System.Windows.Forms;
using Chrome = dramevel.nw.nwbc.util.trace.ambit.Ambits.Chrome;

namespace dramevel.nw.nwbc.browser.chromium.Handler
{
    public class DownloadHandler : IDownloadHandler
    {
        public Action<DownloadItem> BeforeDownload;
        public Action<IBrowser, DownloadItem> DownloadUpdated;

        public void OnBeforeDownload(IWebBrowser chromiumWebBrowser, IBrowser browser, DownloadItem downloadItem, IBeforeDownloadCallback callback)
        {
            Log<Chrome>.Verbose("OnBeforeDownload: originalUrl = " + downloadItem.OriginalUrl);
            // A disposed callback can no longer continue the download, so nothing happens in that
            // case. The using block disposes the callback once the decision has been made.
            if (!callback.IsDisposed)
            {
                using (callback)
                {
                    bool Continue = true;
                    string targetPath = "";
                    bool askForFileLocationBeforeDownload = NwbcConfiguration.Instance.GetChromiumSettingsValue<bool>(CfgEnums.NWBC_ADV_ASK_FOR_FILE_LOCATION_BEFORE_DOWNLOAD);
                    if (askForFileLocationBeforeDownload)
                    {
                        Log<Chrome>.Verbose("AskForFileLocationBeforeDownload is active => Show SaveFileDialog");

                        SaveFileDialog saveFileDialog = new SaveFileDialog();

                        // Get the file extension to display a better filter
                        string fileExtension = Path.GetExtension(downloadItem.SuggestedFileName);
                        // When the suggested name has no extension, no filter is set and the
                        // dialog keeps its default filter.
                        if (fileExtension.IsSet())
                        {
                            saveFileDialog.DefaultExt = fileExtension;

                            // filter > "EXT (*.ext) | *.ext | All Files(*.*) | *.*";
                            string filter = saveFileDialog.DefaultExt + "-" + Translation.Get(NwbcTextID.TXT__CHROME_DOWNLOAD_FILE_TYPE) + " (*." + saveFileDialog.DefaultExt + ")|*." + saveFileDialog.DefaultExt + "|" + Translation.Get(NwbcTextID.TXT__CHROME_DOWNLOAD_ALL_FILE_TYPE) + "(*.*) | *.*";
                            saveFileDialog.Filter = filter;
                        }

                        // The folder the user last saved to is kept in the NWBC settings across
                        // sessions. When none is stored, Settings.DownloadPath supplies the
                        // configured or Windows download folder.
                        string initialDir = dramevel.nw.nwbc.settings.Settings.INSTANCE.Fetch("LastUsedChromiumDownloadFolder");
                        if (!initialDir.IsSet())
                        {
                            initialDir = dramevel.nw.nwbc.browser.chromium.util.Settings.DownloadPath;
                        }

                        saveFileDialog.InitialDirectory = initialDir;
                        // The proposed file name goes through DownloadManager's prefix check
                        // against the starting folder before the dialog opens.
                        saveFileDialog.FileName = DownloadManager.Instance.CheckAndAddFileNamePrefix(downloadItem.SuggestedFileName, initialDir);

                        if (saveFileDialog.ShowDialog() == DialogResult.OK)
                        {
                            targetPath = saveFileDialog.FileName;
                            downloadItem.SuggestedFileName = Path.GetFileName(targetPath);
                            string resultantDirectory = Path.GetDirectoryName(targetPath);

                            // The chosen folder is stored and persisted only when it differs from
                            // the starting folder, so repeat saves to the same place skip the
                            // write.
                            if (initialDir != resultantDirectory)
                            {
                                dramevel.nw.nwbc.settings.Settings.INSTANCE.Store("LastUsedChromiumDownloadFolder", resultantDirectory);
                                dramevel.nw.nwbc.settings.Settings.INSTANCE.Persist();
                            }
                        }
                        else
                        {
                            // Closing or cancelling the dialog stops the download.
                            Continue = false;
                        }
                    } else
                    {
                        // Without the dialog, the name gets the same prefix check with no folder.
                        // DownloadManager then builds the full target path from the adjusted name.
                        downloadItem.SuggestedFileName = DownloadManager.Instance.CheckAndAddFileNamePrefix(downloadItem.SuggestedFileName, null);
                        targetPath = DownloadManager.GetDownloadPath(downloadItem.SuggestedFileName);
                    }


                    if (Continue)
                    {
                        dramevel.nw.nwbc.browser.chromium.util.Settings.WriteAdvancedVerboseTrace("OnBeforeDownload: downloadPath = " + targetPath);

                        BeforeDownload?.Invoke(downloadItem);
                        // The second argument, false, tells CEF not to show its own save dialog,
                        // so the path chosen above is used as it is.
                        callback.Continue(targetPath, false);
                    } else
                    {
                        Log<Chrome>.Verbose("Download was cancelled by user");
                        // The callback is disposed without Continue being called, so the download
                        // never begins.
                        callback.Dispose();
                        // Do not leave empty tabs open if download has been cancelled.
                        if (!browser.MainFrame.Url.IsSet() && browser.IsPopup)
                        {
                            Log<Chrome>.Verbose("After download cancelled, try to close empty tab");
                            // A popup whose main frame has no URL shows nothing, so it is closed.
                            // forceClose closes it without waiting for the page's unload handling.
                            browser.CloseBrowser(forceClose: true);
                        }
                    }
                }
            }
        }

        public void OnDownloadUpdated(IWebBrowser chromiumWebBrowser, IBrowser browser, DownloadItem downloadItem, IDownloadItemCallback callback)
        {
            // Subscribers see every update, including completed and cancelled ones, before any of
            // the handling below.
            DownloadUpdated?.Invoke(browser, downloadItem);

            // An item that is still in progress but marked cancelled is cancelled through the
            // callback, so CEF stops it.
            if (downloadItem.IsInProgress && downloadItem.IsCancelled)
            {
                callback.Cancel();
            }
            BrowserDownloadItem item = DownloadManager.ConvertFromCefItem(downloadItem);
            // Completed items are opened only when they are valid and DownloadManager allows
            // execution for the converted item.
            if (downloadItem.IsValid && downloadItem.IsComplete && DownloadManager.IsExecutionEnabled(item))
            {
                Log<Chrome>.Verbose("Download completed, admin allows to execute files with this extension.... => Try to open " + downloadItem.FullPath);
                SystemUtil.StartProcessWithoutExceptionsAsync(downloadItem.FullPath);
            }
        }
    }
}
