using System;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Controls;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.translation.api;


namespace dramevel.nw.nwbc.core.implementation.ui.controls {
  /// <summary>
  /// Interaction logic for ShortCuts.xaml
  /// </summary>
  public partial class ShortCuts : UserControl {

    private ModifyShortCutCommand _modifyShortCutCommand;

    /// <summary>
    /// Constructor of class Shortcuts
    /// </summary>
    public ShortCuts() {
      InitializeComponent();
      EditableShortcuts = false;
      PopulateShortcutsItems();
      // Automation ids are built from the Names assigned while populating, so this must run after
      // PopulateShortcutsItems.
      PopulateAutomationIds(_shortCutsItemsContainer.Children);
    }

    /// <summary>
    /// Exposes the command interface for the ModifyCommand.
    /// Needed for the toolbar Solid state machine communication.
    /// </summary>
    public ModifyShortCutCommand ModifyShortCutCommand {
      get { return _modifyShortCutCommand; }
    }

    /// <summary>
    /// Gets or sets whether in edit mode
    /// </summary>
    public bool EditableShortcuts {
      get;
      set;
    }

    #region Interface - Populate UiAutomation IDs

    /// <summary>
    /// Sets the automation id of the UIElements on _. plus the control's name
    /// </summary>
    /// <param name="items">the child items</param>
    static void PopulateAutomationIds(UIElementCollection items) {
      // Only named MenuItems get an id, and only their submenus are walked; an unnamed item's
      // children are skipped too.
      foreach (var item in items) {
        var menuItem = item as MenuItem;

        //If this item is the automation id should be updated and/or a child iteration it required.
        if (menuItem != null && menuItem.Name != string.Empty) {
          AutomationProperties.SetAutomationId(menuItem, "_" + menuItem.Name);

          //If the menu item has any child controls iterate through them also.
          if (menuItem.Items.Count > 0) {
            PopulateAutomationIds(menuItem.Items);
          }
        }
      }
    }

    /// <summary>
    /// Sets the automation id of the UIElements on _. plus the control's name
    /// </summary>
    /// <param name="items">the child items</param>
    private static void PopulateAutomationIds(ItemCollection items) {
      foreach (var item in items) {
        var menuItem = item as MenuItem;

        //If this item is the automation id should be updated and/or a child iteration it required.
        if (menuItem != null && menuItem.Name != string.Empty) {
          AutomationProperties.SetAutomationId( menuItem, "_" + menuItem.Name);

          //If the menu item has any child controls iterate through them also.
          if (menuItem.Items.Count > 0) {
            PopulateAutomationIds(menuItem.Items);
          }
        }
      }
    }

    #endregion

    /// <summary>
    /// Populate the ui components.
    /// </summary>
    private void PopulateShortcutsItems() {
      //Hide the stretch button if the last used shell window cannot be stretched
      if (ShellWindow.LastUsedShellWindow != null && ShellWindow.LastUsedShellWindow.CanStretch) {
        // Hidden commands are skipped by the loop below, so this flag must be set before it runs.
        // With no shell window used yet, stretch stays hidden.
        NWBCCommands.StrecthScreenCommand.IsHidden = false;
      } else {
        NWBCCommands.StrecthScreenCommand.IsHidden = true;
      }

      // Each population creates a fresh command, so Executed is attached once per instance and
      // handlers do not pile up over repeated edits.
      _modifyShortCutCommand = new ModifyShortCutCommand();
      ModifyShortCutCommand.Executed += ModifyShortCutWindow_Closed;
      ModifyShortCutCommand.Description = Translation.Get(NwbcTextID.SH_EDIT_SHORTCUT_TOOLTIP);

      Style menu = FindResource("ShortCutMenuItem") as Style;

      // Clearing first keeps a repopulation after an edit from duplicating the items.
      _shortCutsItemsContainer.Children.Clear();

      foreach (RoutedNwbcUiCommand item in NWBCCommands.RegisteredCommands) {
        if (!item.IsHidden) {
          MenuItem menuItem = new MenuItem();

          menuItem.Command = item;
          // Name also feeds the automation id; WPF rejects a Name that is not a valid identifier
          // and throws.
          menuItem.Name = item.Name;
          menuItem.Style = menu;

          _shortCutsItemsContainer.Children.Add(menuItem);

          menuItem.Click += OnMenuItem_Click;

          AutomationProperties.SetAcceleratorKey( menuItem, menuItem.InputGestureText );
        }
      }
    }

    /// <summary>
    /// Performs MenuItem Tasks
    /// </summary>
    private void OnMenuItem_Click(object sender, RoutedEventArgs e) {
      // Clicking any shortcut closes the hosting window, which must exist at this point.
      Window parent = CoreUiUtil.GetParentWindow(this);

      parent.Close();
    }

    /// <summary>
    /// Setup the modify command and the parent window.
    /// This method is called when the loaded event is triggered.
    /// </summary>
    private void ShortCuts_OnLoaded(object sender, RoutedEventArgs e) {
      // OwnerWindow is set on Loaded because the parent window can only be found once the control
      // is in a window's tree.
      ModifyShortCutCommand.OwnerWindow = CoreUiUtil.GetParentWindow(this);
    }

    /// <summary>
    /// The event handler for the ModifyShortCutCommand.
    /// </summary>
    private void ModifyShortCutWindow_Closed(object sender, EventArgs e) {
      // Rebuilds the items once the edit dialog has closed so the changes show.
      PopulateShortcutsItems();
      PopulateAutomationIds( _shortCutsItemsContainer.Children );
    }

  }

}
