/*
 * Search splits the query into words, shows it through the title callback and runs FindFiles on a
 * worker task over the user's documents and desktop folders; the list of paths it returns becomes
 * the list box's items. FindFiles walks the folders depth-first with a stack, keeps the files
 * whose names contain every word and stops at 200 hits. A double click on an entry hands the
 * selected path to Process.Start.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Controls;
using System.Windows.Input;

namespace dramevel.nw.nwbc.search.implementation.ui
{
    /// <summary>
    /// The desktop search of systems without the Windows search protocol: the files in the user's documents and
    /// desktop whose names contain the query words, listed for opening with a double click.
    /// </summary>
    public class DesktopSearchCanvas : Grid
    {
        private const int MaxResults = 200;
        private readonly Action<string> _setTitle;
        private readonly ListBox _results = new ListBox();

        public DesktopSearchCanvas(Action<string> setTitle)
        {
            _setTitle = setTitle;
            Children.Add(_results);
            _results.MouseDoubleClick += OnOpen;
        }

        public async void Search(string query)
        {
            _setTitle?.Invoke(query);
            // Spaces and double quotes both split, so `report "q3 plan"` gives report, q3 and
            // plan; a null or blank query gives no words, and FindFiles then returns an empty
            // list.
            string[] words = (query ?? "").Split(new[] { ' ', '"' }, StringSplitOptions.RemoveEmptyEntries);
            // The folder walk runs off the calling thread, so a large tree does not block it; the
            // list is filled when the walk is done.
            List<string> found = await Task.Run(() => FindFiles(SearchRoots(), words));
            _results.ItemsSource = found;
        }

        /// <summary>
        /// Folders that don't exist are dropped, and Distinct keeps a folder named twice from being
        /// searched twice.
        /// </summary>
        private static IEnumerable<string> SearchRoots() => new[]
        {
            Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments),
            Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
        }.Where(Directory.Exists).Distinct();

        /// <summary>The files under the roots whose names contain all words (case-insensitive), at most 200.</summary>
        public static List<string> FindFiles(IEnumerable<string> roots, string[] words)
        {
            var found = new List<string>();
            var folders = new Stack<string>(roots);
            // The loop also ends when no words are left, so an empty query lists nothing rather
            // than every file.
            while (folders.Count > 0 && found.Count < MaxResults && words.Length > 0)
            {
                string folder = folders.Pop();
                // A folder that can't be read (access denied or an I/O error) is skipped together
                // with its subfolders, and the walk goes on.
                try
                {
                    // Take adds only what still fits: with 195 hits found, at most 5 come from
                    // this folder.
                    found.AddRange(Directory.EnumerateFiles(folder)
                        .Where(f => words.All(w => Path.GetFileName(f).IndexOf(w, StringComparison.OrdinalIgnoreCase) >= 0))
                        .Take(MaxResults - found.Count));
                    // Subfolders are pushed after this folder's files are taken and popped
                    // last-in-first-out, which makes the walk depth-first.
                    foreach (string sub in Directory.EnumerateDirectories(folder))
                    {
                        folders.Push(sub);
                    }
                }
                catch (UnauthorizedAccessException)
                {
                }
                catch (IOException)
                {
                }
            }
            return found;
        }

        private void OnOpen(object sender, MouseButtonEventArgs e)
        {
            if (_results.SelectedItem is string file)
            {
                Process.Start(file);
            }
        }
    }
}
