using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.core.implementation
{
    /// <summary>
    /// The shell's commands with their shortcuts (F5 refresh, Ctrl+N new window; the others get theirs in the shortcuts
    /// dialog). Every command is bound for all windows, so its shortcut works in each shell window; keys caught by hosted
    /// controls (GUI sessions, ActiveX) are looked up with FindAndExecuteCommand.
    /// </summary>
    public static class NWBCCommands
    {
        public static readonly RoutedNwbcUiCommand RefreshCommand =
            new RoutedNwbcUiCommand(Translation.Get(NwbcTextID.SH_REFRESH), "RefreshCommand", new KeyGesture(Key.F5));

        public static readonly RoutedNwbcUiCommand NewWindowCommand =
            new RoutedNwbcUiCommand(Translation.Get(NwbcTextID.SH_OPEN_NEW_WINDOW), "NewWindowCommand", new KeyGesture(Key.N, ModifierKeys.Control));

        public static readonly RoutedNwbcUiCommand OpenHistoryCommand =
            new RoutedNwbcUiCommand(Translation.Get(NwbcTextID.SH_HISTORY_TITLE), "OpenHistoryCommand");

        public static readonly RoutedNwbcUiCommand StrecthScreenCommand =
            new RoutedNwbcUiCommand(Translation.Get(NwbcTextID.SH_STRETCH_SCREEN), "StrecthScreenCommand");

        public static readonly RoutedNwbcUiCommand OpenBrowserDevToolsCommand =
            new RoutedNwbcUiCommand(Translation.Get(NwbcTextID.SH_SHOW_DEV_TOOLS), "OpenBrowserDevToolsCommand");

        public static readonly RoutedNwbcUiCommand ManageEdgeExtensionsCommand =
            new RoutedNwbcUiCommand(Translation.Get(NwbcTextID.SH_MANAGE_EDGE_EXTENSIONS_TITLE), "ManageEdgeExtensionsCommand");

        public static readonly RoutedNwbcUiCommand OpenWindowManagerCommand =
            new RoutedNwbcUiCommand(Translation.Get(NwbcTextID.SH_OPEN_WINDOW_MANAGER), "OpenWindowManagerCommand");

        public static readonly RoutedNwbcUiCommand OpenFindCommand =
            new RoutedNwbcUiCommand(Translation.Get(NwbcTextID.SH_OPENFIND_COMMAND), "OpenFindCommand");

        public static readonly RoutedNwbcUiCommand DOMExplorerCommand =
            new RoutedNwbcUiCommand("DOM Explorer", "DOMExplorerCommand") { IsHidden = true };

        public static readonly RoutedNwbcUiCommand DatabaseSupportViewCommand =
            new RoutedNwbcUiCommand("Database", "DatabaseSupportViewCommand") { IsHidden = true };

        public static readonly List<RoutedNwbcUiCommand> RegisteredCommands = new List<RoutedNwbcUiCommand>
        {
            RefreshCommand, NewWindowCommand, OpenHistoryCommand, StrecthScreenCommand, OpenBrowserDevToolsCommand,
            ManageEdgeExtensionsCommand, OpenWindowManagerCommand, OpenFindCommand, DOMExplorerCommand, DatabaseSupportViewCommand
        };

        static NWBCCommands()
        {
            foreach (RoutedNwbcUiCommand command in RegisteredCommands)
            {
                RoutedNwbcUiCommand cmd = command;
                CommandManager.RegisterClassCommandBinding(typeof(Window), new CommandBinding(cmd,
                    (sender, e) => cmd.ExecuteExt(e.Parameter, sender as IInputElement),
                    (sender, e) => e.CanExecute = cmd.HasHandlers));
            }

            // The tool pages' commands open the page their quick URL entry names.
            OpenHistoryCommand.Executed += (sender, e) => ApplicationCommands.UrlQuickAccess.OpenPage(ApplicationCommands.UrlQuickAccess.sHistory);
            ManageEdgeExtensionsCommand.Executed += (sender, e) => ApplicationCommands.UrlQuickAccess.OpenPage(ApplicationCommands.UrlQuickAccess.sExtensions);
            DatabaseSupportViewCommand.Executed += (sender, e) => ApplicationCommands.UrlQuickAccess.OpenPage(ApplicationCommands.UrlQuickAccess.sSqliteViewer);
            // The window manager shows or hides its overview of the open windows (when it is switched on).
            OpenWindowManagerCommand.Executed += (sender, e) => ScreenManager.ScreenManager.OpenWindowManager();
            // The find bar opens over the current tab of the window the command came from (else the last used one).
            OpenFindCommand.Executed += (sender, e) =>
                (sender as ui.windows.ShellWindow ?? ui.windows.ShellWindow.LastUsedShellWindow)?.TabbedContainer?.ViewModel.OpenFind();
        }

        /// <summary>
        /// The commands a GUI session passes on to the shell: those whose shortcut has Ctrl or Alt
        /// (plain function keys belong to the GUI session itself).
        /// </summary>
        public static List<RoutedNwbcUiCommand> SAPGuiFilteredRegisteredCommands =>
            RegisteredCommands.Where(c => c.KeyGesture != null && (c.KeyGesture.Modifiers & (ModifierKeys.Control | ModifierKeys.Alt)) != 0).ToList();

        /// <summary>The commands whose shortcut another command has too, by name; empty when no shortcut is taken twice.</summary>
        public static Dictionary<string, RoutedNwbcUiCommand> GetCommandsWithSameKeys(this NwbcConfiguration configuration)
        {
            return RegisteredCommands.Where(c => c.KeyGesture != null && RegisteredCommands.Any(o => o != c && o.KeyGesture != null
                && o.KeyGesture.Key == c.KeyGesture.Key && o.KeyGesture.Modifiers == c.KeyGesture.Modifiers)).ToDictionary(c => c.Name);
        }

        /// <summary>The command whose shortcut matches the gesture, or null.</summary>
        public static RoutedNwbcUiCommand FindCommand(InputGesture gesture)
        {
            KeyGesture key = gesture as KeyGesture;
            if (key == null)
            {
                return null;
            }
            foreach (RoutedNwbcUiCommand command in RegisteredCommands)
            {
                foreach (InputGesture candidate in command.InputGestures)
                {
                    KeyGesture candidateKey = candidate as KeyGesture;
                    if (candidateKey != null && candidateKey.Key == key.Key && candidateKey.Modifiers == key.Modifiers)
                    {
                        return command;
                    }
                }
            }
            return null;
        }

        /// <summary>Executes the command whose shortcut matches the gesture; false if none matches or nobody handles it.</summary>
        public static bool FindAndExecuteCommand(KeyGesture gesture)
        {
            RoutedNwbcUiCommand command = FindCommand(gesture);
            if (command == null || !command.HasHandlers)
            {
                return false;
            }
            command.ExecuteExt(null, null);
            return true;
        }
    }
}
