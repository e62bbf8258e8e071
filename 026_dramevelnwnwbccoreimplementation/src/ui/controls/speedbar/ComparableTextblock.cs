/*
 * Text block for one search match that can be sorted among other matches. The constructor copies
 * the match's priorities, keeps the match in Tag and builds inlines from its text parts; the Add
 * methods append runs and extend the sort text to match.
 */
using System;
using dramevel.nw.nwbc.model.api.runtime.search;
using System.Windows.Media;
using dramevel.nw.nwbc.util.trace;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls.speedbar
{
    class ComparableTextblock : TextBlock, IComparable
    {
        private readonly int _priority;
        private readonly int _secondaryPriority;
        /// <summary>
        /// Sort key used once both priorities tie; it starts empty and is first set to the match's
        /// display name.
        /// </summary>
        private string _text = "";

        /// <summary>
        /// Alpha 104 of 255 makes the highlight semi-transparent over the background.
        /// </summary>
        internal static readonly Brush ORANGE = new SolidColorBrush(Color.FromArgb(104, 252, 186, 27));
        internal static readonly Brush WARM_GREEN = new SolidColorBrush(Color.FromArgb(104, 125, 208, 88));

        public ComparableTextblock(Match match, bool abapHighlighting)
        {
            this.Tag = match;
            _priority = match._priority;
            _secondaryPriority = match._secondaryPriority;
            CompareableText = match.NavigationNodeOrLink.DisplayName;
            foreach (Text text in match)
                this.Inlines.Add(TextUI.ToInline(text, abapHighlighting));
        }

        public string CompareableText
        {
            get { return _text; }
            set { _text = value; }
        }

        public void AddHighlightedText(string text)
        {
            CompareableText += text;

            System.Windows.Documents.Run run = new System.Windows.Documents.Run(text);
            run.Background = ORANGE;
            this.Inlines.Add(run);
            return;
        }

        public void AddNormalText(string text)
        {
            CompareableText += text;

            System.Windows.Documents.Run run = new System.Windows.Documents.Run(text);
            this.Inlines.Add(run);
            return;
        }


        /// <summary>
        /// Ascending order by priority, then secondary priority, then culture-sensitive text; for
        /// example, priorities 1 and 2 give a negative result, so priority 1 sorts first.
        /// </summary>
        public int CompareTo(object obj)
        {
            // Any instance sorts after null.
            if (obj == null)
                return 1;
            var other = obj as ComparableTextblock;
            if (other != null)
            {
                if (this._priority == other._priority)
                {
                    if (this._secondaryPriority == other._secondaryPriority)
                        return this.CompareableText.CompareTo(other.CompareableText);
                    else
                        return this._secondaryPriority.CompareTo(other._secondaryPriority);
                }
                else
                {
                    return this._priority.CompareTo(other._priority);
                }
            }
            // Other objects are compared with the sort text through string.CompareTo, which
            // expects a string.
            return this.CompareableText.CompareTo(obj);
        }
    }
}
