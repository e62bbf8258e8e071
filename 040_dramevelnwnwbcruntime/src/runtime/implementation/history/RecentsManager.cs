/*
 * Tracks the nodes opened during this run in an in-memory list and returns them ordered by use
 * count or by last use. AddRecent updates the list under a lock and starts a history write through
 * HistoryManager without waiting for it. It then raises RecentsChanged. RecentSystemsManager
 * separately keeps up to ten systems in the settings, newest first, as one text value of
 * tab-separated pairs on newline-separated lines.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation.favorites;
using dramevel.nw.nwbc.settings;
using dramevel.nw.nwbc.util.sqlite.Internals;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.runtime.implementation.history
{
    /// <summary>
    /// The nodes opened in this run, most recently and most frequently used. Each opening also goes into the
    /// history database.
    /// </summary>
    public class RecentsManager
    {
        /// <summary>
        /// Also serves as the lock object; AddRecent and both getters touch the list only while
        /// holding it.
        /// </summary>
        private readonly List<Recent> _recents = new List<Recent>();

        public event EventHandler RecentsChanged;

        /// <summary>Counts an opening of the node (a new recent the first time) and writes it to the history.</summary>
        public Recent AddRecent(Node node)
        {
            // Without a URL the node is neither counted nor written to the history.
            if (node?.Url == null)
            {
                return null;
            }

            Recent recent;
            lock (_recents)
            {
                // A node counts as the same recent only when both Id and URL match; the same Id
                // with another URL becomes a separate entry.
                recent = _recents.FirstOrDefault(r => r.NodeId == node.Id && r.Url == node.Url);
                if (recent == null)
                {
                    recent = new Recent
                    {
                        NodeId = node.Id,
                        Url = node.Url,
                        AppType = node.CanvAppType,
                        ConnectionGuid = node.Connection?.LandscapeService?.GUID,
                    };
                    _recents.Add(recent);
                }

                // The title is refreshed on every opening, so a renamed node shows its newest
                // name.
                recent.DisplayName = node.DisplayName;
                recent.UseCount++;
                recent.LastUsed = DateTime.Now;
            }

            Connection connection = node.Connection;
            // Runs on a worker task and is not awaited; a failure reaches only the log, through
            // the faulted-only continuation. SystemInfo is "SystemId,Client", or null when the
            // connection has no system id.
            HistoryManager.AddHistoryItem(new HistoryItem
                {
                    Title = node.DisplayName,
                    Url = node.Url,
                    Type = node.CanvAppType,
                    SystemInfo = connection?.SystemId == null ? null : connection.SystemId + "," + connection.Client,
                    Timestamp = recent.LastUsed,
                })
                .ContinueWith(t => Log.LogException(t.Exception, "Could not write the history"), System.Threading.Tasks.TaskContinuationOptions.OnlyOnFaulted);
            // Raised after the lock is released and once the history write has started, not
            // finished.
            RecentsChanged?.Invoke(this, EventArgs.Empty);
            return recent;
        }

        /// <summary>Tells the listeners that a recent changed (for example got its title later).</summary>
        public void UpdateRecent(Recent recent) => RecentsChanged?.Invoke(this, EventArgs.Empty);

        /// <summary>The most frequently used recents, most used first.</summary>
        public IList<Recent> GetRecentsMfu(int count = 10)
        {
            lock (_recents)
            {
                // Ties in use count go to the later use. ToList copies the selection, so callers
                // iterate without holding the lock.
                return _recents.OrderByDescending(r => r.UseCount).ThenByDescending(r => r.LastUsed).Take(count).ToList();
            }
        }

        /// <summary>The most recently used recents, newest first.</summary>
        public IList<Recent> GetRecentsLru(int count = 10)
        {
            lock (_recents)
            {
                return _recents.OrderByDescending(r => r.LastUsed).Take(count).ToList();
            }
        }
    }

    /// <summary>The systems the user logged on to lately, newest first, kept in the settings.</summary>
    public class RecentSystemsManager
    {
        private const string SettingName = "RecentSystems";
        private const int MaxSystems = 10;

        private class RecentSystem : IRecentSystem
        {
            public string ServiceGuid { get; set; }

            public string ServiceName { get; set; }
        }

        public void AddRecentSystem(Connection connection)
        {
            string guid = connection?.LandscapeService?.GUID;
            if (guid == null)
            {
                return;
            }

            // Drops any stored entry with this GUID, so re-adding a system moves it to the front
            // instead of duplicating it. With ten stored and a new one added, Take below drops the
            // oldest.
            List<IRecentSystem> systems = GetRecentSystems(MaxSystems).Where(s => s.ServiceGuid != guid).ToList();
            systems.Insert(0, new RecentSystem { ServiceGuid = guid, ServiceName = connection.Name });
            // Each entry becomes "guid<TAB>name", with entries joined by newlines; Persist writes
            // the settings out after the store.
            Settings.INSTANCE.Store(SettingName, string.Join("\n", systems.Take(MaxSystems).Select(s => s.ServiceGuid + "\t" + s.ServiceName)));
            Settings.INSTANCE.Persist();
        }

        /// <summary>
        /// Lines that do not split into exactly two tab-separated parts are skipped, and a missing
        /// setting gives an empty list.
        /// </summary>
        public IList<IRecentSystem> GetRecentSystems(int count) =>
            (Settings.INSTANCE.Fetch(SettingName, "") ?? "")
            .Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries)
            .Select(line => line.Split('\t'))
            .Where(parts => parts.Length == 2)
            .Select(parts => (IRecentSystem)new RecentSystem { ServiceGuid = parts[0], ServiceName = parts[1] })
            .Take(count)
            .ToList();
    }
}
