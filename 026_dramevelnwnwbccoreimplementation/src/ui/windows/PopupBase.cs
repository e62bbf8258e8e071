/*
 * Base for popup windows that show a row of named buttons and report which one was used.
 * InitButtons creates one Button per name through the subclass's AddButton. It routes their
 * clicks, and the window's Closing, to one ButtonPressed handler, with Closing reported as
 * WINDOW_CLOSE. Once the window has closed, the click and RTL subscriptions are removed and the
 * handler is dropped.
 */
using dramevel.nw.nwbc.core.implementation.util;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.windows
{
    public abstract class PopupBase : CanvasWindow
    {
        public delegate void ButtonPressed(String buttonName);

        public abstract Grid CanvasGrid { get; }
        /// <summary>
        /// Maps a button name to its control. A repeated name keeps only the last button here,
        /// though every button is still added and wired.
        /// </summary>
        readonly Dictionary<String, Button> _buttonNameToButton = new Dictionary<String, Button>();

        public const String WINDOW_CLOSE = "<X>";


        protected PopupBase()
        {
            Closed += OnPopupBaseClosed;
            Closing += PopupBase_Closing;
        }

        /// <summary>
        /// Reports WINDOW_CLOSE on every closing attempt while a handler is set, whether or not a
        /// button has already caused the close.
        /// </summary>
        private void PopupBase_Closing(Object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (this._clickHandler != null) {
              this._clickHandler(WINDOW_CLOSE);
            }
        }

        /// <summary>
        /// Buttons are unhooked before the handler is set to null, so no click can reach a null
        /// handler.
        /// </summary>
        private void OnPopupBaseClosed(Object sender, EventArgs e)
        {
            if (sender is PopupWindow)
            {
                App.Current.RtlChanged -= (sender as PopupBase).OnUpdateRtl;
            }

            Closed -= OnPopupBaseClosed;

            foreach (Button b in _buttonNameToButton.Values) {
              b.Click -= OnButtonClick;
            }

            this._clickHandler = null; // #RCF-1266
        }

        /// <summary>
        /// Must run on the UI thread and replaces any earlier buttons. The button whose name
        /// matches optionalDefaultButtonName becomes IsDefault, and each button's automation id is
        /// the window's id, "_" and its name.
        /// </summary>
        public void InitButtons(ButtonPressed clickHandler, String optionalDefaultButtonName, params String[] buttonNames) {
            CoreUiUtil.AssureUiThread();
            _buttonNameToButton.Clear();
            ClearButtons();
            _clickHandler = clickHandler;
            foreach (String buttonName in buttonNames) {
                Button button = new Button();
                button.Content = buttonName;
                button.Click += OnButtonClick;
                if (buttonName == optionalDefaultButtonName) {
                    button.IsDefault = true;
                }

                AutomationProperties.SetAutomationId(button, AutomationProperties.GetAutomationId(this) + "_" + buttonName);
                _buttonNameToButton[buttonName] = button;
                AddButton(button);
            }
        }

        public abstract void SetTitle(String title);

        protected abstract void ClearButtons();

        protected abstract void AddButton(Button button);

        /// <summary>
        /// The button's text is the name reported, which is why Content must be a string.
        /// </summary>
        private void OnButtonClick(Object sender, RoutedEventArgs e)
        {
            Button button = (Button) e.Source;
            this._selectedButton = (String) button.Content;
            this._clickHandler(this._selectedButton);
        }

        private ButtonPressed _clickHandler = null;
        private String _selectedButton = null;

        public String SelectedButton
        {
            get { return this._selectedButton; }
        }

        /// <summary>
        /// An unknown name is ignored.
        /// </summary>
        public void SetButtonEnabled(String buttonName, Boolean enabled)
        {
            Button button;
            this._buttonNameToButton.TryGetValue(buttonName, out button);
            if (button != null) {
                button.IsEnabled = enabled;
            }
        }
    }
}
