using System.Drawing;

namespace RallaRia.VALVIDEX.SpatialControls
{
    /// <summary>
    /// Determines the color that a given style is using.
    /// </summary>
    public interface IColorStyle
    {
        /// <summary>
        /// The color being used by "this" style.
        /// </summary>
        Color Color { get; }

        /// <summary>
        /// Gets the pen used by this style.
        /// </summary>
        /// <returns></returns>
        Pen GetPen();

        /// <summary>
        /// Gets the brush used by this style.
        /// </summary>
        /// <returns></returns>
        Brush GetBrush();

        /// <summary>
        /// Releases any resources consumed by this style.
        /// </summary>
        void ReleaseResources();
    }
}
