/*
 * Maps a node's application type to the kind of canvas that shows it, as an extension method on
 * CanvasAppType. Only the case groups in the switch decide the result, and every type not named
 * there falls through to the browser canvas.
 */
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.model.api
{
    /// <summary>Conversions between the model's enums.</summary>
    public static class Enums
    {
        /// <summary>The canvas that shows applications of the type: GUI, WPF page, web page, or the empty canvas.</summary>
        public static CanvasType ToCanvasType(this CanvasAppType type)
        {
            switch (type)
            {
                case CanvasAppType.None:
                case CanvasAppType.CanvasNone:
                    return CanvasType.CanvasEmpty;
                case CanvasAppType.SAPGUI:
                case CanvasAppType.SAP_GUI:
                case CanvasAppType.CANVAS_APPTYPE_SAPGUI:
                case CanvasAppType.CanvasTabSAPGUI:
                case CanvasAppType.SAP_NWBC_TAB_TYPE_SAPGUI_TRANSACTION:
                    return CanvasType.SapGuiCanvas;
                case CanvasAppType.WpfCanvasWebdynproLocal:
                case CanvasAppType.SERVICE_MAP:
                case CanvasAppType.SAP_NWBC_TAB_TYPE_INDEXPAGE:
                case CanvasAppType.SAP_NWBC_TAB_TYPE_NEWTABPAGE:
                    return CanvasType.WpfCanvas;
                default:
                    // Every type not listed above ends here, for example HTML, FioriLaunchpad or
                    // CANVAPP_TYPE_CLASSICAL.
                    return CanvasType.BrowserCanvas;
            }
        }
    }
}
