/*
 * Reports a libcef.dll whose product version differs from the expected CEF version, building the
 * message in the base call and keeping both versions as properties.
 */
using System;

namespace dramevel.nw.nwbc.browser.chromium.util
{
    /// <summary>The installed libcef.dll is not the CEF version the browser was built for.</summary>
    public class CefWrongFileVersionException : Exception
    {
        /// <summary>
        /// A null or empty found version reads as "not found" in the message.
        /// </summary>
        public CefWrongFileVersionException(string libcefProductVersion, string expectedCefVersion)
            : base("The version of libcef.dll (" + (string.IsNullOrEmpty(libcefProductVersion) ? "not found" : libcefProductVersion)
                   + ") does not match the expected CEF version " + expectedCefVersion)
        {
            LibcefProductVersion = libcefProductVersion;
            ExpectedCefVersion = expectedCefVersion;
        }

        public string LibcefProductVersion { get; }

        public string ExpectedCefVersion { get; }
    }
}
