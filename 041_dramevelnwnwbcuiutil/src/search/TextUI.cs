using System.Windows;
using System.Windows.Documents;

namespace dramevel.nw.nwbc.model.api.runtime.search
{
    /// <summary>Shows the pieces of a search hit (Match, Text of the model) in WPF: the matched ones bold.</summary>
    public static class TextUI
    {
        /// <summary>One piece of a hit as a run (the highlighting is the same for back-end and local hits).</summary>
        public static Inline ToInline(Text text, bool abapHighlighting)
        {
            var run = new Run(text.Value);
            if (text.IsHighlighted)
            {
                run.FontWeight = FontWeights.Bold;
            }
            return run;
        }
    }
}
