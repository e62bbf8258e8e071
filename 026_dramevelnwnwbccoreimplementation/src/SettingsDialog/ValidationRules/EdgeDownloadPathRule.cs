/*
 * Checks a typed Edge download folder. Blank input passes; otherwise environment variables are
 * expanded, and the result must be a fully qualified, existing, listable directory that is not a
 * root. Each failure adds one translated error message and returns invalid. A path that changes on
 * expansion is written back into the view model's value.
 */
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels;
using dramevel.nw.nwbc.translation.api;
using System;
using System.Globalization;
using System.IO;
using System.Windows.Automation;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules
{
    /// <summary>
    /// Validation rule for Custom Edge Location.
    /// </summary>
    internal class EdgeDownloadPathRule : System.Windows.Controls.ValidationRule
    {
        private PersonalizePageViewModel _viewModel;

        public EdgeDownloadPathRule(PersonalizePageViewModel viewModel)
        {
            _viewModel = viewModel;
        }

        public override System.Windows.Controls.ValidationResult Validate(object value, CultureInfo cultureInfo)
        {
            String path = value as string;
            var info = new ValidationInfo();

            // Blank or whitespace-only text is valid, so the setting falls back to its initial
            // value when saved.
            if (path == null || path.Equals(string.Empty) || string.IsNullOrEmpty(path.Trim()))
            {
                return new System.Windows.Controls.ValidationResult(true, info);
            }

            try
            {
                var expanded = System.Environment.ExpandEnvironmentVariables(path);
                DirectoryInfo di = new DirectoryInfo(expanded);
                // A relative or non-canonical path normalises to a different FullName and is
                // rejected. For example, "Downloads" becomes a full path under the current
                // directory.
                var hasBeenExpanded = expanded != di.FullName;
                if (!di.Attributes.HasFlag(FileAttributes.Directory) || di.Parent == null || hasBeenExpanded)
                {
                    info.Messages.Add(new Message(MessageType.Error, Translation.Get(NwbcTextID.SH_USER_CONFIG_DIR_NAME_INVALID)));
                    return new System.Windows.Controls.ValidationResult(false, info);
                }
                else if (!di.Exists)
                {
                    info.Messages.Add(new Message(MessageType.Error, Translation.Get(NwbcTextID.SH_USER_CONFIG_DIR_NOT_EXISTS)));
                    return new System.Windows.Controls.ValidationResult(false, info);
                }
                else
                {
                    // Listing the files makes an unreadable folder throw
                    // UnauthorizedAccessException, which is reported below as access denied.
                    _ = di.GetFiles();
                }
                if(expanded != path)
                {
                    // For example, the input %USERPROFILE%\Downloads is replaced in the view model
                    // by its expanded form.
                    _viewModel.EdgeDownloadLocation.ValueWrapper.Value = expanded;
                }
            }
            catch (System.UnauthorizedAccessException)
            {
                info.Messages.Add(new Message(MessageType.Error, Translation.Get(NwbcTextID.SH_DIR_ACCESS_DENIED)));
                return new System.Windows.Controls.ValidationResult(false, info);
            }
            catch (System.Exception)
            {
                // Any other failure, such as illegal path characters, is shown as an invalid name.
                info.Messages.Add(new Message(MessageType.Error, Translation.Get(NwbcTextID.SH_USER_CONFIG_DIR_NAME_INVALID)));
                return new System.Windows.Controls.ValidationResult(false, info);
            }

            return new System.Windows.Controls.ValidationResult(true, info);
        }
    }
}
