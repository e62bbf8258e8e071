using System.Windows;
using System.Windows.Controls;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Special style selector for <see cref="System.Windows.Controls.MenuItem"/>
    /// </summary>
    public class ShellMenuItemStyleSelector : StyleSelector
    {
        /// <summary>
        /// Select a style based on type and properties
        /// </summary>
        /// <param name="item">The item being styled</param>
        /// <param name="container">The container instance</param>
        /// <returns>Style for the system menu item</returns>
		public override System.Windows.Style SelectStyle(object item, System.Windows.DependencyObject container)
		{
			// The style is looked up from the owning ItemsControl rather than the container
			// itself, so resources defined on the menu are found.
			ItemsControl itemsControl = ItemsControl.ItemsControlFromItemContainer(container);
			// Remote-app sessions get a separate menu item style; the check runs for every item
			// styled.
			if (UiUtil.IsRunningInRemoteAppMode)
			{
				// The cast throws if the key resolves to something other than a Style.
				return (Style)itemsControl.FindResource("_iconMenuItemForRemoteAppMode");
			}
			return (Style)itemsControl.FindResource("_iconMenuItem");
		}
	}
}
