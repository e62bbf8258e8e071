/*
 * Defines eight plain enum values, numbered zero through seven in declaration order, not bit
 * flags.
 */
namespace dramevel.nw.nwbc.core.implementation
{
    public enum SystemInfoString
    {
        System,
        User,
        Client,
        Language,
        UserLanguage,
        SystemClient,
        UserLanguageAndSystemClient,
        SystemClientAndUserLanguage
    }
}
