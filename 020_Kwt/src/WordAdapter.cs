using System;
using System.Collections.Generic;
using System.Windows.Forms;

// Referències afegides
using MsWord = Microsoft.Office.Interop.Word;

namespace Kwt
{
  internal class WordAdapter : EditorAdapter
  {
    // Programa
    private MsWord.Application oWord;
    // Col·lecció de Documents
    private MsWord.Documents oW_Docs;
    // Documents original i traduït
    private MsWord.Document oW_Src;
    private MsWord.Document oW_Dst;

    #region [--- A P P L I C A T I O N   E V E N T S ---]

    private void oWord_DocumentBeforeClose(MsWord.Document doc, ref bool cancel)
    {
      if (doc != null)
        this.listener.HandleCloseEvent(doc.FullName);
    }

    private void oWord_DocumentBeforeSave(MsWord.Document doc, ref bool saveAsUI, ref bool cancel)
    {
      if (doc != null)
        this.listener.HandleSaveEvent(doc.FullName);
    }

    #endregion

    #region [--- P U B L I C   M E T H O D S ---]

    // The original opens read-only, the translation editable; both are watched through the application's events.
    public override bool Open(string srcPath, string dstPath)
    {
      try
      {
        oWord = new MsWord.Application();
        oWord.Visible = true;
        oWord.DocumentBeforeClose += new MsWord.ApplicationEvents4_DocumentBeforeCloseEventHandler(oWord_DocumentBeforeClose);
        oWord.DocumentBeforeSave += new MsWord.ApplicationEvents4_DocumentBeforeSaveEventHandler(oWord_DocumentBeforeSave);
        oW_Docs = oWord.Documents;
        oW_Src = oW_Docs.Open(srcPath, ReadOnly: true);
        oW_Dst = oW_Docs.Open(dstPath, ReadOnly: false);
        this.src_closed = false;
        this.dst_closed = false;
        this.isOpened = true;
      }
      catch (Exception e) { trace.TraceThrowable(METH_OPEN, e); }
      return this.isOpened;
    }

    // shortName: Nom del document. Varia a cada edició en circular, per tant
    // passa des del programa principal
    public override void Close(string dstShortName)
    {
      try
      {
        if (oW_Src != null && !this.Close_event_src)
        {
          oW_Src.Close();
          this.src_closed = true;
        }
        if (oW_Dst != null && !this.Close_event_dst)
        {
          // As for PowerPoint: answering No marks the translation saved so Close does not prompt again.
          if (!oW_Dst.Saved)
            if (DialogFactory.OpenAskToSaveDialog(dstShortName) == DialogResult.Yes)
              oW_Dst.Save();
            else
              oW_Dst.Saved = true;
          oW_Dst.Close();
          this.dst_closed = true;
        }
        oW_Src = null;
        oW_Dst = null;
        // Word is quit only when the user has no other documents open in it.
        if (oWord != null && oWord.Documents.Count == 0)
          oWord.Quit();
        oWord = null;
        this.isOpened = false;
      }
      catch (Exception e) { trace.TraceThrowable(METH_CLOSE, e); }
    }

    public override List<Hyperlink> GetHyperlinks()
    {
      List<Hyperlink> lh = null;
      if (oW_Dst == null)
        return lh;

      try
      {
        lh = new List<Hyperlink>();
        foreach (MsWord.Hyperlink link in this.oW_Dst.Hyperlinks)
          lh.Add(new Hyperlink(link.Address));
      }
      catch (Exception e)
      {
        lh = null;
        trace.TraceThrowable(METH_GET_HYPERLINKS, e);
      }
      return lh;
    }

    public override bool IsEditorOpened()
    {
      return this.oWord != null;
    }

    // Informa si s'ha desat l'original traduït
    public override Boolean? IsSaved()
    {
      Nullable<Boolean> saved = new Nullable<bool>(true);
      if (this.isOpened && this.oW_Dst != null)
        try { saved = new Nullable<Boolean>(this.oW_Dst.Saved); }
        catch (Exception exc) { saved = null; trace.Log(METH_IS_SAVED, exc.Message); }
      return saved;
    }

    #endregion

    public WordAdapter()
      : base()
    {
    }
  }
}
