using System.Collections.Generic;

namespace dramevel.nw.nwbc.uiutil.implementation
{
    /// <summary>
    /// This class is used to serve the Theme files with resolved parameters.
    /// </summary>
    internal class ThemeParameters : Dictionary<string, object>
    {

    }
}
