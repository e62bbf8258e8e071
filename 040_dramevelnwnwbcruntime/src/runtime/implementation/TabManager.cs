using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Web.Script.Serialization;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.httpruntime.navigation.core;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.runtime.implementation
{
    /// <summary>
    /// The kept tabs (pinned tabs restored at the next start): one file in the user's folder, read when the manager
    /// is made and again on <see cref="Reload"/>.
    /// </summary>
    public class TabManager
    {
        private readonly object _lock = new object();
        private List<Tab> _tabs = new List<Tab>();
        private readonly Task _initialLoad;

        public TabManager() : this(Path.Combine(CfgUtil.UserFolderPath, "PinnedTabs.json"))
        {
        }

        public TabManager(string filePath)
        {
            FilePath = filePath;
            _initialLoad = Reload();
        }

        public string FilePath { get; }

        /// <summary>True while the kept tabs are first being read.</summary>
        public bool IsInitial => !_initialLoad.IsCompleted;

        public bool HasPinnedTabs()
        {
            lock (_lock)
            {
                return _tabs.Any(t => t.IsPinned);
            }
        }

        public IList<ITab> Tabs
        {
            get
            {
                lock (_lock)
                {
                    return _tabs.OrderBy(t => t.SortIndex).Cast<ITab>().ToList();
                }
            }
        }

        /// <summary>The kept tab with the id; null when there is none.</summary>
        public ITab GetTab(string tabId)
        {
            lock (_lock)
            {
                return _tabs.FirstOrDefault(t => t.TabId == tabId);
            }
        }

        /// <summary>Keeps the tab (replacing the kept one with its id) and, when asked, saves the kept tabs.</summary>
        public void UpdateTab(ITab tab, bool persist)
        {
            if (tab == null)
            {
                return;
            }
            lock (_lock)
            {
                _tabs.RemoveAll(t => t.TabId == tab.TabId);
                _tabs.Add(Copy(tab));
                if (persist)
                {
                    Save();
                }
            }
        }

        /// <summary>Reads the kept tabs from the file again (another process may have changed them).</summary>
        public Task Reload() =>
            Task.Run(() =>
            {
                List<Tab> tabs = new List<Tab>();
                try
                {
                    if (File.Exists(FilePath))
                    {
                        tabs = new JavaScriptSerializer().Deserialize<List<Tab>>(File.ReadAllText(FilePath)) ?? tabs;
                    }
                }
                catch (System.Exception e)
                {
                    Log.LogException(e, "Could not read the kept tabs from ", FilePath);
                }
                lock (_lock)
                {
                    _tabs = tabs;
                }
            });

        private void Save()
        {
            try
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(FilePath)));
                File.WriteAllText(FilePath, new JavaScriptSerializer().Serialize(_tabs));
            }
            catch (IOException e)
            {
                Log.LogException(e, "Could not save the kept tabs to ", FilePath);
            }
        }

        private static Tab Copy(ITab tab) => new Tab
        {
            TabId = tab.TabId,
            NodeId = tab.NodeId,
            Title = tab.Title,
            CustomTitle = tab.CustomTitle,
            IsCustomTitle = tab.IsCustomTitle,
            Url = tab.Url,
            IconPath = tab.IconPath,
            IsPinned = tab.IsPinned,
            SortIndex = tab.SortIndex,
            Type = tab.Type,
            CanvasType = tab.CanvasType,
        };
    }
}
