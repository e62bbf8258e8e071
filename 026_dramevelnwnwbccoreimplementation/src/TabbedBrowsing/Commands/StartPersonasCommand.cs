/*
 * Lets the status bar ask the SapGuiCanvas of the active window to open its Personas selector. The
 * constructor gets a window message ID by passing a fixed string to RegisterWindowMessage.
 * OnQueryEnabled enables the command only while it is active and the view model reports ACTIVE or
 * NOT_ACTIVE. OnExecute sends that message to the canvas main frame handle and waits for it to be
 * handled.
 */
using System;
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels;
using System.Windows;
using dramevel.nw.nwbc.core.implementation;
using dramevel.nw.nwbc.util.win32;
using dramevel.nw.nwbc.core.implementation.canvas.sapgui;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Commands
{
  public class StartPersonasCommand : CommandModel
  {
    private StatusBarViewModel _viewModel;
    private const String MSGSTR_PERSONAS_SELECTOR_BTN_LMOUSE_CLICK = "WM_SAP_PERSONAS_SELECTOR_BTN_LMOUSE_CLICK";
    /// <summary>
    /// Static, so every instance shares one ID; RegisterWindowMessage returns the same value for
    /// the same string within a session, so registering it again gives the same number.
    /// </summary>
    private static uint WM_MSGSTR_PERSONAS_SELECTOR_BTN_LMOUSE_CLICK;
    private static bool personasMsgRegistered = false;

    public StartPersonasCommand(StatusBarViewModel viewModel, string description) : base(description)
    {
      _viewModel = viewModel;
      if (!personasMsgRegistered)
      {
        WM_MSGSTR_PERSONAS_SELECTOR_BTN_LMOUSE_CLICK = Native.RegisterWindowMessage(MSGSTR_PERSONAS_SELECTOR_BTN_LMOUSE_CLICK);
      }
    }
    
    public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
    {
      // NOT_AVAILABLE, or any other state, disables the command; a null view model also disables
      // it.
      e.CanExecute = IsActive && _viewModel != null && (_viewModel.IsPersonasEnabled.Equals(nwbc.model.api.runtime.SapGuiScreenPersonasStates.ACTIVE)
          || _viewModel.IsPersonasEnabled.Equals(nwbc.model.api.runtime.SapGuiScreenPersonasStates.NOT_ACTIVE));
      e.Handled = true;
    }
    
    public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
    {      
      ui.windows.CanvasWindow currentWindow = ui.windows.CanvasWindow.ActiveWindow;
      // If the active canvas is not a SapGuiCanvas, the as-cast gives null and executing the
      // command does nothing.
      SapGuiCanvas sapGuiCanvas = currentWindow.CanvasContainer.Canvas as SapGuiCanvas;
      if (sapGuiCanvas != null)
      {
        Native.SendMessage(sapGuiCanvas.MainFrameHandle, WM_MSGSTR_PERSONAS_SELECTOR_BTN_LMOUSE_CLICK, IntPtr.Zero, IntPtr.Zero);
      }
    }
  }
}
