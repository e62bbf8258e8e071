/*
 * Drives the translation editors against temporary files and registry entries. Each adapter opens
 * a source and translation pair and reports saves and closes to a Listener, and FormKwt follows
 * those reports in its job tree. State, KwLinks and WinRegistry are tested on their own. Private
 * fields are reached by reflection to edit text and click menus the way a user would.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using AllaTia;
using Microsoft.Win32;
using Xunit;

namespace Kwt.Tests
{
  public class EditorTests
  {
    /// <summary>
    /// Runs for every test, but the static flag in RegisterClasses limits the registry setup and
    /// the AdapterFactory class constructor to one run per process.
    /// </summary>
    public EditorTests() { TestFiles.RegisterClasses(); }

    /// <summary>
    /// A wrong field name makes GetField return null, and GetValue then throws
    /// NullReferenceException instead of an assertion failing.
    /// </summary>
    private static T Field<T>(object o, string name)
    {
      return (T)o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
    }

    [Fact]
    public void HtmlPadAdapter_OpensPairEditsAndSavesTranslation()
    {
      // Both files start with the same page, so the final check on the source shows that the save
      // reached only the translation.
      string src = TestFiles.Write("src.html", TestFiles.Page);
      string dst = TestFiles.Write("dst.html", TestFiles.Page);
      var listener = new RecordingListener();
      var ea = new HtmlPadAdapter("EN", "DE");
      ea.AddEventListener(listener);

      Assert.True(ea.Open(src, dst));
      Form1 editor = Field<Form1>(ea, "hpDst");
      Control control = Field<Control>(editor, "axDHTMLWrapper1");
      // Writes new markup into the wrapper's first child control as a user edit would; the save
      // menu item then writes that text to the translation file.
      control.Controls[0].Text = "<html><body>übersetzt</body></html>";
      Field<ToolStripMenuItem>(editor, "saveToolStripMenuItem").PerformClick();
      // Given only the file name, Close still produces close events with full paths, source before
      // translation, after the save event.
      ea.Close("dst.html");

      Assert.Equal("<html><body>übersetzt</body></html>", File.ReadAllText(dst));
      Assert.Equal(TestFiles.Page, File.ReadAllText(src));
      Assert.Equal(new[] { "save " + dst, "close " + src, "close " + dst }, listener.Events);
      Assert.False(ea.IsOpened());
    }

    [Fact]
    public void Form1_EditableDocumentAfterReadOnlyOneGetsShellMenu()
    {
      string page = TestFiles.Write("shell.html", TestFiles.Page);
      using (var editor = new Form1())
      {
        Assert.True(editor.OpenDocument(page, true, Form1.SaveMode.SAVEMODE_NOSAVE, "EN"));
        // A read-only open with no saving, followed on the same form by an editable open that
        // saves, leaves the shell menu item enabled.
        Assert.True(editor.OpenDocument(page, false, Form1.SaveMode.SAVEMODE_SAVE, "DE"));
        Assert.True(Field<ToolStripMenuItem>(editor, "shellToolStripMenuItem").Enabled);
      }
    }

    [Fact]
    public void AdapterFactory_PicksEditorPerFormat()
    {
      var listener = new RecordingListener();
      Assert.IsType<HtmlPadAdapter>(AdapterFactory.GetEditor("HTML", "EN", "DE", listener));
      Assert.IsType<WordAdapter>(AdapterFactory.GetEditor("DOC_HTML", "EN", "DE", listener));
      Assert.IsType<PowerPointAdapter>(AdapterFactory.GetEditor("PPT", "EN", "DE", listener));
      Assert.IsType<VisioAdapter>(AdapterFactory.GetEditor("VSD", "EN", "DE", listener));
      // An unknown format gives null, and so does a known format when no listener is passed.
      Assert.Null(AdapterFactory.GetEditor("TXT", "EN", "DE", listener));
      Assert.Null(AdapterFactory.GetEditor("HTML", "EN", "DE", null));
    }

    [Fact]
    public void FormKwt_OpensPairAndFollowsItsState()
    {
      string src = TestFiles.Write("main-src.html", TestFiles.Page);
      string dst = TestFiles.Write("main-dst.html", TestFiles.Page);
      using (var form = new FormKwt())
      {
        form.Show();
        TreeView tree = Field<TreeView>(form, "tree");
        ListBox links = Field<ListBox>(form, "linkList");

        form.OpenJob(src, dst);
        TreeNode node = tree.Nodes[0];
        Assert.Equal(KwtConst.ICON_OPENED, node.ImageKey);
        Assert.Equal(new[] { "http://example.com/a", "http://example.com/a" }, links.Items.Cast<string>());

        // Saving and closing the translation, then closing the source, moves the node from opened
        // to in progress and appends [MODIFIED] to its text; DoEvents runs pending window messages
        // before the checks.
        form.HandleSaveEvent(dst);
        form.HandleCloseEvent(dst);
        form.HandleCloseEvent(src);
        Application.DoEvents();
        Assert.Equal(KwtConst.ICON_INPROGRESS, node.ImageKey);
        Assert.Equal("main-dst.html [MODIFIED]", node.Text);
        // The last job is stored as its two paths joined by a semicolon.
        Assert.Equal(src + ";" + dst, WinRegistry.Get(KwtConst.LAST_FILE1, ""));
      }
    }

    [Fact]
    public void FormKwt_CloseEventWithoutTitleLeavesOpenJobs()
    {
      string src = TestFiles.Write("other-src.html", TestFiles.Page);
      string dst = TestFiles.Write("other-dst.html", TestFiles.Page);
      using (var form = new FormKwt())
      {
        form.Show();
        form.OpenJob(src, dst);
        // A close event with an empty name leaves the job's node marked opened.
        form.HandleCloseEvent("");
        Assert.Equal(KwtConst.ICON_OPENED, Field<TreeView>(form, "tree").Nodes[0].ImageKey);
      }
    }

    [Fact]
    public void WordAdapter_OpensPairReportsLinksSavesAndCloses()
    {
      string src = TestFiles.Write("src.doc", "see http://example.com/doc");
      string dst = TestFiles.Write("dst.doc", "siehe http://example.com/doc-de");
      var listener = new RecordingListener();
      var ea = new WordAdapter();
      ea.AddEventListener(listener);

      Assert.True(ea.Open(src, dst));
      Assert.Equal("http://example.com/doc-de", ea.GetHyperlinks().Single().GetUrl());
      // A save made through the Word document object itself, not through the adapter, still
      // reaches the listener as a save of the translation path.
      Field<Microsoft.Office.Interop.Word.Document>(ea, "oW_Dst").Save();
      ea.Close("dst.doc");

      Assert.Equal(new[] { "save " + dst, "close " + src, "close " + dst }, listener.Events);
      Assert.False(ea.IsEditorOpened());
    }

    [Fact]
    public void PowerPointAdapter_OpensOriginalReadOnlyAndReportsTranslationLinks()
    {
      string src = TestFiles.Write("src.ppt", "http://example.com/ppt");
      string dst = TestFiles.Write("dst.ppt", "http://example.com/ppt-de");
      var ea = new PowerPointAdapter();
      ea.AddEventListener(new RecordingListener());

      Assert.True(ea.Open(src, dst));
      Assert.Equal("http://example.com/ppt-de", ea.GetHyperlinks().Single().GetUrl());
      // The source is opened read-only, and IsSaved is true right after opening when nothing was
      // edited.
      Assert.Equal(Microsoft.Office.Core.MsoTriState.msoTrue, Field<Microsoft.Office.Interop.PowerPoint.Presentation>(ea, "oP_Src").ReadOnly);
      Assert.True(ea.IsSaved());
    }

    [Fact]
    public void VisioAdapter_QuitsWhenTheUserClosesBothDocuments()
    {
      string src = TestFiles.Write("src.vsd", "x");
      string dst = TestFiles.Write("dst.vsd", "y");
      var listener = new RecordingListener();
      var ea = new VisioAdapter();
      ea.AddEventListener(listener);

      Assert.True(ea.Open(src, dst));
      Field<Microsoft.Office.Interop.Visio.Document>(ea, "oV_Dst").Close();
      // Closing only the translation keeps the editor open; it ends once the source closes too,
      // with one close event per document in closing order and no save event.
      Assert.True(ea.IsEditorOpened());
      Field<Microsoft.Office.Interop.Visio.Document>(ea, "oV_Src").Close();

      Assert.False(ea.IsEditorOpened());
      Assert.Equal(new[] { "close " + dst, "close " + src }, listener.Events);
    }
  }

  public class StateTests
  {
    [Fact]
    public void State_FollowsEditCycle()
    {
      var state = new State();
      state.InternalizeState(null);
      Assert.True(state.OpenTransition());
      Assert.True(state.ContentEditTransition());
      // An edit right after opening still externalizes as OPENUNCHANGED content; only the edit
      // after the save gives OPENMODIFIED. The string is the content state, then _C_, then the
      // title state, then _T.
      Assert.Equal("OPENUNCHANGED_C_UNCHANGED_T", state.ExternalizeState());
      Assert.True(state.IsOpen());
      Assert.False(state.CompleteTransition());   // not while open
      Assert.True(state.SaveTransition());
      Assert.True(state.ContentEditTransition());
      Assert.Equal("OPENMODIFIED_C_UNCHANGED_T", state.ExternalizeState());
      Assert.True(state.CloseTransition());
      Assert.False(state.CloseTransition());      // already closed
      Assert.True(state.IsChanged());
      Assert.True(state.CompleteTransition());
      Assert.True(state.IsCompleted());
      // A closed, changed and completed pair reports its translation state as MODIFIED.
      Assert.Equal("MODIFIED", state.GetDstCurrState());
    }

    [Fact]
    public void State_ExternalFormRoundTripsAndUnknownIsDummy()
    {
      var state = new State();
      state.InternalizeState("MODIFIED_C_OPENUNCHANGED_T");
      Assert.Equal("MODIFIED_C_OPENUNCHANGED_T", state.ExternalizeState());
      // With modified content and an open title, the translation state reads INCOMPLETE;
      // cancelling returns the title part to UNCHANGED.
      Assert.Equal("INCOMPLETE", state.GetDstCurrState());
      Assert.True(state.CancelTransition());
      Assert.Equal("MODIFIED_C_UNCHANGED_T", state.ExternalizeState());
      state.InternalizeState("garbage");
      // Text that is not a known state gives DUMMY, and so does setting the state from INCOMPLETE.
      Assert.Equal("DUMMY", state.ExternalizeState());
      state.SetStateFromDstCurr("INCOMPLETE");
      Assert.Equal("DUMMY", state.ExternalizeState());
      state.SetStateFromDstCurr("READONLY");
      Assert.True(state.IsReadOnly());
      Assert.False(state.ContentEditTransition());
    }

    [Fact]
    public void State_TitleEditAndOpenKeepContentModification()
    {
      var state = new State();
      state.InternalizeState("MODIFIED_C_UNCHANGED_T");
      Assert.True(state.TitleEditTransition());
      // A title edit opens only the title part; OpenTransition then returns it to UNCHANGED while
      // the content stays MODIFIED.
      Assert.Equal("MODIFIED_C_OPENUNCHANGED_T", state.ExternalizeState());
      Assert.True(state.OpenTransition());
      Assert.Equal("MODIFIED_C_UNCHANGED_T", state.ExternalizeState());
      Assert.True(state.IsChanged());
    }
  }

  public class KwLinksTests
  {
    [Fact]
    public void KwLinks_ParsesLinksComponentsAndTitle()
    {
      var links = new KwLinks();
      Assert.True(links.Parse(TestFiles.Write("links.html", TestFiles.Page)));
      Assert.Equal(new[] { "http://example.com/a", "http://example.com/a" }, links.GetLinks());
      // Components are the stylesheet and image references, with the repeated pic.gif listed once;
      // the title comes back with &amp; decoded to &.
      Assert.Equal(new[] { "style.css", "pic.gif" }, links.GetComponents());
      Assert.Equal("Test & page", links.GetTitle());

      Assert.False(new KwLinks().Parse(Path.Combine(Path.GetTempPath(), "kwt-tests", "missing.html")));
    }
  }

  public class WinRegistryTests
  {
    [Fact]
    public void WinRegistry_RoundTripsSettings()
    {
      Assert.True(WinRegistry.Put("TestSetting", "42"));
      // Setting names match regardless of case.
      Assert.Equal("42", WinRegistry.Get("testsetting", "0"));
      Assert.True(WinRegistry.Put("TestSetting", ""));
      // Once an empty value is stored, Get returns the default.
      Assert.Equal("0", WinRegistry.Get("TestSetting", "0"));
      Assert.Equal("def", WinRegistry.Get("NeverWritten", "def"));
    }

    [Fact]
    public void WinRegistry_ResolvesProgIdToServerPath()
    {
      using (RegistryKey k = Registry.ClassesRoot.CreateSubKey(@"KwtTest.Server\CLSID"))
        k.SetValue(null, "{6D1F0AD1-0000-4000-8000-00000000C0DE}");
      using (RegistryKey k = Registry.ClassesRoot.CreateSubKey(@"CLSID\{6D1F0AD1-0000-4000-8000-00000000C0DE}"))
        k.SetValue(null, "server.exe");
      try
      {
        // The ProgID resolves through its CLSID key to that class's default value. Once the class
        // has an InprocServer32 Assembly value, that value is returned instead. An unregistered
        // ProgID gives null.
        Assert.Equal("server.exe", WinRegistry.Get("KwtTest.Server"));
        using (RegistryKey k = Registry.ClassesRoot.CreateSubKey(@"CLSID\{6D1F0AD1-0000-4000-8000-00000000C0DE}\InprocServer32"))
          k.SetValue("Assembly", "Server.Interop");
        Assert.Equal("Server.Interop", WinRegistry.Get("KwtTest.Server"));
        Assert.Null(WinRegistry.Get("KwtTest.NotRegistered"));
      }
      finally
      {
        // Runs even when an assertion fails, so the test keys do not stay in the registry.
        Registry.ClassesRoot.DeleteSubKeyTree("KwtTest.Server");
        Registry.ClassesRoot.DeleteSubKeyTree(@"CLSID\{6D1F0AD1-0000-4000-8000-00000000C0DE}");
      }
    }
  }
}
