/*
 * Validates a connection name: it must not be blank and must not match the name of another
 * landscape service, where a match is told apart from the service being edited by GUID.
 */
using System;
using System.Globalization;
using System.Windows.Controls;
using dramevel.nw.nwbc.config.ServiceLandscape;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules
{
    /* >>>Code_Only_NWBC<<< */
    internal class NwbcConnectionNameRule : ValidationRule
    {
        NwbcConnectionViewModel _viewModel;

        public NwbcConnectionNameRule(NwbcConnectionViewModel viewModel)
        {
            _viewModel = viewModel;
        }

        public override ValidationResult Validate(object value, CultureInfo cultureInfo)
        {
            string name = value as string;
            if (name == null || name.Equals(String.Empty) || String.IsNullOrEmpty(name.Trim()))
            {
                ValidationInfo valInfo = new ValidationInfo();
                valInfo.Messages.Add(new Message(MessageType.Error, Translation.Get(NwbcTextID.SH_CONNECTION_NAME_EMPTY)));
                return new ValidationResult(false, valInfo);
            }

            var foundService = Landscape.Instance.GetServiceByName(name);
            // Finding the edited service itself is not a clash: saving "DEV" unchanged finds its
            // own GUID and passes, and only a different GUID under the same name fails.
            if(foundService != null && foundService.GUID != _viewModel.Connection.LandscapeService.GUID)
            {
                ValidationInfo valInfo = new ValidationInfo();
                valInfo.Messages.Add(new Message(MessageType.Error, Translation.Get(NwbcTextID.SH_SAME_ITEM_EXISTS)));
                return new ValidationResult(false, valInfo);
            }

            // Success carries no ValidationInfo, unlike the failures above.
            return new ValidationResult(true, null);
        }
    }
}
