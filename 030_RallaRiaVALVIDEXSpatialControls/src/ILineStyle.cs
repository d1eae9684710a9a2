/*
 * Extends IStyle with line drawing on a Graphics surface, from two endpoints or from a point
 * array.
 */
using System.Drawing;

namespace RallaRia.VALVIDEX.SpatialControls
{
    public interface ILineStyle : IStyle
	{

		void RenderLine(Graphics g, int x1, int y1, int x2, int y2);

		void RenderLine(Graphics g, Point[] points); 
	}
}
