namespace dramevel.nw.nwbc.util.trace
{
    using System;
    using System.Diagnostics;
    using System.Linq;
    using System.Runtime.CompilerServices;

    /// <summary>
    /// Traces entry and exit of a block (<c>using (new Footprint(...))</c>) at verbose level, with the result set by
    /// <see cref="SetResult"/>. The first argument names the block; null (or no argument) takes the calling method's
    /// name; the other arguments are written with the entry line.
    /// </summary>
    public class Footprint : IDisposable
    {
        private readonly string _ambit;
        private readonly string _name;
        private object _result;
        private bool _hasResult;
        private bool _disposed;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public Footprint(params object[] args)
            : this(null, 2, args)
        {
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal Footprint(Type ambit, int depth, object[] args)
        {
            _ambit = ambit == null ? null : ambit.Name;
            if (!LogInfrastructure.IsEnabled(TraceLevel.Verbose) || (ambit != null && !trace.ambit.AmbitManager.IsLogActive(ambit)))
            {
                return;
            }
            string name = args != null && args.Length > 0 && args[0] != null ? args[0].ToString() : null;
            _name = name ?? Scope.Current(depth);
            string details = args != null && args.Length > 1 ? Log.Concat(args.Skip(1).ToArray()) : "";
            LogInfrastructure.Write(TraceLevel.Verbose, _ambit, "-> " + _name + (details.Length > 0 ? " " + details : ""));
            LogInfrastructure.IncrementIndent();
        }

        /// <summary>The result written with the exit line.</summary>
        public void SetResult(object result)
        {
            _result = result;
            _hasResult = true;
        }

        public void Dispose()
        {
            if (_disposed || _name == null)
            {
                return;
            }
            _disposed = true;
            LogInfrastructure.DecrementIndent();
            LogInfrastructure.Write(TraceLevel.Verbose, _ambit, "<- " + _name + (_hasResult ? " = " + (_result ?? "(null)") : ""));
        }
    }

    /// <summary>A <see cref="Footprint"/> of one code ambit.</summary>
    public class Footprint<TAmbit> : Footprint
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        public Footprint(params object[] args)
            : base(typeof(TAmbit), 2, args)
        {
        }
    }
}
