using System.Drawing;
using RallaRia.UnitSystem;

namespace RallaRia.VALVIDEX.SpatialControls
{
    /// <summary>
    /// An interface for legends.  
    /// </summary>
    public interface ILegend
    {
        /// <summary>
        /// Gets the Brush for the given displayValue.
        /// </summary>
        /// <param name="displayValue"></param>
        /// <returns></returns>
        Brush GetBrush(IValueType displayValue);

        /// <summary>
        /// Gets the color that matches the given display value in this legend.
        /// </summary>
        /// <param name="displayValue"></param>
        /// <returns></returns>
        Color GetColor(IValueType displayValue);

        /// <summary>
        /// Gets the Pen for the give displayValue.
        /// </summary>
        /// <param name="displayValue"></param>
        /// <returns></returns>
        Pen GetPen(IValueType displayValue);

        /// <summary>
        /// This property sets the transparency value of every entry in this legend.
        /// </summary>
        int Transparency { set; }

        /// <summary>
        /// Releases resources consumed by this legend.
        /// </summary>
        void ReleaseResources();
    }
}
