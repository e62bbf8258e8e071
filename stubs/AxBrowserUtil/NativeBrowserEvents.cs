// Stand-in for the ActiveX wrapper of BrowserUtil's NativeBrowser control: the event objects and
// handler types AxNativeBrowser raises (fields named after the native event parameters; the events it never raises
// carry no constructor).
using System;

namespace AxBrowserUtil
{
    public class INativeBrowserEvents_BeforeNavigate2Event
    {
        public object pDisp;
        public object uRL;
        public object flags;
        public object targetFrameName;
        public object postData;
        public object headers;
        public bool cancel;

        public INativeBrowserEvents_BeforeNavigate2Event(object pDisp, object uRL, object flags, object targetFrameName, object postData, object headers, bool cancel)
        {
            this.pDisp = pDisp;
            this.uRL = uRL;
            this.flags = flags;
            this.targetFrameName = targetFrameName;
            this.postData = postData;
            this.headers = headers;
            this.cancel = cancel;
        }
    }

    public class INativeBrowserEvents_NavigateComplete2Event
    {
        public object pDisp;
        public object uRL;

        public INativeBrowserEvents_NavigateComplete2Event(object pDisp, object uRL)
        {
            this.pDisp = pDisp;
            this.uRL = uRL;
        }
    }

    public class INativeBrowserEvents_DocumentCompleteEvent
    {
        public object pDisp;
        public object uRL;

        public INativeBrowserEvents_DocumentCompleteEvent(object pDisp, object uRL)
        {
            this.pDisp = pDisp;
            this.uRL = uRL;
        }
    }

    public class INativeBrowserEvents_NavigateErrorEvent
    {
        public object pDisp;
        public object uRL;
        public object frame;
        public object statusCode;
        public bool cancel;

        public INativeBrowserEvents_NavigateErrorEvent(object pDisp, object uRL, object frame, object statusCode, bool cancel)
        {
            this.pDisp = pDisp;
            this.uRL = uRL;
            this.frame = frame;
            this.statusCode = statusCode;
            this.cancel = cancel;
        }
    }

    public class INativeBrowserEvents_NewWindow3Event
    {
        public object ppDisp;
        public bool cancel;
        public uint dwFlags;
        public string bstrUrlContext;
        public string bstrUrl;
    }

    public class INativeBrowserEvents_FileDownloadEvent
    {
        public bool activeDocument;
        public bool cancel;
    }

    public class INativeBrowserEvents_TitleChangeEvent
    {
        public string text;

        public INativeBrowserEvents_TitleChangeEvent(string text)
        {
            this.text = text;
        }
    }

    public class INativeBrowserEvents_SetSecureLockIconEvent
    {
        public int secureLockIcon;

        public INativeBrowserEvents_SetSecureLockIconEvent(int secureLockIcon)
        {
            this.secureLockIcon = secureLockIcon;
        }
    }

    public class INativeBrowserEvents_WindowClosingEvent
    {
        public bool isChildWindow;
        public bool cancel;
    }

    public class INativeBrowserEvents_OnScriptErrorEvent
    {
        public object[] pVal;
    }

    public class INativeBrowserEvents_CommandStateChangeEvent
    {
        public int command;
        public bool enable;

        public INativeBrowserEvents_CommandStateChangeEvent(int command, bool enable)
        {
            this.command = command;
            this.enable = enable;
        }
    }

    public class INativeBrowserEvents_PrivacyImpactedStateChangeEvent
    {
        public bool bImpacted;
    }

    /// <summary>The data of the document events (OnDocumentKeyup, OnDocumentMouseup, OnDocumentClick): the event object.</summary>
    public class INativeBrowserEvents_OnDocumentEvent
    {
        public object pEvtObj;

        public INativeBrowserEvents_OnDocumentEvent(object pEvtObj)
        {
            this.pEvtObj = pEvtObj;
        }
    }

    public delegate void INativeBrowserEvents_BeforeNavigate2EventHandler(object sender, INativeBrowserEvents_BeforeNavigate2Event e);
    public delegate void INativeBrowserEvents_NavigateComplete2EventHandler(object sender, INativeBrowserEvents_NavigateComplete2Event e);
    public delegate void INativeBrowserEvents_DocumentCompleteEventHandler(object sender, INativeBrowserEvents_DocumentCompleteEvent e);
    public delegate void INativeBrowserEvents_NavigateErrorEventHandler(object sender, INativeBrowserEvents_NavigateErrorEvent e);
    public delegate void INativeBrowserEvents_NewWindow3EventHandler(object sender, INativeBrowserEvents_NewWindow3Event e);
    public delegate void INativeBrowserEvents_FileDownloadEventHandler(object sender, INativeBrowserEvents_FileDownloadEvent e);
    public delegate void INativeBrowserEvents_TitleChangeEventHandler(object sender, INativeBrowserEvents_TitleChangeEvent e);
    public delegate void INativeBrowserEvents_SetSecureLockIconEventHandler(object sender, INativeBrowserEvents_SetSecureLockIconEvent e);
    public delegate void INativeBrowserEvents_WindowClosingEventHandler(object sender, INativeBrowserEvents_WindowClosingEvent e);
    public delegate void INativeBrowserEvents_OnScriptErrorEventHandler(object sender, INativeBrowserEvents_OnScriptErrorEvent e);
    public delegate void INativeBrowserEvents_CommandStateChangeEventHandler(object sender, INativeBrowserEvents_CommandStateChangeEvent e);
    public delegate void INativeBrowserEvents_PrivacyImpactedStateChangeEventHandler(object sender, INativeBrowserEvents_PrivacyImpactedStateChangeEvent e);
    public delegate void INativeBrowserEvents_OnDocumentEventHandler(object sender, INativeBrowserEvents_OnDocumentEvent e);
}
