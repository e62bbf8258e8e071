/*
 * Assembly-level attribute that records a patch-level string, passed to the constructor and read
 * back through PatchLevel.
 */
using System;
using System.Runtime.InteropServices;

[AttributeUsage(AttributeTargets.Assembly, Inherited = false), ComVisible(true)]
public sealed class AssemblyPatchLevelAttribute : Attribute
{
	public AssemblyPatchLevelAttribute(string patchLevel)
	{
		this.PatchLevel = patchLevel;
	}

	public string PatchLevel { get; }
}
