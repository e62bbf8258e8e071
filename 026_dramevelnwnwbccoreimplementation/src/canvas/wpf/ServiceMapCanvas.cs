/*
 * Shows a service map in a tab. The WPF canvas factory builds this canvas for a main container of
 * the service-map app type. Create places a ServiceMap control bound to a single view model, and
 * each navigation reloads that view model for the new node.
 */
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.canvas.wpf
{
    class ServiceMapCanvas : WpfCanvas
    {
        /// <summary>
        /// One view model lives as long as the canvas. It is the control's DataContext and is
        /// reset, not replaced, on each navigation, so the binding never has to change.
        /// </summary>
        private readonly ServiceMapViewModel _viewModel = new ServiceMapViewModel();

        /// <summary>
        /// The constructor is private, so instances come only through CreateCanvasHandler.
        /// </summary>
        private ServiceMapCanvas(MainCanvasContainer mainCanvasContainer, ICanvasCallback canvasCallback)
            : base(mainCanvasContainer, canvasCallback)
        {
           
        }

        internal static Canvas CreateCanvasHandler(MainCanvasContainer mainCanvasContainer, ICanvasCallback canvasCallback)
        {
            using (new Footprint())
            {
                return new ServiceMapCanvas(mainCanvasContainer, canvasCallback);
            }
        }

        public override object Create()
        {
            _wpfControl = new dramevel.nw.nwbc.core.implementation.canvas.wpf.ServiceMap();
            _wpfControl.DataContext = _viewModel;
            return _wpfControl;
        }

        /// <summary>The map lists the entries under the node navigated to; another node loads them anew.</summary>
        public override void AsyncNavigate(string url, NavigationContext context)
        {
            _viewModel.UnloadViewModel();
            _viewModel.SetTag(context.Node);
            _viewModel.Activate();
        }

        public override void Dispose()
        {
            // The view model is unloaded first; the base Dispose then drops the control.
            _viewModel.UnloadViewModel();
            base.Dispose();
        }

    }
}
