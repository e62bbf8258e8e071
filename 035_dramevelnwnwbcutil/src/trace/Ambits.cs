namespace dramevel.nw.nwbc.util.trace
{
    /// <summary>
    /// The shared code ambits under the name some parts import (<c>util.trace.Ambits</c>); the nested ambit classes
    /// are those of <see cref="ambit.Ambits"/>.
    /// </summary>
    public class Ambits : ambit.Ambits
    {
    }
}
