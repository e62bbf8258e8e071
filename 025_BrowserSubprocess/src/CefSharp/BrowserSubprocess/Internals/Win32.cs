/*
 * Declares HRESULT codes, DPI-awareness modes and a P/Invoke into SHCore.dll for setting the
 * process DPI awareness. Program.Main uses these and checks the result only against Ok.
 */
using System.Runtime.InteropServices;

namespace CefSharp.BrowserSubprocess.Internals
{
    public class Win32
    {
        public enum HResult : int
        {
            Ok = 0x0000,
            False = 0x0001,
            InvalidArguments = unchecked((int)0x80070057),
            OutOfMemory = unchecked((int)0x8007000E),
            NoInterface = unchecked((int)0x80004002),
            Fail = unchecked((int)0x80004005),
            ElementNotFound = unchecked((int)0x80070490),
            TypeElementNotFound = unchecked((int)0x8002802B),
            NoObject = unchecked((int)0x800401E5),
            /// <summary>
            /// This is the raw Win32 error code 1223, while Canceled is the same error in HRESULT
            /// form (0x4C7 equals 1223).
            /// </summary>
            Win32ErrorCanceled = 1223,
            Canceled = unchecked((int)0x800704C7),
            ResourceInUse = unchecked((int)0x800700AA),
            AccessDenied = unchecked((int)0x80030005),
        }

        internal enum PROCESS_DPI_AWARENESS
        {
            Process_DPI_Unaware = 0,
            Process_System_DPI_Aware = 1,
            Process_Per_Monitor_DPI_Aware = 2
        }

        /// <summary>
        /// If SHCore.dll or this export can't be found, the call throws instead of returning an
        /// HResult, so callers need a catch as well as a result check.
        /// </summary>
        [DllImport("SHCore.dll", SetLastError = true)]
        internal static extern HResult SetProcessDpiAwareness(PROCESS_DPI_AWARENESS awareness);
    }
}
