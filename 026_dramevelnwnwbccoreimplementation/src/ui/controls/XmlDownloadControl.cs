using System;
using System.Net;
using System.Threading.Tasks;
using System.Windows.Forms;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// The content of the XML download window (a Windows Forms control): it fetches an XML document
    /// (a landscape or configuration file) with the user's credentials and shows the state; the
    /// window closes when the download ends or is cancelled.
    /// </summary>
    public class XmlDownloadControl : UserControl
    {
        private readonly Label _status = new Label { Dock = DockStyle.Fill, TextAlign = System.Drawing.ContentAlignment.MiddleCenter };
        private WebClient _client;

        public XmlDownloadControl()
        {
            Controls.Add(_status);
        }

        /// <summary>Scale of the window's DPI, used for the font of the state text.</summary>
        public double DpiScaleFactor { get; set; } = 1.0;

        /// <summary>Title of the window; a failed download is reported under it.</summary>
        public string WindowTitle { get; set; }

        public void CreateBrowser()
        {
            _client = new WebClient { UseDefaultCredentials = true, Encoding = System.Text.Encoding.UTF8 };
            _status.Font = new System.Drawing.Font(_status.Font.FontFamily, (float)(9 * DpiScaleFactor));
        }

        public void DestroyBrowser()
        {
            _client?.Dispose();
            _client = null;
        }

        public void CancelDownload() => _client?.CancelAsync();

        /// <summary>The document at the URL; null when the download fails or is cancelled.</summary>
        public async Task<string> DownloadXml(string url)
        {
            if (_client == null)
            {
                CreateBrowser();
            }

            _status.Text = url;
            try
            {
                // The logon's session cookies go along, as with the shell's other requests to the system.
                string cookies = Connection.GetStoredCookies(url).AsCookieString();
                if (cookies != null)
                {
                    _client.Headers[HttpRequestHeader.Cookie] = cookies;
                }

                return await _client.DownloadStringTaskAsync(new Uri(url));
            }
            catch (Exception e) when (e is WebException || e is UriFormatException || e is InvalidOperationException)
            {
                Log.LogException(e, "XML download failed: " + url);
                if (!(e is WebException webException && webException.Status == WebExceptionStatus.RequestCanceled))
                {
                    MessageBox.Show(this, Translation.Get(NwbcTextID.SH_INVALID_URL_MSG) + "\n" + url, WindowTitle);
                }

                return null;
            }
        }
    }
}
