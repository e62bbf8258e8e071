using System;
using System.Windows;
using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>A decorator whose size is rounded up to whole pixels, so what follows it stays on the pixel grid.</summary>
    internal class SnappedElement : Decorator
    {
        internal virtual Size CeilingSize(Size size) => SnappedUtil.CeilingSize(size);

        protected override Size MeasureOverride(Size constraint) => CeilingSize(base.MeasureOverride(constraint));
    }

    internal static class SnappedUtil
    {
        /// <summary>Rounds a size up to whole pixels.</summary>
        internal static Size CeilingSize(Size size) => CeilingSize2(size, true, true);

        /// <summary>Rounds the width and/or height up to whole pixels.</summary>
        internal static Size CeilingSize2(Size size, bool width, bool height) =>
            new Size(width ? Math.Ceiling(size.Width) : size.Width, height ? Math.Ceiling(size.Height) : size.Height);
    }
}
