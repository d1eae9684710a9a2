using System.Drawing;
using RallaRia.VALVIDEX.SpatialTools.Interfaces;
using RallaRia.RepresentationSystem;

namespace RallaRia.VALVIDEX.SpatialControls
{
	/// <summary>
	/// Defines an interface for automatically creating a legend.
	/// </summary>
	public interface IAutoCreateLegend
	{
		/// <summary>
		/// Analyzes a given spatial layer with the given representation and spatial value.
		/// </summary>
		/// <param name="spatialLayer"></param>
		/// <param name="representation"></param>
		/// <param name="spatialValue"></param>
		void AnalyzeSpatialLayer(ISpatialLayer spatialLayer, Representation representation, ISpatialValue spatialValue);

		/// <summary>
		/// Create a legend.
		/// </summary>
		/// <param name="colors"></param>
		/// <returns></returns>
		ILegend CreateLegend(Color[] colors);

		/// <summary>
		/// Gets the representation.
		/// </summary>
		Representation Representation { get; }
	}
}
