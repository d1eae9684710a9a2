/*
 * Extends IStyle with drawing a polygon, given as a point array, on a Graphics surface.
 */
using System.Drawing;

namespace RallaRia.VALVIDEX.SpatialControls
{
    public interface IPolygonStyle : IStyle 
	{
		void RenderPolygon(Graphics g, Point[] points);
	}
}
