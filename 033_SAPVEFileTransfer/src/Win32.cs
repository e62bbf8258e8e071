/*
 * Declares the ole32, kernel32 and user32 entry points of the local server, together with the flag
 * enums and the MSG layout they take. These calls register and revoke class objects and run a
 * thread message loop.
 */
using System;
using System.Runtime.InteropServices;

namespace SAP.VE.FileTransfer
{
  [Flags]
  internal enum CLSCTX : uint
  {
    INPROC_SERVER = 0x1,
    LOCAL_SERVER = 0x4
  }

  [Flags]
  internal enum REGCLS : uint
  {
    SINGLEUSE = 0,
    MULTIPLEUSE = 1,
    MULTI_SEPARATE = 2,
    /// <summary>
    /// SUSPENDED is combined with other flags so that registered class objects stay inactive until
    /// CoResumeClassObjects is called.
    /// </summary>
    SUSPENDED = 4,
    SURROGATE = 8
  }

  /// <summary>
  /// The field order matches the native MSG, with its POINT member flattened into ptX and ptY.
  /// </summary>
  [StructLayout(LayoutKind.Sequential)]
  internal struct MSG
  {
    public IntPtr hwnd;
    public uint message;
    public UIntPtr wParam;
    public IntPtr lParam;
    public uint time;
    public int ptX;
    public int ptY;
  }

  /// <summary>
  /// The Windows calls of the local server: class object registration and the message loop.
  /// </summary>
  internal static class Win32
  {
    /// <summary>
    /// Posting WM_QUIT to the loop's thread makes GetMessage return false, which ends the loop.
    /// </summary>
    public const uint WM_QUIT = 0x0012;

    [DllImport("ole32.dll")]
    public static extern int CoRegisterClassObject(ref Guid rclsid, [MarshalAs(UnmanagedType.IUnknown)] object pUnk, CLSCTX dwClsContext, REGCLS flags, out uint lpdwRegister);

    [DllImport("ole32.dll")]
    public static extern int CoResumeClassObjects();

    [DllImport("ole32.dll")]
    public static extern int CoRevokeClassObject(uint dwRegister);

    /// <summary>
    /// PostThreadMessage needs this id to reach the thread that runs GetMessage.
    /// </summary>
    [DllImport("kernel32.dll")]
    public static extern uint GetCurrentThreadId();

    [DllImport("user32.dll")]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool PostThreadMessage(uint idThread, uint msg, UIntPtr wParam, IntPtr lParam);

    [DllImport("user32.dll")]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool GetMessage(out MSG lpMsg, IntPtr hWnd, uint wMsgFilterMin, uint wMsgFilterMax);

    [DllImport("user32.dll")]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool TranslateMessage(ref MSG lpMsg);

    [DllImport("user32.dll")]
    public static extern IntPtr DispatchMessage(ref MSG lpMsg);
  }
}
