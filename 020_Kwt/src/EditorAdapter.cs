using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Kwt
{
  // For each file type there is an adapter to the correspondent viewer
  internal abstract class EditorAdapter
  {
    // Tags per als mètodes
    protected const string METH_OPEN = "Open";
    protected const string METH_CLOSE = "Close";
    protected const string METH_GET_HYPERLINKS = "GetHyperlinks";
    protected const string METH_IS_SAVED = "IsSaved";

    protected KwtTrace trace;

    protected Kwt.Listener listener;

    protected bool isOpened;

    private bool isStill_opened;

    // Si els dos documents estan oberts s'espera a que tOTS els events de
    // "Closed" s'hagin produit abans de tirar la aplicacio.
    // Si l'usuari tanca l'aplicació sense cridar l'event Close aquestes 
    // variables no s'inicialitzen.
    private bool close_event_dst;

    private bool close_event_src;

    /// <summary>
    /// Set once a document is closed; Close and Quit read both flags to decide when the application
    /// can be released.
    /// </summary>
    protected bool src_closed;

    protected bool dst_closed;

    /// <summary>
    /// Returns whether the translated document opened editable; the original is opened read-only
    /// where the editor supports it.
    /// </summary>
    public abstract bool Open(string srcPath, string dstPath);

    // dstShortName: Nom del document traduït
    public abstract void Close(string dstShortName);

    public abstract List<Hyperlink> GetHyperlinks();

    public abstract bool IsEditorOpened();

    /// <summary>
    /// Null means the saved state could not be read; true is also returned when nothing is open.
    /// </summary>
    public abstract Boolean? IsSaved();

    #region [--- P U B L I C   P R O P E R T I E S ---]

    public bool IsStill_opened
    {
      get { return this.isStill_opened; }
      set { this.isStill_opened = value; }
    }

    public bool Close_event_dst
    {
      get { return this.close_event_dst; }
      set { this.close_event_dst = value; }
    }

    public bool Close_event_src
    {
      get { return this.close_event_src; }
      set { this.close_event_src = value; }
    }

    #endregion

    /// <summary>
    /// Each subclass traces under its own type name.
    /// </summary>
    public EditorAdapter()
    {
      string tag = this.GetType().Name;
      trace = KwtTrace.GetInstance(tag);
    }

    public bool IsOpened()
    {
      return this.isOpened;
    }

    public void AddEventListener(Listener pListener)
    {
      this.listener = pListener;
    }
  }
}
