/*
 * Reads an incoming pipe message and exposes its command name and typed parameter values. When
 * StartElement is invoked for the NwbcDA:Command element, the override stores that element's name
 * attribute in _cmdName, and GetCmdName returns it. The GetValue overloads read parameters through
 * the base lookup for the requested type. The string constants hold command names a caller can
 * compare with GetCmdName; for example ShellCmdInitialized equals the name that
 * ShellWndInitializedCommand writes.
 */
using System.Collections.Generic;
using static dramevel.nw.nwbc.util.win32.Native;

namespace dramevel.nw.nwbc.desktopagent.commands
{
  public class ShellCmd : dramevel.nw.nwbc.pipelib.NamedPipes.PipeResultMessage
  {
    public const string ShellCmdInitialized = "ShellInitialized";
    public const string ShellCmdProcCreated = "NwbcProcCreated";
    public const string ShellCmdProcDestroyed = "NwbcProcDestroyed";
    public const string ShellCmdWndCreated = "ShellWndCreated";
    public const string ShellCmdWndActivated = "ShellWndActivated";
    public const string ShellCmdTabAdded = "ShellTabAdded";
    public const string ShellCmdTabRemoved = "ShellTabRemoved";
    public const string ShellCmdSetActiveTab = "ShellSetActiveTab";
    public const string ShellCmdTabTitleChanged = "ShellTabTitleChanged";
    public const string ShellCmdWndClosed = "ShellWndClosed";
    public const string ShellCmdSetConnectionName = "ShellWndSetConnectionName";
    public const string ShellCmdSetLoginData = "ShellWndSetLoginData";
    public const string ShellCmdWndTitleChanged = "ShellWndTitleChanged";
    public const string ShellCmdCookieAdded = "ShellWndCookieAdded";
    public const string ShellCmdGetConnectionState = "ShellWndGetConnectionState";
    public const string ShellCmdGetLoginData = "ShellWndGetLoginData";
    public const string ShellCmdGetCookiesForUrl = "ShellWndGetCookiesForUrl";
    public const string CommandCreateConnectionEntry = "CreateConnectionEntry";
    public const string CommandCreateShortcutEntry = "CreateShortcutEntry";
    public const string CommandModifyConnectionEntry = "ModifyConnectionEntry";
    public const string CommandModifyShortcutEntry = "ModifyShortcutEntry";

    /// <summary>
    /// Null until an NwbcDA:Command element has been handled; if more than one arrives, the last
    /// name overwrites the earlier ones.
    /// </summary>
    private string _cmdName; 

    public string GetCmdName()
    {
      return _cmdName;
    }

    public bool GetHr(out HResult value)
    {
      value = default(HResult);
      return true;
    }

    /// <summary>
    /// Returns a struct enumerator over a Dictionary: a copy advances separately from the original,
    /// and enumeration throws if that dictionary changes while it runs.
    /// </summary>
    public Dictionary<string, string>.Enumerator GetParamEnumerator()
    {
      return GetParameterEnumerator();
    }

        /// <summary>
        /// Each overload forwards to the base lookup for its type and returns that call's result,
        /// with the out value set there.
        /// </summary>
        public bool GetValue(string strParamName, out string value)
        {
            return base.GetParameterValue(strParamName, out value);
        }

        public bool GetValue(string strParamName, out int value)
        {
            return base.GetParameterValue(strParamName, out value);
        }

        public bool GetValue(string strParamName, out uint value)
        {
            return base.GetParameterValue(strParamName, out value);
        }

        public bool GetValue(string strParamName, out double value)
        {
            return base.GetParameterValue(strParamName, out value);
        }

        public bool GetValue(string strParamName, out bool value)
        {
            return base.GetParameterValue(strParamName, out value);
        }

        public bool GetValue(string strParamName, out System.IntPtr value)
        {
            return base.GetParameterValue(strParamName, out value);
        }

        protected override void StartElement(string namespaceUri, string sName, string qName, Dictionary<string, string> attributes)
    {
      // The base call runs first, so the base handling happens for every element, including the
      // Command root, before the name is taken.
      base.StartElement(namespaceUri, sName, qName, attributes);

      if (qName == "NwbcDA:Command")
      {
        // The Dictionary indexer throws KeyNotFoundException when the Command element has no name
        // attribute.
        _cmdName = attributes["name"];
        return;
      }
    }
  }
}
