/*
 * Receives calls from the process agent and turns them into work in this UI process: refreshing
 * the taskbar jump list, reloading favorites, pinned tabs or history, applying configuration
 * values changed elsewhere, and opening SAP shortcuts or external URLs. Most handlers log and then
 * pass their work as a callback to UI.Thread.BeginRun. TryExecStartupCmd checks whether the
 * current connections can take a startup command and answers the agent with true or false. On true
 * it schedules NavigateToShortcut or NavigateToExternalUrl, which build nodes, sessions or
 * navigation contexts and hand them to the application's navigation controller.
 */
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.core.implementation.canvas.browser;
using dramevel.nw.nwbc.core.implementation.sapgui;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.core.implementation.Taskbar;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.fioriruntime.windowexternal;
using dramevel.nw.nwbc.httpruntime.windowexternal.implementation;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.processagent.contract;
using dramevel.nw.nwbc.remoting.implementation;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.sqlite.Internals;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;
using Ambits = dramevel.nw.nwbc.util.trace.ambit.Ambits;
using CanvasAppType = dramevel.nw.nwbc.model.api.runtime.CanvasAppType;
using Connection = dramevel.nw.nwbc.model.api.runtime.Connection;
using ConnectionType = dramevel.nw.nwbc.model.api.runtime.ConnectionType;
using DataSource = dramevel.nw.nwbc.model.api.runtime.DataSource;
using EpcmNavMode = dramevel.nw.nwbc.model.api.runtime.EpcmNavMode;
using Footprint = dramevel.nw.nwbc.util.trace.Footprint;
using LsapiNavMode = dramevel.nw.nwbc.model.api.runtime.LsapiNavMode;
using Node = dramevel.nw.nwbc.model.api.runtime.Node;
using StartupType = dramevel.nw.nwbc.remoting.implementation.StartupType;
using Task = System.Threading.Tasks.Task;

namespace dramevel.nw.nwbc.core.implementation.processagent;

/// <summary>
/// The UI core listener for calls from process agents.
/// </summary>
public class AgentUiListener : IClientListener
{
    /// <summary>
    /// Commands from the agent are accepted and ignored.
    /// </summary>
    public void CommandReceived(string cmdName)
    {
        //Empty
    }

    public void RefreshJumpList()
    {
        // The footprint spans the BeginRun call, which is given the jump-list refresh as a
        // callback.
        using (new Footprint())
        {
            UI.Thread.BeginRun((_, args) => { NwbcTaskbar.Instance.RefreshJumpList(); });
        }
    }

    /// <summary>
    /// Refreshes one kind of shared data after another process changed it. Inside the UI-thread
    /// callback nothing happens unless there is an established primary connection that has a
    /// landscape service.
    /// </summary>
    public void SyncData(string serviceId, DataSource dataSource)
    {
        using (new Footprint())
        {
            Log<Ambits.ProcessAgent>.Verbose($"SyncData(serviceId={serviceId}, dataSource={dataSource}");

            UI.Thread.BeginRun(async (_, args) =>
            {
                if (FederatedRuntime.INSTANCE.ActivePrimaryConnection == null) return;

                if (FederatedRuntime.INSTANCE.ActivePrimaryConnection.Status.State != ConnectionState.Established)
                    return;

                if (FederatedRuntime.INSTANCE.ActivePrimaryConnection.LandscapeService == null) return;

                // Static list of open shell windows. The shared store is reloaded once, and only
                // when at least one window is open; then each window refreshes its own view of it.
                var windows = ShellWindow.__openShellWindows;
                if (windows.Count > 0)
                {
                    // Example: for Favorites the favorites manager reloads with false, and after
                    // that reload is awaited each window rebuilds its favorites tree. A data
                    // source other than the three checked here causes no work.
                    if (dataSource == DataSource.Favorites)
                    {
                        var favManager = await App.Current.GetFavoritesManager();
                        await favManager.Reload(false);
                    }

                    if (dataSource == DataSource.PinnedTabs) await App.Current.TabManager.Reload();

                    // History is not reloaded here. The static HistoryChanged event is raised with
                    // Immediate, and the null-conditional call skips it when nothing subscribes.
                    if (dataSource == DataSource.History)
                        HistoryManager.HistoryChanged?.Invoke(TransactionType.Immediate);
                }

                foreach (var window in windows)
                {
                    var vm = window._tabbedContainer.ViewModel;
                    // Windows whose tabbed container has no view model are skipped.
                    if (vm != null)
                    {
                        if (dataSource == DataSource.Favorites)
                            await vm.RefreshFavoritesTree();

                        if (dataSource == DataSource.PinnedTabs) await vm.RefreshPinnedTabs();

                        if (dataSource == DataSource.History) await vm.RefreshNewTabPages();
                    }
                }
            });
        }
    }

    /// <summary>
    /// The integer id is cast to CfgEnums for both the log and the update, and the cast does not
    /// check that the value names a defined member. The new value is written on the UI thread
    /// through the config method for values coming from another process.
    /// </summary>
    public void ConfigPropertyChanged(int propertyId, string sNewValue)
    {
        using (new Footprint())
        {
            Log<Ambits.ProcessAgent>.Verbose($"ConfigPropertyChanged(propertyId={(CfgEnums)propertyId}, newValue={sNewValue}");

            UI.Thread.BeginRun((_, args) =>
                { NwbcConfig.INSTANCE.SetSinglePropValueFromOtherProcess((CfgEnums)propertyId, sNewValue); }
            );
        }
    }

    /// <summary>
    /// Decides whether this process can run a startup command and returns the answer to the agent.
    /// Checks run in order and each failure returns false. The command must be set and a primary
    /// connection must exist. An SAP shortcut needs an SAPGUI primary connection, and an external
    /// URL needs a non-SAPGUI one.
    /// </summary>
    public bool TryExecStartupCmd(string startupCmd, StartupType type)
    {
        using (new Footprint())
        {
            Log<Ambits.ProcessAgent>.Verbose($"ExecShortcut(shortcut={startupCmd}, type={type}");

            if (!startupCmd.IsSet())
            {
                Log<Ambits.ProcessAgent>.Verbose(
                    "StartupCmd is not set. Could not execute given external startup command => Return false to ProcessAgent.");
                return false;
            }

            if (FederatedRuntime.INSTANCE.ActivePrimaryConnection == null)
            {
                Log<Ambits.ProcessAgent>.Verbose(
                    "ActivePrimaryConnection is null. Could not execute given external startup command => Return false to ProcessAgent.");
                return false;
            }

            if (type == StartupType.SAPShortcut && FederatedRuntime.INSTANCE.ActivePrimaryConnection.Type != ConnectionType.SAPGUI)
            {
                Log<Ambits.ProcessAgent>.Verbose(
                    "Startup type shortcut cannot be executed in current HTTP based Connection. Could not execute given shortcut => Return false to ProcessAgent.");
                return false;
            }

            if (type == StartupType.ExternalURL && FederatedRuntime.INSTANCE.ActivePrimaryConnection.Type == ConnectionType.SAPGUI)
            {
                Log<Ambits.ProcessAgent>.Verbose(
                    "Startup type external URL cannot be executed in current SAP GUI Connection. Could not execute given shortcut => Return false to ProcessAgent.");
                return false;
            }

            if (type == StartupType.ExternalURL)
            {
                // An external URL may match any active connection found by its login URL, not only
                // the primary one. Client and user are then compared with that connection's
                // values.
                var sapNwbcUrl = new SapNwbcUrl(startupCmd);

                var activeConnection =
                    FederatedRuntime.INSTANCE.FindActiveConnectionByUrl(sapNwbcUrl.LoginUrl);
                if (activeConnection != null)
                {
                    Log<Ambits.ProcessAgent>.Verbose("Active connection fits to the external URL.");

                    if (sapNwbcUrl.AbapClient.IsEqualOnlyIfSet(activeConnection.Client) &&
                        sapNwbcUrl.User.IsEqualOnlyIfSet(activeConnection.CurrentUser))
                    {
                        Log<Ambits.ProcessAgent>.Verbose(
                            "Client and User are ok, so we can now execute the external URL in this process.");

                        // The last-used window is activated before navigating. The true returned
                        // below is fixed and does not depend on how the navigation turns out.
                        UI.Thread.BeginRun(async (_, args) =>
                        {
                            ShellWindow.LastUsedShellWindow.ActivateWindow();
                            await NavigateToExternalUrl(sapNwbcUrl);
                        });

                        Log<Ambits.ProcessAgent>.Verbose(
                            "This process is able to execute the external URL => Return true to ProcessAgent.");
                        return true;
                    }

                    // On a mismatch both this message and the next one are logged, and control
                    // falls through to the final return false.
                    Log<Ambits.ProcessAgent>.Verbose("Client (" + sapNwbcUrl.AbapClient + " - " +
                                                     activeConnection.Client + ") or User (" + sapNwbcUrl.User +
                                                     " - " + activeConnection.CurrentUser + ") do not fit. " +
                                                     "Could not execute given external URL => Return false to ProcessAgent.");
                }

                Log<Ambits.ProcessAgent>.Verbose(
                    "Active connection does not fit. Could not execute given external URL => Return false to ProcessAgent.");
            }

            if (type == StartupType.SAPShortcut)
            {
                // A shortcut is checked against the primary connection only.
                var sapShortcut = new SapShortcut(startupCmd);

                var activeConnection = FederatedRuntime.INSTANCE.ActivePrimaryConnection;
                if (activeConnection != null)
                {
                    Log<Ambits.ProcessAgent>.Verbose("Active connection fits to the SAP shortcut.");

                    // When the shortcut has no system id, its description is used instead. The
                    // chosen text must be set and must equal the connection's SystemId under
                    // case-sensitive string equality. Example: SystemId empty, Description "ABC"
                    // and connection SystemId "ABC" pass this part.
                    var systemIdTest = sapShortcut.SystemId.IsSet() ? sapShortcut.SystemId : sapShortcut.Description;
                    if (systemIdTest.IsSet() && systemIdTest == activeConnection.SystemId &&
                        sapShortcut.Client.IsEqualOnlyIfSet(activeConnection.Client) &&
                        sapShortcut.User.IsEqualOnlyIfSet(activeConnection.CurrentUser))
                    {
                        Log<Ambits.ProcessAgent>.Verbose(
                            "System ID, Client and User are ok, so we can now execute the SAP shortcut in this process.");

                        UI.Thread.BeginRun(async (_, args) =>
                        {
                            ShellWindow.LastUsedShellWindow.ActivateWindow();
                            await NavigateToShortcut(startupCmd);
                        });

                        Log<Ambits.ProcessAgent>.Verbose(
                            "This process is able to execute the SAP shortcut => Return true to ProcessAgent.");
                        return true;
                    }

                    Log<Ambits.ProcessAgent>.Verbose("System ID (" + systemIdTest + " - " + activeConnection.SystemId +
                                                     "), Client (" + sapShortcut.Client + " - " +
                                                     activeConnection.Client + ") or User (" + sapShortcut.User +
                                                     " - " + activeConnection.CurrentUser + ") do not fit. " +
                                                     "Could not execute given SAP shortcut => Return false to ProcessAgent.");
                }

                Log<Ambits.ProcessAgent>.Verbose(
                    "Active connection does not fit. Could not execute given SAP shortcut => Return false to ProcessAgent.");
            }

            // Reached by every command that no branch accepted.
            return false;
        }
    }

    /// <summary>
    /// Opens an SAP GUI shortcut from the last-used shell window. The work is a UI-thread callback
    /// given to BeginRun with 200 and a delay reason, and it is skipped with a warning when there
    /// is no last-used shell window.
    /// </summary>
    public async Task NavigateToShortcut(string shortcutPath)
    {
        Log.Verbose("Received Handle Shortcut command with shortcut path = " + shortcutPath +
                    " from ProcessAgent, therefore add new tab in current active window");

        UI.Thread.BeginRun(async (_, args) =>
        {
            var shellWindow = ShellWindow.LastUsedShellWindow;
            if (shellWindow == null)
            {
                Log.Warn("No LastUsedShellWindow yet or already shutting down! -> Skipping navigation.");
                return;
            }

            SapGuiShortcutSession session = null;

            if (shortcutPath.IsSet())
                session = new SapGuiShortcutSession(null, shellWindow, null, null)
                {
                    SapShortcutPath = shortcutPath
                };

            // The reuse flag follows from whether a session was built. A set path gives a new
            // session and false; an unset path passes a null session with true.
            var reuseCurrentSession = session == null;
            await App.Current.NavigationController.NavigateToSapGuiPage(session, reuseCurrentSession, LsapiNavMode.NewWindow);
        }, 200, "Delay to give _canvasItemsContainer a chance to get loaded");
    }

    /// <summary>
    /// Opens an external URL in one of three ways. Fiori URLs go through a locked tab or a
    /// synthetic new-tab node. URLs without a relative navigate path open the new-tab page. All
    /// others are resolved by the runtime or turned into a synthetic external-URL node.
    /// </summary>
    public async Task NavigateToExternalUrl(SapNwbcUrl sapNwbcUrl)
    {
        Log.Verbose("Received Handle Shortcut command with external startup URL = " + sapNwbcUrl +
                    " from ProcessAgent, therefore add new tab in current active window");
        using (new Footprint("Startup Navigation (with resolution)"))
        {
            if (sapNwbcUrl.ConnectionType == dramevel.nw.nwbc.remoting.implementation.ConnectionType.Fiori)
            {
                TabModel firstTab = null;

                // Scans open canvas windows that are shell windows and stops at the first one
                // holding a Locked tab, taking that window's first Locked tab.
                foreach (var shellWindow in CanvasWindow.OPEN_CanvasWindows)
                {
                    var win = shellWindow as ShellWindow;
                    if (win != null)
                    {
                        if (win.TabbedContainer.ViewModel.Tabs.Any(p => p.TabType == TabType.Locked))
                        {
                            firstTab = win.TabbedContainer.ViewModel.Tabs.FirstOrDefault(p => p.TabType == TabType.Locked);
                            break;
                        }
                    }
                }

                // An intent is resolved only when a Locked tab exists. ShowNextToCurrentTab is set
                // when the tab's canvas chain leads to a FioriEpcmApi, and the intent is resolved
                // even when it does not.
                if (firstTab != null && sapNwbcUrl.Intent.IsSet())
                {
                    var windowExternalApi = (firstTab.FetchCanvasContainer().Canvas as SapBrowserCanvas2)?._lastSetWindowExternal?.getPrivateEpcm() as FioriEpcmApi;
                    
                    if (windowExternalApi != null)
                        windowExternalApi.ShowNextToCurrentTab = true;
                    
                    App.RuntimeUI.ResolveStartupIntent(sapNwbcUrl.Intent);
                }
                else
                {
                    // Otherwise the login URL becomes a synthetic node on the primary connection,
                    // titled with the translated new-tab text and opened in NewTab mode converted
                    // to its Lsapi value.
                    var uri = new Uri(sapNwbcUrl.LoginUrl);
                    
                    var synthNode = new MutableNode(FederatedRuntime.INSTANCE.ActivePrimaryConnection,
                                                    Translation.Get(NwbcTextID.SH_NEWTAB_PAGE), "QL:",
                                                    uri.ToString(), CanvasAppType.ExternalURL);
                    var navContext = new NavigationContext(synthNode)
                                     {
                                         NavigationMode = EpcmNavMode.NewTab.ToLsapiNavMode()
                                     };

                    await App.Current.NavigationController.Navigate(navContext);
                }

                // Fiori URLs end here and never reach the relative-path handling below.
                return;
            }

            // With no relative path only the new-tab page is opened, in a new window, after
            // checking that a last-used shell window exists.
            if (!sapNwbcUrl.RelativeNavigatePath.IsSet())
            {
                UI.Thread.BeginRun((_, args) =>
                {
                    var shellWindow = ShellWindow.LastUsedShellWindow;
                    if (shellWindow == null)
                    {
                        Log.Warn("No LastUsedShellWindow yet or already shutting down! -> Skipping navigation.");
                        return;
                    }

                    App.Current.NavigationController.NavigateToNewTabPage(LsapiNavMode.NewWindow);
                }, 200, "Delay to give _canvasItemsContainer a chance to get loaded");

                return;
            }

            // Default mode, used only by the branch that builds the URL itself.
            var navigationMode = LsapiNavMode.CanvasView;

            if (sapNwbcUrl.NeedsResolution)
            {
                Node node = null;
                // The runtime resolves the URL against the primary connection. resolvedNewWindow
                // is true for any node mode other than NoOp and CanvasView, so NewWindow gives
                // true and CanvasView gives false.
                node = FederatedRuntime.INSTANCE.ResolveNavigationUrl(
                    FederatedRuntime.INSTANCE.ActivePrimaryConnection, sapNwbcUrl);
                var resolvedNewWindow = node.NavigationMode != LsapiNavMode.NoOp &&
                                        !(node.NavigationMode == LsapiNavMode.CanvasView);

                using (new Footprint())
                {
                    UI.Thread.BeginRun(async (task, args) =>
                    {
                        // The node copy is switched to NewWindow. The context itself is set to
                        // NewWindow only when resolution asked for it or the URL requests an app
                        // window.
                        var mutableResult = new MutableNode(node);
                        mutableResult.Change.NavigationMode = LsapiNavMode.NewWindow;
                        var newCtx = new NavigationContext(mutableResult);

                        if (resolvedNewWindow || sapNwbcUrl.OpenAppWindow)
                            newCtx.NavigationMode = LsapiNavMode.NewWindow;

                        // Have to UI-thread this next bit...
                        newCtx.CallingSessionId = null; // Actually this is indicating that this nav is from outside.
                        await App.Current.NavigationController.Navigate(newCtx);
                    }, 500, "Delay to give _canvasItemsContainer a chance to get loaded");
                }
            }
            else
            {
                var resolvedUrl = new Uri(FederatedRuntime.INSTANCE.ActivePrimaryConnection.Url).GetLeftPart(
                    UriPartial.Authority) + "/" + sapNwbcUrl.ServerRelativePath;

                if (sapNwbcUrl.OpenAppWindow)
                    navigationMode = LsapiNavMode.NewWindow;
                
                using (new Footprint())
                {
                    UI.Thread.BeginRun(async (task, args) =>
                    {
                        var shellWindow = ShellWindow.LastUsedShellWindow;
                        // Navigation happens only when the last-used shell window has a canvas
                        // container.
                        if (shellWindow.CanvasContainer != null)
                        {
                            // Synthetic node without a title, whose id is "SYNTH:" plus the URL.
                            var mutableResult = new MutableNode(FederatedRuntime.INSTANCE.ActivePrimaryConnection, null,
                                                                "SYNTH:" + resolvedUrl, resolvedUrl,
                                                                CanvasAppType.ExternalURL);
                            mutableResult.Change.NavigationMode = LsapiNavMode.NewWindow;

                            var newResult = new NavigationContext(mutableResult);
                            newResult.NavigationMode = navigationMode;

                            // Have to UI-thread this next bit...
                            newResult.CallingSessionId = null; // Actually this is indicating that this nav is from outside.
                            newResult.NavigationMode = LsapiNavMode.NewWindow;
                            await App.Current.NavigationController.Navigate(newResult);
                        }
                    }, 500, "Delay to give _canvasItemsContainer a chance to get loaded");
                }
            }
        }
    }
}
