using System.Collections.Generic;

namespace dramevel.nw.nwbc.uiutil.implementation.FontIcons
{
    /// <summary>
    /// Glyphs of the shell's icon font, by their character code. The shipped font is a placeholder, so the codes are
    /// consecutive private-use characters.
    /// </summary>
    public enum FontIcon
    {
        application = 0xE000,
        arrows,
        clock,
        folder,
        folderfile,
        home,
        index,
        newtab,
        tools,
        workcenter,
        settings,
        stop,
        FolderClosed,
        FolderOpened,
        FolderWorkspace,
    }

    /// <summary>The font glyph of each tab icon name (the name without its size, e.g. "index" of "index16x16").</summary>
    public static class FontIconMapping
    {
        public static readonly IDictionary<string, FontIcon> Mapping = new Dictionary<string, FontIcon>
        {
            { "application", FontIcon.application },
            { "arrows", FontIcon.arrows },
            { "clock", FontIcon.clock },
            { "folder", FontIcon.folder },
            { "folderfile", FontIcon.folderfile },
            { "home", FontIcon.home },
            { "index", FontIcon.index },
            { "newtab", FontIcon.newtab },
            { "tools", FontIcon.tools },
            { "workcenter", FontIcon.workcenter },
        };
    }
}
