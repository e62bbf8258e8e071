/*
 * Works out which editor adapter to create for a document format, and whether the application it
 * needs is usable. The static constructor runs before the first GetEditor call. It first looks up
 * the three Office application names through WinRegistry.Get and checks for AllaTia.exe in the
 * current directory. Then it probes the interop of each application it found. Each check leaves a
 * string field non-null when it passes. GetEditor reads only whether those fields are null: it
 * either shows an info dialog or builds the adapter, then attaches the listener.
 */
using System;
using System.IO;

namespace Kwt
{
  /// <summary>
  /// Creates the editor adapter that corresponds to the document format,
  /// provided the needed application is installed.
  /// </summary>
  static class AdapterFactory
  {
    private static KwtTrace trace = KwtTrace.GetInstance("AdapterFactory");
    // Valor a llegir del registre de Windows
    private static string powerpoint;
    private static string powerpointInterop;
    private static string visio;
    private static string visioInterop;
    private static string word;
    private static string wordInterop;
    private static string htmlPad;

    #region [--- P U B L I C   M E T H O D S ---]

    public static EditorAdapter GetEditor(string docFormat, string srcLang, string dstLang, Listener listener)
    {
      EditorAdapter ea = null;
      // A null format or listener skips the switch, so null comes back with no dialog; an
      // unrecognised format also falls through to null.
      if (docFormat != null && listener != null)
        switch (docFormat)
        {
          case "DOC":
          case "DOC_HTML":
            // The application is tested before its interop. For example, with Word absent
            // wordInterop also stays null, because CheckInterops skips it, but only the Word
            // dialog is shown.
            if (word == null)
              OpenDialog("Word");
            else
              if (wordInterop == null)
                OpenDialog("Word Primary Interop Assembly");
              else
                ea = new WordAdapter();
            break;
          case "VSD":
          case "VSD_HTML":
            if (visio == null)
              OpenDialog("Visio");
            else
              if (visioInterop == null)
                OpenDialog("Visio Primary Interop Assembly");
              else
                ea = new VisioAdapter();
            break;
          case "PPT":
          case "PPT_HTML":
            if (powerpoint == null)
              OpenDialog("PowerPoint");
            else
              if (powerpointInterop == null)
                OpenDialog("PowerPoint Primary Interop Assembly");
              else
                ea = new PowerPointAdapter();
            break;
          case "HTML":
            if( htmlPad == null )
              DialogFactory.OpenInfoDialog("File not found: AllaTia.exe");
            else
              try
              {
                // A constructor failure is traced and leaves ea null, so the caller gets null with
                // no dialog.
                ea = new HtmlPadAdapter(srcLang, dstLang);
              }
              catch (Exception e) { trace.TraceThrowable("GetEditor", e); }
            break;
        }
      // The listener is attached only when an adapter was actually built.
      if (ea != null)
        ea.AddEventListener(listener);

      return ea;
    }

    #endregion

    #region [--- P R I V A T E   M E T H O D S ---]

    private static void CheckApplications()
    {
      string tag = "CheckInstalled";
      // Llegeix del registry les aplicacions instal·lades
      powerpoint = WinRegistry.Get("PowerPoint.Application");
      trace.Log(tag, powerpoint);
      visio = WinRegistry.Get("Visio.Application");
      trace.Log(tag, visio);
      word = WinRegistry.Get("Word.Application");
      trace.Log(tag, word);

      string currDir = Directory.GetCurrentDirectory();
      char sep = Path.DirectorySeparatorChar;
      // The executable is looked up in the process's current working directory, so a different
      // working directory leaves htmlPad null.
      FileInfo finfo = new FileInfo(currDir + sep + "AllaTia.exe");
      if (finfo.Exists)
        htmlPad = "HtmlPad";
    }

    // Comprova que les Interops de les aplicacions instal·lades es poden carregar
    private static void CheckInterops()
    {
      string tag = "CheckInterops";
      if (powerpoint != null)
        try
        {
          // Reading an enum member from the interop needs its assembly; an exception thrown inside
          // this try is traced and leaves the matching interop flag null.
          powerpointInterop =
            Microsoft.Office.Interop.PowerPoint.PpTextStyleType.ppDefaultStyle.ToString();
        }
        catch (Exception exc)
        {
          trace.TraceThrowable(tag, exc);
        }

      if (visio != null)
        try
        {
          visioInterop =
            Microsoft.Office.Interop.Visio.VisDocVersions.visVersionUnsaved.ToString();
        }
        catch (Exception exc)
        {
          trace.TraceThrowable(tag, exc);
        }

      if (word != null)
        try
        {
          wordInterop = Microsoft.Office.Interop.Word.WdDocumentType.wdTypeDocument.ToString();
        }
        catch (Exception exc)
        {
          trace.TraceThrowable(tag, exc);
        }
    }

    private static void OpenDialog(string appl)
    {
      DialogFactory.OpenInfoDialog("Microsoft " + appl + " has not been installed on this computer.");
    }
    #endregion

    #region [--- S T A T I C   C O N S T R U C T O R ---]

    static AdapterFactory()
    {
      try
      {
        // Order matters: CheckInterops probes only applications that CheckApplications found. An
        // exception escaping either call is traced, and any flag not yet set stays null.
        CheckApplications();
        CheckInterops();
      }
      catch (Exception e)
      {
        trace.TraceThrowable("static AdapterFactory()", e);
      }
    }

    #endregion
  }
}
