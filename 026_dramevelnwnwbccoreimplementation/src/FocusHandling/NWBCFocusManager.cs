using System.Windows;
using System.Windows.Documents;
using System.Windows.Input;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.FocusHandling
{
    /// <summary>
    /// Keyboard navigation groups of the shell window (F6 cycling order).
    /// </summary>
    public enum ItemsType
    {
        Menu = 1,
        SpeedBar = 2,
        TabsCanvasItem = 3
    }

    /// <summary>
    /// Focus handling of the shell: which side (WPF L-shape or a hosted control) holds the keyboard, the navigation group of
    /// elements, the position of the last focused element (handed to hosted GUI sessions) and the focus visual drawn on
    /// keyboard focus.
    /// </summary>
    public static class NWBCFocusManager
    {
        public static readonly DependencyProperty NavigationGroupProperty =
            DependencyProperty.RegisterAttached("NavigationGroup", typeof(int), typeof(NWBCFocusManager), new PropertyMetadata(0));

        private static FocusVisualAdorner _focusVisual;

        public static FocusHandlingMode CurrentFocusHandlingMode { get; private set; } = FocusHandlingMode.LShape;

        /// <summary>Set while a hosted control must not take the focus when tabbing into it.</summary>
        public static bool IgnoreTabInto { get; set; }

        /// <summary>Set when a shell window was activated; the next focus request in it restores its last focus.</summary>
        public static bool NewWindowActivated { get; set; }

        /// <summary>Screen rectangle of the element that got the focus last (Rect.Empty if unknown).</summary>
        public static Rect LastFocusedPosition { get; private set; } = Rect.Empty;

        public static RecentInputDevice MostRecentInputDevice
        {
            get
            {
                InputDevice device = InputManager.Current.MostRecentInputDevice;
                if (device is KeyboardDevice) return RecentInputDevice.Keyboard;
                if (device is MouseDevice) return RecentInputDevice.Mouse;
                if (device is StylusDevice) return RecentInputDevice.Stylus;
                return RecentInputDevice.None;
            }
        }

        public static int GetNavigationGroup(DependencyObject element)
        {
            return (int)element.GetValue(NavigationGroupProperty);
        }

        /// <summary>Marks the group and adds it to the F6 ring of its shell window (groups register when loaded).</summary>
        public static void AddNavigationGroup(FrameworkElement group, int groupNumber = (int)ItemsType.Menu)
        {
            group.SetValue(NavigationGroupProperty, groupNumber);
            (Window.GetWindow(group) as ui.windows.ShellWindow)?.GroupNavigation.AddNavigationGroup(group, groupNumber);
        }

        public static void AddNavigationGroup(FrameworkElement group, ItemsType type)
        {
            AddNavigationGroup(group, (int)type);
        }

        public static void ChangeFocushandlingMode(FocusHandlingMode mode, string reason, object source)
        {
            if (CurrentFocusHandlingMode != mode)
            {
                LogFocus("NWBC FocusManager: " + CurrentFocusHandlingMode + " -> " + mode + " (" + reason + ", " + source?.GetType().Name + ")");
                CurrentFocusHandlingMode = mode;
            }
        }

        public static bool Focus(IInputElement element)
        {
            if (element == null)
            {
                return false;
            }
            bool result = element.Focus();
            Remember(element);
            return result;
        }

        public static IInputElement KeyboardFocus(IInputElement element)
        {
            IInputElement result = Keyboard.Focus(element);
            Remember(element);
            return result;
        }

        public static void LogFocus(string message)
        {
            Log.Verbose(message);
        }

        /// <summary>Draws the focus visual again, so that it takes the resources of a new theme.</summary>
        public static void RefreshResources()
        {
            ShowFocusVisual(Keyboard.FocusedElement as FrameworkElement);
        }

        private static void Remember(IInputElement element)
        {
            UIElement uiElement = element as UIElement;
            if (uiElement != null && PresentationSource.FromVisual(uiElement) != null)
            {
                LastFocusedPosition = new Rect(uiElement.PointToScreen(new Point(0, 0)), uiElement.RenderSize);
            }
            ChangeFocushandlingMode(FocusHandlingMode.LShape, "Focus", element);
            if (MostRecentInputDevice == RecentInputDevice.Keyboard)
            {
                ShowFocusVisual(element as FrameworkElement);
            }
        }

        private static void ShowFocusVisual(FrameworkElement element)
        {
            if (_focusVisual != null)
            {
                AdornerLayer.GetAdornerLayer(_focusVisual.AdornedElement)?.Remove(_focusVisual);
                _focusVisual = null;
            }
            if (element == null || element.FocusVisualStyle == null)
            {
                return;
            }
            AdornerLayer layer = AdornerLayer.GetAdornerLayer(element);
            if (layer != null)
            {
                _focusVisual = new FocusVisualAdorner(element, element.FocusVisualStyle);
                layer.Add(_focusVisual);
            }
        }
    }
}
