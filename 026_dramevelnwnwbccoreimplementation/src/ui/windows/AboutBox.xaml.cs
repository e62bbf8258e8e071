using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.ui.controls;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.httpruntime.util;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;

namespace dramevel.nw.nwbc.core.implementation.ui.windows
{
    /// <summary>
    /// Interaction logic for AboutBox.xaml
    /// </summary>
    public partial class AboutBox : PopupBase
    {
        /// <summary>
        /// Both captions are translated once per type load, and the constructor's delegate
        /// identifies the pressed button by comparing its caption against them.
        /// </summary>
        private static readonly String OK = Translation.Get(NwbcTextID.SH_OK_BUTTON);
        private static readonly String SYSINFO = Translation.Get(NwbcTextID.SH_SYSTEM_INFO);

        public static readonly String SYSTEM_INFO_NODE_ID = "SystemInfoNodeID";

        /// <summary>
        /// Initializes a new instance of the AboutBox class.
        /// </summary>
        public AboutBox()
        {
            InitializeComponent();

            // HEADER STUFF //

            Run normalVersion = new Run("Version " + App.FederatedRuntime.ClientVersion + "\n") { FontSize = 16 };
            Run buildDate = new Run(App.BuildDate) { FontSize = 16 };
            Run copyright = new Run("\n" + Translation.Get(NwbcTextID.SH_ABOUT_COPYRIGHT1) + " © 2006-" + DateTime.Now.Year + Translation.Get(NwbcTextID.SH_ABOUT_COPYRIGHT2)) { FontSize = 16 };
            _clientVersionAndCopyright.Inlines.Add(normalVersion);
            _clientVersionAndCopyright.Inlines.Add(buildDate);
            _clientVersionAndCopyright.Inlines.Add(copyright);

            // SYSTEM INFO //
            _userAndSystem.Content = HttpRuntimeUtil.GetSystemInfo(HttpRuntimeUtil.SystemInfoString.User |
                                                                   HttpRuntimeUtil.SystemInfoString.System |
                                                                   HttpRuntimeUtil.SystemInfoString.Tenant, null);

            _userAndSystem.FontSize = 16;

            // The two checks are separate ifs rather than an else chain, so a caption matching
            // neither check does nothing.
            ButtonPressed pressed = delegate (String button)
            {
                if (button == OK)
                { Close(); }
                if (button == SYSINFO)
                { OnSystemInfo(); }
            };

            this.KeyDown += delegate (Object sender, KeyEventArgs e)
            {
                if (e.Key == Key.Escape)
                {
                    Close();
                }
            };
            Closed += OnAboutBoxClosed;

            UpdateRtl();
            // The array fixes the order in which the captions are passed, with system info ahead
            // of OK.
            InitButtons(pressed, OK, new String[] { SYSINFO, OK });
        }

        private void OnAboutBoxClosed(Object sender, EventArgs e)
        {
        }

        private void UpdateRtl()
        {
            try
            {
                // If reading App.FlowDirection throws, the error is logged and the window keeps
                // its default direction.
                FlowDirection = App.FlowDirection;
            }
            catch (Exception ex)
            {
                Log.LogException(ex, "Failed to update RTL state");
            }
        }

        public override void SetTitle(String title)
        {
            Title = title;
        }

        private void OnSystemInfo()
        {
            try
            {
                // The overview data is gathered before the window work is queued. This try block
                // covers only the gathering and the queuing, so an exception raised later inside a
                // deferred task is not caught here.
                var viewModel = ExtendedSystemInformation.GetSystemOverview();
                // do GUI call in the GUI thread
                UI.Thread.RunOrBeginRun(new Task((state, args) =>
                {
                    using (new Footprint<Ambits.Runtime>())
                    {
                        var syInfoWindow = new SystemInformationView(viewModel);
                        syInfoWindow.ContentRendered += delegate (Object e, EventArgs f)
                        {
                            // After the info window first renders, a second task is queued with a
                            // delay of 50 to keep the window fully on screen.
                            UI.Thread.BeginRun(new Task((c, d) => UiUtil.EnsureCompletelyVisible(syInfoWindow)), 50);
                        };
                        // ShowDialog blocks until the info window closes, so the Footprint scope
                        // stays open for the window's whole lifetime.
                        syInfoWindow.ShowDialog();
                    }
                }));

            }
            catch (Exception ex)
            {
                Log.LogException(ex, "Failed to show system information");
            }
        }

        protected override void OnContentRendered(EventArgs e)
        {
            using (new Footprint())
            {
                base.OnContentRendered(e);

                //Set focus to the one button with "IsDefault" set to true
                Button defaultButton = null;
                // If several buttons have IsDefault set, the last one wins. A child that is not a
                // Button makes the foreach cast throw.
                foreach (Button child in _buttonsPanel.Children)
                {
                    if (child.IsDefault)
                    {
                        defaultButton = child;
                    }
                }
                // When no button is marked default, the first child is used instead; the as-cast
                // yields null if that child is not a Button.
                if (defaultButton == null && _buttonsPanel.Children.Count > 0)
                {
                    defaultButton = _buttonsPanel.Children[0] as Button;
                }

                if (defaultButton != null)
                {
                    defaultButton.Focus();
                }
            }
        }

        #region PopupBase overrides

        protected override void ClearButtons()
        {
            // A height of 0 collapses the panel while it holds no buttons.
            _buttonsPanel.Height = 0;
            _buttonsPanel.Children.Clear();
        }

        protected override void AddButton(Button button)
        {
            // NaN returns the panel to automatic sizing once it holds a button.
            _buttonsPanel.Height = Double.NaN;
            // FindResource throws if no RegularButtonStyle resource can be found.
            button.Style = (Style)App.Current.FindResource("RegularButtonStyle");
            _buttonsPanel.Children.Add(button);
        }
        #endregion


        public override Grid CanvasGrid
        {
            get { return _canvas; }
        }

        internal override Grid _documentRoot
        {
            get { return DocumentRoot; }
        }

        public override ICanvasContainer CanvasContainer
        {
            // This dialog has no canvas container, so callers receive null.
            get { return null; }
        }
    }
}
