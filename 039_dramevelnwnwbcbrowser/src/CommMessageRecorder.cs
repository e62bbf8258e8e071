namespace dramevel.nw.nwbc.browser
{
    using dramevel.nw.nwbc.util.trace;

    /// <summary>
    /// Records, while switched on (from the shell's debug menu), the messages a browser exchanges in a logon: each
    /// navigation started and completed and each page loaded, with the canvas it happened in, into the trace.
    /// </summary>
    public class CommMessageRecorder
    {
        public static readonly CommMessageRecorder Instance = new CommMessageRecorder();

        public bool IsEnabled { get; set; }

        public void OnBrowserNavigationStarting(object sender, INavigationStartingEventArgs e, string canvasDescription)
        {
            Record(canvasDescription, "navigation starting: ", e.NavigationData?.Url, e.TopLevel ? "" : " (frame)");
        }

        public void OnBrowserNavigationCompleted(object sender, IWebResourceEventArgs e, string canvasDescription)
        {
            Record(canvasDescription, "navigation completed: ", e.Url, e.TopLevel ? "" : " (frame)");
        }

        public void OnBrowserDocumentLoaded(object sender, IWebResourceEventArgs e, string document, string canvasDescription)
        {
            Record(canvasDescription, "document loaded: ", e.Url, " (", document?.Length ?? 0, " characters)\n", document);
        }

        private void Record(string canvasDescription, params object[] parts)
        {
            if (IsEnabled)
            {
                Log.Debug("[Communication] ", canvasDescription, " ", string.Concat(parts));
            }
        }
    }
}
