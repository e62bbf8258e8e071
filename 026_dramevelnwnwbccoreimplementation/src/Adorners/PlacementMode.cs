/*
 * Six tip positions, above or below an element's left edge, its right edge or its center.
 */
namespace dramevel.nw.nwbc.core.implementation.Adorners
{
    public enum PlacementMode
    {
        TopLeft,
        TopRight,
        TopCenter,
        BottomLeft,
        BottomRight,
        BottomCenter
    }
}
