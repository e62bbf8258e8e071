namespace dramevel.nw.nwbc.core.implementation.ui.theme.pixelshadereffects
{
    using System;

    /// <summary>
    /// The Global class contains static helper functions to access an embedded bytecode
    /// file without needing to hardcode the name of the assembly (and force a recompile).
    /// </summary>	
    internal static class Global
    {
        #region Private Fields

        /// <summary>
        /// Lazily filled and not locked. Concurrent first calls just compute the same string twice.
        /// </summary>
        private static string __assemblyShortName; // cached for performance

        #endregion

        #region Private Properties

        /// <summary>
        /// The short name of this assembly.
        /// </summary>
        private static string AssemblyShortName
        {
            get
            {
                // If the name is cached, return it.
                if (__assemblyShortName != null)
                {
                    return __assemblyShortName;
                }

                // Assembly.ToString returns the full display name ("Name, Version=…, Culture=…,
                // PublicKeyToken=…"); the part before the first comma is the simple name.
                System.Reflection.Assembly a = typeof(Global).Assembly;

                // Pull out the short name.
                __assemblyShortName = a.ToString().Split(',')[0];

                // Return that name.
                return __assemblyShortName;
            }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Returns the full pack URI for the specified file.  relativeFile can start with a forward-slash,
        /// but the forward slash isn't necessary.
        /// </summary>
        /// <remarks>
        /// This is a simple version of System.Windows.Application.MakePackUri to be able to compile
        /// without bringing in that entire dependency.
        /// </remarks>
        public static Uri MakePackUri(string relativeFile)
        {
            string uriString = "pack://application:,,,/" + AssemblyShortName + ";component/" + relativeFile;
            return new Uri(uriString);
        }

        #endregion

    }
}
