// Stand-in for WriteableBitmapEx: creating a Pbgra32 WriteableBitmap and filling or outlining
// rectangles in it, as the thermal-profile report does. WPF does not run here (compile only).
using System.Runtime.InteropServices;

namespace System.Windows.Media.Imaging
{
    public static class BitmapFactory
    {
        public static WriteableBitmap New(int pixelWidth, int pixelHeight) =>
            new WriteableBitmap(Math.Max(1, pixelWidth), Math.Max(1, pixelHeight), 96, 96, PixelFormats.Pbgra32, null);
    }

    /// <summary>Holds the bitmap locked while drawing; disposing shows the changes.</summary>
    public sealed class BitmapContext : IDisposable
    {
        private WriteableBitmap _bitmap;

        internal BitmapContext(WriteableBitmap bitmap) { _bitmap = bitmap; bitmap.Lock(); }

        public void Dispose()
        {
            if (_bitmap == null) return;
            _bitmap.AddDirtyRect(new Int32Rect(0, 0, _bitmap.PixelWidth, _bitmap.PixelHeight));
            _bitmap.Unlock();
            _bitmap = null;
        }
    }

    public static class WriteableBitmapExtensions
    {
        public static BitmapContext GetBitmapContext(this WriteableBitmap bitmap) => new BitmapContext(bitmap);

        /// <summary>Fills the pixels from (x1, y1) up to but not including (x2, y2).</summary>
        public static void FillRectangle(this WriteableBitmap bitmap, int x1, int y1, int x2, int y2, Color color)
        {
            x1 = Math.Max(0, x1); y1 = Math.Max(0, y1);
            x2 = Math.Min(bitmap.PixelWidth, x2); y2 = Math.Min(bitmap.PixelHeight, y2);
            if (x2 <= x1 || y2 <= y1) return;
            var row = new int[x2 - x1];
            var pixel = Premultiplied(color);
            for (var i = 0; i < row.Length; i++) row[i] = pixel;
            bitmap.Lock();
            try
            {
                for (var y = y1; y < y2; y++)
                    Marshal.Copy(row, 0, bitmap.BackBuffer + y * bitmap.BackBufferStride + x1 * 4, row.Length);
                bitmap.AddDirtyRect(new Int32Rect(x1, y1, x2 - x1, y2 - y1));
            }
            finally { bitmap.Unlock(); }
        }

        /// <summary>Draws the one-pixel outline whose corners are (x1, y1) and (x2, y2).</summary>
        public static void DrawRectangle(this WriteableBitmap bitmap, int x1, int y1, int x2, int y2, Color color)
        {
            bitmap.FillRectangle(x1, y1, x2 + 1, y1 + 1, color);
            bitmap.FillRectangle(x1, y2, x2 + 1, y2 + 1, color);
            bitmap.FillRectangle(x1, y1, x1 + 1, y2 + 1, color);
            bitmap.FillRectangle(x2, y1, x2 + 1, y2 + 1, color);
        }

        private static int Premultiplied(Color color)
        {
            var a = color.A;
            return a << 24 | color.R * a / 255 << 16 | color.G * a / 255 << 8 | color.B * a / 255;
        }
    }
}
