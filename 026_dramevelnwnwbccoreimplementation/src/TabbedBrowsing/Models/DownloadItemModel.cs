/*
 * Backs one entry in the downloads list. DownloadItemModel wraps a BrowserDownloadItem, exposes
 * its name, icon, status and progress to bindings, and owns four commands that act on it. Each
 * command reads the shared _downloadItem flags IsComplete and IsCancelled in OnQueryEnabled: open
 * and open-folder are enabled once the download completes, cancel only while it is neither
 * complete nor cancelled, and remove once it is either. The commands are built and activated in
 * the constructor. RemoveDownloadItemCommand deactivates them and drops the model from
 * DownloadsViewModel.DownloadItems. Translated labels are refreshed through Translation's refill
 * events.
 */
using System.Windows.Input;
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.model.api.runtime;
using System.Windows.Media;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.util;
using System;
using dramevel.nw.nwbc.util.win32;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels;
using System.IO;
using System.Windows;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.sapgui_com.api;

namespace dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Models
{
    public class DownloadItemModel : dramevel.nw.nwbc.core.implementation.MVVM.DataModel
    {

        /// <summary>
        /// Internal so the four commands below can read its flags, path and file name directly.
        /// </summary>
        internal BrowserDownloadItem _downloadItem = null;
        private string _status;
        private DownloadsViewModel _viewModel;
        private OpenDownloadItemCommand _openDownloadItemCommand;
        private OpenDownloadFolderCommand _openDownloadFolderCommand;
        private RemoveDownloadItemCommand _removeDownloadItemCommand;
        private CancelDownloadCommand _cancelDownloadCommand;
        private long _progressValue;
        private bool _downloadActive;
        private bool _downloadComplete;

        public string FileName { get; set; }
        /// <summary>
        /// Computed afresh on each read from FileName through CoreUiUtil and the ToImageSource
        /// extension; nothing is cached.
        /// </summary>
        public ImageSource FileIcon
        {
            get
            {
                return CoreUiUtil
                    .GetFileIcon(this.FileName)
                    .ToImageSource();
            }
        }
        public string FilePath { get; set; }

        /// <summary>
        /// Status, ProgressValue, DownloadActive and DownloadComplete raise PropertyChanged on
        /// every set, even when the value is unchanged.
        /// </summary>
        public string Status { get
            {
                return _status;
            }
            set
            {
                _status = value;
                SendPropertyChanged("Status");
            }
        }

        public OpenDownloadItemCommand OpenDownloadItem
        {
            get
            {
                return this._openDownloadItemCommand;
            }
        }

        public OpenDownloadFolderCommand OpenDownloadFolder
        {
            get
            {
                return this._openDownloadFolderCommand;
            }
        }

        public RemoveDownloadItemCommand RemoveDownloadItem
        {
            get
            {
                return this._removeDownloadItemCommand;
            }
        }

        public CancelDownloadCommand CancelDownload
        {
            get
            {
                return this._cancelDownloadCommand;
            }
        }

        /// <summary>
        /// Initial values for the command labels; TranslateTexts reloads them when
        /// Translation.Refilled fires.
        /// </summary>
        private String DOWNLOADBAR_CANCEL = Translation.Get(NwbcTextID.TXT_CHROME_DOWNLOADBAR_CANCEL);
        private String DOWNLOADBAR_OPEN = Translation.Get(NwbcTextID.TXT_CHROME_DOWNLOADBAR_OPEN);
        private String DOWNLOADBAR_OPENFOLDER = Translation.Get(NwbcTextID.TXT_CHROME_DOWNLOADBAR_OPENFOLDER);
        private String DOWNLOADBAR_REMOVE = Translation.Get(NwbcTextID.TXT_CHROME_DOWNLOADBAR_REMOVE);

        /// <summary>
        /// The file name is copied once here. A null download leaves FileName unset, but the
        /// commands are still created.
        /// </summary>
        public DownloadItemModel(DownloadsViewModel viewModel, BrowserDownloadItem download)
        {
            this._viewModel = viewModel;
            this._downloadItem = download;
            if(null != _downloadItem)
            {
                this.FileName = _downloadItem.FileName;
            }
            this.InitCommands();
        }

        private void TranslateTexts()
        {
            DOWNLOADBAR_CANCEL = Translation.Get(NwbcTextID.TXT_CHROME_DOWNLOADBAR_CANCEL);
            DOWNLOADBAR_OPEN = Translation.Get(NwbcTextID.TXT_CHROME_DOWNLOADBAR_OPEN);
            DOWNLOADBAR_OPENFOLDER = Translation.Get(NwbcTextID.TXT_CHROME_DOWNLOADBAR_OPENFOLDER);
            DOWNLOADBAR_REMOVE = Translation.Get(NwbcTextID.TXT_CHROME_DOWNLOADBAR_REMOVE);
        }

        private void InitCommands()
        {
            // Labels are loaded before the commands are built because each command takes its
            // description as a constructor argument.
            TranslateTexts();
            // This subscription is removed in DeactivateCommands, which RemoveDownloadItemCommand
            // calls when the entry leaves the list.
            Translation.Refilled += TranslateTexts;
            _openDownloadItemCommand = new OpenDownloadItemCommand(DOWNLOADBAR_OPEN, this);
            _openDownloadFolderCommand = new OpenDownloadFolderCommand(DOWNLOADBAR_OPENFOLDER, this);
            _removeDownloadItemCommand = new RemoveDownloadItemCommand(_viewModel, this, DOWNLOADBAR_REMOVE);
            _cancelDownloadCommand = new CancelDownloadCommand(_viewModel, this, DOWNLOADBAR_CANCEL);
            // Activation is the last step, after every command field is assigned, because
            // ActivateCommands calls each of them.
            this.ActivateCommands();
        }

        public long ProgressValue
        {
            get
            {
                return _progressValue;
            }
            set
            {
                _progressValue = value;
                SendPropertyChanged("ProgressValue");
            }
        }

        public bool DownloadActive
        {
            get
            {
                return _downloadActive;
            }
            set
            {
                _downloadActive = value;
                SendPropertyChanged("DownloadActive");
            }
        }

        public bool DownloadComplete
        {
            get
            {
                return _downloadComplete;
            }
            set
            {
                _downloadComplete = value;
                SendPropertyChanged("DownloadComplete");
            }
        }
        /*calls deactivate on all commands*/
        internal void DeactivateCommands()
        {
            _openDownloadItemCommand.Deactivate();
            _openDownloadFolderCommand.Deactivate();
            _removeDownloadItemCommand.Deactivate();
            _cancelDownloadCommand.Deactivate();
            Translation.Refilled -= TranslateTexts;
        }
        internal void ActivateCommands()
        {
            _openDownloadItemCommand.Activate();
            _openDownloadFolderCommand.Activate();
            _removeDownloadItemCommand.Activate();
            _cancelDownloadCommand.Activate();
        }

    }

    /// <summary>
    /// Starts the completed download's file by calling the StartProcessWithErrorDialog extension on
    /// its FullPath.
    /// </summary>
    public class OpenDownloadItemCommand : dramevel.nw.nwbc.core.implementation.MVVM.CommandModel
    {
        private DownloadItemModel _model;

        public OpenDownloadItemCommand(String description, DownloadItemModel model) : base(description)
        {
            _model = model;
        }

        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            // Enabled only for an active command on a completed download with a non-empty
            // FullPath. For example, a completed item whose path is not set stays disabled.
            if (this.IsActive && _model._downloadItem.IsComplete && _model._downloadItem.FullPath.IsSet())
            {
                e.CanExecute = true;
            }
            else
            {
                e.CanExecute = false;
            }
            e.Handled = true;
        }

        public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            // Existence is checked again at execution because the file may have been moved or
            // deleted after completion; if it is gone, nothing happens.
            if(File.Exists(_model._downloadItem.FullPath))
            {
                _model._downloadItem.FullPath.StartProcessWithErrorDialog();
            }
        }
    }

    /// <summary>
    /// Opens the folder holding a finished download, with the file selected, through
    /// ShellNativeMethods.
    /// </summary>
    public class OpenDownloadFolderCommand : dramevel.nw.nwbc.core.implementation.MVVM.CommandModel
    {
        private DownloadItemModel _model;

        public OpenDownloadFolderCommand(String description, DownloadItemModel model) : base(description)
        {
            _model = model;
        }

        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            // Unlike opening the file, this does not require FullPath to be set. The File.Exists
            // check in OnExecute then turns a missing path into a no-op.
            if (this.IsActive && _model._downloadItem.IsComplete)
            {
                e.CanExecute = true;
            }
            else
            {
                e.CanExecute = false;
            }
            e.Handled = true;
        }

        public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            if (File.Exists(_model._downloadItem.FullPath))
            {
                ShellNativeMethods.OpenFolderAndSelectFile(_model._downloadItem.FullPath, _model._downloadItem.FileName);
            }
        }
    }

    /// <summary>
    /// Marks a running download as cancelled and updates its row in the list.
    /// </summary>
    public class CancelDownloadCommand : dramevel.nw.nwbc.core.implementation.MVVM.CommandModel
    {
        private DownloadsViewModel _viewModel;
        private DownloadItemModel _model;
        /// <summary>
        /// Text shown as the status after cancelling; refreshed by TranslateTexts.
        /// </summary>
        private String DOWNLOADBAR_ABORTED = Translation.Get(NwbcTextID.TXT_CHROME_DOWNLOADBAR_ABORTED);

        public CancelDownloadCommand(DownloadsViewModel viewModel, DownloadItemModel model, String description) : base(description)
        {
            _viewModel = viewModel;
            _model = model;
            // A null source subscribes to the static Refilled2 event through WeakEventManager, so
            // the event does not keep this command alive.
            WeakEventManager<Translation, EventArgs>.AddHandler(null, "Refilled2", TranslateTexts);

        }
        private void TranslateTexts(object sender, EventArgs eventArgs)
        {
            // The label update is handed to UI.Thread.RunOrBeginRun instead of running directly in
            // the event handler.
            UI.Thread.RunOrBeginRun(new Task((state, args) =>
            {
                DOWNLOADBAR_ABORTED = Translation.Get(NwbcTextID.TXT_CHROME_DOWNLOADBAR_ABORTED);
            }));
        }

        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            // Enabled while the download is neither complete nor cancelled. Once OnExecute sets
            // IsCancelled this turns false, and RemoveDownloadItemCommand becomes enabled.
            if (this.IsActive && !_model._downloadItem.IsComplete && !_model._downloadItem.IsCancelled)
            {
                e.CanExecute = true;
            }
            else
            {
                e.CanExecute = false;
            }
            e.Handled = true;
        }

        public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            // Only flags and text change here: IsCancelled on the download item, and
            // DownloadActive and the status text on the model.
            _model._downloadItem.IsCancelled = true;
            _model.DownloadActive = false;
            _model.Status = DOWNLOADBAR_ABORTED;
        }
    }

    /// <summary>
    /// Removes a completed or cancelled download from the list.
    /// </summary>
    public class RemoveDownloadItemCommand : dramevel.nw.nwbc.core.implementation.MVVM.CommandModel
    {
        private DownloadsViewModel _viewModel;
        private DownloadItemModel _model;
        public RemoveDownloadItemCommand(DownloadsViewModel viewModel, DownloadItemModel model, String description) : base(description)
        {
            _viewModel = viewModel;
            _model = model;
        }

        public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
        {
            if (this.IsActive && (_model._downloadItem.IsComplete || _model._downloadItem.IsCancelled))
            {
                e.CanExecute = true;
            }
            else
            {
                e.CanExecute = false;
            }
            e.Handled = true;
        }

        public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
        {
            // Deactivates the entry's commands and drops its Refilled subscription before the
            // model leaves DownloadItems.
            this._model.DownloadActive = false;
            this._model.DeactivateCommands();
            _viewModel.DownloadItems.Remove(_model);

            //hide downloads if no downloads left
            if (_viewModel.DownloadItems.Count == 0)
            {
                _viewModel.DownloadsVisible = false;
            }

        }

        
    }
}
