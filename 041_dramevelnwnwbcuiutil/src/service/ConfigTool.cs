/*
 * The constructor fills a two-column grid with each entry from KnownEntries and the value
 * ConfigManager reads for it; only the value column can be edited. When an edit of a cell ends,
 * that row's name and value go to Write, which opens or creates the configuration key of the
 * current user and sets the value, or deletes it when the cell is empty. KnownEntries finds
 * entries by reflection: every public static field of type ConfigEntry on ConfigEntry and
 * CoreConfig.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using dramevel.nw.nwbc.util.config;

namespace dramevel.nw.nwbc.util.service
{
    /// <summary>
    /// Edits the registry configuration of the program: each known entry with its current value; a changed value is
    /// written for the current user (Software\NWBC\Config), an emptied one removed there.
    /// </summary>
    public class ConfigTool : Form
    {
        private readonly DataGridView _grid = new DataGridView
        {
            Dock = DockStyle.Fill,
            AllowUserToAddRows = false,
            AllowUserToDeleteRows = false,
            AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
        };

        public ConfigTool()
        {
            Text = "Configuration";
            Width = 600;
            Height = 400;
            _grid.Columns.Add("Name", "Name");
            _grid.Columns.Add("Value", "Value");
            _grid.Columns[0].ReadOnly = true;
            foreach (ConfigEntry entry in KnownEntries())
            {
                // Convert.ToString gives an empty string for a null value, so an unset entry shows
                // an empty cell.
                _grid.Rows.Add(entry.Name, Convert.ToString(ConfigManager.Instance.ReadValue<object>(entry)));
            }
            // The cell value is taken with as string, so a null cell also counts as emptied and
            // leads to deletion.
            _grid.CellEndEdit += (sender, e) => Write((string)_grid.Rows[e.RowIndex].Cells[0].Value, _grid.Rows[e.RowIndex].Cells[1].Value as string);
            Controls.Add(_grid);
        }

        /// <summary>The entries declared on ConfigEntry and CoreConfig.</summary>
        public static ConfigEntry[] KnownEntries() =>
            new[] { typeof(ConfigEntry), typeof(CoreConfig) }
                .SelectMany(t => t.GetFields(BindingFlags.Public | BindingFlags.Static))
                .Where(f => f.FieldType == typeof(ConfigEntry))
                .Select(f => (ConfigEntry)f.GetValue(null))
                .ToArray();

        private static void Write(string name, string value)
        {
            using (var key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(ConfigManager.CONFIG_KEY))
            {
                if (string.IsNullOrEmpty(value))
                {
                    // Passing false makes deleting a value that isn't there a no-op instead of an
                    // error.
                    key.DeleteValue(name, false);
                }
                else
                {
                    // The value is written as text whatever type the entry has.
                    key.SetValue(name, value);
                }
            }
        }
    }
}
