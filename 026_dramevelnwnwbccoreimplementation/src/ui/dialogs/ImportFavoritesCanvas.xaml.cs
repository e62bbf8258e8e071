/*
 * Backs the import-favorites dialog with bindable properties for the user, target folder, source
 * file and a web-favorites flag, plus translated label texts. The constructor fills the labels and
 * the default folder, then sets the user, then builds the component. Validation runs through
 * IDataErrorInfo: WPF asks the indexer for each property, Validate checks User and Path and
 * records failures in a shared set. It enables the enclosing popup's OK button only while that set
 * is empty.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using dramevel.nw.nwbc.core.implementation.ui.controls;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.ui.dialogs
{
    /// <summary>
    /// Canvas for importing favorites.
    /// </summary>
    public partial class ImportFavoritesCanvas : UserControl, INotifyPropertyChanged, IDataErrorInfo
    {
        private string user = "";

        private string importFolder = "";
        private string path = "";

        private bool includeWebFavs = true;

        private string _errorMessage = string.Empty;
        /// <summary>
        /// Names of properties whose last validation failed, shared by all Validate calls, so one
        /// property turning valid does not re-enable OK while another still fails.
        /// </summary>
        private HashSet<string> _invalidProperties = new HashSet<string>();

        public string User
        {
            get
            {
                return user;
            }
            set
            {
                user = value;
                OnPropertyChanged("User");
            }
        }

        public string ImportFolder
        {
            get
            {
                return importFolder;
            }
            set
            {
                importFolder = value;
                OnPropertyChanged("Path");
            }
        }

        public string Path
        {
            get
            {
                return path;
            }
            set
            {
                path = value;
                OnPropertyChanged("Path");
            }
        }

        public bool IncludeWebFavs
        {
            set
            {
                includeWebFavs = value;
                OnPropertyChanged("IncludeWebFavs");
            }
            get
            {
                return includeWebFavs;
            }
        }

        public string IncludeWebFavsLabel
        {
            set;
            get;
        }

        public string PathLabel
        {
            set;
            get;
        }

        public string PathButtonDescription
        {
            set;
            get;
        }

        public string UserLabel
        {
            set;
            get;
        }

        public string ImportFolderLabel
        {
            set;
            get;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null) PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        public ImportFavoritesCanvas(string logonUser)
        {
            // The label properties raise no change notification, so they are filled here, before
            // InitializeComponent, and already hold their text when the component is set up.
            TranslateTexts();

            User = logonUser;

            InitializeComponent();
        }

        private void TranslateTexts()
        {
            using (new Footprint())
            {
                UserLabel = Translation.Get(NwbcTextID.SH_IMPORT_USER);
                ImportFolderLabel = Translation.Get(NwbcTextID.SH_IMPORT_FOLDER);
                PathLabel = Translation.Get(NwbcTextID.SH_IMPORT_SOURCE);
                IncludeWebFavsLabel = Translation.Get(NwbcTextID.SH_EXPORT_INCLUDE_WEB_FAVS);
                PathButtonDescription = Translation.Get(NwbcTextID.SH_IMPORT_SOURCE_HINT);
                ImportFolder = Translation.Get(NwbcTextID.SH_IMPORT_FOLDER_DEFAULT);
            }
        }

        public string Error
        {
            get { return _errorMessage; }
        }

        public string this[string columnName]
        {
            get
            {
                return Validate(columnName);
            }
        }

        /// <summary>
        /// Each call first drops the property from the invalid set and re-adds it only if the check
        /// fails, so the set reflects the current state. Example: a Path of "C:\a.zip" that does
        /// not exist yields the invalid-archive text and keeps OK disabled. Once a file exists at
        /// Path, the call removes the entry and returns an empty string. Properties other than User
        /// and Path always return an empty string but still refresh the button.
        /// </summary>
        private string Validate(string propertyName)
        {
            string validationError = string.Empty;
            // Error reports only the message from the most recent call, whichever property that
            // was.
            _errorMessage = string.Empty;

            if (_invalidProperties.Contains(propertyName))
            {
                _invalidProperties.Remove(propertyName);
            }
            if (propertyName == "User")
            {
                if (User == null || User.Trim().Length == 0)
                {
                    _errorMessage = validationError = Translation.Get(NwbcTextID.SH_IMPORT_INVALID_USER);
                    _invalidProperties.Add(propertyName);
                }
            }
            if (propertyName == "Path")
            {
                if (Path == null || Path.Trim().Length == 0 || !File.Exists(Path))
                {
                    _errorMessage = validationError = Translation.Get(NwbcTextID.SH_IMPORT_INVALID_ARCHIVE);
                    _invalidProperties.Add(propertyName);
                }
            }
            // Before the control sits inside a PopupWindow this is null and the button state is
            // left alone; the OK button is found by its translated caption.
            PopupWindow window = UiUtil.VisualAncestor<PopupWindow>(this);
            if(window != null)
            {
                window.SetButtonEnabled(Translation.Get(NwbcTextID.SH_OK_BUTTON), _invalidProperties.Count == 0);
            }
            return validationError;
        }
    }
}
