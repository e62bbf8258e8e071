namespace dramevel.nw.nwbc.model.api.device
{
    /// <summary>The kind of device a shell runs on (the program knows only the desktop).</summary>
    public enum DeviceType
    {
        Desktop,
    }
}

namespace dramevel.nw.nwbc.model.api.framework
{
    /// <summary>The frameworks an application of a node can be built with.</summary>
    public enum FrameworkType
    {
        Unknown,
        Html,
        SapGui,
    }
}
