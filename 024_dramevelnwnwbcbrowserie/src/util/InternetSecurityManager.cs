namespace dramevel.nw.nwbc.browser.ie.util
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>Class ids of the system COM classes the IE control creates.</summary>
    internal static class Guids
    {
        public static readonly Guid CLSID_InternetSecurityManager = new Guid("7b8a2d94-0ac9-11d1-896c-00c04fb6bfc4");
    }

    /// <summary>The URL security zone manager of the system (urlmon), up to the member the control calls.</summary>
    [ComImport, Guid("79eac9ee-baf9-11ce-8c82-00aa004ba90b"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    internal interface IInternetSecurityManager
    {
        [PreserveSig]
        int SetSecuritySite([In] IntPtr pSite);

        [PreserveSig]
        int GetSecuritySite([Out] out IntPtr pSite);

        [PreserveSig]
        int MapUrlToZone([In, MarshalAs(UnmanagedType.LPWStr)] string pwszUrl, out uint pdwZone, uint dwFlags);
    }
}
