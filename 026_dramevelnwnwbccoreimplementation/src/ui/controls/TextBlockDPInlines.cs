/*
 * Lets a list of inline elements be set through a dependency property, because a text block's
 * Inlines collection is not a dependency property and so cannot be bound directly; each new
 * property value replaces the shown inlines.
 */
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    internal class TextBlockDPInlines : TextBlock
    {
        public static readonly DependencyProperty BindableInlinesProperty =
            DependencyProperty.Register("BindableInlines", typeof(InlinesCollection), typeof(TextBlockDPInlines), new UIPropertyMetadata(null, OnBindableInlinesPropertyChanged));

        public InlinesCollection BindableInlines
        {
            get { return (InlinesCollection)GetValue(BindableInlinesProperty); }
            set { SetValue(BindableInlinesProperty, value); }
        }

        private static void OnBindableInlinesPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            TextBlockDPInlines textBlock = d as TextBlockDPInlines;
            if (textBlock == null)
            {
                return;
            }

            // Clearing first means a null value leaves the block empty, and a new collection
            // replaces the old inlines rather than adding to them.
            textBlock.Inlines.Clear();
            if (textBlock.BindableInlines == null)
            {
                return;
            }

            // Items are copied once per property change; only reassigning the property runs this
            // handler, so later adds or removes on the same collection are not reflected.
            foreach (Inline inline in textBlock.BindableInlines)
            {
                textBlock.Inlines.Add(inline);
            }
        }
    }

    /// <summary>
    /// Non-generic collection type used as the value type of BindableInlines.
    /// </summary>
    internal class InlinesCollection : ObservableCollection<Inline>
    {
        public InlinesCollection() : base()
        {
        }
    }
}
