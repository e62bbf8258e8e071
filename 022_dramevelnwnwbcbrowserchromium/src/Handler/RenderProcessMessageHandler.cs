using CefSharp;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;
using System;
using System.Text;

namespace dramevel.nw.nwbc.browser.chromium.Handler
{
    /// <summary>
    /// Class to handle events related to v8 and processjs messages in browser.
    /// Events are raised on the render process thread.
    /// </summary>
    public class RenderProcessMessageHandler : IRenderProcessMessageHandler
    {
        /// <summary>
        /// context created is used to set the default method raised on the ContextCreated event
        /// </summary>
        public Action<IWebBrowser, IFrame> ContextCreated;

        /// <summary>
        /// called when a new V8 javascript context has been created for given frame.
        /// </summary>
        /// <param name="browserControl">Control that raised the event.</param>
        /// <param name="browser">Browser object</param>
        /// <param name="frame">frame object. On main frame IsMain<see cref="IFrame.IsMain"/> property
        /// returns true.</param>
        public void OnContextCreated(IWebBrowser browserControl, IBrowser browser, IFrame frame)
        {
            // Only the main frame's context is reported; iframe contexts are ignored.
            if (frame.IsMain)
            {
                ContextCreated?.Invoke(browserControl, frame);
            }
        }

        /// <summary>
        /// called when a V8 context will be released.
        /// </summary>
        /// <param name="browserControl">Control that raised the event.</param>
        /// <param name="browser">Browser object</param>
        /// <param name="frame">frame object: On main frame IsMain<see cref="IFrame.IsMain"/> property
        /// returns true.</param>
        public void OnContextReleased(IWebBrowser browserControl, IBrowser browser, IFrame frame)
        {

        }

        /// <summary>
        /// called when a new node in the frame has been focused.
        /// </summary>
        /// <param name="browserControl">Control that raised the event.</param>
        /// <param name="browser">Browser object</param>
        /// <param name="frame">frame object: On main frame IsMain<see cref="IFrame.IsMain"/> property
        /// returns true.</param>
        /// <param name="node">the focused node</param>
        public void OnFocusedNodeChanged(IWebBrowser browserControl, IBrowser browser, IFrame frame, IDomNode node)
        {

        }

        /// <summary>
        /// called for an uncaught JavaScript exception in a frame. The exception is logged with its stack trace.
        /// </summary>
        /// <param name="browserControl">Control that raised the event.</param>
        /// <param name="browser">Browser object</param>
        /// <param name="frame">frame object: On main frame IsMain<see cref="IFrame.IsMain"/> property
        /// returns true.</param>
        /// <param name="exception">the emitted exception.</param>
        public void OnUncaughtException(IWebBrowser browserControl, IBrowser browser, IFrame frame, JavascriptException exception)
        {
            StringBuilder traceText = new StringBuilder();
            // Each frame becomes one line, for example "Source: a.js; Function: f; Line: 3;
            // Column: 7".
            foreach (JavascriptStackFrame stackFrame in exception.StackTrace)
            {
                traceText.AppendLine("Source: " + stackFrame.SourceName + "; Function: " + stackFrame.FunctionName
                    + "; Line: " + stackFrame.LineNumber + "; Column: " + stackFrame.ColumnNumber);
            }

            string stackTrace = traceText.ToString();
            // One tab character, used to indent the stack lines under the message.
            string padding = "".PadRight(1, '\t');
            string message = exception.Message;
            // Indents every line after the first; the final line ending gets a trailing tab.
            stackTrace = stackTrace.Replace(Environment.NewLine, Environment.NewLine + padding);
            message += "\n" + padding;
            message += stackTrace;
            // The exception is created only to carry the text to the logger and is never thrown.
            Exception ex = new Exception(message);
            Log<Ambits.Chrome>.LogException(ex, "UncaughtException from CEF frame with the URL: " + frame.Url);
        }
    }
}
