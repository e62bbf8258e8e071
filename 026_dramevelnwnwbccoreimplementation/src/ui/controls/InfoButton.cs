/*
 * Button that, when clicked, shows a popup DataTip listing its InfoMessages, positioned by
 * TipPlacement. The popup is built on first access to DataTipPopup, and its child is rebuilt on a
 * later access once either property has been given a new value, tracked by _tipChanged. A click
 * opens the popup only while _enabled is true, and losing focus closes it. Placement also
 * refreshes the automation name from the labeling Label and the messages.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using dramevel.nw.nwbc.core.implementation.Adorners;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules;
using dramevel.nw.nwbc.translation.api;
using PlacementMode = dramevel.nw.nwbc.core.implementation.Adorners.PlacementMode;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    public class InfoButton : Button
    {
        #region Members

        public ObservableCollection<Message> InfoMessages
        {
            get { return (ObservableCollection<Message>)GetValue(InfoMessagesProperty); }
            set { SetValue(InfoMessagesProperty, value); }
        }
        public static readonly DependencyProperty InfoMessagesProperty =
            DependencyProperty.Register("InfoMessages", typeof(ObservableCollection<Message>), typeof(InfoButton),
                new UIPropertyMetadata(new ObservableCollection<Message>(), OnTipChanged));

        public PlacementMode TipPlacement
        {
            get { return (PlacementMode)GetValue(TipPlacementProperty); }
            set { SetValue(TipPlacementProperty, value); }
        }
        public static readonly DependencyProperty TipPlacementProperty =
            DependencyProperty.Register("TipPlacement", typeof(PlacementMode), typeof(InfoButton),
                new UIPropertyMetadata(PlacementMode.BottomRight, OnTipChanged));

        /// <summary>
        /// _enabled stops a click from reopening the popup until its Closed event has fired and set
        /// it back. _tipChanged marks that the popup child must be rebuilt.
        /// </summary>
        bool _enabled = true;
        bool _tipChanged = false;
        Popup _dataTipPopup;

        #endregion

        public InfoButton()
        {
            // Gives each button its own collection rather than the single default instance held in
            // the property metadata. Because this changes the value, it also fires OnTipChanged.
            SetCurrentValue(InfoMessagesProperty, new ObservableCollection<Message>());
        }

        /// <summary>
        /// Shared change callback for both properties; it only sets a flag, and the rebuild happens
        /// on the next DataTipPopup access. Adding or removing items inside the same collection
        /// does not call it.
        /// </summary>
        private static void OnTipChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            ((InfoButton)d)._tipChanged = true;
        }

        #region Locals

        /// <summary>
        /// Localized type prefixes for the automation name, looked up once when the class is first
        /// initialized.
        /// </summary>
        private static string ErrorType = Translation.Get(NwbcTextID.SH_MESSAGE_TYPE_ERROR);
        private static string WarningType = Translation.Get(NwbcTextID.SH_MESSAGE_TYPE_WARNING);
        private static string InfoType = Translation.Get(NwbcTextID.SH_MESSAGE_TYPE_INFO);

        #endregion

        /// <summary>
        /// Popup the real info tip lazily
        /// </summary>
        /// <remarks>
        /// Info tip is only triggered by the button click, which is not by default. 
        /// So a popup has to be used in order to host the info tip control.
        /// This is an lazy open property, which means that popup will not be initialized until the info button firstly being clicked.
        /// Moreover, if the info button has been initialized and InfoMessages is changed, this will be detected and the 
        /// popup Content will be updated accordingly.
        /// </remarks>
        public Popup DataTipPopup
        {
            get
            {
                if (_dataTipPopup == null)
                {
                    // Width and Height of NaN let the popup size itself to the DataTip, and
                    // StaysOpen false lets WPF close it on an outside click. The child gets a copy
                    // of the messages, so later edits to the collection appear only after a
                    // rebuild.
                    _dataTipPopup = new Popup
                    {
                        Child = new DataTip(this.TipPlacement, new List<Message>(this.InfoMessages)) { Focusable = false },
                        AllowsTransparency = true,
                        Focusable = false,
                        PopupAnimation = PopupAnimation.Fade,
                        PlacementTarget = this,
                        StaysOpen = false,
                        Width = Double.NaN,
                        Height = Double.NaN
                    };

                    _dataTipPopup.Closed += delegate (object a, EventArgs b)
                    {
                        _enabled = true;
                    };

                    PlacePopupAndSetAutomationName();
                }
                else if (_tipChanged)
                {
                    _dataTipPopup.Child = new DataTip(this.TipPlacement, new List<Message>(this.InfoMessages)) { Focusable = false };

                    PlacePopupAndSetAutomationName();

                    _tipChanged = false;
                }

                return _dataTipPopup;
            }
        }

        protected override void OnClick()
        {
            base.OnClick();

            if (_enabled)
            {
                DataTipPopup.IsOpen = true; // part of the lazy initialization of the popup
                _enabled = false;
            }
        }

        protected override void OnLostFocus(RoutedEventArgs e)
        {
            base.OnLostFocus(e);
            // Reading DataTipPopup here builds the popup if it does not exist yet, or rebuilds its
            // child if a property changed.
            DataTipPopup.IsOpen = false;
        }

        private void PlacePopupAndSetAutomationName()
        {
            // Measuring with unlimited space yields the child's natural DesiredSize, which the
            // offsets below need before the popup has been laid out.
            _dataTipPopup.Child.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
            _dataTipPopup.VerticalOffset = 0;

            switch (TipPlacement)
            {
                case PlacementMode.BottomCenter:
                case PlacementMode.TopCenter:
                    // Centers the tip on the button: a 20-wide button and a 200-wide tip give (20
                    // - 200) / 2 = -90.
                    _dataTipPopup.HorizontalOffset = (this.ActualWidth - _dataTipPopup.Child.DesiredSize.Width) / 2;
                    break;
                case PlacementMode.BottomRight:
                case PlacementMode.TopRight:
                    // Aligns right edges: with the same sizes, 20 - 200 = -180 shifts the tip
                    // left.
                    _dataTipPopup.HorizontalOffset = this.ActualWidth - _dataTipPopup.Child.DesiredSize.Width;
                    break;
                default:
                    _dataTipPopup.HorizontalOffset = 0;
                    break;
            }

            switch (TipPlacement)
            {
                case PlacementMode.BottomCenter:
                case PlacementMode.BottomLeft:
                case PlacementMode.BottomRight:
                    // Only the three Bottom modes put the popup below the button; every other
                    // value puts it above.
                    _dataTipPopup.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom;
                    break;

                default:
                    _dataTipPopup.Placement = System.Windows.Controls.Primitives.PlacementMode.Top;
                    break;
            }


            //Set automation name
            if ((AutomationProperties.GetLabeledBy(this) as Label) != null)
            {
                string name = (AutomationProperties.GetLabeledBy(this) as Label).Content.ToString();

                // The name becomes the label text, a space, then one "type - text" line per
                // message, and message types other than these three add nothing. With no messages,
                // the existing automation name is left unchanged.
                if (InfoMessages.Count > 0)
                {
                    name += " ";
                    foreach (Message message in InfoMessages)
                    {
                        switch (message.MessageType)
                        {
                            case MessageType.Error:
                                name += (ErrorType + " - " + message.MessageText + "\n");
                                break;

                            case MessageType.Information:
                                name += (InfoType + " - " + message.MessageText + "\n");
                                break;

                            case MessageType.Warning:
                                name += (WarningType + " - " + message.MessageText + "\n");
                                break;
                        }
                    }


                    AutomationProperties.SetName(this, name);
                }
            }
        }
    }
}
