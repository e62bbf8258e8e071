namespace dramevel.nw.nwbc.browser
{
    /// <summary>
    /// The trace ambits under the browser parts' namespace. Their files import both util.trace and util.trace.ambit,
    /// which each hold a class Ambits; this one, in the enclosing namespace, is the one their name finds. The nested
    /// ambit classes are those of <see cref="util.trace.ambit.Ambits"/>.
    /// </summary>
    public class Ambits : util.trace.ambit.Ambits
    {
    }
}
