/*
 * Declares a public class that has only an empty parameterless constructor and no members or
 * state.
 */
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.browser.chromium.events;
using dramevel.nw.nwbc.core.dispatcher.messages;
using dramevel.nw.nwbc.core.events;
using dramevel.nw.nwbc.util;

namespace dramevel.nw.nwbc.browser.chromium.util
{
    public class ScriptProxyObject
    {
        public ScriptProxyObject()
        {

        }
    }
}
