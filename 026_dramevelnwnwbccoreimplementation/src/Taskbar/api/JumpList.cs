/*
 * Collects jump list entries in memory and writes them to the program's taskbar button through
 * WPF's System.Windows.Shell.JumpList. Links are either grouped into named custom categories or
 * kept as plain user tasks. Adding or removing entries only changes these lists: nothing reaches
 * the taskbar until Refresh runs. Refresh builds a fresh shell list (categories first, then tasks)
 * and applies it to the current WPF application. CoreHelper reports whether the system is Windows
 * 7 or later.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using Shell = System.Windows.Shell;

namespace dramevel.nw.nwbc.core.implementation.Taskbar.api
{
    /// <summary>Windows version checks of the taskbar features.</summary>
    public static class CoreHelper
    {
        /// <summary>True on Windows 7 or later (taskbar jump lists and tab thumbnails).</summary>
        public static bool RunningOnWin7
        {
            get
            {
                // Only NT systems of version 6.1 or higher pass: 6.0 gives false, and 10.0 gives
                // true.
                return Environment.OSVersion.Platform == PlatformID.Win32NT && Environment.OSVersion.Version >= new Version(6, 1);
            }
        }
    }

    /// <summary>An icon in a file (exe or dll) by its index.</summary>
    public struct IconReference
    {
        public IconReference(string modulePath, int resourceId)
        {
            ModulePath = modulePath;
            ResourceId = resourceId;
        }

        public string ModulePath { get; }

        public int ResourceId { get; }
    }

    /// <summary>A task of the jump list: starts the program at Path with Arguments.</summary>
    public class JumpListLink : IJumpListItem
    {
        public JumpListLink(string pathValue, string titleValue)
        {
            Path = pathValue;
            Title = titleValue;
        }

        public string Path { get; set; }

        public string Title { get; set; }

        public string Arguments { get; set; }

        public IconReference IconReference { get; set; }

        /// <summary>
        /// A null category leaves the task in the list's Tasks section. An unset IconReference is
        /// the default struct, so it gives a null module path and index 0.
        /// </summary>
        internal Shell.JumpTask ToJumpTask(string category)
        {
            return new Shell.JumpTask
            {
                ApplicationPath = Path,
                Title = Title,
                Arguments = Arguments,
                IconResourcePath = IconReference.ModulePath,
                IconResourceIndex = IconReference.ResourceId,
                CustomCategory = category
            };
        }
    }

    /// <summary>A named group of links in the jump list.</summary>
    public class JumpListCustomCategory
    {
        /// <summary>
        /// Links keep the order they were added in, and duplicates are kept.
        /// </summary>
        private readonly List<JumpListLink> _items = new List<JumpListLink>();

        public JumpListCustomCategory(string categoryName)
        {
            Name = categoryName;
        }

        public string Name { get; }

        internal IEnumerable<JumpListLink> Items
        {
            get { return _items; }
        }

        public void AddJumpListItems(params JumpListLink[] items)
        {
            _items.AddRange(items);
        }

        public void ClearJumpListItems()
        {
            _items.Clear();
        }
    }

    /// <summary>
    /// The jump list of the program's taskbar button: user tasks and custom categories, written to the taskbar by
    /// Refresh (through the WPF shell jump list).
    /// </summary>
    public class JumpList
    {
        private readonly List<JumpListLink> _userTasks = new List<JumpListLink>();
        private readonly List<JumpListCustomCategory> _categories = new List<JumpListCustomCategory>();

        /// <summary>
        /// The private constructor makes CreateJumpList the only way to get an instance.
        /// </summary>
        private JumpList()
        {
        }

        public static JumpList CreateJumpList()
        {
            return new JumpList();
        }

        public void AddUserTasks(params JumpListLink[] tasks)
        {
            _userTasks.AddRange(tasks);
        }

        public void ClearAllUserTasks()
        {
            _userTasks.Clear();
        }

        public void AddCustomCategories(params JumpListCustomCategory[] categories)
        {
            _categories.AddRange(categories);
        }

        /// <summary>
        /// Removes the first entry equal to this reference; a category that is not in the list is
        /// ignored.
        /// </summary>
        public void RemoveCategory(JumpListCustomCategory category)
        {
            _categories.Remove(category);
        }

        public void Refresh()
        {
            // A new list is built on every call, so entries cleared or removed since the last
            // Refresh drop off the taskbar.
            var list = new Shell.JumpList();
            foreach (JumpListCustomCategory category in _categories)
            {
                foreach (JumpListLink link in category.Items)
                {
                    list.JumpItems.Add(link.ToJumpTask(category.Name));
                }
            }
            foreach (JumpListLink link in _userTasks)
            {
                list.JumpItems.Add(link.ToJumpTask(null));
            }
            // Without a current WPF Application, the built list is discarded and the taskbar keeps
            // its old one.
            if (Application.Current != null)
            {
                Shell.JumpList.SetJumpList(Application.Current, list);
                // SetJumpList attaches the list to the application, and Apply commits it to the
                // taskbar.
                list.Apply();
            }
        }
    }
}
