/*
 * Each class copies one native browser event's arguments into get-only properties in its
 * constructor, so a handler sees the values exactly as the raiser passed them. Most of these stay
 * typed as object, and a handler must cast them itself. The few settable members are how a
 * handler's answer travels back: it writes them on the same instance, and whoever raised the event
 * can read them once the handlers return.
 */
namespace dramevel.nw.nwbc.browser.events
{
    using System;

    // The event data of the IE-style browser surface (browser.api.IWebBrowserCtrl): the native browser's events
    // (DWebBrowserEvents2 style) as plain data; a handler may set Cancel, ActiveDocument or PPDisp.

    public class beforeNavigate2EventArgs : EventArgs
    {
        public beforeNavigate2EventArgs(object pDisp, object url, object flags, object targetFrameName, object postData, object headers)
        {
            PPDisp = pDisp;
            Url = url;
            Flags = flags;
            TargetFrameName = targetFrameName;
            PostData = postData;
            Headers = headers;
        }

        public object PPDisp { get; }
        public object Url { get; }
        public object Flags { get; }
        public object TargetFrameName { get; }
        public object PostData { get; }
        public object Headers { get; }
        /// <summary>
        /// The constructor never sets Cancel, so it starts false, and a handler sets it to true to
        /// leave a veto on this instance.
        /// </summary>
        public bool Cancel { get; set; }
    }

    public class navigateComplete2EventArgs : EventArgs
    {
        public navigateComplete2EventArgs(object pDisp, object url)
        {
            PPDisp = pDisp;
            Url = url;
        }

        public object PPDisp { get; }
        public object Url { get; }
    }

    public class documentCompleteEventArgs : EventArgs
    {
        public documentCompleteEventArgs(object pDisp, object url)
        {
            PPDisp = pDisp;
            Url = url;
        }

        public object PPDisp { get; }
        public object Url { get; }
    }

    public class navigateErrorEventArgs : EventArgs
    {
        public navigateErrorEventArgs(object pDisp, object url, object frame, object statusCode)
        {
            PPDisp = pDisp;
            Url = url;
            Frame = frame;
            StatusCode = statusCode;
        }

        public object PPDisp { get; }
        public object Url { get; }
        public object Frame { get; }
        /// <summary>
        /// The status code is kept as the object it arrived as; reading it as a number needs a cast
        /// by the handler.
        /// </summary>
        public object StatusCode { get; }
        public bool Cancel { get; set; }
    }

    public class newWindow3EventArgs : EventArgs
    {
        /// <summary>
        /// PPDisp starts as the browser object the event came with; if no handler replaces it, that
        /// same object is what the raiser finds afterwards.
        /// </summary>
        public newWindow3EventArgs(object pDisp, uint flags, string urlContext, string url)
        {
            PPDisp = pDisp;
            Flags = flags;
            UrlContext = urlContext;
            Url = url;
        }

        /// <summary>The browser object the new window is to load in (a handler sets it).</summary>
        public object PPDisp { get; set; }
        public uint Flags { get; }
        public string UrlContext { get; }
        public string Url { get; }
        public bool Cancel { get; set; }
    }

    public class fileDownloadEventArgs : EventArgs
    {
        public fileDownloadEventArgs(bool activeDocument)
        {
            ActiveDocument = activeDocument;
        }

        /// <summary>
        /// ActiveDocument starts with the value the constructor got, and a handler may overwrite it
        /// in place like Cancel.
        /// </summary>
        public bool ActiveDocument { get; set; }
        public bool Cancel { get; set; }
    }

    public class titleChangeEventArgs : EventArgs
    {
        public titleChangeEventArgs(string text)
        {
            Text = text;
        }

        public string Text { get; }
    }

    public class setSecureLockIconEventArgs : EventArgs
    {
        public setSecureLockIconEventArgs(int secureLockIcon)
        {
            SecureLockIcon = secureLockIcon;
        }

        public int SecureLockIcon { get; }
    }

    public class windowClosingEventArgs : EventArgs
    {
        public windowClosingEventArgs(bool isChildWindow)
        {
            IsChildWindow = isChildWindow;
        }

        public bool IsChildWindow { get; }
        public bool Cancel { get; set; }
    }

    public class onScriptErrorEventArgs : EventArgs
    {
        public onScriptErrorEventArgs(object[] val)
        {
            // The array is stored by reference, not copied; a handler reads it in steps of two, so
            // a six-item array holds three name and value pairs.
            Val = val;
        }

        /// <summary>The error's items as alternating names and values.</summary>
        public object[] Val { get; }
    }

    public class privacyImpactedStateChangeEventArgs : EventArgs
    {
        public privacyImpactedStateChangeEventArgs(bool impacted)
        {
            Impacted = impacted;
        }

        public bool Impacted { get; }
    }

    public class onUserZoomChangedEventArgs : EventArgs
    {
        public onUserZoomChangedEventArgs(int zoom)
        {
            Zoom = zoom;
        }

        public int Zoom { get; }
    }

    /// <summary>A DOM event of the shown document (key up, mouse up, click): the engine's event object.</summary>
    public class MSHtmlEventArgs : EventArgs
    {
        public MSHtmlEventArgs(object eventObj)
        {
            EventObj = eventObj;
        }

        /// <summary>
        /// The event object is kept untyped; any interface cast is left to the handler.
        /// </summary>
        public object EventObj { get; }
    }
}
