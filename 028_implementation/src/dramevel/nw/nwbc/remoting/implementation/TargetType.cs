using System;

namespace dramevel.nw.nwbc.remoting.implementation
{
    /// <summary>
    /// Enum values travel across the IPC channel, so reordering or renumbering members changes what
    /// the other side receives.
    /// </summary>
    [Serializable]   // For IPC Channel
    public enum TargetType
    {
        /// <summary>
        /// No Target
        /// </summary>
        Unknown = 0,

        /// <summary>
        /// WebDynpro ABAP
        /// </summary>
        WDA,

        /// <summary>
        /// ABAP or OBN Transaction
        /// </summary>
        Transaction,

        /// <summary>
        /// Webdynpro Java or a Url
        /// </summary>
        URL,

        /// <summary>
        /// WebDynpro Role or Bookmark
        /// </summary>
        RoleEntry,

        /// <summary>
        /// Specialized Object NavigationRoleEntry
        /// </summary>
        OBN,

        /// <summary>
        /// Application Alias
        /// </summary>
        ApplicationAlias
    }
}
