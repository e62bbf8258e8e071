/*
 * Runs the main window of a translation workbench, where each job pairs a source document with its
 * translation. Opening a pair from the dialog, the recent-files menu or OpenJob normalises the
 * paths, picks the format from the translation's extension and starts an editor through
 * AdapterFactory, with this form as its Listener. The editor's close and save events, and a timer
 * that notices editors closed from outside, drive the job's State transitions. UpdateJob then
 * redraws the job's node, and for the selected job ShowJob redraws the state, title and links.
 * Settings and the recent pairs are kept through WinRegistry.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Windows.Forms;

namespace Kwt
{
  /// <summary>
  /// Main window. Each translation job is a source document and its translation, opened side by side
  /// in the editor AdapterFactory picks for the format. The tree shows each job with its state icon and
  /// the component files of an HTML page; the list shows the translation's hyperlinks.
  /// </summary>
  internal class FormKwt : Form, Listener
  {
    private static KwtTrace trace = KwtTrace.GetInstance("FormKwt");

    /// <summary>
    /// Registry keys of the recent pairs: key i holds the i-th most recent, and the array's length
    /// (four) caps the list.
    /// </summary>
    private static readonly string[] LAST_FILES = { KwtConst.LAST_FILE1, KwtConst.LAST_FILE2, KwtConst.LAST_FILE3, KwtConst.LAST_FILE4 };

    /// <summary>
    /// One translation job; the node's Tag points back to it.
    /// </summary>
    private class Job
    {
      public string Src;
      public string Dst;
      public string Format;
      public State State = new State();
      public EditorAdapter Editor;
      public KxfItem Node;
    }

    /// <summary>
    /// Jobs stay in this list after their editor closes; opening the same pair again reuses its
    /// entry.
    /// </summary>
    private List<Job> jobs = new List<Job>();
    /// <summary>
    /// Recent pairs stored as "source;translation", most recent first.
    /// </summary>
    private List<string> lastFiles = new List<string>();
    private System.Diagnostics.TextWriterTraceListener traceListener;

    private MenuStrip menu = new MenuStrip();
    private ToolStripMenuItem fileMenu = new ToolStripMenuItem("File");
    private ToolStripMenuItem documentMenu = new ToolStripMenuItem("Document");
    private ToolStripMenuItem traceMenuItem = new ToolStripMenuItem("Trace");
    private ToolStrip toolStrip = new ToolStrip();
    private ToolStripTextBox srcLangBox = new ToolStripTextBox();
    private ToolStripTextBox dstLangBox = new ToolStripTextBox();
    private TreeView tree = new TreeView();
    private ListBox linkList = new ListBox();
    private Label titleLabel = new Label();
    private StatusStrip statusStrip = new StatusStrip();
    private ToolStripStatusLabel stateLabel = new ToolStripStatusLabel();
    private ToolStripStatusLabel userLabel = new ToolStripStatusLabel();
    private Timer refreshTimer = new Timer();

    public FormKwt()
    {
      string lang = WinRegistry.Get(KwtConst.INTERFACE_LANGUAGE, KwtConst.INTERFACE_LANG_ENGLISH);
      System.Threading.Thread.CurrentThread.CurrentUICulture = new CultureInfo(
        lang == KwtConst.INTERFACE_LANG_GERMAN ? KwtConst.CULTURE_INFO_NAME_GERMAN :
        lang == KwtConst.INTERFACE_LANG_JAPANESE ? KwtConst.CULTURE_INFO_NAME_JAPANESE : KwtConst.CULTURE_INFO_NAME_ENGLISH);

      this.Text = KwtConst.APPL_TITLE;
      this.ClientSize = new Size(900, 560);

      fileMenu.DropDownItems.Add("Open...", null, (s, e) => OpenPair());
      // The items are Open, separator, separator, Exit, and FillLastFiles relies on this layout.
      fileMenu.DropDownItems.Add(new ToolStripSeparator());
      fileMenu.DropDownItems.Add(new ToolStripSeparator());
      fileMenu.DropDownItems.Add("Exit", null, (s, e) => Close());
      documentMenu.DropDownItems.Add("Edit", null, (s, e) => { Job job = SelectedJob(); if (job != null) OpenEditor(job); });
      documentMenu.DropDownItems.Add("Close", null, (s, e) => { Job job = SelectedJob(); if (job != null) CloseEditor(job); });
      documentMenu.DropDownItems.Add("Complete", null, (s, e) => CompleteSelected());
      ToolStripMenuItem settingsMenu = new ToolStripMenuItem("Settings");
      traceMenuItem.CheckOnClick = true;
      // CheckOnClick has already toggled the check when this runs, so the stored flag and SetTrace
      // both see the new value.
      traceMenuItem.Click += (s, e) => { WinRegistry.Put(KwtConst.TRACE, traceMenuItem.Checked ? KwtConst.DIGIT_ONE : KwtConst.DIGIT_ZERO); SetTrace(); };
      settingsMenu.DropDownItems.Add(traceMenuItem);
      menu.Items.AddRange(new ToolStripItem[] { fileMenu, documentMenu, settingsMenu });

      srcLangBox.Text = "EN";
      dstLangBox.Text = "DE";
      toolStrip.Items.AddRange(new ToolStripItem[] { new ToolStripLabel("Source language"), srcLangBox, new ToolStripLabel("Target language"), dstLangBox });

      ImageList images = new ImageList();
      foreach (string icon in new string[] { KwtConst.ICON_OPENED, KwtConst.ICON_COMPLETED, KwtConst.ICON_INPROGRESS,
        KwtConst.ICON_TOBETRANSLATED, KwtConst.ICON_TRANSLATE, KwtConst.ICON_PRIMARY, KwtConst.ICON_INVISIBLE })
        images.Images.Add(icon, new Bitmap(16, 16));   // no art: blank placeholders
      tree.ImageList = images;
      tree.ShowNodeToolTips = true;
      tree.HideSelection = false;
      tree.Dock = DockStyle.Fill;
      // Child nodes carry the same job in Tag, so selecting the source or a component file shows
      // that job too.
      tree.AfterSelect += (s, e) => ShowJob(SelectedJob());
      // Double-click only opens; an editor that is already running is left alone.
      tree.NodeMouseDoubleClick += (s, e) => { Job job = SelectedJob(); if (job != null && job.Editor == null) OpenEditor(job); };

      titleLabel.Dock = DockStyle.Top;
      linkList.Dock = DockStyle.Fill;
      linkList.IntegralHeight = false;
      SplitContainer split = new SplitContainer();
      // The size is set before SplitterDistance so that 420 lies inside the container; a distance
      // outside its bounds is rejected.
      split.Size = this.ClientSize;
      split.Dock = DockStyle.Fill;
      split.SplitterDistance = 420;
      split.Panel1.Controls.Add(tree);
      split.Panel2.Controls.Add(linkList);
      split.Panel2.Controls.Add(titleLabel);

      statusStrip.Items.AddRange(new ToolStripItem[] { stateLabel, userLabel });
      stateLabel.Spring = true;
      stateLabel.TextAlign = ContentAlignment.MiddleLeft;

      // The fill panel is added first so that docking gives the edges to the status strip, menu
      // and tool strip, and the split takes the rest.
      Controls.Add(split);
      Controls.Add(toolStrip);
      Controls.Add(menu);
      Controls.Add(statusStrip);
      MainMenuStrip = menu;

      // Settings: session counter, user, trace, refresh interval, recent files
      int session;
      // A missing or unparsable counter counts as 0. The counter is incremented and written back
      // at every start, so a stored 41 is shown and saved as 42.
      Int32.TryParse(WinRegistry.Get(KwtConst.SESSION_NUMBER, KwtConst.DIGIT_ZERO), out session);
      WinRegistry.Put(KwtConst.SESSION_NUMBER, (session + 1).ToString());
      userLabel.Text = WinRegistry.Get(KwtConst.USER_ID, KwtConst.DEFAULT_USER_ID) + KwtConst.SPACE + KwtConst.NUMBER_SIGN + (session + 1);
      traceMenuItem.Checked = WinRegistry.Get(KwtConst.TRACE, KwtConst.DIGIT_ZERO) == KwtConst.DIGIT_ONE;
      SetTrace();
      int interval;
      // A non-numeric or non-positive interval falls back to the built-in default, because the
      // timer needs a positive value.
      if (!Int32.TryParse(WinRegistry.Get(KwtConst.TIMER_INTERVAL, KwtConst.DEFAULT_TIMER_INTERVAL), out interval) || interval <= 0)
        interval = KwtConst.DEFAULT_REFRESH_TIMER_INTERVAL_INT;
      refreshTimer.Interval = interval;
      refreshTimer.Tick += (s, e) => RefreshJobs();
      refreshTimer.Start();
      foreach (string key in LAST_FILES)
      {
        string pair = WinRegistry.Get(key, "");
        // Only values containing a semicolon are loaded, so FillLastFiles can always split them
        // into source and translation.
        if (pair.Contains(KwtConst.SEMICOLON))
          lastFiles.Add(pair);
      }
      FillLastFiles();

      FormClosing += (s, e) =>
      {
        // The timer is stopped first so that RefreshJobs does not run while the editors' close
        // prompts pump messages.
        refreshTimer.Stop();
        foreach (Job job in jobs.ToArray())
          CloseEditor(job);
      };
    }

    #region [--- L I S T E N E R ---]

    /// <summary>
    /// Called by an adapter when one of its documents is about to close. The translation's close
    /// runs the close transition, while the source's close only sets its flag. Jobs without an
    /// editor are skipped, which also covers the closes that CloseEditor triggers after it clears
    /// job.Editor.
    /// </summary>
    public void HandleCloseEvent(string pDocName)
    {
      trace.Log("HandleCloseEvent", pDocName);
      foreach (Job job in jobs)
      {
        if (job.Editor == null)
          continue;
        if (SamePath(job.Dst, pDocName))
        {
          // The flag tells the adapter's Close not to close this document a second time.
          job.Editor.Close_event_dst = true;
          job.State.CloseTransition();
        }
        else if (SamePath(job.Src, pDocName))
          job.Editor.Close_event_src = true;
        else
          continue;
        // The adapter is released once both windows are gone, after the editor's event has returned.
        if (job.Editor.Close_event_dst && job.Editor.Close_event_src)
        {
          Job closed = job;
          BeginInvoke((MethodInvoker)(() => CloseEditor(closed)));
        }
        UpdateJob(job);
      }
    }

    /// <summary>
    /// Only the translation's save counts; a save of the source matches no job and is ignored.
    /// </summary>
    public void HandleSaveEvent(string pDocName)
    {
      trace.Log("HandleSaveEvent", pDocName);
      foreach (Job job in jobs)
        if (job.Editor != null && SamePath(job.Dst, pDocName))
        {
          // Saving ends the open edit; the document stays open, so a new one starts.
          job.State.SaveTransition();
          job.State.ContentEditTransition();
          UpdateJob(job);
        }
    }

    #endregion

    #region [--- J O B S ---]

    /// <summary>
    /// Cancelling either dialog stops here without opening anything.
    /// </summary>
    private void OpenPair()
    {
      string src = AskFile("Source document");
      if (src == null)
        return;
      string dst = AskFile("Translation");
      if (dst == null)
        return;
      OpenJob(src, dst);
    }

    private string AskFile(string title)
    {
      using (OpenFileDialog dlg = new OpenFileDialog())
      {
        dlg.Title = title;
        dlg.Filter = "Documents|*.html;*.htm;*.doc;*.docx;*.ppt;*.pptx;*.vsd;*.vsdx|" + KwtConst.WILDCARD_ANY + "|" + KwtConst.WILDCARD_ANY;
        return dlg.ShowDialog(this) == DialogResult.OK ? dlg.FileName : null;
      }
    }

    /// <summary>
    /// Adds the pair to the tree (once) and to the recent files, then opens it for editing.
    /// </summary>
    internal void OpenJob(string src, string dst)
    {
      // Full paths let SamePath match the stored pair and keep recent entries independent of the
      // working directory.
      src = Path.GetFullPath(src);
      dst = Path.GetFullPath(dst);
      // The translation's extension decides the editor; for example, report.DOCX gives DOC.
      string format = FormatOf(dst);
      if (format == null)
      {
        DialogFactory.OpenInfoDialog("Unknown document format: " + Path.GetFileName(dst));
        return;
      }
      // An existing pair is reused, so opening it again only selects it and starts its editor if
      // none is running.
      Job job = jobs.Find(j => SamePath(j.Src, src) && SamePath(j.Dst, dst));
      if (job == null)
      {
        job = new Job { Src = src, Dst = dst, Format = format };
        // The job node shows the translation and has the source as its first child; ShowJob keeps
        // that child when it rebuilds the component nodes.
        job.Node = new KxfItem(true, KwtConst.ICON_TOBETRANSLATED, Path.GetFileName(dst), Path.GetFileNameWithoutExtension(dst), dst, true, false, false);
        job.Node.Tag = job;
        job.Node.Nodes.Add(new KxfItem(false, KwtConst.ICON_PRIMARY, Path.GetFileName(src), Path.GetFileNameWithoutExtension(src), src, true, false, false) { Tag = job });
        jobs.Add(job);
        tree.Nodes.Add(job.Node);
      }
      AddLastFile(src + KwtConst.SEMICOLON + dst);
      tree.SelectedNode = job.Node;
      if (job.Editor == null)
        OpenEditor(job);
    }

    private void OpenEditor(Job job)
    {
      if (job.Editor != null)
        return;
      // The languages are read from the tool strip at this moment, so changing them affects only
      // editors opened later.
      EditorAdapter ea = AdapterFactory.GetEditor(job.Format, srcLangBox.Text, dstLangBox.Text, this);
      if (ea == null)
        return;
      // On failure the adapter is closed to release whatever it started, and the job keeps no
      // editor.
      if (!ea.Open(job.Src, job.Dst))
      {
        ea.Close(Path.GetFileName(job.Dst));
        DialogFactory.OpenErrorDialog("The translation could not be opened for editing: " + job.Dst);
        return;
      }
      job.Editor = ea;
      job.State.OpenTransition();
      // An opened document is treated as being edited right away.
      job.State.ContentEditTransition();
      UpdateJob(job);
    }

    private void CloseEditor(Job job)
    {
      EditorAdapter ea = job.Editor;
      if (ea == null)
        return;
      // job.Editor is cleared before Close, so the close events the adapter raises while closing
      // find no editor and are ignored.
      job.Editor = null;
      // The short name is the one the adapter shows in its save prompt.
      ea.Close(Path.GetFileName(job.Dst));
      job.State.CloseTransition();
      UpdateJob(job);
    }

    private void CompleteSelected()
    {
      Job job = SelectedJob();
      if (job == null)
        return;
      // If the current state does not allow completion, the user is told which state blocks it;
      // the node is redrawn either way.
      if (!job.State.CompleteTransition())
        DialogFactory.OpenInfoDialog("The translation cannot be completed in state " + job.State.ExternalizeState() + ".");
      UpdateJob(job);
    }

    /// <summary>
    /// Timer: an editor that was closed from outside is released; icons and state are redrawn.
    /// </summary>
    private void RefreshJobs()
    {
      // A snapshot of the list is iterated, and every node is redrawn on each tick, so state
      // changes show up within one interval.
      foreach (Job job in jobs.ToArray())
      {
        // An adapter that reports its editor gone is released as if it had been closed normally.
        if (job.Editor != null && !job.Editor.IsEditorOpened())
          CloseEditor(job);
        UpdateJob(job);
      }
    }

    private void UpdateJob(Job job)
    {
      // The icon priority is open, then completed, then changed, then to be translated; for
      // example, an open job that is also completed shows the opened icon.
      string icon = job.State.IsOpen() ? KwtConst.ICON_OPENED
        : job.State.IsCompleted() ? KwtConst.ICON_COMPLETED
        : job.State.IsChanged() ? KwtConst.ICON_INPROGRESS
        : KwtConst.ICON_TOBETRANSLATED;
      job.Node.ImageKey = icon;
      job.Node.SelectedImageKey = icon;
      job.Node.Text = Path.GetFileName(job.Dst) + KwtConst.SPACE + KwtConst.LEFT_SQUARE_BRACKET + job.State.GetDstCurrState() + KwtConst.RIGHT_SQUARE_BRACKET;
      // Only the selected job's details are redrawn. Because RefreshJobs calls this on every tick,
      // the selected HTML file is parsed again each time.
      if (job == SelectedJob())
        ShowJob(job);
    }

    /// <summary>
    /// Shows the state, title, hyperlinks and (HTML) component files of the job's translation.
    /// </summary>
    private void ShowJob(Job job)
    {
      // Everything is cleared first, so a null job or a failed parse leaves the details empty.
      linkList.Items.Clear();
      titleLabel.Text = "";
      stateLabel.Text = "";
      if (job == null)
        return;
      stateLabel.Text = job.State.ExternalizeState() + KwtConst.MSG_TR_000008 + job.Dst;
      if (job.Format == KwtConst.HTML)
      {
        KwLinks links = new KwLinks();
        // HTML is parsed from the file on disk, so this works with or without an open editor.
        if (links.Parse(job.Dst))
        {
          titleLabel.Text = links.GetTitle();
          foreach (string link in links.GetLinks())
            linkList.Items.Add(link);
          tree.BeginUpdate();
          // All children except index 0, the source node, are removed, and the components are
          // added again.
          for (int i = job.Node.Nodes.Count - 1; i > 0; i--)
            job.Node.Nodes.RemoveAt(i);
          foreach (string component in links.GetComponents())
            job.Node.Nodes.Add(new KxfComponentFile(false, KwtConst.ICON_INVISIBLE, component, component, Path.GetFileNameWithoutExtension(component)) { Tag = job });
          tree.EndUpdate();
        }
      }
      else if (job.Editor != null)
      {
        List<Hyperlink> links = job.Editor.GetHyperlinks();
        if (links != null)
          foreach (Hyperlink link in links)
            linkList.Items.Add(link.GetUrl());
      }
    }

    private Job SelectedJob()
    {
      return tree.SelectedNode == null ? null : tree.SelectedNode.Tag as Job;
    }

    internal static string FormatOf(string path)
    {
      // The extension is compared case-insensitively: "page.HTM" becomes "HTM" and maps to HTML.
      // An unknown extension gives null, which OpenJob reports.
      switch (Path.GetExtension(path).TrimStart('.').ToUpperInvariant())
      {
        case KwtConst.HTML:
        case KwtConst.HTM: return KwtConst.HTML;
        case KwtConst.DOC:
        case "DOCX": return KwtConst.DOC;
        case KwtConst.PPT:
        case "PPTX": return KwtConst.PPT;
        case KwtConst.VSD:
        case "VSDX": return KwtConst.VSD;
        default: return null;
      }
    }

    private static bool SamePath(string a, string b)
    {
      // a is expected to be a stored full path, while b is normalised here, so C:\Docs\a.doc
      // matches c:\docs\.\A.DOC. A null or empty b never matches.
      return !String.IsNullOrEmpty(b) && String.Equals(a, Path.GetFullPath(b), StringComparison.OrdinalIgnoreCase);
    }

    #endregion

    #region [--- S E T T I N G S ---]

    /// <summary>
    /// The pair moves to the front, case-insensitive duplicates and entries past four are dropped,
    /// and the list is written to the keys in order. For example, [A,B,C,D] plus C gives [C,A,B,D],
    /// and then adding E gives [E,C,A,B].
    /// </summary>
    private void AddLastFile(string pair)
    {
      lastFiles.RemoveAll(p => String.Equals(p, pair, StringComparison.OrdinalIgnoreCase));
      lastFiles.Insert(0, pair);
      if (lastFiles.Count > LAST_FILES.Length)
        lastFiles.RemoveRange(LAST_FILES.Length, lastFiles.Count - LAST_FILES.Length);
      for (int i = 0; i < lastFiles.Count; i++)
        WinRegistry.Put(LAST_FILES[i], lastFiles[i]);
      FillLastFiles();
    }

    // The recent pairs sit between the two separators of the File menu.
    private void FillLastFiles()
    {
      // Removes the previous recent items, which start at index 2 and end at the second separator.
      while (!(fileMenu.DropDownItems[2] is ToolStripSeparator))
        fileMenu.DropDownItems.RemoveAt(2);
      for (int i = 0; i < lastFiles.Count; i++)
      {
        string[] pair = lastFiles[i].Split(KwtConst.SEMICOLON[0]);
        ToolStripMenuItem item = new ToolStripMenuItem((i + 1) + KwtConst.SPACE + Path.GetFileName(pair[0]) + KwtConst.MSG_TR_000008 + Path.GetFileName(pair[1]));
        item.ToolTipText = pair[0] + KwtConst.NEW_LINE + pair[1];
        // pair is declared inside the loop, so each item's handler opens its own pair.
        item.Click += (s, e) => OpenJob(pair[0], pair[1]);
        fileMenu.DropDownItems.Insert(2 + i, item);
      }
    }

    private void SetTrace()
    {
      // The old listener is removed and closed first, so toggling never leaves two listeners
      // writing the trace.
      if (traceListener != null)
      {
        System.Diagnostics.Trace.Listeners.Remove(traceListener);
        traceListener.Close();
        traceListener = null;
      }
      if (!traceMenuItem.Checked)
        return;
      try
      {
        // The file path comes from the registry with a default, and its directory is created if it
        // is missing.
        string file = WinRegistry.Get(KwtConst.TRACE_FILE, Path.Combine(KwtConst.SAP_KWT_PATH, "Kwt.trc"));
        Directory.CreateDirectory(Path.GetDirectoryName(file));
        traceListener = new System.Diagnostics.TextWriterTraceListener(file);
        System.Diagnostics.Trace.Listeners.Add(traceListener);
        // AutoFlush writes each line at once, so the file holds every line even if the program
        // ends abruptly.
        System.Diagnostics.Trace.AutoFlush = true;
        trace.Log("SetTrace", KwtConst.APPL_TITLE);
      }
      catch (Exception exc)
      {
        // On any failure, such as an unwritable path, the message is shown and no listener is
        // added.
        DialogFactory.OpenErrorDialog(exc.Message);
      }
    }

    #endregion
  }
}
