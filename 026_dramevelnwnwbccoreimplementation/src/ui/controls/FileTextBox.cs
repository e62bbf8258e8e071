using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// A textbox combined with a button on the right side, which opens a file select dialog when clicked
    /// on the button.
    /// </summary>
    public class FileTextBox : TextBox
    {
        /// <summary>
        /// Defines the dependency property of <see cref="FileType"/>.
        /// </summary>
        public static readonly DependencyProperty FileTypeProperty =
            DependencyProperty.Register("FileType", typeof(FileTypes),
            typeof(FileTextBox), new UIPropertyMetadata(FileTypes.ALL));

        /// <summary>
        /// Defines the dependency property of <see cref="ButtonDescription"/>.
        /// </summary>
        public static readonly DependencyProperty ButtonDescriptionProperty =
            DependencyProperty.Register("ButtonDescription", typeof(string),
            typeof(FileTextBox), new UIPropertyMetadata(""));

        /// <summary>
        /// The supported file types.
        /// </summary>
        public enum FileTypes { ALL, XML, FOLDER };

        /// <summary>
        /// This property holds the type of the file requester. The default is <see cref="FileTypes.ALL"/>.
        /// </summary>
        public FileTypes FileType
        {
            get { return (FileTypes)GetValue(FileTypeProperty); }
            set { SetValue(FileTypeProperty, value); }
        }

        /// <summary>
        /// The accessibility description of the select file dialog button. If this is not set,
        /// no accessibility description is provided for the button.
        /// </summary>
        public string ButtonDescription
        {
            get { return (string)GetValue(ButtonDescriptionProperty); }
            set { SetValue(ButtonDescriptionProperty, value); }
        }

        /// <summary>
        /// The constructor.
        /// </summary>
        public FileTextBox()
            : base()
        {
            // The button is a template part, so it is looked up once the control has loaded. A
            // template without "_fileChooserButton" leaves a plain text box.
            Button hookedButton = null;
            Loaded += new RoutedEventHandler(
                delegate(object sender, RoutedEventArgs e)
                {
                    object button = Template.FindName("_fileChooserButton", this);
                    Button fileChooserButton = button as Button;
                    if (fileChooserButton != null && fileChooserButton != hookedButton)
                    {
                        hookedButton = fileChooserButton;
                        // Preview events are used because the button handles its own mouse events.
                        // The mouse opens the picker on release, and the keyboard on Space key up.
                        fileChooserButton.PreviewMouseLeftButtonUp +=
                            new MouseButtonEventHandler(delegate(object btnsender, MouseButtonEventArgs me) { ShowDialog(); });

                        fileChooserButton.PreviewKeyUp += new KeyEventHandler(delegate(object keySender, KeyEventArgs ke)
                        {
                            if (ke.Key == Key.Space)
                            {
                                ShowDialog();
                            }
                        });
                    }
                }
            );
        }

        private void ShowDialog()
        {
            // WPF offers no folder picker, so FOLDER uses the Windows Forms dialog. ALL and XML
            // use the file dialog.
            if (FileType == FileTypes.FOLDER)
            {
                ShowFolderBrowserDialog();
            }
            else
            {
                ShowFileDialog();
            }
        }

        /// <summary>
        /// This function shows the file select dialog
        /// </summary>
        internal void ShowFileDialog()
        {
            Microsoft.Win32.OpenFileDialog fileDialog = new Microsoft.Win32.OpenFileDialog();
            fileDialog.Multiselect = false;

            // ALL sets no filter, so every file is listed.
            if (FileType == FileTypes.XML)
            {
                fileDialog.DefaultExt = ".xml";
                fileDialog.Filter = translation.api.Translation.Get(translation.api.NwbcTextID.SH_XML_DOCUMENT_FILTER);
            }

            try
            {
                // The dialog starts in the current text's folder only if the text names an
                // existing file. An empty or malformed path makes FileInfo throw, and the dialog
                // then opens at its default folder.
                FileInfo currentValue = new FileInfo(Text);

                if (currentValue.Exists)
                {
                    fileDialog.InitialDirectory = currentValue.DirectoryName;
                }
            }
            catch (Exception)
            {
                // ignore
            }

            bool? enteredOK = fileDialog.ShowDialog();

            // ShowDialog returns a nullable result. Only an explicit true replaces the text, so
            // cancelling keeps it.
            if (enteredOK == true)
            {
                string fileName = fileDialog.FileName;
                Text = fileName;
            }
        }

        internal void ShowFolderBrowserDialog()
        {
            System.Windows.Forms.FolderBrowserDialog dialog = new System.Windows.Forms.FolderBrowserDialog();
            // Only existing folders can be chosen.
            dialog.ShowNewFolderButton = false;

            try
            {
                DirectoryInfo currentValue = new DirectoryInfo(Text);

                // An existing folder in the text is preselected. An empty or invalid path leaves
                // the dialog's default.
                if (currentValue.Exists)
                {
                    dialog.SelectedPath = currentValue.FullName;
                }
            }
            catch (Exception)
            {
                // nothing - we just won't select the folder
            }

            System.Windows.Forms.DialogResult result = dialog.ShowDialog();

            if (result == System.Windows.Forms.DialogResult.OK)
            {
                String folder = dialog.SelectedPath;
                Text = folder;
            }
        }
    }
}
