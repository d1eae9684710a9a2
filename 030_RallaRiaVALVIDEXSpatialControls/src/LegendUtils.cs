using System;
using System.Drawing;

namespace RallaRia.VALVIDEX.SpatialControls
{
    /// <summary>
    /// Helpers for legend colours.
    /// </summary>
    public static class LegendUtils
    {
        /// <summary>
        /// Color.FromArgb with each component kept within 0..255, so an out-of-range transparency
        /// does not throw.
        /// </summary>
        public static Color FromArgb(int alpha, int red, int green, int blue)
        {
            return Color.FromArgb(Clamp(alpha), Clamp(red), Clamp(green), Clamp(blue));
        }

        private static int Clamp(int value)
        {
            return Math.Max(0, Math.Min(255, value));
        }
    }
}
