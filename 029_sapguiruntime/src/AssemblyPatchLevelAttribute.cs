using System;
using System.Reflection;
using System.Runtime.InteropServices;

// General Information about an assembly is controlled through the following 
// set of attributes. Change these attribute values to modify the information
// associated with an assembly.
[assembly: AssemblyProduct("SAP NWBC for Windows")]
[assembly: AssemblyCopyright("Copyright (c) SAP SE. All rights reserved.")]
[assembly: AssemblyCulture("")]

[assembly: ComVisible(true)]

// Indicates, that this assembly is written to be fully CLS-compliant.
[assembly: CLSCompliant(true)]

[assembly: AssemblyCompany("SAP (Author: D000000; 7000.1909.7702.ga)")]

// SAP NWBC Build patch level
[assembly: AssemblyPatchLevel("-10000")]

/// <summary>
/// Custom assembly attribute carrying the build patch level as text; allowed once per assembly and
/// not inherited.
/// </summary>
[ComVisible(true)]
[AttributeUsage(AttributeTargets.Assembly, Inherited = false)]
public sealed class AssemblyPatchLevelAttribute : Attribute
{
    public AssemblyPatchLevelAttribute(string patchLevel)
    {
        PatchLevel = patchLevel;
    }

    public string PatchLevel { get; }
}
