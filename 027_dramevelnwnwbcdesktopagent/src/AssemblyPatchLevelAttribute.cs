/*
 * Assembly-only attribute holding a patch level string, set once by the constructor and read-only
 * afterwards.
 */
using System;
using System.Runtime.InteropServices;

[ComVisible( true )]
[AttributeUsage( AttributeTargets.Assembly, Inherited = false )]
public sealed class AssemblyPatchLevelAttribute : Attribute
{
    public AssemblyPatchLevelAttribute( String patchLevel )
    {
        this.PatchLevel = patchLevel;
    }

    public String PatchLevel { get; }
}
