using dramevel.nw.nwbc.core.implementation.MVVM;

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
    }
}
