using System.Windows;
using System.Windows.Controls;
using dramevel.nw.nwbc.browser;

namespace dramevel.nw.nwbc.core.implementation.canvas.browser
{
    /// <summary>
    /// The content of the developer tools window: the element tree of the page of the browser whose
    /// <see cref="IWebDebugTools"/> it shows.
    /// </summary>
    public class BrowserDevToolsCanvas : UserControl
    {
        private readonly TreeView _tree = new TreeView();
        private IWebDebugTools _debugTools;

        public BrowserDevToolsCanvas()
        {
            Content = _tree;
        }

        public IWebDebugTools DebugTools
        {
            get => _debugTools;
            set
            {
                _debugTools = value;
                DataContext = value;
                _tree.ItemsSource = value?.Document == null ? null : new[] { value.Document };
            }
        }
    }
}
