using System.Drawing;
using RallaRia.VALVIDEX.SpatialTools.Interfaces;

namespace RallaRia.VALVIDEX.SpatialControls
{
	/// <summary>
	/// This is an interface for map annotations.
	/// </summary>
	public interface IAnnotation
	{
	    /// <summary>
	    /// This method draws this annotation on the given Graphics surface
	    /// using the given MapTransform.
	    /// </summary>
	    /// <param name="g"></param>
	    /// <param name="mapTransform"></param>
	    void Draw(Graphics g, MapTransform mapTransform);

	    /// <summary>
	    /// Gets the extent, in world coordinates, that this annotation covers.
	    /// </summary>
	    ISpatialExtent WorldExtent { get; }
	}
}
