/*
 * Tracks one GUI session from the callbacks the environment sends through the listener interface.
 * Creation and request-ended events copy the screen fields into properties through ReadScreen,
 * which also refreshes the status bar message and rebuilds the status bar info. Creation failures
 * and message updates refresh only the message. State moves between request started, response
 * processed and destroyed, but the request events leave a pending back key untouched. Several
 * callbacks are virtual with empty bodies and change nothing here.
 */
using System;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.pipelib.NamedPipes.Utils;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.sapgui_com.api
{
    /// <summary>
    /// One GUI session as the environment reports it: the events keep its current screen (transaction,
    /// program, screen number, host, client, title), its status bar message and status bar info, and
    /// its state. Subclasses add their handling on top and call the base first.
    /// </summary>
    public class SapguiSession : ISapGuiSession, ISessionListener
    {
        /// <summary>
        /// Starts as RESPONSE_PROCESSED, so before any request event arrives the session reports a
        /// finished response.
        /// </summary>
        private StateT _state = StateT.RESPONSE_PROCESSED;

        public SapguiSession(string sessionId)
        {
            // A null id becomes an empty string. OnEventSessionCreated later overwrites it with
            // the id carried by the event.
            SessionId = sessionId ?? "";
        }

        public string SessionId { get; internal set; }

        public SessionId SessionIdObject { get; set; }

        public StateT State => _state;

        /// <summary>
        /// Writes without any check. No event handler here ever sets BACK_KEY_PENDING, so that
        /// state can only come in through this method.
        /// </summary>
        public void SetState(StateT state)
        {
            _state = state;
        }

        public string CurrentTransaction { get; protected set; }
        public string CurrentProgram { get; protected set; }
        public int CurrentScreenNo { get; protected set; }
        public string CurrentHost { get; protected set; }
        public string CurrentClient { get; protected set; }
        public string CurrentTitle { get; protected set; }
        public string CurrentTitlePrefix { get; protected set; }

        /// <summary>The last status bar message; null when the status bar is empty.</summary>
        public SessionMessage CurrentSessionMessage { get; protected set; }

        public SapGuiStatusBarInfo StatusBarInfo { get; protected set; }

        public SapGuiScriptingState ScriptingState { get; protected set; } = SapGuiScriptingState.SCRIPTING_NONE;

        public bool IsModal { get; protected set; }

        public IntPtr MainFrameWindowHandle { get; protected set; }

        public KeyDef[] SubscribedHotkeys { get; private set; } = new KeyDef[0];

        public void SubscribeToHotkeys(KeyDef[] hotKeys)
        {
            // Passing null clears the subscription to an empty array, so SubscribedHotkeys never
            // returns null.
            SubscribedHotkeys = hotKeys ?? new KeyDef[0];
        }

        /// <summary>
        /// Keeps the host session for reuse instead of closing it, when the environment has no cached
        /// session for the same system, client and user yet.
        /// </summary>
        public bool AddSessionToCacheIfNecessary()
        {
            // With no environment instance the null-conditional yields null, and comparing with
            // true turns that into false.
            return SapguiEnvironment.INSTANCE?.AddToCache(this) == true;
        }

        public virtual void OnEventSessionCreated(string sessionId, ISapguiEvent msg, IntPtr hWndMainFrame)
        {
            Log.Debug("SapguiSession created: ", sessionId);
            SessionId = sessionId;
            MainFrameWindowHandle = hWndMainFrame;
            // The created event carries the first screen, so the properties and status bar info
            // are filled here before any request ends.
            ReadScreen(msg);
        }

        public virtual void OnEventSessionCreatedFailed(string sessionId, ISapguiEvent msg, IntPtr hWndMainFrame, HRESULT.T hr)
        {
            Log.Warn("SapguiSession could not be created: ", sessionId, " ", hr);
            // A failed creation marks the session destroyed at once. Only the message is read, so
            // the screen fields keep their earlier values.
            _state = StateT.DESTROYED;
            ReadMessage(msg);
        }

        public virtual void OnEventSessionDestroyed(string sessionId, HRESULT.T hr)
        {
            // A failed destroy leaves the state as it was, so the session is not reported as
            // destroyed.
            if (HRESULT.SUCCEEDED(hr))
            {
                _state = StateT.DESTROYED;
            }
        }

        public virtual void OnEventRequestStarted(string sessionId, ISapguiEvent msg)
        {
            // A pending back key stays pending over the round trip it started.
            if (_state != StateT.BACK_KEY_PENDING)
            {
                _state = StateT.REQUEST_STARTED;
            }
        }

        public virtual void OnEventRequestEnded(string sessionId, ISapguiEvent msg)
        {
            // The screen is read even while a back key is pending; only the state change is
            // skipped.
            ReadScreen(msg);
            if (_state != StateT.BACK_KEY_PENDING)
            {
                _state = StateT.RESPONSE_PROCESSED;
            }
        }

        public virtual void OnEventSubscribedHotkeyPressed(string sessionId, ISapguiEvent msg)
        {
        }

        public virtual void OnEventTabOut(string sessionId, ISapguiEvent msg)
        {
        }

        public virtual void OnEventModalDeActivated(string sessionId, ISapguiEvent msg)
        {
            bool modal;
            // IsModal follows the event's modal flag, whichever way the modality changed.
            msg.GetValue("modal", out modal);
            IsModal = modal;
        }

        public virtual void OnEventFKeySent(string sessionId, ISapguiEvent msg)
        {
        }

        public virtual void OnEventInvokeLSAPI(string sessionId, ISapguiEvent msg)
        {
        }

        public virtual void OnEventInvokeLSAPI_Answer(ISapguiEvent @event, ref EncodedParameterMap map)
        {
        }

        public virtual void OnEventSetForegroundWindow(string sessionId, ISapguiEvent msg)
        {
        }

        public virtual void OnEventUpdateSessionMessage(string sessionId, ISapguiEvent msg)
        {
            ReadMessage(msg);
        }

        public virtual void OnEventScriptingStateChanged(string sessionId, ISapguiEvent msg)
        {
            string state;
            // A missing key keeps the previous scripting state. Parsing ignores case, and an
            // unrecognised value falls back to SCRIPTING_NONE.
            if (msg.GetValue("scriptingState", out state))
            {
                SapGuiScriptingState s;
                ScriptingState = Enum.TryParse(state, true, out s) ? s : SapGuiScriptingState.SCRIPTING_NONE;
            }
        }

        public virtual void OnEventNewBackendSessionReceived(string sessionId, ISapguiEvent msg)
        {
        }

        public virtual void OnShutdown(string sessionId, string reason)
        {
            // Unlike OnEventSessionDestroyed, shutdown marks the session destroyed without
            // checking any result.
            _state = StateT.DESTROYED;
        }

        private void ReadScreen(ISapguiEvent msg)
        {
            // A null event leaves all screen fields, the message and the status bar info as they
            // were.
            if (msg == null)
            {
                return;
            }
            string s;
            int i;
            // Each field changes only when the event carries its key; an absent key keeps the
            // value from an earlier screen.
            if (msg.GetValue("transaction", out s)) CurrentTransaction = s;
            if (msg.GetValue("program", out s)) CurrentProgram = s;
            if (msg.GetValue("screenNo", out i)) CurrentScreenNo = i;
            if (msg.GetValue("host", out s)) CurrentHost = s;
            if (msg.GetValue("client", out s)) CurrentClient = s;
            if (msg.GetValue("title", out s)) CurrentTitle = s;
            if (msg.GetValue("titlePrefix", out s)) CurrentTitlePrefix = s;
            ReadMessage(msg);

            string systemName, user, language, responseTime, interpretationTime, roundTrips, flushes;
            msg.GetValue("systemName", out systemName);
            msg.GetValue("user", out user);
            msg.GetValue("language", out language);
            msg.GetValue("responseTime", out responseTime);
            msg.GetValue("interpretationTime", out interpretationTime);
            msg.GetValue("roundTrips", out roundTrips);
            msg.GetValue("flushes", out flushes);
            // The info is rebuilt on every read. Client, program and transaction come from the
            // properties, so they carry over earlier values, while the other fields come only from
            // this event. For example, round trips "3" and flushes "1" give "3 / 1", and if both
            // are missing the string is " / ".
            StatusBarInfo = new SapGuiStatusBarInfo
            {
                SystemName = systemName,
                Client = CurrentClient,
                User = user,
                Language = language,
                Program = CurrentProgram,
                Transaction = CurrentTransaction,
                ResponseTimeValue = responseTime,
                InterpretationTimeValue = interpretationTime,
                RoundTripsFlushesValue = roundTrips + " / " + flushes,
            };
        }

        private void ReadMessage(ISapguiEvent msg)
        {
            string text, type;
            // An event without a message key keeps the current message. A message type that is
            // absent does not stop the message from being stored.
            if (msg != null && msg.GetValue("message", out text))
            {
                msg.GetValue("messageType", out type);
                CurrentSessionMessage = string.IsNullOrEmpty(text) ? null : new SessionMessage(text, type);
            }
        }

        /// <summary>
        /// A null transaction prints as nothing, e.g. "SapguiSession(abc, )".
        /// </summary>
        public override string ToString() => "SapguiSession(" + SessionId + ", " + CurrentTransaction + ")";
    }
}
