using System;

namespace dramevel.nw.nwbc.core.implementation.LogonPad.Models
{
    /// <summary>
    /// Holds only a title for a workspace entry in the logon pad list; it carries no commands,
    /// unlike MessageServerRecord.
    /// </summary>
    class WorkspaceRecord : MVVM.DataModel
    {
        /// <summary>
        /// Gets or sets the title of the connection or workspace record.
        /// </summary>
        /// <value>
        /// The title of the connection or workspace record.
        /// </value>
        public String Title { get; set; }
    }
}
