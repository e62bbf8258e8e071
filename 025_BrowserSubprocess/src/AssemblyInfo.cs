#pragma warning disable 1591

using System.Resources;

[assembly: AssemblyPatchLevel(BuildInfo.PatchLevel)]
