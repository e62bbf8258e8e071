using System;
using System.IO;
using System.Linq;
using CefSharp;
using dramevel.nw.nwbc.config;

namespace dramevel.nw.nwbc.browser.chromium.util
{
    /// <summary>
    /// The downloads of the Chromium browsers: where files go, the name of a file that would overwrite another, the
    /// browser-neutral item the host sees, and whether the administrator lets finished files of a type be opened.
    /// </summary>
    public class DownloadManager
    {
        private static DownloadManager _instance;

        public static DownloadManager Instance => _instance ?? (_instance = new DownloadManager());

        /// <summary>Whether finished downloads may be opened (for the extensions of <see cref="ExtensionWhitelist"/>).</summary>
        public static FeatureState StateEnableExecution { get; private set; } = FeatureState.Disabled;

        /// <summary>Extensions (".pdf" or "pdf") of the files that may be opened after their download.</summary>
        public static string[] ExtensionWhitelist { get; private set; } = new string[0];

        /// <summary>Reads the administrator's settings.</summary>
        public void Init()
        {
            StateEnableExecution = NwbcConfiguration.Instance.GetChromiumSettingsValue<FeatureState>(CfgEnums.NWBC_CHROMIUM_FILE_EXECUTION_STATE);
            ExtensionWhitelist = NwbcConfiguration.Instance.GetChromiumSettingsValue<string[]>(CfgEnums.NWBC_CHROMIUM_FILE_EXECUTION_EXTENSIONS) ?? new string[0];
        }

        /// <summary>
        /// The name to save the file under in the folder (the download folder when null): the suggested one, or when a
        /// file of that name is there, the first free one of "(1) name", "(2) name", ...
        /// </summary>
        public string CheckAndAddFileNamePrefix(string suggestedFileName, string folder)
        {
            folder = folder ?? Settings.DownloadPath;
            string fileName = suggestedFileName;
            for (int i = 1; File.Exists(Path.Combine(folder, fileName)); i++)
            {
                fileName = "(" + i + ") " + suggestedFileName;
            }
            return fileName;
        }

        /// <summary>The full path of a file in the download folder.</summary>
        public static string GetDownloadPath(string fileName)
        {
            return Path.Combine(Settings.DownloadPath, fileName);
        }

        public static BrowserDownloadItem ConvertFromCefItem(DownloadItem item)
        {
            return new BrowserDownloadItem
            {
                Id = item.Id,
                Url = item.Url,
                OriginalUrl = item.OriginalUrl,
                SuggestedFileName = item.SuggestedFileName,
                FullPath = item.FullPath,
                MimeType = item.MimeType,
                TotalBytes = item.TotalBytes,
                ReceivedBytes = item.ReceivedBytes,
                PercentComplete = item.PercentComplete,
                CurrentSpeed = item.CurrentSpeed,
                StartTime = item.StartTime,
                EndTime = item.EndTime,
                IsInProgress = item.IsInProgress,
                IsComplete = item.IsComplete,
                IsCancelled = item.IsCancelled,
            };
        }

        /// <summary>Writes back what the host may change: the file name and the cancelling.</summary>
        public static void CopyToCefItem(BrowserDownloadItem item, DownloadItem cefItem)
        {
            cefItem.SuggestedFileName = item.SuggestedFileName;
            cefItem.IsCancelled = item.IsCancelled;
        }

        /// <summary>Whether the administrator lets the downloaded file be opened: execution on and its extension listed.</summary>
        public static bool IsExecutionEnabled(BrowserDownloadItem item)
        {
            if (StateEnableExecution != FeatureState.Enabled)
            {
                return false;
            }
            string extension = Path.GetExtension(item.FullPath ?? item.SuggestedFileName ?? "").TrimStart('.');
            return extension.Length > 0 && ExtensionWhitelist.Any(e => string.Equals(e.Trim().TrimStart('*').TrimStart('.'), extension, StringComparison.OrdinalIgnoreCase));
        }
    }
}
