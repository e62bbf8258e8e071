/*
 * Moves the tab selection from the keyboard. End goes to the last usable tab, Home to the first,
 * Ctrl+Tab to the next one and Ctrl+Shift+Tab to the previous one, wrapping around at the ends.
 * FindNextTabItem walks the containers from a start index and skips any tab that is disabled, not
 * Visible or not generated yet.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
  /// <summary>
  /// Tab control that supports Ctrl+Tab, Home and End navigation between its tabs.
  /// </summary>
  internal class TabbedBrowsingTabControl : TabControl
  {
    /// <summary>
    /// At most Items.Count positions are tried. The result is null when direction is 0 or when no
    /// tab qualifies.
    /// </summary>
    private TabItem FindNextTabItem(int startIndex, int direction)
    {
      if (0!=direction)
      {
        int index = startIndex;
        for (int i = 0; i < this.Items.Count; i++)
        {
          index += direction;
          // Wrap example: with 3 items, starting at 2 and going forward, the index becomes 3,
          // which wraps to 0.
          if (index >= this.Items.Count) {
            index = 0;
          } else if (index < 0) {
            index = this.Items.Count - 1;
          }

          if (this.ItemContainerGenerator.ContainerFromIndex(index) is TabItem item)
          {
            if (item.IsEnabled && item.Visibility == Visibility.Visible)
            {
              return item;
            }
          }
        }
      }
      return null;
    }

    protected override void OnKeyDown(KeyEventArgs e)
    {
      TabItem next = null;
      int direction = 0;
      int startAt = -1;
      switch (e.Key)
      {
        // direction backwards
        case Key.End:
          direction = -1;
          // The first step from Items.Count lands on the last index. Home's start of -1 lands on
          // 0.
          startAt = this.Items.Count;
          break;

        // direction forwards
        case Key.Home:
          direction = 1;
          startAt = -1;
          break;

        case Key.Tab:
          if ((e.KeyboardDevice.Modifiers & ModifierKeys.Control) == ModifierKeys.Control)
          {
            DependencyObject selectedContainer = this.ItemContainerGenerator.ContainerFromItem(this.SelectedItem);
            // When the selection has no container, the start is -1. Forward then lands on the
            // first tab. Backward lands on -2, which wraps to the last tab.
            startAt = null != selectedContainer ? this.ItemContainerGenerator.IndexFromContainer(selectedContainer) : -1;

            // backwards?
            if ((e.KeyboardDevice.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift)
            {
              direction = -1;
            }
            // forwards
            else
            {
              direction = 1;
            }
          }
          break;
      }

      // Any other key leaves direction at 0, so nothing is selected.
      next = FindNextTabItem(startAt, direction);
      // The event is marked handled only when the selection really changes. For example, Home on
      // the first tab stays unhandled.
      if (null!=next && next!=this.SelectedItem)
      {
        e.Handled = true;
        next.IsSelected = true;
      }
    }

    /// <summary>
    /// Gets the currently selected container.
    /// </summary>
    /// <returns>The currently selected container, or null if no container is currently selected.</returns>
    private TabItem GetSelectedTabItem()
    {
      object selectedItem = this.SelectedItem;
      if (null==selectedItem)
      {
        return null;
      }

      // A selected item that is itself a TabItem is its own container.
      TabItem container = selectedItem as TabItem;
      if (null!=container)
      {
        return container;
      }
 
      container = this.ItemContainerGenerator.ContainerFromIndex(this.SelectedIndex) as TabItem;
      // The container at SelectedIndex is accepted only if it maps back to the same item.
      // Otherwise the container is looked up by the item.
      if (null != container &&  selectedItem.Equals(this.ItemContainerGenerator.ItemFromContainer(container)))
        {
            return container;
        }

      return this.ItemContainerGenerator.ContainerFromItem(selectedItem) as TabItem;
        }

    }
}
