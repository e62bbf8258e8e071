using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Diagnostics.CodeAnalysis;

using dramevel.nw.nwbc.core.implementation.FocusHandling;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// Interaction logic for UserPass.xaml
    /// </summary>
    public partial class UserPass : UserControl
    {
        /// <summary>
        /// Raised with null event args when Return is pressed in either the user or the password
        /// field.
        /// </summary>
        internal event EventHandler Confirmed;

        public UserPass()
        {
            InitializeComponent();

            _passwordInputfield.KeyDown += OnInputfieldKeyDown;
            _userInputfield.KeyDown += OnInputfieldKeyDown;

            // The label texts are read once, at construction, in the language current at that
            // moment.
            _passwordLb.Content = Translation.Get(NwbcTextID.SH_PASSWORD);
            _userLb.Content = Translation.Get(NwbcTextID.SH_USER);

            Loaded += OnUserPassLoaded;
        }

        /// <summary>
        /// The focus request is passed to BeginRun with a delay of 100, so it runs after loading
        /// has finished.
        /// </summary>
        private void OnUserPassLoaded(object sender, RoutedEventArgs e)
        {
            // Since the dialog box has some unusual behaviors it is necessary to ask that the focus be moved into the user name field.

            UI.Thread.BeginRun(new Task((a, b) => NWBCFocusManager.KeyboardFocus(_userInputfield)), 100);
        }

        private void OnInputfieldKeyDown(object sender, KeyEventArgs e)
        {
            // Only Return confirms. With no subscriber the key is ignored, and e.Handled is never
            // set, so the key keeps routing.
            if (e.Key.Equals(Key.Return) && (Confirmed != null))
            {
                Confirmed(this, null);
            }
        }


    }
}
