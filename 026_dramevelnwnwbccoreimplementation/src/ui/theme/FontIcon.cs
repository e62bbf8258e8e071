/*
 * Names a fixed set of icons, each with an explicit integer value. The values run from 0x00 to
 * 0x5F without gaps or repeats, which gives 96 members.
 */
namespace dramevel.nw.nwbc.core.implementation.ui.theme
{
    /// <summary>
    /// Every value is written out, so reordering or regrouping members does not change any member's
    /// number. Renumbering, however, changes the value stored or passed for that name.
    /// </summary>
    public enum FontIcon
    {
        Menu = 0x00, Menu2 = 0x01, Favorite = 0x02, Add = 0x03, Overflow = 0x04, ScreenSplitOne = 0x05, LeftArrow = 0x06, RightArrow = 0x07, Play = 0x08, Record = 0x09,
        Personas = 0x0A, Close = 0x0B, PushpinOff = 0x0C, PushpinOn = 0x0D, Locked = 0x0E, Unlocked = 0x0F, Minimize = 0x10, Maximize = 0x11, Search = 0x12, MenuRightArrow = 0x13,
        AddFavorite = 0x14, Refresh = 0x15, ExpandedVertical = 0x16, CollapsedVertical = 0x17, TableView = 0x18, SeparatorGripVertical = 0x19, SeparatorGripHorizontal = 0x1A, Workcenter = 0x1B, Restore = 0x1C, Sidepanel = 0x1D,
        Down = 0x1E, Up = 0x1F, Group = 0x20, Index = 0x21, ThreePeople = 0x22, Tools = 0x23, Clock = 0x24, Money = 0x25, Person = 0x26, Phone = 0x27,
        Pencil = 0x28, Company = 0x29, Clipboard = 0x2A, Chart = 0x2B, Calendar = 0x2C, Calculator = 0x2D, Folder = 0x2E, Airplane = 0x2F, Batch = 0x30, PortraitForm = 0x31,
        Gantt = 0x32, Newtab = 0x33, Application = 0x34, Shelf = 0x35, Abacus = 0x36, Catalogue = 0x37, Documents = 0x38, Display = 0x39, Forklift = 0x3A, Goods = 0x3B, Moneybills = 0x3C,
        Vectorgraphic = 0x3D, Arrows = 0x3E, Ringbinder = 0x3F, OpenFolder = 0x40,
        Check = 0x41, Error = 0x42, Information = 0x43, Question = 0x44, Warning = 0x45, Success = 0x46, Appearance = 0x47, Accessibility = 0x48, Logon = 0x49, Browser = 0x4A,
        EasyAccess = 0x4B, Support = 0x4C, Shield = 0x4D, Import = 0x4E,
        FilledStar = 0x4F, ServiceTemplate = 0x50, Home = 0x51, LaunchIcon = 0x52, Trashcan = 0x53,
        Share = 0x54, Copy = 0x55, Mail = 0x56, EmptyStar = 0x57, FavoritesTree = 0x58,
        Data = 0x59, TriangleLeft = 0x5A, TriangleRight = 0x5B, DirectionArrows = 0x5C,
        /// <summary>
        /// Indent holds the highest value, 0x5F. The next unused value that keeps the run unbroken
        /// is 0x60.
        /// </summary>
        Extensions = 0x5D, Joule = 0x5E, Indent = 0x5F
    }
}
