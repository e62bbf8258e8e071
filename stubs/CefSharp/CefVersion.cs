// Stand-in for CefSharp: the version the stand-in reports as its CEF build. The libcef stand-in (stubs/CefSharp.libcef)
// carries the same text as its product version, so a caller that compares cef\libcef.dll with Cef.CefVersion finds them equal.
namespace CefSharp
{
    internal static class CefVersionInfo
    {
        public const string CefVersion = "89.0.0+standin";
        public const string ChromiumVersion = "89.0.0.0";
    }
}
