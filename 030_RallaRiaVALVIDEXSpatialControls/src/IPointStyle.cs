/*
 * Extends IStyle with drawing an array of points on a Graphics surface.
 */
using System.Drawing;

namespace RallaRia.VALVIDEX.SpatialControls
{
    public interface IPointStyle : IStyle
	{
		void RenderPoint(Graphics g, Point[] points);
	}
}
