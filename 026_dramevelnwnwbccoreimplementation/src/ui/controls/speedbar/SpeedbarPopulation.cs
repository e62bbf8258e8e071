using System.Windows.Controls;
using dramevel.nw.nwbc.httpruntime.navigation.portal;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.ui.controls.speedbar
{
    /// <summary>
    /// Fills the drop-down of the speed bar for the text typed: the page of a sapbc:// quick URL, and an entry
    /// that searches the text with the search service used last. A click on an entry goes to the speed bar's menu item handler.
    /// </summary>
    internal class SpeedbarPopulation
    {
        private readonly SpeedBar _speedBar;
        internal SingleSearchService _lastUsedStaticSearchService;
        private string _populatedText;

        public SpeedbarPopulation(SpeedBar speedBar)
        {
            _speedBar = speedBar;
        }

        internal SingleSearchService LastUsedStaticSearchService
        {
            get => _lastUsedStaticSearchService;
            set => _lastUsedStaticSearchService = value;
        }

        /// <summary>Rebuilds the entries when the text changed (or when forced) and opens the drop-down if there are any.</summary>
        internal void PopulateResults(TextBox textBox, bool forceNewPopulation)
        {
            string text = textBox.Text?.Trim() ?? "";
            MenuItem menu = _speedBar._speedMenuItem;
            if (!forceNewPopulation && text == _populatedText)
            {
                return;
            }

            _populatedText = text;
            menu.Items.Clear();
            // A sapbc:// quick URL (index, new tab, history ...) is offered as the page it names.
            ApplicationCommands.UrlQuickAccessEntry quickAccess = ApplicationCommands.UrlQuickAccess.FindAndValidateQlQuery(text);
            if (quickAccess != null)
            {
                var quickEntry = new SpeedMenuItem { Header = quickAccess.Title, Tag = quickAccess.NavigationObject };
                quickEntry.Click += _speedBar.OnGenericMenuItemClicked;
                menu.Items.Add(quickEntry);
            }
            if (text.Length > 0 && _lastUsedStaticSearchService != null)
            {
                var entry = new SpeedMenuItem
                {
                    Header = _lastUsedStaticSearchService.Name + ": " + text,
                    Tag = new Tuple<SingleSearchService, string>(_lastUsedStaticSearchService, text)
                };
                entry.Click += _speedBar.OnGenericMenuItemClicked;
                menu.Items.Add(entry);
            }

            menu.IsSubmenuOpen = menu.Items.Count > 0 && textBox.IsKeyboardFocusWithin;
        }
    }
}
