using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using dramevel.nw.nwbc.uiutil.implementation;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>
    /// A TextBlock control that will parse and mark accessText.
    /// </summary>
    public class NwbcAccessText : TextBlock
    {
        /// <summary>
        /// Defaults to the empty string. Every change rebuilds the Inlines through
        /// PropertyChangedCallback.
        /// </summary>
        public static readonly DependencyProperty AccessTextProperty =
            DependencyProperty.Register("AccessText", typeof(string), typeof(NwbcAccessText),
            new PropertyMetadata(string.Empty, new PropertyChangedCallback(PropertyChangedCallback)));

        string _currentlyRegistered;
        string _accessKey;

        /// <summary>
        /// Stores the key as the Tag of the enclosing ComboBoxItem, which StatusBarComboBox
        /// compares with key presses. Any earlier Tag is cleared first, so the item keeps only the
        /// latest key.
        /// </summary>
        void RegisterAccessKey()
        {
            // The access key must be registered on the ComboBoxItem using the Tag property!
            // That means only items of an editable combobox support access keys.
            ComboBoxItem comboboxItem = UiUtil.VisualAncestor<ComboBoxItem>(this);
            if (comboboxItem == null)
            {
                return;
            }
            if (_currentlyRegistered != null)
            {
                comboboxItem.Tag = null;
                _currentlyRegistered = null;
            }
            string accessKey = _accessKey;
            if (!string.IsNullOrEmpty(accessKey))
            {
                comboboxItem.Tag = _accessKey;
                _currentlyRegistered = accessKey;
            }
        }

        /// <summary>
        /// Does nothing when no key is recorded.
        /// </summary>
        void unregisterAccessKey()
        {
            if (_currentlyRegistered != null)
            {
                AccessKeyManager.Unregister(_currentlyRegistered, this);
                _currentlyRegistered = null;
            }
        }

        /// <summary>
        /// Gets or sets the AccessText string that allows parsing the string to identify
        /// accessKey and mark the next Text character as the access key input.
        /// </summary>
        public string AccessText
        {
            get { return (string)GetValue(AccessTextProperty); }
            set { SetValue(AccessTextProperty, value); }
        }

        /// <summary>
        /// Changes the textblock to marked AccessText and registers the
        /// service to capture accessKey.
        /// </summary>
        /// <param name="dependencyObject">NwbcAccessText</param>
        /// <param name="dependencyPropertyChangedEventArgs">sets the string</param>
        static void PropertyChangedCallback(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs dependencyPropertyChangedEventArgs)
        {
            NwbcAccessText accessText = dependencyObject as NwbcAccessText;
            string text = dependencyPropertyChangedEventArgs.NewValue as string;

            // The texts are compared by reference, so an equal but separate string still rebuilds
            // the Inlines.
            if ((object)text != dependencyPropertyChangedEventArgs.OldValue && !string.IsNullOrEmpty(text))
            {
                // eg "This is the _access _Text string Text" -- Description: Finds at least 1 access key before the last text
                // character is followed by a underscore at index 27
                int accessKeyIndex = FindAccessKeyMarker(text);

                // Since pattern includes trailing marker, ensure more than 1 more character after it
                if (accessKeyIndex != -1 && accessKeyIndex < text.Length - 1)
                {
                    accessText.Inlines.Clear();
                    accessText.Text = string.Empty; // Must set to empty string to get rid of TextContainer.TextSegment

                    // For "Save _As" the index is 5, giving the runs "Save ", an underlined "A"
                    // and "s". For "_File" the index is 0 and there is no leading run.
                    string preString = accessKeyIndex > 0 ? text.Substring(0, accessKeyIndex) : "";
                    if (accessKeyIndex > 0)
                    {
                        accessText.Inlines.Add(new Run(preString));
                    }

                    // eg "This is the access Text string Text" -- Description: Underline the character following the underscore at index 28 "T"
                    string underLineString = text.Substring(accessKeyIndex + 1, 1);
                    accessText.Inlines.Add(new Underline(new Run(underLineString)));

                    // eg "This is the access _Text string Text" -- Description: Add the rest of the accessText string at index 29 -> ex
                    string postString = text.Substring(accessKeyIndex + 2);
                    accessText.Inlines.Add(new Run(postString));

                    // Keeps the original case. StatusBarComboBox lowercases both sides when it
                    // compares.
                    accessText._accessKey = underLineString;
                    accessText.RegisterAccessKey();
                }
                else
                {
                    accessText.Text = text;
                    accessText.unregisterAccessKey();
                }
            }
            else
            {
                accessText.Text = text;
                accessText.unregisterAccessKey();
            }
        }

        /// <summary>
        /// Returns the underscore character that denotes/captures the next char after it
        /// </summary>
        internal static char AccessKeyMarker
        {
            get { return '_'; }
        }

        /// <summary>
        /// Returns the first '_' that is followed by a character other than '_'. A "__" pair is
        /// skipped and a trailing '_' counts as no match. For example, "a__b_c" gives 4 and "ab_"
        /// gives -1.
        /// </summary>
        static int FindAccessKeyMarker(string text)
        {
            int accessKeyIdx;
            int endIdx = text.Length;
            int idx = 0;
            while (idx < endIdx)
            {
                accessKeyIdx = text.IndexOf(AccessKeyMarker, idx);
                if (accessKeyIdx == -1)
                {
                    // didn't find an accessKey marker; return 'no match'
                    return -1;
                }
                if ((accessKeyIdx + 1) < endIdx && text[accessKeyIdx + 1] != AccessKeyMarker)
                {
                    // found access key
                    return accessKeyIdx;
                }
                // skip text
                idx = accessKeyIdx + 2;
            }
            return -1;
        }
    }
}
