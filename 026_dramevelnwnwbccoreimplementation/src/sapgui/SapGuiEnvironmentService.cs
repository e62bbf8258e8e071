/*
 * Thin virtual wrappers that forward reusable-session user lookups and session counts to
 * SapguiEnvironment.INSTANCE. A subclass can override them and be passed to the parameter
 * service's internal constructor.
 */
using dramevel.nw.nwbc.model.runtime;
using dramevel.nw.nwbc.sapgui_com.api;

namespace dramevel.nw.nwbc.core.implementation.sapgui
{
    public class SapGuiEnvironmentService
    {
        public virtual string GetUserForReusableSessions(string systemId, string client, string language)
        {
            return SapguiEnvironment.INSTANCE.GetUserForReusableSessions(systemId, client, language);
        }

        public virtual int GetSessionCount(string systemId, string client, string user, string language, RfcDestinationDetails rfcDetails)
        {
            return SapguiEnvironment.INSTANCE.GetSessionCount(systemId, client, user, language, rfcDetails);
        }
    }
}
