namespace dramevel.nw.nwbc.util.trace.ambit
{
    /// <summary>Ambit of detailed traces that are not bound to one area of the code.</summary>
    public class Verbose : Ambit
    {
    }

    /// <summary>Ambit of the installation and infrastructure checks.</summary>
    public class Infrastructure : Ambit
    {
    }
}
