/*
 * Carries out commands sent by the desktop agent process against this application's shell windows,
 * tabs, taskbar jump list and navigation. Each handler gets a target window handle and the
 * command. Most handlers first bring that window forward with
 * ShellWindow.ActivateWindowWithHandle, read named parameters from the command, and then act.
 * Navigation is not run at once but queued on the UI thread with a delay of 200 or 500
 * milliseconds. Several of the queued tasks check ShellWindow.LastUsedShellWindow again when they
 * run and skip navigation if no window is there.
 */
using System;

using dramevel.nw.nwbc.core.implementation.sapgui;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.core.implementation.Taskbar;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.desktopagent.commands;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.pipelib.NamedPipes;
using dramevel.nw.nwbc.remoting.implementation;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using System.Windows;

namespace dramevel.nw.nwbc.core.implementation.desktopagent
{
  public class NdaCmdListener : INdaCmdListener
  {
    public void OnCloseAll()
    {
      Log.Verbose("Received CloseAll command from DesktopAgent, therefore shutdown application");
      // Shutdown ends the whole application, not one window, so every shell window of this process
      // closes.
      App.Current.Shutdown();
    }

    public void OnCloseWindow(IntPtr wndHandle, NdaCmd cmd)
    {
      Log.Verbose("Received CloseWnd command from DesktopAgent, therefore close window with handle " + wndHandle);
      ShellWindow.CloseWindowWithHandle(wndHandle);
    }

    public void OnActivateWindow(IntPtr wndHandle, NdaCmd cmd)
    {
      Log.Verbose("Received ActivateWnd command from DesktopAgent, therefore activate window with handle " + wndHandle);
      ShellWindow.ActivateWindowWithHandle(wndHandle);
    }

    public void OnAddNewTab(IntPtr wndHandle, NdaCmd cmd)
    {
      Log.Verbose("Received AddNewTab command from DesktopAgent, therefore add new tab in window " + wndHandle);
      ShellWindow.ActivateWindowWithHandle(wndHandle);
      // GetNewTabPageNode can return null; then the window is only activated and no tab is opened.
      var newTabPageNode = FederatedRuntime.INSTANCE.GetNewTabPageNode();
      if (newTabPageNode != null)
      {
        var cntxt = new NavigationContext(newTabPageNode) { NavigationMode = LsapiNavMode.Modal };
        App.Current.NavigationController.Navigate(cntxt);
      }
    }

    public void OnHandleShortcut(IntPtr wndHandle, NdaCmd cmd)
    {
      string shortcut;
      ShellWindow.ActivateWindowWithHandle(wndHandle);
      cmd.GetParameterValue("argument", out shortcut);
      int typeInt;
      // "argument" holds the shortcut or URL text and "type" an integer cast to ArgumentType,
      // which picks the branch below; any other type value does nothing beyond activation and
      // logging.
      cmd.GetParameterValue("type", out typeInt);
      var argType = (ArgumentType)typeInt;
      // For a SapNwbcUrl everything after the protocol prefix is masked with "***", so the URL's
      // contents stay out of the trace; a plain shortcut is logged as is.
      Log.Verbose("Received Handle Shortcut command (based on a SapNwbcUrl or SapShortcut => " + (shortcut.IsSet() && shortcut.StartsWith(SapNwbcUrl.NEW_PROTOCOL) ? SapNwbcUrl.NEW_PROTOCOL + "***" : shortcut) + ") from DesktopAgent, therefore add new tab in window " + wndHandle);

      if (argType == ArgumentType.SapShortcut)
      {
        UI.Thread.BeginRun(new Task((tState, args) =>
        {
          var lastWindow = ShellWindow.LastUsedShellWindow;
          if (lastWindow == null)
          {
            Log.Warn("No LastUsedShellWindow yet or already shutting down! -> Skipping navigation.");
            return;
          }
          SapGuiShortcutSession sgSess = null;
          var shortcutStr = shortcut;
          if (shortcutStr.IsSet())
            sgSess = new SapGuiShortcutSession(null, lastWindow, null, null)
            {
              SapShortcutPath = shortcutStr
            };

          // An empty shortcut leaves sgSess null, so useNewTabPage becomes true and the new tab
          // page is shown instead of a SAP GUI session.
          var useNewTabPage = sgSess == null;
          App.Current.NavigationController.NavigateToSapGuiPage(sgSess, useNewTabPage, LsapiNavMode.Modal);
        }),
             200 /*delay*/,
             "Delay to give _canvasItemsContainer a chance to get loaded");
      }
      else if (argType == ArgumentType.SapNwbcUrl)
      {
        var navUrl = new SapNwbcUrl(shortcut);
        using (new Footprint("Startup Navigation (with resolution)"))
        {
          // A URL without a relative navigate path falls back to the new tab page, and the method
          // returns before any resolution.
          if (!navUrl.RelativeNavigatePath.IsSet())
          {
            // No SapNwbc relative path => default to the new tab page
            UI.Thread.BeginRun(new Task((tState, args) =>
              {
                var lastWindow = ShellWindow.LastUsedShellWindow;
                if (lastWindow == null)
                {
                  Log.Warn("No LastUsedShellWindow yet or already shutting down! -> Skipping navigation.");
                  return;
                }
                App.Current.NavigationController.NavigateToNewTabPage(LsapiNavMode.Modal, null);
              }),
                 200 /*delay*/,
                 "Delay to give _canvasItemsContainer a chance to get loaded");
            return;
          }

          // Use SapNwbcUrl which may or may not be resolved
          var navigationMode = LsapiNavMode.NativeTab; // default
          // NeedsResolution picks the path: either resolve the URL to a node through the active
          // primary connection, or build a server URL directly from it.
          var resFound = navUrl.NeedsResolution;
          if (resFound)
          {
            var node = FederatedRuntime.INSTANCE.ResolveNavigationUrl(FederatedRuntime.INSTANCE.ActivePrimaryConnection, navUrl);
            // resolvedNewWindow is true for any resolved mode other than Standard and NativeTab,
            // for example Modal.
            var resolvedNewWindow = node.NavigationMode != LsapiNavMode.Standard && node.NavigationMode != LsapiNavMode.NativeTab;

            using (new Footprint())
            {
              UI.Thread.BeginRun(new Task((tState, args) =>
              {
                var copiedNode = new MutableNode(node);
                copiedNode.Change.NavigationMode = LsapiNavMode.Modal;
                var cntxt = new NavigationContext(copiedNode);
                if (resolvedNewWindow || navUrl.OpenAppWindow)
                  cntxt.NavigationMode = LsapiNavMode.Modal;
                // The navigation is not tied to any calling session.
                cntxt.CallingSessionId = null;
                App.Current.NavigationController.Navigate(cntxt);
              }),
                 500 /*delay*/,
                 "Delay to give _canvasItemsContainer a chance to get loaded");
            }
          }
          else
          { // does not need resolution => construct the URL for navigation
            // Only the scheme, host and port of the connection URL are kept; its path is dropped
            // and "/" plus ServerRelativePath appended. For example, a connection path "/a/b" with
            // ServerRelativePath "x/y" becomes "/x/y" on the same server.
            var resolvedUrl = new Uri(FederatedRuntime.INSTANCE.ActivePrimaryConnection.Url).GetLeftPart(UriPartial.Authority) + "/" + navUrl.ServerRelativePath; // create a new URL (using server and path only)
            if (navUrl.OpenAppWindow) navigationMode = LsapiNavMode.Modal;
            using (new Footprint())
            {
              UI.Thread.BeginRun(new Task((tState, args) =>
              {
                var shellWnd = ShellWindow.LastUsedShellWindow;
                // If no shell window exists or its canvas container is not loaded yet, the
                // navigation is dropped without a log entry.
                if (shellWnd != null && shellWnd.CanvasContainer != null)
                {
                  // The node is built on the fly as a web app on the active primary connection,
                  // with an id of "SYNTH:" followed by the URL.
                  var copiedNode = new MutableNode(FederatedRuntime.INSTANCE.ActivePrimaryConnection, null, "SYNTH:" + resolvedUrl, resolvedUrl, CanvasAppType.Web);
                  copiedNode.Change.NavigationMode = LsapiNavMode.Modal;
                  var cntxt = new NavigationContext(copiedNode) { NavigationMode = navigationMode, CallingSessionId = null };
                  cntxt.NavigationMode = LsapiNavMode.Modal;
                  App.Current.NavigationController.Navigate(cntxt);
                }
              }),
                 500 /*delay*/,
                 "Delay to give _canvasItemsContainer a chance to get loaded");
            }
          }
        }
      }
    }

    public void OnRefreshJumplist(IntPtr wndHandle, NdaCmd cmd)
    {
      Log.Verbose("Received refresh jumplist command from DesktopAgent, therefore try to refresh jumplist for window with handle " + wndHandle);
      // The jump list is refreshed for the whole taskbar; wndHandle is only logged.
      NwbcTaskbar.Instance.RefreshJumpList();
    }

    public void OnCloseTab(IntPtr wndHandle, NdaCmd cmd)
    {
      string tabId;
      cmd.GetParameterValue("tabId", out tabId);
      Log.Verbose("Received CloseTab command from DesktopAgent, therefore close tab with id " + tabId);
      ShellWindow.ActivateWindowWithHandle(wndHandle);
      // The tab is looked up by the "tabId" parameter; when FetchViewModel returns null, nothing
      // is closed.
      TabModel tabModel = NwbcTaskbar.Instance.GetTabFromId(tabId);
      var tabViewModel = tabModel.FetchViewModel();
      if (tabViewModel != null)
      {
        // The close command takes a UI element and finds the tab through its DataContext, so a new
        // FrameworkElement carrying the tab model is created for it.
        FrameworkElement uiElement = new FrameworkElement { DataContext = tabModel };
        TabbedViewModel.CloseTabCommand closeCommand = tabViewModel.CloseTabCommandModel as TabbedViewModel.CloseTabCommand;

        // The cast gives null when CloseTabCommandModel is some other command type, and then the
        // tab stays open.
        if (closeCommand != null) closeCommand.ExecuteWithoutUiElement(uiElement);
      }
    }

    public void OnSelectTab(IntPtr wndHandle, NdaCmd cmd)
    {
      string tabId;
      cmd.GetParameterValue("tabId", out tabId);
      Log.Verbose("Received SelectTab command from DesktopAgent, therefore select tab with id " + tabId);
      ShellWindow.ActivateWindowWithHandle(wndHandle);
      TabModel tabModel = NwbcTaskbar.Instance.GetTabFromId(tabId);
      var tabViewModel = tabModel.FetchViewModel();
      if (tabViewModel != null)
      {
        // Setting CurrentTab on the tab's view model is what selects the tab.
        tabViewModel.CurrentTab = tabModel;
      }
    }
  }
}
