using System.Collections;

namespace RallaRia.VALVIDEX.SpatialControls
{
	/// <summary>
	/// An interface for this library's internal legend members.
	/// </summary>
	internal interface IInternalLegend
	{
		/// <summary>
		/// Gets a list of view infos that describe each entry in the legend.
		/// </summary>
		/// <returns></returns>
		IList GetLegendViewInfo();

		/// <summary>
		/// Name of the preferred unit system, used to label legend rows.
		/// </summary>
		string UMSPreference
		{
			get;
			set;
		}
	}
}
