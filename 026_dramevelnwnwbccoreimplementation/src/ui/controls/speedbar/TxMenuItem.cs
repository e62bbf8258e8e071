namespace dramevel.nw.nwbc.core.implementation.ui.controls.speedbar
{
    /// <summary>
    /// SpeedMenuItem that takes over the transaction from <see cref="SpeedMenuProvider"/>
    /// </summary>
    public class TxMenuItem : SpeedMenuItem
    {
    }
}
