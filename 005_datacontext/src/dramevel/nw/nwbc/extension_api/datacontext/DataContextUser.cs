/*
 * Extension base whose OnCanvasUpdated hook does nothing unless a subclass overrides it.
 */
using dramevel.nw.nwbc.plugin_api;

namespace dramevel.nw.nwbc.extension_api.datacontext {
    public class DataContextUser : Extension {

        public virtual void OnCanvasUpdated(IDataContext context) {
        }
    }
}
