using dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerData;

namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenmanagerLogic
{
    /// <summary>
    /// A tree node for layout that reports its size, child group and collapsed flag, plus an
    /// untyped slot that callers can set freely.
    /// </summary>
    public interface ITreeNode
    {
        object PrivateNodeInfo { get; set; }
        TreeNodeGroup TreeChildren { get; }
        double TreeWidth { get; }
        double TreeHeight { get; }
        bool Collapsed { get; }
    }
}
