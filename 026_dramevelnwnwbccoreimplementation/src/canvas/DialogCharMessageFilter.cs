/*
 * Watches Windows Forms messages before they are dispatched, for the host passed in. When a
 * message's root owner is a CanvasWindow with a container, the codes flagged keyDown and
 * leftButtonDown report user interaction to its canvas. A WM_SYSCHAR (262) message for a window
 * with no managed control goes to the host's adapter control for preprocessing. The host is held
 * only weakly, so the filter does not keep it alive.
 */
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.win32;
using System;

namespace dramevel.nw.nwbc.core.implementation.canvas
{
	public class DialogCharMessageFilter : System.Windows.Forms.IMessageFilter
	{
		private WeakReference hostWeakRef;

		public DialogCharMessageFilter(WindowsFormsHostExtended host)
		{
			hostWeakRef = new WeakReference(host);
		}

		public bool PreFilterMessage(ref System.Windows.Forms.Message m)
		{
			System.Windows.Forms.Control control = System.Windows.Forms.Control.FromHandle(m.HWnd);
			IntPtr parentHandle = Native.GetRootowner(m.HWnd);
			CanvasWindow canvasWindow = CanvasWindow.Find(parentHandle);
			if (canvasWindow != null && canvasWindow.CanvasContainer != null)
			{
				bool keyDown = m.Msg == 256;
				bool leftButtonDown = m.Msg == 513;
				// Interaction is reported only while the host is alive. A failure in the canvas is
				// logged and swallowed, so one faulty canvas cannot stop message processing.
				if ((keyDown || leftButtonDown) && hostWeakRef.IsAlive)
				{
					try
					{
						canvasWindow.CanvasContainer.Canvas.UserInteraction();
					}
					catch (Exception)
					{
						Log.Error("Failed to detect user interaction");
					}
				}
			}
			if (control == null && m.Msg == 262 && hostWeakRef.IsAlive)
			{
				WindowsFormsHostExtended windowsFormsHostExtended = hostWeakRef.Target as WindowsFormsHostExtended;
				if (windowsFormsHostExtended != null && windowsFormsHostExtended.windowsFormsAdapter != null)
				{
					bool handled = windowsFormsHostExtended.windowsFormsAdapter.PreProcessMessage(ref m);
					if (handled)
					{
						using (new Footprint("DialogCharMessageFilter.PreFilterMessage WM_SYSCHAR"))
						{
							windowsFormsHostExtended.NotifyFocusWithinHost();
						}
					}
					// Returning the adapter's result drops a handled message before dispatch;
					// false lets it continue.
					return handled;
				}
			}
			return false;
		}
	}
}
