using System;
using System.IO;
using Microsoft.Win32;
using Xunit;

// The editors are WinForms windows; the tests run one after another.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Kwt.Tests
{
  /// <summary>
  /// Temporary files, and the class registrations a Windows machine with Office has (the editor of .html
  /// files and the Office ProgIDs), which AdapterFactory and the HTML editor read.
  /// </summary>
  static class TestFiles
  {
    public const string Page = "<html><head><title>Test &amp; page</title><link rel=\"stylesheet\" href=\"style.css\"></head>" +
      "<body><a href=\"http://example.com/a\">a</a><a href=\"#top\">top</a><img src=\"pic.gif\"><img src=\"pic.gif\">" +
      "<a href='http://example.com/a'>again</a></body></html>";

    public static string Write(string name, string text)
    {
      string dir = Path.Combine(Path.GetTempPath(), "kwt-tests");
      Directory.CreateDirectory(dir);
      string path = Path.Combine(dir, name);
      File.WriteAllText(path, text);
      return path;
    }

    private static bool registered;

    /// <summary>
    /// AdapterFactory reads the Office registrations once, in its static constructor; they are removed
    /// again right after it ran.
    /// </summary>
    public static void RegisterClasses()
    {
      if (registered)
        return;
      registered = true;
      using (RegistryKey k = Registry.ClassesRoot.CreateSubKey(".html"))
        k.SetValue(null, "htmlfile");
      using (RegistryKey k = Registry.ClassesRoot.CreateSubKey(@"htmlfile\shell\open\command"))
        k.SetValue(null, "xdg-open \"%1\"");
      string[] apps = { "PowerPoint", "Visio", "Word" };
      string[] clsids = new string[apps.Length];
      for (int i = 0; i < apps.Length; i++)
      {
        clsids[i] = "{" + Guid.NewGuid().ToString().ToUpperInvariant() + "}";
        using (RegistryKey k = Registry.ClassesRoot.CreateSubKey(apps[i] + @".Application\CLSID"))
          k.SetValue(null, clsids[i]);
        using (RegistryKey k = Registry.ClassesRoot.CreateSubKey(@"CLSID\" + clsids[i] + @"\InprocServer32"))
          k.SetValue("Assembly", apps[i] + ".Interop");
      }
      System.Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(typeof(AdapterFactory).TypeHandle);
      for (int i = 0; i < apps.Length; i++)
      {
        Registry.ClassesRoot.DeleteSubKeyTree(apps[i] + ".Application");
        Registry.ClassesRoot.DeleteSubKeyTree(@"CLSID\" + clsids[i]);
      }
    }
  }

  class RecordingListener : Listener
  {
    public readonly System.Collections.Generic.List<string> Events = new System.Collections.Generic.List<string>();
    public void HandleCloseEvent(string pDocName) { Events.Add("close " + pDocName); }
    public void HandleSaveEvent(string pDocName) { Events.Add("save " + pDocName); }
  }
}
