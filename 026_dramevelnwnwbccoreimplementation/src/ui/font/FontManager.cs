/*
 * Keeps the application-wide font, zoom and canvas text size as static state, and pushes zoom and
 * text-size changes into each open canvas window. The static constructor filters the installed
 * system fonts down to a fixed set of names, and that filtered list is what SwitchFont and
 * RestoreFonts accept. SetZoom and SetCanvasTextSize store the new value first, then walk each
 * open window's tabs and side panel and apply it to browser canvases. RestoreFonts reads the font
 * name that PersistFontSettings writes under the same settings key.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.config;

namespace dramevel.nw.nwbc.core.implementation.ui.font
{
    /// <summary>
    /// font manager of nwbc core
    /// </summary>
    static class FontManager
    {
        /// <summary>
        /// default styles
        /// </summary>
        private readonly static List<FontFamily> __fontFamilies = new List<FontFamily>();
        /// <summary>
        /// default font names
        /// </summary>
        private static List<string> FONTNAMES = new List<string>();

        /// <summary>
        /// default zoom value
        /// </summary>
        private const double DEFAULT_ZOOM_VALUE = 100;

        /// <summary>
        /// default canvas text size
        /// </summary>
        private readonly static NwbcCanvasFontSize DEFAULT_CANVAS_TEXTSIZE = NwbcCanvasFontSize.FontSize10;

        // The 100% stands for the underside rendered fix ratio for font size 10.

        /// <summary>
        /// static constructor to initialize the registered font list
        /// </summary>
        static FontManager()
        {
            FONTNAMES.Add( "Tahoma" );
            FONTNAMES.Add( "Arial" );
            FONTNAMES.Add( "Consolas" );
            FONTNAMES.Add( "Verdana" );

            // The loop runs over the system list, not over FONTNAMES, so if Verdana is enumerated
            // before Tahoma, Verdana becomes element 0 and thus the default and initial current
            // font; if none of the names is installed the list stays empty.
            foreach( var fontFamily in Fonts.SystemFontFamilies )
            {
                if( FONTNAMES.Contains( fontFamily.Source ) )
                {
                    __fontFamilies.Add( fontFamily );
                }
            }

            // Static field initializers, including __currentFont = null further down, run before
            // this body, so this assignment is not overwritten afterwards.
            if( __currentFont == null && __fontFamilies.Count != 0 )
            {
                __currentFont = __fontFamilies[0];
            }
        }

        /// <summary>
        /// registered font familes. ReadonlyCollection is used to make sure the font list is truly unmodifiable.
        /// </summary>
        public static System.Collections.ObjectModel.ReadOnlyCollection<FontFamily> GlobalSystemFonts
        {
            get {
                // Wraps the live list rather than copying it, so each call returns a new read-only
                // view through which callers cannot add or remove fonts.
                return new System.Collections.ObjectModel.ReadOnlyCollection<FontFamily>( __fontFamilies );
            }
        }
        /// <summary>
        /// default font to used for core 
        /// </summary>
        public static FontFamily DefaultFont
        {
            get {
                // Null when none of the listed fonts is installed; otherwise the same element the
                // static constructor picked as the initial current font.
                return __fontFamilies.Count == 0 ? null : __fontFamilies[0];
            }
        }

        /// <summary>
        /// default zoom value
        /// </summary>
        public static double DefaultZoomValue
        {
            get {
                return FontManager.DEFAULT_ZOOM_VALUE;
            }
        }

        /// <summary>
        /// a currently used font go through the whole application, any new GUI rendering must use this font
        /// </summary>
        static FontFamily __currentFont = null;
        /// <summary>
        /// Set only by the static constructor and by SwitchFont after its membership check, so it
        /// is either null or one of the registered families.
        /// </summary>
        public static FontFamily CurrentGlobalFont
        {
            get {
                return __currentFont;
            }
        }

        /// <summary>
        /// the current used zoom value
        /// </summary>
        static double __currentZoomValue = DEFAULT_ZOOM_VALUE;
        /// <summary>
        /// Starts at 100 and is changed only through SetZoom, so it stays within 50 to 400.
        /// </summary>
        public static double CurrentZoomValue
        {
            get { return __currentZoomValue; }
        }

        /// <summary>
        /// current used canvas text size
        /// </summary>
        static NwbcCanvasFontSize __currentCanvasTextSize = DEFAULT_CANVAS_TEXTSIZE;
        /// <summary>
        /// Starts at FontSize10 and is changed only by SetCanvasTextSize.
        /// </summary>
        public static NwbcCanvasFontSize CurrentCanvasTextSize
        {
            get {
                return __currentCanvasTextSize;
            }
        }

        /// <summary>
        /// the default canvas text size
        /// </summary>
        public static NwbcCanvasFontSize DefaultCanvasTextSize
        {
            get {
                return DEFAULT_CANVAS_TEXTSIZE;
            }
        }
        
        /// <summary>
        /// switch current used font to a new font.
        /// the new font has to be a supported one.        
        /// </summary>
        /// <param name="font"></param>
        public static void SwitchFont( FontFamily font )
        {
            // Footprint wraps the body in a using scope tagged with the new font's name, so the
            // early return below still disposes it.
            using ( new Footprint( null, "newFont=", font.Source ) )
            {
                // A font outside the registered list is ignored without error; the method only
                // stores the choice and updates no open window itself.
                if( false == __fontFamilies.Contains( font ) )
                {
                    return;
                }

                __currentFont = font;
            }
        }

        /// <summary>
        /// set zoom value for the instance. The zoom value is kept within the range 50 ~ 400
        /// </summary>
        /// <param name="zoom"></param>
        public static void SetZoom( double zoom )
        {
            using ( new Footprint( null, "new Zoom=", zoom ) )
            {
                // Clamps to 50..400: 30 becomes 50, 500 becomes 400, 125 is kept as it is.
                if( zoom < 50 )
                {
                    zoom = 50;
                }

                if( zoom > 400 )
                {
                    zoom = 400;
                }
                // The old value has to be read before it is overwritten, because the tab loop
                // below compares each canvas against it.
                double lastZoom = __currentZoomValue;
                __currentZoomValue = zoom;

                // The int cast truncates, so 125.7 becomes 125 here and in the canvas values set
                // below.
                canvas.browser.SapBrowserCanvas2.DefaultZoom = ( int )__currentZoomValue;

                foreach( var window in ui.windows.CanvasWindow.OPEN_CanvasWindows )
                {
                    // Update GUI-Control for ShellWindow
                    if( null != window )
                    {
                        if( null != window.CanvasContainer )                        
                        {

                            // Only windows that have a CanvasContainer get their tabs visited,
                            // each reached through its ShellWindow tab list.
                            var tabModelList = (window as ui.windows.ShellWindow).TabbedContainer.ViewModel.Tabs;
                            foreach( var tabModel in tabModelList )
                            {
                                canvas.MainCanvasContainer iter_cont = implementation.util.ModelConversionExtensions.FetchCanvasContainer( tabModel );

                                if( iter_cont.Canvas is canvas.browser.SapBrowserCanvas2 )
                                {
                                    var iter_cont_canvas = iter_cont.Canvas as canvas.browser.SapBrowserCanvas2;

                                    // A tab canvas follows the global zoom only while it still
                                    // shows the previous global value: with last zoom 100 and new
                                    // zoom 150, a canvas at 100 moves to 150 while one at 120
                                    // keeps 120.
                                    if( iter_cont_canvas.BrowserZoom == ( int )lastZoom )
                                        iter_cont_canvas.BrowserZoom = ( int )__currentZoomValue;
                                }                                
                            }
                        }

                        // Update GUI-Control for Sidepanel
                        if( ( window == null ) ? false : window is Sidepanel.IContainSidePanel )
                        {
                            // Side panel browser canvases, unlike tab canvases, are set to the new
                            // zoom whatever their current value.
                            var side_panel = ( window as Sidepanel.IContainSidePanel ).GetSidePanelContainer();

                            if( null != side_panel )
                            {
                                System.Collections.Generic.List<object> sidePanelContainerList = side_panel.CurrentCnavasControls;

                                if( null != sidePanelContainerList )
                                {
                                    foreach( var iter_sidePanelContainer in sidePanelContainerList )
                                    {
                                        // The as cast with ?. skips entries that are not
                                        // CanvasContainerBase instead of throwing.
                                        if( ( iter_sidePanelContainer as canvas.CanvasContainerBase )?.Canvas is canvas.browser.SapBrowserCanvas2 )
                                        {
                                            var iter_sidePanelContainerCanvas = ( ( iter_sidePanelContainer as canvas.CanvasContainerBase ).Canvas as canvas.browser.SapBrowserCanvas2 );

                                            iter_sidePanelContainerCanvas.BrowserZoom = ( int )__currentZoomValue;
                                        }                                    
                                    }
                                }                                
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Stores the new size, then applies it to browser canvases in each open window's tabs and
        /// side panel; SAPGUI tab controls do not receive the size and only lead to an information
        /// dialog.
        /// </summary>
        internal static void SetCanvasTextSize( NwbcCanvasFontSize textSize )
        {
            __currentCanvasTextSize = textSize;

            var canvasWindows = ui.windows.CanvasWindow.OPEN_CanvasWindows;
            // Local to this call, so at most one SAPGUI dialog is queued per call, however many
            // SAPGUI tabs are open across all windows.
            var displayWarningSAPGUIFontsize = false;
            foreach( var window in canvasWindows )
            {
                // Update GUI-Control for ShellWindow
                if( null != window )
                {
                    if( null != window.CanvasContainer )
                    {
                        var tabModelList = (window as ui.windows.ShellWindow).TabbedContainer.ViewModel.Tabs;
                        foreach( var tabModel in tabModelList )
                        {
                            canvas.MainCanvasContainer iter_cont = implementation.util.ModelConversionExtensions.FetchCanvasContainer( tabModel );

                            // A browser canvas takes the size directly; the SAPGUI branch is
                            // checked only when the tab's canvas is not a browser canvas.
                            if( iter_cont.Canvas is canvas.browser.SapBrowserCanvas2 )
                            {
                                var iter_cont_canvas = iter_cont.Canvas as canvas.browser.SapBrowserCanvas2;

                                iter_cont_canvas.FontSize = __currentCanvasTextSize;
                            }  else if ( iter_cont.CurrentCanvasControl is canvas.sapgui.SapguiContainerControl && !displayWarningSAPGUIFontsize )
                            {
                                displayWarningSAPGUIFontsize = true;

                                // The dialog is not shown inside the loop but handed to
                                // UI.Thread.BeginRun with the argument 10, and its texts are
                                // looked up only when that task runs.
                                uiutil.api.UI.Thread.BeginRun(new uiutil.api.Task((uiutil.api.TaskState state, object[] args) =>
                                {
                                    string okButtonTranslation = translation.api.Translation.Get(translation.api.NwbcTextID.SH_OK_BUTTON);
                                    string message = translation.api.Translation.Get(translation.api.NwbcTextID.SH_SAPGUI_FONTSIZE_INFO);
                                    string title = translation.api.Translation.Get(translation.api.NwbcTextID.SH_SAPGUI_FONTSIZE_SWITCH);
                                    // The translated OK text is passed for both button arguments
                                    // of the form.
                                    core.implementation.ui.windows.MessageDialog.Show(new core.implementation.ui.windows.MessageDialog.Form(message,
                                                                                                                                             title,
                                                                                                                                             core.implementation.ui.dialogs.MessageDialogCanvas.Icon.Information,
                                                                                                                                             okButtonTranslation,
                                                                                                                                             okButtonTranslation));
                                }), 10, "Delay show SAPGUI fontsize changing  warning");
                            }
                        }
                    }
                    
                    // Update GUI-Control for Sidepanel
                    if( ( window == null ) ? false : window is Sidepanel.IContainSidePanel )
                    {
                        // As in SetZoom, every side panel browser canvas gets the new size without
                        // a comparison against its current one.
                        var side_panel = ( window as Sidepanel.IContainSidePanel ).GetSidePanelContainer();

                        if( null != side_panel )
                        {
                            var sidePanelContainerList = side_panel.CurrentCnavasControls;

                            if( null != sidePanelContainerList )
                            {
                                foreach( var iter_sidePanelContainer in sidePanelContainerList )
                                {
                                    if( ( iter_sidePanelContainer as canvas.CanvasContainerBase )?.Canvas is canvas.browser.SapBrowserCanvas2 )
                                    {
                                        var iter_sidePanelContainerCanvas = ( ( iter_sidePanelContainer as canvas.CanvasContainerBase ).Canvas as canvas.browser.SapBrowserCanvas2 );

                                        iter_sidePanelContainerCanvas.FontSize = __currentCanvasTextSize;
                                    }                                    
                                }
                            }                            
                        }
                    }
                }
            }                       
            
        }

        internal static void RestoreFonts()
        {
            // Reads the name that PersistFontSettings stores under the same FontFamily key.
            string strFontFamily = App.SETTINGS.Fetch( "FontFamily" );

            // An empty setting, or one naming the font already current, leaves the font unchanged.
            if( strFontFamily.Equals( string.Empty ) ) return;
            if( strFontFamily.Equals( __currentFont.Source ) ) return;

            // Only a name matching a registered family is applied, through SwitchFont; a saved
            // font that is not installed or not in FONTNAMES is ignored.
            foreach( var iterFont in __fontFamilies )
            {
                if( iterFont.Source.Equals( strFontFamily ) )
                {
                    SwitchFont( iterFont );
                }
            }
        }

        internal static void PersistFontSettings()
        {
            // Writes the current font's Source, the same string RestoreFonts compares against, and
            // then persists the settings store.
            App.SETTINGS.Store( "FontFamily", __currentFont.Source );
            App.SETTINGS.Persist();
        }
    }
}
