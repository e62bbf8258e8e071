/*
 * Hosts WPF content as a canvas of the browsing framework. Create builds a ContentControl holding
 * the page resources. AsyncNavigate unloads the previous view model, then picks a view model type
 * for the node, creates, tags and activates it, and sets it as the control's content; Dispose
 * unloads it. The nested factory chooses between this canvas and the service map canvas. Several
 * framework hooks only leave a trace footprint or return empty values.
 */
using dramevel.nw.nwbc.core.implementation.TabbedBrowsing.ViewModels;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util.trace;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

namespace dramevel.nw.nwbc.core.implementation.canvas.wpf
{
    class WpfCanvas : Canvas
    {
        /// <summary>
        /// Set by Create and cleared by Dispose. The base AsyncNavigate casts it to ContentControl,
        /// so Create must run before any navigation.
        /// </summary>
        protected System.Windows.Controls.Control _wpfControl;

        /// <summary>The page shown: the view model of the node navigated to last.</summary>
        private CanvasViewModel _pageViewModel;
        protected WpfCanvas(ICanvasContainer canvasContainer, ICanvasCallback canvasCallback)
            : base(canvasContainer, canvasCallback)
        {
         
        }

        public override object Create()
        {
            // The page's view model is shown through its data template; subclasses replace this with their own view.
            var page = new ContentControl();
            // The merged dictionaries are where the data template for the view model set as
            // Content is looked up.
            page.Resources.MergedDictionaries.Add(new TabbedBrowsing.Views.DatabaseSupportView());
            page.Resources.MergedDictionaries.Add(new TabbedBrowsing.Views.CanvasPageViews());
            page.Resources.MergedDictionaries.Add(new TabbedBrowsing.Views.FioriApiTestView());
            _wpfControl = page;
            return _wpfControl;
        }

        public override void Initialize()
        {
          
        }

        public override void Dispose()
        {
            // The null-conditional covers a canvas that was never navigated or that was navigated
            // to a node with no page type.
            _pageViewModel?.UnloadViewModel();
            _wpfControl = null;
        }

        public override string CurrentUrl
        {
            get
            {
                return string.Empty;
            }
        }

        public override string CurrentTitle
        {
            get
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Shows the page of the node: the page shown before is unloaded and the node's view model made and activated.
        /// </summary>
        public override void AsyncNavigate(string url, NavigationContext context)
        {
            using (new Footprint<Ambits.Canvas>())
            {
                // The old page is unloaded before the new one is made. When PageTypeOf returns
                // null for the node, the field becomes null and the control's content is cleared
                // rather than left showing the old page.
                _pageViewModel?.UnloadViewModel();
                Type type = CanvasViewModel.PageTypeOf(context.Node);
                // Activator.CreateInstance needs a public parameterless constructor on the page
                // type. The node is handed over only afterwards through SetTag, before Activate.
                _pageViewModel = type == null ? null : (CanvasViewModel)Activator.CreateInstance(type);
                _pageViewModel?.SetTag(context.Node);
                _pageViewModel?.Activate();
                ((ContentControl)_wpfControl).Content = _pageViewModel;
            }
        }

        public override void OnCreateSessionContext()
        {
            using (new Footprint<Ambits.Canvas>())
            {
            }
        }

        public override void OnDisposeSessionContext(bool suspend)
        {
            using (new Footprint<Ambits.Canvas>())
            {
            }
        }

        public override void OnHelp()
        {
            using (new Footprint<Ambits.Canvas>())
            {
            }
        }

        public override void Refresh()
        {
            using (new Footprint<Ambits.Canvas>())
            {
            }
        }

        public override void OnPersonalizeWorkArea()
        {
            using (new Footprint<Ambits.Canvas>())
            {
            }
        }

        /// <summary>
        /// This canvas has no window handle of its own, so IntPtr.Zero is returned.
        /// </summary>
        public override IntPtr GetCanvasHandle()
        {
            return IntPtr.Zero;
        }

        public override event EventHandler ScreenComplete;

        /// <summary>
        /// Serializes the current control tree to XAML text, which is why GetFileExtension reports
        /// .xaml.
        /// </summary>
        public override string GetContent()
        {
            return XamlWriter.Save(_wpfControl); ;
        }

        public override string GetFileExtension()
        {
            return ".xaml";
        }

        public override object GetScriptObject()
        {
            return null;
        }

        // A WPF page has no ActiveX control and no script engine.
        public override object ActiveX
        {
            get { return null; }
        }

        public override void ExecScript(string script)
        {
        }

        public override object ExecScript(object callbackObj, string callbackMethod, object[] args)
        {
            return null;
        }

        public class WpfCanvasFactory : CanvasFactory
        {
            /// <summary>
            /// The requested CanvasType is ignored; a service map in a tab gets its canvas, every other request a WpfCanvas,
            /// which shows the page of the node it is navigated to.
            /// </summary>
            public override Canvas Create(CanvasContainerBase canvasContainer, CanvasType type, ICanvasCallback canvasCallback)
            {
                using (new Footprint<Ambits.Canvas>())
                {
                    // Both conditions are needed: only a MainCanvasContainer can be passed to
                    // ServiceMapCanvas, and only SERVICE_MAP selects it. For example, a main
                    // container of another app type falls through to a plain WpfCanvas.
                    if (canvasContainer is MainCanvasContainer mainCanvasContainer && canvasContainer.CanvasAppType == CanvasAppType.SERVICE_MAP)
                    {
                        return ServiceMapCanvas.CreateCanvasHandler(mainCanvasContainer, canvasCallback);
                    }

                    return new WpfCanvas(canvasContainer, canvasCallback);
                }
            }

            /// <summary>
            /// No WPF canvas asks for asynchronous disposal, whatever the current or new types are.
            /// </summary>
            public override bool NeedsAsyncDispose(Canvas currentCanvas, CanvasAppType currentType, CanvasType newType)
            {
                return false;
            }
        }
    }
}
