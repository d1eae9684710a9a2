using RallaRia.VALVIDEX.SpatialTools.Interfaces;
using RallaRia.RepresentationSystem;

using System.Drawing;
using RallaRia.UnitSystem;

namespace RallaRia.VALVIDEX.SpatialControls
{
    /// <summary>
    /// Basic Style interface
    /// </summary>
    public interface IStyle
	{
		/// <summary>
		/// Releases any resources consumed by this Style.
		/// </summary>
		void ReleaseResources();

		/// <summary>
		/// Renders a given IPart on the given surface using the given transform.
		/// </summary>
		/// <param name="g"></param>
		/// <param name="mapTransform"></param>
		/// <param name="part"></param>
        void Render(Graphics g, MapTransform mapTransform, IPart part);
	}
}
