/*
 * Produces screenshots of shell windows by merging a WPF render of the window with native
 * snapshots of its canvas and, when collapsed, its side panel canvas, and encodes native window
 * snapshots as Base64 images for a service. It also holds small UI helpers: thread assertions that
 * throw NwbcException, window lookup and description, shell file icons, default tab icon names and
 * the current language code. WaitingCursor, in the same namespace, sets the AppStarting cursor on
 * a window for the span of a using block. A static lock can hold that cursor past Dispose until
 * LockReleaseCursor(false) raises FreeLock.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;
using dramevel.nw.nwbc.core.implementation.ScreenManager;
using dramevel.nw.nwbc.core.implementation.Sidepanel;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.core.implementation.runtime;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.win32;
using dramevel.nw.nwbc.util.info;
using dramevel.nw.nwbc.core.implementation;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.core.implementation.util {
  public class CoreUiUtil {

    // no instance members
    private CoreUiUtil() {
    }

    /// <summary>
    /// A null window gives null. Windows are routed to the merging FrameworkElement overload; any
    /// other IScreenshotWindow is captured natively from its HWND.
    /// </summary>
    public static BitmapSource GetScreenshot(IScreenshotWindow window) {
      if (window == null) {
        return null;
      }
      if (window is Window) {
        return GetScreenshot(window as FrameworkElement);
      }
      return UiUtil.CanvasSnapshot(window.GetHWND());
    }

    public static BitmapSource GetScreenshot(FrameworkElement target) {
      // The Footprint scope is disposed on every exit, including the early null returns inside the
      // try.
      using (new Footprint<Ambits.UiUtil>()) {
        try {
          // Canvas
          IntPtr canvasHWND = IntPtr.Zero;
          Vector canvasContainerOffset = new Vector();
          Int32Rect canvasContainerSnapshotArea = new Int32Rect();
          Geometry canvasWindowRegionsGeometry = null;
          Point cwPoint = new Point();
          // The architecture decides the capture strategy below. On x64 the canvas's own handle is
          // snapshotted whole; otherwise the window HWND is snapshotted and cropped to the
          // container area.
          bool isx64 = WindowsVersion.INSTANCE.OsArchitecture == OsArchitecture.X_64;

          if (target is CanvasWindow) {
            CanvasWindow canvasWindow = target as CanvasWindow;
            // A CanvasWindow without a native handle yields no screenshot at all.
            if (canvasWindow.HWND == IntPtr.Zero) {
              // No screenshot for MSB window.
              return null;
            }
            if (canvasWindow.CanvasContainer != null) {
              if (isx64 && (canvasWindow.CanvasContainer.Canvas == null)) {
                // This means there is a redraw issue with the renderer, if render is "CanvasRenderer".
                return null;
              }
              if (canvasWindow.CanvasContainer != null) {
                canvasHWND = isx64 ? canvasWindow.CanvasContainer.Canvas.GetCanvasHandle() : canvasWindow.HWND;
              }
            }

            // Canvas container point
            Point ccPoint = new Point();
            try {
              // This is the screen position of the window's top-left corner, the reference for
              // every offset below; if the conversion throws, the origin is used and the exception
              // is only logged.
              cwPoint = canvasWindow.PointToScreen(new Point(0, 0));
            } catch (Exception ex) {
              DebugUtil.IgnoreException(ex, "Conversion failed: " + canvasWindow);
              cwPoint = new Point();
            }
            if (canvasWindow.CanvasContainer != null) {
              try {
                ccPoint = canvasWindow.CanvasContainer.FrameworkElement.PointToScreen(new Point(0, 0));
                // in RTL mode, PointToScreen() does not take the FlowDirection into account, so for RTL we need to calculate the X ourselves
                if (canvasWindow.CanvasContainer.FrameworkElement.FlowDirection == FlowDirection.RightToLeft) {
                  // Worked example: ActualPixelWidth 1000, cwPoint.X 200 and a reported ccPoint.X
                  // of 350 give 1000 - 150 = 850; Math.Max keeps the result from dropping below 0.
                  ccPoint.X = Math.Max(canvasWindow.ActualPixelWidth - (ccPoint.X - cwPoint.X), 0);
                }
              } catch (Exception ex) {
                DebugUtil.IgnoreException(ex, "Conversion failed: " + canvasWindow);
                ccPoint = new Point();
              }
              // The container's offset inside the window; for example, a window at (100,50) and a
              // container at (110,90) give (10,40), which places the canvas image in the
              // composition.
              canvasContainerOffset = ccPoint - cwPoint;
            }

            // The casts truncate, so an offset of 10.7 becomes 10. Width and height stay 0 when
            // there is no container.
            canvasContainerSnapshotArea.X = (int)canvasContainerOffset.X;
            canvasContainerSnapshotArea.Y = (int)canvasContainerOffset.Y;
            if (canvasWindow.CanvasContainer != null) {
              canvasContainerSnapshotArea.Width = (int)canvasWindow.CanvasContainer.ActualWidthWnd;
              canvasContainerSnapshotArea.Height = (int)canvasWindow.CanvasContainer.ActualHeightWnd;
            }
            // Kept for use as a clip on the merged image, so only the window's regions show.
            canvasWindowRegionsGeometry = canvasWindow.GetWindowRegionsGeometry();
          }

          // SidePanel
          Int32Rect sidepanelCanvasSnapshotArea = new Int32Rect();
          Vector sidepanelCanvasOffset = new Vector();
          IntPtr sidepanelCanvasHWND = IntPtr.Zero;
          // The side panel canvas is captured only when its state is Collapsed. In any other state
          // only the main canvas is merged.
          if (target is IContainSidePanel && (target as IContainSidePanel).SidePanelState == SidePanelVisualState.Collapsed) {
            CanvasWindow canvasWindow = target as CanvasWindow;
            if (canvasWindow != null) {
              IContainSidePanel thisSP = target as IContainSidePanel;
              SidepanelContainer spc = thisSP.GetSidePanelContainer();
              if (spc != null) {
                PanelCanvasContainer sidepanelCC = spc.GetCanvasContainer();
                // Same architecture choice as for the main canvas: the side panel canvas handle on
                // x64, otherwise the window HWND cropped to the side panel area.
                sidepanelCanvasHWND = isx64 ? sidepanelCC.Canvas.GetCanvasHandle() : canvasWindow.HWND;
                Point sidepanelPoint;
                try {
                  sidepanelPoint = sidepanelCC.PointToScreen(new Point(0, 0));
                  // in RTL mode, PointToScreen() does not take the FlowDirection into account, so for RTL we need to calculate the X ourselves
                  if (canvasWindow.CanvasContainer.FrameworkElement.FlowDirection == FlowDirection.RightToLeft) {
                    sidepanelPoint.X = Math.Max(sidepanelCC.ActualWidth - (sidepanelPoint.X - cwPoint.X), 0);
                  }
                } catch (Exception ex) {
                  DebugUtil.IgnoreException(ex, "Conversion failed: " + sidepanelCC);
                  sidepanelPoint = new Point();
                }
                // Like the canvas offset, this is measured from the window's top-left corner,
                // cwPoint, so both images share one coordinate space in the composition.
                sidepanelCanvasOffset = sidepanelPoint - cwPoint;
                sidepanelCanvasSnapshotArea.X = (int)sidepanelCanvasOffset.X;
                sidepanelCanvasSnapshotArea.Y = (int)sidepanelCanvasOffset.Y;
                if (sidepanelCC != null) {
                  sidepanelCanvasSnapshotArea.Width = (int)sidepanelCC.ActualWidthWnd;
                  sidepanelCanvasSnapshotArea.Height = (int)sidepanelCC.ActualHeightWnd;
                }
              }
            }
          }

          // These stay null when no matching handle was found, and the drawing below skips them.
          BitmapSource canvasWindowSnapshot = null;
          BitmapSource sidepanelSnapshot = null;

          // Retrieve the canvases image

          if (canvasHWND != IntPtr.Zero) {
            canvasWindowSnapshot = isx64 ? UiUtil.CanvasSnapshot(canvasHWND) : UiUtil.CanvasSnapshot(canvasHWND, canvasContainerSnapshotArea);
          }

          if ((target is IContainSidePanel && sidepanelCanvasHWND != IntPtr.Zero)) {
            sidepanelSnapshot = isx64 ? UiUtil.CanvasSnapshot(sidepanelCanvasHWND) : UiUtil.CanvasSnapshot(sidepanelCanvasHWND, sidepanelCanvasSnapshotArea);
          }

          // Framework part (!MSB window)
          RenderTargetBitmap fxImage = new RenderTargetBitmap((int)Math.Ceiling(target.ActualWidth), (int)Math.Ceiling(target.ActualHeight), 96d, 96d, PixelFormats.Pbgra32);
          fxImage.Render(target);

          // Without a canvas handle, which covers every target that is not a CanvasWindow, the
          // plain WPF render is returned. Unlike the merged result, it is not frozen.
          if (canvasHWND == IntPtr.Zero) {
            fxImage.Render(target);
            return fxImage;
          }

          // MSB window
          RenderTargetBitmap canvasImage = new RenderTargetBitmap((int)Math.Ceiling(target.ActualWidth), (int)Math.Ceiling(target.ActualHeight), 96d, 96d, PixelFormats.Pbgra32);
          // Images are drawn in order: WPF background, then canvas, then side panel. Each later
          // one covers the earlier ones where they overlap.
          DrawingVisual composition = new DrawingVisual();
          using (DrawingContext context = composition.RenderOpen()) {
            if (canvasWindowRegionsGeometry != null) {
              // Windows regions methods like EnableWindowRgn(...) etc. does not function well with WPF, so
              // we restore those regions on the top of image
              context.PushClip(canvasWindowRegionsGeometry);
            }
            // BG Image
            context.DrawImage(fxImage, new Rect(new Point(0, 0), new Size(fxImage.Width, fxImage.Height)));
            // Canvas Image
            if (canvasWindowSnapshot != null) {
              // The canvas snapshot is drawn at the container offset in its own pixel size, not
              // scaled to the container area.
              context.DrawImage(canvasWindowSnapshot, new Rect(new Point(canvasContainerOffset.X, canvasContainerOffset.Y), new Size(canvasWindowSnapshot.Width, canvasWindowSnapshot.Height)));
            }
            // SidePanel Image (part of parent canvas image)
            if (sidepanelSnapshot != null) {
              context.DrawImage(sidepanelSnapshot, new Rect(new Point(sidepanelCanvasOffset.X, sidepanelCanvasOffset.Y), new Size(sidepanelSnapshot.Width, sidepanelSnapshot.Height)));
            }
            if (canvasWindowRegionsGeometry != null) {
              // Pops the clip pushed above; push and pop use the same null condition, so they
              // always pair.
              context.Pop();
            }
          }

          // Merge both images
          canvasImage.Render(composition);
          canvasImage.Freeze(); // Make thread-safe
          return canvasImage;
        } catch (Exception ex) {
          // Any failure while measuring, capturing or composing is logged, and the caller gets
          // null instead of an exception.
          Log.LogException(ex, "Try capture screenshot from FrameworkElement");
          // Do nothing and just return null.
          return null;
        }
      }
    }

    #region wpf screenshot

    /// <summary>
    /// Renders only the WPF visual tree of the target, rounded up to whole pixels at 96 dpi.
    /// Content in native child windows is not included; GetScreenshot merges that in. Errors are
    /// logged and give null.
    /// </summary>
    public static BitmapSource GetWpfScreenshot(FrameworkElement target) {
      using (new Footprint<Ambits.UiUtil>()) {
        try {
          RenderTargetBitmap bitmap = new RenderTargetBitmap((int)Math.Ceiling(target.ActualWidth), (int)Math.Ceiling(target.ActualHeight), 96d, 96d, PixelFormats.Pbgra32);
          bitmap.Render(target);
          return bitmap;
        } catch (Exception ex) {
          Log.LogException(ex, "Try capture screenshot from FrameworkElement");
          // Do nothing and just return null.
          return null;
        }
      }
    }

    #endregion

    /// <summary>
    /// Describes the native window. If its root owner belongs to an open CanvasWindow, the
    /// CanvasWindow's type name and stored title are appended.
    /// </summary>
    internal static string DescribeWindow(HwndSource hwndSource) {
      if (hwndSource == null) {
        return "<hwndSource is null>";
      }
      IntPtr rootWindow = Native.GetRootowner(hwndSource.Handle);
      CanvasWindow win = CanvasWindow.TryGetOpenCanvasWindow(rootWindow);
      if (win != null) {
        return string.Format("{0} ({1}: {2})", Native.DescribeWindow(hwndSource.Handle), win.GetType().Name, win._titleCopy);
      } else {
        return Native.DescribeWindow(hwndSource.Handle);
      }
    }

    /// <summary>
    /// Matches on RestoreBounds, the normal position of the window even while it is maximized or
    /// minimized. The first open shell window whose left and top both match is returned, otherwise
    /// null.
    /// </summary>
    public static CanvasWindow FindCanvasWindowAt(double left, double top) {
      foreach (ShellWindow window in ShellWindow.__openShellWindows) {
        Rect restoreBounds = window.RestoreBounds;
        if (UiUtil.IsSameCoordinate(restoreBounds.Left, left) && UiUtil.IsSameCoordinate(restoreBounds.Top, top)) {
          return window;
        }
      }
      return null;
    }

    /// <summary>
    /// NoInlining keeps this method a separate stack frame, so the frame depth passed to
    /// Scope.Current stays the same for every caller.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void AssureUiThread() {
      // Compares against the thread recorded as App.MainThread; calls from any other thread throw,
      // naming the calling method and the current thread.
      if (Thread.CurrentThread != App.MainThread) {
        string current = Scope.Current(1);
        throw new NwbcException("The current method " + current + " needs to be run in UI thread, not in: " + LogInfrastructure.GetThreadName());
      }
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void AssureRuntimeThread() {
      // The runtime-thread check works like AssureUiThread, but asks RuntimeUi.Thread whether the
      // caller is on its thread.
      if (!RuntimeUi.Thread.IsSameThread()) {
        string current = Scope.Current(1);
        throw new NwbcException("The current method " + current + " needs to be run in Runtime thread, not in: " + LogInfrastructure.GetThreadName());
      }
    }

    /// <summary>The small icon the shell shows for files of that name (by its extension; the file need not exist).</summary>
    public static System.Drawing.Icon GetFileIcon(string fileName) {
      var info = new SHFILEINFO();
      // A null name is passed as an empty string. The icon is looked up by name and attributes
      // only, so the file need not exist.
      IntPtr result = SHGetFileInfo(fileName ?? "", 0x80 /* FILE_ATTRIBUTE_NORMAL */, ref info, (uint)System.Runtime.InteropServices.Marshal.SizeOf(info),
        0x100 | 0x1 | 0x10 /* SHGFI_ICON | SHGFI_SMALLICON | SHGFI_USEFILEATTRIBUTES */);
      if (result == IntPtr.Zero || info.hIcon == IntPtr.Zero) {
        // If the shell call fails or returns no icon, the generic application icon is returned.
        return System.Drawing.SystemIcons.Application;
      }
      // Icon.FromHandle does not take ownership of the handle, so a clone is kept and the shell's
      // handle is destroyed right after.
      var icon = (System.Drawing.Icon)System.Drawing.Icon.FromHandle(info.hIcon).Clone();
      Native.DestroyIcon(info.hIcon);
      return icon;
    }

    /// <summary>
    /// The layout has to match the native shell structure: fixed 260- and 80-character Unicode
    /// buffers, so that Marshal.SizeOf reports the byte size the shell expects.
    /// </summary>
    [System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, CharSet = System.Runtime.InteropServices.CharSet.Unicode)]
    private struct SHFILEINFO {
      public IntPtr hIcon;
      public int iIcon;
      public uint dwAttributes;
      [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst = 260)] public string szDisplayName;
      [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst = 80)] public string szTypeName;
    }

    [System.Runtime.InteropServices.DllImport("shell32.dll", CharSet = System.Runtime.InteropServices.CharSet.Unicode)]
    private static extern IntPtr SHGetFileInfo(string pszPath, uint dwFileAttributes, ref SHFILEINFO psfi, uint cbFileInfo, uint uFlags);

    /// <summary>
    /// Walks up the logical Parent chain to the first Window. If that window is not a CanvasWindow
    /// the result is null; the walk does not go on past it.
    /// </summary>
    public static CanvasWindow GetParentWindow(FrameworkElement element) {
      FrameworkElement current = element;
      while (current != null) {
        var window = current as Window;
        if (window != null) {
          return window as CanvasWindow;
        }
        current = current.Parent as FrameworkElement;
      }
      return null;
    }

    /// <summary>
    /// A zero handle gives an empty string. The window is first made completely visible, then the
    /// call waits on a 500 ms no-op run on the UI thread so that painting can finish before the
    /// capture.
    /// </summary>
    public static string GetServiceScreenshotAsBase64(IntPtr hwnd, string imageformat, string pixelformat) {
      if (hwnd == IntPtr.Zero) {
        return "";
      }

      hwnd.EnsureCompletelyVisible();

      //We are getting an empty screenshot (no error) in case the browser
      //has not yet been fully initialized and/or painted
      //We will fix this and take a screenshot only once everythings been painted
      UI.Thread.BeginRun(delegate {
        // dummy method for allow to wait for painting
      }, 500, "dummy wait for repaint").WaitUntilFinished();

      BitmapSource bitmap = UiUtil.CanvasSnapshot(hwnd);
      if (bitmap == null) {
        Log.Error("Create service screenshot returned <null> for: " + hwnd.ToString());
        return "";
      }

      // Known bit depths are "8", "16", "24" and "32"; any other value, including null, falls to
      // Rgb24. The Gray8 initial value is always overwritten by the switch.
      PixelFormat bitmapPixelFormat = PixelFormats.Gray8;
      switch (pixelformat) {
        case "8":
          bitmapPixelFormat = PixelFormats.Gray8;
          break;
        case "16":
          bitmapPixelFormat = PixelFormats.Gray16;
          break;
        case "24":
          bitmapPixelFormat = PixelFormats.Rgb24;
          break;
        case "32":
          bitmapPixelFormat = PixelFormats.Pbgra32;
          break;
        default:
          bitmapPixelFormat = PixelFormats.Rgb24;
          break;
      }

      // Conversion uses the transparent web palette with an alpha threshold of 100, which only
      // matters for palette-based formats.
      FormatConvertedBitmap convertedBitmap = new FormatConvertedBitmap(bitmap, bitmapPixelFormat, System.Windows.Media.Imaging.BitmapPalettes.WebPaletteTransparent, 100.0d);
      bitmap = convertedBitmap;

      BitmapEncoder encoder;

      //take image bytes
      if (imageformat.ToUpper() == "JPG") {
        encoder = new JpegBitmapEncoder();
      } else if (imageformat.ToUpper() == "GIF") {
        encoder = new GifBitmapEncoder();
      } else {
        encoder = new PngBitmapEncoder();
      }

      String base64Img = "";
      BitmapFrame bitmapFrame = BitmapFrame.Create(bitmap);
      encoder.Frames.Add(bitmapFrame);

      // The encoded bytes are built in memory and returned as Base64 text with no data-URI prefix.
      using (MemoryStream ms = new MemoryStream()) {
        encoder.Save(ms);
        base64Img = Convert.ToBase64String(ms.ToArray());
      }

      return base64Img;
    }

    /// <summary>
    /// Index and home tabs get their fixed icons first. The work center check runs before the file
    /// check, so a work center tab of type FILE gets the work center icon.
    /// </summary>
    public static String GetDefaultIconName(TabModel tabModel) {
      switch (tabModel.TabType) {
        case TabType.INDEX:
          return "index16x16";
        case TabType.HOME:
          return "newtab16x16";
        default:
          if (tabModel.IsWorkcenterTab) {
            return "workcenter16x16";
          }
          else if (tabModel.TabType == TabType.FILE) {
            return "folderfile16x16";
          }
          return "application16x16";
      }
    }

    /// <summary>The default icon of a tab type (without a tab, so no work center icon).</summary>
    public static String GetDefaultIconName(TabType type) {
      switch (type) {
        case TabType.INDEX:
          return "index16x16";
        case TabType.HOME:
          return "newtab16x16";
        case TabType.FILE:
          return "folderfile16x16";
        default:
          // Every other type shares the application icon name through the parameterless overload.
          return GetDefaultIconName();
      }
    }

    public static String GetDefaultIconName() {
      return "application16x16";
    }

    /// <summary>
    /// An empty or missing login language falls back to "en". The result is always upper-cased, so
    /// "de" gives "DE" and a missing value gives "EN".
    /// </summary>
    public static string CurrentLanguage {
      get {
        string language = FederatedRuntime.LoginLanguageForTranslationRefill;
        if (language == null || language.Length == 0) {
          language = "en";
        }
        return language.ToUpperInvariant();
      }
    }
  }

  /// <summary>
  /// Shows the AppStarting cursor on a window while an instance is alive and restores the cursor it
  /// found when disposed. A null window makes construction and disposal do nothing.
  /// </summary>
  internal class WaitingCursor : IDisposable {
    readonly Cursor _previousCursor;
    readonly Window _window;
    readonly string _context;

    /// <summary>
    /// Shared by all instances. While it is set, new instances leave the cursor alone and disposals
    /// are put off until the lock is released.
    /// </summary>
    static bool _locked;
    bool _disposed;

    static event FreeLockHandler FreeLock;

    /// <summary>
    /// Releasing the lock (false) raises FreeLock, so every disposal put off while the lock was
    /// held now completes. Setting the lock raises nothing.
    /// </summary>
    internal static void LockReleaseCursor(bool isLocked) {
      _locked = isLocked;
      if (FreeLock != null && !isLocked) { 
        FreeLock();
      }
    }

    //-------------------------------------------------------

    internal WaitingCursor(Window w, string context) {
      if (w != null) {
        Log.Debug("Showing Wait cursor (" + context + ") {");
        Log.IncrementIndent();
        _window = w;
        _context = context;
        // The previous cursor is recorded even while locked, so a disposal put off until later can
        // still restore it.
        _previousCursor = w.Cursor;
        if (!_locked) {
          w.Cursor = Cursors.AppStarting;
        }
      }
    }

    public void Dispose() {
      if (_window != null) { 
        // Only when not locked are the log indent and the cursor restored. A locked disposal marks
        // itself and subscribes to FreeLock, so the indent and cursor are restored later, when the
        // lock is released.
        if (!_locked) {
          Log.DecrementIndent();
          Log.Debug("} // Hiding Wait cursor (" + _context + ")");
          _window.Cursor = _previousCursor;
        } else {
          _disposed = true;
          FreeLock += OnWaitingCursorFreeLock;
        }
      }
    }

    private void OnWaitingCursorFreeLock() {
      // Unsubscribes first, so that the Dispose call below, now running with the lock released,
      // restores the cursor once and does not subscribe again.
      FreeLock -= OnWaitingCursorFreeLock;
      if (_disposed) {
        Dispose();
      } else {
        _window.Cursor = Cursors.AppStarting;
      }
    }
  }
}
