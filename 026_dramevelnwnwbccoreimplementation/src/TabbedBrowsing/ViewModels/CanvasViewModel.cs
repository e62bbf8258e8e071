using System;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels
{
    /// <summary>
    /// Base of the view models of the WPF tab pages (history, new tab, index page, service map ...):
    /// the page's commands are active while the page is shown, and the model is unloaded when its
    /// tab closes.
    /// </summary>
    public abstract class CanvasViewModel : ViewModel
    {
        /// <summary>The object the page shows (for the service map: its menu node).</summary>
        public object Tag { get; private set; }

        /// <summary>Set while the page is shown (its commands are active).</summary>
        internal bool IsActive { get; set; }

        public virtual void SetTag(object tag)
        {
            Tag = tag;
            SendPropertyChanged("Tag");
        }

        /// <summary>The page is shown.</summary>
        internal virtual void Activate()
        {
            IsActive = true;
            ActivateCommands();
        }

        /// <summary>The page is hidden.</summary>
        internal virtual void Deactivate()
        {
            IsActive = false;
            DeactivateCommands();
        }

        /// <summary>The tab of the page closes.</summary>
        internal virtual void UnloadViewModel() => DeactivateCommands();

        /// <summary>
        /// The view model of the page a node opens: the index and new tab pages by their type, a tool page
        /// (history, Edge extensions, database ...) by its URL, which names the page's view model (UrlQuickAccess).
        /// </summary>
        internal static Type PageTypeOf(Node node)
        {
            switch (node?.CanvAppType)
            {
                case CanvasAppType.SAP_NWBC_TAB_TYPE_INDEXPAGE:
                    return typeof(IndexPageViewModel);
                case CanvasAppType.SAP_NWBC_TAB_TYPE_NEWTABPAGE:
                    return typeof(NewTabPageViewModel);
            }

            Type type = node?.Url == null ? null : typeof(CanvasViewModel).Assembly.GetType(node.Url);
            return type != null && typeof(CanvasViewModel).IsAssignableFrom(type) ? type : null;
        }
    }
}
