using System;

namespace dramevel.nw.nwbc.model.runtime
{
    /// <summary>A launchpad version ("1.71.3"), compared part by part.</summary>
    public class FlpVersion : IComparable<FlpVersion>
    {
        private readonly int[] _parts;

        public FlpVersion(string version)
        {
            Text = version ?? "";
            string[] parts = Text.Split('.');
            _parts = new int[parts.Length];
            for (int i = 0; i < parts.Length; i++)
            {
                int.TryParse(parts[i], out _parts[i]);
            }
        }

        public string Text { get; }

        public int CompareTo(FlpVersion other)
        {
            for (int i = 0; i < Math.Max(_parts.Length, other._parts.Length); i++)
            {
                int a = i < _parts.Length ? _parts[i] : 0;
                int b = i < other._parts.Length ? other._parts[i] : 0;
                if (a != b)
                {
                    return a.CompareTo(b);
                }
            }
            return 0;
        }

        public override string ToString() => Text;
    }

    /// <summary>The launchpad the Fiori runtime talks to.</summary>
    public interface IFioriService
    {
        /// <summary>The version of the launchpad of the active Fiori connection (null before one reported it).</summary>
        FlpVersion CurrentFlpVersion { get; }
    }

    public static partial class RuntimeServices
    {
        public static IFioriService Fiori { get; set; }
    }
}

namespace dramevel.nw.nwbc.model.runtime
{
    using System.Threading.Tasks;
    using dramevel.nw.nwbc.model.api.runtime;

    /// <summary>What the runtime asks of the shell's UI.</summary>
    public interface IUiCallbacksService
    {
        /// <summary>Opens the navigation target in the shell (a tab or window as the context's mode says).</summary>
        Task NavigateInUi(NavigationContext context);
    }

    public static partial class RuntimeServices
    {
        /// <summary>Set by the shell.</summary>
        public static IUiCallbacksService UiCallbacks { get; set; }
    }
}
