using System;
using System.Diagnostics;
using System.IO;
using System.Windows;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.util.supportability
{
    /// <summary>
    /// The recorder of the user's steps for a problem report: the steps recorder of Windows (psr.exe in the system
    /// folder), started on demand.
    /// </summary>
    public static class FlightRecorderHelper
    {
        public static string RecorderPath => Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "psr.exe");

        public static bool CanLoad() => File.Exists(RecorderPath);

        public static void Start()
        {
            if (CanLoad())
            {
                Process.Start(RecorderPath);
            }
        }
    }

    /// <summary>Shows the technical data of a node (id, type, URL) as the tooltip of its menu entry while switched on.</summary>
    public static class TechnicalInfo
    {
        public static bool ACTIVE_ON_HOVER = false;

        public static void DoInstallTechnicalInfo(FrameworkElement item, Node node)
        {
            if (item == null || node == null)
            {
                return;
            }
            object originalToolTip = item.ToolTip;
            item.MouseEnter += (sender, e) =>
            {
                item.ToolTip = ACTIVE_ON_HOVER ? GetTechnicalInfo(node) : originalToolTip;
            };
        }

        public static string GetTechnicalInfo(Node node) =>
            "Id: " + node.Id + "\nType: " + node.CanvAppType + "\nURL: " + node.Url;
    }
}
