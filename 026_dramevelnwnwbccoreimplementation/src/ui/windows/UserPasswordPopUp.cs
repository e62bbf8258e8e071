using System;
using dramevel.nw.nwbc.core.implementation.ui.controls;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.core.implementation.ui.windows
{
    /// <summary>
    /// The dialog that asks for a user and password (proxy or server authentication): OK or Enter
    /// confirms, Cancel or closing does not.
    /// </summary>
    public class UserPasswordPopUp : PopupWindow
    {
        private readonly UserPass _userPass = new UserPass();

        public UserPasswordPopUp()
        {
            _canvasContainer.Visibility = System.Windows.Visibility.Collapsed;
            _canvas.Children.Add(_userPass);
            string ok = Translation.Get(NwbcTextID.SH_OK_BUTTON);
            string cancel = Translation.Get(NwbcTextID.SH_CANCEL_BUTTON);
            InitButtons(button => Close(button == ok), ok, ok, cancel);
            _userPass.Confirmed += (sender, e) => Close(true);
        }

        /// <summary>Set when the user confirmed the entries.</summary>
        public bool IsConfirmed { get; private set; }

        public string User
        {
            get => _userPass._userInputfield.Text;
            set => _userPass._userInputfield.Text = value ?? "";
        }

        public System.Security.SecureString Password
        {
            get => _userPass._passwordInputfield.SecurePassword;
            set => _userPass._passwordInputfield.Password = value == null ? "" : new System.Net.NetworkCredential("", value).Password;
        }

        private void Close(bool confirmed)
        {
            IsConfirmed = confirmed;
            if (!IsClosed)
            {
                JustClose(true);
            }
        }
    }
}
