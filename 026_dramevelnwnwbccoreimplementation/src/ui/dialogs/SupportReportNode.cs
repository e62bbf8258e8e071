using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.ui.dialogs
{
    /// <summary>
    /// One entry of the support report: a file (log, configuration, landscape) the user can leave
    /// out. The report is a zip file on the desktop with the ticked files and the system overview
    /// (with the user's notes).
    /// </summary>
    public class SupportReportNode
    {
        public SupportReportNode(string name, string path)
        {
            Name = name;
            Path = path;
        }

        public string Name { get; }

        public string Path { get; }

        public bool IsChecked { get; set; } = true;

        public override string ToString() => Name;

        /// <summary>The files a report can hold (those that exist).</summary>
        internal static List<SupportReportNode> CollectNodes() =>
            new[]
            {
                new SupportReportNode("Log", LogInfrastructure.GetCurrentLogFile()),
                new SupportReportNode("Configuration", CfgUtil.GetUserConfigFilePath()),
                new SupportReportNode("Landscape", CfgUtil.GetLandscapeLocalFilePath())
            }.Where(node => node.Path != null && File.Exists(node.Path)).ToList();

        /// <summary>Writes the report: the ticked files and the system overview with the notes.</summary>
        internal static string WriteReport(IEnumerable<SupportReportNode> nodes, string notes, string folder)
        {
            string file = System.IO.Path.Combine(folder, "SupportReport_" + DateTime.Now.ToString("yyyyMMdd_HHmmss") + ".zip");
            using (ZipArchive zip = ZipFile.Open(file, ZipArchiveMode.Create))
            {
                foreach (SupportReportNode node in nodes.Where(n => n.IsChecked))
                {
                    // The log file is open for writing; it is read shared.
                    using (var source = new FileStream(node.Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete))
                    using (Stream target = zip.CreateEntry(System.IO.Path.GetFileName(node.Path)).Open())
                    {
                        source.CopyTo(target);
                    }
                }

                using (var writer = new StreamWriter(zip.CreateEntry("SystemOverview.html").Open()))
                {
                    writer.Write(ExtendedSystemInformation.GetSystemOverview(notes, true));
                }
            }

            return file;
        }

        /// <summary>The support report dialog of the main menu.</summary>
        internal static void ShowSupportReportDialog()
        {
            new SupportReportWindow().ShowDialog();
        }

        private class SupportReportWindow : PopupWindow
        {
            private readonly SupportReportCanvas _report = new SupportReportCanvas();

            public SupportReportWindow()
            {
                SetTitle(Translation.Get(NwbcTextID.SH_SUPPORT_REPORT_TITLE));
                Owner = CanvasWindow.LastUsedCanvasWindow;
                _report.DataContext = null;
                FrameworkElement tree = (FrameworkElement)_report.FindName("tree");
                tree.DataContext = new ObjectDataProvider { ObjectInstance = CollectNodes() };
                _canvas.Children.Clear();
                _canvas.Children.Add(_report);

                var create = new Button { Content = Translation.Get(NwbcTextID.SH_OK_BUTTON), IsDefault = true };
                create.Click += (sender, e) => Create();
                AddButton(create);
                var cancel = new Button { Content = Translation.Get(NwbcTextID.SH_CANCEL_BUTTON), IsCancel = true };
                cancel.Click += (sender, e) => JustClose(true);
                AddButton(cancel);
            }

            private void Create()
            {
                try
                {
                    string file = WriteReport(_report.Model, ((TextBox)_report.FindName("_additionalNotes")).Text,
                        Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory));
                    ((Label)_report.FindName("_progressLabel")).Content = file;
                }
                catch (Exception e) when (e is IOException || e is UnauthorizedAccessException)
                {
                    Log.LogException(e, "Support report failed");
                    ((Label)_report.FindName("_progressLabel")).Content = e.Message;
                }
            }
        }
    }
}
