/*
 * Checks the admin configuration location typed into the settings dialog and returns a
 * ValidationResult carrying a ValidationInfo with any messages. A blank entry passes unless the
 * view model started with a nonblank path. Well-formed http or https addresses pass at once and
 * are probed in the background. Anything else is treated as a file path. The probe is an async
 * HEAD request whose warning, if any, arrives later in the view model's AdminConfigFilePath
 * InfoMessages rather than in the returned result, and the _request field links successive probes
 * so a newer one aborts the older.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Windows.Controls;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules
{
    /* >>>Code_Only_NWBC<<< */
    internal class AdminConfigFileLocationRule : ValidationRule
    {
        private PersonalizePageViewModel _viewModel;
        /// <summary>
        /// Latest HEAD request, kept so the next PingUrl call can abort it before starting its own.
        /// </summary>
        HttpWebRequest _request;

        public AdminConfigFileLocationRule(PersonalizePageViewModel viewModel)
        {
            _viewModel = viewModel;
        }

        public override ValidationResult Validate(object value, CultureInfo cultureInfo)
        {
            string fileName = value as string;
            ValidationInfo valInfo = new ValidationInfo();
            if (fileName == null || fileName.Equals(String.Empty) || String.IsNullOrEmpty(fileName.Trim()))
            {
                // Blank is an error only when a path was set before: an initial path
                // "C:\cfg\a.xml" cleared to "" fails, while an initial null accepts the blank.
                if (_viewModel.InitialAdminConfigFilePath != null && _viewModel.InitialAdminConfigFilePath.Trim().Length > 0)
                {
                    valInfo.Messages.Add(new Message(MessageType.Error, Translation.Get(NwbcTextID.SH_ADMIN_CONFIG_FILE_NAME_EMPTY)));
                    return new ValidationResult(false, valInfo);
                }
                return new ValidationResult(true, valInfo);
            }
            if (fileName.StartsWith("http:") || fileName.StartsWith("https:"))
            {
                if (Uri.IsWellFormedUriString(fileName, UriKind.RelativeOrAbsolute))
                {
                    // Not awaited, so the result below is valid before the probe finishes.
                    PingUrl(fileName);
                    return new ValidationResult(true, valInfo);
                }
            }

            try
            {
                // FileInfo throws on path strings it cannot accept, and the catch turns that into
                // an error.
                FileInfo fileInfo = new FileInfo(fileName);
                if (!fileInfo.Exists)
                {
                    valInfo.Messages.Add(new Message(MessageType.Warning, Translation.Get(NwbcTextID.SH_ADMIN_CONFIG_FILE_NOT_EXISTS)));
                    // A missing file is still accepted, with only a warning.
                    return new ValidationResult(true, valInfo);
                }
            }
            catch (Exception)
            {
                valInfo.Messages.Add(new Message(MessageType.Error, Translation.Get(NwbcTextID.SH_ADMIN_CONFIG_FILE_NAME_INVALID)));
                return new ValidationResult(false, valInfo);
            }
            return new ValidationResult(true, valInfo);
        }

        private async void PingUrl(string url)
        {
            // abort other request ongoing before creating a new one
            try
            {
                if (_request != null) // just in case if not set to null
                {
                    // An aborted request makes its own pending await throw a WebException with
                    // status RequestCanceled, which is skipped below so a stale probe posts no
                    // warning.
                    _request.Abort();
                }
            }
            catch (Exception)
            {
            }

            List<Message> messages = new List<Message>();
            try
            {
                _request = (HttpWebRequest)WebRequest.Create(url);
                _request.Method = "HEAD";
                using (var response = await _request.GetResponseAsync())
                {
                    // Error statuses already throw a WebException from GetResponseAsync; this test
                    // also warns on success codes other than 200, such as 204.
                    if (((HttpWebResponse)response).StatusCode != HttpStatusCode.OK)
                    {
                        messages.Add(new Message(MessageType.Warning, Translation.Get(NwbcTextID.SH_ADMIN_CONFIG_URL_PING_FAILED)));
                    }
                }
            }
            catch (WebException e)
            {
                if(e.Status != WebExceptionStatus.RequestCanceled)
                {
                    messages.Add(new Message(MessageType.Warning, Translation.Get(NwbcTextID.SH_ADMIN_CONFIG_URL_PING_FAILED)));
                }
            }

            if (messages.Count > 0)
            {
                // Only a failure replaces InfoMessages; a successful probe leaves earlier messages
                // in place.
                _viewModel.AdminConfigFilePath.ValueWrapper.InfoMessages = messages;
            }
        }
    }
}
