/*
 * Dialog window that shows a system information view model and retranslates itself when the
 * translation texts are refilled. The constructor wires the translation hook, Escape, the window
 * close button and ownership, then translates once. TranslateTexts updates the bound close text,
 * the view model texts and the title together on the UI thread.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using System.ComponentModel;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.ui.windows
{
    public partial class SystemInformationView : INotifyPropertyChanged
    {
        private static readonly string OK = Translation.Get(NwbcTextID.SH_OK_BUTTON);

        private SystemInformationViewModel _viewModel;

        public SystemInformationView(SystemInformationViewModel viewModel)
        {
            _viewModel = viewModel;
            InitializeComponent();
            // Removing the handler on Closing stops the Refilled event from keeping a reference to
            // this window, and from retranslating it, after it closes.
            Translation.Refilled += TranslateTexts;
            Closing += delegate {
                Translation.Refilled -= TranslateTexts;
            };

            _content.Content = _viewModel;

            // Owner is assigned only when the last used canvas window is a different window,
            // because WPF rejects a window as its own owner.
            CanvasWindow cw = CanvasWindow.LastUsedCanvasWindow;
            if (cw != this)
            {
                Owner = cw;
            }

            KeyDown += (sender, e) => {
                if(e.Key == Key.Escape)
                {
                    OnCloseClicked(this, null);
                }
            };

            WinCloseClicked += OnWinCloseClicked;

            TranslateTexts();
        }

        private void OnWinCloseClicked(object sender, System.EventArgs eventArgs)
        {
            // The IsClosed check keeps a second close request from closing a window that has
            // already closed.
            if (!IsClosed)
            {
                JustClose(true);
            }
        }

        private string _txtWindowClose;
        /// <summary>
        /// Bound close-button text; the setter raises PropertyChanged so a retranslated value
        /// reaches the binding.
        /// </summary>
        public string TxtWindowClose
        {
            get
            {
                return _txtWindowClose;
            }
            set
            {
                _txtWindowClose = value;
                SendPropertyChanged("TxtWindowClose");
            }
        }

        private void TranslateTexts()
        {
            using (new Footprint())
            {
                // The body updates WPF elements, so it is passed to the UI thread through
                // RunOrBeginRun.
                UI.Thread.RunOrBeginRun(
                    (a, b) =>
                        {
                            TxtWindowClose = Translation.Get(NwbcTextID.SH_WINDOW_CLOSE);

                            _viewModel.TranslateTexts();
                            // The title is read after the view model retranslates, so it shows the
                            // new language.
                            SetTitle(_viewModel.Title);
                        });
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected void SendPropertyChanged(string propName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propName));
            }
        }

        /// <summary>
        /// The view supplies no canvas container, so this returns null.
        /// </summary>
        public override ICanvasContainer CanvasContainer
        {
            get { return null; }
        }

        override internal Grid _documentRoot
        {
            get { return DocumentRoot; }
        }

        public override Grid CanvasGrid
        {
            get { return _canvas; }
        }

        public override void SetTitle(string title)
        {
            // A null title becomes an empty string for both the header label and the window Title.
            _title.Content = title ?? "";
            Title = title ?? "";
        }

        /// <summary>
        /// Left empty so the base class adds no buttons to this view.
        /// </summary>
        protected override void ClearButtons()
        {
        }

        protected override void AddButton(Button button)
        {
        }
    }
}
