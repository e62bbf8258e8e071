using System.Collections.ObjectModel;

namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerData
{
    /// <summary>
    /// Represents a collection of history screenshots.
    /// </summary>
    public class FlashbackScreenCollection : ObservableCollection<Screenshot>
    {
        /// <summary>
        /// Gets the current screenshot.
        /// </summary>
        public Screenshot CurrentScreenshot
        {
            get; set;
        }

        protected override void InsertItem(int index, Screenshot item)
        {
            base.InsertItem(index, item);
            // Only an item added at the end becomes CurrentScreenshot. Inserting earlier in the
            // list or removing items leaves it unchanged.
            if (index == Count - 1)
            {
                CurrentScreenshot = item;
            }
        }
    }
}
