/*
 * Base for side-panel containers: both AsyncNavigate overloads pass through the context overload,
 * which flags the container as a side panel before calling the base navigation. Personalization
 * and help are empty here.
 */
using System.Windows;

using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.core.implementation.canvas;
using dramevel.nw.nwbc.core.implementation.canvas.browser;
using dramevel.nw.nwbc.core.implementation.ui;
using dramevel.nw.nwbc.httpruntime.session;
using dramevel.nw.nwbc.httpruntime.windowexternal.implementation;

namespace dramevel.nw.nwbc.core.implementation.Sidepanel
{
    public abstract class SimpleCanvasContainer : CanvasContainerBase
    {
        
        public override ICanvasContainer AsyncNavigate(Node node)
        {
            return AsyncNavigate(new NavigationContext(node));
        }

        public override ICanvasContainer AsyncNavigate(NavigationContext navigationContext)
        {
            // Set before calling the base, so the flag is already true during base navigation.
            this.IsSidePanel = true;
            return base.AsyncNavigate(navigationContext);
        }

        // Work-area personalization and help are offered by GUI canvases only, which panels do not hold.
        public override void PersonalizeWorkArea()
        {
        }

        public override void Help()
        {
        }

    }
}
