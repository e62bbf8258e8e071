using System;
using System.Collections.Generic;

namespace dramevel.nw.nwbc.sapgui_com.api
{
    /// <summary>Where a GUI session stands in its request cycle.</summary>
    public enum StateT
    {
        READ_AVAIL,
        REQUEST_STARTED,
        RESPONSE_PROCESSED,
        BACK_KEY_PENDING,
        DESTROYED,
    }

    /// <summary>
    /// The kind of logon ticket a connection hands to a GUI session: CERTIFICATE/SSO2 as the
    /// connection answers, the others as the parameter service sorts them.
    /// </summary>
    public enum LogonTicketType
    {
        None,
        CERTIFICATE,
        SSO2,
        SapNetweaverSso2Cookie,
        FioriLaunchpadSessionCookie,
        SapSessionCookie,
        SapShortcut,
    }

    /// <summary>Where the focus goes when a GUI tab gets it.</summary>
    public enum FocusAction
    {
        FocusToDynpro,
        FocusToTransaction,
        FocusToSystemField,
    }

    /// <summary>Which logon data a session is opened with.</summary>
    public enum SapGuiLogonMode
    {
        SAPLOGON_MODE_ALL_DATA,
        SAPLOGON_MODE_USER_DATA,
        ProvidedParams,
        SapLogonDescription,
    }

    /// <summary>Result codes of the GUI host.</summary>
    public static class HRESULT
    {
        public enum T
        {
            S_OK = 0,
            S_FALSE = 1,
            E_FAIL = unchecked((int)0x80004005),
            E_INVALIDARG = unchecked((int)0x80070057),
        }

        public static bool SUCCEEDED(T hr) => (int)hr >= 0;
    }

    /// <summary>A hotkey a GUI session passes back to the shell instead of handling it.</summary>
    public class KeyDef
    {
        public KeyDef(uint keyCode, bool alt, bool ctrl, bool shift, string text)
        {
            KeyCode = keyCode;
            Alt = alt;
            Ctrl = ctrl;
            Shift = shift;
            Text = text;
        }

        public uint KeyCode { get; }
        public bool Alt { get; }
        public bool Ctrl { get; }
        public bool Shift { get; }
        public string Text { get; }
    }

    /// <summary>The status bar message of a GUI session.</summary>
    public class SessionMessage
    {
        public SessionMessage(string message, string type)
        {
            Message = message;
            Type = type;
        }

        public string Message { get; }

        /// <summary>"S" success, "W" warning, "E" error, "I" information.</summary>
        public string Type { get; }

        public override string ToString() => Type + ": " + Message;
    }

    /// <summary>How GUI sessions look.</summary>
    public class SapguiAppearance
    {
        public enum TriStateMode
        {
            DEFAULT,
            ON,
            OFF,
            TriStateModeAutomatic = DEFAULT,
            TriStateModeOn = ON,
            TriStateModeOff = OFF,
        }

        public TriStateMode ActivateWorkplaceMode { get; set; } = TriStateMode.DEFAULT;
    }

    public class CreateConnectionEntryParams
    {
        public IntPtr ParentWindowHwnd { get; set; }
        public string WorkspaceNodeUuid { get; set; }
        public string Language { get; set; }
        public bool StartInitial { get; set; }
        public bool UserDefined { get; set; }
        public string SystemId { get; set; }
        public string MessageServer { get; set; }
        public string MsPort { get; set; }
        public string SapRouter { get; set; }
        public string LocalLandscapeFile { get; set; }
        public string GlobalLandscapeFile { get; set; }
    }

    public class CreateShortcutEntryParams
    {
        public IntPtr ParentWindowHwnd { get; set; }
        public string WorkspaceNodeUuid { get; set; }
        public string Language { get; set; }
        public string LocalLandscapeFile { get; set; }
        public string GlobalLandscapeFile { get; set; }
    }

    /// <summary>The named values of a GUI host event.</summary>
    public interface ISapguiEvent
    {
        /// <summary>False (and the default value) when the event carries no such value.</summary>
        bool GetValue<T>(string name, out T value);
    }

    /// <summary>A GUI host event: named values, read converted to the type asked for.</summary>
    public class SapguiEvent : ISapguiEvent
    {
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>();

        public SapguiEvent(string name)
        {
            Name = name;
        }

        public string Name { get; }

        public SapguiEvent Set(string name, object value)
        {
            _values[name] = value;
            return this;
        }

        public bool GetValue<T>(string name, out T value)
        {
            if (_values.TryGetValue(name, out object v) && v != null)
            {
                value = v is T t ? t : (T)Convert.ChangeType(v, typeof(T));
                return true;
            }
            value = default(T);
            return false;
        }

        public override string ToString() => Name;
    }
}
