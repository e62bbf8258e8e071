/*
 * Attached property that caps a TextBlock's height to a number of text lines by setting its
 * MaxHeight from the line height. A change applies at once if the block is loaded. Otherwise it is
 * deferred to the block's first Loaded event, when fonts and sizes are settled.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls.attachedbehaviors
{
    public class LineHeightBehavior
    {
        /// <summary>
        /// The callback fires only when the value changes, so the default of 0 leaves MaxHeight
        /// untouched; setting it back to 0 later gives a MaxHeight of 5, not an unlimited height.
        /// </summary>
        public static readonly DependencyProperty MaxLinesProperty = DependencyProperty.RegisterAttached("MaxLines", typeof(int), typeof(LineHeightBehavior),
            new PropertyMetadata(0, OnMaxLinesPropertyChangedCallback));

        public static void SetMaxLines(TextBlock element, int value)
        {
            element.SetValue(MaxLinesProperty, value);
        }

        public static int GetMaxLines(TextBlock element)
        {
            return (int)element.GetValue(MaxLinesProperty);
        }

        private static void OnMaxLinesPropertyChangedCallback(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var textBlock = d as TextBlock;
            // Targets that are not TextBlocks are ignored.
            if (textBlock != null)
            {
                if (textBlock.IsLoaded)
                {
                    UpdateMaxHeight();
                }
                else
                {
                    RoutedEventHandler onLoaded = null;
                    // The handler removes itself so it runs once, and it reads MaxLines when it
                    // runs, so the latest value set before loading wins.
                    onLoaded = (_, __) =>
                    {
                        textBlock.Loaded -= onLoaded;
                        UpdateMaxHeight();
                    };
                    textBlock.Loaded += onLoaded;
                }
            }
            void UpdateMaxHeight()
            {
                // NaN means automatic line height, so the font's line spacing times the font size
                // is used instead. For example, spacing 1.2 and size 12 give 14.4; with 3 lines
                // that is 43.2, ceiled to 44, plus 5 gives a MaxHeight of 49.
                var lineHeight = double.IsNaN(textBlock.LineHeight) ? textBlock.FontFamily.LineSpacing * textBlock.FontSize : textBlock.LineHeight;
                textBlock.MaxHeight = Math.Ceiling(lineHeight * LineHeightBehavior.GetMaxLines(textBlock)) + 5;
            }
        }
    }
}
