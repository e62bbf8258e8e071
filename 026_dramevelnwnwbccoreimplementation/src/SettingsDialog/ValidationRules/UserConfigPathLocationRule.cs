/*
 * Validates the user configuration directory. Blank input, a path that names a file, and any path
 * that makes DirectoryInfo or its attributes throw are errors. A path that gets past the directory
 * test but does not exist passes with a warning.
 */
using System;
using System.Globalization;
using System.IO;
using System.Windows.Controls;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules
{
    /* >>>Code_Only_NWBC<<< */
    internal class UserConfigPathLocationRule : ValidationRule
    {
        public override ValidationResult Validate(object value, CultureInfo cultureInfo)
        {
            string directoryName = value as string;
            ValidationInfo valInfo = new ValidationInfo();
            if (directoryName == null || directoryName.Equals(String.Empty) || String.IsNullOrEmpty(directoryName.Trim()))
            {
                valInfo.Messages.Add(new Message(MessageType.Error, Translation.Get(NwbcTextID.SH_USER_CONFIG_DIR_NAME_EMPTY)));
                return new ValidationResult(false, valInfo);
            }

            try
            {
                DirectoryInfo directoryInfo = new DirectoryInfo(directoryName);
                // A path naming an existing file rather than a directory fails here with the
                // invalid-name message.
                if (!directoryInfo.Attributes.HasFlag(FileAttributes.Directory))
                {
                    valInfo.Messages.Add(new Message(MessageType.Error, Translation.Get(NwbcTextID.SH_USER_CONFIG_DIR_NAME_INVALID)));
                    return new ValidationResult(false, valInfo);
                }
                if (!directoryInfo.Exists)
                {
                    valInfo.Messages.Add(new Message(MessageType.Warning, Translation.Get(NwbcTextID.SH_USER_CONFIG_DIR_NOT_EXISTS)));
                    // Still valid, since a missing directory only draws a warning.
                    return new ValidationResult(true, valInfo);
                }
            }
            catch (Exception)
            {
                // Exceptions from building DirectoryInfo or reading its attributes all end as this
                // same invalid-name error.
                valInfo.Messages.Add(new Message(MessageType.Error, Translation.Get(NwbcTextID.SH_USER_CONFIG_DIR_NAME_INVALID)));
                return new ValidationResult(false, valInfo);
            }
            return new ValidationResult(true, valInfo);
        }
    }
}
