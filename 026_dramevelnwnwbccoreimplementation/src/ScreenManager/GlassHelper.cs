using System;
using System.Drawing;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.win32;
using Color = System.Windows.Media.Color;
using Brushes = System.Windows.Media.Brushes;

namespace dramevel.nw.nwbc.core.implementation.ScreenManager
{
  /// <summary>
  /// Class which contains functions for extending the window frame, glass and blurness.
  /// The class is a static class which provides public methods to extend the Window glass, frame or blurness
  /// </summary>
  static class GlassHelper
  {
    /// <summary>
    /// True, if AreoGlass is enabled or AreoGlass composition is feasible.
    /// </summary>
    private static bool _isAeroOn = true;
    /// <summary>
    /// True, if the application runs on an OS with DWM.
    /// </summary>
    private static bool _hasDwm = true;

    /// <summary>
    /// True, if AreoGlass is enabled or feasible.
    /// </summary>
    public static bool IsAeroOn
    {
      get { return _isAeroOn; }
    }

    /// <summary>
    /// True, if the application is running on an OS with DWM.
    /// </summary>
    public static bool HasDwm
    {
      get { return _hasDwm; }
    }

    /// <summary>
    /// Static constructor to set _hasDwm to true, if running on an OS that support DWM.
    /// </summary>
    static GlassHelper()
    {
      // Without DWM, every public method returns false before it makes any DWM call.
      _hasDwm = UiUtil.IsOSVistaOrNewer;
    }

    /// <summary>
    /// This function extends the GlassFrame into given window. This extends the glass only on the borders of the 
    /// window.
    /// </summary>
    /// <param name="window">The window to extend the glass into.</param>
    /// <param name="margin">Integer which says how big extended parts of the glass should be</param>
    /// <returns>True, if the DWM API could be called.</returns>
    internal static bool SetBlurMargins(Window window, Thickness margin)
    {
      if (!_hasDwm)
      {
        return false;
      }
      if (!DWM.DwmIsCompositionEnabled())
      {
        return false;
      }

      try
      {
        //-(BEGIN)----------- compute DWM margins  ---------------
        IntPtr hWnd = new WindowInteropHelper(window).Handle;

        HwndSource src = HwndSource.FromHwnd(hWnd);
        // A fully transparent composition background is needed so that the extended glass shows
        // through.
        src.CompositionTarget.BackgroundColor = Color.FromArgb(0, 0, 0, 0);

        Graphics graphics = Graphics.FromHwnd(hWnd);
        float dpiX = graphics.DpiX;
        float dpiY = graphics.DpiY;

        DWM.MARGINS marg = new DWM.MARGINS();
        // WPF margins are in 96-DPI units while DWM expects device pixels. For example, 10 at 144
        // DPI becomes 15.
        marg.cxLeftWidth = Convert.ToInt32(margin.Left * (dpiX / 96));
        marg.cxRightWidth = Convert.ToInt32(margin.Right * (dpiX / 96));
        marg.cyTopHeight = Convert.ToInt32(margin.Top * (dpiY / 96));
        marg.cyBottomHeight = Convert.ToInt32(margin.Bottom * (dpiY / 96));

        int i32HResult = DWM.DwmExtendFrameIntoClientArea(src.Handle, ref marg);
        // A failed HRESULT clears IsAeroOn, but the method still returns true because the API was
        // reached.
        if (i32HResult < 0)
        {
          // IsAeroOn is never set back to true once it has been cleared.
          _isAeroOn = false;
        }
        return true;
      }
      catch (DllNotFoundException e)
      {
        //this is not thrown on create rather on accessing special functions
        _hasDwm = false;
        Log.LogException(e, "GlassHelper.SetBlurMargins. DWM API not found!");
        return false;
      }
    }

    /// <summary>
    /// This function enables the blur behind the whole given window.
    /// </summary>
    /// <param name="window">Borderless window to set on</param>
    /// <param name="margin">Margin of the whole window border</param>
    /// <returns>True, if the blur behind the window was enabled.</returns>
    internal static bool SetBlurBehind(Window window, Thickness margin)
    {
      if (!_hasDwm)
      {
        return false;
      }

      if (!DWM.DwmIsCompositionEnabled())
      {
        return false;
      }

      try
      {
        WindowInteropHelper helper = new WindowInteropHelper(window);
        IntPtr hWnd = helper.Handle;

        HwndSource src = HwndSource.FromHwnd(hWnd);
        src.CompositionTarget.BackgroundColor = Colors.Transparent;

        Graphics graphics = Graphics.FromHwnd(hWnd);
        float ScaleDpiX = (graphics.DpiX) / 96;
        float ScaleDpiY = (graphics.DpiY) / 96;

        DWM.DWM_BLURBEHIND BlurInfo = new DWM.DWM_BLURBEHIND();
        // A zero region handle together with the region flag applies the blur to the whole client
        // area; the margin parameter is not used.
        BlurInfo.dwFlags = DWM.DWM_BB_ENABLE | DWM.DWM_BB_BLURREGION;
        BlurInfo.fEnable = Convert.ToInt32(true);
        BlurInfo.hRgnBlur = IntPtr.Zero;

        int i32HResult = DWM.DwmEnableBlurBehindWindow(src.Handle, ref BlurInfo);
        if (i32HResult < 0)
        {
          _isAeroOn = false;
          // Unlike SetBlurMargins, a failed HRESULT here also makes the method return false.
          return false;
        }
        return true;
      }
      catch (DllNotFoundException e)
      {
        //this is not thrown on create rather on accessing special functions
        _hasDwm = false;
        Log.LogException(e, "GlassHelper.SetBlurBehind. DWM API not found!");
        return false;
      }
    }

    /// <summary>
    /// Extends the glass frame of a window. The color is used as background of the window's composition target.
    /// </summary>
    /// <param name="window">The window with invisible top border (e.g. WindowStyle="None")</param>
    /// <param name="margin">Distances that define the size of the glass frame.</param>
    /// <param name="color">The background color of the window's composition target.</param>
    /// <returns>True, if the glass frame was activated.</returns>
    /// <exception cref="InvalidOperationException">If thrown, the Window is not visible jet; only visible windows can extend the glass.</exception>
    internal static bool ExtendGlassFrame(Window window, Thickness margin, Color color)
    {
      if (!_hasDwm)
      {
        return false;
      }
      if (!DWM.DwmIsCompositionEnabled())
      {
        return false;
      }

      IntPtr hwnd = new WindowInteropHelper(window).Handle;
      // The handle is zero until the window has been shown.
      if (hwnd == IntPtr.Zero)
      {
        throw new InvalidOperationException("The Window must be shown before extending glass.");
      }

      // Set the background to transparent to catch mouse events.
      window.Background = Brushes.Transparent;
      // The color is applied before the frame is extended, so the composition background is
      // changed even when the DWM call fails afterwards.
      HwndSource.FromHwnd(hwnd).CompositionTarget.BackgroundColor = color; 

      // Extend the frame across the whole window.
      DWM.MARGINS margins = new DWM.MARGINS((int)margin.Left, (int)margin.Right, (int)margin.Top, (int)margin.Bottom);
      try
      {
          // The HRESULT is ignored here, so the method returns true even if the API reports a
          // failure.
          DWM.DwmExtendFrameIntoClientArea(hwnd, ref margins);
          return true;
      }
      catch (Exception e)
      {
          Log.LogException(e, "GlassHelper.ExtendGlassFrame");
      }
      return false;
    }
  }
}
