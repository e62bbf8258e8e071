/*
 * Keeps in-memory registries for the desktop agent. NwbcProcHandler maps process ids to ProcData,
 * each holding that process's windows keyed by handle. ShellWndHandler separately maps window
 * handles to WndData with their tabs, and keeps login data keyed by connection name. The two
 * registries are not linked: adding a window to one does not touch the other. Connection lookups
 * run through the filtered GetWndData, which FindConnectionByUrl and FindConnection call to decide
 * whether an open window already serves a connection.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using dramevel.nw.nwbc.httpruntime.login.data;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.desktopagent.utils;

namespace dramevel.nw.nwbc.desktopagent.controlcenter
{
    /// <summary>
    /// One registered process; ShellWindows must be assigned before ContainsWnd is called, which
    /// AddNwbcProcess always does with an empty dictionary.
    /// </summary>
    public class ProcData
    {
        public int ProcessId;
        public Dictionary<IntPtr, WndData> ShellWindows;
        public bool ContainsWnd(IntPtr wndHandle)
        {
            return ShellWindows.ContainsKey(wndHandle);
        }
    }

    /// <summary>
    /// Registry of processes keyed by process id; each entry owns its own window dictionary.
    /// </summary>
    public class NwbcProcHandler
    {
        private readonly Dictionary<int, ProcData> _nwbcProcesses;

        public NwbcProcHandler()
        {
            _nwbcProcesses = new Dictionary<int, ProcData>();
        }

        /// <summary>
        /// Returns false for a duplicate or negative id, e.g. AddNwbcProcess(42) twice yields true,
        /// then false, leaving one entry with its windows intact.
        /// </summary>
        public bool AddNwbcProcess(int processId)
        {
            // The Footprint lives for the using block, so it is disposed on each return path
            // below.
            using (new Footprint(new object[] { }))
            {
                if (!_nwbcProcesses.ContainsKey(processId) && processId >= 0)
                {
                    var pData = new ProcData()
                    {
                        ProcessId = processId,
                        ShellWindows = new Dictionary<IntPtr, WndData>()
                    };

                    _nwbcProcesses.Add(processId, pData);

                    Log.Verbose("New NWBC process with ID = " + processId + " registered in Desktop Agent. Current process count = " + _nwbcProcesses.Count);

                    return true;
                }

                return false;
            }
        }

        /// <summary>
        /// Returns false when the id is not registered; the process's window dictionary is dropped
        /// with it.
        /// </summary>
        public bool RemoveNwbcProcess(int processId)
        {
            using (new Footprint(new object[] { }))
            {
                if (_nwbcProcesses.ContainsKey(processId) && processId >= 0)
                {
                    _nwbcProcesses.Remove(processId);
                    Log.Verbose("NWBC process with ID = " + processId + " unregistered from Desktop Agent. Current process count = " + _nwbcProcesses.Count);

                    return true;
                }

                return false;
            }
        }

        /// <summary>
        /// Returns false for an unknown process. Dictionary.Add throws ArgumentException if the
        /// same handle is already stored under that process, and a null newWindow throws before
        /// anything is added.
        /// </summary>
        public bool AddWindowToProcess(int processId, WndData newWindow)
        {
            using (new Footprint(new object[] { }))
            {
                if (_nwbcProcesses.ContainsKey(processId) && processId >= 0)
                {
                    _nwbcProcesses[processId].ShellWindows.Add(newWindow.WndHandle, newWindow);
                    Log.Verbose("New NWBC shell window with handle = " + newWindow.WndHandle.ToString() + " added to existing process Id " + processId + ". Current window count = " + _nwbcProcesses[processId].ShellWindows.Count);

                    return true;
                }

                return false;
            }
        }

        /// <summary>
        /// Returns true whenever the process is known, even if the window was not in it, so true
        /// does not prove a removal happened.
        /// </summary>
        public bool RemoveWindowFromProcess(int processId, WndData wnd)
        {
            using (new Footprint(new object[] { }))
            {
                if (_nwbcProcesses.ContainsKey(processId) && processId >= 0)
                {
                    ProcData pData = _nwbcProcesses[processId];
                    if (pData != null)
                    {
                        if (pData.ContainsWnd(wnd.WndHandle))
                        {
                            pData.ShellWindows.Remove(wnd.WndHandle);
                            Log.Verbose("NWBC shell window with handle = " + wnd.WndHandle.ToString() + " removed from existing process Id " + processId + ". Current window count = " + _nwbcProcesses[processId].ShellWindows.Count);
                        }

                    }
                    return true;
                }

                return false;
            }
        }

        public int GetProcessCount()
        {
            return _nwbcProcesses.Count;
        }
    }

    /// <summary>
    /// One tab; WndHandle is the window that currently owns it, set again when SetTabTitle moves
    /// the tab.
    /// </summary>
    public class TabData
    {
        public IntPtr WndHandle;
        public string Id;
        public string Title;
        public bool IsActive;
    }

    /// <summary>
    /// State of one shell window; Tabs is keyed by tab id, and the connection fields are what
    /// GetWndData matches against.
    /// </summary>
    public class WndData
    {
        public int ProcessId;
        public IntPtr WndHandle;
        public string Title;
        public string ServiceId;
        public string ConnectionName;
        public string SystemId;
        public string User;
        public string Client;
        public string Language;
        public bool Active;
        public ConnectionState State;
        public Dictionary<string, TabData> Tabs;

        public bool ContainsTab(string tabId)
        {
            return Tabs.ContainsKey(tabId);
        }

        /// <summary>
        /// Multi-line text of the connection fields used by GetWndData's verbose log; ProcessId,
        /// handle, state and tabs are left out.
        /// </summary>
        public string ToString()
        {
            String result = "Title = " + Title + "\n";
            result += "ServiceId = " + ServiceId + "\n";
            result += "ConnectionName = " + ConnectionName + "\n";
            result += "SystemId = " + SystemId + "\n";
            result += "User = " + User + "\n";
            result += "Client = " + Client + "\n";
            result += "Language = " + Language + "\n";

            return result;
        }
    }

    /// <summary>
    /// Registry of shell windows keyed by handle, plus login data keyed by connection name; it also
    /// tracks which window and which tab are active.
    /// </summary>
    public class ShellWndHandler
    {
        private readonly Dictionary<IntPtr, WndData> _shellwindows;
        Dictionary<String, LoginData> _loginDatas;

        public ShellWndHandler()
        {
            _shellwindows = new Dictionary<IntPtr, WndData>();
            _loginDatas = new Dictionary<String, LoginData>();
        }

        /// <summary>
        /// Rejects a duplicate or zero handle. A new window starts disconnected, titled
        /// "ShellWindow &lt;handle&gt;", and ServiceId, SystemId, Client and User stay null until
        /// set elsewhere.
        /// </summary>
        public bool AddShellWindow(IntPtr handle, int procId)
        {
            if (!_shellwindows.ContainsKey(handle) && !(handle == IntPtr.Zero))
            {
                var wData = new WndData();

                wData.ProcessId = procId;
                wData.WndHandle = handle;
                wData.Title = "ShellWindow " + handle.ToString();
                wData.ConnectionName = "Not Connected";
                wData.State = ConnectionState.DISCONNECTED;
                // Tabs must exist here because AddTab, RemoveTab, SetActiveTab and FindWndByTabId
                // read it without a null check.
                wData.Tabs = new Dictionary<String, TabData>();

                _shellwindows.Add(handle, wData);

                return true;
            }

            return false;
        }

        /// <summary>
        /// An unknown handle is ignored; the window's tabs disappear with it.
        /// </summary>
        public void RemoveShellWindow(IntPtr handle)
        {
            if (_shellwindows.ContainsKey(handle))
            {
                _shellwindows.Remove(handle);
            }
        }

        /// <summary>
        /// The first data stored for a name is kept, and later calls with the same name do not
        /// replace it; a null name makes ContainsKey throw.
        /// </summary>
        public void AddLoginData(String connectionName, LoginData data)
        {
            if (!_loginDatas.ContainsKey(connectionName))
            {
                _loginDatas.Add(connectionName, data);
            }
        }

        public void RemoveLoginData(String connectionName)
        {
            if (_loginDatas.ContainsKey(connectionName))
            {
                _loginDatas.Remove(connectionName);
            }
        }

        /// <summary>
        /// No-op for an unknown window or an existing tab id, so an existing tab's title and active
        /// flag are not updated here. Other tabs keep their IsActive, so two tabs can be active
        /// until SetActiveTab runs.
        /// </summary>
        public void AddTab(IntPtr handle, string tabId, string title, bool isActive)
        {
            if (_shellwindows.ContainsKey(handle))
            {
                WndData wnd = _shellwindows[handle];

                if (!wnd.Tabs.ContainsKey(tabId))
                {
                    var tab = new TabData()
                    {
                        WndHandle = handle,
                        Id = tabId,
                        Title = title,
                        IsActive = isActive
                    };

                    wnd.Tabs.Add(tabId, tab);
                }
            }
        }

        public void RemoveTab(IntPtr handle, string tabId)
        {
            if (_shellwindows.ContainsKey(handle))
            {
                WndData wnd = _shellwindows[handle];

                if (wnd.Tabs.ContainsKey(tabId))
                {
                    wnd.Tabs.Remove(tabId);
                }
            }
        }

        /// <summary>
        /// Marks only the tab with the given id as active and clears every other tab. For example,
        /// with A active and B not, SetActiveTab(h, "B") leaves A false and B true; an id not
        /// present clears all of them.
        /// </summary>
        public void SetActiveTab(IntPtr handle, string tabId)
        {
            if (_shellwindows.ContainsKey(handle))
            {
                WndData wnd = _shellwindows[handle];
                foreach (TabData tab in wnd.Tabs.Values)
                {
                    tab.IsActive = tab.Id == tabId;
                }
            }
        }

        /// <summary>
        /// Only acts if the handle is registered; then exactly that window is Active across every
        /// window. An unknown handle leaves all flags as they were.
        /// </summary>
        public void SetActiveWnd(IntPtr handle)
        {
            if (_shellwindows.ContainsKey(handle))
            {
                foreach (WndData wnd in _shellwindows.Values)
                {
                    wnd.Active = wnd.WndHandle == handle;
                }
            }
        }

        /// <summary>
        /// A title update for a tab the window does not hold is treated as the tab having moved
        /// there.
        /// </summary>
        public void SetTabTitle(IntPtr handle, string tabId, string title)
        {
            if (_shellwindows.ContainsKey(handle))
            {
                WndData window = _shellwindows[handle];

                if (window.ContainsTab(tabId))
                {
                    window.Tabs[tabId].Title = title;
                }
                else
                {
                    // For example, tab "t1" in window A with SetTabTitle(B, "t1", "X") ends up
                    // under B with title X and A's active flag, and is removed from A. Adding
                    // before removing keeps the old IsActive readable; a tab found nowhere is
                    // ignored.
                    WndData prevWindow = FindWndByTabId(tabId);
                    if (prevWindow != null)
                    {
                        TabData tab = prevWindow.Tabs[tabId];
                        AddTab(handle, tabId, title, tab.IsActive);
                        RemoveTab(prevWindow.WndHandle, tabId);
                    }
                }
            }
        }

        /// <summary>
        /// Returns the first window in dictionary enumeration order that holds the id, or null; if
        /// several windows hold the same id, the choice follows that order.
        /// </summary>
        public WndData FindWndByTabId(string tabId)
        {
            foreach (WndData wnd in _shellwindows.Values)
            {
                if (wnd.Tabs.ContainsKey(tabId))
                {
                    return wnd;
                }
            }
            return null;
        }

        public int GetWndCount()
        {
            return _shellwindows.Count();
        }

        /// <summary>
        /// Returns null for an unknown handle instead of throwing.
        /// </summary>
        public WndData GetWndData(IntPtr handle)
        {
            if (_shellwindows.ContainsKey(handle))
            {
                return _shellwindows[handle];
            }

            return null;
        }

        /// <summary>
        /// Returns the first window flagged Active, or null before any SetActiveWnd call.
        /// </summary>
        public WndData GetActiveWnd()
        {
            foreach (WndData wnd in _shellwindows.Values)
            {
                if (wnd.Active)
                {
                    return wnd;
                }
            }

            return null;
        }

        /// <summary>
        /// Distinct display strings in order of first appearance: the connection name, plus "
        /// (client)" when Client is non-empty, e.g. "ABC" with client "100" gives "ABC (100)".
        /// Windows never connected appear as "Not Connected".
        /// </summary>
        public List<string> Connections()
        {
            var systems = new List<String>();

            foreach (WndData wnd in _shellwindows.Values)
            {
                String system = wnd.ConnectionName;

                if (!String.IsNullOrEmpty(wnd.Client))
                {
                    system = wnd.ConnectionName + " (" + wnd.Client + ")";
                }

                if (!systems.Contains(system))
                {
                    systems.Add(system);
                }
            }

            return systems;
        }

        /// <summary>
        /// Distinct connection names without the client suffix; this can include the "Not
        /// Connected" placeholder.
        /// </summary>
        public List<String> ConnectionNames()
        {
            var connections = new List<String>();

            foreach (WndData wnd in _shellwindows.Values)
            {
                if (!connections.Contains(wnd.ConnectionName))
                {
                    connections.Add(wnd.ConnectionName);
                }
            }

            return connections;
        }

        /// <summary>
        /// Matches either ServiceId or "Name (Client)". That composed string always has the
        /// parentheses, so a window without a client only matches "ABC ()", not the plain "ABC"
        /// that Connections reports for it.
        /// </summary>
        public List<IntPtr> WndHandles(string serviceId)
        {
            var result = new List<IntPtr>();

            foreach (WndData wnd in _shellwindows.Values)
            {
                String connection = wnd.ConnectionName + " (" + wnd.Client + ")";

                if (serviceId == wnd.ServiceId || serviceId == connection)
                {
                    result.Add(wnd.WndHandle);
                }
            }

            return result;
        }

        /// <summary>
        /// Returns null for an unknown name; a null name makes ContainsKey throw.
        /// </summary>
        public LoginData GetLoginData(string connectionName)
        {
            if (_loginDatas.ContainsKey(connectionName))
            {
                return _loginDatas[connectionName];
            }

            return null;
        }

        /// <summary>
        /// Returns the first window that fits, or null.
        /// </summary>
        public WndData GetWndData(String serviceId, String systemId, String client, String user, String language)
        {
            using (new Footprint(new object[] { null, "ServiceId=", serviceId, "; SystemId=", systemId, "; Client=", client, "; User=", user, "; Language=", language }))
            {
                foreach (WndData wnd in _shellwindows.Values)
                {
                    Log.Verbose("Shell Window Data:");
                    Log.Verbose(wnd.ToString());

                    bool matched = false;

                    // When serviceId.IsSet() is true, only ServiceId is compared; otherwise
                    // SystemId is compared. The language argument only appears in the trace and is
                    // never matched.
                    if (serviceId.IsSet() && wnd.ServiceId == serviceId)
                    {
                        matched = true;
                    }
                    else if ((!serviceId.IsSet()) && wnd.SystemId == systemId)
                    {
                        matched = true;
                    }

                    // The window passes only if it matched on ServiceId or SystemId and both
                    // IsEqualOnlyIfSet checks on client and user succeed.
                    if (matched && wnd.Client.IsEqualOnlyIfSet(client) && wnd.User.IsEqualOnlyIfSet(user))
                    {
                        Log.Verbose("Shell Window Data fits and can be reused.");
                        return wnd;
                    }
                    Log.Verbose("Does not fit !!!");
                }

                return null;
            }
        }

        /// <summary>
        /// Uses the URL's Authority (host, plus the port when it is not the scheme default) as the
        /// system id, with a null serviceId, so GetWndData compares only SystemId, client and user.
        /// Any exception is logged and yields null.
        /// </summary>
        public Connection FindConnectionByUrl(string url, string client, string user, string language)
        {
            try
            {
                var uri = ConvertUtils.CreateUriAndDotEscape(url);

                if (uri == null)
                {
                    return null;
                }

                WndData wnd = GetWndData(null, uri.Authority, client, user, language);

                if (wnd != null)
                {
                    // The matched window's SystemId and ConnectionName are written into the object
                    // from SyntheticRuntime.TEMP_CONNECTION, which is then returned.
                    Connection conn = SyntheticRuntime.TEMP_CONNECTION;
                    conn.SystemId = wnd.SystemId;
                    conn.Name = wnd.ConnectionName;

                    return conn;
                }

                return null;
            }
            catch (Exception x)
            {
                Log.LogException(x, "Failed to find connection by url: " + url);
                return null;
            }
        }

        /// <summary>
        /// Returns the same Connection instance passed in when some window fits it, and null
        /// otherwise. The system id falls back to the connection name when SystemId is not set.
        /// Exceptions, such as a null LandscapeService, are caught, logged when a connection was
        /// given, and yield null.
        /// </summary>
        public Connection FindConnection(Connection connection)
        {
            using (new Footprint(new object[] { }))
            {
                try
                {
                    if (connection != null)
                    {
                        String serviceId = connection.LandscapeService.GUID;
                        String systemId = connection.SystemId.IsSet() ? connection.SystemId : connection.Name;

                        WndData wnd = GetWndData(serviceId, systemId, connection.Client, connection.CurrentUser, connection.Language);
                        if (wnd != null)
                        {
                            return connection;
                        }
                    }

                    return null;
                }
                catch (Exception x)
                {
                    if (connection != null)
                    {
                        Log.LogException(x, "Failed to find connection: " + connection.Name);
                    }
                }

                return null;
            }
        }


    }

}
