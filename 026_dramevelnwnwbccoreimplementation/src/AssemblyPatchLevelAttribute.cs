using System;
using System.Runtime.InteropServices;

/// <summary>
/// Stores the patch level of an assembly.
/// </summary>
[ComVisible(true)]
[AttributeUsage(AttributeTargets.Assembly, Inherited = false)]
public sealed class AssemblyPatchLevelAttribute : Attribute
{
    /// <summary>
    /// constructor
    /// </summary>
    /// <param name="patchLevel">the patch level</param>
    public AssemblyPatchLevelAttribute(string patchLevel)
    {
        // Only one instance is allowed per assembly, because AllowMultiple defaults to false, and
        // derived attributes do not inherit it.
        PatchLevel = patchLevel;
    }

    /// <summary>
    /// The patch level of the assembly.
    /// </summary>
    public string PatchLevel { get; }
}
