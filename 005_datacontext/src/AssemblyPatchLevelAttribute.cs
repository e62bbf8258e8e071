/*
 * Assembly-level, COM-visible attribute that stores a patch level string given at construction for
 * later reading.
 */
using System;
using System.Runtime.InteropServices;

[ComVisible(true)]
[AttributeUsage(AttributeTargets.Assembly, Inherited = false)]
public sealed class AssemblyPatchLevelAttribute : Attribute 
{
  public AssemblyPatchLevelAttribute(string patchLevel) {
      PatchLevel = patchLevel;
  }

  public string PatchLevel { get; }
}
