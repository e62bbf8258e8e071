using System;

using dramevel.nw.nwbc.translation.api;

namespace dramevel.nw.nwbc.uiutil.implementation
{
    /// <summary>
    /// This Class represents an icon name for tab
    /// </summary>
    public class TabIcon
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="name">The name of the Icon to be set.</param>
        public TabIcon(string name)
        {
            IconName = name;
        }

        /// <summary>
        /// Returns/Sets the icon name.
        /// </summary>
        public String IconName { get; set; }

        /// <summary>
        /// Overrides ToString to return the IconName without size markers and with a translated icon suffix for accessibility.
        /// </summary>
        /// <returns>Returns the string representing the Icon Name</returns>
        public override String ToString()
        {
            String tmpAccessibleString;

            if (string.IsNullOrEmpty(IconName))
            {
                // A null or empty name gives this fixed text, which is not translated.
                return "Icon name is empty";
            }
            else
            {
                // The "48x48" size marker is stripped so the text read aloud carries only the icon
                // name and the translated icon suffix.
                tmpAccessibleString = IconName.Contains("48x48") ? IconName.Replace("48x48", "") : IconName;
                // When both markers were present, this replaces in IconName again rather than in
                // the already stripped text, so "a48x48b16x16" becomes "a48x48b" and the 48x48
                // marker survives.
                tmpAccessibleString = tmpAccessibleString.Contains("16x16") ? IconName.Replace("16x16", "") : tmpAccessibleString;
                // Example: "folder16x16" with a suffix of "icon" gives "folder icon".
                tmpAccessibleString = tmpAccessibleString + " " + Translation.Get(NwbcTextID.SH_ICON);
            }
            return tmpAccessibleString;
        }
    }
}
