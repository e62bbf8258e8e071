namespace dramevel.nw.nwbc.util.trace
{
    using System;
    using System.Diagnostics;

    /// <summary>Shows log files to the user.</summary>
    public static class EmergenceLog
    {
        /// <summary>Opens the file in Notepad; null when it could not be started.</summary>
        public static Process StartNotepad(string path)
        {
            try
            {
                return Process.Start("notepad.exe", "\"" + path + "\"");
            }
            catch (Exception ex)
            {
                Log.LogException(ex, "Could not open ", path);
                return null;
            }
        }
    }
}
