using System;

namespace dramevel.nw.nwbc.browser.chromium.util
{
    internal static class ArrayExtensions
    {
        /// <summary>A copy of <paramref name="length"/> elements starting at <paramref name="index"/>.</summary>
        public static T[] SubArray<T>(this T[] data, int index, int length)
        {
            var result = new T[length];
            Array.Copy(data, index, result, 0, length);
            return result;
        }
    }
}
