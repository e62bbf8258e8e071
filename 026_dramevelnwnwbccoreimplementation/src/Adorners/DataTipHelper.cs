/*
 * Shows validation and information messages for WPF controls in popups placed below or above the
 * control, driven by attached properties. A change to ShowDataTip, ErrorMessages or ShowInfo picks
 * a message list and hands it to ShowDataTipPopUp, or calls RemoveDataTipPopUp when nothing is
 * left to show. The list comes from a packed {{TYPE;text}} string, a ValidationInfo, or the
 * InfoMessages list. Three static maps, shared by every element, tie each control to its single
 * Popup and each Popup to its Window. Keyboard focus, mouse hover and window moves use them to
 * open, close or reposition the right popups. The message text is also added to the control's
 * automation name through its labelling Label, and three value converters turn the tip's placement
 * and icon into visibility and alignment.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Media;
using dramevel.nw.nwbc.core.implementation.DataStructures;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.implementation;
using Label = System.Windows.Controls.Label;

namespace dramevel.nw.nwbc.core.implementation.Adorners
{
    /// <summary>
    /// All state is static, so every element in the process shares the same popup registry, and an
    /// element has at most one popup at a time.
    /// </summary>
    internal class DataTipHelper
    {
        // Error type e.g. Error
        static string ErrorType = Translation.Get(NwbcTextID.SH_MESSAGE_TYPE_ERROR);

        // Warning type e.g. Warning
        static string WarningType = Translation.Get(NwbcTextID.SH_MESSAGE_TYPE_WARNING);

        // Information type e.g. Information
        static string InfoType = Translation.Get(NwbcTextID.SH_MESSAGE_TYPE_INFO);

        #region ShowDataTip

        /// <summary>
        /// Setting this to true shows the element's current validation error. Setting it to false
        /// switches the tip to any InfoMessages, or removes it when there are none.
        /// </summary>
        public static readonly DependencyProperty ShowDataTipProperty =
            DependencyProperty.RegisterAttached("ShowDataTip", typeof(bool), typeof(DataTipHelper), new UIPropertyMetadata(false, OnShowDataTipChanged));
        public static bool GetShowDataTip(DependencyObject obj)
        {
            return (bool)obj.GetValue(ShowDataTipProperty);
        }

        public static void SetShowDataTip(DependencyObject obj, bool value)
        {
            obj.SetValue(ShowDataTipProperty, value);
        }

        static void OnShowDataTipChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if ((bool)e.NewValue)
            {
                UIElement adornedElement = d as UIElement;
                // Only the first validation error is shown, and indexing it requires at least one
                // error to exist when the property turns true.
                ReadOnlyObservableCollection<ValidationError> errors = Validation.GetErrors(d); // we have 2 formats: string (messages encapsulated in {{}}) 
                                                                                                // and collection of message obj
                ValidationError error = errors[0];

                if (error.ErrorContent is string)
                {
                    string str = error.ErrorContent as string;
                    // A string starting with {{ is treated as packed messages. If none of them
                    // parse, no call is made, so any popup already shown keeps its old content.
                    if (str.StartsWith("{{"))
                    {
                        List<Message> messages = DataTipHelper.GetMessages(str);
                        if (messages.Count > 0)
                        {
                            DataTipHelper.ShowDataTipPopUp(messages, adornedElement, PlacementMode.BottomLeft);
                        }
                    }
                    else
                    {
                        // Any other string becomes a single message with the error icon.
                        DataTipHelper.ShowDataTipPopUp((string)error.ErrorContent, adornedElement,
                            MessageDialogCanvas.Icon.Error, PlacementMode.BottomLeft);
                    }
                }
                else if (error.ErrorContent is ValidationInfo)
                {
                    // A ValidationInfo supplies its own message list, which is passed on
                    // unchanged.
                    DataTipHelper.ShowDataTipPopUp((error.ErrorContent as ValidationInfo).Messages, adornedElement, PlacementMode.BottomLeft);
                }
            }
            else
            {
                // Turning the error tip off does not always hide the popup: pending information
                // messages replace its content instead.
                UIElement adornedElement = d as UIElement;
                List<Message> infoMessages = DataTipHelper.GetInfoMessages(d);
                if (infoMessages == null || infoMessages.Count == 0)
                {
                    DataTipHelper.RemoveDataTipPopUp(adornedElement);
                }
                else
                {
                    DataTipHelper.ShowDataTipPopUp(infoMessages, adornedElement, PlacementMode.BottomLeft);
                }
            }
        }


        #endregion

        #region ErrorMessages

        /// <summary>
        /// Accepts the same packed or plain string formats as a string ErrorContent, but the value
        /// is set directly instead of coming through WPF validation. Null means no errors.
        /// </summary>
        public static readonly DependencyProperty ErrorMessagesProperty =
        DependencyProperty.RegisterAttached("ErrorMessages", typeof(string), typeof(DataTipHelper), new UIPropertyMetadata(null, OnErrorMessagesChanged));
        public static string GetErrorMessages(DependencyObject obj)
        {
            return (string)obj.GetValue(ErrorMessagesProperty);
        }

        public static void SetErrorMessages(DependencyObject obj, string value)
        {
            obj.SetValue(ErrorMessagesProperty, value);
        }

        static void OnErrorMessagesChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (e.NewValue != null)
            {
                UIElement adornedElement = d as UIElement;
                // The getter returns the value that was just set, so this equals e.NewValue.
                string messagesString = DataTipHelper.GetErrorMessages(d); // we have 2 formats: string (messages encapsulated in {{}}) 
                                                                           // and message obj
                if (messagesString != null)
                {
                    if (messagesString.StartsWith("{{"))
                    {
                        List<Message> messages = DataTipHelper.GetMessages(messagesString);
                        if (messages.Count > 0)
                        {
                            DataTipHelper.ShowDataTipPopUp(messages, adornedElement, PlacementMode.BottomLeft);
                        }
                    }
                    else
                    {
                        DataTipHelper.ShowDataTipPopUp(messagesString, adornedElement, MessageDialogCanvas.Icon.Error,
                            PlacementMode.BottomLeft);
                    }
                }
            }
            else
            {
                UIElement adornedElement = d as UIElement;
                List<Message> infoMessages = DataTipHelper.GetInfoMessages(d);
                if (infoMessages == null || infoMessages.Count == 0)
                {
                    DataTipHelper.RemoveDataTipPopUp(adornedElement);
                }
                else
                {
                    DataTipHelper.ShowDataTipPopUp(infoMessages, adornedElement, PlacementMode.BottomLeft);
                }
            }
        }
        #endregion

        #region Show Info
        /// <summary>
        /// ShowInfo opens information messages only when no validation error is present, because an
        /// error tip takes priority over info.
        /// </summary>
        public static readonly DependencyProperty ShowInfoProperty =
            DependencyProperty.RegisterAttached("ShowInfo", typeof(bool), typeof(DataTipHelper),
            new UIPropertyMetadata(false, OnShowInfoChanged));
        public static bool GetShowInfo(DependencyObject obj)
        {
            return (bool)obj.GetValue(ShowInfoProperty);
        }

        public static void SetShowInfo(DependencyObject obj, bool value)
        {
            obj.SetValue(ShowInfoProperty, value);
        }

        static void OnShowInfoChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            UIElement adornedElement = d as UIElement;
            ReadOnlyObservableCollection<ValidationError> errors = Validation.GetErrors(d);

            if ((bool)e.NewValue)
            {
                // A validation error keeps the tip, so info messages are not shown over it.
                if (errors != null && errors.Count > 0)
                    return; // error tip predominates
                if (DataTipHelper.GetHasInfoMessages(d))
                {
                    List<Message> messages = DataTipHelper.GetInfoMessages(d);
                    DataTipHelper.ShowDataTipPopUp(messages, adornedElement, PlacementMode.BottomLeft);
                }
            }
            else
            {
                // When ShowInfo turns false, the tip is removed only if there are neither info
                // messages nor validation errors. In every other case the popup is left as it is.
                List<Message> messages = DataTipHelper.GetInfoMessages(d);
                if (messages == null || messages.Count == 0)
                {
                    if (errors == null || errors.Count == 0)
                    {
                        DataTipHelper.RemoveDataTipPopUp(adornedElement);
                        return;
                    }
                }
                if (errors != null && errors.Count > 0)
                {
                    return; // error tip predominates
                }
            }

        }
        #endregion

        #region InfoMessages
        /// <summary>
        /// When a new list is assigned, its count drives HasInfoMessages. Changing the contents of
        /// the same list in place raises no change notification, so HasInfoMessages is not updated.
        /// </summary>
        public static readonly DependencyProperty InfoMessagesProperty =
            DependencyProperty.RegisterAttached("InfoMessages", typeof(List<Message>), typeof(DataTipHelper),
            new UIPropertyMetadata(null, OnInfoMessagesChanged));
        public static List<Message> GetInfoMessages(DependencyObject obj)
        {
            return (List<Message>)obj.GetValue(InfoMessagesProperty);
        }

        public static void SetInfoMessages(DependencyObject obj, List<Message> value)
        {
            obj.SetValue(InfoMessagesProperty, value);
        }

        static void OnInfoMessagesChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // An empty or null list sets HasInfoMessages to false, just as clearing the property
            // does.
            List<Message> infoMessages = e.NewValue as List<Message>;
            if (infoMessages != null && infoMessages.Count > 0)
            {
                DataTipHelper.SetHasInfoMessages(d, true);
                return;
            }
            DataTipHelper.SetHasInfoMessages(d, false);
        }

        public static bool GetHasInfoMessages(DependencyObject obj)
        {
            return (bool)obj.GetValue(HasInfoMessagesProperty);
        }

        public static void SetHasInfoMessages(DependencyObject obj, bool value)
        {
            obj.SetValue(HasInfoMessagesProperty, value);
        }

        /// <summary>
        /// A derived flag, kept only by OnInfoMessagesChanged and read by OnShowInfoChanged.
        /// </summary>
        public static readonly DependencyProperty HasInfoMessagesProperty =
            DependencyProperty.RegisterAttached("HasInfoMessages", typeof(bool), typeof(DataTipHelper),
            new UIPropertyMetadata(false));
        #endregion
        // Parse messages from string
        private static List<Message> GetMessages(string messagesource)
        {
            // Example: "{{Error;Bad value}}{{Warning;Check}}" splits on "}}" into "{{Error;Bad
            // value" and "{{Warning;Check". Each piece loses its first two characters and is then
            // split on ';', which gives an Error message and a Warning message.
            List<Message> messages = new List<Message>();
            // Messages are stored in string with format {{TYPE;message}}{{TYPE;message}}{{TYPE;message}}
            string[] messagestrings = messagesource.Split(new[] { "}}" }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string messagestr in messagestrings)
            {
                // remove leading symbols "{{"
                string messagetext = messagestr.Remove(0, 2);
                // Text that itself contains ';' yields more than two parts, and an empty text
                // yields one part. Either way the entry is silently skipped.
                String[] messages_strings = messagetext.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
                if (messages_strings.Length == 2)
                {
                    string type = messages_strings[0];
                    string msg = messages_strings[1];
                    // Enum.Parse is case-sensitive here and throws for a name that is not a
                    // MessageType member, so "error" fails where "Error" succeeds.
                    MessageType messageType = (MessageType)Enum.Parse(typeof(MessageType), type);
                    messages.Add(new Message(messageType, msg));
                }
            }
            return messages;
        }

        /// <summary>
        /// Wraps one text in a single Message built from the given icon, then uses the list
        /// overload.
        /// </summary>
        public static Popup ShowDataTipPopUp(string message, UIElement adornedElement,
            MessageDialogCanvas.Icon icon, PlacementMode placement)
        {
            List<Message> messages = new List<Message>() { new Message(icon, message) };
            return ShowDataTipPopUp(messages, adornedElement, placement);
        }

        /// <summary>
        /// Creates or reuses the element's popup, sizes and places it from the tip's measured size,
        /// registers it in the maps and updates the automation name. It opens the popup only for
        /// non-error content on a focused element.
        /// </summary>
        public static Popup ShowDataTipPopUp(List<Message> messages, UIElement adornedElement,
            PlacementMode placement)
        {
            // Elements that are not a FrameworkElement get no popup and no map entries, and the
            // method returns null.
            if (adornedElement is FrameworkElement)
            {
                Popup popUp;
                Window window = adornedElement.Ancestor<Window>();

                // A window is subscribed to LocationChanged only while it has no entry in the
                // window map. It stays a key until its last popup is removed, so each window gets
                // one subscription.
                if ((window != null) && (!_windowsPopupsMap.ContainsKey(window)))
                {
                    window.LocationChanged += OnWindowLocationChanged;
                }
                if (!_openPopupsMap.ContainsKey(adornedElement))
                {
                    // First call for this element: a new popup is built and the focus and layout
                    // handlers are attached once. Later calls take the else branch and reuse it.
                    DataTip errorTip = new DataTip(placement, messages) { Focusable = false };
                    popUp = new Popup()
                    {
                        Child = errorTip,
                        AllowsTransparency = true,
                        Focusable = false,
                        PopupAnimation = PopupAnimation.Fade,
                        PlacementTarget = adornedElement,
                        StaysOpen = true,
                    };

                    adornedElement.LostKeyboardFocus += OnAdornedElementLostFocus;
                    adornedElement.GotKeyboardFocus += adornedElement_GotKeyboardFocus;
                    // On each layout pass, moving the offset by one and back makes an open Popup
                    // recompute its position against the target, so it follows the element when
                    // the element moves.
                    adornedElement.LayoutUpdated += (sender, e) =>
                    {
                        if (popUp.IsOpen)
                        {
                            double offset = popUp.HorizontalOffset;
                            popUp.HorizontalOffset = offset + 1.0;
                            popUp.HorizontalOffset = offset;
                        }
                    };
                }
                else
                {
                    // A reused popup keeps its handlers and map entries and only gets new content.
                    // Width and Height are reset to NaN (automatic) so the height set for the old
                    // tip does not clip the new one.
                    popUp = _openPopupsMap[adornedElement];
                    DataTip errorTip = new DataTip(placement, messages);
                    popUp.Child = errorTip;
                    popUp.Width = Double.NaN;
                    popUp.Height = Double.NaN;
                }

                DataTip tip = popUp.Child as DataTip;
                // Measuring with unlimited space gives the tip's natural size before it is shown.
                // That size is needed for the height and the offsets below.
                tip.Measure(new Size(Double.PositiveInfinity, Double.PositiveInfinity));
                // Each tip placement maps to the Popup's Bottom or Top mode. A placement not
                // listed here leaves the popup's previous placement, offsets and height unchanged.
                switch (placement)
                {
                    case PlacementMode.BottomLeft:
                        popUp.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
                        popUp.VerticalOffset = 0.0;
                        popUp.HorizontalOffset = 0.0;
                        popUp.Height = tip.DesiredSize.Height;
                        break;

                    case PlacementMode.TopLeft:
                        popUp.Placement = System.Windows.Controls.Primitives.PlacementMode.Top;
                        popUp.VerticalOffset = 0.0;
                        popUp.HorizontalOffset = 0.0;
                        popUp.Height = tip.DesiredSize.Height;
                        break;

                    // Centres the tip under the element: a 200-wide element with a 120-wide tip
                    // gives an offset of (200 - 120) / 2 = 40.
                    case PlacementMode.BottomCenter:
                        popUp.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
                        popUp.HorizontalOffset = (((FrameworkElement)adornedElement).ActualWidth - tip.DesiredSize.Width) / 2.0;
                        popUp.VerticalOffset = 0.0;
                        popUp.Height = tip.DesiredSize.Height;
                        break;

                    // Aligns the right edges: a 200-wide element with a 120-wide tip gives an
                    // offset of 80. A tip wider than the element gives a negative offset.
                    case PlacementMode.BottomRight:
                        popUp.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
                        popUp.HorizontalOffset = ((FrameworkElement)adornedElement).ActualWidth - tip.DesiredSize.Width;
                        popUp.VerticalOffset = 0.0;
                        popUp.Height = tip.DesiredSize.Height;
                        break;

                    case PlacementMode.TopCenter:
                        popUp.Placement = System.Windows.Controls.Primitives.PlacementMode.Top;
                        popUp.HorizontalOffset = (((FrameworkElement)adornedElement).ActualWidth - tip.DesiredSize.Width) / 2.0;
                        popUp.VerticalOffset = 0.0;
                        popUp.Height = tip.DesiredSize.Height;
                        break;

                    case PlacementMode.TopRight:
                        popUp.Placement = System.Windows.Controls.Primitives.PlacementMode.Top;
                        popUp.HorizontalOffset = ((FrameworkElement)adornedElement).ActualWidth - tip.DesiredSize.Width;
                        popUp.VerticalOffset = 0.0;
                        popUp.Height = tip.DesiredSize.Height;
                        break;
                }
                // register in maps
                if (!_openPopupsMap.ContainsKey(adornedElement))
                {
                    _openPopupsMap.Add(adornedElement, popUp);
                }
                if (window != null)
                {
                    // The window map is checked by value, so a reused popup is not listed a second
                    // time under its window.
                    if (!_windowsPopupsMap.ContainsValue(popUp))
                    {
                        _windowsPopupsMap.Add(window, popUp);
                    }
                    if (!_popupsWindowMap.ContainsKey(popUp))
                    {
                        _popupsWindowMap.Add(popUp, window);
                    }
                }

                // For a disabled element, the popup is shown and hidden on mouse enter and leave
                // instead of through focus. If the mouse is already over the element, the popup
                // opens right away.
                if (!adornedElement.IsEnabled)
                {
                    adornedElement.MouseEnter += adornedElement_MouseEnter;
                    adornedElement.MouseLeave += adornedElement_MouseLeave;

                    if (adornedElement.IsMouseOver)
                        ShowPopUp(adornedElement);
                }

                // Builds the accessible text, e.g. Error "Bad" and Warning "Check" become "Error -
                // Bad\nWarning - Check\n" with the translated type labels. Other message types are
                // left out of the text.
                string messagestrings = "";
                bool hasError = false;
                foreach (Message message in messages)
                {

                    switch (message.MessageType)
                    {
                        case MessageType.Error:
                            messagestrings += ErrorType + " - " + message.MessageText + "\n";
                            break;
                        case MessageType.Information:
                            messagestrings += InfoType + " - " + message.MessageText + "\n";
                            break;
                        case MessageType.Warning:
                            messagestrings += WarningType + " - " + message.MessageText + "\n";
                            break;
                    }

                    if (message.MessageType == MessageType.Error)
                    {
                        hasError = true;
                    }
                }
                //update NVDA name

                Label label = AutomationProperties.GetLabeledBy(adornedElement) as Label;
                // The automation name is the label content followed by all message lines. With no
                // messages, the name falls back to the label content alone.
                if ((label != null) && messages.Count > 0)
                {
                    string name = label.Content + " " + messagestrings;
                    AutomationProperties.SetName(adornedElement, name);
                }
                else if (label != null)
                {
                    string name = label.Content.ToString();
                    AutomationProperties.SetName(adornedElement, name);
                }

                // If any message is an error, the popup is not opened here. It opens through the
                // keyboard focus or mouse enter handlers. Info and warning tips open immediately
                // when the element already has focus.
                if (hasError)
                {
                    return popUp;
                }

                if (adornedElement.IsFocused || adornedElement.IsKeyboardFocused || adornedElement.IsKeyboardFocusWithin)
                {
                    popUp.IsOpen = true;
                }
                return popUp;
            }

            return null;
        }

        static void adornedElement_MouseLeave(object sender, System.Windows.Input.MouseEventArgs e)
        {
            HidePopUp(sender as UIElement);
        }

        static void adornedElement_MouseEnter(object sender, System.Windows.Input.MouseEventArgs e)
        {
            ShowPopUp(sender as UIElement);
        }

        /// <summary>
        /// Moving the window does not move its popups, so each open popup registered for the window
        /// gets the same offset nudge to recompute its screen position.
        /// </summary>
        static void OnWindowLocationChanged(object sender, EventArgs e)
        {
            Window window = sender as Window;
            if ((window != null) && _windowsPopupsMap.ContainsKey(window))
            {
                IList<Popup> popups = _windowsPopupsMap[window];
                foreach (Popup popup in popups)
                {
                    if (popup.IsOpen)
                    {
                        double offset = popup.HorizontalOffset;
                        popup.HorizontalOffset = offset + 1.0;
                        popup.HorizontalOffset = offset;
                    }
                }
            }
        }

        /// <summary>
        /// Does nothing for a null element or one without a registered popup.
        /// </summary>
        private static void ShowPopUp(UIElement adornedElement)
        {
            if (adornedElement != null && _openPopupsMap.ContainsKey(adornedElement))
            {
                Popup popUp = _openPopupsMap[adornedElement];
                if (!popUp.IsOpen)
                {
                    popUp.IsOpen = true;
                }
            }
        }

        /// <summary>
        /// Does nothing for a null element or one without a registered popup, and leaves the map
        /// entry in place so the popup can be shown again.
        /// </summary>
        private static void HidePopUp(UIElement adornedElement)
        {
            if (adornedElement != null && _openPopupsMap.ContainsKey(adornedElement))
            {
                Popup popUp = _openPopupsMap[adornedElement];
                if (popUp.IsOpen)
                {
                    popUp.IsOpen = false;
                }
            }
        }
        static void adornedElement_GotKeyboardFocus(object sender, System.Windows.Input.KeyboardFocusChangedEventArgs e)
        {
            UIElement adornedElement = sender as UIElement;
            ShowPopUp(adornedElement);
        }

        static void OnAdornedElementLostFocus(object sender, RoutedEventArgs e)
        {
            UIElement adornedElement = sender as UIElement;
            HidePopUp(adornedElement);
        }

        /// <summary>
        /// Closes the element's popup and unregisters it from all three maps. When the window loses
        /// its last popup, the window's LocationChanged handler is also removed.
        /// </summary>
        public static void RemoveDataTipPopUp(UIElement adornedElement)
        {
            if (adornedElement == null) return;
            if (_openPopupsMap.ContainsKey(adornedElement))
            {

                // Removing a handler that was never added has no effect, so detaching LostFocus
                // here does no harm.
                adornedElement.LostFocus -= OnAdornedElementLostFocus;
                adornedElement.LostKeyboardFocus -= OnAdornedElementLostFocus;
                adornedElement.GotKeyboardFocus -= adornedElement_GotKeyboardFocus;

                Popup popup = _openPopupsMap[adornedElement];
                popup.IsOpen = false;
                // Clearing PlacementTarget detaches the closed popup from the element.
                popup.PlacementTarget = null;
                _openPopupsMap.Remove(adornedElement);
                if (_popupsWindowMap.ContainsKey(popup))
                {
                    Window window = _popupsWindowMap[popup];
                    _popupsWindowMap.Remove(popup);
                    IList<Popup> windowPopups = _windowsPopupsMap.ContainsKey(window) ? _windowsPopupsMap[window] : null;
                    if (windowPopups != null)
                    {
                        windowPopups.Remove(popup);
                    }
                    // A window with no remaining popups, or one missing from the window map, is
                    // unsubscribed and dropped from the map.
                    if (windowPopups == null || windowPopups.Count == 0)
                    {
                        window.LocationChanged -= OnWindowLocationChanged;
                        _windowsPopupsMap.Remove(window);
                    }
                }
            }
            // The automation name is reset to the label content even when the element had no
            // popup.
            Label label = AutomationProperties.GetLabeledBy(adornedElement) as Label;
            if (label?.Content != null)
            {
                AutomationProperties.SetName(adornedElement, label.Content.ToString());
            }
        }

        /// <summary>
        /// Maps an element to its one popup. An entry here means the element currently has a data
        /// tip.
        /// </summary>
        static readonly Dictionary<UIElement, Popup> _openPopupsMap = new Dictionary<UIElement, Popup>();
        /// <summary>
        /// Maps a window to every popup placed in it, so a window move can reposition them all.
        /// </summary>
        static readonly MultiMap<Window, Popup> _windowsPopupsMap =
            new MultiMap<Window, Popup>();
        /// <summary>
        /// The reverse lookup, from a popup to its window, used during removal.
        /// </summary>
        static readonly Dictionary<Popup, Window> _popupsWindowMap = new Dictionary<Popup, Window>();

    }
    /// <summary>
    /// Shows an element only when the bound placement is on the same side (top or bottom) as the
    /// configured Placement.
    /// </summary>
    public class PlacementModeToVisibilityConverter : IValueConverter
    {
        private PlacementMode _placement = PlacementMode.BottomLeft;
        public PlacementMode Placement
        {
            get { return _placement; }
            set { _placement = value; }
        }

        public object Convert(object value, Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            PlacementMode placement = (PlacementMode)value;

            // Example: with Placement set to BottomLeft, a bound BottomRight gives Visible and a
            // bound TopLeft gives Collapsed.
            if ((_placement == PlacementMode.BottomCenter)
                || (_placement == PlacementMode.BottomLeft)
                || (_placement == PlacementMode.BottomRight))
            {
                if ((placement == PlacementMode.BottomCenter)
                    || (placement == PlacementMode.BottomLeft)
                    || (placement == PlacementMode.BottomRight))
                {
                    return Visibility.Visible;
                }
            }
            if ((_placement == PlacementMode.TopCenter)
                || (_placement == PlacementMode.TopLeft)
                || (_placement == PlacementMode.TopRight))
            {
                if ((placement == PlacementMode.TopCenter)
                    || (placement == PlacementMode.TopLeft)
                    || (placement == PlacementMode.TopRight))
                {
                    return Visibility.Visible;
                }
            }
            return Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    public class PlacementModeToAlignmentConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            // The value must be a tip placement, or the cast throws.
            PlacementMode placement = (PlacementMode)value;

            if ((placement == PlacementMode.BottomLeft)
                || (placement == PlacementMode.TopLeft))
            {
                return HorizontalAlignment.Left;
            }
            else if ((placement == PlacementMode.BottomRight)
                || (placement == PlacementMode.TopRight))
            {
                return HorizontalAlignment.Right;
            }
            else if ((placement == PlacementMode.BottomCenter)
                || (placement == PlacementMode.TopCenter))
            {
                return HorizontalAlignment.Center;
            }
            else
            {
                // Any placement not listed falls back to left alignment.
                return HorizontalAlignment.Left;
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }

    public class IconSourceToVisibilityConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            // A null value or a non-image value collapses the icon.
            ImageSource img = value as ImageSource;
            if (img == null)
            {
                return Visibility.Collapsed;
            }
            return Visibility.Visible;
        }

        public object ConvertBack(object value, Type targetType, object parameter,
            System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
