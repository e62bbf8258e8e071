using System.Collections.Generic;

namespace dramevel.nw.nwbc.pipelib.NamedPipes.Utils
{
    /// <summary>
    /// Extra answer parameters: parameter name to value, the value already encoded for XML.
    /// </summary>
    public class EncodedParameterMap : Dictionary<string, string>
    {
    }
}
