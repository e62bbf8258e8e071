// Stand-in for CefSharp.Internals.CommandLineArgsParser: reads "--name" and "--name=value" switches of a command line.
using System.Collections.Generic;
using System.Linq;

namespace CefSharp.Internals
{
    public static class CommandLineArgsParser
    {
        public static bool HasArgument(IEnumerable<string> args, string name)
        {
            return args.Any(a => a == name || a.StartsWith(name + "="));
        }

        /// <summary>Value of the first "name=value" switch; null when there is none.</summary>
        public static string GetArgumentValue(IEnumerable<string> args, string name)
        {
            var arg = args.FirstOrDefault(a => a.StartsWith(name + "="));
            return arg?.Substring(name.Length + 1);
        }
    }
}
