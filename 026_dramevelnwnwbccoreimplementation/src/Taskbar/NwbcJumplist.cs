/*
 * Maintains the Windows taskbar jump list, which has a custom category filled from the most
 * frequently used recents and two user tasks for a new window and a new tab. Each entry links to
 * NwbcTaskbarHandler.exe beside this assembly, and its arguments carry a command number, the last
 * used shell window handle and a payload. Construction builds the list and subscribes to recents
 * changes, which refill the category. ClearJumpList empties the list and flags it, so the next
 * recents change rebuilds it. ExecuteJumpListCommand maps a command and payload back into a
 * navigation.
 */
using System;
using System.IO;
using System.Reflection;
using dramevel.nw.nwbc.core.implementation.Taskbar.api;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.httpruntime.core;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.sapguiruntime.core;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.win32;
using JumpList = dramevel.nw.nwbc.core.implementation.Taskbar.api.JumpList;

namespace dramevel.nw.nwbc.core.implementation.Taskbar
{
	public class NwbcJumplist
    {
        /// <summary>
        /// Stays null when the jump list is disabled, because only InitNwbcJumpList assigns it and
        /// only after the enabled check; RefreshJumpList relies on that null rather than checking
        /// _jumplistEnabled.
        /// </summary>
        private JumpList _jumpList;
        /// <summary>
        /// Created anew by each BuildJumpList; the other paths clear and refill this same instance,
        /// and ClearJumpList removes it from the list while keeping the reference.
        /// </summary>
        private JumpListCustomCategory _frequentCategory;
        private readonly bool _jumplistEnabled;
        //Flag which code check at which times the jumplist has to be rebuild and therefore needs to be initialized again.
        private bool _needsToRebuild;
        /// <summary>
        /// Standard Win32 message id of WM_COPYDATA, handed to the window message filter in
        /// InitNwbcJumpList.
        /// </summary>
        private const uint WM_COPYDATA = 0x004A;
        #region Jumplist-Task arguments

        //Argument which open new window/tab
        private const String _NEWWINDOW_ = "newwindow";
        private const String _NEWTAB_ = "newtab";
        /// <summary>
        /// The numeric value is written as the first token of every link's arguments: 50100 for a
        /// recent, 50101 for a task.
        /// </summary>
        public enum JumplistCommand
        {
            //Command associated with the jumplist-tasks( right click at taskbarIcon)
            RecentCmd = 50100,
            TaskCmd = 50101
        }

        #endregion



        public NwbcJumplist()
        {
            // Fixed for the lifetime of the instance; InitNwbcJumpList, OnRecentsChanged,
            // BuildJumpList, FillFrequentCategory and ClearJumpList each return at once when it is
            // false.
            _jumplistEnabled = CoreHelper.RunningOnWin7;
            InitNwbcJumpList();
        }


      

        #region JumpListUpdateTrigger

        /// <summary>
        /// Called later or even at decendant UI classes, which supports the taskbar jump list action ( right click at taskbar icon).
        /// </summary>
        internal void InitNwbcJumpList()
        {
            using (new Footprint<Ambits.Taskbar>("NwbcJumplist.InitNwbcJumpList"))
            {
                if (false == _jumplistEnabled)
                {
                    Log<Ambits.Taskbar>.Verbose("NwbcJumplist._jumplistEnabled = false => return directly");
                    return;
                }

                // Adds WM_COPYDATA to the process's window message filter before any list exists;
                // this happens even if creating the list then fails.
                Native.ChangeWindowMessageFilter(WM_COPYDATA, Native.MSGFLT_ADD);

                // If creating or building the list throws, the exception is only logged and the
                // RecentsChanged subscription is skipped, so later recents changes do not reach
                // the list; _jumpList may still be set if BuildJumpList was the part that threw.
                try
                {
                    _jumpList = JumpList.CreateJumpList();
                    BuildJumpList();

                    // add event handler for recents change event
                    FederatedRuntime.INSTANCE.RecentsManager.RecentsChanged += OnRecentsChanged;
                }
                catch (Exception e)
                {
                    Log<Ambits.Taskbar>.Debug("Could not create jumplist: " + e.Message);
                }
            }
        }

        private void OnRecentsChanged(object sender, EventArgs e)
        {
            using (new Footprint<Ambits.Taskbar>("NwbcJumplist.OnRecentsChanged"))
            {
                if (false == _jumplistEnabled)
                {
                    Log<Ambits.Taskbar>.Verbose("NwbcJumplist._jumplistEnabled = false => return directly");
                    return;
                }

                // Set by ClearJumpList, which removed the category and the user tasks; rebuilding
                // re-adds a fresh category and the tasks before the refill below.
                if (_needsToRebuild == true)
                {
                    _needsToRebuild = false;
                    Log<Ambits.Taskbar>.Verbose("NwbcJumplist needs to be completely rebuild");
                    BuildJumpList();
                }

                // FillFrequentCategory only appends, so without this clear every recents change
                // would add the same recents again.
                if (_frequentCategory != null)
                {
                    _frequentCategory.ClearJumpListItems();
                }
                String exePath = GetExePath();
                ShellWindow shellWindow = GetShellWindow();
                if (String.IsNullOrEmpty(exePath) || shellWindow == null)
                {
                    Log<Ambits.Taskbar>.Verbose("Exe path or ShellWindow not found. Could not use Jumplist Feature.");
                    return;
                }
                FillFrequentCategory(exePath, shellWindow.HWND);
                // Changes to categories and tasks take effect only on Refresh, so every path that
                // alters the list ends with it.
                _jumpList.Refresh();
            }
        }

        #endregion


        #region JumpListBuilding

        /// <summary>
        /// Builds the Nwbc jumplist at first time.
        /// </summary>
        /// <returns></returns>
        internal void BuildJumpList()
        {
            using (new Footprint<Ambits.Taskbar>("NwbcJumplist.BuildJumpList"))
            {
                if (false == _jumplistEnabled)
                {
                    Log<Ambits.Taskbar>.Verbose("NwbcJumplist._jumplistEnabled = false => return directly");
                    return;
                }

                // with no passed ShellWindow the method will return the correct focused window
                String exePath = GetExePath();
                ShellWindow shellWindow = GetShellWindow();

                if (String.IsNullOrEmpty(exePath) || shellWindow == null)
                {
                    Log<Ambits.Taskbar>.Verbose("Exe path or ShellWindow not found. Could not use Jumplist Feature.");
                    return;
                }

                // A new category with the translated title is filled before it is attached, then
                // the user tasks are added with the same exe path and window handle.
                _frequentCategory = new JumpListCustomCategory(Translation.Get(NwbcTextID.TXT_NWBC_TASKBAR_JUMPLIST_FREQUENT));
                FillFrequentCategory(exePath, shellWindow.HWND);

                _jumpList.AddCustomCategories(_frequentCategory);
                FillUserTasks(exePath, shellWindow.HWND);
                _jumpList.Refresh();
            }
        }

        /// <summary>
        /// Builds two task links to the handler exe, both using icon index 0 of the main assembly.
        /// With hwnd 6699 the new-window link carries "50101 6699 newwindow" and the new-tab link
        /// "50101 6699 newtab". It only adds, so callers refilling it clear user tasks first and
        /// call Refresh afterwards.
        /// </summary>
        private void FillUserTasks(String strExe, IntPtr hwnd)
        {
            JumpListLink newWindowLink = new JumpListLink(strExe, Translation.Get(NwbcTextID.TXT_NWBC_TASKBAR_JUMPLIST_NEWWINDOW))
            {
                Arguments = (int)JumplistCommand.TaskCmd + " " + hwnd + " " + _NEWWINDOW_,
                IconReference = new IconReference(SystemUtil.GetMainAssembly().Location, 0)
            };


            JumpListLink newTabLink = new JumpListLink(strExe, Translation.Get(NwbcTextID.TXT_NWBC_TASKBAR_JUMPLIST_NEWTAB))
            {
                Arguments = (int)JumplistCommand.TaskCmd + " " + hwnd + " " + _NEWTAB_,
                IconReference = new IconReference(SystemUtil.GetMainAssembly().Location, 0)
            };

            _jumpList.AddUserTasks(newWindowLink);
            Log<Ambits.Taskbar>.Verbose("Added Task item to jumplist with argument: ", newWindowLink.Arguments);
            _jumpList.AddUserTasks(newTabLink);
            Log<Ambits.Taskbar>.Verbose("Added Task item to jumplist with argument: ", newTabLink.Arguments);
        }

        /// <summary>
        /// Appends one link per recent in the order GetRecentsMfu returns them, and each entry must
        /// be a Recent. With handle 6699 and node id N the arguments read "50100 6699 N", which
        /// ExecuteJumpListCommand later matches by NodeId. It returns unchanged when the list or
        /// category does not exist yet, and never clears or refreshes on its own.
        /// </summary>
        public void FillFrequentCategory(String strExe, IntPtr handle)
        {
            using (new Footprint<Ambits.Taskbar>("NwbcJumplist.ClearJumpList"))
            {
                if (false == _jumplistEnabled)
                {
                    Log<Ambits.Taskbar>.Verbose("NwbcJumplist._jumplistEnabled = false => return directly");
                    return;
                }
                if (_jumpList == null || _frequentCategory == null)
                {
                    return;
                }
                var recents = FederatedRuntime.INSTANCE.RecentsManager.GetRecentsMfu();

                foreach (var w in recents)
                {
                    Recent r = (Recent)w;
                    JumpListLink installedAppLink = new JumpListLink(strExe, r.DisplayName)
                    {
                        Arguments = (int)JumplistCommand.RecentCmd + " " + handle.ToString() + " " + r.NodeId,
                        IconReference = new IconReference(SystemUtil.GetMainAssembly().Location, 0)
                    };
                    _frequentCategory.AddJumpListItems(installedAppLink);
                }
            }
        }

        #endregion


        #region Action_Click_At_JumpList
        /// <summary>
        /// For TaskCmd it opens the new tab page, with NewWin when argument equals "newwindow" and
        /// with Replace for any other value such as "newtab". The HTTP and SAP GUI checks run
        /// independently, so a connection of neither type does nothing. For RecentCmd it finds the
        /// recent whose NodeId equals argument and navigates to its node with Replace. Unmatched
        /// ids and null nodes end without navigation.
        /// </summary>
        public static async void ExecuteJumpListCommand(JumplistCommand cmd, String argument)
        {
            using (new Footprint<Ambits.Taskbar>("NwbcJumplist.ExecuteJumpListCommand: " + "cmd = " + Enum.GetName(typeof(JumplistCommand), cmd)
                + "; argument = " + argument))
            {
                if (cmd == JumplistCommand.TaskCmd)
                {
                    // the default New Tab Page is handle like a favorite page and the navigation mode
                    // is replace and we have to set the new tab!
                    LsapiNavMode navmode = LsapiNavMode.Replace;
                    if (argument == _NEWWINDOW_)
                    {
                        navmode = LsapiNavMode.NewWin;
                    }

                    // http runtime, restore the initial new tab page node
                    if (FederatedRuntime.INSTANCE.ActivePrimaryConnection is HttpConnection)
                    {
                        Node newTabPageNode = FederatedRuntime.INSTANCE.GetNewTabPageNode();

                        if (newTabPageNode != null)
                        {
                            Log<Ambits.Taskbar>.Verbose("Execute Jumplist Task Command: ", navmode);

                            NavigationContext nc = new NavigationContext(newTabPageNode)
                            {
                                NavigationMode = navmode
                            };
                            App.Current.NavigationController.Navigate(nc);
                        }
                    }

                    // sapgui runtime, restore the initial new tab page node
                    if (FederatedRuntime.INSTANCE.ActivePrimaryConnection is SapGuiConnection)
                    {
                        App.Current.NavigationController.NavigateToSapGuiPage("NewTab", true, navmode);
                    }
                }
                else if (cmd == JumplistCommand.RecentCmd)
                {
                    Node n = null;

                    var recents = FederatedRuntime.INSTANCE.RecentsManager.GetRecentsMfu();

                    // Only the first recent with a matching NodeId is used; the loop stops after
                    // awaiting its node, which is the method's only await.
                    foreach (var w in recents)
                    {
                        Recent r = (Recent)w;
                        if (r.NodeId == argument)
                        {
                            n = await r.CreateNode();
                            break;
                        }
                    }
                    if (n != null)
                    {
                        Log<Ambits.Taskbar>.Verbose("Execute Jumplist Recent Command: ", n.DisplayName);

                        NavigationContext nc = new NavigationContext(n)
                        {
                            NavigationMode = LsapiNavMode.Replace
                        };

                        App.Current.NavigationController.Navigate(nc);
                    }
                }
            }
        }
        #endregion

        /// <summary>
        /// Removes the user tasks and the frequent category and refreshes. It then sets
        /// _needsToRebuild even when no list exists, so the next OnRecentsChanged calls
        /// BuildJumpList instead of refilling the detached category.
        /// </summary>
        public void ClearJumpList()
        {
            using (new Footprint<Ambits.Taskbar>("NwbcJumplist.ClearJumpList"))
            {
                if (false == _jumplistEnabled)
                {
                    Log<Ambits.Taskbar>.Verbose("NwbcJumplist._jumplistEnabled = false => return directly");
                    return;
                }
                // Clean whole jump list
                if (_jumpList != null)
                {
                    _jumpList.ClearAllUserTasks();

                    if (_frequentCategory != null)
                    {
                        _jumpList.RemoveCategory(_frequentCategory);
                    }

                    _jumpList.Refresh();
                }
                _needsToRebuild = true; //Set flag to tell next time used, that it needs to recreate the jumplist.
            }
        
        }

        /// <summary>
        /// Refills the existing category and user tasks in place and does not consult
        /// _needsToRebuild; only OnRecentsChanged performs the rebuild after ClearJumpList.
        /// </summary>
        public void RefreshJumpList()
        {
            using (new Footprint())
            {
                if (_jumpList == null)
                {
                    return;
                }
                if (_frequentCategory != null)
                {
                    _frequentCategory.ClearJumpListItems();
                }

                String exePath = GetExePath();
                ShellWindow shellWindow = GetShellWindow();

                if (String.IsNullOrEmpty(exePath) || shellWindow == null)
                {
                    Log<Ambits.Taskbar>.Verbose("Exe path or ShellWindow not found. Could not use Jumplist Feature.");
                    return;
                }

                // with no passed ShellWindow the method will return the correct focused window
                FillFrequentCategory(exePath, shellWindow.HWND);

                // Clear all user tasks and fill them again because one holds the default value of the last active shell window 
                _jumpList.ClearAllUserTasks();
                FillUserTasks(exePath, shellWindow.HWND);
                _jumpList.Refresh();
            }
        }

        /// <summary>
        /// This method gets the executable file path of the assembly
        /// </summary>
        /// <returns>the executable file path of the assembly</returns>
        private static String GetExePath()
        {
            String strExePath = null;

            String strCodeBase = Path.GetDirectoryName(new Uri(Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath);
            if (strCodeBase != null)
            {
                // the taskbar handler allways resides in the same folder
                strExePath = Path.Combine(strCodeBase, "NwbcTaskbarHandler.exe");

                Log<Ambits.Taskbar>.Verbose("Path of NwbcTaskbarHandler.exe is ", strExePath);
            }

            // The path is empty only when GetDirectoryName returned null, as for a root path;
            // callers treat null or empty as unusable.
            if (String.IsNullOrEmpty(strExePath))
            {
                Log<Ambits.Taskbar>.Verbose("Exe path of NwbcTaskbarHandler not found. Could not use Jumplist Feature.");
            }

            return strExePath;
        }

        /// <summary>
        /// May return null; every caller checks that together with the exe path.
        /// </summary>
        private static ShellWindow GetShellWindow()
        {
            return ShellWindow.LastUsedShellWindow;
        }
    }
}
