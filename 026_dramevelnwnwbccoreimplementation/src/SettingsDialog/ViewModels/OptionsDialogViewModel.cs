using System;
using System.Collections.Generic;
using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.core.implementation.MVVM;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels
{
   /// <summary>
   /// ViewModel for the options dialog
   /// </summary>
   class OptionsDialogViewModel : ViewModel
   {
      /// <summary>
      /// Apply button text
      /// </summary>
      private String APPLY;

      /// <summary>
      /// OK button text
      /// </summary>
      private String OK;

      /// <summary>
      /// Cancel button text
      /// </summary>
      private String CANCEL;

      /// <summary>
      /// Discard button text
      /// </summary>
      private String DISCARD;

      /// <summary>
      /// Left for derived dialogs to create; the accessors below return null until a subclass
      /// assigns them.
      /// </summary>
      protected CommandModel _okCommand;
      protected CommandModel _cancelCommand;
      protected CommandModel _applyCommand;

      /// <summary>
      /// The current dialog title
      /// </summary>
      private String _title;

      /// <summary>
      /// The ID of the current title
      /// </summary>
      private NwbcTextID _titleID;

      /// <summary>
      /// Updates UI texts (title, buttons) with a new language
      /// </summary>
      internal virtual void TranslateTexts()
      {
         // apply translated texts 
         Apply = Translation.Get(NwbcTextID.SH_APPLY_BUTTON);
         // Each setter raises PropertyChanged, so bound buttons update at once when the language
         // changes.
         Ok = Translation.Get(NwbcTextID.SH_OK_BUTTON);
         Cancel = Translation.Get(NwbcTextID.SH_CANCEL_BUTTON);
         Discard = Translation.Get(NwbcTextID.SH_DISCARD_BUTTON);
         // Re-reads the title from the stored ID, so TitleTxtID must have been set first for the
         // title to follow the language.
         Title = Translation.Get(_titleID);
      }

      /// <summary>
      /// Stores config models that have been modified
      /// </summary>
      protected List<ConfigurationPropertyDataModel> _dirtyConfigModels = new List<ConfigurationPropertyDataModel>();

      /// <summary>
      /// Stores config models that are registered for the current config
      /// </summary>
      protected List<ConfigurationPropertyDataModel> _configModels = new List<ConfigurationPropertyDataModel>();

      /// <summary>
      /// Stores all invalid config models
      /// </summary>
      protected List<ConfigurationPropertyDataModel> _inavlidConfigModels = new List<ConfigurationPropertyDataModel>();

      /// <summary>
      /// Constructor. 
      /// </summary>
      public OptionsDialogViewModel()
      {
         // Fields are set directly so no PropertyChanged is raised before a view is bound;
         // TranslateTexts uses the properties to refresh a bound view.
         APPLY = Translation.Get(NwbcTextID.SH_APPLY_BUTTON);
         OK = Translation.Get(NwbcTextID.SH_OK_BUTTON);
         CANCEL = Translation.Get(NwbcTextID.SH_CANCEL_BUTTON);
         DISCARD = Translation.Get(NwbcTextID.SH_DISCARD_BUTTON);
      }

      public CommandModel OkCommandModel
      {
         get { return _okCommand; }
      }

      public CommandModel CancelCommandModel
      {
         get { return _cancelCommand; }
      }

      public CommandModel ApplyCommandModel
      {
         get { return _applyCommand; }
      }

      /// <summary>
      /// Subscribe to events of a specific config model. The config model itself
      /// is checked for validity. For generic config models: if a subsequent 
      /// consumer is invalid, the data is set as invalid althought it may be
      /// subsequently correct. 
      /// </summary>
      /// <param name="configmodel">config model to register</param>
      protected void RegisterConfigModel(ConfigurationPropertyDataModel configmodel)
      {
         _configModels.Add(configmodel);
         // The lambda captures configmodel, so each registration adds its own handler;
         // unregistering removes the model from the lists but does not detach these handlers.
         configmodel.DirtyChanged += () =>
         {
            // The Contains check guards only the removal; the add happens on every DirtyChanged
            // event that reports dirty.
            if (configmodel.IsDirty)
            {
               _dirtyConfigModels.Add(configmodel);
            }
            else if (_dirtyConfigModels.Contains(configmodel))
            {
               _dirtyConfigModels.Remove(configmodel);
            }
         };
         configmodel.ValidChanged += () =>
         {
            // Validity is read from ValueWrapper.IsValid here, while PersistConfiguration checks
            // config.IsValid.
            if (!configmodel.ValueWrapper.IsValid)
            {
               _inavlidConfigModels.Add(configmodel);
            }
            else
            {
               if (_inavlidConfigModels.Contains(configmodel))
               {
                  _inavlidConfigModels.Remove(configmodel);
               }
            }
         };
      }

      /// <summary>
      /// Unregister config model for the specific config model
      /// </summary>
      /// <param name="configmodel">config model to unregister</param>
      protected void UnRegisterConfigModel(ConfigurationPropertyDataModel configmodel)
      {
         // List.Remove returns false for an absent item, so this works whether or not the model
         // was dirty or invalid.
         _configModels.Remove(configmodel);
         _dirtyConfigModels.Remove(configmodel);
         _inavlidConfigModels.Remove(configmodel);
      }

      /// <summary>
      /// Check if all config models are valid
      /// </summary>
      internal bool IsValid
      {
         // An empty invalid list counts as valid, so a dialog with no registered models is always
         // valid.
         get { return _inavlidConfigModels.Count == 0; }
      }

      /// <summary>
      /// Check if the view model has dirty data
      /// </summary>
      internal virtual bool IsDirty
      {
         // Dirtiness comes only from the tracked list; derived classes may override this to add
         // their own state.
         get { return _dirtyConfigModels.Count> 0; }
      }

      /// <summary>
      /// Sets or gets the title of the dialog
      /// </summary>
      internal String Title
      {
         get { return _title; }
         set
         {
            _title = value;
            SendPropertyChanged("Title");
         }
      }

      /// <summary>
      /// Sets or gets the text ID of the dialog title
      /// </summary>
      internal NwbcTextID TitleTxtID
      {
         get { return _titleID; }
         set
         {
            _titleID = value;
            // Setting the ID also refreshes the translated title and raises its PropertyChanged.
            Title = Translation.Get(_titleID);
         }
      }
      public String Apply
      {
         get { return APPLY; }
         set
         {
            APPLY = value;
            SendPropertyChanged("Apply");
         }
      }

      public String Ok
      {
         get { return OK; }
         set
         {
            OK = value;
            SendPropertyChanged("Ok");
         }
      }

      public String Cancel
      {
         get { return CANCEL; }
         set
         {
            CANCEL = value;
            SendPropertyChanged("Cancel");
         }
      }

      public String Discard
      {
         get { return DISCARD; }
         set
         {
            DISCARD = value;
            SendPropertyChanged("Discard");
         }
      }

      /// <summary>
      /// Stores the configuration. 
      /// </summary>
      /// <remarks>
      /// Virtual because the corresponding save dialog changes depending on the chosen configuration
      /// </remarks>
      internal virtual void PersistConfiguration()
      {
         if (IsDirty)
         {
            //Make a copy of dirty items here because a threading issue that may alter the collection in the background
            //An enumeration was already in progress related to the PersistData() call
            List<ConfigurationPropertyDataModel> configs = new List<ConfigurationPropertyDataModel>(_dirtyConfigModels);
            foreach (ConfigurationPropertyDataModel config in configs)
            {
               if (config.IsValid)
               {
                  config.Persist();
               }
            }
            // Save runs even when every dirty entry was invalid and nothing was persisted above.
            try
            {
               NwbcConfiguration.Instance.Save();
            }
            catch (InvalidFileAccessException exception)
            {
               // The OK text is passed both as the default button and as the only button, so the
               // dialog offers a single choice.
               String okButtonText = Translation.Get(NwbcTextID.SH_OK_BUTTON);
               MessageDialog.Show(
                  new MessageDialog.Form(
                     Translation.Get(NwbcTextID.SH_APP_UNEXPECTED_ERROR_TITLE),
                     exception.Message,
                     MessageDialogCanvas.Icon.Error,
                     okButtonText,
                     okButtonText)
                  );
            }
         }
      }

      /// <summary>
      /// displays a warning dialog with the specified ID and the buttons to include
      /// </summary>
      /// <returns>the button text of the button that was pressed</returns>
      /// <param name="titleID">the text ID of the message to show on the dialog and also the unique identifier for the dialog</param>
      /// <param name="defaultButton">the name of the default selected button</param>
      /// <param name="buttons">the buttons to include</param>
      internal String ShowWarning(NwbcTextID titleID, String defaultButton, params String[] buttons)
      {
         String appName = Translation.Get(NwbcTextID.SH_SETTINGS_TITLE);
         // An unmatched titleID leaves title and message empty, and the dialog is still shown.
         String message = "";
         String title = "";
         if (titleID == NwbcTextID.SH_CONFIRM_WINDOW_CLOSE_TITLE)
         {
            // The settings title is inserted into the close-confirmation text as the application
            // name.
            message = Translation.Get(NwbcTextID.SH_SINGLE_WINDOW_DIRTY, appName);
            title = Translation.Get(NwbcTextID.SH_CONFIRM_WINDOW_CLOSE_TITLE);
         }
         else if (titleID == NwbcTextID.SH_MANDATORY_FIELDS_TITLE)
         {
            message = Translation.Get(NwbcTextID.SH_CONFIG_MANDATORY_FIELDS);
            title = Translation.Get(NwbcTextID.SH_MANDATORY_FIELDS_TITLE);
         }
         else if (titleID == NwbcTextID.SH_UNSAVED_DATA_TITLE)
         {
            title = Translation.Get(NwbcTextID.SH_UNSAVED_DATA_TITLE);
            message = Translation.Get(NwbcTextID.SH_CONFIG_CONFIRM);
         }
         else if (titleID == NwbcTextID.SH_CONFIRM_DELETE_TITLE)
         {
            message = Translation.Get(NwbcTextID.SH_CONFIRM_DELETE_QUESTION);
            title = Translation.Get(NwbcTextID.SH_CONFIRM_DELETE_TITLE);
         }
         else if (titleID == NwbcTextID.SH_INPUT_INVALID_TITLE)
         {
            message = Translation.Get(NwbcTextID.SH_INPUT_INVALID_TEXT);
            title = Translation.Get(NwbcTextID.SH_INPUT_INVALID_TITLE);
         }

         // The returned value is the text of the pressed button, so callers compare it against Ok,
         // Cancel, Apply or Discard.
         return MessageDialog.Show(
            new MessageDialog.Form
            (
               title, message, MessageDialogCanvas.Icon.Warning, defaultButton, buttons
            ));
      }

      /// <summary>
      /// Verifies if the NWBC config file is accessible
      /// </summary>
      internal void VerifyConfigFileIsAccessible()
      {
         String errorMessage;
         // IsConfigFileAccessible fills errorMessage, which is shown unchanged as the dialog body
         // when the file is not accessible.
         if (!NwbcConfiguration.Instance.IsConfigFileAccessible(out errorMessage))
         {
            String errorTitle = Translation.Get(NwbcTextID.SH_APP_UNEXPECTED_ERROR_TITLE);
            String okButtonText = Translation.Get(NwbcTextID.SH_OK_BUTTON);
            // The dialog is only informational; the method returns nothing, so callers cannot tell
            // whether the check failed.
            MessageDialog.Show(
               new MessageDialog.Form(
                  errorTitle,
                  errorMessage,
                  MessageDialogCanvas.Icon.Error,
                  okButtonText,
                  okButtonText)
               );
         }
      }

      /// <summary>
      /// Empty here; derived dialogs override to enable or disable their commands.
      /// </summary>
      internal override void DeactivateCommands()
      {
      }

      internal override void ActivateCommands()
      {
      }
   }
}
