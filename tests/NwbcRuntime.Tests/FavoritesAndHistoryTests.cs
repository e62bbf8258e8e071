using System;
using System.IO;
using System.Linq;
using System.Threading;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.runtime.implementation.favorites;
using dramevel.nw.nwbc.runtime.implementation.history;
using dramevel.nw.nwbc.util.sqlite;
using dramevel.nw.nwbc.util.sqlite.Internals;
using Xunit;

namespace NwbcRuntime.Tests
{
    public class FavoritesAndHistoryTests
    {
        private static string TempFile(string extension) => Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + extension);

        private static Node WebNode(string id, string title, CanvasAppType type = CanvasAppType.HTML) =>
            new MutableNode(null, title, id, "http://127.0.0.1/" + id, type);

        [Fact]
        public void FavoritesAreAddedMovedAndKeptInTheirFile()
        {
            string file = TempFile(".xml");
            var manager = new FavoritesManager(file);
            FolderItem favorite = manager.AddFavorite(WebNode("n1", "Orders"));
            Folder folder = manager.AddFolder("Sales", (Folder)manager.WebFavoritesRoot);

            Assert.True(manager.Move(favorite, folder));

            var reloaded = new FavoritesManager(file);
            Folder sales = reloaded.WebFavoritesRoot.Items.OfType<Folder>().Single();
            IFolderItem item = Assert.IsAssignableFrom<IFolderItem>(Assert.Single(sales.Items));
            Assert.Equal(("Sales", "Orders", "http://127.0.0.1/n1"), (sales.Name, item.Name, item.Favorite.Url));
            Assert.Same(sales, item.Parent);
            Assert.Equal("http://127.0.0.1/n1", FavoritesManager.GetNode(item.FavoriteId).Url);
        }

        [Fact]
        public void AFolderDoesNotMoveIntoItselfAndTheRootsStay()
        {
            var manager = new FavoritesManager(TempFile(".xml"));
            Folder parent = manager.AddFolder("A", (Folder)manager.SystemSelectionsRoot);
            Folder child = manager.AddFolder("B", parent);

            Assert.False(manager.Move(parent, child));
            Assert.False(manager.Move(parent, parent));
            Assert.False(manager.Move(manager.WebFavoritesRoot, parent));
            Assert.False(manager.Remove(manager.SystemSelectionsRoot));
            Assert.Same(parent, child.Parent);

            // Moving to a position inserts there.
            Folder first = manager.AddFolder("C", (Folder)manager.SystemSelectionsRoot);
            Assert.True(manager.Move(first, (Folder)manager.SystemSelectionsRoot, 0));
            Assert.Equal(new[] { "C", "A" }, manager.SystemSelectionsRoot.Items.Select(i => i.Name));
        }

        [Fact]
        public void BookmarksAreImportedIntoANewFolder()
        {
            string file = TempFile(".xml");
            var manager = new FavoritesManager(file);
            string html = TempFile(".html");
            File.WriteAllText(html, "<DL><p><DT><A HREF=\"http://127.0.0.1/a?x=1&amp;y=2\">A &amp; B</A>" +
                                    "<DT><H3>Tools</H3><DL><p><DT><A HREF=\"http://127.0.0.1/t\">T</A></DL><p>" +
                                    "<DT><A HREF=\"http://127.0.0.1/c\">C</A></DL>");
            string chrome = TempFile(".json");
            File.WriteAllText(chrome, "{\"roots\":{\"bookmark_bar\":{\"type\":\"folder\",\"name\":\"Bar\",\"children\":[" +
                                      "{\"type\":\"folder\",\"name\":\"Docs\",\"children\":[{\"type\":\"url\",\"name\":\"D\",\"url\":\"http://127.0.0.1/d\"}]}]}},\"version\":1}");
            var fromHtml = new Folder { Name = "Imported", Uuid = "i1", IsWebFavorite = true };
            var fromChrome = new Folder { Name = "Chrome", Uuid = "i2", IsWebFavorite = true };

            Assert.True(manager.ImportFavorites(ImportType.FileFavorites, html, fromHtml, manager.WebFavoritesRoot).Result);
            Assert.True(manager.ImportFavorites(ImportType.ChromeFavorites, chrome, fromChrome, manager.WebFavoritesRoot).Result);
            Assert.False(manager.ImportFavorites(ImportType.ChromeFavorites, TempFile(".json"), new Folder(), manager.WebFavoritesRoot).Result);

            IFolder imported = new FavoritesManager(file).WebFavoritesRoot.Items.OfType<IFolder>().First();
            Assert.Equal(new[] { "A & B", "Tools", "C" }, imported.Items.Select(i => i.Name));
            Assert.Equal("http://127.0.0.1/a?x=1&y=2", ((IFolderItem)imported.Items[0]).Favorite.Url);
            Assert.Equal("T", ((IFolder)imported.Items[1]).Items.Single().Name);
            IFolder docs = (IFolder)fromChrome.Items.Single();
            Assert.Equal(("Docs", "D"), (docs.Name, docs.Items.Single().Name));
        }

        [Fact]
        public void OpenedNodesGoToTheHistoryAndAreFoundByTimeAndText()
        {
            SqliteWrapper.Instance = new SqliteWrapper(TempFile(".db"));
            var recents = new RecentsManager();
            recents.AddRecent(WebNode("n1", "Purchase Orders"));
            recents.AddRecent(new MutableNode(null, "Users", "SU01", "sapgui://SU01", CanvasAppType.SAPGUI));
            recents.AddRecent(WebNode("n1", "Purchase Orders"));
            SpinWait.SpinUntil(() => HistoryManager.GetHistory(HistoryDatePattern.All, "", true).Result.Count == 3, 5000);

            var today = HistoryManager.GetHistory(HistoryDatePattern.Today, "", true).Result;
            Assert.Equal(3, today.Count);
            Assert.Empty(HistoryManager.GetHistory(HistoryDatePattern.Yesterday, "", true).Result);
            Assert.Equal(new[] { "Purchase Orders", "Purchase Orders" }, HistoryManager.GetHistory(HistoryDatePattern.All, "purchase", true).Result.Select(i => i.Title));
            Assert.Equal(CanvasAppType.SAPGUI, Assert.Single(HistoryManager.GetHistory(HistoryDatePattern.All, "", false).Result).Type);

            // The most used recent comes first; the history keeps every opening.
            Assert.Equal(new[] { "Purchase Orders", "Users" }, recents.GetRecentsMfu().Select(r => r.DisplayName));
            Assert.Equal(2, recents.GetRecentsMfu()[0].UseCount);

            HistoryManager.DeleteHistoryItems(today.Take(1).ToList()).Wait();
            Assert.Equal(2, HistoryManager.GetHistory(HistoryDatePattern.All, "", true).Result.Count);
            Assert.Equal(2, SqliteWrapper.Instance.CalculatePossibleCleanUpRecords(-1).Result);
        }
    }
}
