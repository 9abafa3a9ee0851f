/*
 * Produces the 24-by-24 icon bitmaps used by the components: SVG resources are rendered once and
 * kept in a cache keyed by resource name, and two overlay methods stamp a colored band with white
 * marks onto a copy of an existing icon. The overlay methods work on clones, so the cached bitmap
 * passed in stays unchanged and can be reused. The two overlays mirror each other: one puts the
 * stripes on the left and the square on the right, and the other swaps them.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using Rhino.UI;

namespace IOComponents
{
    /// <summary>
    /// Provides extension methods for <see cref="Bitmap"/> objects.
    /// </summary>
    static class BitmapExtension
    {
        /// <summary>
        /// The width of icons.
        /// </summary>
        internal const int IconWidth = 24;

        /// <summary>
        /// The height of icons.
        /// </summary>
        internal const int IconHeight = 24;

        /// <summary>
        /// Holds only successful conversions, and the same instance goes to every caller, so a
        /// caller must not dispose or draw on a bitmap it gets from here.
        /// </summary>
        static readonly Dictionary<string, Bitmap> SVGCache = new Dictionary<string, Bitmap>();

        public static Bitmap LoadSVG(string name)
        {
            // A cache hit skips both the resource lookup and the SVG rendering.
            if (SVGCache.TryGetValue(name, out var bitmap))
            {
                return bitmap;
            }
            // The resource name is built from the argument, so "Foo" looks up
            // "IOComponents.Rhinoceros.Resources.Foo.svg". If no such resource exists, the stream
            // is null and the StreamReader constructor throws.
            using (var assemblyResource = typeof(BitmapExtension).Assembly.GetManifestResourceStream("IOComponents.Rhinoceros.Resources." + name + ".svg"))
            using (var sr = new StreamReader(assemblyResource))
            {
                // Renders the SVG text at IconWidth by IconHeight, which is the size the overlay
                // methods' fixed pixel coordinates assume.
                bitmap = DrawingUtilities.BitmapFromSvg(sr.ReadToEnd(), IconWidth, IconHeight);
                // A null result is returned but not stored, so a failed conversion is attempted
                // again on the next call.
                if (bitmap != null) SVGCache[name] = bitmap;
                return bitmap;
            }
        }

        /// <summary>
        /// Adds a purple mosaic overlay to a bitmap.
        /// </summary>
        public static Bitmap AddConstructOverlay(Bitmap bitmap)
        {
            const int SquareSize = 3;

            // The overlay is drawn on a copy, and the caller owns the returned bitmap.
            var clone = (Bitmap)bitmap.Clone();
            using (var graphics = Graphics.FromImage(clone))
            {
                // With antialiasing off, the band's edges fall on whole pixels and are not blended
                // into the icon.
                graphics.SmoothingMode = SmoothingMode.None;
                graphics.PixelOffsetMode = PixelOffsetMode.None;

                var background = new SolidBrush(Color.FromArgb(0xFF, 0x00, 0x74, 0xAC));
                // With IconHeight 24, the band starts at y = 16 and is 7 rows tall, covering rows
                // 16 through 22. Row 23 keeps the source pixels.
                graphics.FillRectangle(background, 0, IconHeight - 8, IconWidth, 7);
            }

            // The per-pixel writes come after the Graphics object is disposed, so they land on top
            // of the finished band fill.
            var color = Color.White;
            // Three one-pixel stripes at x = 1..7, on rows 17, 19 and 21 (24 − 7, 24 − 5, 24 − 3),
            // leaving a band-colored row between each pair.
            for (int x = 1; x < 8; x++)
            {
                clone.SetPixel(x, IconHeight - 7, color);
                clone.SetPixel(x, IconHeight - 5, color);
                clone.SetPixel(x, IconHeight - 3, color);
            }
            // Fills a 3-by-3 square at x = 19..21 and y = 18..20, inside the band.
            for (int x = 19; x < (19 + SquareSize); x++)
            {
                for (int y = 18; y < (18 + SquareSize); y++)
                {
                    clone.SetPixel(x, y, color);
                }
            }

            // The hard-coded coordinates in rows 17 to 21 require the bitmap to be at least 24 by
            // 24. SetPixel throws on any pixel outside it.
            clone.SetPixel(13, 17, Color.FromArgb(0xFF, 0xC0, 0xDC, 0xE5));
            clone.SetPixel(14, 17, Color.FromArgb(0xFF, 0x40, 0x95, 0xB0));
            clone.SetPixel(13, 18, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(14, 18, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(15, 18, Color.FromArgb(0xFF, 0xC0, 0xDC, 0xE5));
            clone.SetPixel(16, 18, Color.FromArgb(0xFF, 0x40, 0x95, 0xB0));

            clone.SetPixel(9, 19, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(10, 19, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(11, 19, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(12, 19, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(13, 19, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(14, 19, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(15, 19, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(16, 19, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(17, 19, Color.FromArgb(0xFF, 0x80, 0xB9, 0xCA));

            clone.SetPixel(13, 20, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(14, 20, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(15, 20, Color.FromArgb(0xFF, 0xC0, 0xDC, 0xE5));
            clone.SetPixel(16, 20, Color.FromArgb(0xFF, 0x40, 0x95, 0xB0));
            clone.SetPixel(13, 21, Color.FromArgb(0xFF, 0xC0, 0xDC, 0xE5));
            clone.SetPixel(14, 21, Color.FromArgb(0xFF, 0x40, 0x95, 0xB0));

            return clone;
        }

        /// <summary>
        /// Adds a red mosaic overlay to a bitmap.
        /// </summary>
        public static Bitmap AddDeconstructOverlay(Bitmap bitmap)
        {
            const int SquareSize = 3;

            var clone = (Bitmap)bitmap.Clone();
            using (var graphics = Graphics.FromImage(clone))
            {
                graphics.SmoothingMode = SmoothingMode.None;
                graphics.PixelOffsetMode = PixelOffsetMode.None;

                var background = new SolidBrush(Color.FromArgb(0xFF, 0xA2, 0x00, 0x35));
                graphics.FillRectangle(background, 0, IconHeight - 8, IconWidth, 7);
            }

            var color = Color.White;
            // The mirror of the other overlay: the stripes here run x = 16..22 on the same rows
            // 17, 19 and 21.
            for (int x = 16; x < 23; x++)
            {
                clone.SetPixel(x, IconHeight - 7, color);
                clone.SetPixel(x, IconHeight - 5, color);
                clone.SetPixel(x, IconHeight - 3, color);
            }
            // The 3-by-3 square moves to the left side, at x = 2..4 and y = 18..20.
            for (int x = 2; x < (2 + SquareSize); x++)
            {
                for (int y = 18; y < (18 + SquareSize); y++)
                {
                    clone.SetPixel(x, y, color);
                }
            }

            // The same mark as in the other overlay, shifted three pixels left, with tints drawn
            // from this band's color.
            clone.SetPixel(10, 17, Color.FromArgb(0xFF, 0xE8, 0xC0, 0xCD));
            clone.SetPixel(11, 17, Color.FromArgb(0xFF, 0xB9, 0x40, 0x68));
            clone.SetPixel(10, 18, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(11, 18, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(12, 18, Color.FromArgb(0xFF, 0xE8, 0xC0, 0xCD));
            clone.SetPixel(13, 18, Color.FromArgb(0xFF, 0xB9, 0x40, 0x68));

            clone.SetPixel(6, 19, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(7, 19, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(8, 19, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(9, 19, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(10, 19, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(11, 19, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(12, 19, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(13, 19, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(14, 19, Color.FromArgb(0xFF, 0xD1, 0x80, 0x9A));

            clone.SetPixel(10, 20, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(11, 20, Color.FromArgb(0xFF, 0xFF, 0xFF, 0xFF));
            clone.SetPixel(12, 20, Color.FromArgb(0xFF, 0xE8, 0xC0, 0xCD));
            clone.SetPixel(13, 20, Color.FromArgb(0xFF, 0xB9, 0x40, 0x68));
            clone.SetPixel(10, 21, Color.FromArgb(0xFF, 0xE8, 0xC0, 0xCD));
            clone.SetPixel(11, 21, Color.FromArgb(0xFF, 0xB9, 0x40, 0x68));

            return clone;
        }
    }
}
