namespace dramevel.nw.nwbc.util
{
    using System.Diagnostics;
    using System.Runtime.CompilerServices;

    /// <summary>
    /// Names the method at a given depth of the current call stack.
    /// </summary>
    public static class Scope
    {
        /// <summary>
        /// "Type.Method" of the method <paramref name="depth"/> frames above the caller (0 = the caller itself).
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string Current(int depth)
        {
            var method = new StackFrame(depth + 1, false).GetMethod();
            if (method == null)
            {
                return "(unknown)";
            }
            return (method.DeclaringType != null ? method.DeclaringType.Name + "." : "") + method.Name;
        }
    }
}
