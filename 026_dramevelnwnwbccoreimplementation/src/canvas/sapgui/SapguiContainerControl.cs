/*
 * Hosts the SAPGUI wrapper as a canvas control and keeps its status bar height and child layout in
 * step with configuration and resize events. The constructor sizes the control, subscribes to the
 * shared configuration and reads the current status bar setting, so the height is set before any
 * later change arrives. Two write-only flags let callers suppress child layout during a resize
 * loop or while hidden.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using dramevel.nw.nwbc.config;
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.Views;
using dramevel.nw.nwbc.runtime.implementation;
using dramevel.nw.nwbc.sapgui_com.api;
using dramevel.nw.nwbc.util.trace;


namespace dramevel.nw.nwbc.core.implementation.canvas.sapgui
{
    /// @brief Container for SAPGUI.
    public class SapguiContainerControl : SapguiWrapper, ICanvasControl
    {
        private bool              _bInResizingLoop;
        private bool              _bResizeChildrenDisabled;


        /// @brief Constructor, that sets the size of the canvas.
        public SapguiContainerControl( Size size )
        {
            using ( new Footprint<Ambits.SapGui>() )
            {
                Size = size;

                RegisterEventHandlers( NwbcConfig.INSTANCE );
                SetStatusbarVisibility();
            }
        }

        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams cp = base.CreateParams;
                // The native window is created with this fixed caption text.
                cp.Caption = "SapguiContainerControl";
                return cp;
            }
        }

        /// @brief Register event handlers for the SAPGUI canvas support.
        ///
        /// @param cfg NWBC configuration.
        private void RegisterEventHandlers( NwbcConfiguration cfg )
        {
            // The handler stays attached to the shared configuration instance until this control
            // is disposed.
            cfg.PropertyChanged += EvPropertyChanged;
            Disposed += ( sender, e ) => cfg.PropertyChanged -= EvPropertyChanged;
        }

        /// @brief Config property changed.
        ///
        /// @param property Property that changed.
        private void EvPropertyChanged( CfgProperty property )
        {
            var id = property.PropertyId;

            // Other configuration properties are ignored.
            if ( id == CfgEnums.STATUS_BAR_VISIBLE )
            {
                SetStatusbarVisibility();
            }
        }

        /// @brief Set visibility of status bar.
        private void SetStatusbarVisibility()
        {
            // Falls back to false when the property has no value; a hidden bar gets height 0, a
            // visible one the tabbed container's status bar height.
            IsStatusBarVisible = (bool)NwbcConfig.INSTANCE.GetSinglePropertyValue( CfgEnums.STATUS_BAR_VISIBLE, false );
            StatusBarHeight    = IsStatusBarVisible ? TabbedContainer.StatusBarHeight : 0;
        }


        public bool InResizingLoop
        {
            set
            {
                // Clearing this flag does not resize the children by itself, unlike
                // ResizeChildrenDisabled.
                _bInResizingLoop = value;
            }
        }

        public bool ResizeChildrenDisabled
        {
            set
            {
                _bResizeChildrenDisabled = value;

                // Clearing the flag catches up on any resizes skipped while it was set; setting it
                // only records the value.
                if ( !_bResizeChildrenDisabled && !IsDisposed )
                {
                    ResizeChildren();
                }
            }
        }

        protected override void OnResize( EventArgs e )
        {
            // The disabled flag is checked first, so with both flags set only the invisible
            // message is logged and no children are resized.
            if ( _bResizeChildrenDisabled )
            {
                Log.Debug( "Skipping Resize of children while INVISIBLE" );
            }
            else if ( _bInResizingLoop )
            {
                Log.Debug( "Skipping Resize of children while in RESIZE Loop" );
            }
            else if ( !IsDisposed )
            {
                ResizeChildren();
            }
        }


        #region ICanvasControl Members

        public object ActiveX
        {
            get
            {
                throw new NotImplementedException( "SapguiCanvas.ActiveX" );
            }
        }

        #endregion ICanvasControl Members
    }
}
