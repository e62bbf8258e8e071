/*
 * Drives a small dialog that shows two messages and a list of node display paths and lets the user
 * pick one by index. NodeDisplayPaths copies the given paths into the observable AvailableNodes
 * collection the view binds to, and SelectedIndex holds the choice. OK closes nothing itself: it
 * raises OkPressed, so the subscriber reads SelectedIndex and decides what happens next. Cancel
 * closes the enclosing CanvasWindow, and both commands report themselves enabled whenever queried.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.core.implementation.MVVM;
using System.Windows.Input;

namespace dramevel.nw.nwbc.core.implementation.SettingsDialog.ViewModels
{
    class FavoriteResolutionViewModel : OptionsDialogViewModel, INotifyPropertyChanged
    {
        public delegate void OkPressedEventHandler();

        /// <summary>
        /// Raised by OkCommand; with no subscribers, pressing OK has no effect.
        /// </summary>
        public event OkPressedEventHandler OkPressed;

        private string _message1;
        private string _message2;

        private List<string> _nodeDisplayPaths;

        private int _selectedIndex;

        public event PropertyChangedEventHandler PropertyChanged;

        protected void SendPropertyChanged(String propName)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(propName));
        }

        /// <summary>
        /// Fetched from translation again on every read.
        /// </summary>
        public string FileListLabel {
            get {
                return Translation.Get (NwbcTextID.SH_FILES);
            }
        }

        public String Message1
        {
            get { return _message1; }
            set 
            { 
                _message1 = value;
                SendPropertyChanged("Message1");
            }
        }

        public String Message2
        {
            get { return _message2; }
            set 
            { 
                _message2 = value;
                SendPropertyChanged("Message2");
            }
        }

        private ObservableCollection<String> _availableNodes = new ObservableCollection<string>();

        public ObservableCollection<String> AvailableNodes
        {
            get
            {
                return _availableNodes;
            }
        }

        /// <summary>
        /// Replaces the backing list and rebuilds AvailableNodes from it in the same order. The
        /// collection raises its own change notifications, so no PropertyChanged is sent for
        /// NodeDisplayPaths.
        /// </summary>
        public List<String> NodeDisplayPaths
        {
            get { return _nodeDisplayPaths; }
            set
            {
                _nodeDisplayPaths = value;
                _availableNodes.Clear();
                foreach (String displayPath in _nodeDisplayPaths)
                {
                    AvailableNodes.Add(displayPath);
                }
            }
        }

        /// <summary>
        /// Raises PropertyChanged on every assignment, even when the index is unchanged.
        /// </summary>
        public int SelectedIndex
        {
            get { return _selectedIndex; }
            set
            {
                _selectedIndex = value;
                SendPropertyChanged("SelectedIndex");
            }
        }

        /// <summary>
        /// Only OK and Cancel exist here, which is why ActivateCommands and DeactivateCommands
        /// touch just these two.
        /// </summary>
        internal FavoriteResolutionViewModel()
        {
            _okCommand = new OkCommand(this, Translation.Get(NwbcTextID.SH_OK_BUTTON));
            _cancelCommand = new CancelCommand(this, Translation.Get(NwbcTextID.SH_CANCEL_BUTTON));
        }

        internal override void ActivateCommands()
        {
            _okCommand.Activate();
            _cancelCommand.Activate();
        }

        internal override void DeactivateCommands()
        {
            _okCommand.Deactivate();
            _cancelCommand.Deactivate();
        }

        class OkCommand : CommandModel
        {
            private readonly FavoriteResolutionViewModel _viewModel;

            public OkCommand(FavoriteResolutionViewModel viewModel, string description)
                : base(description)
            {
                _viewModel = viewModel;
            }

            /// <summary>
            /// Enabled regardless of IsActive.
            /// </summary>
            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                e.CanExecute = true;
                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                // Invokes subscribers only if there are any. The dialog stays open unless a
                // subscriber closes it.
                if(_viewModel.OkPressed != null) _viewModel.OkPressed();
            }
        }

        class CancelCommand : CommandModel
        {
            private OptionsDialogViewModel _viewModel;

            public CancelCommand(OptionsDialogViewModel viewModel, string description)
                : base(description)
            {
                _viewModel = viewModel;
            }

            public override void OnQueryEnabled(object sender, CanExecuteRoutedEventArgs e)
            {
                e.CanExecute = true;
                e.Handled = true;
            }

            public override void OnExecute(object sender, ExecutedRoutedEventArgs e)
            {
                // Closes the nearest CanvasWindow ancestor of the command source if it is still
                // open; nothing is persisted.
                CanvasWindow window = UiUtil.VisualAncestor<CanvasWindow>(sender as FrameworkElement);
                if (window != null && !window.IsClosed)
                {
                    window.JustClose(true);
                }
            }
        }
    }
}
