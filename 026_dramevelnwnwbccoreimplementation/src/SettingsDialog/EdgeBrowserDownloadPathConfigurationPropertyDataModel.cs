/*
 * Holds the custom Edge download folder setting, seeded through Init with the browser factory's
 * default download path, and writes the edited value back to the stored setting when Persist runs
 * with a setting present and a valid value.
 */
using System.Windows.Controls;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog
{
    /// <summary>
    /// Browser setting application path for Custom Edge Location.
    /// </summary>
    internal class EdgeBrowserDownloadPathConfigurationPropertyDataModel : ConfigurationPropertyDataModel
    {
        public EdgeBrowserDownloadPathConfigurationPropertyDataModel(CfgEnums propertyId, ValidationRule rule) : base(propertyId, rule, false)
        {
            Init(canvas.browser.BrowserFactory.Instance.DefaultDownloadpath);
        }

        internal override void Persist()
        {
            if (_setting != null && 
                IsValid)
            {
                // An empty entry, which the validation rule accepts, falls back to InitialValue in
                // both the stored setting and the field.
                if (!(ValueWrapper.Value as string).IsSet())
                {
                    _setting.Value = ValueWrapper.InitialValue;
                    ValueWrapper.Value = ValueWrapper.InitialValue;
                }
                else
                {
                    _setting.Value = ValueWrapper.Value;
                }
                
                // Syncing the shadow value and clearing IsDirty make the saved value the new
                // baseline that later edits are compared against.
                ValueWrapper.ShadowValue = ValueWrapper.Value;
                ValueWrapper.NotifyPossibleChanges();
                _shadowWrapper = ValueWrapper;
                IsDirty = false;
            }
        }
    }
}
