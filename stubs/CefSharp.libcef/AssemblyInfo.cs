// Stand-in for CEF's native library libcef.dll: only its product version, the CEF version of the CefSharp stand-in.
using System.Reflection;

[assembly: AssemblyInformationalVersion(CefSharp.CefVersionInfo.CefVersion)]
