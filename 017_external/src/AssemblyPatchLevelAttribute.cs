/*
 * Defines an assembly-only attribute carrying one patch-level string, set once by the constructor
 * and then read-only.
 */
using System;
using System.Runtime.InteropServices;

[ComVisible(true)]
[AttributeUsage(AttributeTargets.Assembly, Inherited = false)]
public sealed class AssemblyPatchLevelAttribute : Attribute
{
    public AssemblyPatchLevelAttribute(string patchLevel)
    {
        // The value is stored as given, so null or empty strings are accepted.
        PatchLevel = patchLevel;
    }
    public string PatchLevel { get; }
}
