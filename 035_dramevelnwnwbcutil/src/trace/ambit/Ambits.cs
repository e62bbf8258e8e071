namespace dramevel.nw.nwbc.util.trace.ambit.Ambits
{
    // The code ambits shared by the NWBC libraries and browser parts. Ambits is a namespace here (files alias it as
    // util.trace.ambit.Ambits); util.trace.Ambits is the class of the same name that files importing util.trace see.

    /// <summary>Web browser controls.</summary>
    public class Browser : Ambit
    {
    }

    /// <summary>The Chromium browser control.</summary>
    public class Chrome : Browser
    {
    }

    /// <summary>The runtime (connections, navigation).</summary>
    public class Runtime : Ambit
    {
    }

    /// <summary>The process agent client.</summary>
    public class ProcessAgent : Ambit
    {
    }
}
