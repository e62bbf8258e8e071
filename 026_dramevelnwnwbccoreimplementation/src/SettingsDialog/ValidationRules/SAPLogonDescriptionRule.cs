using System.Globalization;
using System.Windows.Controls;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules
{
  /// <summary>
  /// Rule for checking the description of the connection, type SAP Logon.
  /// </summary>
  class SAPLogonDescriptionRule : ValidationRule
  {
    /// <summary>
    /// Always accepts the value; adds information and warning messages if a description is given
    /// </summary>
    /// <param name="value">The value to check</param>
    /// <param name="cultureInfo">The culture of the value</param>
    /// <returns>ValidationResult object with information about whether the value is valid or contains an error</returns>
    public override ValidationResult Validate(object value, CultureInfo cultureInfo)
    {
      bool isValid = false;
      ValidationInfo vInfo = new ValidationInfo();
      string curValue = value as string;
      // An empty description is valid and gets no messages.
      if ((curValue == null) || (curValue.Equals(string.Empty)))
      {
        isValid = true;
      }
      else
      {
        // A description is never rejected. It only adds one information message and then two
        // warnings, in that order, at positions 0 to 2.
        isValid = true;
        vInfo.Messages.Insert(0, new Message(MessageType.Information, Translation.Get(NwbcTextID.SH_INFO_SAPLOGON)));
        vInfo.Messages.Insert(1, new Message(MessageType.Warning,     Translation.Get(NwbcTextID.SH_WARNING_SAPLOGON_OPT)));
        vInfo.Messages.Insert(2, new Message(MessageType.Warning,     Translation.Get(NwbcTextID.SH_WARNING_SAPLOGON_MATCHING)));
      }
      
      return new ValidationResult(isValid, vInfo);
    }
  }
}
