/*
 * Search text box for the speed bar whose template icon starts the first dropdown entry when
 * clicked. After initialization it looks up the template's search icon, whose element type depends
 * on the current theme, and attaches a mouse-up handler; it also exposes an initial text and an
 * outline brush for the template.
 */
using System;
using dramevel.nw.nwbc.uiutil.implementation;
using System.Windows;
using System.Windows.Media;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls.speedbar
{
    class LaunchTextBox : System.Windows.Controls.TextBox
    {
        protected override void OnInitialized(EventArgs e)
        {
            base.OnInitialized(e);
            // The template must be applied before FindName can locate its named parts.
            this.ApplyTemplate();

            object obj = this.Template.FindName("_searchIcon", this);

            // The custom theme, or a current custom theme whose base theme is custom, means the
            // icon is a TextBlock; otherwise it is an Image.
            if (ThemeManager.CurrentInstance.CurrentTheme.ThemeId.Equals(config.NwbcThemeID.CUSTOM)
            || (ThemeManager.CurrentInstance.IsCustomThemeTheCurrentTheme && ThemeManager.CurrentInstance.CustomTheme.BaseTheme!=null 
                && ThemeManager.CurrentInstance.CustomTheme.BaseTheme.ThemeId.Equals(config.NwbcThemeID.CUSTOM)))
            {
                // The template part must be a TextBlock in this case, or the cast gives null.
                TextBlock img = obj as TextBlock;
                img.MouseUp += delegate(object sender, System.Windows.Input.MouseButtonEventArgs args)
                    {
                        // The handler finds the enclosing SpeedBar at click time, not at
                        // initialization.
                        SpeedBar speedBar = img.Ancestor<SpeedBar>();
                        speedBar.StartFirstDropdownEntry();
                    };
            }
            else
            {
                Image img = obj as Image;
                img.MouseUp += delegate(object sender, System.Windows.Input.MouseButtonEventArgs args)
                    {
                        SpeedBar speedBar = img.Ancestor<SpeedBar>();
                        speedBar.StartFirstDropdownEntry();
                    };
            }
            
        }

        /// <summary>
        /// Defaults to an empty string.
        /// </summary>
        public static readonly DependencyProperty InitialTextProperty =
            DependencyProperty.Register("InitialText",
                typeof(string), typeof(LaunchTextBox), new UIPropertyMetadata(""));

        public string InitialText
        {
            get { return (string)GetValue(InitialTextProperty); }
            set { SetValue(InitialTextProperty, value); }
        }

        public static readonly DependencyProperty OutlineBorderlineColorProperty =
            DependencyProperty.Register("OutlineBorderlineColor",
                                           typeof(Brush),
                                           typeof(LaunchTextBox),
                                           new UIPropertyMetadata(System.Windows.Media.Brushes.Transparent));

        public Brush OutlineBorderlineColor
        {
            get { return (Brush)GetValue(OutlineBorderlineColorProperty); }
            set { SetValue(OutlineBorderlineColorProperty, value); }
        }
    }
}
