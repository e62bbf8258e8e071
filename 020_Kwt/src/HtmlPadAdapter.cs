using System;
using System.Collections.Generic;
using System.Windows.Forms;

// Reference for the HTML editor
using AllaTia;

namespace Kwt
{
  class HtmlPadAdapter : EditorAdapter
  {
    private Form1 hpSrc;
    private Form1 hpDst;

    private string srcLang;
    private string dstLang;

    public HtmlPadAdapter(string pSrcLang, string pDstLang)
    {
      this.srcLang = pSrcLang;
      this.dstLang = pDstLang;
    }

    /// <summary>
    /// If the translation cannot be opened for editing its window is closed but the source window
    /// stays open, and false is returned.
    /// </summary>
    public override bool Open(string srcPath, string dstPath)
    {
      try
      {
        hpSrc = new Form1();
        hpSrc.DocumentClose += new Form1.DocumentCloseEventHandler(hpSrc_DocumentClose);
        // The original opens read-only and is never saved; only the translation reports saves.
        hpSrc.OpenDocument(
          srcPath, true, Form1.SaveMode.SAVEMODE_NOSAVE, this.srcLang);
        hpSrc.Visible = true;

        hpDst = new Form1();
        hpDst.DocumentAfterSave += new Form1.DocumentAfterSaveEventHandler(hpDst_DocumentAfterSave);
        hpDst.DocumentClose += new Form1.DocumentCloseEventHandler(hpDst_DocumentClose);
        if (hpDst.OpenDocument(
          dstPath, false, Form1.SaveMode.SAVEMODE_SAVE, this.dstLang))
        {
          hpDst.Visible = true;
          this.isOpened = true;
        }
        else // Document no editable
        {
          hpDst.Close();
        }
      }
      catch (Exception e) { this.trace.TraceThrowable(METH_OPEN, e); }

      // Also false when an exception was traced.
      return this.isOpened;
    }

    // Event llençat quant es tanca l'editor de l'original
    private void hpSrc_DocumentClose(object sender)
    {
      Form1 hp = sender as Form1;
      // The window title is reported, not a path as in the Office adapters.
      if (hp != null)
        this.listener.HandleCloseEvent(hp.Text);
    }

    // Event llençat quant es tanca l'editor del traduït
    private void hpDst_DocumentClose(object sender)
    {
      Form1 hp = sender as Form1;
      if (hp != null)
        this.listener.HandleCloseEvent(hp.Text);
    }

    // Event llençat quant es desa el document a traduir
    private void hpDst_DocumentAfterSave(object sender)
    {
      Form1 hp = sender as Form1;
      if (hp != null)
        this.listener.HandleSaveEvent(hp.Text);
    }

    // shortName: Nom del document. Varia a cada edició en circular, per tant
    // passa des del programa principal
    public override void Close(string dstShortName)
    {
      try
      {
        // A window the user already closed is skipped to avoid closing a disposed form.
        if (hpSrc != null && !Close_event_src)
        {
          hpSrc.Close();
          hpSrc = null;
        }
        if (hpDst != null && !Close_event_dst)
        {
          hpDst.Close();
          hpDst = null;
        }
        this.isOpened = false;
      }
      catch (Exception e) { this.trace.TraceThrowable(METH_CLOSE, e); }
    }

    /// <summary>
    /// Hyperlinks are not collected for HTML documents.
    /// </summary>
    public override List<Hyperlink> GetHyperlinks()
    {
      return null;
    }

    public override bool IsEditorOpened()
    {
      return this.hpSrc != null && this.hpDst != null;
    }

    public override Boolean? IsSaved()
    {
      // Always reports saved; save state is not tracked for this editor.
      return new Nullable<Boolean>(true);
    }
  }
}
