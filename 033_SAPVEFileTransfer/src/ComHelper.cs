using System;
using Microsoft.Win32;
using System.Reflection;

namespace SAP.VE.FileTransfer
{
  /// <summary>
  /// Helper functions to manage COM registration.
  /// This class is grouping all stuff that needs to be done for registration.
  /// </summary>
  internal class ComHelper
  {
    /// <summary>
    /// Turns the registration made by the assembly registration tool into an out-of-process
    /// registration, with LocalServer32 pointing at this executable.
    /// </summary>
    public static void RegisterLocalServer(Type type)
    {
      // Remove InprocServer32 info
      using (var inProcKey = Registry.ClassesRoot.OpenSubKey(@"CLSID\" + type.GUID.ToString("B"), true))
      {
        inProcKey.DeleteSubKeyTree("InprocServer32");
        // Write LocalServer32 info
        using (var localServerKey = inProcKey.CreateSubKey("LocalServer32"))
        {
          // The empty name sets the key's default value, which COM reads as the server path.
          localServerKey.SetValue("", Assembly.GetExecutingAssembly().Location, RegistryValueKind.String);
        }
      }
    }

    /// <summary>
    /// Removes the whole CLSID key, including LocalServer32 and any other subkeys.
    /// </summary>
    public static void UnregisterLocalServer(Type type)
    {
        Registry.ClassesRoot.DeleteSubKeyTree(@"CLSID\" + type.GUID.ToString("B"));
    }
  }
}
