using System.Drawing;

namespace LORDATIX.UI.Win
{
    /// <summary>Colour conversions between Windows Forms (System.Drawing) and WPF (System.Windows.Media).</summary>
    public static class Extensions
    {
        public static System.Windows.Media.Color ToMediaColor(this Color aoValue)
        {
            return System.Windows.Media.Color.FromArgb(aoValue.A, aoValue.R, aoValue.G, aoValue.B);
        }

        /// <summary>The colour packed as A, R, G, B from high to low, as System.Drawing.Color.ToArgb does.</summary>
        public static int ToARGB(this System.Windows.Media.Color aoValue)
        {
            return (aoValue.A << 24) | (aoValue.R << 16) | (aoValue.G << 8) | aoValue.B;
        }
    }
}
