using System;

/// <summary>
/// Information about the patch of this assembly
/// </summary>
[AttributeUsage(AttributeTargets.Assembly, Inherited=false)]
[global::System.Runtime.InteropServices.ComVisible(true)]
public sealed class AssemblyPatchLevelAttribute: Attribute
{
    /// <summary>
    /// Marks the assembly with the patch level applied to its build; only one is allowed per
    /// assembly, and derived attributes do not inherit it.
    /// </summary>
    public AssemblyPatchLevelAttribute(string patchLevel)
    {
        PatchLevel = patchLevel;
    }

    /// <summary>
    /// Gets the patch-level which has been applied to the current build
    /// </summary>
    public string PatchLevel { get; }
}
