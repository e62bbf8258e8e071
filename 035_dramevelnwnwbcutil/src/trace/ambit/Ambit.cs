namespace dramevel.nw.nwbc.util.trace.ambit
{
    /// <summary>
    /// Base class of all code ambits. An ambit is a class (usually nested in an Ambits class) naming an area of the
    /// code; <c>Log&lt;TAmbit&gt;</c> and <c>Footprint&lt;TAmbit&gt;</c> name it in their trace lines.
    /// </summary>
    public abstract class Ambit
    {
    }
}
