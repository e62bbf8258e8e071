// Stand-in for CefSharp: the browser, frame, request and response objects the stand-in engine hands to handlers, and the
// callbacks through which a handler answers (at once or later, from any thread).
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using CefSharp.WinForms;

namespace CefSharp
{
    internal class Browser : IBrowser, IBrowserHost
    {
        public const string DevToolsUrl = "devtools://devtools/inspector.html";

        public Browser(ChromiumWebBrowser owner, string url = "")
        {
            Owner = owner;
            MainFrame = new Frame(this, true, 1) { Url = url };
        }

        public ChromiumWebBrowser Owner { get; }
        public Frame MainFrame { get; }
        IFrame IBrowser.MainFrame => MainFrame;
        public bool IsDisposed { get; set; }
        public bool IsLoading { get; set; }
        public bool IsPopup { get; set; }
        public CefState AccessibilityState { get; private set; }

        public void CloseBrowser(bool forceClose) => Owner.CloseBrowser(forceClose);

        public void StopLoad() => Owner.Stop();

        public void ShowDevTools() => Owner.ShowDevTools();

        /// <summary>
        /// Only records the state: no accessibility tree is built, whereas CEF turns its renderer
        /// accessibility on or off.
        /// </summary>
        public void SetAccessibilityState(CefState accessibilityState)
        {
            AccessibilityState = accessibilityState;
        }
    }

    internal class Frame : IFrame
    {
        private readonly Browser _browser;

        public Frame(Browser browser, bool isMain, long identifier)
        {
            _browser = browser;
            IsMain = isMain;
            Identifier = identifier;
        }

        public bool IsMain { get; }
        /// <summary>
        /// Follows only the browser's disposal, whereas in CEF a frame also becomes invalid once it
        /// is removed from the page, such as a subframe after navigating away.
        /// </summary>
        public bool IsValid => !_browser.IsDisposed;
        public string Url { get; set; } = "";
        public long Identifier { get; }
        public string Text { get; set; } = "";

        public IRequest CreateRequest() => new Request();

        public void LoadRequest(IRequest request) => _browser.Owner.LoadRequest((Request)request);

        /// <summary>
        /// Hands back the stored Text at once, whereas CefSharp asks the renderer for the frame's
        /// current text.
        /// </summary>
        public Task<string> GetTextAsync() => Task.FromResult(Text);
    }

    internal class Request : IRequest
    {
        public string Url { get; set; } = "";
        public string Method { get; set; } = "GET";
        public NameValueCollection Headers { get; set; } = new NameValueCollection();
        public ResourceType ResourceType { get; set; }
        public IPostData PostData { get; } = new PostData();

        public byte[] Body => PostData.Elements.SelectMany(e => e.Bytes ?? new byte[0]).ToArray();
    }

    internal class PostData : IPostData
    {
        public IList<IPostDataElement> Elements { get; } = new List<IPostDataElement>();

        public void AddData(string data, Encoding encoding)
        {
            Elements.Add(new PostDataElement((encoding ?? Encoding.UTF8).GetBytes(data)));
        }
    }

    internal class PostDataElement : IPostDataElement
    {
        public PostDataElement(byte[] bytes) { Bytes = bytes; }
        public PostDataElementType Type => PostDataElementType.Bytes;
        public byte[] Bytes { get; }
    }

    internal class Response : IResponse
    {
        public int StatusCode { get; set; }
        public string StatusText { get; set; } = "";
        public string MimeType { get; set; } = "";
        public NameValueCollection ResponseHeaders { get; } = new NameValueCollection();
    }

    internal class SslInfo : ISslInfo
    {
        public SslInfo(CertStatus certStatus) { CertStatus = certStatus; }
        public CertStatus CertStatus { get; }
    }

    /// <summary>
    /// One answer of a handler: continued (with its values), cancelled or dropped (disposed). The engine waits for it
    /// while the navigation that asked is still current.
    /// </summary>
    internal class Answer : ICallback, IRequestCallback, IAuthCallback, IBeforeDownloadCallback, IDownloadItemCallback, IJsDialogCallback
    {
        private readonly ManualResetEventSlim _given = new ManualResetEventSlim();

        public bool Allowed { get; private set; }
        public bool Cancelled { get; private set; }
        public bool IsDisposed { get; private set; }
        public string User { get; private set; }
        public string Password { get; private set; }
        public string DownloadPath { get; private set; }

        public void Continue() => Give(true);
        public void Continue(bool allow) => Give(allow);
        /// <summary>
        /// userInput is dropped, so an answered JavaScript prompt returns no typed text to the
        /// page, unlike CEF, which passes it on.
        /// </summary>
        public void Continue(bool success, string userInput) => Give(success);

        public void Continue(string username, string password)
        {
            User = username;
            Password = password;
            Give(true);
        }

        /// <summary>
        /// showDialog is ignored, so no save dialog appears, whereas CEF shows one when it is true.
        /// </summary>
        public void Continue(string downloadPath, bool showDialog)
        {
            DownloadPath = downloadPath ?? "";
            Give(true);
        }

        public void Cancel()
        {
            Cancelled = true;
            Give(false);
        }

        public void Dispose()
        {
            IsDisposed = true;
            _given.Set();
        }

        /// <summary>True once the handler allowed; false when it refused, dropped the callback or the wait was given up.</summary>
        public bool WaitAllowed(Func<bool> stillWanted)
        {
            while (!_given.Wait(50))
            {
                if (!stillWanted())
                {
                    return false;
                }
            }
            return Allowed;
        }

        private void Give(bool allowed)
        {
            if (!_given.IsSet)
            {
                Allowed = allowed;
                _given.Set();
            }
        }
    }

    internal class PopupFeatures : IPopupFeatures
    {
        public int X { get; set; }
        public bool XSet { get; set; }
        public int Y { get; set; }
        public bool YSet { get; set; }
        public int Width { get; set; }
        public bool WidthSet { get; set; }
        public int Height { get; set; }
        public bool HeightSet { get; set; }
        public bool MenuBarVisible { get; set; } = true;
        public bool StatusBarVisible { get; set; } = true;
        public bool ToolBarVisible { get; set; } = true;
        public bool ScrollbarsVisible { get; set; } = true;
    }

    internal class WindowInfo : IWindowInfo
    {
        public int X { get; set; }
        public int Y { get; set; }
        public int Width { get; set; }
        public int Height { get; set; }
        public uint Style { get; set; }
        public uint ExStyle { get; set; }
        public bool WindowlessRenderingEnabled { get; set; }
        public IntPtr ParentWindowHandle { get; set; }

        public void SetAsChild(IntPtr parentHandle, int left, int top, int right, int bottom)
        {
            ParentWindowHandle = parentHandle;
            X = left;
            Y = top;
            Width = right - left;
            Height = bottom - top;
        }
    }

    internal class BrowserSettings : IBrowserSettings
    {
        public CefState ImageLoading { get; set; }
        public CefState Javascript { get; set; }
        public int DefaultFontSize { get; set; }
    }

    internal class MenuModel : IMenuModel
    {
        /// <summary>Menu entries in order; a separator has no label.</summary>
        public List<KeyValuePair<CefMenuCommand, string>> Items { get; } = new List<KeyValuePair<CefMenuCommand, string>>();

        public bool Clear()
        {
            Items.Clear();
            return true;
        }

        public bool AddSeparator() => InsertSeparatorAt(Items.Count);

        public bool AddItem(CefMenuCommand commandId, string label) => InsertItemAt(Items.Count, commandId, label);

        public int GetIndexOf(CefMenuCommand commandId) => Items.FindIndex(i => i.Value != null && i.Key == commandId);

        public bool InsertItemAt(int index, CefMenuCommand commandId, string label)
        {
            Items.Insert(index, new KeyValuePair<CefMenuCommand, string>(commandId, label ?? ""));
            return true;
        }

        public bool InsertSeparatorAt(int index)
        {
            Items.Insert(index, new KeyValuePair<CefMenuCommand, string>(CefMenuCommand.NotFound, null));
            return true;
        }
    }

    internal class ContextMenuParams : IContextMenuParams
    {
        public ContextMenuType TypeFlags { get; set; }
        public string LinkUrl { get; set; } = "";
        public ContextMenuMediaType MediaType { get; set; }
        public string SourceUrl { get; set; } = "";
    }

    internal class JavascriptObjectRepository : IJavascriptObjectRepository
    {
        /// <summary>The object pages reach as window.external (once a script engine runs them).</summary>
        public object ChromeExternalProxy { get; private set; }

        public void RegisterChromeExternalProxy(object proxy)
        {
            ChromeExternalProxy = proxy;
        }
    }
}
