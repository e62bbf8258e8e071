/*
 * Drives PowerPoint through COM, opening the source presentation read-only and the translation
 * editable in one application instance. Application-wide close and before-save events forward the
 * presentation's full path to the listener. Close closes each presentation that the Close_event
 * flags do not mark as already closed, and asks whether to save an unsaved translation. Once both
 * are closed, it releases the COM objects. A call that cannot release leaves IsStill_opened set,
 * so the next call skips closing and only retries the release. GetHyperlinks and IsSaved read only
 * the translation.
 */
using System;
using System.Collections.Generic;

// Referències afegides
using MsOffice = Microsoft.Office.Core;
using MsPpt = Microsoft.Office.Interop.PowerPoint;
using System.Windows.Forms;
using System.Runtime.InteropServices;

namespace Kwt
{
  internal class PowerPointAdapter : EditorAdapter
  {
     // Programa
     private MsPpt.Application oPowerPoint;
     // Col·lecció de Presentacions
     private MsPpt.Presentations oP_Press;
     // Presentacions originals i traduïdes
     private MsPpt.Presentation oP_Src;
     private MsPpt.Presentation oP_Dst;

    #region [--- A P P L I C A T I O N   E V E N T S ---]

     private void oPowerPoint_PresentationClose(MsPpt.Presentation doc)
    {
      if (doc != null)
        this.listener.HandleCloseEvent(doc.FullName);
    }

    /// <summary>
    /// cancel is never set, so the save goes ahead; the listener is told before the file is
    /// written.
    /// </summary>
    private void onPowerPoint_PresentationBeforeSave(MsPpt.Presentation doc, ref Boolean cancel)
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
        oPowerPoint = new MsPpt.Application();
        oPowerPoint.Visible = MsOffice.MsoTriState.msoTrue;
        oPowerPoint.PresentationClose += new MsPpt.EApplication_PresentationCloseEventHandler(oPowerPoint_PresentationClose);
        oPowerPoint.PresentationBeforeSave += new MsPpt.EApplication_PresentationBeforeSaveEventHandler(onPowerPoint_PresentationBeforeSave);
        oP_Press = oPowerPoint.Presentations;
        oP_Src = oP_Press.Open(srcPath, MsOffice.MsoTriState.msoTrue);
        oP_Dst = oP_Press.Open(dstPath, MsOffice.MsoTriState.msoFalse);
        // Reset so that Close has to close both presentations again before anything is released.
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
        // A retry, meaning a call with IsStill_opened set, skips closing and goes straight to the
        // release check.
        if (!IsStill_opened)
        {
          if (oP_Src != null && !this.Close_event_src)
            try
            {
              oP_Src.Close();
              this.src_closed = true;
            }
            catch (Exception e) { trace.TraceThrowable(METH_CLOSE, e); }

          if (oP_Dst != null && !this.Close_event_dst)
            try
            {
              // If the user declines to save an unsaved translation, it is marked saved so its
              // changes are dropped on close.
              if (oP_Dst.Saved != MsOffice.MsoTriState.msoTrue)
                if (DialogFactory.OpenAskToSaveDialog(dstShortName) == DialogResult.Yes)
                  oP_Dst.Save();
                else
                  oP_Dst.Saved = MsOffice.MsoTriState.msoTrue;
              oP_Dst.Close();
              this.dst_closed = true;
            }
            catch (Exception e) { trace.TraceThrowable(METH_CLOSE, e); }
        }
        // Allibera els processos
        if (this.src_closed && this.dst_closed ||
          IsStill_opened && (this.dst_closed || this.src_closed))
        {
          // Objects are released when both presentations are closed, or on a retry with one
          // closed. For example, a first call with Close_event_dst set closes only the source:
          // src_closed is true and dst_closed false, so nothing is released and IsStill_opened
          // becomes true. The next call then releases.
          if (oP_Src != null)
          {
            Marshal.FinalReleaseComObject(oP_Src);
            oP_Src = null;
          }
          if (oP_Dst != null)
          {
            Marshal.FinalReleaseComObject(oP_Dst);
            oP_Dst = null;
          }
          if (oP_Press != null)
          {
            Marshal.FinalReleaseComObject(oP_Press);
            oP_Press = null;
          }
          // Both flags are forced true so that any later call meets the release condition.
          this.src_closed = true;
          this.dst_closed = true;
          try
          {
            if (oPowerPoint != null)
            {
              // PowerPoint is quit only when the instance has no presentations left, so other open
              // presentations keep it running.
              if (oPowerPoint.Presentations.Count == 0)
                oPowerPoint.Quit();
              Marshal.FinalReleaseComObject(oPowerPoint);
              oPowerPoint = null;
            }
            GC.Collect();
            this.IsStill_opened = false;
            this.isOpened = false;
          }
          catch (Exception e)
          {
            // A failure here keeps IsStill_opened true, so the next Close retries only the
            // release.
            this.IsStill_opened = true;
            trace.TraceThrowable(METH_CLOSE, e);
          }
        }
        else 
          // Hi ha algun document obert, no es deiallibera cap objecte
          IsStill_opened = true;
      }
      catch (Exception e) { trace.TraceThrowable(METH_CLOSE, e); }
    }

    public override List<Hyperlink> GetHyperlinks()
    {
      List<Hyperlink> lh = null;
      // The result is null when no translation is open or on any COM error; a translation without
      // links gives an empty list.
      if (oP_Dst == null)
        return lh;

      try
      {
        lh = new List<Hyperlink>();
        foreach (MsPpt.Slide hpr in this.oP_Dst.Slides)
          foreach (MsPpt.Hyperlink link in hpr.Hyperlinks)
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
      // Stays true until the release step clears the application reference.
      return this.oPowerPoint != null;
    }

    // Informa si s'ha desat l'original traduït
    public override Boolean? IsSaved()
    {
      // The result defaults to true when not opened. It is false only when Saved equals msoFalse,
      // and null when reading Saved throws.
      Nullable<Boolean> saved = new Nullable<bool>(true);
      if (this.isOpened && this.oP_Dst != null)
        try { if ((Int32)this.oP_Dst.Saved == (Int32)MsOffice.MsoTriState.msoFalse) saved = new Nullable<Boolean>(false); }
        catch (Exception exc) { saved = null; trace.Log(METH_IS_SAVED, exc.Message); }
      return saved;
    }


    #endregion

    public PowerPointAdapter()
      : base()
    {
    }
  }
}
