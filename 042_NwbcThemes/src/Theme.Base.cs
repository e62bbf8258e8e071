namespace NwbcThemes
{
    public abstract partial class Theme
    {
        /// <summary>The built-in theme this one derives from; null for a theme that derives from none.</summary>
        public Theme BaseTheme => GetBaseTheme();

        protected virtual Theme GetBaseTheme() => null;
    }

    public partial class BackendTheme
    {
        protected override Theme GetBaseTheme() => BaseTheme;
    }
}
