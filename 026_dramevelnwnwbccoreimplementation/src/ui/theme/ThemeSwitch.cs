/*
 * Applies a visual theme across the shell. RestoreTheme loads the last used theme's CSS into
 * ThemeManager and then runs SwitchTheme on the restored theme. SwitchTheme records the
 * semantic-tint setting, hands the new theme to ThemeManager and, when the canvas style differs,
 * refreshes open content. That refresh walks every open ShellWindow, renavigates browser canvases
 * in tabs and side panels, and asks the SAP GUI controller to switch theme.
 * ThemeManager.CurrentInstance is the shared state, and its CurrentTheme is read both before and
 * after the switch.
 */
namespace dramevel.nw.nwbc.core.implementation.ui.theme
{
    using dramevel.nw.nwbc.config;
    using dramevel.nw.nwbc.core.implementation.canvas;
    using dramevel.nw.nwbc.core.implementation.canvas.browser;
    using dramevel.nw.nwbc.core.implementation.canvas.sapgui;
    using dramevel.nw.nwbc.core.implementation.sapgui;
    using dramevel.nw.nwbc.core.implementation.Sidepanel;
    using dramevel.nw.nwbc.core.implementation.TabbedBrowsing;
    using dramevel.nw.nwbc.core.implementation.ui.dialogs;
    using dramevel.nw.nwbc.core.implementation.ui.windows;
    using dramevel.nw.nwbc.core.implementation.util;
    using dramevel.nw.nwbc.httpruntime.util;
    using dramevel.nw.nwbc.translation.api;
    using dramevel.nw.nwbc.uiutil.api;
    using dramevel.nw.nwbc.uiutil.implementation;
    using NwbcThemes;
    using System;
    using System.Collections.Generic;
    using System.Windows;
    using System.Windows.Media;

    internal static class ThemeSwitch
    {
        #region Internal Methods

        /// <summary>
        /// Restores the saved theme, then reapplies it through SwitchTheme with byConfig false, so
        /// the semantic-tint setting is rewritten exactly as for a user-triggered switch.
        /// </summary>
        internal static void RestoreTheme()
        {
            var cssContent = WebServiceUtil.LoadLastUsedThemeCss();
            ThemeManager.CurrentInstance.RestoreTheme(cssContent, WebServiceUtil.GetThemeRoot());
            SwitchTheme(ThemeManager.CurrentInstance.CurrentTheme, false);

            // The custom theme is applied only after the switch and only when saved CSS exists;
            // with null or empty CSS the restored theme stays as switched.
            if (ThemeManager.CurrentInstance.IsCustomThemeTheCurrentTheme && !string.IsNullOrEmpty(cssContent))
            {
                ThemeManager.CurrentInstance.ApplyCustomerTheme();
            }
        }

        /// <summary>
        /// byConfig true skips the semantic-tint handling entirely; the default false treats the
        /// call as user-triggered.
        /// </summary>
        internal static void SwitchTheme(Theme newTheme, bool byConfig = false)
        {
            if (!byConfig)
            {
                // Update semantic colors if switch is triggered by user.
                bool needSemanticColors = false;
                // Semantic tint is wanted when the theme itself or its base theme is high
                // contrast; a theme with no base theme is judged by its own id alone.
                if (newTheme.ThemeId.Equals(NwbcThemeID.base_theme_high_contrast) ||
                    (newTheme.BaseTheme != null && newTheme.BaseTheme.ThemeId.Equals(NwbcThemeID.base_theme_high_contrast)))
                {
                    needSemanticColors = true;
                }

                // When the stored high-contrast-mode flag is true the tint setting is left
                // untouched; the flag defaults to false, so without it the tint is written and the
                // configuration saved on every such switch.
                bool useDefault = (bool)NwbcConfiguration.Instance.GetSinglePropertyValue(CfgEnums.NWBC_SETTING_LAST_THEME_HIGH_CONTRAST_MODE, false);
                if (!useDefault)
                {
                    NwbcConfiguration.Instance.SetSinglePropertyValue(CfgEnums.AMR_NWBC_SEMANTIC_TINT,
                        needSemanticColors, true);
                    NwbcConfiguration.Instance.Save();
                }
            }

            // Check if the canvas material has changed:
            bool canvasThemeMaterialChanged = !newTheme.CanvasThemeStyle.Equals(ThemeManager.CurrentInstance.CurrentTheme.CanvasThemeStyle);

            // Switch theme.
            ThemeManager.CurrentInstance.SwitchTheme(newTheme);

            // We need to switch the canvas material if the user switched from a dark theme to a light one or vice versa.
            if (canvasThemeMaterialChanged)
            {
                // The style comparison above was taken before ThemeManager switched, because
                // afterwards CurrentTheme already is the new theme; the canvas pass receives the
                // post-switch CurrentTheme.
                switchCanvasTheme(ThemeManager.CurrentInstance.CurrentTheme);
            }
        }

        /// <summary>
        /// showSAPGUIOnceFlag is local to one call, so across all windows and tabs at most one
        /// restart notice is queued; SwitchToTheme keeps being called for each further SAP GUI
        /// container until one result asks for a restart.
        /// </summary>
        private static void switchCanvasTheme(Theme canvasTheme)
        {
            var cWindows = CanvasWindow.OPEN_CanvasWindows;
            bool showSAPGUIOnceFlag = false;

            // Fetch the updated color to use it for switching the canvas theme, this indirectly handles the case of introducing your custom canvas theme
            SolidColorBrush canvasBackground = Application.Current.TryFindResource("sapCanvasBackground") as SolidColorBrush;
            System.Drawing.Color colorCode = new System.Drawing.Color();
            if (canvasBackground != null)
            {
                colorCode = System.Drawing.Color.FromArgb(canvasBackground.Color.A, canvasBackground.Color.R, canvasBackground.Color.G, canvasBackground.Color.B);
            }

            // Windows that are not a ShellWindow or have no tabbed container are skipped for both
            // tabs and side panels.
            foreach (var cWindow in cWindows)
            {
                // Switch the background color of all open canvas windows
                if (cWindow != null && cWindow is ShellWindow && (cWindow as ShellWindow).TabbedContainer != null)
                {
                    var container = (cWindow as ShellWindow);
                    foreach (var tab in container.TabbedContainer.ViewModel.Tabs)
                    {
                        // Tabs without a canvas container are skipped; the browser check and the
                        // SAP GUI check are independent, so one container is tested for both.
                        var canvasFetched = tab.FetchCanvasContainer();
                        if (canvasFetched != null)
                        {
                            if (canvasFetched.Canvas is ISapBrowserCanvas)
                            {
                                // Trigger renavigate only if it is IBrowserCanvas
                                canvasFetched.Renavigate();
                            }

                            SapguiContainerControl sapguiContainer = canvasFetched.CurrentCanvasControl as SapguiContainerControl;
                            if (sapguiContainer != null && !showSAPGUIOnceFlag)
                            {
                                // abap die: need to explicitly switch SAP backend color theme
                                SapGuiController.ThemeSwitchResult switchResult = SapGuiController.SwitchToTheme(canvasTheme.SapGuiUrlParameterValue);
                                // The flag is set only when the running GUI must be restarted for the
                                // theme; otherwise no dialog is shown.
                                if (switchResult == SapGuiController.ThemeSwitchResult.RestartNeeded)
                                {
                                    // The texts are looked up inside the task, so translation
                                    // happens when it runs rather than when it is queued.
                                    Task task = new Task(delegate
                                    {
                                        string okButtonLabel = Translation.Get(NwbcTextID.SH_OK_BUTTON);
                                        string messageBoxLabel = Translation.Get(NwbcTextID.SH_SAPGUI_THEME_INFO);
                                        string messageBoxTitle = Translation.Get(NwbcTextID.SH_SAPGUI_THEME_SWITCH);
                                        MessageDialog.Show(new MessageDialog.Form(messageBoxLabel, messageBoxTitle,
                                            MessageDialogCanvas.Icon.Information, okButtonLabel, okButtonLabel));
                                    });
                                    UI.Thread.BeginRun(task, 10, "Delay show SAPGUI theme warning");

                                    showSAPGUIOnceFlag = true;
                                }
                            }
                        }
                    }

                    // Update color for all side panels
                    var sidePanelViewModelFetched = ((IContainSidePanel)(cWindow as ShellWindow).TabbedContainer).GetSidePanelViewModel();
                    // Side panels are reached by casting the tabbed container to
                    // IContainSidePanel; a null view model or an empty list leaves nothing to
                    // renavigate.
                    if (sidePanelViewModelFetched != null)
                    {
                        IList<SidePanelModel> sidePanelModels = sidePanelViewModelFetched.GetAllSidePanels();
                        if (sidePanelModels.Count > 0)
                        {
                            foreach (var sidePanelModel in sidePanelModels)
                            {
                                // Only panels whose container holds a browser canvas are
                                // renavigated; other panels keep their current content.
                                PanelCanvasContainer panelCanvasContainer = sidePanelModel.FetchPanelCanvasContainer();
                                if (panelCanvasContainer != null && panelCanvasContainer.Canvas is ISapBrowserCanvas)
                                {
                                    // Trigger renavigate only if it is IBrowserCanvas
                                    panelCanvasContainer.Renavigate();
                                }
                            }
                        }
                    }
                }
            }
        }

        #endregion
    }
}
