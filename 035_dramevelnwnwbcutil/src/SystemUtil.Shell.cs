namespace dramevel.nw.nwbc.util
{
    using System;
    using System.Diagnostics;
    using dramevel.nw.nwbc.util.logging;
    using dramevel.nw.nwbc.util.trace;

    public static partial class SystemUtil
    {
        /// <summary>The dialog failures to start a file are shown in (set by the program's UI; without it they are only logged).</summary>
        public static IMessageBox ErrorDialog { get; set; }

        /// <summary>Opens the file, program or URL through the shell; a failure is shown to the user.</summary>
        public static void StartProcessWithErrorDialog(this string fileName)
        {
            try
            {
                Process.Start(new ProcessStartInfo(fileName) { UseShellExecute = true });
            }
            catch (Exception ex)
            {
                Log.LogException(ex, "Failed to start process: " + fileName);
                ErrorDialog?.Show(fileName, ex.Message, MessageIcon.Error, false, null, "OK");
            }
        }
    }

    public partial class Registry
    {
        /// <summary>A DWORD value, or null when it is missing or not a number.</summary>
        public int? GetInteger(string path, string name)
        {
            object value;
            return TryGetValue(path, name, out value) && value is int number ? number : (int?)null;
        }

        /// <summary>Writes a DWORD value, creating the key (needs a writable registry).</summary>
        public void SetInteger(string path, string name, int value)
        {
            using (var key = _root.CreateSubKey(path))
            {
                key.SetValue(name, value, Microsoft.Win32.RegistryValueKind.DWord);
            }
        }

        /// <summary>Removes a value; nothing happens when it is missing.</summary>
        public void DeleteValue(string path, string name)
        {
            using (var key = Open(path))
            {
                key?.DeleteValue(name, false);
            }
        }
    }
}

namespace dramevel.nw.nwbc
{
    using System;

    /// <summary>Extension methods of the shell (in the enclosing namespace like <see cref="BasicExtensionMethods"/>).</summary>
    public static class ShellExtensionMethods
    {
        /// <summary>True when the string is null or empty.</summary>
        public static bool IsNotSet(this string value)
        {
            return string.IsNullOrEmpty(value);
        }

        /// <summary>Raises the event (when it has handlers) with empty arguments.</summary>
        public static void RaiseEvent(this EventHandler handler, object sender)
        {
            handler?.Invoke(sender, EventArgs.Empty);
        }
    }
}
