namespace dramevel.nw.nwbc.core.implementation
{
    using dramevel.nw.nwbc.util.trace.ambit;

    /// <summary>The code ambits of the shell's runtime connection and of its process agent client.</summary>
    public partial class Ambits
    {
        internal class Runtime : Shell
        {
        }

        internal class ProcessAgent : Shell
        {
        }
    }
}
