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
        /// Set by Create and cleared by Dispose; GetContent serializes whatever it holds.
        /// </summary>
        protected System.Windows.Controls.Control _wpfControl;
        protected WpfCanvas(ICanvasContainer canvasContainer, ICanvasCallback canvasCallback)
            : base(canvasContainer, canvasCallback)
        {
         
        }

        public override object Create()
        {
            // Base canvas shows a blank control; subclasses replace this with their own view.
            _wpfControl = new System.Windows.Controls.Control();
            return _wpfControl;
        }

        public override void Initialize()
        {
          
        }

        public override void Dispose()
        {
            // Only drops the reference; the control stays alive while the caller still holds the
            // object from Create.
            _wpfControl = null;
        }

        public override string CurrentUrl
        {
            get
            {
                // There is no URL or title for a XAML view, so both return empty strings.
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
        /// No navigation takes place; the call is traced and nothing else.
        /// </summary>
        public override void AsyncNavigate(string url, NavigationContext context)
        {
            using (new Footprint<Ambits.Canvas>())
            {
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

        public override IntPtr GetCanvasHandle()
        {
            // No native window: the content is a WPF element, not an HWND.
            return IntPtr.Zero;
        }

        public override event EventHandler ScreenComplete;

        public override string GetContent()
        {
            // Serializes the current view as XAML, matching GetFileExtension. Calling this before
            // Create or after Dispose passes null to XamlWriter.Save.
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
            /// The requested CanvasType is ignored; a service map in a tab gets its canvas, every other request a plain WpfCanvas.
            /// </summary>
            public override Canvas Create(CanvasContainerBase canvasContainer, CanvasType type, ICanvasCallback canvasCallback)
            {
                using (new Footprint<Ambits.Canvas>())
                {
                    if (canvasContainer is MainCanvasContainer mainCanvasContainer && canvasContainer.CanvasAppType == CanvasAppType.SERVICE_MAP)
                    {
                        return ServiceMapCanvas.CreateCanvasHandler(mainCanvasContainer, canvasCallback);
                    }

                    return new WpfCanvas(canvasContainer, canvasCallback);
                }
            }

            public override bool NeedsAsyncDispose(Canvas currentCanvas, CanvasAppType currentType, CanvasType newType)
            {
                // Dispose only drops a reference, so switching canvases never has to wait on it.
                return false;
            }
        }
    }
}
