// Stand-in for CefSharp: the enums, structs, event arguments and data classes its callers name. Only the names and
// members the callers use (or the stand-in engine fills in) are here; the numbers of CefErrorCode are the network error
// numbers Chromium reports.
using System;
using System.Collections.Generic;

namespace CefSharp
{
    public enum CefState { Default, Enabled, Disabled }

    public enum LogSeverity { Default, Verbose, Info, Warning, Error, Disable }

    /// <summary>
    /// Favicon is 5 here because the members between Image and Favicon are left out; CefSharp
    /// numbers it 12, so only the names match.
    /// </summary>
    public enum ResourceType { MainFrame, SubFrame, Stylesheet, Script, Image, Favicon }

    public enum CefReturnValue { Cancel, Continue }

    public enum FilterStatus { NeedMoreData, Done, Error }

    /// <summary>
    /// IoPending, which CefSharp has between Success and Canceled, is absent, so Canceled is 2 and
    /// Failed 3 here, against 3 and 4 in CefSharp.
    /// </summary>
    public enum UrlRequestStatus { Unknown, Success, Canceled, Failed }

    /// <summary>
    /// SingletonTab is absent after CurrentTab, so NewForegroundTab through NewWindow are 2 to 5
    /// here, one less than in CefSharp.
    /// </summary>
    public enum WindowOpenDisposition { Unknown, CurrentTab, NewForegroundTab, NewBackgroundTab, NewPopup, NewWindow }

    public enum CefErrorCode
    {
        None = 0, Failed = -2, Aborted = -3, FileNotFound = -6, TimedOut = -7, ConnectionRefused = -102,
        NameNotResolved = -105, CertCommonNameInvalid = -200, CertDateInvalid = -201, CertAuthorityInvalid = -202,
        CertInvalid = -207, UnknownUrlScheme = -302
    }

    /// <summary>
    /// Revoked is 16 and Invalid 32 in this stub, while CEF's certificate status flags put them at
    /// 64 and 128.
    /// </summary>
    [Flags]
    public enum CertStatus : uint
    {
        None = 0, CommonNameInvalid = 1, DateInvalid = 2, AuthorityInvalid = 4, Revoked = 16, Invalid = 32
    }

    public enum CefTerminationStatus { AbnormalTermination, ProcessWasKilled, ProcessCrashed }

    [Flags]
    public enum ContextMenuType { None = 0, Page = 1, Frame = 2, Link = 4, Media = 8 }

    public enum ContextMenuMediaType { None, Image }

    /// <summary>
    /// StopLoad is 103 and ViewSource 104 here, while CefSharp uses 103 for ReloadNoCache, 104 for
    /// StopLoad and 132 for ViewSource.
    /// </summary>
    public enum CefMenuCommand { NotFound = -1, Back = 100, Forward = 101, Reload = 102, StopLoad = 103, ViewSource = 104 }

    [Flags]
    public enum CefEventFlags { None = 0, ShiftDown = 2, ControlDown = 4, AltDown = 8 }

    public enum KeyType { RawKeyDown, KeyDown, KeyUp, Char }

    public enum CefFocusSource { FocusSourceNavigation, FocusSourceSystem }

    public enum CefJsDialogType { Alert, Confirm, Prompt }

    public enum PluginPolicy { Allow, DetectImportant, Block, Disable }

    public enum PostDataElementType { Empty, Bytes, File }

    /// <summary>Result of a script run. The stand-in has no script engine, so Success is false and Message says so.</summary>
    public class JavascriptResponse
    {
        public bool Success { get; set; }
        public object Result { get; set; }
        public string Message { get; set; }
    }

    public class JavascriptException
    {
        public string Message { get; set; }
        public IList<JavascriptStackFrame> StackTrace { get; set; } = new List<JavascriptStackFrame>();
    }

    public class JavascriptStackFrame
    {
        public string SourceName { get; set; }
        public string FunctionName { get; set; }
        public int LineNumber { get; set; }
        public int ColumnNumber { get; set; }
    }

    /// <summary>One cookie of the browser's cookie store.</summary>
    public class Cookie
    {
        public string Name { get; set; }
        public string Value { get; set; }
        public string Domain { get; set; }
        public string Path { get; set; }
        public bool Secure { get; set; }
        public bool HttpOnly { get; set; }
        public DateTime? Expires { get; set; }
        public DateTime Creation { get; set; }
    }

    /// <summary>State of one download; the host may change the file name and mark it cancelled.</summary>
    public class DownloadItem
    {
        public int Id { get; set; }
        public bool IsValid { get; set; }
        public bool IsInProgress { get; set; }
        public bool IsComplete { get; set; }
        public bool IsCancelled { get; set; }
        public long CurrentSpeed { get; set; }
        public int PercentComplete { get; set; }
        public long TotalBytes { get; set; }
        public long ReceivedBytes { get; set; }
        public DateTime? StartTime { get; set; }
        public DateTime? EndTime { get; set; }
        public string FullPath { get; set; }
        public string Url { get; set; }
        public string OriginalUrl { get; set; }
        public string SuggestedFileName { get; set; }
        public string ContentDisposition { get; set; }
        public string MimeType { get; set; }
    }

    public class WebPluginInfo
    {
    }

    public class IsBrowserInitializedChangedEventArgs : EventArgs
    {
        public IsBrowserInitializedChangedEventArgs(bool isBrowserInitialized) { IsBrowserInitialized = isBrowserInitialized; }
        public bool IsBrowserInitialized { get; }
    }

    public class AddressChangedEventArgs : EventArgs
    {
        public AddressChangedEventArgs(IBrowser browser, string address) { Browser = browser; Address = address; }
        public IBrowser Browser { get; }
        public string Address { get; }
    }

    public class TitleChangedEventArgs : EventArgs
    {
        public TitleChangedEventArgs(string title) { Title = title; }
        public string Title { get; }
    }

    public class LoadingStateChangedEventArgs : EventArgs
    {
        public LoadingStateChangedEventArgs(IBrowser browser, bool canGoBack, bool canGoForward, bool isLoading)
        {
            Browser = browser; CanGoBack = canGoBack; CanGoForward = canGoForward; IsLoading = isLoading;
        }
        public IBrowser Browser { get; }
        public bool CanGoBack { get; }
        public bool CanGoForward { get; }
        public bool IsLoading { get; }
    }

    public class FrameLoadStartEventArgs : EventArgs
    {
        public FrameLoadStartEventArgs(IBrowser browser, IFrame frame) { Browser = browser; Frame = frame; Url = frame.Url; }
        public IBrowser Browser { get; }
        public IFrame Frame { get; }
        public string Url { get; }
    }

    public class FrameLoadEndEventArgs : EventArgs
    {
        public FrameLoadEndEventArgs(IBrowser browser, IFrame frame, int httpStatusCode)
        {
            Browser = browser; Frame = frame; Url = frame.Url; HttpStatusCode = httpStatusCode;
        }
        public IBrowser Browser { get; }
        public IFrame Frame { get; }
        public string Url { get; }
        public int HttpStatusCode { get; }
    }

    public class LoadErrorEventArgs : EventArgs
    {
        public LoadErrorEventArgs(IBrowser browser, IFrame frame, CefErrorCode errorCode, string errorText, string failedUrl)
        {
            Browser = browser; Frame = frame; ErrorCode = errorCode; ErrorText = errorText; FailedUrl = failedUrl;
        }
        public IBrowser Browser { get; }
        public IFrame Frame { get; }
        public CefErrorCode ErrorCode { get; }
        public string ErrorText { get; }
        public string FailedUrl { get; }
    }

    public class StatusMessageEventArgs : EventArgs
    {
    }

    public class ConsoleMessageEventArgs : EventArgs
    {
    }
}

namespace CefSharp.Enums
{
    /// <summary>
    /// Hand is 1 here because Cross is left out; CefSharp's CursorType gives Hand the value 2.
    /// </summary>
    public enum CursorType { Pointer, Hand }
}

namespace CefSharp.Structs
{
    public struct Rect
    {
        public Rect(int x, int y, int width, int height) { X = x; Y = y; Width = width; Height = height; }
        public int X { get; }
        public int Y { get; }
        public int Width { get; }
        public int Height { get; }
    }

    public struct Size
    {
        public Size(int width, int height) { Width = width; Height = height; }
        public int Width { get; }
        public int Height { get; }
    }

    public struct CursorInfo
    {
    }
}

namespace CefSharp.ModelBinding
{
    /// <summary>Named by a caller's using directive only; nothing in it is called.</summary>
    internal static class NamespaceMarker
    {
    }
}
