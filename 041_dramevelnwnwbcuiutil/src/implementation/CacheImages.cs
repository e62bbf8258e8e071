/*
 * Adds a cache extension that encodes a WPF bitmap as a single-frame PNG in memory and hands the
 * bytes to the cache manager's byte-array AddContent.
 */
using System.IO;
using System.Windows.Media.Imaging;
using dramevel.nw.nwbc.util.cache;

namespace dramevel.nw.nwbc.uiutil.implementation
{
    public static class CacheImages
    {
        /// <summary>Stores the image as PNG as the entry's file and returns the file's path.</summary>
        public static string AddContent(this CacheManager cacheManager, NWBCCacheEntry entry, string extension, BitmapSource image, bool saveIndex)
        {
            var encoder = new PngBitmapEncoder();
            encoder.Frames.Add(BitmapFrame.Create(image));
            using (var stream = new MemoryStream())
            {
                encoder.Save(stream);
                // ToArray copies the encoded bytes out before the stream is disposed.
                return cacheManager.AddContent(entry, extension, stream.ToArray(), saveIndex);
            }
        }
    }
}
