/*
 * Maps icons to codepoints in the icon font for two theme families and keeps a name-keyed lookup
 * for the current theme. The static constructor hooks the theme-change event, fills the Horizon
 * and Belize tables, then builds PfcgIconsMapping from the current theme. GetFontIconForTheme
 * picks one table with ThemeManager.IsHorizonTheme and returns 0 for an icon that table lacks.
 * Each ThemeChanged event replaces PfcgIconsMapping with a fresh dictionary built through
 * GetFontIconForTheme, so the name lookup follows the theme that was current at the last rebuild.
 * All tables are public static fields shared by every caller.
 */
using System.Collections.Generic;
using dramevel.nw.nwbc.uiutil.implementation;
using NwbcThemes;

namespace dramevel.nw.nwbc.core.implementation.ui.theme
{
    /// <summary>
    /// The icon font provides icons required for several areas of the NWBC.
    /// The codepoints of the icons differ between themes.
    /// </summary>
    public class FontIconMapping
    {
        #region Mapping

        /// <summary>
        /// PFCG icon name mapping for the current theme
        /// </summary>
        public static IDictionary<string, int> PfcgIconsMapping;
        /// <summary>
        /// Unicode Icon mapping of Horizon theme
        /// </summary>
        public static IDictionary<FontIcon, int> UnicodeMappingHorizon;

        /// <summary>
        /// Unicode Icon mapping of Belize theme
        /// </summary>
        public static IDictionary<FontIcon, int> UnicodeMappingBelize;

        /// <summary>
        /// Runs once, before the first access to any static member, so outside code does not see
        /// the three public fields unset. The order inside matters: RefillPfcgIconsMappings reads
        /// both codepoint tables through GetFontIconForTheme, so it must come after both
        /// assignments, and calling it earlier would hit a null dictionary. If anything here
        /// throws, for example a duplicate key in an initializer, the runtime wraps it in a
        /// TypeInitializationException, and every later use of the class fails the same way.
        /// </summary>
        static FontIconMapping()
        {
            // Registers the static handler on the ThemeManager instance that is current at type
            // initialization, and the shown code never removes it. Because
            // ThemeManager.CurrentInstance is dereferenced here, a null instance at this point
            // would make type initialization fail.
            ThemeManager.CurrentInstance.ThemeChanged += new System.EventHandler(ThemeChanged);

            #region Horizon

            // Codepoints for Horizon themes, keyed by FontIcon. Every value lies in the Unicode
            // Private Use Area, so the number only has meaning inside the icon font. Keys must be
            // unique because the collection initializer calls Add, which throws on a duplicate.
            // Values may repeat: Favorite and FilledStar both use 0xE065, RightArrow and
            // MenuRightArrow both use 0xE066, and Workcenter and Group both use 0xE05D. The
            // comment blocks and the region only group entries and have no effect on lookup.
            UnicodeMappingHorizon = new Dictionary<FontIcon, int>()
            {
                { FontIcon.Menu,                              0xE0DA },
                { FontIcon.Menu2,                             0xE1DE },
                { FontIcon.Favorite,                          0xE065 },
                { FontIcon.Add,                               0xE058 },
                { FontIcon.Overflow,                          0xE1F2 },
                { FontIcon.ScreenSplitOne,                    0xE23F },
                { FontIcon.LeftArrow,                         0xE1EB },
                { FontIcon.RightArrow,                        0xE066 },
                { FontIcon.Play,                              0xE09B },
                { FontIcon.Record,                            0xE09D },
                { FontIcon.Personas,                          0xE269 },
                { FontIcon.Close,                             0xE03E },
                { FontIcon.PushpinOff,                        0xE0A0 },
                { FontIcon.PushpinOn,                         0xE09F },
                { FontIcon.Locked,                            0xE153 },
                { FontIcon.Unlocked,                          0xE12F },
                { FontIcon.Minimize,                          0xE20F },
                { FontIcon.Maximize,                          0xE19A },
                { FontIcon.Search,                            0xE00D },
                { FontIcon.MenuRightArrow,                    0xE066 },
                { FontIcon.AddFavorite,                       0xE057 },
                { FontIcon.Refresh,                           0xE00A },
                { FontIcon.ExpandedVertical,                  0xE1E2 },
                { FontIcon.CollapsedVertical,                 0xE1E1 },
                { FontIcon.TableView,                         0xE0BA },
                { FontIcon.SeparatorGripVertical,             0xE1FA },
                { FontIcon.SeparatorGripHorizontal,           0xE1FB },
                { FontIcon.Workcenter,                        0xE05D },
                { FontIcon.Restore,                           0xE1F3 },
                { FontIcon.Sidepanel,                         0xE23F },
                { FontIcon.Down,                              0xE1EF },
                { FontIcon.Up,                                0xE1F0 },
                //Begin Favourites/worklist folder
                { FontIcon.Group,                             0xE05D },
                { FontIcon.Index,                             0xE0F4 },
                { FontIcon.ThreePeople,                       0xE064 },
                { FontIcon.Tools,                             0xE002 },
                { FontIcon.Clock,                             0xE02D },
                { FontIcon.Money,                             0xE0D6 },
                { FontIcon.Person,                            0xE0CA },
                { FontIcon.Phone,                             0xE018 },
                { FontIcon.Pencil,                            0xE038 },
                { FontIcon.Company,                           0xE078 },
                { FontIcon.Clipboard,                         0xE009 },
                { FontIcon.Chart,                             0xE015 },
                { FontIcon.Calendar,                          0xE046 },
                { FontIcon.Calculator,                        0xE13B },
                { FontIcon.Folder,                            0xE08E },
                { FontIcon.Airplane,                          0xE075 },
                { FontIcon.Data,                              0xE09A },
                //End Favourites/worklist folder

                #region PFCG Icons
                { FontIcon.Batch,                             0xE19C },
                { FontIcon.PortraitForm,                      0xE08C },
                { FontIcon.Gantt,                             0xE02F },
                { FontIcon.Newtab,                            0xE0E6 },
                { FontIcon.Application,                       0xE1D7 },
                { FontIcon.Shelf,                             0xE1E5 },
                { FontIcon.Abacus,                            0xE17F },
                { FontIcon.Catalogue,                         0xE085 },
                { FontIcon.Documents,                         0xE07E },
                { FontIcon.Display,                           0xE1CC },
                { FontIcon.Forklift,                          0xE109 },
                { FontIcon.Goods,                             0xE011 },
                { FontIcon.Moneybills,                        0xE020 },
                { FontIcon.Vectorgraphic,                     0xE25A },
                { FontIcon.Arrows,                            0xE047 },
                { FontIcon.Ringbinder,                        0xE124 },
                { FontIcon.OpenFolder,                        0xE1C9 },
                { FontIcon.Check,                             0xE05B },
                { FontIcon.Error,                             0xE1EC },
                { FontIcon.Information,                       0xE202 },
                { FontIcon.Question,                          0xE090 },
                { FontIcon.Warning,                           0xE201 },
                { FontIcon.Success,                           0xE203 },
                { FontIcon.Appearance,                        0xE145 },
                { FontIcon.Accessibility,                     0xE2A1 },
                { FontIcon.Logon,                             0xE155 },
                { FontIcon.Browser,                           0xE091 },
                { FontIcon.EasyAccess,                        0xE1BB },
                { FontIcon.Support,                           0xE110 },
                { FontIcon.Shield,                            0xE13C },
                { FontIcon.Import,                            0xE194 },
                { FontIcon.FilledStar,                        0xE065 },
                { FontIcon.ServiceTemplate,                   0xE158 },
                { FontIcon.Home,                              0xE070 },
                { FontIcon.LaunchIcon,                        0xE05A },
                { FontIcon.Trashcan,                          0xE03D },
                { FontIcon.Share,                             0xE13D },
                { FontIcon.Copy,                              0xE245 },
                { FontIcon.Mail,                              0xE037 },
                { FontIcon.EmptyStar,                         0xE0A1 },
                { FontIcon.FavoritesTree,                     0xE077 },
                { FontIcon.TriangleLeft,                      0xE7CD },
                { FontIcon.TriangleRight,                     0xE7CE },
                { FontIcon.DirectionArrows,                   0xE29C },
                { FontIcon.Extensions,                        0xE11D },
                { FontIcon.Joule,                             0xE2A3 },
                { FontIcon.Indent,                            0xE266 }
                #endregion PFCG Icons
            };
            #endregion

            #region Belize

            // Codepoints for every theme that IsHorizonTheme does not accept, with the same keys
            // in the same order as the Horizon table. Many values match Horizon and others differ,
            // such as LeftArrow at 0xE7F8 here against 0xE1EB there. A new FontIcon belongs in
            // both tables, because an icon present in only one of them resolves to 0 under the
            // other theme family. Shared values occur here too, for example RightArrow and
            // MenuRightArrow both at 0xE7F7.
            UnicodeMappingBelize = new Dictionary<FontIcon, int>()
            {
                { FontIcon.Menu,                              0xE0DA },
                { FontIcon.Menu2,                             0xE1DE },
                { FontIcon.Favorite,                          0xE065 },
                { FontIcon.Add,                               0xE058 },
                { FontIcon.Overflow,                          0xE1F2 },
                { FontIcon.ScreenSplitOne,                    0xE218 },
                { FontIcon.LeftArrow,                         0xE7F8 },
                { FontIcon.RightArrow,                        0xE7F7 },
                { FontIcon.Play,                              0xE7AB },
                { FontIcon.Record,                            0xE7AC },
                { FontIcon.Personas,                          0xE269 },
                { FontIcon.Close,                             0xE03E },
                { FontIcon.PushpinOff,                        0xE0A0 },
                { FontIcon.PushpinOn,                         0xE09F },
                { FontIcon.Locked,                            0xE7D9 },
                { FontIcon.Unlocked,                          0xE7DA },
                { FontIcon.Minimize,                          0xE7F5 },
                { FontIcon.Maximize,                          0xE1D7 },
                { FontIcon.Search,                            0xE00D },
                { FontIcon.MenuRightArrow,                    0xE7F7 },
                { FontIcon.AddFavorite,                       0xE057 },
                { FontIcon.Refresh,                           0xE00A },
                { FontIcon.ExpandedVertical,                  0xE1E2 },
                { FontIcon.CollapsedVertical,                 0xE1E1 },
                { FontIcon.TableView,                         0xE0BA },
                { FontIcon.SeparatorGripVertical,             0xEB7D },
                { FontIcon.SeparatorGripHorizontal,           0xEB7E },
                { FontIcon.Workcenter,                        0xE1B3 },
                { FontIcon.Restore,                           0xE86E },
                { FontIcon.Sidepanel,                         0xE433 },
                { FontIcon.Down,                              0xE936 },
                { FontIcon.Up,                                0xE96F },
                //Begin Favourites/worklist folder
                { FontIcon.Group,                             0xE05D },
                { FontIcon.Index,                             0xE0F4 },
                { FontIcon.ThreePeople,                       0xE064 },
                { FontIcon.Tools,                             0xE002 },
                { FontIcon.Clock,                             0xE02D },
                { FontIcon.Money,                             0xE0D6 },
                { FontIcon.Person,                            0xE0CA },
                { FontIcon.Phone,                             0xE018 },
                { FontIcon.Pencil,                            0xE038 },
                { FontIcon.Company,                           0xE078 },
                { FontIcon.Clipboard,                         0xE009 },
                { FontIcon.Chart,                             0xE015 },
                { FontIcon.Calendar,                          0xE046 },
                { FontIcon.Calculator,                        0xE13B },
                { FontIcon.Folder,                            0xE08E },
                { FontIcon.Airplane,                          0xE075 },
                { FontIcon.Data,                              0xE09A },
                //End Favourites/worklist folder

                #region PFCG Icons
                { FontIcon.Batch,                             0xE19C },
                { FontIcon.PortraitForm,                      0xE08C },
                { FontIcon.Gantt,                             0xE02F },
                { FontIcon.Newtab,                            0xE0E6 },
                { FontIcon.Application,                       0xE40F },
                { FontIcon.Shelf,                             0xE1E5 },
                { FontIcon.Abacus,                            0xE39E },
                { FontIcon.Catalogue,                         0xE085 },
                { FontIcon.Documents,                         0xE222 },
                { FontIcon.Display,                           0xE027 },
                { FontIcon.Forklift,                          0xE609 },
                { FontIcon.Goods,                             0xE75A },
                { FontIcon.Moneybills,                        0xE020 },
                { FontIcon.Vectorgraphic,                     0xE4F9 },
                { FontIcon.Arrows,                            0xE047 },
                { FontIcon.Ringbinder,                        0xE577 },
                { FontIcon.OpenFolder,                        0xE549 },
                { FontIcon.Check,                             0xE05B },
                { FontIcon.Error,                             0xE546 },
                { FontIcon.Information,                       0xE3B5 },
                { FontIcon.Question,                          0xE3B6 },
                { FontIcon.Warning,                           0xE83B },
                { FontIcon.Success,                           0xEB09 },
                { FontIcon.Appearance,                        0xE145 },
                { FontIcon.Accessibility,                     0xE55B },
                { FontIcon.Logon,                             0xE155 },
                { FontIcon.Browser,                           0xE091 },
                { FontIcon.EasyAccess,                        0xE974 },
                { FontIcon.Support,                           0xE000 },
                { FontIcon.Shield,                            0xE13C },
                { FontIcon.Import,                            0xE24C },
                { FontIcon.FilledStar,                        0xE065 },
                { FontIcon.ServiceTemplate,                   0xE978 },
                { FontIcon.Home,                              0xE070 },
                { FontIcon.LaunchIcon,                        0xE622 },
                { FontIcon.Trashcan,                          0xE03D },
                { FontIcon.Share,                             0xE973 },
                { FontIcon.Copy,                              0xE4A9 },
                { FontIcon.Mail,                              0xE25F },
                { FontIcon.EmptyStar,                         0xE0A1 },
                { FontIcon.FavoritesTree,                     0xE077 },
                { FontIcon.TriangleLeft,                      0xE7CD },
                { FontIcon.TriangleRight,                     0xE7CE },
                { FontIcon.DirectionArrows,                   0xE57B },
                { FontIcon.Extensions,                        0xE533 },
                { FontIcon.Joule,                             0xEE00 },
                { FontIcon.Indent,                            0xE320 }
                #endregion PFCG Icons
            };
            #endregion

            // Built last because each entry calls GetFontIconForTheme, which needs both tables
            // above and reads ThemeManager.CurrentInstance.CurrentTheme, so the first name lookup
            // already matches the theme active at type initialization. The name table covers 32
            // icons. FontIcon values such as Check or Warning have no name key and can be reached
            // only through GetFontIconForTheme.
            RefillPfcgIconsMappings();
        }

        #endregion

        /// <summary>
        /// Returns for the given icon the theme sensitive codepoint within the icon font if defined for the current theme.
        /// </summary>
        public static int GetFontIconForTheme(FontIcon icon, NwbcThemes.Theme theme)
        {
            // There are only two outcomes: a theme that IsHorizonTheme accepts uses the Horizon
            // table, and every other theme uses the Belize table. Example: FontIcon.Minimize
            // yields 0xE20F for a Horizon theme and 0xE7F5 otherwise, while FontIcon.Search yields
            // 0xE00D in both cases. The theme is passed in rather than read here, so callers can
            // ask about a theme other than the current one.
            if (ThemeManager.IsHorizonTheme(theme))
            {
                // On a miss, TryGetValue writes default(int), which is 0, into value, the same as
                // this initializer. No table entry uses 0, so callers can treat 0 as meaning there
                // is no glyph for this icon in this theme family.
                int value = 0;
                UnicodeMappingHorizon.TryGetValue(icon, out value);
                // Returns the Horizon codepoint or 0 and does not throw for an icon missing from
                // the table, unlike the dictionary indexer, which would throw
                // KeyNotFoundException.
                return value;
            }
            else
            {
                // Same lookup against the Belize table; a FontIcon missing here returns 0 even if
                // the Horizon table has it.
                int value = 0;
                UnicodeMappingBelize.TryGetValue(icon, out value);
                // Returns the Belize codepoint or 0. The two branches differ only in the table
                // they read, so another theme family would need both its own table and its own
                // branch here.
                return value;
            }
        }

        /// <summary>
        /// Matches the EventHandler signature but ignores both sender and arguments. It rebuilds
        /// from ThemeManager.CurrentInstance.CurrentTheme rather than from the event's source, and
        /// it runs on whichever thread raises ThemeChanged.
        /// </summary>
        private static void ThemeChanged(object sender, System.EventArgs e)
        {
            // Without this rebuild, PfcgIconsMapping would keep the codepoints of the previous
            // theme family after a switch between a Horizon and a non-Horizon theme. Because the
            // method is public it can also be called directly, and for an unchanged theme it
            // produces the same contents again.
            RefillPfcgIconsMappings();
        }

        /// <summary>
        /// Refills the PFCG Icons mappings
        /// </summary>
        public static void RefillPfcgIconsMappings()
        {
            #region PFCG Icons
            // A new dictionary is assigned instead of editing the existing one, so code holding a
            // reference to the old dictionary keeps the previous codepoints, while later reads of
            // the field see the new ones. Keys are lower-case names, and the dictionary uses the
            // default case-sensitive comparer, so "Tools" would not match "tools". Several keys
            // differ from their FontIcon: "coins" maps to Money, "medal" to Batch,
            // "displaymonitor" to Display, "3people" to ThreePeople, "folderfile" to Folder and
            // "vectorgraphicfile" to Vectorgraphic. Example: "documents" gives 0xE07E under
            // Horizon and 0xE222 otherwise.
            PfcgIconsMapping = new Dictionary<string, int>()
            {
                { "workcenter",                               GetFontIconForTheme(FontIcon.Workcenter,                    ThemeManager.CurrentInstance.CurrentTheme) },
                { "tools",                                    GetFontIconForTheme(FontIcon.Tools,                         ThemeManager.CurrentInstance.CurrentTheme) },
                { "vectorgraphicfile",                        GetFontIconForTheme(FontIcon.Vectorgraphic,                 ThemeManager.CurrentInstance.CurrentTheme) },
                { "documents",                                GetFontIconForTheme(FontIcon.Documents,                     ThemeManager.CurrentInstance.CurrentTheme) },
                { "portraitform",                             GetFontIconForTheme(FontIcon.PortraitForm,                  ThemeManager.CurrentInstance.CurrentTheme) },
                { "phone",                                    GetFontIconForTheme(FontIcon.Phone,                         ThemeManager.CurrentInstance.CurrentTheme) },
                { "person",                                   GetFontIconForTheme(FontIcon.Person,                        ThemeManager.CurrentInstance.CurrentTheme) },
                { "pencil",                                   GetFontIconForTheme(FontIcon.Pencil,                        ThemeManager.CurrentInstance.CurrentTheme) },
                { "coins",                                    GetFontIconForTheme(FontIcon.Money,                         ThemeManager.CurrentInstance.CurrentTheme) },
                { "gantt",                                    GetFontIconForTheme(FontIcon.Gantt,                         ThemeManager.CurrentInstance.CurrentTheme) },
                { "displaymonitor",                           GetFontIconForTheme(FontIcon.Display,                       ThemeManager.CurrentInstance.CurrentTheme) },
                { "company",                                  GetFontIconForTheme(FontIcon.Company,                       ThemeManager.CurrentInstance.CurrentTheme) },
                { "clock",                                    GetFontIconForTheme(FontIcon.Clock,                         ThemeManager.CurrentInstance.CurrentTheme) },
                { "goods",                                    GetFontIconForTheme(FontIcon.Goods,                         ThemeManager.CurrentInstance.CurrentTheme) },
                { "medal",                                    GetFontIconForTheme(FontIcon.Batch,                         ThemeManager.CurrentInstance.CurrentTheme) },
                { "forklift",                                 GetFontIconForTheme(FontIcon.Forklift,                      ThemeManager.CurrentInstance.CurrentTheme) },
                { "abacus",                                   GetFontIconForTheme(FontIcon.Abacus,                        ThemeManager.CurrentInstance.CurrentTheme) },
                { "clipboard",                                GetFontIconForTheme(FontIcon.Clipboard,                     ThemeManager.CurrentInstance.CurrentTheme) },
                { "chart",                                    GetFontIconForTheme(FontIcon.Chart,                         ThemeManager.CurrentInstance.CurrentTheme) },
                { "calendar",                                 GetFontIconForTheme(FontIcon.Calendar,                      ThemeManager.CurrentInstance.CurrentTheme) },
                { "calculator",                               GetFontIconForTheme(FontIcon.Calculator,                    ThemeManager.CurrentInstance.CurrentTheme) },
                { "3people",                                  GetFontIconForTheme(FontIcon.ThreePeople,                   ThemeManager.CurrentInstance.CurrentTheme) },
                { "folderfile",                               GetFontIconForTheme(FontIcon.Folder,                        ThemeManager.CurrentInstance.CurrentTheme) },
                { "application",                              GetFontIconForTheme(FontIcon.Application,                   ThemeManager.CurrentInstance.CurrentTheme) },
                { "newtab",                                   GetFontIconForTheme(FontIcon.Newtab,                        ThemeManager.CurrentInstance.CurrentTheme) },
                { "index",                                    GetFontIconForTheme(FontIcon.Index,                         ThemeManager.CurrentInstance.CurrentTheme) },
                { "ringbinder",                               GetFontIconForTheme(FontIcon.Ringbinder,                    ThemeManager.CurrentInstance.CurrentTheme) },
                { "shelf",                                    GetFontIconForTheme(FontIcon.Shelf,                         ThemeManager.CurrentInstance.CurrentTheme) },
                { "catalogue",                                GetFontIconForTheme(FontIcon.Catalogue,                     ThemeManager.CurrentInstance.CurrentTheme) },
                { "airplane",                                 GetFontIconForTheme(FontIcon.Airplane,                      ThemeManager.CurrentInstance.CurrentTheme) },
                { "moneybills",                               GetFontIconForTheme(FontIcon.Moneybills,                    ThemeManager.CurrentInstance.CurrentTheme) },
                { "arrows",                                   GetFontIconForTheme(FontIcon.Arrows,                        ThemeManager.CurrentInstance.CurrentTheme) }
            };
            #endregion PFCG Icons
        }
    }
}
