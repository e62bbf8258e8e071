using dramevel.nw.nwbc.core.implementation.ApplicationCommands;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels;
using dramevel.nw.nwbc.model.api.runtime;
using Xunit;

namespace NwbcCore.Tests
{
    public class WpfPageTests
    {
        [Fact]
        public void ANodeOpensThePageItsTypeOrUrlNames()
        {
            Assert.Equal(typeof(NewTabPageViewModel), CanvasViewModel.PageTypeOf(new MutableNode(null, "New Tab", "__NEW_TAB_PAGE__", "sapbc://newtab", CanvasAppType.SAP_NWBC_TAB_TYPE_NEWTABPAGE)));
            Assert.Equal(typeof(ManageEdgeExtensionsViewModel), CanvasViewModel.PageTypeOf(new MutableNode(null, "Extensions", "WPF:edgeextensions", typeof(ManageEdgeExtensionsViewModel).FullName, CanvasAppType.WpfCanvasWebdynproLocal)));
            // A URL that names no page (a web address, a class that is no page) opens none.
            Assert.Null(CanvasViewModel.PageTypeOf(new MutableNode(null, "Web", "1", "https://host/app", CanvasAppType.WpfCanvasWebdynproLocal)));
            Assert.Null(CanvasViewModel.PageTypeOf(new MutableNode(null, "Entry", "2", typeof(UrlQuickAccessEntry).FullName, CanvasAppType.WpfCanvasWebdynproLocal)));
        }
    }
}
