using System;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Windows.Controls;
using dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ValidationRules
{
    /// <summary>
    /// Rule for checking the name of the new connection.
    /// </summary>
    internal class ConnectionNameRule : ValidationRule
    {
      private ConnectionsPageViewModel _viewmodel;

      public ConnectionNameRule(ConnectionsPageViewModel viewmodel)
      {
        _viewmodel = viewmodel;
      }

      /// <summary>
      /// Validates the passed value if the value is empty or a value with the same is already in use
      /// </summary>
      /// <param name="value">The value to check for validity</param>
      /// <param name="cultureInfo">The culture of the value</param>
      /// <returns>ValidationResult object with information about whether the value is valid or contains an error</returns>
      public override ValidationResult Validate(Object value, CultureInfo cultureInfo)
      {
        try
        {
          string curValue = value as string;
          ObservableCollection<ConnectionEntryView> al = _viewmodel.Connections;

          ValidationResult result = null;
          // A null, empty or whitespace-only name gives an error here, but the duplicate check
          // below still runs and can replace this result.
          if ((curValue == null) || (curValue.Equals(String.Empty) || string.IsNullOrEmpty(curValue.Trim())))
          {
            ValidationInfo valInfo = new ValidationInfo();
            valInfo.Messages.Add(new Message(MessageType.Error, Translation.Get(NwbcTextID.SH_CONNECTION_NAME_EMPTY)));

            result = new ValidationResult(false, valInfo);
          }



          // The duplicate check compares names exactly and case-sensitively, and it skips the
          // entry being edited so that a name never clashes with itself.
          foreach (ConnectionEntryView ce in al)
          {
            // A null curValue never matches here, so the empty-name error is kept for null input.
            if (ce != _viewmodel.SelectedConnection && ce.Name.ValueWrapper.Value.ToString().Equals(curValue))
            {
              ValidationInfo valInfo = new ValidationInfo();
              valInfo.Messages.Add(new Message(MessageType.Error, Translation.Get(NwbcTextID.SH_SAME_ITEM_EXISTS)));

              result = new ValidationResult(false, valInfo);
              break;
            }
          }

          // This runs on every validation, whatever the result, so that all other entries get
          // their valid flag updated after this edit.
          CheckAllAgain();


          // A null result means neither check failed.
          return result ?? new ValidationResult(true, null);
        }
        catch (Exception e)
        {
          DebugUtil.IgnoreException(e, "Failed to validate: value");
        }
        // Reached only when an exception was caught; the value is then reported as invalid with no
        // message.
        return new ValidationResult(false, null);
      }

      /// <summary>
      /// Sets IsValid on every connection by pairwise name comparison, which costs O(n²). An entry
      /// that shares its name with another is marked invalid only when its name is editable, while
      /// an entry with a unique name is always marked valid.
      /// </summary>
      private void CheckAllAgain()
      {
        ObservableCollection<ConnectionEntryView> list = _viewmodel.Connections;

        foreach (ConnectionEntryView conEntry in list)
        {
          bool found = false;
          foreach (ConnectionEntryView compareEntry in list)
          {
            if (conEntry != compareEntry && conEntry.Name.ValueWrapper.Value.ToString().Equals(compareEntry.Name.ValueWrapper.Value.ToString()))
            {
              if (conEntry.Name.IsReadOnly == false)
              {
                conEntry.Name.IsValid = false;
              }
              found = true;
              break;
            }
          }
          if (found == false)
          {
            conEntry.Name.IsValid = true;
          }
        }
      }
    }
}
