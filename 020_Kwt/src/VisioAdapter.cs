/*
 * Drives Visio through COM, opening the source read-only and the translation editable.
 * Before-close handlers on each document tell the listener and mark that side closed. Whichever
 * side closes second calls Quit, whether from an event or from Close. Quit drops the document
 * references and sets both closed flags. It exits Visio only when no windows remain; otherwise it
 * leaves IsStill_opened set. Close closes any document not flagged as closed by event and then
 * applies the same release rule as PowerPoint, with no save prompt.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

// Referències afegides
using MsOffice = Microsoft.Office.Core;
using MsVisio = Microsoft.Office.Interop.Visio;

namespace Kwt
{
  internal class VisioAdapter : EditorAdapter
  {
    // Programa
    private MsVisio.Application oVisio;
    // Col·lecció de Documents
    private MsVisio.Documents oV_Docs;
    // Documents original i traduït
    private MsVisio.Document oV_Src;
    private MsVisio.Document oV_Dst;

    #region [--- A P P L I C A T I O N   E V E N T S ---]

    /// <summary>
    /// If the user closes the source and then the translation, this second handler finds src_closed
    /// true and runs Quit.
    /// </summary>
    private void oV_Dst_BeforeDocumentClose(MsVisio.Document doc)
    {
      if (doc != null)
      {
        this.listener.HandleCloseEvent(doc.FullName);
        this.dst_closed = true;
        if (this.src_closed)
          this.Quit();
      }
    }

    private void oV_Src_BeforeDocumentClose(MsVisio.Document doc)
    {
      if (doc != null)
      {
        this.listener.HandleCloseEvent(doc.FullName);
        this.src_closed = true;
        if (this.dst_closed)
          this.Quit();
      }
    }

    /// <summary>
    /// Only the translation is hooked for saves, so saving the read-only source reports nothing.
    /// </summary>
    private void onVisioDst_BeforeDocumentSave(MsVisio.Document doc)
    {
      if (doc != null)
        this.listener.HandleSaveEvent(doc.FullName);
    }

    /// <summary>
    /// Quit can run more than once, from either close handler or from Close, so it only nulls
    /// references and sets flags before touching Visio.
    /// </summary>
    private void Quit()
    {
      // Allibera els processos
      oV_Src = null;
      oV_Dst = null;
      // Cal posar-ho a cert per a que quan es cridi el mètode Close()
      // faci la comprovació i comleti la feina.
      this.src_closed = true;
      this.dst_closed = true;
      try
      {
        // When oVisio.Windows is null, no flag changes. Other open windows keep Visio running and
        // leave IsStill_opened and isOpened true.
        if (oVisio != null)
          if (oVisio.Windows != null)
            if (oVisio.Windows.Count == 0)
            {
              oVisio.Quit();
              oVisio = null;
              this.IsStill_opened = false;
              this.isOpened = false;
            }
            else
            {
              this.IsStill_opened = true;
              this.isOpened = true;
            }
      }
      catch (Exception e)
      {
        this.IsStill_opened = true;
        trace.TraceThrowable("Quit", e);
      }
    }

    #endregion

    #region [--- P U B L I C   M E T H O D S ---]

    // The original opens read-only, the translation editable; both are watched through their document events.
    public override bool Open(string srcPath, string dstPath)
    {
      try
      {
        oVisio = new MsVisio.Application();
        oVisio.Visible = true;
        oV_Docs = oVisio.Documents;
        oV_Src = oV_Docs.OpenEx(srcPath, (short)MsVisio.VisOpenSaveArgs.visOpenRO);
        // Each handler is attached right after its document opens. If opening the translation
        // throws, the source stays open with its handler, and isOpened keeps its earlier value.
        oV_Src.BeforeDocumentClose += new MsVisio.EDocument_BeforeDocumentCloseEventHandler(oV_Src_BeforeDocumentClose);
        oV_Dst = oV_Docs.Open(dstPath);
        oV_Dst.BeforeDocumentClose += new MsVisio.EDocument_BeforeDocumentCloseEventHandler(oV_Dst_BeforeDocumentClose);
        oV_Dst.BeforeDocumentSave += new MsVisio.EDocument_BeforeDocumentSaveEventHandler(onVisioDst_BeforeDocumentSave);
        // Reset so that Quit runs only after both documents report or perform a close.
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
        if (!IsStill_opened)
        {
          if (oV_Src != null && !Close_event_src)
            try
            {
              oV_Src.Close();
              this.src_closed = true;
            }
            catch (Exception e)
            {
              // A failed close sets IsStill_opened. If the other side did close, the condition
              // below still reaches Quit; if neither closed, IsStill_opened simply stays true.
              IsStill_opened = true;
              trace.TraceThrowable(METH_CLOSE, e);
            }
          if (oV_Dst != null && !this.Close_event_dst)
            try
            {
              oV_Dst.Close();
              this.dst_closed = true;
            }
            catch (Exception e)
            {
              IsStill_opened = true;
              trace.TraceThrowable(METH_CLOSE, e);
            }
        }
        // Quit runs when both sides are closed, or when a call is flagged as still open and one
        // side is closed. Otherwise the adapter is marked still open for a later call.
        if (this.src_closed && this.dst_closed ||
          IsStill_opened && (this.dst_closed || this.src_closed))
          this.Quit();
        else
          IsStill_opened = true;
      }
      catch (Exception e)
      {
        IsStill_opened = true;
        trace.TraceThrowable(METH_CLOSE, e);
      }
    }

    /// <summary>
    /// Links are gathered from every shape on every page of the translation. The result is null
    /// with no translation or on a COM error.
    /// </summary>
    public override List<Hyperlink> GetHyperlinks()
    {
      List<Hyperlink> lh = null;
      if (this.oV_Dst == null)
        return lh;

      try
      {
        lh = new List<Hyperlink>();
        foreach (MsVisio.Page pag in this.oV_Dst.Pages)
          foreach (MsVisio.Shape shp in pag.Shapes)
            foreach (MsVisio.Hyperlink link in shp.Hyperlinks)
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
      // The application reference is cleared only when Quit finds no windows left.
      return this.oVisio != null;
    }

    // Informa si s'ha desat l'original traduït
    public override Boolean? IsSaved()
    {
      // The result defaults to true when not opened. Visio's Saved is read as a boolean and
      // wrapped directly, and a read error gives null.
      Nullable<Boolean> saved = new Nullable<bool>(true);
      if (this.isOpened && this.oV_Dst != null)
        try { saved = new Nullable<Boolean>(this.oV_Dst.Saved); }
        catch (Exception exc) { saved = null; trace.Log(METH_IS_SAVED, exc.Message); }
      return saved;
    }

    #endregion

    public VisioAdapter()
      : base()
    {
    }
  }
}
