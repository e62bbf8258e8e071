/*
 * Tests that SapBrowser's state properties raise PropertyChanged, with the property's name, only
 * when a set changes the value. The derived test class fills every abstract member with an empty
 * body, a null or a fixed value, so only the base class's state handling runs.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using dramevel.nw.nwbc.browser;
using Xunit;

namespace NwbcBrowser.Tests
{
    public class SapBrowserTests
    {
        [Fact]
        public void StateSetters_RaisePropertyChangedOnlyOnChange()
        {
            var browser = new Browser();
            var changed = new List<string>();
            browser.PropertyChanged += (s, e) => changed.Add(e.PropertyName);

            // The second, identical report raises nothing, so each name appears only once in
            // changed.
            browser.Report("Title", "http://127.0.0.1/");
            browser.Report("Title", "http://127.0.0.1/");
            // These public setters notify after the two reported properties, in the order they are
            // set.
            browser.OpticalZoom = 150;
            browser.IgnoreScriptErrors = true;

            Assert.Equal(new[] { "DocumentTitle", "LocationUrl", "OpticalZoom", "IgnoreScriptErrors" }, changed);
            Assert.Equal("Title", browser.DocumentTitle);
            // The getters return the values that were set.
            Assert.Equal(150, browser.OpticalZoom);
        }

        /// <summary>An engine with no engine behind it: only what the base class holds.</summary>
        private class Browser : SapBrowser
        {
            /// <summary>
            /// Sets DocumentTitle before LocationUrl, which fixes the order of their two
            /// notifications.
            /// </summary>
            public void Report(string title, string url)
            {
                DocumentTitle = title;
                LocationUrl = url;
            }

            /// <summary>
            /// The members from here on return null, false or a fixed string, or do nothing; the
            /// test calls none of them directly.
            /// </summary>
            public override object ActiveX => null;
            public override string BrowserEngine => "none";
            public override string BrowserVersion => "0";
            public override bool CanGoBack => false;
            public override object Control => null;
            public override IWebDebugTools DebugTools => null;
            /// <summary>
            /// DisplayDeveloperTools and DpiScaleFactor are auto-properties and keep a set value,
            /// while the FontSize setter discards its value.
            /// </summary>
            public override bool DisplayDeveloperTools { get; set; }
            public override bool DisplaySearchBar => false;
            public override double DpiScaleFactor { get; set; }
            public override FontSize FontSize { set { } }
            public override object JavascriptObject => null;
            public override List<SearchFeatures> SearchFeatures => null;
            public override void Navigate(string urlString) { }
            public override void Navigate(INavigateData navData) { }
            public override void Refresh(bool completely) { }
            public override void Back() { }
            public override void Stop() { }
            public override void ExecuteScript(string script) { }
            public override IJavascriptResponse EvaluateScript(string name, object[] parameters) => null;
            /// <summary>
            /// These return null rather than a Task.
            /// </summary>
            public override Task<IJavascriptResponse> EvaluateScriptAsync(string name, object[] parameters) => null;
            public override IJavascriptResponse InvokeJsObjectMethod(object jsObject, string methodName, object[] methodParams) => null;
            public override Task<string> GetDocumentTextAsync() => null;
            public override void SetExternal(object windowExternal) { }
            public override void TryLeavePage(Action<bool> completedCallback) { }
            public override void Find(string searchText, List<MatchOptions> matchOptions, bool forward, bool findNext) { }
            public override void StopFinding() { }
#pragma warning disable 67
            public override event EventHandler<INavigationStartingEventArgs> NavigationStarting;
            public override event EventHandler<IWebResourceEventArgs> NavigationCompleted;
            public override event EventHandler<IDomContentLoadedEventArgs> DomContentLoaded;
            public override event EventHandler<INavigationFailedEventArgs> NavigationFailed;
            public override event EventHandler<INewWindowRequestedEventArgs> NewWindowRequested;
            public override event EventHandler<ICancellableEventArgs> Closing;
            public override event EventHandler<EventArgs> InstanceCrashed;
            public override event EventHandler<IRefreshEventArgs> UserRefresh;
            public override event EventHandler<EventArgs> UserNewWindow;
            public override event EventHandler<IFileDownloadEventArgs> FileDownload;
            public override event EventHandler<IWebResourceEventArgs> FaviconUrlChanged;
            public override event EventHandler<IWebResourceEventArgs> ScriptObjectAvailable;
            public override event EventHandler<IBasicAuthenticationRequestedEventArgs> BasicAuthenticationRequested;
            public override event EventHandler<IResourceDownloadEventArgs> ResourceDownloadStarting;
            public override event EventHandler<IResourceDownloadEventArgs> ResourceDownloaded;
            public override event EventHandler<ITabOutEventArgs> UserTabOut;
            public override event EventHandler<IOpenUrlWithTargetDispositionEventArgs> OpenUrlWithTargetDisposition;
            public override event EventHandler<ICertificateIssueEventArgs> CertificateIssue;
            public override event EventHandler<EventArgs> JsBeforeUnload;
            public override event EventHandler<ISearchMatchCountEventArgs> MatchCountChanged;
            public override event EventHandler<ISearchSelectionChangedEventArgs> SelectionChanged;
#pragma warning restore 67
        }
    }
}
