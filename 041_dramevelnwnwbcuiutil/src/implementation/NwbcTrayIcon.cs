using System;
using System.Drawing;
using System.Windows.Forms;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.uiutil.implementation
{
    /// <summary>
    /// The shell's icon in the notification area, used for balloon messages; a click on a balloon runs the callback given
    /// with it. The icon lives on the UI thread.
    /// </summary>
    public sealed partial class NwbcTrayIcon : IDisposable
    {
        public static readonly NwbcTrayIcon INSTANCE = new NwbcTrayIcon();

        private NotifyIcon _icon;
        private EventHandler _clickCallback;

        private NwbcTrayIcon()
        {
            UI.Thread.Run((state, args) =>
            {
                _icon = new NotifyIcon { Icon = SystemIcons.Application, Text = "NWBC" };
                _icon.BalloonTipClicked += (sender, e) =>
                {
                    EventHandler callback = _clickCallback;
                    if (callback != null)
                    {
                        callback(this, e);
                    }
                };
            });
        }

        /// <summary>Shows a balloon message and writes it to the trace.</summary>
        public void ShowBalloon(ToolTipIcon icon, string title, string text, EventHandler onClick)
        {
            Log.Verbose("Tray balloon (", icon, "): ", title, " - ", text);
            ShowBalloonNoTrace(icon, title, text, onClick);
        }

        /// <summary>Shows a balloon message without writing to the trace (used while reporting trace problems).</summary>
        public void ShowBalloonNoTrace(ToolTipIcon icon, string title, string text, EventHandler onClick)
        {
            UI.Thread.RunOrBeginRun((state, args) =>
            {
                _clickCallback = onClick;
                _icon.Visible = true;
                // The balloon needs a text; a message of only a title shows a blank line.
                _icon.ShowBalloonTip(10000, title, string.IsNullOrEmpty(text) ? " " : text, icon);
            });
        }

        public void Hide()
        {
            UI.Thread.RunOrBeginRun((state, args) => _icon.Visible = false);
        }

        public void Dispose()
        {
            UI.Thread.Run((state, args) => _icon.Dispose());
        }
    }
}
