using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.runtime;

namespace dramevel.nw.nwbc.core.implementation.ApplicationCommands
{
    public static partial class UrlQuickAccess
    {
        /// <summary>
        /// Opens the page of a quick URL whose entry is a command (history, Edge extensions, database) in a new tab:
        /// the entry's node URL names the page's view model, which the WPF canvas shows. Nothing opens while the
        /// entry's condition does not hold.
        /// </summary>
        internal static void OpenPage(string key)
        {
            UrlQuickAccessEntry entry = FindAndValidateQlQuery(UrlAccessProtocol + key);
            if (entry == null)
            {
                return;
            }

            var node = new MutableNode(RuntimeServices.Connections.ActiveConnection, entry.Title, "WPF:" + key, entry.NodeUrl, CanvasAppType.WpfCanvasWebdynproLocal);
            App.Current.NavigationController.Navigate(new NavigationContext(node) { NavigationMode = LsapiNavMode.TabInsert, PutToHistory = false });
        }
    }
}
