/// <summary>
/// Build values stamped into the assembly. The patch level is the one the other parts carry (029).
/// </summary>
internal static class BuildInfo
{
    public const string PatchLevel = "-10000";
}
