namespace dramevel.nw.nwbc.util.trace
{
    /// <summary>
    /// The shared code ambits under the name files importing util.trace use; each is the ambit of the same name in
    /// the namespace util.trace.ambit.Ambits.
    /// </summary>
    public class Ambits
    {
        public class Browser : ambit.Ambits.Browser
        {
        }

        public class Chrome : ambit.Ambits.Chrome
        {
        }

        public class Runtime : ambit.Ambits.Runtime
        {
        }

        public class ProcessAgent : ambit.Ambits.ProcessAgent
        {
        }
    }
}
