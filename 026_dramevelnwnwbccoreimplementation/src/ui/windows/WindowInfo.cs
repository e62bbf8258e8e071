using System;
using System.Windows;

using dramevel.nw.nwbc.settings;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.ui.windows
{
    /// <summary>
    /// This class contains functions for persisting and loading the window position,
    /// window size and minimized state of a modeless or popup window in UR mode.
    /// </summary>
    internal class WindowInfo
    {
        public int Left { get; set; }

        public int Top { get; set; }
        
        public int Width { get; set; }

        public int Height { get; set; }

        public WindowState State { get; set; }

        public int Display { get; set; }

        private const char SEPARATOR = '~';

        // This is not supported anymore, but it is used in some settings formats
        private const string WINDOW_STATE = "_WindowState";

        /// <summary>
        /// New format, six fields joined by '~': left, top, width, height, display, state, for
        /// example "10~20~800~600~0~Maximized".
        /// </summary>
        public override string ToString()
        {

            string settingsValue = Left.ToString() + SEPARATOR + Top.ToString() + SEPARATOR + Width.ToString() + SEPARATOR
                + Height.ToString() + SEPARATOR + Display.ToString() + SEPARATOR + State.ToString();

            // this is the new format.
            return settingsValue;
        }

        /// <summary>
        /// Treats a window that is all zeros at the origin with no size as having no stored
        /// position. Display and State are not considered.
        /// </summary>
        public bool IsIntitial
        {
            get
            {
                if (Left == 0 && Top == 0 && Width == 0 && Height == 0)
                {
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// Fill this Instance from a given setting string
        /// </summary>
        public static WindowInfo FromSettingsString(string value, string persistenceIdentifier)
        {
            WindowInfo info = new WindowInfo();

            // The field count decides the format. Any other count leaves every value at zero, and
            // the size check below then logs a warning.
            string[] items = value.Split(SEPARATOR);
            if (items.Length == 6) // new format
            {
                // int.Parse and Enum.Parse throw on malformed text, and nothing here catches those
                // exceptions.
                info.Left    = int.Parse(items[0]);
                info.Top     = int.Parse(items[1]);
                info.Width   = int.Parse(items[2]);
                info.Height  = int.Parse(items[3]);
                info.Display = int.Parse(items[4]);
                info.State   = (WindowState)Enum.Parse(typeof(WindowState), items[5]);
            }
            else if (items.Length == 4)  // old format
            {
                // Old format: left, top, width, height, with no display. The window state was kept
                // under a separate settings key.
                info.Top = Convert.ToInt32(items[1]);
                info.Left = Convert.ToInt32(items[0]);
                info.Width = Convert.ToInt32(items[2]);
                info.Height = Convert.ToInt32(items[3]);

                string stored_state = Settings.INSTANCE.Fetch(persistenceIdentifier + WINDOW_STATE, "", "");
                int state_val = (int)WindowState.Normal;
                // An empty stored state keeps Normal. A state that cannot be converted is logged
                // and also falls back to Normal.
                if (stored_state.Length > 0)
                {
                    try
                    {
                        state_val = Convert.ToInt32(stored_state);
                    }
                    catch (Exception exc)
                    {
                        Log.LogException(exc, "Failed to convert stored window state: " + stored_state);
                    }
                }
                // A window is never restored as minimized. Minimized becomes Normal, so it does
                // not reopen out of view.
                if (state_val == (int)WindowState.Minimized)
                {
                    state_val = (int)WindowState.Normal;
                }
                info.State = (WindowState)state_val;
            }

            // Validate loaded width/height. If they are invalid (<= 0), ignore all
            // persisted window settings so the caller falls back to the default size.
            if (info.Width <= 0 || info.Height <= 0)
            {
                Log.Warn(new object[] {
                    "Invalid persisted window dimensions (Width=" + info.Width.ToString() +
                    ", Height=" + info.Height.ToString() + ") for " + persistenceIdentifier +
                    ". Resetting to default." });
                // Zeroing every field makes IsIntitial true, which is the signal to use the
                // default size.
                info.Left = 0;
                info.Top = 0;
                info.Width = 0;
                info.Height = 0;
            }

            return info;
        }
    }
}
